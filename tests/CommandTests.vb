Imports System.Threading
Imports System.Windows.Forms
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports MasterKeyver2_2021

' The add-in's commands run as the host runs them (IExternalCommand.Execute with the open document), behind the
' WPF-bound start: each test sets the state ExtApp.OnStartup sets. Dialogs are answered by the test.
Public Class CommandTests
    Implements IClassFixture(Of SpecServiceFixture)

    Private ReadOnly service As SpecServiceFixture

    Public Sub New(service As SpecServiceFixture)
        Me.service = service
    End Sub

    ' Runs run() on an STA thread; every form that opens is handed once to answer (a message box is closed), and a
    ' form still open 10 s later is closed. seen gets the title of each form.
    Private Shared Function WithForms(Of T)(run As Func(Of T), answer As Action(Of Form), Optional seen As List(Of String) = Nothing) As T
        Dim result As T = Nothing
        Dim failure As Exception = Nothing
        Dim th As New Thread(
            Sub()
                Dim answered As New List(Of Form)
                Dim started As DateTime = DateTime.Now
                Dim tm As New System.Windows.Forms.Timer With {.Interval = 200}
                AddHandler tm.Tick,
                    Sub()
                        For Each f As Form In Application.OpenForms.Cast(Of Form)().Where(Function(x) x.Visible).ToList()
                            If answered.Contains(f) Then
                                If (DateTime.Now - started).TotalSeconds > 10 Then f.Close()
                                Continue For
                            End If
                            answered.Add(f)
                            If seen IsNot Nothing Then seen.Add(f.Text)
                            Try
                                If f.Name.StartsWith("frm_") Then answer(f) Else f.Close()
                            Catch ex As Exception
                                failure = ex
                                f.Close()
                            End Try
                        Next
                    End Sub
                tm.Start()
                Try
                    result = run()
                Catch ex As Exception
                    failure = ex
                End Try
                tm.Stop()
            End Sub)
        th.IsBackground = True
        th.SetApartmentState(ApartmentState.STA)
        th.Start()
        Assert.True(th.Join(30000), "a dialog did not close")
        If failure IsNot Nothing Then Throw New Exception(failure.Message, failure)
        Return result
    End Function

    Private Shared Function Ctl(f As Form, name As String) As Control
        Return f.Controls.Find(name, True)(0)
    End Function

    Private Shared Function Settings() As Global.MasterKeyver2_2021.My.MySettings
        Return Global.MasterKeyver2_2021.My.MySettings.Default
    End Function

    ' The host's part: a session with the document open and active.
    Private Shared Function CommandData(doc As Document) As ExternalCommandData
        UIApplication.ResetSession()
        UIApplication.SetActiveDocument(doc)
        Return New ExternalCommandData(New UIApplication(doc.Application))
    End Function

    Private Shared Function SampleModel() As Document
        Return New Autodesk.Revit.ApplicationServices.Application().OpenDocumentFile(
            Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "stubs", "RevitHost", "sample_model.xml"))
    End Function

    Private Shared Function RunSettings(answer As Action(Of Form)) As Result
        Return WithForms(Function() New settings().Execute(CommandData(SampleModel()), "", New ElementSet), answer)
    End Function

    ' R2: the Settings button; OK saves what was typed, and a fresh settings object reads it back from the file.
    <Fact>
    Public Sub Settings_OK_SavesTypedValues()
        Dim user As String = "user" & DateTime.Now.Ticks.ToString()
        Dim old As New List(Of Object) From {Settings().sUserName, Settings().sPassword, Settings().iRefreshFocus4, Settings().bAutoReloadKNTable4}
        Dim r As Result = RunSettings(
            Sub(f)
                Ctl(f, "txt_UserName").Text = user
                Ctl(f, "txt_Password").Text = "pw1"
                CType(Ctl(f, "num_RefreshFocus"), NumericUpDown).Value = 45
                CType(Ctl(f, "chk_AutoReload"), CheckBox).Checked = False
                CType(Ctl(f, "btn_OK"), Button).PerformClick()
            End Sub)
        Assert.Equal(Result.Succeeded, r)
        Dim saved As New Global.MasterKeyver2_2021.My.MySettings
        Assert.Equal(user, saved.sUserName)
        Assert.Equal("pw1", saved.sPassword)
        Assert.Equal(45, saved.iRefreshFocus4)
        Assert.False(saved.bAutoReloadKNTable4)
        Settings().sUserName = old(0) : Settings().sPassword = old(1) : Settings().iRefreshFocus4 = old(2) : Settings().bAutoReloadKNTable4 = old(3)
        Settings().Save()
    End Sub

    ' R2, cancel: what was typed is dropped.
    <Fact>
    Public Sub Settings_Cancel_LeavesThem()
        Dim old As String = Settings().sUserName
        Settings().sUserName = "kept"
        Dim r As Result = RunSettings(
            Sub(f)
                Assert.Equal("kept", Ctl(f, "txt_UserName").Text)
                Ctl(f, "txt_UserName").Text = "typed"
                CType(Ctl(f, "btn_Cancel"), Button).PerformClick()
            End Sub)
        Assert.Equal(Result.Succeeded, r)
        Assert.Equal("kept", Settings().sUserName)
        Settings().sUserName = old
    End Sub

    ' K1: with the session folder OnStartup makes, the fix writes the table's entries to tmpknFile.txt and loads the
    ' table back from that file; "don't show this again" on the warning clears bFamFiXwarningForm.
    <Fact>
    Public Sub FamilyFix_WritesTempKeynotesAndLoadsThemBack()
        SharedVars.RevitInstanceGUID = Guid.NewGuid().ToString()
        Dim folder As String = Path.Combine(Path.GetTempPath(), "masterKey", SharedVars.RevitInstanceGUID)
        Directory.CreateDirectory(folder)
        Settings().bFamFiXwarningForm = True
        Dim doc As Document = SampleModel()
        Dim seen As New List(Of String)
        Try
            Dim r As Result = WithForms(Function() New FamilyFixCommand().Execute(CommandData(doc), "", New ElementSet),
                Sub(f)
                    CType(Ctl(f, "chk_DontShow"), CheckBox).Checked = True
                    CType(Ctl(f, "btn_OK"), Button).PerformClick()
                End Sub, seen)
            Assert.Equal(Result.Succeeded, r)
            Assert.Equal({"F10" & vbTab & "Steel framing" & vbTab, "F10_4.120" & vbTab & "Bolted connections" & vbTab & "F10",
                          "PK" & vbTab & "Project Keynotes" & vbTab, "PK1" & vbTab & "Site specific note" & vbTab & "PK"},
                         File.ReadAllLines(Path.Combine(folder, "tmpknFile.txt")))
            Dim table As KeynoteTable = KeynoteTable.GetKeynoteTable(doc)
            Assert.EndsWith("tmpknFile.txt", table.GetExternalResourceReference(ExternalResourceTypes.BuiltInExternalResourceTypes.KeynoteTable).InSessionPath)
            Assert.Equal(4, table.GetKeyBasedTreeEntries().Count())
            Assert.True(SharedVars.disabledFix)
            Assert.Same(doc, SharedVars.disabledDoc)
            Assert.Equal("sample_keynotes", SharedVars.disabledDocName)
            Assert.False(Settings().bFamFiXwarningForm)
            Assert.Contains("Family Edit", seen)
        Finally
            Settings().bFamFiXwarningForm = True
            Directory.Delete(folder, True)
        End Try
    End Sub

    ' K1, warning cancelled with "don't show this again" ticked: nothing is written, the table keeps its keynote
    ' file and the warning stays on.
    <Fact>
    Public Sub FamilyFix_WarningCancelled_ChangesNothing()
        SharedVars.RevitInstanceGUID = Guid.NewGuid().ToString()
        SharedVars.disabledFix = False
        Settings().bFamFiXwarningForm = True
        Dim doc As Document = SampleModel()
        WithForms(Function() New FamilyFixCommand().Execute(CommandData(doc), "", New ElementSet),
                  Sub(f)
                      CType(Ctl(f, "chk_DontShow"), CheckBox).Checked = True
                      CType(Ctl(f, "btn_Cancel"), Button).PerformClick()
                  End Sub)
        Assert.False(SharedVars.disabledFix)
        Assert.True(Settings().bFamFiXwarningForm)
        Assert.EndsWith("sample_keynotes.txt", KeynoteTable.GetKeynoteTable(doc).GetExternalResourceReference(ExternalResourceTypes.BuiltInExternalResourceTypes.KeynoteTable).InSessionPath)
    End Sub

    Private Class TestPaneProvider
        Implements IDockablePaneProvider
        Public Sub SetupDockablePane(data As DockablePaneProviderData) Implements IDockablePaneProvider.SetupDockablePane
        End Sub
    End Class

    ' R1: the "MasterKey" button acts on the pane OnStartup registered only for a registered account. One the
    ' service does not subscribe is checked again (the real connector), gets the failed-login dialog and the pane
    ' stays as it was; subscribed by the test, the next click shows the pane, and the one after hides it.
    <Fact>
    Public Sub ExtCmdShow_TogglesRegisteredPane_OnlyForRegisteredAccount()
        Dim data As ExternalCommandData = CommandData(SampleModel())
        SharedVars.docPaneID = New DockablePaneId(New Guid(SharedVars.SharedGUID))
        Dim uiCtrl As New UIControlledApplication(New Autodesk.Revit.ApplicationServices.ControlledApplication())
        uiCtrl.RegisterDockablePane(SharedVars.docPaneID, "MasterKey", New TestPaneProvider)
        Dim pane As DockablePane = uiCtrl.GetDockablePane(SharedVars.docPaneID)
        pane.Hide()
        SharedVars.RevitInstanceGUID = Guid.NewGuid().ToString()
        Dim folder As String = Path.Combine(Path.GetTempPath(), "masterKey", SharedVars.RevitInstanceGUID)
        Dim saved As New List(Of Object) From {Settings().sUserName, Settings().sPassword, Settings().sInstallFolder, SharedVars.revitVer}
        Try
            Settings().sUserName = "mk" & Guid.NewGuid().ToString("N").Substring(0, 10) : Settings().sPassword = "secret"
            Settings().sInstallFolder = service.ConnectorFolder & Path.DirectorySeparatorChar : SharedVars.revitVer = ""
            Directory.CreateDirectory(folder)
            SharedVars.Registered = False
            TaskDialog.LastShown = Nothing
            TaskDialog.TestAnswers.Enqueue(TaskDialogResult.Ok)
            Assert.Equal(Result.Cancelled, New ExtCmd_Show().Execute(data, "", New ElementSet))
            Assert.Equal("Failed Login", TaskDialog.LastShown.Title)
            Assert.False(pane.IsShown())

            SpecService.Subscribe(Settings().sUserName)
            Assert.Equal(Result.Succeeded, New ExtCmd_Show().Execute(data, "", New ElementSet))
            Assert.True(pane.IsShown())
            Assert.Equal(Result.Succeeded, New ExtCmd_Show().Execute(data, "", New ElementSet))
            Assert.False(pane.IsShown())
        Finally
            Settings().sUserName = saved(0) : Settings().sPassword = saved(1) : Settings().sInstallFolder = saved(2) : SharedVars.revitVer = saved(3)
            TaskDialog.TestAnswers.Clear()
            Directory.Delete(folder, True)
        End Try
    End Sub

    ' R1, no pane registered (as under Mono, where OnStartup cannot run): the command's own failure path.
    <Fact>
    Public Sub ExtCmdShow_UnregisteredPane_Cancelled()
        Dim data As ExternalCommandData = CommandData(SampleModel())
        SharedVars.Registered = True
        SharedVars.docPaneID = New DockablePaneId(New Guid(SharedVars.SharedGUID))
        Assert.Equal(Result.Cancelled, New ExtCmd_Show().Execute(data, "", New ElementSet))
    End Sub

End Class
