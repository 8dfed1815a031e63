Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.ExternalService

''' <summary>
''' External resource server "MasterKey ver 2" that serves the project's keynote table from the
''' linked specification (SharedVars.kn_NextGenDoc). Created in OnStartup, removed from the
''' service while a document opens and added back when it is open.
''' </summary>
Public Class ExtKNServer
    Implements IExternalResourceServer

    ' The same server id that ExtEvent.changeResource2 browses.
    Private Shared ReadOnly serverGuid As New Guid("c0de18ec-d48b-4db5-9403-c3362db09fe9")

    Public Function GetServerId() As Guid Implements IExternalServer.GetServerId
        Return serverGuid
    End Function

    Public Function GetServiceId() As ExternalServiceId Implements IExternalServer.GetServiceId
        Return ExternalServices.BuiltInExternalServices.ExternalResourceService
    End Function

    ' In-session paths start with this name, e.g. "MasterKey ver 2://Tower A - Main Spec.txt".
    Public Function GetName() As String Implements IExternalServer.GetName
        Return "MasterKey ver 2"
    End Function

    Public Function GetDescription() As String Implements IExternalServer.GetDescription
        Return GetName() & " keynote table server"
    End Function

    ' The vendor of the manifest and the schemas.
    Public Function GetVendorId() As String Implements IExternalServer.GetVendorId
        Return "CALRATO"
    End Function

    Public Function GetInformationLink() As String Implements IExternalServer.GetInformationLink
        Return ""
    End Function

    Public Function GetShortName() As String Implements IExternalResourceServer.GetShortName
        Return GetName()
    End Function

    Public Function GetIconPath() As String Implements IExternalResourceServer.GetIconPath
        Return ""
    End Function

    ' The resource's own path ("<ProjName> - <SpecName>.txt"); the host puts "MasterKey ver 2://" before it.
    Public Function GetInSessionPath(ByVal err As ExternalResourceReference, ByVal savedPath As String) As String Implements IExternalResourceServer.GetInSessionPath
        Return savedPath
    End Function

    Public Sub GetTypeSpecificServerOperations(ByVal extensions As ExternalResourceServerExtensions) Implements IExternalResourceServer.GetTypeSpecificServerOperations
    End Sub

    Public Function SupportsExternalResourceType(ByVal resourceType As ExternalResourceType) As Boolean Implements IExternalResourceServer.SupportsExternalResourceType
        Return resourceType = ExternalResourceTypes.BuiltInExternalResourceTypes.KeynoteTable
    End Function

    ' One resource: the linked "<ProjName> - <SpecName>.txt", as ExtEvent.changeResource2 adds it.
    Public Sub SetupBrowserData(ByVal browserData As ExternalResourceBrowserData) Implements IExternalResourceServer.SetupBrowserData
        Dim pName As String = ""
        SharedCode.readPGUIDData(pName)
        Dim prefs As New Dictionary(Of String, String)
        prefs("DBKey") = "1"
        browserData.AddResource(pName & ".txt", KeynotesDatabase.CurrentVersion, prefs)
    End Sub

    Public Function IsResourceWellFormed(ByVal extRef As ExternalResourceReference) As Boolean Implements IExternalResourceServer.IsResourceWellFormed
        Try
            Dim refInfo As IDictionary(Of String, String) = extRef.GetReferenceInformation()
            Return refInfo.ContainsKey("DBKey") AndAlso KeynotesDatabase.IsValidDBKey(refInfo("DBKey"))
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function AreSameResources(ByVal reference1 As IDictionary(Of String, String), ByVal reference2 As IDictionary(Of String, String)) As Boolean Implements IExternalResourceServer.AreSameResources
        Return reference1("DBKey") = reference2("DBKey")
    End Function

    ' Fills the keynote table from kn_NextGenDoc.
    Public Sub LoadResource(ByVal loadRequestId As Guid, ByVal resourceType As ExternalResourceType, ByVal resourceReference As ExternalResourceReference, ByVal loadContext As ExternalResourceLoadContext, ByVal loadContent As ExternalResourceLoadContent) Implements IExternalResourceServer.LoadResource
        Try
            Dim kdrlc As KeyBasedTreeEntriesLoadContent = CType(loadContent, KeyBasedTreeEntriesLoadContent)
            kdrlc.Reset()
            KeynotesDatabase.LoadKeynoteEntries(resourceReference.GetReferenceInformation()("DBKey"), kdrlc)
            kdrlc.BuildEntries()
            loadContent.LoadStatus = ExternalResourceLoadStatus.Success
        Catch ex As Exception
            Logger("ExtKNServer.LoadResource failed => " & ex.Message)
            loadContent.LoadStatus = ExternalResourceLoadStatus.Failure
        End Try
    End Sub

    ' The version stored with the reference is the server's DateUpdated stamp at the last load.
    Public Function GetResourceVersionStatus(ByVal extRef As ExternalResourceReference) As ResourceVersionStatus Implements IExternalResourceServer.GetResourceVersionStatus
        If extRef.Version = KeynotesDatabase.CurrentVersion Then
            Return ResourceVersionStatus.Current
        End If
        Return ResourceVersionStatus.OutOfDate
    End Function

End Class
