' Declares the same keynote specification service contract as MKSvr, under its own namespace and
' configuration name, so the two can be bound to separate endpoints. Operations come in blocking
' and Task-returning pairs that share an Action and ReplyAction, so each pair sends one message.
' Credentials travel as ordinary string parameters on every call, and replies arrive as XElement
' values for the caller to read. Option Strict forbids implicit narrowing conversions and Option
' Explicit requires declared variables.
Option Strict On
Option Explicit On


Namespace MKWebSvr
    
    ''' <summary>
    ''' Client configuration finds this contract through the name MKWebSvr.ISpecDocExport, separate
    ''' from the MKSvr entry. The service Namespace must match the one the service uses, or the
    ''' operations will not line up.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ServiceModel.ServiceContractAttribute(Namespace:="http://specdocs.example/svc", ConfigurationName:="MKWebSvr.ISpecDocExport")>  _
    Public Interface ISpecDocExport
        
        ''' <summary>
        ''' Requests the document list for a spec GUID, reporting client brand, version, CAD
        ''' description and operating system in the UserStat_ arguments.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://specdocs.example/svc/ISpecDocExport/GetSpecDocList", ReplyAction:="http://specdocs.example/svc/ISpecDocExport/GetSpecDocListResponse")>  _
        Function GetSpecDocList(ByVal Username As String, ByVal Password As String, ByVal SpecGUID As String, ByVal UserStat_MasterKeyBrand As String, ByVal UserStat_MasterKeyVersion As String, ByVal UserStat_CADDesc As String, ByVal UserStat_OS As String) As System.Xml.Linq.XElement
        
        ''' <summary>
        ''' Async twin of GetSpecDocList. It awaits the same reply element.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://specdocs.example/svc/ISpecDocExport/GetSpecDocList", ReplyAction:="http://specdocs.example/svc/ISpecDocExport/GetSpecDocListResponse")>  _
        Function GetSpecDocListAsync(ByVal Username As String, ByVal Password As String, ByVal SpecGUID As String, ByVal UserStat_MasterKeyBrand As String, ByVal UserStat_MasterKeyVersion As String, ByVal UserStat_CADDesc As String, ByVal UserStat_OS As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        ''' <summary>
        ''' Requests a single document identified by VersionID together with SpecGUID.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://specdocs.example/svc/ISpecDocExport/GetSpecDoc", ReplyAction:="http://specdocs.example/svc/ISpecDocExport/GetSpecDocResponse")>  _
        Function GetSpecDoc(ByVal Username As String, ByVal Password As String, ByVal VersionID As String, ByVal SpecGUID As String) As System.Xml.Linq.XElement
        
        ''' <summary>
        ''' Async twin of GetSpecDoc.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://specdocs.example/svc/ISpecDocExport/GetSpecDoc", ReplyAction:="http://specdocs.example/svc/ISpecDocExport/GetSpecDocResponse")>  _
        Function GetSpecDocAsync(ByVal Username As String, ByVal Password As String, ByVal VersionID As String, ByVal SpecGUID As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        ''' <summary>
        ''' Requests a document by SpecGUID only, passing brand and version but no CAD description
        ''' or operating system.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://specdocs.example/svc/ISpecDocExport/GetSpecDoc2", ReplyAction:="http://specdocs.example/svc/ISpecDocExport/GetSpecDoc2Response")>  _
        Function GetSpecDoc2(ByVal Username As String, ByVal Password As String, ByVal SpecGUID As String, ByVal UserStat_MasterKeyBrand As String, ByVal UserStat_MasterKeyVersion As String) As System.Xml.Linq.XElement
        
        ''' <summary>
        ''' Async twin of GetSpecDoc2.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://specdocs.example/svc/ISpecDocExport/GetSpecDoc2", ReplyAction:="http://specdocs.example/svc/ISpecDocExport/GetSpecDoc2Response")>  _
        Function GetSpecDoc2Async(ByVal Username As String, ByVal Password As String, ByVal SpecGUID As String, ByVal UserStat_MasterKeyBrand As String, ByVal UserStat_MasterKeyVersion As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        ''' <summary>
        ''' Pushes one keynote change to the service. Four GUIDs place it in spec, work section,
        ''' clause and keynote; the custom id and text give its content; the two flags say whether
        ''' it is deleted or active.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://specdocs.example/svc/ISpecDocExport/SynchKeynoteUp", ReplyAction:="http://specdocs.example/svc/ISpecDocExport/SynchKeynoteUpResponse")>  _
        Function SynchKeynoteUp(ByVal Username As String, ByVal Password As String, ByVal ResponseTypeRequired As Integer, ByVal IsClauseKeynote As Boolean, ByVal UserStat_MasterKeyBrand As String, ByVal UserStat_MasterKeyVersion As String, ByVal SpecGUID As String, ByVal WorkSectionGUID As String, ByVal ClauseGUID As String, ByVal KeynoteGUID As String, ByVal KeynoteID_Custom As String, ByVal KeynoteText As String, ByVal PeopleGUID_UpdatedBy As String, ByVal IsDeleted As Boolean, ByVal IsActive As Boolean) As System.Xml.Linq.XElement
        
        ''' <summary>
        ''' Async twin of SynchKeynoteUp. It must keep the same fifteen parameters in the same
        ''' order, since both share one Action.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://specdocs.example/svc/ISpecDocExport/SynchKeynoteUp", ReplyAction:="http://specdocs.example/svc/ISpecDocExport/SynchKeynoteUpResponse")>  _
        Function SynchKeynoteUpAsync(ByVal Username As String, ByVal Password As String, ByVal ResponseTypeRequired As Integer, ByVal IsClauseKeynote As Boolean, ByVal UserStat_MasterKeyBrand As String, ByVal UserStat_MasterKeyVersion As String, ByVal SpecGUID As String, ByVal WorkSectionGUID As String, ByVal ClauseGUID As String, ByVal KeynoteGUID As String, ByVal KeynoteID_Custom As String, ByVal KeynoteText As String, ByVal PeopleGUID_UpdatedBy As String, ByVal IsDeleted As Boolean, ByVal IsActive As Boolean) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
    End Interface
    
End Namespace
