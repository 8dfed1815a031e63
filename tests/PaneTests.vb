Imports System.Configuration
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports DevComponents.AdvTree
Imports DevComponents.DotNetBar
Imports MasterKeyver2_2021
Imports Form = System.Windows.Forms.Form

' The dockable pane frm_mewMainUI on the DevComponents replacement. Each test makes the pane as
' frm_NewUIWPF does (New, TopLevel False, no border, placed in a host control and shown); its Load
' cannot run here (it creates ExtEvent, whose WPF fields do not load under Mono), so Show reports a
' TypeLoadException through Application.ThreadException and the pane is used without its Load.
Public Class PaneTests
    Implements IDisposable, IClassFixture(Of SpecServiceFixture)

    Private Const SpecGuid As String = "7e3a9c41-5b2d-4f10-9c8e-2a61d0b4f001"

    Private ReadOnly host As New Form With {.Width = 420, .Height = 740}
    Private ReadOnly pane As frm_mewMainUI
    Private ReadOnly service As SpecServiceFixture

    Public Sub New(service As SpecServiceFixture)
        Me.service = service
        ' The size frm_NewUIWPF's SizeChanged stores; the pane snaps to it.
        SharedVars.WPFWidth = 400 : SharedVars.WPFHeight = 700
        ' Offline, so expanding a node does not start the background server check (P22).
        SharedVars.internetConnectionAvaiable = False
        SharedVars.Searching = False
        SharedVars.wasReloadSucessfull = True
        SharedVars.txtFormat = 0
        pane = New frm_mewMainUI
        pane.TopLevel = False
        pane.FormBorderStyle = FormBorderStyle.None
        host.Controls.Add(pane)
        host.Show()
        Dim loadError As Exception = Nothing
        Dim onError As ThreadExceptionEventHandler = Sub(s, e) loadError = e.Exception
        AddHandler Application.ThreadException, onError
        pane.Show()
        pane.CreateControl()
        RemoveHandler Application.ThreadException, onError
        Assert.IsType(Of TypeLoadException)(loadError)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        host.Close()
        host.Dispose()
        SharedVars.kn_NextGenDoc = New List(Of cl_kn_NextGenDoc)
        SharedVars.formdoc = Nothing
        SharedVars.formapp = Nothing
        SharedVars.wasReloadSucessfull = True
        UIApplication.ResetSession()
    End Sub

    ' The user's earlier download: full_<guid>.xml in the instance folder, read by get_KN_NextGenDoc.
    Private Shared Sub LoadSpec()
        SharedVars.RevitInstanceGUID = Guid.NewGuid.ToString
        Dim folder As String = Path.Combine(Path.GetTempPath(), "masterKey", SharedVars.RevitInstanceGUID)
        Directory.CreateDirectory(folder)
        File.Copy(DataFile("full_" & SpecGuid & ".xml"), Path.Combine(folder, "full_" & SpecGuid & ".xml"))
        SharedVars.kn_NextGenDoc = SharedCode.get_KN_NextGenDoc(SpecGuid)
    End Sub

    Private Shared Function DataFile(name As String) As String
        Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", name)
    End Function

    Private Shared Function Settings() As ApplicationSettingsBase
        Return MasterKeyver2_2021.My.MySettings.Default
    End Function

    Private Sub ClickTab(name As String)
        DirectCast(pane.SuperTabControl1.Controls.Find(name, True)(0), Button).PerformClick()
    End Sub

    Private Function Root(name As String) As Node
        Return pane.AdvTree_KNTree.Nodes.Cast(Of Node)().First(Function(n) n.Name = name)
    End Function

    Private Shared Function Keys(nodes As NodeCollection) As String
        Return String.Join(",", nodes.Cast(Of Node)().Select(Function(n) n.Name))
    End Function

    ' Runs click on this thread, closes the MessageBox it opens and returns its text (Mono's
    ' MessageBoxForm keeps it in msgbox_text).
    Private Shared Function AnswerMessageBox(click As Action) As String
        Dim text As String = Nothing
        Dim tm As New System.Windows.Forms.Timer With {.Interval = 100}
        AddHandler tm.Tick,
            Sub()
                Dim box As Form = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Modal)
                If box Is Nothing Then Exit Sub
                tm.Stop()
                Try
                    text = CStr(box.GetType.GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box))
                Finally
                    box.Close()
                End Try
            End Sub
        tm.Start()
        click()
        tm.Stop()
        Return text
    End Function

    <Fact>
    Public Sub P6_KeynotesTab_ShowsRootEntriesWithCellsTooltipsAndDuplicates()
        LoadSpec()
        ClickTab("SuperTabItem2")

        Assert.True(pane.Bar1.Visible)
        Assert.Equal("F10,F20,F20,Project Keynotes", Keys(pane.AdvTree_KNTree.Nodes))
        Dim f10 As Node = Root("F10")
        Assert.Equal("F10", f10.Cells(1).Text)
        Assert.Equal(" - Steel framing", f10.Cells(2).Text)
        Assert.Equal(1, f10.Nodes.Count)
        Assert.Equal("", Root("Project Keynotes").Cells(2).Text)
        Dim info As SuperTooltipInfo = pane.SuperTooltip1.GetSuperTooltip(CType(f10.Tag, cl_kn_NextGenDoc).superToolTipProv)
        Assert.Equal("F10", info.HeaderText)
        Assert.Equal("Steel framing", info.BodyText)
        ' Both work sections numbered F20 are greyed.
        For Each dup In pane.AdvTree_KNTree.Nodes.Cast(Of Node)().Where(Function(n) n.Name = "F20")
            Assert.Equal("DuplicateWS", CType(dup.Tag, cl_kn_NextGenDoc).KeynoteStatus)
            Assert.StartsWith("<font color='silver'>", dup.Cells(1).Text)
        Next

        ' After a failed reload each entry is looked up by key in the model's keynote table: the
        ' clause F10_4.120 is there with its text and stays as it was; the duplicate is not and
        ' shows its status.
        Dim model As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString & ".xml")
        File.WriteAllText(model, "<Model><KeynoteTable><Entry key=""F10_4.120"" text=""Bolted connections""/></KeynoteTable></Model>")
        Dim doc As Document = Document.Open(model)
        File.Delete(model)
        UIApplication.SetActiveDocument(doc)
        SharedVars.formapp = New UIApplication(New Autodesk.Revit.ApplicationServices.Application())
        SharedVars.wasReloadSucessfull = False
        pane.MaskedTextBoxAdv1.ButtonClear.PerformClick()
        Dim f20 As Node = Root("F20")
        info = pane.SuperTooltip1.GetSuperTooltip(CType(f20.Tag, cl_kn_NextGenDoc).superToolTipProv)
        Assert.EndsWith("   Status: Out of Sync", info.FooterText)
        Assert.Contains("#FC973D", f20.Cells(1).Text)
        Root("F10").Expand()
        Assert.Equal("F10_4.120", Root("F10").Nodes(0).Cells(1).Text)
    End Sub

    <Fact>
    Public Sub P7_Expand_ReplacesPlaceholderWithChildrenInOrder_DeletedShownDeleted()
        LoadSpec()
        ClickTab("SuperTabItem2")
        Dim f10 As Node = Root("F10")
        f10.Expand()
        Assert.Equal("F10_4.120,F10_4.130", Keys(f10.Nodes))
        Dim clause As Node = f10.Nodes(0)
        Assert.Equal(" - Bolted connections", clause.Cells(2).Text)
        Assert.Equal(1, clause.Nodes.Count)

        clause.Expand()
        Assert.Equal(3, clause.Nodes.Count)
        Dim live As Node = clause.Nodes(0), deleted As Node = clause.Nodes(1)
        Assert.Equal("F10_4.120A", live.Name)
        Assert.Equal("<font color='blue'> - M16 bolts</font>", live.Cells(2).Text)
        Dim info As SuperTooltipInfo = pane.SuperTooltip1.GetSuperTooltip(CType(live.Tag, cl_kn_NextGenDoc).superToolTipProv)
        Assert.Equal("  Jo Bloggs - 2021-03-04 10:11:12", info.FooterText)
        Assert.Equal("F10_4.120B", deleted.Name)
        Assert.Contains("<strike> - M12 bolts</strike>", deleted.Cells(2).Text)
        Assert.False(deleted.Cells(2).Enabled)
        Assert.Contains("Reinstate", deleted.Cells(3).Text)
        Assert.Equal("new", clause.Nodes(2).Cells(1).Name)

        ' A duplicate work section shows one message in place of its clauses.
        Dim f20 As Node = Root("F20")
        f20.Expand()
        Assert.Equal(1, f20.Nodes.Count)
        Assert.Contains("Duplicate", f20.Nodes(0).Cells(1).Text)
    End Sub

    <Fact>
    Public Sub P9_SearchKeynotes_ShowsMatchesWithParents_ClearRestores()
        LoadSpec()
        ClickTab("SuperTabItem2")
        Dim box = pane.MaskedTextBoxAdv1

        box.Text = "bolts"
        box.ButtonCustom.PerformClick()
        Assert.True(SharedVars.Searching)
        Assert.Equal("F10", Keys(pane.AdvTree_KNTree.Nodes))
        Dim f10 As Node = pane.AdvTree_KNTree.Nodes(0)
        Assert.Equal("F10_4.120", Keys(f10.Nodes))
        Assert.Equal("F10_4.120A,F10_4.120B", Keys(f10.Nodes(0).Nodes))
        Assert.Contains("<font color='red'>", f10.Nodes(0).Nodes(0).Cells(2).Text)
        Assert.True(f10.Nodes(0).Expanded)

        box.ButtonClear.PerformClick()
        Assert.False(SharedVars.Searching)
        Assert.Equal("F10,F20,F20,Project Keynotes", Keys(pane.AdvTree_KNTree.Nodes))

        ' Empty text changes nothing; a text that matches nothing leaves the tree empty.
        box.ButtonCustom.PerformClick()
        Assert.Equal(4, pane.AdvTree_KNTree.Nodes.Count)
        box.Text = "no such keynote"
        box.ButtonCustom.PerformClick()
        Assert.Equal(0, pane.AdvTree_KNTree.Nodes.Count)
    End Sub

    ' The project list as the user's earlier step left it: getProjectListFromNextGen runs the real
    ' connector against the service replacement (SpecServiceFixture), whose data gets two more rows:
    ' a second specification of Tower A and an archived project.
    Private Sub LoadProjectList()
        Dim n As Integer = 0
        For Each row In {"Tower A|Fitout Spec|Being Edited", "Old Depot|Base Spec|Archived"}
            Dim v = row.Split("|"c)
            n += 1
            Dim spec As New XElement("Spec", New XElement("SpecGUID", "pane-spec-" & n), New XElement("ProjectName", v(0)), New XElement("ProjectGUID", "p"),
                                     New XElement("SpecName", v(1)), New XElement("Status", v(2)), New XElement("Version", "1"), New XElement("DateUpdated", "2021-03-04T10:11:12+13:00"),
                                     New XElement("Owner", "x"), New XElement("PracticeGUID", "pr-1"), New XElement("PracticeName", "Acme Architects"))
            Call New XElement("SpecDocument", spec).Save(Path.Combine(service.DataFolder, "pane_spec" & n & ".xml"))
        Next
        Dim s = Settings()
        Dim saved = New Object() {s("sUserName"), s("sPassword"), s("sInstallFolder"), SharedVars.revitVer}
        Try
            SpecService.Subscribe("pane.tester")
            s("sUserName") = "pane.tester" : s("sPassword") = "pw"
            s("sInstallFolder") = service.ConnectorFolder & Path.DirectorySeparatorChar : SharedVars.revitVer = ""
            SharedVars.RevitInstanceGUID = Guid.NewGuid.ToString
            Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "masterKey", SharedVars.RevitInstanceGUID))
            Assert.Equal(4, SharedCode.getProjectListFromNextGen(False).Count)
        Finally
            s("sUserName") = saved(0) : s("sPassword") = saved(1) : s("sInstallFolder") = saved(2) : SharedVars.revitVer = saved(3)
        End Try
    End Sub

    <Fact>
    Public Sub P3_SearchSpecifications_ShowsOnlyMatchingProjectsByStatus_ClearRestores()
        LoadProjectList()
        Dim box = pane.MaskedTextBoxAdv2
        Dim tree = pane.AdvTree_SpecList
        Dim show = Function(g As Node) String.Join(";", g.Nodes.Cast(Of Node)().Select(Function(p) p.Text & ":" & String.Join(",", p.Nodes.Cast(Of Node)().Select(Function(x) x.Text))))

        ' A spec name match shows only the matching specs; Archived is never filtered.
        box.Text = "fitout"
        box.ButtonCustom.PerformClick()
        Assert.Equal("Acme Architects - Specifications", tree.Nodes(0).Text)
        Dim groups As NodeCollection = tree.Nodes(1).Nodes
        Assert.Equal("Being Edited,Completed,Archived", String.Join(",", groups.Cast(Of Node)().Select(Function(n) n.Text)))
        Assert.Equal("Tower A:<font color='blue'><b>Fitout</b></font> Spec", show(groups(0)))
        Assert.Equal("City Library:Interior <font color='blue'><b>Fitout</b></font>", show(groups(1)))
        Assert.Equal("Old Depot:Base Spec", show(groups(2)))
        Assert.True(groups(0).Expanded)
        Assert.False(groups(1).Expanded)

        ' A project name match shows the whole project.
        box.Text = "tower"
        box.ButtonCustom.PerformClick()
        groups = tree.Nodes(1).Nodes
        Assert.Equal("<font color='blue'><b>Tower</b></font> A:Fitout Spec,Main Spec", show(groups(0)))
        Assert.Equal("", show(groups(1)))

        box.ButtonClear.PerformClick()
        groups = tree.Nodes(1).Nodes
        Assert.Equal("", box.Text)
        Assert.Equal("Tower A:Fitout Spec,Main Spec", show(groups(0)))
        Assert.Equal("City Library:Interior Fitout", show(groups(1)))
        Assert.Equal("Old Depot:Base Spec", show(groups(2)))
    End Sub

    <Fact>
    Public Sub P13_PlacementMode_SetsTooltipAndSavesSetting()
        Dim s = Settings()
        Dim saved = s("sIsElementMode")
        Dim split = DirectCast(DirectCast(pane.Bar1, ToolStrip).Items("SPlitBtn_Host"), ToolStripSplitButton)
        Try
            split.DropDownItems("SplitBtn_Material").PerformClick()
            Assert.Equal("Material Keynote Mode", pane.SPlitBtn_Host.Tooltip)
            s.Reload()
            Assert.Equal("Material", s("sIsElementMode"))

            split.DropDownItems("PlitBtn_User").PerformClick()
            Assert.Equal("User Keynote Mode", pane.SPlitBtn_Host.Tooltip)

            split.DropDownItems("SplitBtn_Element").PerformClick()
            Assert.Equal("Element Keynote Mode", pane.SPlitBtn_Host.Tooltip)
            s.Reload()
            Assert.Equal("Element", s("sIsElementMode"))
        Finally
            s("sIsElementMode") = saved
            s.Save()
        End Try
    End Sub

    <Fact>
    Public Sub P15_LinkStatus_SetBackColour_ClickTellsSyncOrTableOwner()
        Dim doc As New Document() With {.IsWorkshared = True}
        KeynoteTable.GetKeynoteTable(doc).Owner = "Sam Smith"
        UIApplication.SetActiveDocument(doc)
        SharedVars.formapp = New UIApplication(New Autodesk.Revit.ApplicationServices.Application())
        SharedVars.formdoc = doc
        ClickTab("SuperTabItem2")
        Dim setBackColour As MethodInfo = GetType(frm_mewMainUI).GetMethod("setBackColour", BindingFlags.NonPublic Or BindingFlags.Instance)
        Dim linked As ToolStripItem = DirectCast(pane.Bar1, ToolStrip).Items("Btn_Linked")

        ' The last reload failed: broken link; the click names who holds the keynote table.
        SharedVars.wasReloadSucessfull = False
        setBackColour.Invoke(pane, Nothing)
        Assert.True(pane.Btn_Linked.Visible)
        Dim text As String = AnswerMessageBox(Sub() linked.PerformClick())
        Assert.Contains("This is because user – Sam Smith currently owns the central model keynote table", text)

        ' A synchronisation with central marks the link as good again.
        pane.Application_DocumentSyncedWithCentral(doc.Application, New Autodesk.Revit.DB.Events.DocumentSynchronizedWithCentralEventArgs(doc))
        text = AnswerMessageBox(Sub() linked.PerformClick())
        Assert.StartsWith("MasterKey and NextGen2 are in sync", text)

        ' A document that is not workshared hides the button.
        doc.IsWorkshared = False
        setBackColour.Invoke(pane, Nothing)
        Assert.False(pane.Btn_Linked.Visible)
    End Sub

    <Fact>
    Public Sub X4_LegacyKeynoteFile_FileReleasedOnError_TwoColumnLinesSkipped()
        Dim folder As String = SpecServiceFixture.NewTempFolder()
        Dim kn As String = Path.Combine(folder, "kn.txt")
        File.WriteAllText(kn, "#Dortedex Specific Keynotes" & vbLf)
        Dim savedKN As String = SharedVars.docKNPathLoc
        Try
            ' Reading the file fails (its spec export is missing): the error is reported and the
            ' file is released.
            SharedVars.docKNPathLoc = kn
            TaskDialog.TestAnswers.Enqueue(TaskDialogResult.Ok)
            pane.refreshKBPallette()
            Assert.Contains("calnonorSpecexport.xml", TaskDialog.LastShown.MainContent)
            File.WriteAllText(kn, "")

            ' A user keynote line with a number and a title only is not a child; the others are.
            Dim lines = CType(GetType(frm_mewMainUI).GetField("allKNLines", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(pane), List(Of String))
            lines.AddRange({"PK3" & vbTab & "Third" & vbTab & "PK", "PK2" & vbTab & "Top note", "PK1" & vbTab & "First" & vbTab & "PK"})
            Dim pk As New Node With {.Tag = New List(Of String) From {"PK"}}
            TaskDialog.LastShown = Nothing
            TaskDialog.TestAnswers.Enqueue(TaskDialogResult.Ok)
            GetType(frm_mewMainUI).GetMethod("cKNExpanded_click", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(pane, {pk, Nothing})
            Assert.Null(TaskDialog.LastShown)
            Assert.Equal("PK1 First,PK3 Third", String.Join(",", pk.Nodes.Cast(Of Node)().Select(Function(n) n.Text)))
        Finally
            TaskDialog.TestAnswers.Clear()
            TaskDialog.LastShown = Nothing
            SharedVars.docKNPathLoc = savedKN
            Directory.Delete(folder, True)
        End Try
    End Sub

    ' P19 from the keynote context menu. With no keynote selected the menu stays shut. A delete
    ' runs the upload on BackgroundWorker1; here its DoWork cannot even load (it names the WPF-bound
    ' ExtEvent), so the run ends with an error, which is reported, and the pane is set back to ready.
    <Fact>
    Public Sub P19_DeleteKeynote_MenuNeedsSelection_FailedUploadReportedAndPaneReset()
        LoadSpec()
        ClickTab("SuperTabItem2")
        pane.AdvTree_KNTree.SelectedNode = Nothing
        pane.CMS_KeynoteOP.Show(pane.AdvTree_KNTree, New System.Drawing.Point(5, 5))
        Assert.False(pane.CMS_KeynoteOP.Visible)

        Dim f10 As Node = Root("F10")
        f10.Expand()
        f10.Nodes(0).Expand()
        pane.AdvTree_KNTree.SelectedNode = f10.Nodes(0).Nodes(0)
        Dim s = Settings()
        Dim probe = s("sConnectionProbeUrl")
        Try
            s("sConnectionProbeUrl") = "http://127.0.0.1:" & service.Port & "/"
            SharedVars.internetConnectionDialogClicked = True
            ' one answer for the upload, one for the keynote table reload it starts
            TaskDialog.TestAnswers.Enqueue(TaskDialogResult.Ok) : TaskDialog.TestAnswers.Enqueue(TaskDialogResult.Ok)
            TaskDialog.LastShown = Nothing
            ' A modal form keeps this thread's messages going until both runs have ended.
            Dim wait As New Form With {.ShowInTaskbar = False}
            Dim tm As New System.Windows.Forms.Timer With {.Interval = 50}
            Dim until As DateTime = DateTime.Now.AddSeconds(20)
            AddHandler tm.Tick, Sub()
                                    If (TaskDialog.TestAnswers.Count = 0 AndAlso Not pane.BackgroundWorker1.IsBusy) OrElse DateTime.Now > until Then wait.Close()
                                End Sub
            AddHandler wait.Shown, Sub() pane.DeleteToolStripMenuItem.PerformClick()
            tm.Start()
            wait.ShowDialog()
            tm.Stop()
            Assert.Equal("MasterKey Ready…", pane.ProgressBarX1.Text)
            Assert.Equal("Error Report", TaskDialog.LastShown.Title)
        Finally
            s("sConnectionProbeUrl") = probe
            TaskDialog.TestAnswers.Clear()
        End Try
    End Sub
End Class
