' Handles in-place editing of the keynote tree, the periodic check for server-side keynote
' changes, and the keynote search. Cell edits either change the node's cl_kn_NextGenDoc tag
' directly, or open the frm_editKN dialog and then cancel the inline edit. Each accepted change
' sets editedCell, editedCellGUID or editedSpecKN and a BGWType code, then starts
' BackgroundWorker1 when it is idle. A second worker compares a server DateUpdated stamp with the
' local one, and its completion handler reloads the tree only when the two differ. Search rebuilds
' the tree from kn_NextGenDoc and adds the missing ancestor nodes of each match.
Imports System.IO
Imports System.ComponentModel
Imports System.Linq
Imports System.Threading
Imports System.Xml
Imports System.Security.Permissions
Imports Microsoft.VisualBasic.FileIO
Imports System.Windows.Forms
Imports System.Data.SqlClient
Imports System.Xml.Serialization
Imports RevitAPI = Autodesk.Revit.DB
Imports RevitAPIUI = Autodesk.Revit.UI
Imports Autodesk.Revit.Exceptions
Imports System.Xml.XPath
Imports DevComponents.AdvTree

Partial Public Class frm_mewMainUI
    Inherits System.Windows.Forms.Form

#Region "GLoBAL VARIABLES"
#End Region


