' Event handlers for the keynote form's menus, buttons, tree and timers. Each keynote tree node
' keeps a cl_kn_NextGenDoc in its Tag, with cell 1 holding the number and cell 2 the
' markup-formatted text. Edit, delete and reinstate change both the node and that object, then
' store the edited cell and GUID in editedCell and editedCellGUID, set BGWType to 3 and start
' BackgroundWorker1 to carry the change on. The two refresh buttons raise the Revit external
' event, reload the project keynotes and rebuild the palette. Timer_RefreshCheck starts periodic
' BackgroundWorker2 runs, and a delay timer shows each node's tooltip after the mouse rests on it.
Imports System.ComponentModel
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Events
Imports Autodesk.Revit.DB.ExternalService
Imports Autodesk.Revit.DB.ExtensibleStorage
Imports System.Security.Permissions
Imports DevComponents.AdvTree
Imports DevComponents.DotNetBar.SuperGrid
Imports DevComponents.DotNetBar
Imports System.Text.RegularExpressions
Imports System.ServiceModel
Imports System.Xml
Imports MasterKeyver2_2021.MKSvr


Partial Public Class frm_mewMainUI
    Inherits System.Windows.Forms.Form

#Region "top nav tab 3"
    ''###########################################################################
    '' Delete keynote 
    Private Sub ButtonItem4_Click_1(sender As Object, e As EventArgs)
        ' Delete is refused with an error box when no node is selected or the keynote type is
        ' neither CBICustom nor UserCustom. Only the CBICustom branch marks the keynote and starts
        ' the worker.
        Dim currNode As Node = Nothing
        currNode = AdvTree_KNTree.SelectedNode
        If currNode IsNot Nothing Then
            Dim tmpKN As cl_kn_NextGenDoc
            tmpKN = currNode.Tag
            If (tmpKN.KeynoteType = "CBICustom") Or (tmpKN.KeynoteType = "UserCustom") Then

                If tmpKN.KeynoteType = "CBICustom" Then
                    tmpKN.KeynoteDeleted = True
                    ' Strips the blue " - " font wrapper so the cell holds plain text before
                    ' setNodeInfoDeleted and formatNodeTxt restyle it as deleted.
                    currNode.Cells(2).Text = currNode.Cells(2).Text.Replace("<font color='blue'> - ", "")
                    currNode.Cells(2).Text = currNode.Cells(2).Text.Replace("</font>", "")
                    setNodeInfoDeleted(currNode, True)
                    editedCell = currNode.Cells(2)
                    editedCellGUID = tmpKN.KeynoteGUID
                    formatNodeTxt(currNode, "")
                    ' BGWType tells BackgroundWorker1 which job to run; 3 is the value every edit,
                    ' delete and reinstate in this file uses with editedCell and editedCellGUID.
                    BGWType = 3
                    ' RunWorkerAsync throws if the worker is already running, so a new run is only
                    ' started when it is idle.
                    If Not BackgroundWorker1.IsBusy = True Then

                        BackgroundWorker1.RunWorkerAsync()
                    End If
                Else

                End If
            Else
                MessageBox.Show("You must first select a Clause Keynote or Specification Keynote to delete.", "No Keynote Selected.", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End If
        Else
            MessageBox.Show("You must first select a Clause Keynote or Specification Keynote to delete.", "No Keynote Selected.", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If
    End Sub

    '' Settings tab 3
    Private Sub ButtonItem3_Click_1(sender As Object, e As EventArgs) Handles ButtonItem3.Click
        Dim frmSettHandel As New frm_settings
        frmSettHandel.ShowDialog()
        ' Stopping and starting again applies the interval just saved in the dialog and restarts
        ' the countdown. The setting is in seconds, so 30 gives 30000 ms.
        Timer_RefreshCheck.Stop()
        Timer_RefreshCheck.Interval = My.Settings.iRefreshFocus4 * 1000
        Timer_RefreshCheck.Start()
    End Sub

    Private Sub TestExportToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles TestExportToolStripMenuItem.Click
        MsgBox("here")
        ' Fetches the spec document list through the MKSvr service client with fixed arguments and
        ' writes the returned XElement to a local XML file, showing message boxes before and
        ' after.
        Dim client As MKSvr.SpecDocExportClient = Nothing
        Try
            client = New MKSvr.SpecDocExportClient()
            Dim docLst As XElement = client.GetSpecDocList("test.user@mail.example", "PASSWORD_PLACEHOLDER", "", "1", "MKVerNo1", "RevitVerNo1", "WinVerNo1")
            docLst.Save("c:\temp\MKProjLst.xml")
            client.Close()
        Catch ex As Exception
            ' Abort rather than Close on failure, because Close on a faulted channel can itself
            ' throw; the client is closed normally only after a successful save.
            If client IsNot Nothing Then client.Abort()

            MsgBox(ex.Message)
            MsgBox(ex.StackTrace)
        End Try

        MsgBox("done")


    End Sub

#End Region
    '#########################################################################################################################

    Private Sub ButtonItem1_Click(sender As Object, e As EventArgs) Handles ButtonItem1.Click
        Logger("refresh button clicked.")
        ' Clears the idle flag and raises the external event so Revit runs the handler with
        ' bttonClick set to "isRevitIdol" in its own API context.
        isRevitIdol = False
        handler.bttonClick = "isRevitIdol"
        ExEvent.Raise()

        getProjectListFromNextGen(False)
        ' Marks this refresh as manual and reports the link as in sync, which is the state
        ' Btn_Linked reads.
        manRefreshBtnClick = True
        wasReloadSucessfull = True
        Dim projectGUID = readPGUIDData("")
        Logger("Project guid => " & projectGUID)
        Dim b As Boolean
        ' The cached keynote list is replaced only when a project GUID was read and the download
        ' reports success. Otherwise the old kn_NextGenDoc list stays in place.
        If projectGUID IsNot Nothing Then
            b = downloadNextGenProjectKN(projectGUID)
            If b = True Then
                Logger("Downloaded Project")
                kn_NextGenDoc.Clear()
                kn_NextGenDoc = get_KN_NextGenDoc(projectGUID)
            End If
        End If
        ' Expanded nodes are read before the palette is rebuilt, and refreshCurrentlyExpandedNodes
        ' runs after it, so the rebuild happens between the two.
        getExpandedNodes()
        Logger("Finished getting expanded nodes.")
        refreshKBPalletteNew()
        Logger("Finished refresh KB Pallette.")
        refreshCurrentlyExpandedNodes()
        mk_ServerSideDataUpdated = "OutOfDate"
        reloadrevitKNTable()
    End Sub

    Private Sub DeleteToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles DeleteToolStripMenuItem.Click
        ' When the last known state is offline, the connection is probed again. The handler quits
        ' silently if still offline; otherwise it records the connection and restarts the refresh
        ' timer.
        If internetConnectionAvaiable = False Then
            If Not IsConnectionAvailable() = True Then
                Exit Sub
            Else
                internetConnectionAvaiable = True
                Me.Timer_RefreshCheck.Start()
            End If
        End If
        Dim currNode As Node = Nothing
        currNode = AdvTree_KNTree.SelectedNode
        If currNode IsNot Nothing Then
            Dim tmpKN As cl_kn_NextGenDoc
            tmpKN = currNode.Tag
            If (tmpKN.KeynoteType = "CBICustom") Or (tmpKN.KeynoteType = "UserCustom") Then

                ' Both keynote types go through the same steps. The keynote object is flagged
                ' deleted, the cell markup is stripped and restyled, and the change is handed to
                ' BackgroundWorker1.
                If tmpKN.KeynoteType = "CBICustom" Then
                    tmpKN.KeynoteDeleted = True
                    currNode.Cells(2).Text = currNode.Cells(2).Text.Replace("<font color='blue'> - ", "")
                    currNode.Cells(2).Text = currNode.Cells(2).Text.Replace("</font>", "")
                    setNodeInfoDeleted(currNode, True)
                    editedCell = currNode.Cells(2)
                    editedCellGUID = tmpKN.KeynoteGUID
                    formatNodeTxt(currNode, "")
                    BGWType = 3
                    If Not BackgroundWorker1.IsBusy = True Then

                        BackgroundWorker1.RunWorkerAsync()
                    End If
                Else

                    tmpKN.KeynoteDeleted = True
                    currNode.Cells(2).Text = currNode.Cells(2).Text.Replace("<font color='blue'> - ", "")
                    currNode.Cells(2).Text = currNode.Cells(2).Text.Replace("</font>", "")
                    setNodeInfoDeleted(currNode, True)
                    editedCell = currNode.Cells(2)
                    editedCellGUID = tmpKN.KeynoteGUID
                    formatNodeTxt(currNode, "")
                    BGWType = 3
                    If Not BackgroundWorker1.IsBusy = True Then

                        BackgroundWorker1.RunWorkerAsync()
                    End If

                End If
            Else
                MessageBox.Show("You must first select a Clause Keynote or Specification Keynote to delete.", "No Keynote Selected.", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End If
        Else
            MessageBox.Show("You must first select a Clause Keynote or Specification Keynote to delete.", "No Keynote Selected.", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If
    End Sub

    Private Sub Timer_RefreshCheck_Tick(sender As Object, e As EventArgs) Handles Timer_RefreshCheck.Tick
        ' For every Revit version except "2016", the interval is re-read from settings each tick,
        ' so a changed setting takes effect on the next cycle without a restart.
        If Not revitVer = "2016" Then
            Timer_RefreshCheck.Interval = My.Settings.iRefreshFocus4 * 1000
        End If

        ' BackgroundWorker2 is started only while the tab named SuperTabItem2 is selected and the
        ' worker is idle. Ticks on other tabs, or during a run, do nothing.
        If SuperTabControl1.SelectedTab.Name = "SuperTabItem2" Then
            If BackgroundWorker2.IsBusy Then
                'don't run again
            Else
                BackgroundWorker2.RunWorkerAsync()
            End If
        End If
    End Sub

#Region "miles"
    Private Sub ToolStripMenuItem3_Click(sender As Object, e As EventArgs) Handles ToolStripMenuItem3.Click
        If internetConnectionAvaiable = False Then
            If Not IsConnectionAvailable() = True Then
                Exit Sub
            Else
                internetConnectionAvaiable = True
                Me.Timer_RefreshCheck.Start()
            End If
        End If
        Dim currentNode As Node = AdvTree_KNTree.SelectedNode

        ' Cells 1 and 2 are kept as references so the edited values can be written back to the
        ' same node after the dialog closes.
        Dim TextCell As Cell = currentNode.Cells(2)
        Dim NumCell As Cell = currentNode.Cells(1)
        ' Removes the blue and #FC973D font tags in both letter cases so the dialog receives the
        ' bare keynote number.
        Dim NumOldCell As String = currentNode.Cells(1).Text.Replace("<font color='blue'>", "")
        NumOldCell = NumOldCell.Replace("<FONT COLOR='BLUE'>", "")
        NumOldCell = NumOldCell.Replace("<font color=" & Chr(34) & "#FC973D" & Chr(34) & ">", "")
        NumOldCell = NumOldCell.Replace("<FONT COLOR=" & Chr(34) & "#FC973D" & Chr(34) & ">", "")
        NumOldCell = NumOldCell.Replace("</font>", "")
        NumOldCell = NumOldCell.Replace("</FONT>", "")
        Dim TextOldCell As String = currentNode.Cells(2).Text.Replace("<font color='blue'> - ", "")
        TextOldCell = TextOldCell.Replace("<FONT COLOR='BLUE'> - ", "")
        TextOldCell = TextOldCell.Replace("<font color=" & Chr(34) & "#FC973D" & Chr(34) & "> - ", "")
        TextOldCell = TextOldCell.Replace("<FONT COLOR=" & Chr(34) & "#FC973D" & Chr(34) & "> - ", "")
        TextOldCell = TextOldCell.Replace("</font>", "")
        TextOldCell = TextOldCell.Replace("</FONT>", "")
        ' Collapses doubled ampersands to one and drops the nested red bold-italic wrapper so the
        ' dialog shows the plain text.
        TextOldCell = TextOldCell.Replace("&&", "&")
        TextOldCell = TextOldCell.Replace("<font color='red'><b><i><font color='red'><b><i>", "")
        TextOldCell = TextOldCell.Replace("</i></b></i></b>", "")
        Dim frmEditHandel As New frm_editKN
        Dim result As String = Nothing

        Dim nxtGenkn As cl_kn_NextGenDoc = currentNode.Tag
        ' For UserCustom keynotes, the dialog gets every other keynote number in kn_NextGenDoc.
        ' The node's own number is left out, so keeping it unchanged does not match the list. CBI
        ' keynotes get no list and the other flag set.
        If nxtGenkn.KeynoteType = "UserCustom" Then
            Dim validOtherKeyList = New List(Of String)
            For Each kn In kn_NextGenDoc
                If Not kn.KeynoteNo = NumOldCell Then
                    validOtherKeyList.Add(kn.KeynoteNo)
                End If
            Next
            result = frmEditHandel.editKN(NumOldCell, TextOldCell, validOtherKeyList, "Edit Custom Keynote", False, False)
        Else
            result = frmEditHandel.editKN(NumOldCell, TextOldCell, Nothing, "Edit CBI Keynote", True, False)
        End If

        If Not result Is Nothing Then
            ' editKN returns "number*text", for example "A12*Concrete slab" gives "A12" and
            ' "Concrete slab". A result with no "*" makes parts(1) throw; a further "*" stays in
            ' the text.
            Dim parts() As String = Split(result, "*", 2)

            Dim newNumCell As String = parts(0)
            Dim newTextCell As String = parts(1)

            ' currentKNitem and currentKNitem2 are the same Tag object. After txtFormater restyles
            ' cell 2, the formatted cell text is copied back, so the object ends up holding the
            ' formatted text.
            Dim currentKNitem As cl_kn_NextGenDoc = currentNode.Tag
            currentKNitem.KeynoteText = newTextCell
            currentKNitem.KeynoteNo = newNumCell
            TextCell.Text = newTextCell
            NumCell.Text = newNumCell
            editedCell = currentNode.Cells(2)
            currentNode.Cells(2).Text = txtFormater(currentNode.Cells(2).Text)

            Dim currentKNitem2 As cl_kn_NextGenDoc = currentNode.Tag
            editedCellGUID = currentKNitem2.KeynoteGUID
            currentKNitem2.KeynoteText = currentNode.Cells(2).Text
            currentKNitem2.KeynoteNo = currentNode.Cells(1).Text
            BGWType = 3
            If Not BackgroundWorker1.IsBusy = True Then
                BackgroundWorker1.RunWorkerAsync()
            End If
        Else
            ' A Nothing result means the dialog was cancelled, so neither the node nor the keynote
            ' changes.
            Exit Sub
        End If

    End Sub

    Private Sub ReinstateToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ReinstateToolStripMenuItem.Click
        If internetConnectionAvaiable = False Then
            If Not IsConnectionAvailable() = True Then
                Exit Sub
            Else
                internetConnectionAvaiable = True
                Me.Timer_RefreshCheck.Start()
            End If
        End If
        Dim currentNode As Node = AdvTree_KNTree.SelectedNode
        ' Strips the silver strike-through wrapper that marks a deleted keynote, leaving the plain
        ' text.
        currentNode.Cells(2).Text = currentNode.Cells(2).Text.Replace("<font color='silver'><i><strike> - ", "")
        currentNode.Cells(2).Text = currentNode.Cells(2).Text.Replace("</strike></i></font>", "")
        Dim cKn As cl_kn_NextGenDoc = currentNode.Tag
        ' A fresh cl_kn_NextGenDoc with KeynoteDeleted False replaces the Tag instead of changing
        ' the old object. It copies GUID, number, parent, text and type, but not the tooltip
        ' provider.
        Dim newkn As New cl_kn_NextGenDoc
        newkn.KeynoteDeleted = False
        newkn.KeynoteGUID = cKn.KeynoteGUID
        newkn.KeynoteNo = cKn.KeynoteNo
        newkn.KeynoteParant = cKn.KeynoteParant
        newkn.KeynoteText = cKn.KeynoteText
        newkn.KeynoteType = cKn.KeynoteType
        currentNode.Tag = newkn
        editedCell = currentNode.Cells(2)
        editedCellGUID = newkn.KeynoteGUID
        setNodeInfoDeleted(currentNode, False)
        ' Removing the fourth cell brings the count back to 3, which CMS_KeynoteOP_Opening reads
        ' as a live keynote, so Delete and Edit are enabled again and Reinstate is disabled.
        currentNode.Cells.Remove(currentNode.Cells.Item(3))
        BGWType = 3
        If Not BackgroundWorker1.IsBusy = True Then
            BackgroundWorker1.RunWorkerAsync()
        End If
    End Sub

    Private Sub ToolStripMenuItem4_Click(sender As Object, e As EventArgs) Handles ToolStripMenuItem4.Click
        ' Reloads the project list before tab1Click so the tab shows the updated projects.
        getProjectListFromNextGen(False)
        tab1Click()
    End Sub

    Private Sub CMS_KeynoteOP_Opening(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles CMS_KeynoteOP.Opening
        Dim curentNode = AdvTree_KNTree.SelectedNode
        ' Every action needs a selected keynote, so without one the menu stays shut.
        If curentNode Is Nothing Then e.Cancel = True : Exit Sub
        Try
            ' Nodes whose number cell starts with the #FC973D font tag are read-only, so all three
            ' actions are disabled. The Try also absorbs a missing cell 1.
            If curentNode.Cells(1).Text.StartsWith("<font color=" & Chr(34) & "#FC973D") Then
                ReinstateToolStripMenuItem.Enabled = False
                DeleteToolStripMenuItem.Enabled = False
                ToolStripMenuItem3.Enabled = False

                Exit Sub
            End If
        Catch ex As Exception

        End Try

        ' A node with exactly 3 cells counts as live and offers edit and delete. Any other count
        ' counts as deleted and offers only reinstate.
        If curentNode.Cells.Count = 3 Then

            ReinstateToolStripMenuItem.Enabled = False
            DeleteToolStripMenuItem.Enabled = True
            ToolStripMenuItem3.Enabled = True
        Else
            ReinstateToolStripMenuItem.Enabled = True
            DeleteToolStripMenuItem.Enabled = False
            ToolStripMenuItem3.Enabled = False
        End If

    End Sub

#End Region

    Private Sub Btn_Linked_Click(sender As Object, e As EventArgs) Handles Btn_Linked.Click
        ' After a successful reload a plain in-sync message is shown. Otherwise the message names
        ' the user that GetCheckoutStatus reports as owning the keynote table element in the
        ' active document.
        If wasReloadSucessfull = True Then
            MessageBox.Show("MasterKey and NextGen2 are in sync and linked sucessfully with each other.", "MasterKey Status.", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Else
            ' The keynote table is taken from cDoc, while checkout status is queried on the active
            ' UI document; the owner name comes back through the out argument.
            Dim kbPub As KeynoteTable = KeynoteTable.GetKeynoteTable(cDoc)
            Dim wasCheckedoutByother As String = ""
            WorksharingUtils.GetCheckoutStatus(formapp.ActiveUIDocument.Document, kbPub.Id, wasCheckedoutByother)
            Dim txt As String = "The MasterKey Addin and NextGen2 server are currently out of synchronisation and you may note that parts of the Revit and MasterKey keynotes do not current match." & vbCrLf
            txt += vbCrLf & "This is because user – " & wasCheckedoutByother & " currently owns the central model keynote table and other team members cannot write to it until it is released." & vbCrLf
            txt += vbCrLf & "However, MasterKey continues to allow you to add, edit and place keynotes as it will save your changes and then update them to the project models and drawing views when you complete a save to central." & vbCrLf
            txt += vbCrLf & "Please save to central at regular intervals to safeguard your work."
            MessageBox.Show(txt, "MasterKey Status.", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If

    End Sub
    Private Sub AdvTree_KNTree_MouseMove(sender As Object, e As MouseEventArgs) Handles AdvTree_KNTree.MouseMove
        Try
            ' Get node mouse is hovering over
            Dim node As Node = AdvTree_KNTree.GetNodeAt(e.X, e.Y)

            ' Work is done only when the hovered node changes. The old tooltip is hidden first,
            ' and the new node is stored so the delay timer's tick knows which tooltip to show.
            If node IsNot m_LastMouseOverNode Then
                ' Hide tooltip from previous mouse position...
                HideNodeTooltip()
                ' Over empty space, HideNodeTooltip has already cleared the stored node, so no
                ' tooltip is scheduled.
                If node IsNot Nothing Then
                    ' Remember item mouse is over
                    m_LastMouseOverNode = node
                    ' Start delay timer
                    tooltipDisplayDelay.Start()
                End If
            End If
        Catch
        End Try
    End Sub

    Private Sub HideNodeTooltip()
        Try
            If m_LastMouseOverNode IsNot Nothing Then
                ' Each keynote object carries its own tooltip provider, so hiding goes through the
                ' Tag of the remembered node. Exceptions, such as a Tag without a provider, are
                ' swallowed.
                Dim nxtGenClsNd As cl_kn_NextGenDoc = m_LastMouseOverNode.Tag
                nxtGenClsNd.superToolTipProv.Hide()
                m_LastMouseOverNode = Nothing
            End If

        Catch ex As Exception

        End Try
    End Sub

    ' Shows tooltip after delay
    Private Sub tooltipDisplayDelay_Tick(sender As Object, e As EventArgs) Handles tooltipDisplayDelay.Tick
        ' The timer is stopped first so each hover shows the tooltip once, after a single delay.
        tooltipDisplayDelay.Stop()
        Try
            If m_LastMouseOverNode IsNot Nothing Then
                ShowNodeTooltip(m_LastMouseOverNode)
            End If
            Return
        Catch ex As Exception

        End Try
    End Sub

    ' Shows node tooltip
    Private Sub ShowNodeTooltip(node As Node)
        Try
            If node Is Nothing Then
                Return
            End If
            Dim nxtGenClsNd As cl_kn_NextGenDoc = node.Tag
            ' The node is stored again after showing so HideNodeTooltip can reach its provider
            ' when the mouse moves off.
            nxtGenClsNd.superToolTipProv.Show()
            ' Remember item mouse is over so it can be hidden when mouse leaves it
            m_LastMouseOverNode = node
        Catch ex As Exception

        End Try
    End Sub

    Private Sub AdvTree_KNTree_MouseLeave(sender As Object, e As EventArgs) Handles AdvTree_KNTree.MouseLeave
        ' Hide tooltip
        HideNodeTooltip()
        ' Stopping the timer cancels a pending delay, so no tooltip appears after the mouse has
        ' left the tree.
        tooltipDisplayDelay.Stop()
    End Sub

    Private Sub SuperTooltip1_MarkupLinkClick(sender As Object, e As DevComponents.DotNetBar.MarkupLinkClickEventArgs) Handles SuperTooltip1.MarkupLinkClick
        ' Shows a fixed message box whenever a markup link in SuperTooltip1 is clicked.
        MsgBox("Clicked")
    End Sub

    Private Sub Node2_NodeClick(sender As Object, e As EventArgs) Handles Node2.NodeClick
        ' Opens a fixed building-code web page in the default browser; Node39 to Node42 do the
        ' same for their own pages.
        Process.Start("https://www.building.govt.nz/building-code-compliance/c-protection-from-fire/c2-prevention-of-fire-occurring/")
    End Sub

    Private Sub Node39_NodeClick(sender As Object, e As EventArgs) Handles Node39.NodeClick
        Process.Start("https://www.building.govt.nz/building-code-compliance/c-protection-from-fire/c3-fire-affecting-areas-beyond-the-source/")
    End Sub

    Private Sub Node40_NodeClick(sender As Object, e As EventArgs) Handles Node40.NodeClick
        Process.Start("https://www.building.govt.nz/building-code-compliance/c-protection-from-fire/c4-movement-to-a-place-of-safety/")
    End Sub

    Private Sub Node41_NodeClick(sender As Object, e As EventArgs) Handles Node41.NodeClick
        Process.Start("https://www.building.govt.nz/building-code-compliance/c-protection-from-fire/c5-access-and-safety-for-firefighting-operations/")
    End Sub

    Private Sub Node42_NodeClick(sender As Object, e As EventArgs) Handles Node42.NodeClick
        Process.Start("https://www.building.govt.nz/building-code-compliance/c-protection-from-fire/c6-structural-stability/")
    End Sub

    Private Sub ButtonItem2_Click_1(sender As Object, e As EventArgs) Handles ButtonItem2.Click
        ' general code for button to change over to new reconcile code. 
        NewReconcileClicked = True
        Logger("New Reconcile button clicked.")
        isRevitIdol = False
        handler.bttonClick = "isRevitIdol"
        ExEvent.Raise()
        getProjectListFromNextGen(False)
        manRefreshBtnClick = True
        wasReloadSucessfull = True
        Dim projectGUID = readPGUIDData("")
        Logger("Project guid => " & projectGUID)
        Dim b As Boolean
        If projectGUID IsNot Nothing Then
            b = downloadNextGenProjectKN(projectGUID)
            If b = True Then
                Logger("Downloaded Project")
                kn_NextGenDoc.Clear()
                kn_NextGenDoc = get_KN_NextGenDoc(projectGUID)
            End If
        End If
        getExpandedNodes()
        Logger("Finished getting expanded nodes.")
        refreshKBPalletteNew()
        Logger("Finished refresh KB Pallette.")
        refreshCurrentlyExpandedNodes()
        mk_ServerSideDataUpdated = "OutOfDate"
        reloadrevitKNTable()
    End Sub

    ' Handler for nodes added in addKNOLD; the tree already selects a clicked node, so
    ' nothing more is done here.
    Private Sub kn_Click(sender As Object, e As EventArgs)
    End Sub

End Class
