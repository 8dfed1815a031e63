Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.ExternalService
Imports Autodesk.Revit.UI
Imports MasterKeyver2_2021

' The add-in's start as ExtApp.OnStartup, ApplicationInitialized and DocumentOpened join it, without the
' WPF-bound parts: the updaters and the keynote server registered with the stand-in host, the instance
' folder, and one open, active document. Dispose forgets all of it again. The session is shared state:
' the test classes using it are in one collection, so they never run side by side.
Friend Class AddinSession
    Implements IDisposable

    ' tests/data/full_<SpecGuid>.xml: a downloaded specification (jobs.md 11.2)
    Public Const SpecGuid As String = "7e3a9c41-5b2d-4f10-9c8e-2a61d0b4f001"

    Public ReadOnly Ctrl As New Autodesk.Revit.ApplicationServices.ControlledApplication
    Public ReadOnly Doc As New Document
    Public ReadOnly UiApp As UIApplication
    Public ReadOnly Folder As String

    Public Sub New()
        Forget()
        ' OnStartup
        SharedVars.RevitInstanceGUID = Guid.NewGuid().ToString
        SharedVars.revitVer = Ctrl.VersionNumber
        Folder = FileIO.SpecialDirectories.Temp & "\masterKey\" & SharedVars.RevitInstanceGUID
        Directory.CreateDirectory(Folder)
        SharedCode.createVerInfo(Ctrl)
        setupUpdater.setUpUpdater()
        Dim masterKeyUpdater As New KNParmUpdater
        SharedVars.updaterId = masterKeyUpdater.GetUpdaterId()
        If Not UpdaterRegistry.IsUpdaterRegistered(SharedVars.updaterId) Then
            UpdaterRegistry.RegisterUpdater(masterKeyUpdater, True)
            UpdaterRegistry.SetIsUpdaterOptional(SharedVars.updaterId, True)
            SharedCode.setUpdaterTriggers()
        End If
        SharedVars.mkServer = New ExtKNServer
        ' ApplicationInitialized
        SharedVars.formapp = New UIApplication(Ctrl.Application)
        UiApp = SharedVars.formapp
        SharedCode.createPDataSchema()
        SharedCode.createDataSchema()
        ' DocumentOpened, then the document becomes the active one
        ResourceService.AddServer(CType(SharedVars.mkServer, IExternalServer))
        UIApplication.SetActiveDocument(Doc)
        SharedVars.formdoc = Doc
        ' a downloaded specification in the instance folder
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "full_" & SpecGuid & ".xml"), Path.Combine(Folder, "full_" & SpecGuid & ".xml"))
    End Sub

    Private Shared ReadOnly Property ResourceService As ExternalService
        Get
            Return ExternalServiceRegistry.GetService(ExternalServices.BuiltInExternalServices.ExternalResourceService)
        End Get
    End Property

    ' Host and shared state back to a fresh session.
    Private Shared Sub Forget()
        UIApplication.ResetSession()
        UpdaterRegistry.UnregisterUpdater(New KNParmUpdater().GetUpdaterId())
        UpdaterRegistry.UnregisterUpdater(New KNTagsUpdater().GetUpdaterId())
        If SharedVars.mkServer IsNot Nothing Then ResourceService.RemoveServer(CType(SharedVars.mkServer, IExternalServer).GetServerId())
        SharedVars.kn_NextGenDoc = New List(Of cl_kn_NextGenDoc)
        SharedVars.kn_CurrentDoc = New List(Of cl_kn_CurrentDoc)
        SharedVars.mk_ServerSideDataUpdated = ""
        SharedVars.txtFormat = 0
        SharedVars.SharedDroppedNode = Nothing
        SharedVars.ManRefresh = False
        SharedVars.formdoc = Nothing
        TaskDialog.TestAnswers.Clear()
        TaskDialog.LastShown = Nothing
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Forget()
        Try
            Directory.Delete(Folder, True)
        Catch ex As Exception
        End Try
    End Sub
End Class