#Region "KN Editing >> Text Editing "
    ''' <summary>
    ''' Runs before the tree's inline editor opens, and every path ends by either cancelling the
    ''' edit or preparing the cell text for it. Dialog-driven edits always set e.Cancel, because
    ''' they write the node's cells and tag themselves.
    ''' </summary>
    Private Sub AdvTree_KNTree_BeforeCellEdit(sender As System.Object, e As DevComponents.AdvTree.CellEditEventArgs) Handles AdvTree_KNTree.BeforeCellEdit
        ' A failed connection check blocks the edit. A successful recheck sets the shared flag and
        ' starts the refresh timer again, so later edits skip the live check.
        If SharedVars.internetConnectionAvaiable = False Then
            If IsConnectionAvailable() = False Then
                e.Cancel = True
                Exit Sub
            Else
                SharedVars.internetConnectionAvaiable = True
                Timer_RefreshCheck.Start()
            End If
        End If
        ' SharedBol stays False on every path except the plain-cell branch below, which sets it to
        ' True.
        SharedVars.SharedBol = False
        Dim parentNode As DevComponents.AdvTree.Node = Nothing
        ' A cell with no parent node makes this lookup throw, and the edit is then cancelled.
        Try
            parentNode = e.Cell.Parent.Parent
        Catch ex As Exception
            e.Cancel = True
            Exit Sub
        End Try
        Dim pNodeKN As cl_kn_NextGenDoc = parentNode.Tag
        ' Under a parent whose keynote text is empty, only the Reinstate and Add Keynote link
        ' cells may start an edit.
        If pNodeKN.KeynoteText = "" Then
            If e.Cell.Text.StartsWith("<font color='blue'><u>  Reinstate") Then
            ElseIf e.Cell.Text.StartsWith("<font color='blue'><u><i>Add Keynote") Then

            Else
                e.Cancel = True
                Exit Sub
            End If
        End If

        ' While the search box holds text, only keynote text cells, which begin with the blue " -
        ' " markup, can be edited.
        If MaskedTextBoxAdv1.Text <> "" Then
            If e.Cell.Text.StartsWith("<font color='blue'> - ") = False Then
                e.Cancel = True
                Exit Sub
            End If
        End If

        ' Text cells carry blue or orange " - " markup. Under a non-UserRoot parent, the markup is
        ' stripped so the editor shows plain text. For example, "<font color='blue'> -
        ' <b>Brick</b></font>" becomes "Brick".
        If e.Cell.Text.StartsWith("<font color='blue'> - ") Or e.Cell.Text.StartsWith("<font color=""#FC973D""> - ") Then
            If pNodeKN.KeynoteType <> "UserRoot" Then
                e.Cell.Text = e.Cell.Text.Replace("<font color='blue'> - ", "")
                e.Cell.Text = e.Cell.Text.Replace("<font color='red'>", "")
                e.Cell.Text = e.Cell.Text.Replace("<b>", "")
                e.Cell.Text = e.Cell.Text.Replace("<i>", "")

                e.Cell.Text = e.Cell.Text.Replace("</b>", "")
                e.Cell.Text = e.Cell.Text.Replace("</i>", "")

                e.Cell.Text = e.Cell.Text.Replace("<FONT COLOR='BLUE'> - ", "")
                e.Cell.Text = e.Cell.Text.Replace("<font color=""#FC973D""> - ", "")
                e.Cell.Text = e.Cell.Text.Replace("<FONT COLOR=""#FC973D""> - ", "")
                e.Cell.Text = e.Cell.Text.Replace("</font>", "")
                e.Cell.Text = e.Cell.Text.Replace("</FONT>", "")
            Else
                ' Under a UserRoot parent, the number and text are edited in the dialog instead.
                ' SpecEKN lists every other keynote number, leaving out the one being edited.
                Dim SpecEKN As New List(Of String)
                Dim EditKNForm As New frm_editKN
                Dim editBuildKNNum As String = e.Cell.Parent.Cells(1).Text.Replace("<font color='blue'>", "")
                editBuildKNNum = editBuildKNNum.Replace("<FONT COLOR='BLUE'>", "")
                editBuildKNNum = editBuildKNNum.Replace("<font color=""#FC973D"">", "")
                editBuildKNNum = editBuildKNNum.Replace("<FONT COLOR=""#FC973D"">", "")
                editBuildKNNum = editBuildKNNum.Replace("</font>", "")
                editBuildKNNum = editBuildKNNum.Replace("</FONT>", "")

                Dim editBuildKNTxt As String = e.Cell.Parent.Cells(2).Text.Replace("<font color='blue'> - ", "")

                editBuildKNTxt = editBuildKNTxt.Replace("<FONT COLOR='BLUE'> - ", "")
                editBuildKNTxt = editBuildKNTxt.Replace("<font color=""#FC973D""> - ", "")
                editBuildKNTxt = editBuildKNTxt.Replace("<FONT COLOR=""#FC973D""> - ", "")
                editBuildKNTxt = editBuildKNTxt.Replace("</font>", "")
                editBuildKNTxt = editBuildKNTxt.Replace("</FONT>", "")

                For Each s As cl_kn_NextGenDoc In kn_NextGenDoc
                    If s.KeynoteNo <> editBuildKNNum Then
                        SpecEKN.Add(s.KeynoteNo)
                    End If
                Next
                Dim newSpecEKN As String = EditKNForm.editKN(editBuildKNNum, editBuildKNTxt, SpecEKN, "Edit Specification Keynote", False, False)
                ' A Nothing result from the dialog leaves the node untouched and cancels the edit.
                If newSpecEKN Is Nothing = False Then
                    ' The dialog returns "number*text", and the text part may be missing. For
                    ' example, "A12" gives number A12 and empty text, and "A12*Brick*wall" gives
                    ' text "Brick*wall".
                    Dim nKNS As String() = Split(newSpecEKN, "*", 2)
                    Dim NKNNum As String = nKNS(0)
                    Dim NKNtxt As String = ""
                    Try
                        NKNtxt = nKNS(1)
                    Catch ex As Exception

                    End Try

                    ' The inline edit is cancelled because the node's name, number cell and text
                    ' cell are set here directly.
                    e.Cancel = True
                    Dim editNode As DevComponents.AdvTree.Node = e.Cell.Parent
                    editNode.Name = NKNNum
                    Dim keyNoteNum As DevComponents.AdvTree.Cell = editNode.Cells(1)
                    keyNoteNum.Text = NKNNum
                    Dim keyNoteTxt As DevComponents.AdvTree.Cell = editNode.Cells(2)
                    keyNoteTxt.Text = " - " & NKNtxt

                    keyNoteNum.Editable = True
                    keyNoteTxt.Editable = True

                    ' A new tag replaces the old one, keeping only its GUID, so the server record
                    ' is updated rather than duplicated. The keynote type becomes UserCustom, and
                    ' its parent is the parent node's name.
                    Dim editG As cl_kn_NextGenDoc = editNode.Tag
                    Dim clKN2 As New cl_kn_NextGenDoc
                    clKN2.KeynoteNo = NKNNum
                    clKN2.KeynoteText = NKNtxt
                    clKN2.KeynoteParant = parentNode.Name
                    clKN2.KeynoteType = "UserCustom"
                    clKN2.KeynoteGUID = editG.KeynoteGUID

                    editNode.Tag = clKN2
                    editedSpecKN = editNode

                    ' BGWType picks the job for BackgroundWorker1. If the worker is already busy,
                    ' nothing starts and the request is not queued.
                    BGWType = 4
                    If BackgroundWorker1.IsBusy <> True Then
                        BackgroundWorker1.RunWorkerAsync()
                    End If
                Else
                    e.Cancel = True
                End If
            End If
        Else
            ' An exact Reinstate link match first removes the silver strikethrough markup from the
            ' text cell.
            If e.Cell.Text = "<font color='blue'><u>  Reinstate</u></font>" Then
                e.Cell.Parent.Cells(2).Text = e.Cell.Parent.Cells(2).Text.Replace("<font color='silver'><i><strike> - ", "")
                e.Cell.Parent.Cells(2).Text = e.Cell.Parent.Cells(2).Text.Replace("</strike></i></font>", "")
                e.Cancel = True
                ' The reinstated tag is a copy with KeynoteDeleted False. setNodeInfoDeleted then
                ' clears the flag on the kn_NextGenDoc entries that share its GUID, because it
                ' does not touch this new tag.
                Dim editG As cl_kn_NextGenDoc = e.Cell.Parent.Tag
                Dim reinstatedKN As New cl_kn_NextGenDoc
                reinstatedKN.KeynoteDeleted = False
                reinstatedKN.KeynoteGUID = editG.KeynoteGUID
                reinstatedKN.KeynoteNo = editG.KeynoteNo
                reinstatedKN.KeynoteParant = editG.KeynoteParant
                reinstatedKN.KeynoteText = editG.KeynoteText
                reinstatedKN.KeynoteType = editG.KeynoteType
                e.Cell.Parent.Tag = reinstatedKN
                ' editedCellGUID must be set before the worker starts, because
                ' createCBICustomXMLData writes it as the KeynoteGUID and then clears it.
                editedCell = e.Cell.Parent.Cells(2)
                editedCellGUID = reinstatedKN.KeynoteGUID
                setNodeInfoDeleted(e.Cell.Parent, False)
                ' The Reinstate link cell removes itself from the node once it has been used.
                e.Cell.Parent.Cells.Remove(e.Cell)
                BGWType = 3
                If BackgroundWorker1.IsBusy <> True Then
                    BackgroundWorker1.RunWorkerAsync()
                End If
            Else
                SharedVars.SharedBol = True
                If pNodeKN.KeynoteType = "UserRoot" Then
                    ' Adding a keynote passes every existing number to the dialog, with none left
                    ' out.
                    Dim SpecEKN As New List(Of String)
                    For Each s As cl_kn_NextGenDoc In kn_NextGenDoc
                        SpecEKN.Add(s.KeynoteNo)
                    Next
                    Dim AddeKN As New frm_editKN
                    Dim newSpecEKN As String = AddeKN.editKN(Nothing, Nothing, SpecEKN, "Add Specification Keynote", False, True)
                    If newSpecEKN Is Nothing = False Then
                        Dim nKNS As String() = Split(newSpecEKN, "*", 2)
                        Dim NKNNum As String = nKNS(0)
                        Dim NKNtxt As String = ""
                        Try
                            NKNtxt = nKNS(1)
                        Catch ex As Exception

                        End Try

                        e.Cancel = True

                        Dim newSpecDKNNode As New DevComponents.AdvTree.Node
                        newSpecDKNNode.Name = NKNNum

                        Dim newK As New DevComponents.AdvTree.Cell
                        Dim newKTXT As New DevComponents.AdvTree.Cell
                        newK.Text = NKNNum
                        newKTXT.Text = ""
                        ' An empty text part leaves the text cell empty rather than showing a lone
                        ' " - ".
                        If NKNtxt <> "" Then newKTXT.Text = " - " & NKNtxt
                        newK.Editable = True
                        newKTXT.Editable = True
                        ' The added cells are later read back as Cells(1) and Cells(2), the number
                        ' and text positions used throughout this file.
                        newSpecDKNNode.Cells.Add(newK)
                        newSpecDKNNode.Cells.Add(newKTXT)

                        Dim newSpecKN As New cl_kn_NextGenDoc
                        newSpecKN.KeynoteNo = NKNNum
                        newSpecKN.KeynoteText = NKNtxt
                        newSpecKN.KeynoteParant = parentNode.Name
                        newSpecKN.KeynoteType = "UserCustom"
                        ' A new keynote gets a fresh GUID here, unlike an edit, which keeps the
                        ' old one.
                        newSpecKN.KeynoteGUID = Guid.NewGuid.ToString()
                        newSpecDKNNode.Tag = newSpecKN

                        formatNodeTxt(newSpecDKNNode, "")
                        ' Inserting at Count - 1 keeps the parent's current last child last. With
                        ' three children, the new node goes in at index 2.
                        parentNode.Nodes.Insert(parentNode.Nodes.Count - 1, newSpecDKNNode)

                        editedCell = newSpecDKNNode.Cells(2)
                        BGWType = 3
                        If BackgroundWorker1.IsBusy <> True Then
                            BackgroundWorker1.RunWorkerAsync()
                        End If
                    Else
                        e.Cancel = True
                    End If
                Else
                    ' Any other editable cell starts with empty text in the inline editor.
                    e.Cell.Text = ""
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Writes one keynote change as XML to CBIkeyNoteUpload.xml in the per-instance temp folder.
    ''' The keynote is placed inside its clause (the node's parent) and work section (the clause's
    ''' parent). Returns True once the file is written. After an exception it reports and returns
    ''' False. When c is Nothing, no Return runs, so the Boolean default False comes back.
    ''' </summary>
    Private Function createCBICustomXMLData(ByVal c As DevComponents.AdvTree.Cell, ByVal SpecGUID As String, ByVal editedNode As DevComponents.AdvTree.Node) As Boolean
        Try
            If c Is Nothing = False Then
                Dim noNewGUID As Boolean = False
                Dim eNode As DevComponents.AdvTree.Node = c.Parent
                Dim nKN2 As cl_kn_NextGenDoc = eNode.Tag
                Dim clauseNode As DevComponents.AdvTree.Node = eNode.Parent
                Dim WSNode As DevComponents.AdvTree.Node = clauseNode.Parent
                Dim WorkSectionGUID As String = ""
                ' If the work section node or its tag can't be read, WorkSectionGUID stays empty
                ' and noNewGUID is set, which decides the KeynoteID value below.
                Try
                    Dim WSNodeG As cl_kn_NextGenDoc = WSNode.Tag
                    WorkSectionGUID = WSNodeG.KeynoteGUID
                Catch ex As Exception
                    noNewGUID = True
                End Try

                Dim clauseNodeKN As cl_kn_NextGenDoc = clauseNode.Tag
                Dim ClauseGUID As String = clauseNodeKN.KeynoteGUID

                Dim settings As New XmlWriterSettings()
                settings.Indent = True
                ' Spaces in RevitInstanceGUID are replaced with "*" to form the folder name. The
                ' same folder path is built in BackgroundWorker2_DoWork.
                Dim Directory = My.Computer.FileSystem.SpecialDirectories.Temp & "\masterKey\" & RevitInstanceGUID.Replace(" ", "*")
                Using writer As XmlWriter = XmlWriter.Create(Directory & "\CBIkeyNoteUpload.xml", settings)
                    ' Opens seven nested elements, from Specification down to Keynote. The seven
                    ' WriteEndElement calls below close them in reverse order.
                    writer.WriteStartDocument()
                    writer.WriteStartElement("Specification")
                    writer.WriteElementString("SpecGUID", SpecGUID)
                    writer.WriteStartElement("WorkSections")
                    writer.WriteStartElement("WorkSection")
                    writer.WriteElementString("WorkSectionGUID", WorkSectionGUID)
                    writer.WriteStartElement("Clauses")
                    writer.WriteStartElement("Clause")
                    writer.WriteElementString("ClauseGUID", ClauseGUID)
                    writer.WriteStartElement("Keynotes")
                    writer.WriteStartElement("Keynote")

                    ' An empty editedCellGUID, as for a cell named "new", makes a fresh GUID here.
                    If editedCellGUID <> "" Then
                        writer.WriteElementString("KeynoteGUID", editedCellGUID)
                    Else
                        writer.WriteElementString("KeynoteGUID", Guid.NewGuid.ToString())
                    End If
                    ' Clearing the GUID after use means the next write makes a fresh GUID unless a
                    ' handler sets editedCellGUID again.
                    editedCellGUID = ""

                    If noNewGUID = False Then writer.WriteElementString("KeynoteID", "") Else writer.WriteElementString("KeynoteID", nKN2.KeynoteNo)

                    ' Doubled ampersands collapse to one, so "A && B" is sent as "A & B".
                    writer.WriteElementString("KeynoteText", nKN2.KeynoteText.Replace("&&", "&"))
                    ' The UTC time is formatted with the current culture's default date format.
                    writer.WriteElementString("DateLastUpdated_Client", DateTime.UtcNow.ToString())
                    writer.WriteElementString("PeopleGUID_UpdatedBy_Client", SharedVars.mk_UserGUID)

                    If nKN2.KeynoteDeleted = True Then
                        writer.WriteElementString("IsActive", "true")
                    Else
                        writer.WriteElementString("IsActive", "false")
                    End If

                    writer.WriteEndElement()
                    writer.WriteEndElement()
                    writer.WriteEndElement()
                    writer.WriteEndElement()
                    writer.WriteEndElement()
                    writer.WriteEndElement()
                    writer.WriteEndElement()
                    writer.WriteEndDocument()
                End Using
                Return True
            End If
        Catch ex As Exception
            errorReport(ex)
            Return False
        End Try
    End Function
#End Region
    ''' <summary>
    ''' Handles only cells whose parent node is a Clause. A cell named "new" gets a fresh tag with
    ''' an empty GUID, so the upload makes a new GUID. Any other cell updates the existing tag's
    ''' text in place and keeps its GUID.
    ''' </summary>
    Private Sub AdvTree_KNTree_AfterCellEditComplete(sender As Object, e As CellEditEventArgs) Handles AdvTree_KNTree.AfterCellEditComplete
        Dim eNode As DevComponents.AdvTree.Node = e.Cell.Parent
        Dim pNode As DevComponents.AdvTree.Node = eNode.Parent
        Dim pNodeKN As cl_kn_NextGenDoc = pNode.Tag

        If pNodeKN.KeynoteType = "Clause" Then
            If e.Cell.Name = "new" Then
                Dim newKNdoc As New cl_kn_NextGenDoc
                newKNdoc.KeynoteText = e.Cell.Text
                newKNdoc.KeynoteGUID = ""

                eNode.Tag = newKNdoc
                editedCellGUID = newKNdoc.KeynoteGUID
                editedCell = e.Cell
            Else
                ' The text cell, Cells(2), is re-run through txtFormater before its text is stored
                ' in the tag.
                editedCell = eNode.Cells(2)
                eNode.Cells(2).Text = txtFormater(eNode.Cells(2).Text)

                Dim editedKN As cl_kn_NextGenDoc = eNode.Tag
                editedCellGUID = editedKN.KeynoteGUID
                editedKN.KeynoteText = eNode.Cells(2).Text
            End If

            BGWType = 3
            If BackgroundWorker1.IsBusy <> True Then
                BackgroundWorker1.RunWorkerAsync()
            End If
        End If
    End Sub

#Region "Live M.K. Doc Change Code"
    ''' <summary>
    ''' Runs off the UI thread. A small download supplies the server's DateUpdated, and the full
    ''' keynote download runs only when that differs from the local stamp. If checkSucceeded
    ''' comes back False, the periodic check stops.
    ''' </summary>
    Private Sub BackgroundWorker2_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorker2.DoWork
        ' The result is always Nothing. The completed handler reads the shared date stamps
        ' instead.
        e.Result = Nothing
        If IsConnectionAvailable() = False Then
        Else
            Dim pName As String = ""
            ' When readPGUIDData returns Nothing, the check is skipped, and the stamps keep their
            ' earlier values.
            Dim nGUID = readPGUIDData(pName)
            If nGUID Is Nothing = False Then
                Dim Directory = My.Computer.FileSystem.SpecialDirectories.Temp & "\masterKey\" & RevitInstanceGUID.Replace(" ", "*")
                Dim checkSucceeded As Boolean

                If downloadNextGenProjectKNSmall(nGUID, checkSucceeded) = True Then
                    ' downloadNextGenProjectKNSmall is expected to leave updatedCheck-<GUID>.xml
                    ' in the same per-instance temp folder, which is read here for DateUpdated.
                    Dim xDoc As XElement = XElement.Load(Directory & "\updatedCheck-" & nGUID & ".xml")
                    mk_ServerSideDataUpdated = xDoc.Element("DateUpdated").Value

                    If mk_ServerSideDataUpdated <> mk_LocalSideDataUpdated Then
                        Dim KNDN As Boolean = downloadNextGenProjectKN(nGUID)
                        ' kn_NextGenDoc is replaced only if the full download reports success.
                        ' Otherwise the old list stays.
                        If KNDN = True Then kn_NextGenDoc = get_KN_NextGenDoc(nGUID)
                    End If
                End If

                If checkSucceeded = False Then Timer_RefreshCheck.Stop()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Runs after the check. syncedWithCentral is a one-shot flag: it resets the status display
    ''' once and is then cleared.
    ''' </summary>
    Private Sub BackgroundWorker2_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BackgroundWorker2.RunWorkerCompleted
        If syncedWithCentral = True Then
            wasReloadSucessfull = True
            setBackColour()
            syncedWithCentral = False
            tab2Click(True, True)
            ProgressBarX1.ProgressType = DevComponents.DotNetBar.eProgressItemType.Standard
            ProgressBarX1.Value = 0
            ProgressBarX1.Text = "MasterKey Ready…"
        End If

        ' Adopting the server stamp as the local one makes each server change trigger a single
        ' tree reload. A skipped check leaves the stamps equal, so nothing reloads.
        If mk_ServerSideDataUpdated <> mk_LocalSideDataUpdated Then
            mk_LocalSideDataUpdated = mk_ServerSideDataUpdated
            tab2Click(True, False)
            reloadrevitKNTable()
        Else

        End If
    End Sub
    ''' <summary>
    ''' Picks the tree's back colour and link icon from wasReloadSucessfull. While DocOpening is
    ''' set, the normal window colour is forced, and SharedBol counts the calls. The first call sets
    ''' SharedBol to True, and the second clears both SharedBol and DocOpening.
    ''' </summary>
    Private Sub setBackColour()
        If wasReloadSucessfull = False Then
            AdvTree_KNTree.ExpandBackColor = Color.FromArgb(252, 151, 61)
        Else
            AdvTree_KNTree.ExpandBackColor = Color.FromKnownColor(KnownColor.Window)
        End If
        If DocOpening = True Then
            AdvTree_KNTree.ExpandBackColor = Color.FromKnownColor(KnownColor.Window)

            If SharedBol = False Then
                SharedBol = True
            Else
                DocOpening = False
                SharedBol = False
            End If
        End If

        ' Btn_Linked is shown only for workshared documents. Any exception here, such as an
        ' unreadable formdoc, leaves the button as it was.
        Try
            If formdoc.IsWorkshared = True Then
                Btn_Linked.Visible = True
                If wasReloadSucessfull = True Then
                    Btn_Linked.Image = My.Resources.link
                Else
                    Btn_Linked.Image = My.Resources.link_break
                End If
            Else
                Btn_Linked.Visible = False
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' A manual refresh downloads the full keynote set without comparing stamps. The reload and
    ''' refresh calls after the If run even when the download fails.
    ''' </summary>
    Private Sub SplitBtn_Refresh_Click_1(sender As Object, e As EventArgs)
        Dim pName As String = ""
        Dim nGUID = readPGUIDData(pName)
        If nGUID Is Nothing = False Then
            If downloadNextGenProjectKN(nGUID) = True Then
                kn_NextGenDoc.Clear()
                kn_NextGenDoc = get_KN_NextGenDoc(nGUID)
            End If
        End If
        reloadrevitKNTable()
        getExpandedNodes()
        refreshKBPalletteNew()
        refreshCurrentlyExpandedNodes()
    End Sub
    ''' <summary>
    ''' A one-shot reset of the progress bar: the timer stops itself after the first tick.
    ''' </summary>
    Private Sub Timer_Status_Tick(sender As Object, e As EventArgs) Handles Timer_Status.Tick
        ProgressBarX1.ProgressType = DevComponents.DotNetBar.eProgressItemType.Standard
        ProgressBarX1.Value = 0
        ProgressBarX1.Text = "MasterKey Ready…"
        Timer_Status.Stop()
    End Sub
#End Region

    ''' <summary>
    ''' An empty project filter is ignored. Clearing the filter rebuilds the project tree with the
    ''' filter flag False.
    ''' </summary>
    Private Sub MaskedTextBoxAdv2_ButtonCustomClick(sender As Object, e As EventArgs) Handles MaskedTextBoxAdv2.ButtonCustomClick
        If MaskedTextBoxAdv2.Text <> "" Then
            buildProjectTree(NxtGenListofProjects, True)
        End If
    End Sub
    Private Sub MaskedTextBoxAdv2_ButtonClearClick(sender As Object, e As CancelEventArgs) Handles MaskedTextBoxAdv2.ButtonClearClick
        MaskedTextBoxAdv2.Text = ""
        buildProjectTree(NxtGenListofProjects, False)
    End Sub

#Region "Search Specs Kn"

    Private Sub MaskedTextBoxAdv1_ButtonCustomClick_1(sender As Object, e As EventArgs) Handles MaskedTextBoxAdv1.ButtonCustomClick
        If MaskedTextBoxAdv1.Text <> "" Then
            Searching = True
            searchKN()
        End If
    End Sub

    ''' <summary>
    ''' Keynote number and text are matched with String.Contains, which is case-sensitive. The first
    ''' pass adds every match, plus any missing ancestors, to the tree only so that FindNodeByName
    ''' can see nodes already created.
    ''' </summary>
    Private Sub searchKN()
        AdvTree_KNTree.Nodes.Clear()
        Dim searchCrit As String = MaskedTextBoxAdv1.Text

        searchNodes = New List(Of DevComponents.AdvTree.Node)
        For Each n As cl_kn_NextGenDoc In (From x As cl_kn_NextGenDoc In kn_NextGenDoc
                                           Where x.KeynoteNo.Contains(searchCrit) Or x.KeynoteText.Contains(searchCrit)
                                           Select x)

            Dim searchNode As New DevComponents.AdvTree.Node
            searchNode.Name = n.KeynoteNo
            Dim searchNodeKN As New DevComponents.AdvTree.Cell
            searchNodeKN.Text = n.KeynoteNo
            Dim searchNodeKNTXT As New DevComponents.AdvTree.Cell
            searchNodeKNTXT.Text = ""
            If n.KeynoteText <> "" Then searchNodeKNTXT.Text = " - " & n.KeynoteText
            searchNodeKN.Editable = False
            searchNode.Cells.Add(searchNodeKN)
            searchNode.Cells.Add(searchNodeKNTXT)
            searchNode.Tag = n
            searchNode.Tooltip = n.KeynoteNo & " - " & n.KeynoteText
            formatNodeTxt(searchNode, "")
            searchNodes.Add(searchNode)
            AdvTree_KNTree.Nodes.Add(searchNode)

            If doesPNode2(searchNode) = False Then
                createPnode(searchNode)
            End If
        Next

        ' The second pass empties the tree again and re-adds only the collected nodes whose parent
        ' is "Root" or empty. getChildNodes is then called for each of these nodes.
        AdvTree_KNTree.Nodes.Clear()
        For Each s As DevComponents.AdvTree.Node In searchNodes
            Dim sk As cl_kn_NextGenDoc = s.Tag

            If sk.KeynoteParant = "Root" Or sk.KeynoteParant = "" Then
                AdvTree_KNTree.Nodes.Add(s)

                If MaskedTextBoxAdv1.Text <> "" Then
                    colourSearchNode(s, False)
                End If

                getChildNodes(s)
            End If
        Next

        AdvTree_KNTree.ExpandAll()
    End Sub

    ''' <summary>
    ''' Copies the tag's GUID, number, text and parent into the ByRef arguments and returns the tag
    ''' itself.
    ''' </summary>
    Private Function getNodeInfo(ByVal n As DevComponents.AdvTree.Node, ByRef nGUID As String, ByRef nValue As String, ByRef nTxt As String, ByRef nParent As String) As cl_kn_NextGenDoc
        Dim n_G As cl_kn_NextGenDoc = n.Tag
        nGUID = n_G.KeynoteGUID
        nValue = n_G.KeynoteNo
        nTxt = n_G.KeynoteText
        nParent = n_G.KeynoteParant

        Return n_G
    End Function
    ''' <summary>
    ''' Returns True when the tree already holds a node named after this node's parent number.
    ''' </summary>
    Private Function doesPNode2(ByVal n As DevComponents.AdvTree.Node) As Boolean
        Dim sk As cl_kn_NextGenDoc = n.Tag

        Dim m As DevComponents.AdvTree.Node = AdvTree_KNTree.FindNodeByName(sk.KeynoteParant)
        If m Is Nothing = True Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Adds a node for each keynote whose number equals cNode's parent number, then recurses
    ''' upward. The recursion stops once an ancestor is already in the tree or no keynote has that
    ''' number. For example, A12 with parent A1 adds A1. A1's parent "Root" matches no keynote, so
    ''' the recursion ends there.
    ''' </summary>
    Private Sub createPnode(ByVal cNode As DevComponents.AdvTree.Node)
        Dim sk As cl_kn_NextGenDoc = cNode.Tag
        For Each n As cl_kn_NextGenDoc In (From x As cl_kn_NextGenDoc In kn_NextGenDoc
                                           Where x.KeynoteNo = sk.KeynoteParant
                                           Select x)

            Dim searchNode As New DevComponents.AdvTree.Node
            searchNode.Name = n.KeynoteNo
            Dim searchNodeKN As New DevComponents.AdvTree.Cell
            searchNodeKN.Text = n.KeynoteNo
            Dim searchNodeKNTXT As New DevComponents.AdvTree.Cell
            searchNodeKNTXT.Text = ""
            If n.KeynoteText <> "" Then searchNodeKNTXT.Text = " - " & n.KeynoteText
            searchNodeKN.Editable = False
            searchNode.Cells.Add(searchNodeKN)
            searchNode.Cells.Add(searchNodeKNTXT)
            searchNode.Tag = n
            searchNode.Tooltip = n.KeynoteNo & " - " & n.KeynoteText
            formatNodeTxt(searchNode, "")
            searchNodes.Add(searchNode)
            AdvTree_KNTree.Nodes.Add(searchNode)

            If doesPNode2(searchNode) = False Then
                createPnode(searchNode)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Clearing the search resets Searching and rebuilds the full palette.
    ''' </summary>
    Private Sub MaskedTextBoxAdv1_ButtonClearClick_1(sender As Object, e As CancelEventArgs) Handles MaskedTextBoxAdv1.ButtonClearClick
        MaskedTextBoxAdv1.Text = ""
        Searching = False
        refreshKBPalletteNew()
    End Sub
#End Region

    ''' <summary>
    ''' Sets the deleted flag on every kn_NextGenDoc entry with the node's GUID. The node's own tag
    ''' is changed only if it is one of those entries.
    ''' </summary>
    Private Sub setNodeInfoDeleted(ByVal n As DevComponents.AdvTree.Node, ByVal isDeleted As Boolean)
        Dim sn As cl_kn_NextGenDoc = n.Tag

        For Each item As cl_kn_NextGenDoc In (From s As cl_kn_NextGenDoc In kn_NextGenDoc
                                              Where s.KeynoteGUID = sn.KeynoteGUID
                                              Select s)
            item.KeynoteDeleted = isDeleted
        Next
    End Sub
End Class
