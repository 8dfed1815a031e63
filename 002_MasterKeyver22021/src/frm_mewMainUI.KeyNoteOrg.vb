' Builds and drives the keynote tree on the main form. Expanding a node fills it with child
' keynotes from the shared keynote list, adding tooltips, status text, context menus and an "Add
' Keynote" entry. Placeholder children keep deeper levels unloaded until they are opened. Mouse
' handlers on tree nodes set up an IDropEvent and hand the node to Revit's drag-and-drop, and one
' handler raises an external event after filling in shared state. Two lookup functions read an
' exported spec XML from a per-instance temp folder. When a work section or clause has changed,
' they append five-entry records to SharedVars.clausestoBeUpdated and a row to the update report
' table.
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports DevComponents.AdvTree
Imports DevComponents.DotNetBar
Imports DevComponents.DotNetBar.Controls
Imports System.Xml

Partial Public Class frm_mewMainUI
    Inherits System.Windows.Forms.Form

    '---------------------------------------------------------------------------------------------  
    ' ---Main Code

    Private Sub KN_Tree_BeforeExpand(sender As Object, e As DevComponents.AdvTree.AdvTreeNodeCancelEventArgs) Handles AdvTree_KNTree.BeforeExpand
        Try
            ''If the selected Keynote is found but it shows a duplicate WS error then no reason to print out sub nodes
            If SharedVars.Searching = False Then
                Dim fSection As cl_kn_NextGenDoc
                ' Expanding any node while the tab named "SuperTabItem2" is showing and a
                ' connection is flagged starts BackgroundWorker2, but only when it isn't already
                ' running, so expansions never queue a second run.
                If SuperTabControl1.SelectedTab.Name = "SuperTabItem2" Then
                    If SharedVars.internetConnectionAvaiable = True Then
                        If BackgroundWorker2.IsBusy = False Then
                            BackgroundWorker2.RunWorkerAsync()
                        End If
                    End If
                End If
                Dim nodeKN As DevComponents.AdvTree.Node = e.Node
                ' The node's Tag must be a cl_kn_NextGenDoc.
                fSection = nodeKN.Tag
                ' A duplicated work section gets a single read-only message node in place of its
                ' children, and loading stops, so no child keynotes are listed under it.
                If fSection.KeynoteStatus = "DuplicateWS" Then
                    nodeKN.Nodes.Clear()
                    Dim duplNode = New Node : Dim duplCell As New Cell
                    duplCell.Text = "Duplicate – Either remove or renumber section in NG2"
                    ' Replacing the whole text with itself wrapped in font tags turns the message
                    ' into markup, which the tree renders in blue.
                    duplCell.Text = duplCell.Text.Replace(duplCell.Text, "<font color='blue'>" & duplCell.Text & "</font>")
                    duplCell.Editable = False
                    duplNode.Cells.Add(duplCell)
                    nodeKN.Nodes.Add(duplNode)
                    Exit Sub
                Else
                End If
                ' Children are the keynotes whose ParentKeynoteGUID equals this node's
                ' ProgramaticName; the query is lazy and runs when the loop starts, after the old
                ' children, including any placeholder, have been cleared.
                Dim sections = (From s In SharedVars.kn_NextGenDoc Where s.ParentKeynoteGUID = fSection.ProgramaticName Select s)
                nodeKN.Nodes.Clear()
                ' parSection is the same Tag as fSection; its KeynoteType decides title
                ' editability, placeholders, tooltip layout, the context menu and the trailing
                ' "Add Keynote" entry.
                Dim parSection As cl_kn_NextGenDoc = nodeKN.Tag
                For Each section In sections
                    Dim snode As New Node
                    snode.Name = section.KeynoteNo
                    Dim sectionCell As New Cell
                    ' Only the shown number is upper-cased; the node Name keeps the original case
                    ' and is what the click handler later publishes as the dropped key value.
                    sectionCell.Text = section.KeynoteNo.ToUpper
                    Dim titleCell As New Cell
                    titleCell.Text = ""
                    ' An empty keynote text leaves the title cell blank; otherwise the cell reads
                    ' " - " plus the text, so a keynote "a1" with text "Walls" shows as "A1" and "
                    ' - Walls".
                    If section.KeynoteText = "" Then
                    Else
                        titleCell.Text = " - " & section.KeynoteText
                    End If
                    sectionCell.Editable = False
                    ' Titles stay editable except under a work-section parent.
                    If parSection.KeynoteType = "WS" Then
                        titleCell.Editable = False
                    End If

                    snode.Cells.Add(sectionCell)
                    snode.Cells.Add(titleCell)

                    '--adds a tool top for the scildren and parent nodes---
                    Try
                        ' Children of a work section get an empty placeholder child so the tree
                        ' shows an expander; opening that child later runs this same handler,
                        ' which clears the placeholder and loads the real children.
                        If parSection.KeynoteType = "WS" Then
                            Dim placeholderNode = New Node
                            snode.Nodes.Add(placeholderNode)
                        End If
                        snode.Tag = section
                        Dim status = ""
                        ' formatNodeTxt receives the node with its Tag already set and an empty
                        ' status, and the checks below read status back afterwards.
                        formatNodeTxt(snode, status)

                        ' The four recognised statuses get a "   Status: " prefix for the tooltip;
                        ' any other value is appended as it stands, and an empty status adds
                        ' nothing.
                        If status = "Out of Sync" Then
                            status = "   Status: " & status
                        ElseIf status = "In Sync" Then
                            status = "   Status: " & status
                        ElseIf status = "Duplicate Worksection" Then
                            status = "   Status: " & status
                        ElseIf status = "Keynote Deleted" Then
                            status = "   Status: " & status
                        End If
                        Dim tp As New NodeSuperTooltipProvider(snode)
                        ' The provider is stored on the keynote as well, so the tooltip can be
                        ' reached from the data item and not only from the node.
                        section.superToolTipProv = tp
                        ' Under a clause or user root the modified date is trimmed for display;
                        ' any failure while trimming falls back to the raw dateModified string.
                        If parSection.KeynoteType = "Clause" Or parSection.KeynoteType = "UserRoot" Then
                            Try
                                Dim dateText = section.dateModified
                                ' A value shaped "yyyy-MM-ddTHH:mm:ss+hh:mm" becomes "yyyy-MM-dd
                                ' HH:mm:ss": every "T" becomes a space and everything from the
                                ' first "+" on is dropped, while a value without "+" keeps its
                                ' full length.
                                dateText = dateText.Replace("T", " ")
                                Dim offsetIndex = dateText.IndexOf("+")
                                If offsetIndex > -1 Then
                                    dateText = dateText.Remove(offsetIndex)
                                End If


                                SuperTooltip1.SetSuperTooltip(tp, New SuperTooltipInfo(section.KeynoteNo, "  " & SharedCode.PersonModified(section.PersonModified) & " - " & dateText & status, section.KeynoteText, My.Resources.MasterKeyIconS, Nothing, eTooltipColor.Office2003))
                            Catch ex As Exception
                                SuperTooltip1.SetSuperTooltip(tp, New SuperTooltipInfo(section.KeynoteNo, "  " & SharedCode.PersonModified(section.PersonModified) & " - " & section.dateModified & status, section.KeynoteText, My.Resources.MasterKeyIconS, Nothing, eTooltipColor.Office2003))
                            End Try
                        Else
                            ' customSize is never assigned, so this tooltip gets the default Size
                            ' of zero width and height.
                            Dim customSize As System.Drawing.Size
                            SuperTooltip1.SetSuperTooltip(tp, New SuperTooltipInfo(section.KeynoteNo, "  " & SharedCode.PersonModified(section.PersonModified) & " - " & section.dateModified & status, section.KeynoteText, My.Resources.MasterKeyIconS, Nothing, eTooltipColor.Office2003, True, False, customSize))
                        End If
                        snode.Tag = section

                    Catch ex As Exception
                        ' A failure while adding the placeholder or tooltip is reported, but the
                        ' node is still added to the tree below.
                        shared_Error.errorReport(ex)
                    End Try
                    ' Only keynotes under a clause or user root get the keynote context menu.
                    If parSection.KeynoteType = "Clause" Or parSection.KeynoteType = "UserRoot" Then
                        snode.ContextMenu = Me.CMS_KeynoteOP
                    End If
                    nodeKN.Nodes.Add(snode)
                Next
                ' The "Add Keynote" entry is added after all real children, so it comes last; its
                ' cell Name "new" sets it apart, and unlike the keynote nodes it has no Tag.
                If parSection.KeynoteType = "Clause" Or parSection.KeynoteType = "UserRoot" Then
                    Dim newnode = New Node : Dim newCell As New Cell
                    newCell.Name = "new"
                    newCell.Text = "Add Keynote"
                    newCell.Text = newCell.Text.Replace(newCell.Text, "<font color='blue'><u><i>" & newCell.Text & "</i></u></font>")
                    newnode.Cells.Add(newCell)
                    nodeKN.Nodes.Add(newnode)
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub
 
    ''' <summary>
    ''' On a left button press this builds a drop handler for the node, with Ctrl switching it to
    ''' edit mode. It publishes the node's name, its tag and its parent's tag in SharedVars, runs
    ''' the handler at once against the active document, then starts a Revit drag of the same node.
    ''' </summary>
    Private Sub clauseNodeDoubelCLicked(sender As Object, e As System.Windows.Forms.MouseEventArgs)
        'end node has text and no tag
        If e.Button = MouseButtons.Left Then
            Dim tnode As Node = sender ' Node where user have double clicked.
            Dim pnode As Node = tnode.Parent
            Dim draggedNode = tnode

            Dim dropHandler As New IDropEvent()
            If My.Computer.Keyboard.CtrlKeyDown = True Then 'edit existng clausetext

                dropHandler.editMode = True
            Else
                dropHandler.editMode = False

            End If

            dropHandler.selNode = draggedNode
            dropHandler.pNode = pnode
            SharedVars.SharedDroppedKeyValue = tnode.Name
            ' The node's Tag is stored as is, so the shared value holds whatever object the node
            ' was built with.
            SharedVars.SharedDroppedGUIDValue = tnode.Tag
            ' A top-level node has no parent, and gets an empty value.
            SharedVars.SharedDroppedWS_GUIDValue = If(pnode Is Nothing, "", pnode.Tag)

            'Fire drop event.
            dropHandler.Execute(SharedVars.formapp.ActiveUIDocument, tnode)
            UIApplication.DoDragDrop(tnode, dropHandler)
        End If
    End Sub

    ''' <summary>
    ''' Re-adds the given nodes to pNode ordered by Text under AlphanumComparator; pNode is not
    ''' cleared first, so the nodes land after any children it already has, and a null pNode adds
    ''' nothing.
    ''' </summary>
    Sub sortAndAddNodes(ByVal pNode As DevComponents.AdvTree.Node, ByVal nLst As List(Of DevComponents.AdvTree.Node))
        Dim strLst As New List(Of String)
        For Each nde In nLst
            strLst.Add(nde.Text)
        Next
        Dim sorted As String() = strLst.ToArray
        Array.Sort(sorted, New AlphanumComparator())
        ' Each sorted text is matched back against every node, giving n squared comparisons for n
        ' nodes.
        For Each s In sorted
            For Each nde In nLst
                If nde.Text = s Then
                    If pNode Is Nothing = False Then
                        pNode.Nodes.Add(nde)
                    Else
                    End If
                End If
            Next
        Next s
    End Sub
    ''' <summary>
    ''' Rebuilds the clicked node's children from allKNLines: each line whose third field equals the
    ''' first element of the node's Tag becomes a child, and the children are then sorted by text.
    ''' </summary>
    Private Sub cKNExpanded_click(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Dim selectedNode As DevComponents.AdvTree.Node = sender
        selectedNode.Nodes.Clear()
        Try
            For Each ln In allKNLines
                ' Lines are tab-separated as number, title, tag; a line with only two fields has
                ' no tag.
                Dim oneLine = Split(ln, vbTab)
                Dim num As String = oneLine(0)
                Dim title As String = Nothing
                Dim tag As String = Nothing
                If oneLine.Count > 1 Then
                    title = oneLine(1)
                    If oneLine.Count > 2 Then tag = oneLine(2)
                End If
                ' The node's Tag must be indexable; for example the line
                ' "1.01<tab>Concrete<tab>WS1" matches a node whose Tag(0) is "WS1" and yields a
                ' child "1.01 Concrete" tagged ("1.01", "Concrete", "WS1").
                If tag = selectedNode.Tag(0) Then
                    Dim clauseNode_1 As New DevComponents.AdvTree.Node
                    clauseNode_1.Text = num + " " + title
                    Dim clause_nLst As New List(Of String)
                    clause_nLst.Add(num)
                    clause_nLst.Add(title)
                    clause_nLst.Add(tag)
                    clauseNode_1.Tag = clause_nLst
                    AddHandler clauseNode_1.NodeMouseDown, AddressOf Me.clauseUserNodeMouseDown
                    selectedNode.Nodes.Add(clauseNode_1)
                    ' Each child gets a fresh empty node from dummyTag so it shows an expander
                    ' before its own children exist.
                    clauseNode_1.Nodes.Add(dummyTag)
                End If
            Next
            ' orderSubNodes sorts by plain text, so "10" comes before "2" here, unlike the order
            ' sortAndAddNodes gives.
            orderSubNodes(selectedNode)
        Catch ex As Exception
            shared_Error.errorReport(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Starts a Revit drag of the pressed node with a handler flagged as user content, carrying
    ''' both the node and its parent.
    ''' </summary>
    Private Sub clauseUserNodeMouseDown(sender As Object, e As System.Windows.Forms.MouseEventArgs) 'node which is being dragg
        If e.Button = MouseButtons.Left Then
            Dim tnode As Node = sender
            Dim pnode As Node = tnode.Parent
            Dim draggedNode = tnode
            Dim dropHandler As New IDropEvent()
            dropHandler.selNode = draggedNode
            dropHandler.pNode = pnode
            dropHandler.user = True
            UIApplication.DoDragDrop(tnode, dropHandler)
        End If
    End Sub

    ''' <summary>
    ''' Starts the same kind of drag as clauseUserNodeMouseDown, but leaves the handler's parent
    ''' node unset.
    ''' </summary>
    Private Sub KNTagNodeClick(sender As Object, e As System.Windows.Forms.MouseEventArgs)
        If e.Button = MouseButtons.Left Then
            Dim tnode As Node = sender
            Dim draggedNode = tnode
            Dim dropHandler As New IDropEvent()
            dropHandler.selNode = draggedNode
            dropHandler.user = True
            UIApplication.DoDragDrop(tnode, dropHandler)
        End If
    End Sub

    ''' <summary>
    ''' The document, the fix flag and the handler's button and dialog settings are all set before
    ''' ExEvent is raised.
    ''' </summary>
    Private Sub editFamNodeClick(sender As Object, e As System.EventArgs)
        SharedVars.disabledDoc = SharedVars.formdoc
        SharedVars.disabledFix = True
        handler.bttonClick = "disable"
        handler.ShowResultDialog = False
        ExEvent.Raise()
    End Sub

    Private Sub orderSubNodes(ByVal pnode As DevComponents.AdvTree.Node)
        Dim nodeLst As New List(Of DevComponents.AdvTree.Node)
        ' The children are copied first because the query below reads the copy, which stays intact
        ' when pnode.Nodes is cleared.
        For Each nde As DevComponents.AdvTree.Node In pnode.Nodes
            nodeLst.Add(nde)
        Next
        ' Order By uses the default string comparison, so "A10" comes before "A2".
        Dim sortednodes = From nde As Node In nodeLst Order By nde.Text Select nde

        pnode.Nodes.Clear()
        For Each nde As Node In sortednodes
            pnode.Nodes.Add(nde)
        Next
    End Sub

    Private Sub expandOnMouseCLick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Dim selectedNode As DevComponents.AdvTree.Node = sender
        ' Nodes without children are left as they are.
        If selectedNode.HasChildNodes = True Then
            selectedNode.Expanded = True
        End If
    End Sub

    Private Sub clauseNodeMouseDown(sender As Object, e As System.Windows.Forms.MouseEventArgs) 'node which is being dragg
        If e.Button = MouseButtons.Left Then
            Dim tnode As Node = sender
            Dim pnode As Node = tnode.Parent
            Dim draggedNode = tnode

            Dim dropHandler As New IDropEvent()
            dropHandler.selNode = draggedNode
            dropHandler.pNode = pnode
            ' After the drag call returns, a node that has children is expanded.
            UIApplication.DoDragDrop(tnode, dropHandler)
            If tnode.HasChildNodes = True Then
                tnode.Expanded = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns a new empty node on each call, so every parent gets its own placeholder child.
    ''' </summary>
    Private Function dummyTag() As DevComponents.AdvTree.Node
        Dim dummyNode As New DevComponents.AdvTree.Node
        Return dummyNode
    End Function

    ''' <summary>
    ''' Returns True when WS_GUID is the text of any child of a work section in the exported spec
    ''' file. If the section's title differs from txt, it also queues an update and adds a report
    ''' row.
    ''' </summary>
    Private Function doesWSStillExit(ByVal WS_GUID As String, ByVal txt As String) As Boolean

        ' The two replacements leave spaces unchanged but turn any "*" in the instance value into
        ' a space; the export is read from this per-instance folder under the temp directory.
        Dim fileLocation As String = My.Computer.FileSystem.SpecialDirectories.Temp & "\masterKey\" & SharedVars.RevitInstanceGUID.Replace(" ", "*")
        fileLocation = fileLocation.Replace("*", " ")
        Dim doc = New XmlDocument
        doc.Load(fileLocation & "\calnonorSpecexport.xml")
        Dim rootNodes As XmlNodeList = doc.SelectNodes("SpecDataResponse/SpecData/Specification/WorkSections")
        For Each rn As XmlNode In rootNodes
            For Each csn As XmlNode In rn.ChildNodes
                ' Every child of a work section is cast to XmlElement, so a non-element child such
                ' as a comment would throw.
                For Each designSection As XmlElement In csn.ChildNodes
                    If WS_GUID = designSection.InnerText Then
                        Dim nM As New List(Of String)
                        For Each wsTitle As XmlElement In csn.ChildNodes
                            nM.Add(wsTitle.InnerText)
                        Next
                        ' A match on any child counts for the return value, but the title check
                        ' runs only when the GUID is the section's first child. The fourth child
                        ' is taken as the title and compared after txtFormater.
                        If nM(0) = WS_GUID Then
                            If SharedCode.txtFormater(nM(3)) <> txt Then
                                ' clausestoBeUpdated is a flat list of five-entry records: GUID,
                                ' new number or "", new raw text or "", kind, and action; a work
                                ' section record has an empty number and the action "Update".
                                SharedVars.clausestoBeUpdated.Add(WS_GUID)
                                SharedVars.clausestoBeUpdated.Add("")
                                SharedVars.clausestoBeUpdated.Add(nM(3))
                                SharedVars.clausestoBeUpdated.Add("WorkSection")  ' Is it workset or clause?
                                SharedVars.clausestoBeUpdated.Add("Update") ' Delete or update?
                                'update reporting
                                Dim row = SharedVars.updateReportDT.NewRow()
                                ' The row fills columns 0, 1, 3 and 5 with action, kind, old text
                                ' and new formatted text, leaving columns 2 and 4 empty for work
                                ' sections.
                                row(0) = "Update"
                                row(1) = "Worksection"
                                row(3) = txt
                                row(5) = SharedCode.txtFormater(nM(3))
                                SharedVars.updateReportDT.Rows.Add(row)

                            End If
                        End If
                        Return True
                    End If
                Next
            Next
        Next
        ' Nothing converts to False in a Boolean function, so an unmatched GUID returns False.
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns True once CL_GUID matches the first child of a clause inside any work section's
    ''' "Clauses" child, and False otherwise; a changed number or text queues one five-entry record
    ''' and one report row.
    ''' </summary>
    Private Function doesClauseStillExit(ByVal CL_GUID As String, ByVal CL_No As String, ByVal CL_Text As String, ByVal leftString As String, subclause As Boolean, ByVal kParent As String) As Boolean
        Dim fileLocation As String = My.Computer.FileSystem.SpecialDirectories.Temp & "\masterKey\" & SharedVars.RevitInstanceGUID.Replace(" ", "*")
        fileLocation = fileLocation.Replace("*", " ")
        Dim doc = New XmlDocument
        doc.Load(fileLocation & "\calnonorSpecexport.xml")
        Dim rootNodes As XmlNodeList = doc.SelectNodes("SpecDataResponse/SpecData/Specification/WorkSections")
        For Each rn As XmlNode In rootNodes
            For Each csn As XmlNode In rn.ChildNodes
                ' This outer loop runs over the same children as the loop inside it, so the
                ' section's Clauses are scanned once per child; a match returns on the first pass.
                For Each designSection As XmlElement In csn.ChildNodes
                    For Each dsw As XmlNode In csn.ChildNodes
                        ' nM holds the section's child texts, and entries 1 and 2 form the prefix
                        ' of the queued clause key.
                        Dim nM As New List(Of String)
                        For Each wsTitle As XmlElement In csn.ChildNodes
                            nM.Add(wsTitle.InnerText)
                        Next
                        If dsw.Name = "Clauses" Then
                            For Each clause As XmlNode In dsw.ChildNodes


                                Dim cL As New List(Of String)
                                For Each kp As XmlElement In clause.ChildNodes
                                    cL.Add(kp.InnerText)
                                Next
                                ' Clause children are read in order as GUID, number and text.
                                If CL_GUID = cL(0) Then 'check no first
                                    ' A number change takes priority: it queues one record and
                                    ' returns, whether or not the text changed too.
                                    If CL_No <> cL(1) Then ' add changes to list

                                        SharedVars.clausestoBeUpdated.Add(CL_GUID)
                                        ' Section entries "AB" and "12" with new clause number
                                        ' "05" give the key "AB12_4.05".
                                        SharedVars.clausestoBeUpdated.Add(nM(1) + nM(2) + "_4." + cL(1))
                                        ' textChanged is True when the text changed too; it selects
                                        ' "UpdateNoTxt" over "UpdateNo", and the third entry then
                                        ' holds the new raw text instead of "".
                                        Dim textChanged As Boolean = False
                                        If CL_Text <> SharedCode.txtFormater(cL(2)) Then
                                            SharedVars.clausestoBeUpdated.Add(cL(2))
                                            textChanged = True
                                        Else
                                            SharedVars.clausestoBeUpdated.Add("")
                                        End If
                                        SharedVars.clausestoBeUpdated.Add("Clause")  ' Is it workset or clause?
                                        If textChanged = False Then
                                            SharedVars.clausestoBeUpdated.Add("UpdateNo") ' Delete or update?
                                        Else
                                            SharedVars.clausestoBeUpdated.Add("UpdateNoTxt") ' Delete or update?

                                        End If

                                        'update reporting
                                        Dim row = SharedVars.updateReportDT.NewRow()
                                        ' Columns 2 and 4 hold old and new references as
                                        ' leftString, ".", number; leftString "AB12" with numbers
                                        ' "03" and "05" gives "AB12.03" and "AB12.05", while
                                        ' columns 3 and 5 hold the old text and raw new text.
                                        row(0) = "Update"
                                        row(1) = "Clause"
                                        row(2) = leftString + "." + CL_No
                                        row(3) = CL_Text
                                        row(4) = leftString + "." + cL(1)
                                        row(5) = cL(2)
                                        SharedVars.updateReportDT.Rows.Add(row)


                                        Return True
                                    End If
                                    ' With the number unchanged, differing text queues an "Update"
                                    ' record carrying the new raw text.
                                    If CL_Text <> SharedCode.txtFormater(cL(2)) Then 'are both texts the same
                                        SharedVars.clausestoBeUpdated.Add(CL_GUID)
                                        SharedVars.clausestoBeUpdated.Add(nM(1) + nM(2) + "_4." + cL(1))
                                        SharedVars.clausestoBeUpdated.Add(cL(2))
                                        SharedVars.clausestoBeUpdated.Add("Clause")  ' Is it workset or clause?
                                        SharedVars.clausestoBeUpdated.Add("Update") ' Delete or update?

                                        'update reporting
                                        Dim row = SharedVars.updateReportDT.NewRow()
                                        row(0) = "Update"
                                        row(1) = "Clause"
                                        row(2) = leftString + "." + CL_No
                                        row(3) = CL_Text
                                        row(4) = leftString + "." + cL(1)
                                        row(5) = cL(2)
                                        SharedVars.updateReportDT.Rows.Add(row)

                                        Return True
                                    End If
                                    ' A matched clause whose number and text both agree returns
                                    ' True with nothing queued.
                                    Return True

                                End If
                            Next

                        End If

                    Next
                Next
            Next


        Next
        ' Reaching here means no clause had CL_GUID, and Nothing converts to False.
        Return Nothing
    End Function


End Class
