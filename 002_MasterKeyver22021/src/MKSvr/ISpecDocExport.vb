' Declares the client-side contract for a remote keynote specification service. Each operation
' appears twice: a blocking form and a Task-returning Async form with the same Action and
' ReplyAction. Both forms therefore send the same message, and the caller chooses by how it wants
' to wait. Every call carries the username and password as plain parameters, and every result
' comes back as an XElement the caller must read itself. Option Strict forbids implicit narrowing
' conversions and Option Explicit requires declared variables.
Option Strict On
Option Explicit On


Namespace MKSvr
    
    ''' <summary>
    ''' ConfigurationName is the name a client endpoint's contract setting must match in
    ''' configuration. The service Namespace must agree with the service's own, or the messages will
    ''' not match its operations.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ServiceModel.ServiceContractAttribute(Namespace:="http://specdocs.example/svc", ConfigurationName:="MKSvr.ISpecDocExport")>  _
    Public Interface ISpecDocExport
        
        ''' <summary>
        ''' Lists documents for a spec GUID. The UserStat_ arguments send the client brand, version,
        ''' CAD description and operating system along with the request.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://specdocs.example/svc/ISpecDocExport/GetSpecDocList", ReplyAction:="http://specdocs.example/svc/ISpecDocExport/GetSpecDocListResponse")>  _
        Function GetSpecDocList(ByVal Username As String, ByVal Password As String, ByVal SpecGUID As String, ByVal UserStat_MasterKeyBrand As String, ByVal UserStat_MasterKeyVersion As String, ByVal UserStat_CADDesc As String, ByVal UserStat_OS As String) As System.Xml.Linq.XElement
        
        ''' <summary>
        ''' Async form of GetSpecDocList. The Task completes with the same XElement the blocking
        ''' call returns.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://specdocs.example/svc/ISpecDocExport/GetSpecDocList", ReplyAction:="http://specdocs.example/svc/ISpecDocExport/GetSpecDocListResponse")>  _
        Function GetSpecDocListAsync(ByVal Username As String, ByVal Password As String, ByVal SpecGUID As String, ByVal UserStat_MasterKeyBrand As String, ByVal UserStat_MasterKeyVersion As String, ByVal UserStat_CADDesc As String, ByVal UserStat_OS As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        ''' <summary>
        ''' Fetches one document by VersionID and SpecGUID, with no UserStat_ arguments.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://specdocs.example/svc/ISpecDocExport/GetSpecDoc", ReplyAction:="http://specdocs.example/svc/ISpecDocExport/GetSpecDocResponse")>  _
        Function GetSpecDoc(ByVal Username As String, ByVal Password As String, ByVal VersionID As String, ByVal SpecGUID As String) As System.Xml.Linq.XElement
        
        ''' <summary>
        ''' Async form of GetSpecDoc, sending the same four strings.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://specdocs.example/svc/ISpecDocExport/GetSpecDoc", ReplyAction:="http://specdocs.example/svc/ISpecDocExport/GetSpecDocResponse")>  _
        Function GetSpecDocAsync(ByVal Username As String, ByVal Password As String, ByVal VersionID As String, ByVal SpecGUID As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        ''' <summary>
        ''' Fetches by SpecGUID alone, reporting brand and version but not CAD description or
        ''' operating system.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://specdocs.example/svc/ISpecDocExport/GetSpecDoc2", ReplyAction:="http://specdocs.example/svc/ISpecDocExport/GetSpecDoc2Response")>  _
        Function GetSpecDoc2(ByVal Username As String, ByVal Password As String, ByVal SpecGUID As String, ByVal UserStat_MasterKeyBrand As String, ByVal UserStat_MasterKeyVersion As String) As System.Xml.Linq.XElement
        
        ''' <summary>
        ''' Async form of GetSpecDoc2.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://specdocs.example/svc/ISpecDocExport/GetSpecDoc2", ReplyAction:="http://specdocs.example/svc/ISpecDocExport/GetSpecDoc2Response")>  _
        Function GetSpecDoc2Async(ByVal Username As String, ByVal Password As String, ByVal SpecGUID As String, ByVal UserStat_MasterKeyBrand As String, ByVal UserStat_MasterKeyVersion As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        ''' <summary>
        ''' Sends one keynote change up. The spec, work section, clause and keynote GUIDs locate it;
        ''' KeynoteID_Custom and KeynoteText carry its content; IsDeleted and IsActive carry its
        ''' state. ResponseTypeRequired goes as a plain integer.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://specdocs.example/svc/ISpecDocExport/SynchKeynoteUp", ReplyAction:="http://specdocs.example/svc/ISpecDocExport/SynchKeynoteUpResponse")>  _
        Function SynchKeynoteUp(ByVal Username As String, ByVal Password As String, ByVal ResponseTypeRequired As Integer, ByVal IsClauseKeynote As Boolean, ByVal UserStat_MasterKeyBrand As String, ByVal UserStat_MasterKeyVersion As String, ByVal SpecGUID As String, ByVal WorkSectionGUID As String, ByVal ClauseGUID As String, ByVal KeynoteGUID As String, ByVal KeynoteID_Custom As String, ByVal KeynoteText As String, ByVal PeopleGUID_UpdatedBy As String, ByVal IsDeleted As Boolean, ByVal IsActive As Boolean) As System.Xml.Linq.XElement
        
        ''' <summary>
        ''' Async form of SynchKeynoteUp. Its parameter list must stay identical because both forms
        ''' share one Action.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://specdocs.example/svc/ISpecDocExport/SynchKeynoteUp", ReplyAction:="http://specdocs.example/svc/ISpecDocExport/SynchKeynoteUpResponse")>  _
        Function SynchKeynoteUpAsync(ByVal Username As String, ByVal Password As String, ByVal ResponseTypeRequired As Integer, ByVal IsClauseKeynote As Boolean, ByVal UserStat_MasterKeyBrand As String, ByVal UserStat_MasterKeyVersion As String, ByVal SpecGUID As String, ByVal WorkSectionGUID As String, ByVal ClauseGUID As String, ByVal KeynoteGUID As String, ByVal KeynoteID_Custom As String, ByVal KeynoteText As String, ByVal PeopleGUID_UpdatedBy As String, ByVal IsDeleted As Boolean, ByVal IsActive As Boolean) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
    End Interface
    
End Namespace
