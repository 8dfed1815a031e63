' Part of the main keynote form: search highlighting and tree rebuilding, tab switching and
' layout, export of keynote records to tab-delimited files, keynote placement from the tree, and a
' reload sequence against the Revit document. Typing three or more characters restarts Tmr_Search,
' and nodes gathered in searchNodes are hung under their parents by getChildNodes, which marks
' matched text through colourSearchNode. Revit API work is not done here: the code fills fields on
' a shared handler or SharedVars and raises an ExternalEvent, and reloadKNTable waits for
' SharedVars.SharedBol to turn False. Tab clicks place SuperTabControl1 relative to LabelX1, and
' all sizing goes through ResizeControls.
Imports System.IO
Imports System.Windows.Forms
Imports Autodesk
Imports Autodesk.Revit
Imports Autodesk.Revit.ApplicationServices
Imports Autodesk.Revit.Attributes
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.UI.Events
Imports DevComponents.AdvTree

Partial Public Class frm_mewMainUI
    Inherits System.Windows.Forms.Form

#Region "Search Funtions"
    ''' <summary>
    ''' Wraps occurrences of the search term in AdvTree text markup so matches show highlighted.
    ''' Project nodes get blue bold on the whole node text, using MaskedTextBoxAdv2. Other nodes get
    ''' red bold italic in cells 1 and 2 only, using MaskedTextBoxAdv1. Example: term "wall" on
    ''' "Wall finish" misses the lower and upper forms, then the proper-case form matches, giving
    ''' "&lt;font color='blue'&gt;&lt;b&gt;Wall&lt;/b&gt;&lt;/font&gt; finish".
    ''' </summary>
    Private Sub colourSearchNode(cNode As Node, isProject As Boolean)
        Dim tBox As DevComponents.DotNetBar.Controls.MaskedTextBoxAdv
        Dim searchTerm As String = ""
        ' The project branch does no Contains pre-check; a Replace that finds nothing leaves the
        ' text unchanged.
        If isProject Then
            tBox = MaskedTextBoxAdv2
            searchTerm = tBox.Text
            cNode.Text = cNode.Text.Replace(tBox.Text.ToLower, "<font color='blue'><b>" & tBox.Text.ToLower & "</b></font>")
            cNode.Text = cNode.Text.Replace(tBox.Text.ToUpper, "<font color='blue'><b>" & tBox.Text.ToUpper & "</b></font>")
            cNode.Text = cNode.Text.Replace(StrConv(tBox.Text, VbStrConv.ProperCase), "<font color='blue'><b>" & StrConv(tBox.Text, VbStrConv.ProperCase) & "</b></font>")
        Else
            tBox = MaskedTextBoxAdv1
            searchTerm = tBox.Text
            ' The Contains test ignores case, but Replace is case-sensitive. Only the lower-case,
            ' upper-case and proper-case forms of the term get wrapped, so a match in any other
            ' casing passes the test and stays unmarked.
            If cNode.Cells(1).Text.ToLower.Contains(searchTerm.ToLower) Then
                cNode.Cells(1).Text = cNode.Cells(1).Text.Replace(searchTerm.ToLower, "<font color='red'><b><i>" & searchTerm.ToLower & "</i></b></font>")
                cNode.Cells(1).Text = cNode.Cells(1).Text.Replace(searchTerm.ToUpper, "<font color='red'><b><i>" & searchTerm.ToUpper & "</i></b></font>")
                cNode.Cells(1).Text = cNode.Cells(1).Text.Replace(StrConv(searchTerm.ToLower, VbStrConv.ProperCase), "<font color='red'><b><i>" & StrConv(searchTerm.ToLower, VbStrConv.ProperCase) & "</i></b></font>")
            End If

            ' Cell 2 is matched against SharedCode.txtFormater(searchTerm) rather than the raw
            ' term, so the three forms tried here derive from that formatted value.
            If cNode.Cells(2).Text.ToLower.Contains(searchTerm.ToLower) Then
                cNode.Cells(2).Text = cNode.Cells(2).Text.Replace(SharedCode.txtFormater(searchTerm), "<font color='red'><b><i>" & SharedCode.txtFormater(searchTerm) & "</i></b></font>")
                cNode.Cells(2).Text = cNode.Cells(2).Text.Replace(SharedCode.txtFormater(searchTerm).ToUpper, "<font color='red'><b><i>" & SharedCode.txtFormater(searchTerm).ToUpper & "</i></b></font>")
                cNode.Cells(2).Text = cNode.Cells(2).Text.Replace(StrConv(SharedCode.txtFormater(searchTerm), VbStrConv.ProperCase), "<font color='red'><b><i>" & StrConv(SharedCode.txtFormater(searchTerm), VbStrConv.ProperCase) & "</i></b></font>")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds the search tree recursively: each node in searchNodes whose cl_kn_NextGenDoc tag
    ''' names n as its KeynoteParant is coloured, when a search term exists, and added under n. The
    ''' method then descends into every child of n. Each level rescans the whole searchNodes list.
    ''' Every node there must carry a cl_kn_NextGenDoc in Tag. The recursion only ends if the
    ''' KeynoteParant links form a tree without cycles. n is untyped, so name and nodes are resolved
    ''' late at run time.
    ''' </summary>
    Private Sub getChildNodes(n)
        For Each sn As DevComponents.AdvTree.Node In searchNodes
            Dim cn As cl_kn_NextGenDoc = sn.Tag
            If cn.KeynoteParant = n.name Then
                If MaskedTextBoxAdv1.Text <> "" Then
                    colourSearchNode(sn, False)
                End If
                n.nodes.add(sn)
            End If
        Next
        ' Runs after the loop above so that the newly attached children are included and their own
        ' children get found.
        For Each sn As DevComponents.AdvTree.Node In n.nodes
            getChildNodes(sn)
        Next
    End Sub

    ''' <summary>
    ''' Returns a new grey-text, square-cornered style on each call, so nodes given it do not share
    ''' one style instance.
    ''' </summary>
    Private Function nodeStyleHighligted() As DevComponents.DotNetBar.ElementStyle
        Dim es As New DevComponents.DotNetBar.ElementStyle()
        es.Class = ""
        es.CornerType = DevComponents.DotNetBar.eCornerType.Square
        es.Name = "ElementStyleRoot"
        es.TextColor = System.Drawing.SystemColors.GrayText
        Return es
    End Function

    ''' <summary>
    ''' True when AdvTree_KNTree holds a node whose Name equals this node's Tag; the Tag is
    ''' converted to a string for the lookup.
    ''' </summary>
    Private Function doesPNode(n As Node) As Boolean
        Dim foundNode = AdvTree_KNTree.FindNodeByName(n.Tag)
        If foundNode Is Nothing Then
            Return False
        Else
            Return True
        End If
    End Function

#End Region

    ''' <summary>
    ''' Clears the search text and rebuilds the default tree skeleton: a keynote root, a project
    ''' keynotes node and a keynote tag node with its family entry. The masterKNNode and UserKNNode
    ''' fields are repointed to the new nodes.
    ''' </summary>
    Private Sub MaskedTextBoxAdv1_ButtonClearClick(sender As Object, e As System.ComponentModel.CancelEventArgs)
        MaskedTextBoxAdv1.Text = ""
        AdvTree_KNTree.Nodes.Clear()
        Dim nMSMRoot As New Node
        nMSMRoot.Text = "Dortedex Keynotes"
        nMSMRoot.Style = nodeStyleBold()
        nMSMRoot.ContextMenu = CMS_MSRMCMenu
        AdvTree_KNTree.Nodes.Add(nMSMRoot)
        masterKNNode = nMSMRoot

        ' An empty child gives the root something to expand; its real content is left to the
        ' BeforeExpand handler wired at the end.
        Dim nMSM As New Node
        nMSMRoot.Nodes.Add(nMSM)

        Dim nUser As New Node
        nUser.Text = SharedCode.txtFormater("Project Keynotes")
        nUser.Style = nodeStyleBold()
        nUser.ContextMenu = CMS_LoadCustomKeynotes
        UserKNNode = nUser
        AdvTree_KNTree.Nodes.Add(UserKNNode)

        Dim nUER As New Node
        UserKNNode.nodes.add(nUER)

        Dim nMSMTag As Node = New Node
        nMSMTag.Text = "Dortedex Keynote Tag"
        nMSMTag.Style = nodeStyleBold()
        AdvTree_KNTree.Nodes.Add(nMSMTag)

        Dim nMSMTagF As New Node
        nMSMTagF.Text = "Dortedex_KN_Tag.RFA"
        nMSMTagF.Tooltip = "Drag and Drop to load and insert Sample Keynote Tag."
        ' The family entry reacts on mouse down, not on selection, so a drag can start from it.
        AddHandler nMSMTagF.NodeMouseDown, AddressOf KNTagNodeClick
        nMSMTag.Nodes.Add(nMSMTagF)

        ' The tree starts collapsed, so the first opening of each branch goes through
        ' KN_Tree_BeforeExpand.
        AdvTree_KNTree.CollapseAll()
        AddHandler AdvTree_KNTree.BeforeExpand, AddressOf KN_Tree_BeforeExpand
    End Sub

    ''' <summary>
    ''' Debounces the search. At three or more characters each keystroke stops and restarts
    ''' Tmr_Search, so its tick fires only once typing pauses for a full interval. Shorter text
    ''' cancels any pending search. Example: "wa" stops the timer; "wal" restarts it.
    ''' </summary>
    Private Sub MaskedTextBoxAdv1_TextChanged(sender As Object, e As EventArgs)
        If MaskedTextBoxAdv1.Text.Length > 2 Then
            Tmr_Search.Stop()
            Tmr_Search.Start()
        Else
            Tmr_Search.Stop()
        End If
    End Sub

#Region "Ribbons"

    Private Sub ButtonItem3_Click(sender As Object, e As EventArgs)
        Dim fs As New frm_settings
        fs.ShowDialog()

    End Sub

    ''' <summary>
    ''' When SharedCode.showErrorDialog(1) returns False, the dockable pane registered under
    ''' SharedVars.docPaneID is hidden. Otherwise the method returns early if nothing is selected in
    ''' the tree.
    ''' </summary>
    Private Sub ButtonItem2_Click(sender As Object, e As EventArgs)

        If Not SharedCode.showErrorDialog(1) Then
            Dim p1 As Autodesk.Revit.UI.DockablePane
            p1 = SharedVars.formapp.GetDockablePane(SharedVars.docPaneID)
            p1.Hide()
        Else
            Try
                If AdvTree_KNTree.SelectedNodes.Count = 0 Then
                    Exit Sub
                End If
            Catch ex As Exception
            End Try

            Dim sNode As Node = AdvTree_KNTree.SelectedNode
            If Not sNode Is Nothing Then
                If sNode.FullPath.ToLower.StartsWith("project keynotes") Then

                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Acts only while SharedVars.SharedBol is True and stops itself first, so one refresh happens
    ''' per timer start. The label shows the keynote table's linked resource name with ".txt"
    ''' removed. Example: "Office Keynotes.txt" becomes "Office Keynotes". The Replace is
    ''' case-sensitive, so ".TXT" stays.
    ''' </summary>
    Private Sub Timer_EKNRefresh_Tick(sender As Object, e As EventArgs) Handles Timer_EKNRefresh.Tick
        If SharedVars.SharedBol Then
            Timer_EKNRefresh.Stop()
            Dim ktable As KeynoteTable = KeynoteTable.GetKeynoteTable(SharedVars.formdoc)
            Dim er As ExternalResourceReference = ktable.GetExternalResourceReference(ExternalResourceTypes.BuiltInExternalResourceTypes.KeynoteTable)
            LabelX1.Text = er.GetResourceShortDisplayName.Replace(".txt", "")
        End If
    End Sub

    ''' <summary>
    ''' Cancelling every expand keeps this tree's nodes permanently collapsed.
    ''' </summary>
    Private Sub AdvTree3_BeforeExpand_1(sender As Object, e As AdvTreeNodeCancelEventArgs)
        e.Cancel = True
    End Sub

    Private Sub frm_mewMainUI_MaximizedBoundsChanged(sender As Object, e As EventArgs) Handles Me.MaximizedBoundsChanged
    End Sub

    ''' <summary>
    ''' For every Revit version string except "2019", the form is pinned to SharedVars.WPFWidth and
    ''' WPFHeight. Setting the size raises SizeChanged again, but the second pass assigns the same
    ''' values and changes nothing.
    ''' </summary>
    Private Sub frm_mewMainUI_SizeChanged(sender As Object, e As EventArgs) Handles Me.SizeChanged
        If SharedVars.revitVer <> "2019" Then
            Me.Width = SharedVars.WPFWidth
            Me.Height = SharedVars.WPFHeight
        End If
    End Sub

    Private Sub SPlitBtn_Host_Refresh_Click(sender As Object, e As EventArgs)
    End Sub

    Private Sub SPlitBtn_Host_LostFocus(sender As Object, e As EventArgs)
        MsgBox("Lost focus")
    End Sub
