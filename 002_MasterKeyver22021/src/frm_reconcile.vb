' Presents a Revit reconciliation dialog. Elements from mkElementsLst and
' SharedVars.UnrelatedKNElements become grid rows showing their current keynote, and
' SharedVars.kn_NextGenDoc is shown as a keynote tree whose children load on demand. The user
' ticks rows and double-clicks a tree node; assignKeynotes then rewrites each ticked row's Tag
' from its element id into an "id|choice" string. On Button1, each row with a string Tag is
' applied inside one Revit transaction, either clearing or setting the keynote parameters, while
' rows still carrying a bare element id are left untouched. mkElementsLst and doc must be set by
' the caller before the form is shown and applied.
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.DB
Public Class frm_reconcile
    ''' <summary>
    ''' Filled by the caller before Load runs; Load reads it once, so items added afterwards never
    ''' appear in the grid.
    ''' </summary>
    Public mkElementsLst As New List(Of cl_ExistingRevitElements)
    Dim selNode As DevComponents.AdvTree.Node
    ''' <summary>
    ''' Revit document that Button1 opens its transaction on and looks elements up in; it must be
    ''' set before Button1 is clicked.
    ''' </summary>
    Public doc As Document
    ''' <summary>
    ''' Set only when assignKeynotes has changed at least one row; Button1 reads it to decide
    ''' whether to warn that nothing was assigned.
    ''' </summary>
    Dim keynotesAssigned As Boolean = False
    ''' <summary>
    ''' Builds one row per element with four cells: blank, display name, current keynote number and
    ''' the pending choice, which starts as Leave Unassigned. The name gets a "family - " prefix
    ''' only when a family name exists, e.g. family Desk, element 1200 and category Furniture give
    ''' "Desk - 1200 (Furniture)". The keynote tree is built after all rows exist.
    ''' </summary>
    Private Sub frm_reconcile_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        SharedCode.Logger("Starting Reconcile Form")
        For Each mkElm As cl_ExistingRevitElements In mkElementsLst
            If mkElm.FamilyName = "" Then
                Dim obj() As Object = {"", mkElm.ElementName & " (" & mkElm.Cat & ")", mkElm.KeynoteNo, "Leave Unassigned"}
                SuperGridControl1.PrimaryGrid.Rows.Add(New DevComponents.DotNetBar.SuperGrid.GridRow(obj))
            Else
                Dim obj() As Object = {"", mkElm.FamilyName & " - " & mkElm.ElementName & " (" & mkElm.Cat & ")", mkElm.KeynoteNo, "Leave Unassigned"}
                SuperGridControl1.PrimaryGrid.Rows.Add(New DevComponents.DotNetBar.SuperGrid.GridRow(obj))
            End If
            ' The row just added is the last in the collection; its Tag keeps the element id so
            ' Button1 can find the element again, and assignKeynotes later replaces it with an
            ' "id|choice" string.
            Dim gr As DevComponents.DotNetBar.SuperGrid.GridRow = SuperGridControl1.PrimaryGrid.Rows.Cast(Of DevComponents.DotNetBar.SuperGrid.GridRow).Last()
            gr.Tag = mkElm.ElementID
        Next

        ' The second source is handled the same way, so both lists end up as rows of one grid with
        ' the same Tag format.
        For Each mkEl As cl_ExistingUnrelatedKNRevitElements In SharedVars.UnrelatedKNElements
            If mkEl.familyname = "" Then
                Dim obj() As Object = {"", mkEl.ElementName & " (" & mkEl.Cat & ")", mkEl.KeynoteNo, "Leave Unassigned"}
                SuperGridControl1.PrimaryGrid.Rows.Add(New DevComponents.DotNetBar.SuperGrid.GridRow(obj))
            Else
                Dim obj() As Object = {"", mkEl.familyname & " - " & mkEl.ElementName & " (" & mkEl.Cat & ")", mkEl.KeynoteNo, "Leave Unassigned"}
                SuperGridControl1.PrimaryGrid.Rows.Add(New DevComponents.DotNetBar.SuperGrid.GridRow(obj))
            End If
            Dim gr As DevComponents.DotNetBar.SuperGrid.GridRow = SuperGridControl1.PrimaryGrid.Rows.Cast(Of DevComponents.DotNetBar.SuperGrid.GridRow).Last()
            gr.Tag = mkEl.ElementID
        Next
        refreshKBPalletteNew()
        SharedCode.Logger("Finished Loading Reconcile Form")
    End Sub
    Private Sub SuperGridControl1_DragEnter(sender As System.Object, e As System.Windows.Forms.DragEventArgs)

    End Sub
    Private Sub assignKeynotes()
        ' Only the two command nodes (their own text) and keynote nodes (a keynote Tag) carry a
        ' choice. The message under a duplicate work section has neither, so it assigns nothing
        ' and the rows stay ticked.
        If AdvTree_KNTree.SelectedNode.Tag Is Nothing AndAlso AdvTree_KNTree.SelectedNode.Text = "" Then Exit Sub
        Dim found = False
        ' Every ticked row receives the same choice and is unticked, so a later double-click only
        ' affects rows ticked again.
        For Each gr As DevComponents.DotNetBar.SuperGrid.GridRow In SuperGridControl1.PrimaryGrid.Rows
            If gr.Checked = True Then
                gr.Checked = False

                found = True

                ' The command nodes are recognised by the exact bold markup text set in
                ' refreshKBPalletteNew; changing either string there breaks this match.
                If AdvTree_KNTree.SelectedNode.Text = "<b>LEAVE UNASSIGNED</b>" Then
                    gr.Cells(3).Value = "Leave Unassigned"

                    ' A String Tag means the row was assigned before; only its id part gs(0) is
                    ' kept, so repeated assignments replace the choice instead of stacking it.
                    ' Otherwise the Tag is still the ElementId stored by Load.
                    If TypeOf gr.Tag Is String Then
                        Dim gs = Split(CStr(gr.Tag), "|")
                        gr.Tag = Nothing
                        gr.Tag = (gs(0) & "|" & "Leave Unassigned")                    'leave tag as Leave Unassigned
                    Else
                        Dim rowElementId = CType(gr.Tag, ElementId)
                        gr.Tag = Nothing
                        gr.Tag = (rowElementId.ToString & "|" & "Leave Unassigned")                    'leave tag as Leave Unassigned
                    End If

                Else
                    If AdvTree_KNTree.SelectedNode.Text = "<b>REMOVE KEYNOTE</b>" Then
                        gr.Cells(3).Value = "Remove Keynote"
                        If TypeOf gr.Tag Is String Then
                            Dim gs = Split(CStr(gr.Tag), "|")
                            gr.Tag = Nothing
                            gr.Tag = (gs(0) & "|" & "Remove Keynote")                    'leave tag as Remove Keynote
                        Else
                            Dim rowElementId = CType(gr.Tag, ElementId)
                            gr.Tag = Nothing
                            gr.Tag = (rowElementId.ToString & "|" & "Remove Keynote")                    'leave tag as Remove Keynote
                        End If

                    Else
                        ' The grid shows number plus text, but the Tag stores only the number from
                        ' Cells(1). For example a row tagged with element id 4711 and a node
                        ' numbered 05 12 00 with text " - Steel" shows "05 12 00 - Steel" and gets
                        ' Tag "4711|05 12 00".
                        gr.Cells(3).Value = AdvTree_KNTree.SelectedNode.Cells(1).Text & AdvTree_KNTree.SelectedNode.Cells(2).Text
                        If TypeOf gr.Tag Is String Then
                            Dim gs = Split(CStr(gr.Tag), "|")
                            gr.Tag = Nothing
                            gr.Tag = (gs(0) & "|" & AdvTree_KNTree.SelectedNode.Cells(1).Text)                'store element id and desired Keynote
                        Else
                            Dim rowElementId = CType(gr.Tag, ElementId)
                            gr.Tag = Nothing
                            gr.Tag = (rowElementId.ToString & "|" & AdvTree_KNTree.SelectedNode.Cells(1).Text)                'store element id and desired Keynote
                        End If

                    End If
                End If
            End If
        Next
        ' found stays false only when no row was ticked; then the warning is shown and
        ' keynotesAssigned keeps its previous value.
        If found = False Then                                                                                                            '=If Not row is selected
            System.Windows.MessageBox.Show("To assign a keynote you must first select a row by checking the checkbox.", "MasterKey", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Warning)
        Else
            keynotesAssigned = True
        End If
    End Sub
    ''' <summary>
    ''' Rebuilds the tree's top level from records whose parent is "Root", preceded by the two
    ''' command nodes, which carry no Tag so assignKeynotes tells them apart by Text. Each keynote
    ''' node gets a number cell, a text cell, the record as Tag and one empty child;
    ''' AdvTree_KNTree_BeforeExpand fills in the real children.
    ''' </summary>
    Public Sub refreshKBPalletteNew()
        ' The query is deferred, so it is evaluated against SharedVars.kn_NextGenDoc only when the
        ' loop below runs.
        Dim KeyNoteRecords = From vp As cl_kn_NextGenDoc In SharedVars.kn_NextGenDoc _
          Where vp.KeynoteParant = "Root" _
          Select vp
        AdvTree_KNTree.Nodes.Clear()
        ' Repainting is suspended until EndUpdate so the tree is redrawn once after all nodes are
        ' added.
        AdvTree_KNTree.BeginUpdate()
        Dim r As New DevComponents.AdvTree.Node()
        r.Text = "<b>REMOVE KEYNOTE</b>"
        r.Tag = Nothing
        AdvTree_KNTree.Nodes.Add(r)

        Dim w As New DevComponents.AdvTree.Node()
        w.Text = "<b>LEAVE UNASSIGNED</b>"
        w.Tag = Nothing
        AdvTree_KNTree.Nodes.Add(w)
        For Each vp As cl_kn_NextGenDoc In KeyNoteRecords
            Dim t As New DevComponents.AdvTree.Node()

            t.Name = vp.KeynoteNo
            Dim a1 As New DevComponents.AdvTree.Cell
            a1.Text = vp.KeynoteNo
            Dim a2 As New DevComponents.AdvTree.Cell
            a2.Text = ""
            ' The text cell stays empty when the record has no text, otherwise it gets a " - "
            ' prefix so number and text read as one label, which assignKeynotes copies into the
            ' grid.
            If vp.KeynoteText <> "" Then a2.Text = " - " & vp.KeynoteText
            a1.Editable = False
            a1.Tooltip = vp.KeynoteNo & " - " & vp.KeynoteText
            a2.Tooltip = vp.KeynoteNo & " - " & vp.KeynoteText
            a2.Editable = False
            t.Cells.Add(a1)
            t.Cells.Add(a2)
            t.Tag = vp

            ' Placeholder child: without it the root shows no expander and BeforeExpand would
            ' never load its children.
            Dim c As New DevComponents.AdvTree.Node()
            t.Nodes.Add(c)

            Dim status As String = ""
            If status = "Out of Sync" Then status = "   Status: " & status
            If status = "In Sync" Then status = "   Status: " & status
            If status = "Duplicate Worksection" Then status = "   Status: " & status
            If status = "Keynote Deleted" Then status = "   Status: " & status

            ' The tooltip provider is stored on the record itself, so each record holds a
            ' reference to the provider built for its node.
            Dim superToolTip = New NodeSuperTooltipProvider(t)
            vp.superToolTipProv = superToolTip

            t.Tag = vp

            AdvTree_KNTree.Nodes.Add(t)
        Next
        AdvTree_KNTree.EndUpdate()
    End Sub
    ''' <summary>
    ''' Loads a node's children each time it expands, replacing whatever was there, including the
    ''' placeholder, and does nothing while SharedVars.Searching is true. A DuplicateWS node gets
    ''' only a blue message child with no Tag and no Text, which assignKeynotes ignores. Any
    ''' exception, such as a Tag that is not a keynote record, is swallowed by the outer Catch,
    ''' leaving whatever children were built so far.
    ''' </summary>
    Private Sub AdvTree_KNTree_BeforeExpand(sender As Object, e As DevComponents.AdvTree.AdvTreeNodeCancelEventArgs) Handles AdvTree_KNTree.BeforeExpand
        Try
            If SharedVars.Searching = False Then
                Dim CurrentKN = CType(e.Node.Tag, cl_kn_NextGenDoc)
                If CurrentKN.KeynoteStatus = "DuplicateWS" Then
                    e.Node.Nodes.Clear()
                    Dim ab As New DevComponents.AdvTree.Node()

                    Dim cc1 As New DevComponents.AdvTree.Cell
                    cc1.Text = "Duplicate – Either remove or renumber section in NG2"
                    cc1.Text = cc1.Text.Replace(cc1.Text, "<font color='blue'>" & cc1.Text & "</font>")
                    cc1.Editable = False

                    ab.Cells.Add(cc1)

                    e.Node.Nodes.Add(ab)
                    Exit Sub
                End If
                ' Children are records whose parent field equals this node's keynote number;
                ' deleted ones are skipped in the loop below.
                Dim KeyNoteRecords = From vp As cl_kn_NextGenDoc In SharedVars.kn_NextGenDoc _
                                      Where vp.KeynoteParant = CurrentKN.KeynoteNo _
                                      Select vp
                e.Node.Nodes.Clear()
                Dim parrentKeynote As cl_kn_NextGenDoc = e.Node.Tag
                For Each vp As cl_kn_NextGenDoc In KeyNoteRecords
                    If vp.KeynoteDeleted = True Then
                        Continue For
                    End If
                    Dim t As New DevComponents.AdvTree.Node()

                    t.Name = vp.KeynoteNo
                    Dim a1 As New DevComponents.AdvTree.Cell
                    a1.Text = vp.KeynoteNo
                    Dim a2 As New DevComponents.AdvTree.Cell
                    a2.Text = ""
                    If vp.KeynoteText <> "" Then a2.Text = " - " & vp.KeynoteText
                    a1.Editable = False

                    ' Under a WS parent the text cell is locked; under other parents it keeps the
                    ' cell's default editability.
                    If parrentKeynote.KeynoteType = "WS" Then a2.Editable = False

                    a1.Tooltip = vp.KeynoteNo & " - " & vp.KeynoteText
                    a2.Tooltip = vp.KeynoteNo & " - " & vp.KeynoteText
                    t.Cells.Add(a1)
                    t.Cells.Add(a2)
                    Try
                        ' Only children of WS nodes get a placeholder, and only when they have
                        ' records of their own, so further levels can be expanded only below WS
                        ' nodes.
                        If parrentKeynote.KeynoteType = "WS" Then
                            Dim KeyImageRecords = From vb As cl_kn_NextGenDoc In SharedVars.kn_NextGenDoc _
                               Where vb.KeynoteParant = vp.KeynoteNo _
                               Select vb
                            If KeyImageRecords.Count > 0 Then
                                Dim c As New DevComponents.AdvTree.Node()

                                t.Nodes.Add(c)
                            End If
                        End If
                        t.Tag = vp
                        Dim status As String = ""
                        If status = "Out of Sync" Then status = "   Status: " & status
                        If status = "In Sync" Then status = "   Status: " & status
                        If status = "Duplicate Worksection" Then status = "   Status: " & status
                        If status = "Keynote Deleted" Then status = "   Status: " & status

                        Dim superToolTip = New NodeSuperTooltipProvider(t)
                        vp.superToolTipProv = superToolTip

                        If parrentKeynote.KeynoteType = "Clause" Or parrentKeynote.KeynoteType = "UserRoot" Then
                            Try
                                Dim testText As String = vp.dateModified
                                testText = testText.Replace("T", " ")
                                Dim i As Integer = testText.IndexOf("+")
                                If i > -1 Then
                                    testText = testText.Remove(i, testText.Length)
                                End If
                            Catch ex As Exception
                            End Try
                        Else

                        End If
                        t.Tag = vp

                    Catch ex As Exception
                        ' A failure while building one child is reported, but the child is still
                        ' added by the line after this block.
                        shared_Error.errorReport(ex)
                    End Try
                    If parrentKeynote.KeynoteType = "Clause" Or parrentKeynote.KeynoteType = "UserRoot" Then
                    End If
                    e.Node.Nodes.Add(t)
                Next
            End If
        Catch ex As Exception
        End Try
    End Sub
    Private Sub AdvTree_KNTree_NodeMouseDown(sender As Object, e As DevComponents.AdvTree.TreeNodeMouseEventArgs) Handles AdvTree_KNTree.NodeMouseDown
        selNode = e.Node
    End Sub
    ''' <summary>
    ''' Counts rows whose pending-choice cell reads Remove Keynote; Button1 uses the count to decide
    ''' whether to ask for confirmation.
    ''' </summary>
    Private Function getremovedCount() As Integer
        Dim removedCount As Integer = 0
        For Each gr As DevComponents.DotNetBar.SuperGrid.GridRow In SuperGridControl1.PrimaryGrid.Rows
            If gr.Cells(3).Value = "Remove Keynote" Then removedCount += 1
        Next
        Return removedCount
    End Function
    ''' <summary>
    ''' Applies the pending choices. It warns when nothing was assigned and asks for confirmation
    ''' only when at least one row is marked Remove Keynote.
    ''' </summary>
    Private Sub Button1_Click(sender As System.Object, e As System.EventArgs) Handles Button1.Click
        If keynotesAssigned = False Then
            If Windows.MessageBox.Show("No changes were assigned. Do want to exit?", "MasterKey", System.Windows.MessageBoxButton.YesNo, System.Windows.MessageBoxImage.Warning) = System.Windows.MessageBoxResult.Yes Then
                Me.Close()
            Else
                Exit Sub
            End If
        End If
        Dim rmvdCount = getremovedCount()
        If rmvdCount > 0 Then
            If Windows.MessageBox.Show("You are about to Remove and/or Assign " & rmvdCount.ToString & " Keynotes.  Are you sure you want to do this?", "Remove/Assign Keynotes", System.Windows.MessageBoxButton.OKCancel, System.Windows.MessageBoxImage.Warning) = System.Windows.MessageBoxResult.Cancel Then
                Exit Sub
            End If
        End If

        ' All parameter changes happen in one transaction committed at the end, so the batch
        ' becomes a single undo step in Revit.
        Dim t = New Transaction(doc, "Assign Keynote")
        t.Start()
        Dim desiredInstance As Element = Nothing
        For Each gr As DevComponents.DotNetBar.SuperGrid.GridRow In SuperGridControl1.PrimaryGrid.Rows
            ' Only rows touched by assignKeynotes carry a String Tag; rows still holding an
            ' ElementId are skipped.
            If TypeOf gr.Tag Is String Then
                Dim splt = Split(CStr(gr.Tag), "|")
                Dim keyNoteText As String = ""

                If splt(1) = "Leave Unassigned" Then
                    Continue For
                Else
                    ' Remove Keynote maps to an empty string, which clears both parameters and
                    ' triggers the writeElementGUIDData call below.
                    If splt(1) = "Remove Keynote" Then
                        keyNoteText = ""
                    Else
                        keyNoteText = splt(1)
                    End If
                    ' The id part is the text produced by ElementId.ToString in assignKeynotes,
                    ' converted implicitly to Integer to rebuild the id.
                    Dim InstanceElementId As Integer = splt(0)
                    desiredInstance = doc.GetElement(New ElementId(InstanceElementId))
                    Try
                        If keyNoteText = "" Then SharedCode.writeElementGUIDData("", "", desiredInstance, "", "")

                        ' The two parameters are set in separate Try blocks, so an element lacking
                        ' one of them, where Parameter returns Nothing, still gets the other.
                        Try
                            desiredInstance.Parameter(BuiltInParameter.KEYNOTE_PARAM).Set(keyNoteText)
                        Catch ex As Exception
                        End Try

                        Try
                            desiredInstance.Parameter(BuiltInParameter.ALL_MODEL_KEYNOTE).Set(keyNoteText)
                        Catch ex As Exception
                        End Try
                    Catch ex As Exception
                        ' Failures outside the two parameter writes, such as in
                        ' writeElementGUIDData, are reported, and the loop continues with the next
                        ' row.
                        shared_Error.errorReport(ex)
                    End Try
                End If
            End If
        Next
        t.Commit()
        Me.Close()
    End Sub
    Private Sub Button2_Click(sender As System.Object, e As System.EventArgs) Handles Button2.Click
        ' Ticks every row so the next double-click on the tree assigns to all of them.
        For Each gr As DevComponents.DotNetBar.SuperGrid.GridRow In SuperGridControl1.PrimaryGrid.Rows
            gr.Checked = True
        Next
    End Sub
    Private Sub Button3_Click(sender As System.Object, e As System.EventArgs) Handles Button3.Click
        For Each gr As DevComponents.DotNetBar.SuperGrid.GridRow In SuperGridControl1.PrimaryGrid.Rows
            gr.Checked = False
        Next
    End Sub
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()
        SharedCode.Logger("New Form")
        ' Add any initialization after the InitializeComponent() call.

    End Sub
    ''' <summary>
    ''' Double-clicking a tree node is how a choice is applied to the ticked rows.
    ''' </summary>
    Private Sub AdvTree_KNTree_NodeDoubleClick(sender As Object, e As DevComponents.AdvTree.TreeNodeMouseEventArgs) Handles AdvTree_KNTree.NodeDoubleClick
        assignKeynotes()
    End Sub

    Private Sub AdvTree_KNTree_BeforeNodeDrop(sender As Object, e As DevComponents.AdvTree.TreeDragDropEventArgs) Handles AdvTree_KNTree.BeforeNodeDrop
    End Sub

    ''' <summary>
    ''' Closes without opening a transaction, so pending choices are discarded.
    ''' </summary>
    Private Sub Button4_Click(sender As System.Object, e As System.EventArgs) Handles Button4.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Cancels a tree drag unless at least one grid row is highlighted; it checks IsSelected, not
    ''' the checkbox.
    ''' </summary>
    Private Sub AdvTree_KNTree_BeforeNodeDragStart(sender As Object, e As DevComponents.AdvTree.AdvTreeNodeCancelEventArgs) Handles AdvTree_KNTree.BeforeNodeDragStart
        Dim found = False
        For Each gr As DevComponents.DotNetBar.SuperGrid.GridRow In SuperGridControl1.PrimaryGrid.Rows
            If gr.IsSelected = True Then
                found = True
                Exit For
            End If
        Next
        If found = False Then
            e.Cancel = True
            MsgBox("To assign a keynote you must first select a row by checking the checkbox.")
        End If
    End Sub

    ''' <summary>
    ''' Ticks only rows highlighted in the grid, turning a grid selection into the checkbox state
    ''' that assignKeynotes reads.
    ''' </summary>
    Private Sub Button5_Click(sender As System.Object, e As System.EventArgs) Handles Button5.Click
        For Each gr As DevComponents.DotNetBar.SuperGrid.GridRow In SuperGridControl1.PrimaryGrid.Rows
            If gr.IsSelected = True Then
                gr.Checked = True
            End If
        Next
    End Sub
End Class
