' Defines a SOAP client for a remote spec-document service: the IMasterKey2 interface declares its
' operations, and MasterKey2Client implements each one by forwarding to the channel that
' System.ServiceModel.ClientBase builds from configuration or from a binding and address. Every
' call carries the user name and password as plain parameters, so the client holds no login
' session between calls. Every operation comes as a blocking method and a Task-returning method
' that share one wire action. All of them return the reply body as an unparsed XElement, which
' callers must read. Options Strict and Explicit make mismatched argument types or undeclared
' names fail at compile time.
Option Strict On
Option Explicit On


Namespace CalnonorSvr
    
    ''' <summary>
    ''' ConfigurationName is what endpoint entries in the application configuration refer to, and
    ''' Namespace sets the XML namespace of the messages; if either stops matching, the
    ''' configuration lookup or the service's dispatch fails.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ServiceModel.ServiceContractAttribute(ConfigurationName:="CalnonorSvr.IMasterKey2", [Namespace]:="http://online.masterspec.co.nz/svc")>  _
    Public Interface IMasterKey2
        
        ''' <summary>
        ''' Sends credentials, the document's GUID and four usage fields (brand, version, CAD
        ''' description, OS). Parameter names become element names in the request body, so renaming
        ''' one changes the message the service receives.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://online.masterspec.co.nz/svc/IMasterKey2/GetSpecDocList", ReplyAction:="http://online.masterspec.co.nz/svc/IMasterKey2/GetSpecDocListResponse")>  _
        Function GetSpecDocList(ByVal Username As String, ByVal Password As String, ByVal SpecGUID As String, ByVal UserStat_MasterKeyBrand As String, ByVal UserStat_MasterKeyVersion As String, ByVal UserStat_CADDesc As String, ByVal UserStat_OS As String) As System.Xml.Linq.XElement
        
        ''' <summary>
        ''' The Task form declares the same Action and ReplyAction as the blocking form, so both map
        ''' to one service operation and the caller may use either.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://online.masterspec.co.nz/svc/IMasterKey2/GetSpecDocList", ReplyAction:="http://online.masterspec.co.nz/svc/IMasterKey2/GetSpecDocListResponse")>  _
        Function GetSpecDocListAsync(ByVal Username As String, ByVal Password As String, ByVal SpecGUID As String, ByVal UserStat_MasterKeyBrand As String, ByVal UserStat_MasterKeyVersion As String, ByVal UserStat_CADDesc As String, ByVal UserStat_OS As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        ''' <summary>
        ''' Takes the same inputs as the list call minus the CAD and OS fields; the reply is again
        ''' raw XML.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://online.masterspec.co.nz/svc/IMasterKey2/GetSpecDoc", ReplyAction:="http://online.masterspec.co.nz/svc/IMasterKey2/GetSpecDocResponse")>  _
        Function GetSpecDoc(ByVal Username As String, ByVal Password As String, ByVal SpecGUID As String, ByVal UserStat_MasterKeyBrand As String, ByVal UserStat_MasterKeyVersion As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://online.masterspec.co.nz/svc/IMasterKey2/GetSpecDoc", ReplyAction:="http://online.masterspec.co.nz/svc/IMasterKey2/GetSpecDocResponse")>  _
        Function GetSpecDocAsync(ByVal Username As String, ByVal Password As String, ByVal SpecGUID As String, ByVal UserStat_MasterKeyBrand As String, ByVal UserStat_MasterKeyVersion As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        ''' <summary>
        ''' Pushes one keynote to the service. Fourteen of its fifteen arguments are strings or
        ''' Booleans, so callers must keep exactly this order, because swapping two GUID strings
        ''' still compiles.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://online.masterspec.co.nz/svc/IMasterKey2/SynchKeynoteUp", ReplyAction:="http://online.masterspec.co.nz/svc/IMasterKey2/SynchKeynoteUpResponse")>  _
        Function SynchKeynoteUp(ByVal Username As String, ByVal Password As String, ByVal ResponseTypeRequired As Integer, ByVal IsClauseKeynote As Boolean, ByVal UserStat_MasterKeyBrand As String, ByVal UserStat_MasterKeyVersion As String, ByVal SpecGUID As String, ByVal WorkSectionGUID As String, ByVal ClauseGUID As String, ByVal KeynoteGUID As String, ByVal KeynoteID_Custom As String, ByVal KeynoteText As String, ByVal PeopleGUID_UpdatedBy As String, ByVal IsDeleted As Boolean, ByVal IsActive As Boolean) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://online.masterspec.co.nz/svc/IMasterKey2/SynchKeynoteUp", ReplyAction:="http://online.masterspec.co.nz/svc/IMasterKey2/SynchKeynoteUpResponse")>  _
        Function SynchKeynoteUpAsync(ByVal Username As String, ByVal Password As String, ByVal ResponseTypeRequired As Integer, ByVal IsClauseKeynote As Boolean, ByVal UserStat_MasterKeyBrand As String, ByVal UserStat_MasterKeyVersion As String, ByVal SpecGUID As String, ByVal WorkSectionGUID As String, ByVal ClauseGUID As String, ByVal KeynoteGUID As String, ByVal KeynoteID_Custom As String, ByVal KeynoteText As String, ByVal PeopleGUID_UpdatedBy As String, ByVal IsDeleted As Boolean, ByVal IsActive As Boolean) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
        
        ''' <summary>
        ''' The lightest call here needs only credentials and the document GUID, which makes it a
        ''' cheap query for the last-updated value.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://online.masterspec.co.nz/svc/IMasterKey2/GetSpecDocLastUpdated", ReplyAction:="http://online.masterspec.co.nz/svc/IMasterKey2/GetSpecDocLastUpdatedResponse")>  _
        Function GetSpecDocLastUpdated(ByVal Username As String, ByVal Password As String, ByVal SpecGUID As String) As System.Xml.Linq.XElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://online.masterspec.co.nz/svc/IMasterKey2/GetSpecDocLastUpdated", ReplyAction:="http://online.masterspec.co.nz/svc/IMasterKey2/GetSpecDocLastUpdatedResponse")>  _
        Function GetSpecDocLastUpdatedAsync(ByVal Username As String, ByVal Password As String, ByVal SpecGUID As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement)
    End Interface
    
    ''' <summary>
    ''' DebuggerStepThrough makes the debugger step over these forwarding methods instead of into
    ''' them.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")>  _
    Public Class MasterKey2Client
        Inherits System.ServiceModel.ClientBase(Of SelneTix.CalnonorSvr.IMasterKey2)
        Implements SelneTix.CalnonorSvr.IMasterKey2
        
        ''' <summary>
        ''' With no arguments, ClientBase looks up the endpoint for this contract in configuration
        ''' and throws if it finds none or more than one.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Chooses one named endpoint element when configuration holds several for this contract.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String)
            MyBase.New(endpointConfigurationName)
        End Sub
        
        ''' <summary>
        ''' Keeps the binding from the named endpoint but replaces its address with the given
        ''' string.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As String)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' Same as the string form, but takes a ready EndpointAddress object.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' Needs no configuration file; the caller supplies the binding and address in code.
        ''' </summary>
        Public Sub New(ByVal binding As System.ServiceModel.Channels.Binding, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(binding, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' ClientBase creates the channel the first time Channel is read. Communication, timeout
        ''' and fault exceptions reach the caller unchanged, and after a communication failure this
        ''' client instance is faulted and should be replaced.
        ''' </summary>
        Public Function GetSpecDocList(ByVal Username As String, ByVal Password As String, ByVal SpecGUID As String, ByVal UserStat_MasterKeyBrand As String, ByVal UserStat_MasterKeyVersion As String, ByVal UserStat_CADDesc As String, ByVal UserStat_OS As String) As System.Xml.Linq.XElement Implements SelneTix.CalnonorSvr.IMasterKey2.GetSpecDocList
            Return MyBase.Channel.GetSpecDocList(Username, Password, SpecGUID, UserStat_MasterKeyBrand, UserStat_MasterKeyVersion, UserStat_CADDesc, UserStat_OS)
        End Function
        
        ''' <summary>
        ''' Returns the channel's task without awaiting it, so errors only surface when the caller
        ''' awaits the task.
        ''' </summary>
        Public Function GetSpecDocListAsync(ByVal Username As String, ByVal Password As String, ByVal SpecGUID As String, ByVal UserStat_MasterKeyBrand As String, ByVal UserStat_MasterKeyVersion As String, ByVal UserStat_CADDesc As String, ByVal UserStat_OS As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements SelneTix.CalnonorSvr.IMasterKey2.GetSpecDocListAsync
            Return MyBase.Channel.GetSpecDocListAsync(Username, Password, SpecGUID, UserStat_MasterKeyBrand, UserStat_MasterKeyVersion, UserStat_CADDesc, UserStat_OS)
        End Function
        
        Public Function GetSpecDoc(ByVal Username As String, ByVal Password As String, ByVal SpecGUID As String, ByVal UserStat_MasterKeyBrand As String, ByVal UserStat_MasterKeyVersion As String) As System.Xml.Linq.XElement Implements SelneTix.CalnonorSvr.IMasterKey2.GetSpecDoc
            Return MyBase.Channel.GetSpecDoc(Username, Password, SpecGUID, UserStat_MasterKeyBrand, UserStat_MasterKeyVersion)
        End Function
        
        Public Function GetSpecDocAsync(ByVal Username As String, ByVal Password As String, ByVal SpecGUID As String, ByVal UserStat_MasterKeyBrand As String, ByVal UserStat_MasterKeyVersion As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements SelneTix.CalnonorSvr.IMasterKey2.GetSpecDocAsync
            Return MyBase.Channel.GetSpecDocAsync(Username, Password, SpecGUID, UserStat_MasterKeyBrand, UserStat_MasterKeyVersion)
        End Function
        
        ''' <summary>
        ''' Passes the arguments straight through in declaration order; nothing is checked or
        ''' defaulted here.
        ''' </summary>
        Public Function SynchKeynoteUp(ByVal Username As String, ByVal Password As String, ByVal ResponseTypeRequired As Integer, ByVal IsClauseKeynote As Boolean, ByVal UserStat_MasterKeyBrand As String, ByVal UserStat_MasterKeyVersion As String, ByVal SpecGUID As String, ByVal WorkSectionGUID As String, ByVal ClauseGUID As String, ByVal KeynoteGUID As String, ByVal KeynoteID_Custom As String, ByVal KeynoteText As String, ByVal PeopleGUID_UpdatedBy As String, ByVal IsDeleted As Boolean, ByVal IsActive As Boolean) As System.Xml.Linq.XElement Implements SelneTix.CalnonorSvr.IMasterKey2.SynchKeynoteUp
            Return MyBase.Channel.SynchKeynoteUp(Username, Password, ResponseTypeRequired, IsClauseKeynote, UserStat_MasterKeyBrand, UserStat_MasterKeyVersion, SpecGUID, WorkSectionGUID, ClauseGUID, KeynoteGUID, KeynoteID_Custom, KeynoteText, PeopleGUID_UpdatedBy, IsDeleted, IsActive)
        End Function
        
        Public Function SynchKeynoteUpAsync(ByVal Username As String, ByVal Password As String, ByVal ResponseTypeRequired As Integer, ByVal IsClauseKeynote As Boolean, ByVal UserStat_MasterKeyBrand As String, ByVal UserStat_MasterKeyVersion As String, ByVal SpecGUID As String, ByVal WorkSectionGUID As String, ByVal ClauseGUID As String, ByVal KeynoteGUID As String, ByVal KeynoteID_Custom As String, ByVal KeynoteText As String, ByVal PeopleGUID_UpdatedBy As String, ByVal IsDeleted As Boolean, ByVal IsActive As Boolean) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements SelneTix.CalnonorSvr.IMasterKey2.SynchKeynoteUpAsync
            Return MyBase.Channel.SynchKeynoteUpAsync(Username, Password, ResponseTypeRequired, IsClauseKeynote, UserStat_MasterKeyBrand, UserStat_MasterKeyVersion, SpecGUID, WorkSectionGUID, ClauseGUID, KeynoteGUID, KeynoteID_Custom, KeynoteText, PeopleGUID_UpdatedBy, IsDeleted, IsActive)
        End Function
        
        ''' <summary>
        ''' Like the others, returns the reply XElement as received.
        ''' </summary>
        Public Function GetSpecDocLastUpdated(ByVal Username As String, ByVal Password As String, ByVal SpecGUID As String) As System.Xml.Linq.XElement Implements SelneTix.CalnonorSvr.IMasterKey2.GetSpecDocLastUpdated
            Return MyBase.Channel.GetSpecDocLastUpdated(Username, Password, SpecGUID)
        End Function
        
        Public Function GetSpecDocLastUpdatedAsync(ByVal Username As String, ByVal Password As String, ByVal SpecGUID As String) As System.Threading.Tasks.Task(Of System.Xml.Linq.XElement) Implements SelneTix.CalnonorSvr.IMasterKey2.GetSpecDocLastUpdatedAsync
            Return MyBase.Channel.GetSpecDocLastUpdatedAsync(Username, Password, SpecGUID)
        End Function
    End Class
End Namespace