#End Region

    ''' <summary>
    ''' Ctrl+double-click places the selected keynote and Shift+double-click places it in edit mode.
    ''' The node name, its tag and the parent tag go into SharedVars before Raise, because the
    ''' external event runs its handler later in Revit's API context and reads them there. A
    ''' top-level node has no parent, so the parent GUID is "". If both keys are held, both blocks
    ''' run and the fields end as the Shift block sets them.
    ''' </summary>
    Private Sub AdvTree_KNTree_NodeDoubleClick(sender As Object, e As DevComponents.AdvTree.TreeNodeMouseEventArgs)
        If My.Computer.Keyboard.CtrlKeyDown Then
            Dim KNTree As AdvTree = sender
            Dim sNode As Node = KNTree.SelectedNode
            Dim pNode As Node = sNode.Parent
            SharedVars.SharedDroppedKeyValue = sNode.Name
            SharedVars.SharedDroppedGUIDValue = sNode.Tag
            SharedVars.SharedDroppedWS_GUIDValue = If(pNode Is Nothing, "", pNode.Tag)
            SharedVars.handlerPlaceKeynote.selNode = sNode
            SharedVars.handlerPlaceKeynote.pNode = pNode
            SharedVars.handlerPlaceKeynote.editMode = False
            SharedVars.ExEventPlaceKeynote.Raise()
        End If

        If My.Computer.Keyboard.ShiftKeyDown Then
            Dim KNTree As AdvTree = sender
            Dim sNode As Node = KNTree.SelectedNode
            Dim pNode As Node = sNode.Parent
            SharedVars.SharedDroppedKeyValue = sNode.Name
            SharedVars.SharedDroppedGUIDValue = sNode.Tag
            SharedVars.SharedDroppedWS_GUIDValue = If(pNode Is Nothing, "", pNode.Tag)
            SharedVars.handlerPlaceKeynote.selNode = sNode
            SharedVars.handlerPlaceKeynote.pNode = pNode
            SharedVars.handlerPlaceKeynote.editMode = True
            SharedVars.ExEventPlaceKeynote.Raise()
        End If
    End Sub

    ''' <summary>
    ''' Writes the keynotes as a tab-separated file in the Revit keynote layout: number and text,
    ''' plus the parent key for entries not under "Root". Records with status "DuplicateWS" or
    ''' marked deleted are skipped, and the order follows SharedVars.kn_NextGenDoc. The WPF dialog
    ''' returns a nullable Boolean; cancel (False) and Nothing both take the Else branch.
    ''' </summary>
    Private Sub SplitButtonExportText_Click(sender As Object, e As EventArgs) Handles SplitButtonExportText.Click
        Dim saveFileDialog1 As New Microsoft.Win32.SaveFileDialog()

        saveFileDialog1.Filter = "Txt Files (*.txt)|*.txt"
        saveFileDialog1.Title = "Select Path and name to Export Keynote File."

        If saveFileDialog1.ShowDialog Then

            Dim sfilepath As String = Nothing

            sfilepath = saveFileDialog1.FileName

            ' The test is on the lower-cased name, so "notes" becomes "notes.txt" while
            ' "notes.TXT" is kept as is.
            If Not sfilepath.ToLower.EndsWith(".txt") Then
                sfilepath &= ".txt"
            End If

            ' Passing False for append overwrites any existing file at the path.
            Dim tw As New StreamWriter(sfilepath, False)

            For Each KeyNoteNode In SharedVars.kn_NextGenDoc
                If Not KeyNoteNode.KeynoteStatus = "DuplicateWS" Then
                    If Not KeyNoteNode.KeynoteDeleted Then
                        If KeyNoteNode.KeynoteParant = "Root" Then
                            tw.WriteLine(KeyNoteNode.KeynoteNo & vbTab & KeyNoteNode.KeynoteText)
                        Else
                            tw.WriteLine(KeyNoteNode.KeynoteNo & vbTab & KeyNoteNode.KeynoteText & vbTab & KeyNoteNode.KeynoteParant)
                        End If
                    End If
                End If
            Next
            tw.Close()
            ' Opens the written file with the program Windows associates with its extension.
            System.Diagnostics.Process.Start(sfilepath)
        Else
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Writes the same tab-separated rows as the text export, with the same filters, under an .xls
    ''' name. The content stays plain text, and the associated program opens it afterwards.
    ''' </summary>
    Private Sub SplitButtonExportExcel_Click(sender As Object, e As EventArgs) Handles SplitButtonExportExcel.Click
        Dim saveFileDialog1 As New Microsoft.Win32.SaveFileDialog()

        saveFileDialog1.Filter = "Excel Files (*.xls)|*.xls"
        saveFileDialog1.Title = "Select Path and name to Export Keynote File."

        If saveFileDialog1.ShowDialog Then


            Dim sfilepath As String = Nothing

            sfilepath = saveFileDialog1.FileName

            If Not sfilepath.ToLower.EndsWith(".xls") Then
                sfilepath &= ".xls"
            End If

            Dim tw As New StreamWriter(sfilepath, False)

            For Each KeyNoteNode In SharedVars.kn_NextGenDoc
                If Not KeyNoteNode.KeynoteStatus = "DuplicateWS" Then
                    If Not KeyNoteNode.KeynoteDeleted Then
                        If KeyNoteNode.KeynoteParant = "Root" Then
                            tw.WriteLine(KeyNoteNode.KeynoteNo & vbTab & KeyNoteNode.KeynoteText)
                        Else
                            tw.WriteLine(KeyNoteNode.KeynoteNo & vbTab & KeyNoteNode.KeynoteText & vbTab & KeyNoteNode.KeynoteParant)
                        End If
                    End If
                End If
            Next
            tw.Close()
            System.Diagnostics.Process.Start(sfilepath)
        Else
            Exit Sub
        End If
    End Sub

    Private Sub SuperTabItem1_Click(sender As Object, e As EventArgs) Handles SuperTabItem1.Click
        tab1Click()
    End Sub

    ''' <summary>
    ''' Shows the first tab without Bar1. Since scale is the label height divided by 28, 28 * scale
    ''' equals the label height, so the tab control starts right below LabelX1. Example: height 42
    ''' gives scale 1.5 and y = 42. The label shows the name returned through readPGUIDData only
    ''' when the returned GUID is not Nothing.
    ''' </summary>
    Private Sub tab1Click()
        Timer_RefreshCheck.Stop()
        Bar1.Visible = False
        Dim scale As Double = LabelX1.Size.Height / 28
        SuperTabControl1.Location = New System.Drawing.Point(2, 28 * scale)
        ResizeControls()
        If LabelX1.Text = "Project Unassigned to Specification" Then
            Dim pName As String = ""
            Dim pGUID = SharedCode.readPGUIDData(pName)
            If Not pGUID Is Nothing Then
                LabelX1.Text = pName
            End If
        Else
            Dim wsName As String = ""
            Dim wsGUID = SharedCode.readPGUIDData(wsName)
            If Not wsGUID Is Nothing Then
                LabelX1.Text = wsName
            End If
        End If
        ' With no user name saved, the settings form must complete first; if its run returns False
        ' the worker is not started.
        If My.Settings.sUserName = "" Then
            Dim frmS As New frm_settings
            If Not frmS.run Then
                Exit Sub
            End If
        End If
        ' BGWType is set before the worker starts. The IsBusy guard matters because RunWorkerAsync
        ' throws on a worker that is already running.
        BGWType = 0
        If Not BackgroundWorker1.IsBusy Then
            BackgroundWorker1.RunWorkerAsync()
        End If
    End Sub

    Private Sub SuperTabItem2_Click(sender As Object, e As EventArgs) Handles SuperTabItem2.Click
        tab2Click(False, False)
    End Sub

    ''' <summary>
    ''' Shows the keynote tab with Bar1 visible. At 56 * scale the tab control sits two label
    ''' heights down, leaving room for the bar. Timer_RefreshCheck is stopped and restarted so its
    ''' interval counts from now. With expand, the open branches are recorded and the tree is
    ''' cleared, which forces the rebuild below; the branches are reopened afterwards. forceRefresh
    ''' only matters when the tree is not empty, and that path has no error handling.
    ''' </summary>
    Private Sub tab2Click(expand As Boolean, forceRefresh As Boolean)

        Timer_RefreshCheck.Stop()
        Timer_RefreshCheck.Start()
        Bar1.Visible = True
        Dim scale As Double = LabelX1.Size.Height / 28
        SuperTabControl1.Location = New System.Drawing.Point(2, 56 * scale)
        ResizeControls()
        Dim wsName As String = ""
        Dim wsGUID = SharedCode.readPGUIDData(wsName)
        If Not wsGUID Is Nothing Then
            LabelX1.Text = wsName
        End If
        If expand Then
            getExpandedNodes()
            AdvTree_KNTree.Nodes.Clear()
        End If

        If AdvTree_KNTree.Nodes.Count = 0 Then
            Try
                refreshKBPalletteNew()

                If expand Then
                    refreshCurrentlyExpandedNodes()
                End If

            Catch ex As Exception
                shared_Error.errorReport(ex)
            End Try
        Else
            If forceRefresh Then
                refreshKBPalletteNew()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Refreshes the label from readPGUIDData on each hover. The name is changed only when a GUID
    ''' comes back.
    ''' </summary>
    Private Sub TxtBX_SpecName_MouseEnter(sender As Object, e As EventArgs) Handles LabelX1.MouseEnter

        If LabelX1.Text = "Project Unassigned to Specification" Then
            Dim pName As String = ""
            If Not SharedCode.readPGUIDData(pName) Is Nothing Then
                Dim pName2 As String = ""
                SharedCode.readPGUIDData(pName2)
                LabelX1.Text = pName2
            End If
        Else
            Dim wsName As String = ""
            If Not SharedCode.readPGUIDData(wsName) Is Nothing Then
                Dim wsName2 As String = ""
                SharedCode.readPGUIDData(wsName2)
                LabelX1.Text = wsName2
            End If
        End If
    End Sub

    Private Sub TxtBX_SpecName_SizeChanged(sender As Object, e As EventArgs) Handles LabelX1.SizeChanged
        ResizeControls()
    End Sub

    Private Sub SuperTabItem3_Click(sender As Object, e As EventArgs) Handles SuperTabItem3.Click

        Bar1.Visible = False
        Dim scale As Double = LabelX1.Size.Height / 28
        SuperTabControl1.Location = New System.Drawing.Point(2, 28 * scale)
        ResizeControls()
    End Sub

    Private Sub SuperTabItem4_Click(sender As Object, e As EventArgs) Handles SuperTabItem4.Click

        Bar1.Visible = False
        Dim scale As Double = LabelX1.Size.Height / 28
        SuperTabControl1.Location = New System.Drawing.Point(2, 28 * scale)
        ResizeControls()
    End Sub

    Private Sub SuperTabItem5_Click(sender As Object, e As EventArgs) Handles SuperTabItem5.Click

        Bar1.Visible = False
        Dim scale As Double = LabelX1.Size.Height / 28
        SuperTabControl1.Location = New System.Drawing.Point(2, 28 * scale)
        ResizeControls()
    End Sub

    Private Sub BottomPLaceholder_SizeChanged(sender As Object, e As EventArgs) Handles BottomPLaceholder.SizeChanged
        ResizeControls()
    End Sub

    Private Sub BottomPLaceholder_LocationChanged(sender As Object, e As EventArgs) Handles BottomPLaceholder.LocationChanged
        ResizeControls()
    End Sub

    ''' <summary>
    ''' Lays out the bottom area. The progress bar sits 2 px right of and 8 px above
    ''' BottomPLaceholder and takes AdvTree_SpecList's width. The tab control stretches down to 6 px
    ''' above the bar. Example: placeholder at y = 500 and tab control at y = 42 give a bar at 492
    ''' and a tab height of 492 - 6 - 42 = 444.
    ''' </summary>
    Public Sub ResizeControls()
        ProgressBarX1.Location = New System.Drawing.Point(BottomPLaceholder.Location.X + 2, BottomPLaceholder.Location.Y - 8)
        ProgressBarX1.Width = AdvTree_SpecList.Width
        SuperTabControl1.Height = ProgressBarX1.Location.Y - 6 - SuperTabControl1.Location.Y
        SuperTabControl1.Width = LabelX1.Width - 4
    End Sub


    ''' <summary>
    ''' Reports the sync state from SharedVars.wasReloadSucessfull. When out of sync, the message
    ''' names the user who holds the keynote table element under worksharing.
    ''' </summary>
    Private Sub ProgressBarX1_MouseClick(sender As Object, e As MouseEventArgs) Handles ProgressBarX1.MouseClick
        If SharedVars.wasReloadSucessfull Then
            MessageBox.Show("MasterKey and NextGen2 are in sync and linked sucessfully with each other.", "MasterKey Status.", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Else

            Dim ktable As KeynoteTable = KeynoteTable.GetKeynoteTable(SharedCode.get_cDoc())
            Dim OwnedbyUser As String = ""
            Const S1 As String = "The MasterKey Addin and NextGen2 server are currently out of synchronisation and you may note that parts of the Revit and MasterKey keynotes do not current match." & vbNewLine & vbNewLine & "This is because user – "
            Const S2 As String = " currently owns the central model keynote table and other team members cannot write to it until it is released."
            Const S3 As String = vbNewLine & vbNewLine & "However, MasterKey continues to allow you to add, edit and place keynotes as it will save your changes and then update them to the project models and drawing views when you complete a save to central." & vbNewLine & vbNewLine & "Please save to central at regular intervals to safeguard your work."

            ' GetCheckoutStatus fills OwnedbyUser through its out parameter. The table id comes
            ' from SharedCode.get_cDoc() but is checked in the active document, so both are taken
            ' to be the same document.
            WorksharingUtils.GetCheckoutStatus(SharedVars.formapp.ActiveUIDocument.Document, ktable.Id, OwnedbyUser)
            Dim S4 As String = S1 & OwnedbyUser & S2 & S3

            MessageBox.Show(S4, "MasterKey Status.", MessageBoxButtons.OK, MessageBoxIcon.Information)

        End If

    End Sub

    ''' <summary>
    ''' Runs on BackgroundWorker1, since it reports progress through it; the percent is always 0 and
    ''' the text travels in progressMessageTxt. Each Revit step sets SharedBol True, names the
    ''' command in handler.bttonClick and raises ExEvent. The first step then polls every 100 ms
    ''' until SharedBol turns False, blocking only the worker thread, and has no timeout.
    ''' </summary>
    Private Sub reloadKNTable()
        SharedCode.Logger("In reload KN table")
        progressMessageTxt = "Checking exisiting Elements in Revit."
        BackgroundWorker1.ReportProgress(0)
        SharedVars.SharedBol = True
        handler.bttonClick = "getMKElements"
        ExEvent.Raise()
        Dim i As Integer = 0
        While SharedVars.SharedBol
            System.Threading.Thread.Sleep(100)
            i += 1
        End While
        SharedCode.Logger("Past getMKElements")
        SharedCode.Logger("wasReloadSucessfull = " & SharedVars.wasReloadSucessfull.ToString())
        If SharedVars.wasReloadSucessfull Then
            ' After a good element check while a document is opening, the suppress process is
            ' ended and autoCloseDialog gets the Revit version name with spaces turned into "|",
            ' plus "&Cancel".
            If SharedVars.isDocOpening Then
                SharedCode.killSuppressProcess()
                SharedVars.isDocOpening = False
                Dim lineList1 As New List(Of String)
                Dim revitVer As String = SharedCode.get_cDoc().Application.VersionName.Replace(" ", "|")
                lineList1.Add(revitVer)
                lineList1.Add("&Cancel")
                SharedCode.autoCloseDialog(lineList1, True)
            End If

            SharedCode.Logger("past kill suppressor")
            progressMessageTxt = "Reloading Revit Keynote Table."
            BackgroundWorker1.ReportProgress(0)
            ' This second request is raised without waiting, so the method logs, calls
            ' setBackColour and returns before the resource reload has run.
            SharedVars.SharedBol = True
            handler.bttonClick = "reloadResource"
            ExEvent.Raise()
            SharedCode.Logger("Finished loop reload & reconcile")
        End If
        SharedCode.Logger("finished reconciling elements.")
        setBackColour()
    End Sub


End Class
