' Runs a keynote side panel inside Revit. It rebuilds the keynote tree when the document's keynote
' table points at a different file, deletes keynote lines from the keynote text file, saves and
' restores which tree nodes are expanded, starts drags of keynote nodes into Revit, and opens
' building-code pages in the browser. The timer handler is where rebuilding starts: it runs only
' when the shared sharedRefresh flag is set, and it clears frm_Ini whenever the table's in-session
' path changes, so the tree is rebuilt once per change. Deletion rewrites the file at docKNPathLoc
' and then prunes the tree node, so no reload is needed. Expansion state passes through
' currentExpNodes: getExpandedNodes fills it with node names, and the refresh pair later
' re-expands nodes whose names match.
Imports MasterKeyver2_2021.SharedCode
Imports MasterKeyver2_2021.SharedVars
Partial Public Class frm_mewMainUI
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' These fields are declared with Dim and New but no As clause, so they are typed Object, and
    ''' member calls on them such as Nodes.Add are resolved at run time.
    ''' </summary>
    Dim UserKNNode = New DevComponents.AdvTree.Node
    Dim masterKNNode = New DevComponents.AdvTree.Node
    Dim reloadKNFile As Boolean = False
    Dim allKNLines As New List(Of String)
    ''' <summary>
    ''' Holds the exact keynote lines that removeKNOLD drops from the file. It is cleared and
    ''' reseeded on each deletion.
    ''' </summary>
    Dim listToDelete As New List(Of String)
    Dim customClausesToBeKept As New List(Of String)
    ''' <summary>
    ''' Last in-session keynote table path seen by the timer. A different path clears frm_Ini and
    ''' forces the tree to be rebuilt.
    ''' </summary>
    Dim insessionKNPath As String = ""
    ''' <summary>
    ''' Names of the nodes that were expanded when getExpandedNodes last ran. The refresh methods
    ''' re-expand by these names, so two nodes that share a name are both restored.
    ''' </summary>
    Dim currentExpNodes As List(Of String) = New List(Of String)
    Dim progressMessageTxt As String = ""
    Dim currentSelNode = New DevComponents.AdvTree.Node
    Dim editedCellGUID As String = ""
    Dim PrevActiveDocName As String = ""

    ''' <summary>
    ''' Expands every descendant of n depth-first. A child whose Text is empty is skipped along with
    ''' its whole subtree, so the empty placeholder children created during the rebuild are never
    ''' expanded.
    ''' </summary>
    Private Sub expandAllCNodes(ByVal n As DevComponents.AdvTree.Node)
        For Each cn As DevComponents.AdvTree.Node In n.Nodes
            If cn.Text <> "" Then
                cn.Expanded = True
                If cn.HasChildNodes = True Then
                    expandAllCNodes(cn)
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Deletes the selected keynote after the user confirms. The selected node is first expanded,
    ''' then its subtree is expanded, so the user sees that subtree while the question is shown. If
    ''' the user declines, nothing is changed.
    ''' </summary>
    Private Sub removeKNOLD()
        Try
            Dim cNode As DevComponents.AdvTree.Node = AdvTree_KNTree.SelectedNode
            cNode.ExpandAll()
            cNode.Expanded = True
            expandAllCNodes(cNode)
            If TD_DeleteKNQuestion() = True Then
                listToDelete.Clear()
                ' Rebuilds the node's file line by joining Tag(0), Tag(1) and Tag(2) with tabs.
                ' Only a line equal to this text, character for character, is removed, so a line
                ' that differs by so much as a trailing space stays.
                listToDelete.Add(cNode.Tag(0) + vbTab + cNode.Tag(1) + vbTab + cNode.Tag(2))
                getTVItoDelete(cNode)
                '2)read line by line the original keynotes by using streamreader append text into new keynotes  untill reach the lines to be removed. For this part, we need to know the line index of KN to be replaced to be SKIPPED when streamwriter
                System.IO.File.Copy(docKNPathLoc, System.IO.Path.GetDirectoryName(docKNPathLoc) + "\tmp.txt", True)
                Dim tmpReader As New System.IO.StreamReader(System.IO.Path.GetDirectoryName(docKNPathLoc) + "\tmp.txt")
                Dim tmpWriter As New System.IO.StreamWriter(docKNPathLoc, False)
                ' Copies every line except those in listToDelete. For example, with file lines X,
                ' A<tab>B<tab>C, Y and that middle line in the list, the output is X then Y. A
                ' matching line reads the next line and jumps past the write.
                Dim Str As String = tmpReader.ReadLine
                While Not Str Is Nothing
                    For Each line As String In listToDelete
                        If line = Str Then
                            Str = tmpReader.ReadLine
                            GoTo NextLine
                        Else
                        End If
                    Next
                    tmpWriter.WriteLine(Str)
                    Str = tmpReader.ReadLine
NextLine:
                End While
                tmpReader.Close()
                System.IO.File.Delete(System.IO.Path.GetDirectoryName(docKNPathLoc) + "\tmp.txt")
                tmpWriter.Close()
                '3)remove the node from the advactree so we dont have to reload keynotes
                Dim ptn As DevComponents.AdvTree.Node = cNode.Parent
                ' Removes the node from its parent in the tree so the display matches the file
                ' without a reload, then shows the out-of-date dialog.
                ptn.Nodes.Remove(cNode)
                SharedCode.showKNOutOfDateDialog()
            End If
        Catch ex As Exception
            shared_Error.errorReport(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Climbs through parents for as long as each parent has the same runtime type as the current
    ''' node. It returns the first node whose parent has a different type, or the top node when
    ''' every ancestor has the same type.
    ''' </summary>
    Private Function FindRootNode(ByVal treeNode As DevComponents.AdvTree.Node) As DevComponents.AdvTree.Node
        While (Not (treeNode.Parent Is Nothing))
            If treeNode.GetType() Is treeNode.Parent.GetType() Then
                treeNode = treeNode.Parent
            Else
                Return treeNode
            End If
        End While
        Return treeNode
    End Function
    ''' <summary>
    ''' Re-expands the top-level nodes whose Name is in currentExpNodes, and through the child
    ''' method their descendants. Recursion goes only into nodes that matched, so a recorded child
    ''' under an unrecorded parent stays collapsed. Any exception is swallowed.
    ''' </summary>
    Private Sub refreshCurrentlyExpandedNodes()
        Try
            For Each n As DevComponents.AdvTree.Node In Me.AdvTree_KNTree.Nodes
                For Each item As String In currentExpNodes
                    If n.Name = item Then
                        n.Expand()
                        refreshCurrentlyExpandedChildNodes(n)
                    End If
                Next
            Next
        Catch ex As Exception

        End Try
    End Sub
    Private Sub refreshCurrentlyExpandedChildNodes(ByVal cNode As DevComponents.AdvTree.Node)
        For Each cn As DevComponents.AdvTree.Node In cNode.Nodes
            For Each item As String In currentExpNodes
                If cn.Name = item Then
                    cn.Expand()
                    refreshCurrentlyExpandedChildNodes(cn)
                End If
            Next
        Next
    End Sub
    ''' <summary>
    ''' Records the names of expanded nodes, starting from the roots. It descends only into expanded
    ''' nodes, so a child left expanded under a collapsed parent is not recorded. The list is
    ''' cleared first, so each call replaces the previous snapshot.
    ''' </summary>
    Private Sub getExpandedNodes()
        currentExpNodes.Clear()
        For Each n As DevComponents.AdvTree.Node In AdvTree_KNTree.Nodes
            If n.Expanded = True Then
                currentExpNodes.Add(n.Name)
                If n.HasChildNodes = True Then
                    getExpandedChildnodes(n)
                End If
            End If
        Next
    End Sub
    Private Sub getExpandedChildnodes(ByVal cNode As DevComponents.AdvTree.Node)
        For Each cn As DevComponents.AdvTree.Node In cNode.Nodes
            If cn.Expanded = True Then
                currentExpNodes.Add(cn.Name)
                If cn.HasChildNodes = True Then
                    getExpandedChildnodes(cn)
                End If
            End If
        Next
    End Sub
    Private Sub EditKeynoteToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles EditKeynoteToolStripMenuItem.Click

    End Sub
    ''' <summary>
    ''' Returns every line that follows the "#User Specific Keynotes" marker, in file order. The
    ''' flag is set after the add check, so the marker line itself is excluded. If there is no
    ''' marker, the list is empty. A later repeat of the marker would be added as an ordinary line.
    ''' </summary>
    Private Function getallCustomKNLines() As List(Of String)
        'if line is user keynote then add to list
        Dim alluserKNlines As New List(Of String)
        Dim tmpReader As New System.IO.StreamReader(docKNPathLoc)
        Dim Str As String = tmpReader.ReadLine
        Dim isUserLine As Boolean = False
        While Not Str Is Nothing
            If isUserLine = True Then
                alluserKNlines.Add(Str)
            End If
            If Str = "#User Specific Keynotes" Then
                isUserLine = True
            End If
            Str = tmpReader.ReadLine
        End While
        tmpReader.Close()
        Return alluserKNlines
    End Function
    ''' <summary>
    ''' Filters the WPF tree items by a case-insensitive substring match on each item's Header. A
    ''' match makes the item's parent visible and leaves the item's own visibility unchanged. A
    ''' non-match collapses the item. It recurses into every item that has children, whether it
    ''' matched or not.
    ''' </summary>
    Private Sub searchMSKN(ByVal n As System.Windows.Controls.TreeViewItem, ByVal searchStr As String)
        For Each nodeItem As System.Windows.Controls.TreeViewItem In n.Items
            Dim currentKNkId As String = nodeItem.Header
            currentKNkId = currentKNkId.ToLower
            If currentKNkId.Contains(searchStr.ToLower) = True Then
                Dim ptn As System.Windows.Controls.TreeViewItem = nodeItem.Parent
                ptn.Visibility = Windows.Visibility.Visible
            Else
                nodeItem.Visibility = Windows.Visibility.Collapsed
            End If
            If nodeItem.HasItems = True Then
                searchMSKN(nodeItem, searchStr)
            End If
        Next

        ' This runs at the end of every call, recursive ones included, so the user keynote node
        ' always ends up holding only this one message item. UserKNNode is typed Object, so Nodes
        ' is resolved at run time.
        UserKNNode.Nodes.Clear()
        Dim t = New DevComponents.AdvTree.Node()
        t.Text = "Search not available for user keynotes yet!"
        UserKNNode.Nodes.Add(t)
    End Sub
    Private Sub AdvTree1_BeforeExpand(sender As Object, e As DevComponents.AdvTree.AdvTreeNodeCancelEventArgs)
        WebBrowser1.Dock = DockStyle.Fill
        WebBrowser1.BringToFront()
    End Sub
    ''' <summary>
    ''' Publishes this form through SharedVars.sharedFrm once its controls exist, so shared code can
    ''' reach the panel.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        SharedVars.sharedFrm = Me
    End Sub

    ''' <summary>
    ''' Cancelling every BeforeExpand means nodes in this tree never open. Clicks are handled as
    ''' links instead.
    ''' </summary>
    Private Sub AdvTree3_BeforeExpand(sender As Object, e As DevComponents.AdvTree.AdvTreeNodeCancelEventArgs) Handles AdvTree3.BeforeExpand
        e.Cancel = True
    End Sub

    Private Sub AdvTree3_NodeClick(sender As Object, e As DevComponents.AdvTree.TreeNodeMouseEventArgs) Handles AdvTree3.NodeClick
        e.Node.Expanded = False
        ' Builds a number from the time of day with its colons removed. For 13:45:10 the text is
        ' 134510, and ((134510*7 - 442)*8 + 3044)*24 gives 180769632. The largest value, from
        ' 23:59:59, is 317117088, which still fits in an Integer.
        Dim currentTime As String = TimeOfDay.TimeOfDay.ToString.Replace(":", "")
        Dim mkid As Integer = ((((CDbl(currentTime) * 7) - 442) * 8) + 3044) * 24
        Dim rndm As New Random
        Dim rndmNum As Integer = rndm.Next(10000)
        ' The query sends the user name setting, then a random number from 0 to 9999 joined
        ' directly to the computed value with no separator.
        Call Process.Start("http://www.portal.example/mslink.aspx?pl=212&mk=" & My.Settings.sUserName & "&mkid=" & rndmNum.ToString & mkid.ToString)
    End Sub

    ''' <summary>
    ''' Only the node with this exact text opens a document in the browser, and its expansion is
    ''' cancelled. All other nodes expand normally.
    ''' </summary>
    Private Sub AdvTree2_BeforeExpand(sender As Object, e As DevComponents.AdvTree.AdvTreeNodeCancelEventArgs) Handles AdvTree2.BeforeExpand
        If e.Node.Text = "New Zealand Building Code" Then
            Call Process.Start("http://www.dbh.govt.nz/UserFiles/File/Publications/Building/Compliance-documents/building-code-handbook-amendment-12.pdf")
            'disable the expansion of this node
            e.Cancel = True
        End If
    End Sub
    ''' <summary>
    ''' Does nothing unless sharedRefresh is set. The timer is stopped and the flag cleared first,
    ''' so one request leads to a single pass. Exceptions from the whole pass are swallowed.
    ''' </summary>
    Private Sub Timer_Refresh_Tick(sender As Object, e As EventArgs)
        Try
            If sharedRefresh = True Then
                SharedTimer.Stop()
                sharedRefresh = False

                ' The label is refreshed only while it shows the unassigned placeholder. If
                ' readPIDOcNameStr returns Nothing, the placeholder is kept.
                If LabelX1.Text = "Project Unassigned to Specification" Then
                    Dim lbText As String = SharedCode.readPIDOcNameStr
                    If Not lbText Is Nothing Then
                        Me.LabelX1.Text = lbText
                    Else
                        Me.LabelX1.Text = "Project Unassigned to Specification"
                    End If
                End If

                Dim ktbl As Autodesk.Revit.DB.KeynoteTable = Autodesk.Revit.DB.KeynoteTable.GetKeynoteTable(formdoc)
                ' Reads the document's keynote table reference through the Revit API. Its
                ' InSessionPath is what decides whether the tree must be rebuilt.
                Dim ertbl As Autodesk.Revit.DB.ExternalResourceReference = ktbl.GetExternalResourceReference(Autodesk.Revit.DB.ExternalResourceTypes.BuiltInExternalResourceTypes.KeynoteTable)

                If ertbl.InSessionPath <> insessionKNPath Then '25/08/2020
                    frm_Ini = False
                    insessionKNPath = ertbl.InSessionPath
                End If

                If frm_Ini = False Then
                    'LoadKeynote
                    Me.AdvTree_KNTree.Nodes.Clear()
                    Me.AdvTree_SpecList.Nodes.Clear()
                    ' The panel tree is built only when the keynote file path uses this scheme
                    ' prefix. Any other path leaves the trees empty and the label set to the
                    ' placeholder.
                    If ertbl.InSessionPath.StartsWith("MasterKey 2016://") Then

                        Me.AdvTree_KNTree.Nodes.Clear()
                        Me.LabelX1.Text = ertbl.GetResourceShortDisplayName().Replace(".txt", "")

                        Dim msNode As New DevComponents.AdvTree.Node
                        msNode.Text = "Dortedex Keynotes"
                        msNode.Style = nodeStyleBold()
                        msNode.ContextMenu = CMS_MSRMCMenu
                        Me.AdvTree_KNTree.Nodes.Add(msNode)
                        ' masterKNNode and UserKNNode keep references to the two root nodes so
                        ' other handlers can fill them later.
                        masterKNNode = msNode
                        Dim mstemp As New DevComponents.AdvTree.Node
                        ' Each of these roots gets one empty child, so it has a node under it
                        ' before any real keynotes are added. expandAllCNodes skips such
                        ' empty-text children.
                        msNode.Nodes.Add(mstemp)

                        Dim uNode = New DevComponents.AdvTree.Node
                        uNode.Text = SharedCode.txtFormater("Project Keynotes")
                        uNode.Style = nodeStyleBold()
                        uNode.ContextMenu = CMS_LoadCustomKeynotes
                        UserKNNode = uNode
                        Me.AdvTree_KNTree.Nodes.Add(UserKNNode)
                        Dim utemp As New DevComponents.AdvTree.Node
                        UserKNNode.nodes.add(utemp)

                        Dim mkTagNode = New DevComponents.AdvTree.Node
                        mkTagNode.Text = "Dortedex Keynote Tag"
                        mkTagNode.Style = nodeStyleBold()
                        Me.AdvTree_KNTree.Nodes.Add(mkTagNode)
                        Dim dmkntagchild = New DevComponents.AdvTree.Node
                        dmkntagchild.Text = "Dortedex_KN_Tag.RFA"
                        dmkntagchild.Tooltip = "Drag and Drop to load and insert Sample Keynote Tag."
                        ' The tag file node reacts to mouse-down through KNTagNodeClick rather
                        ' than through the tree's drag start.
                        AddHandler dmkntagchild.NodeMouseDown, AddressOf KNTagNodeClick
                        mkTagNode.Nodes.Add(dmkntagchild)

                        AdvTree_KNTree.CollapseAll()


                    Else
                        Me.LabelX1.Text = "Project Unassigned to Specification"

                    End If
                    ' Set in both branches, so the rebuild runs again only after insessionKNPath
                    ' changes and clears the flag.
                    frm_Ini = True
                End If
                Try
                    If disabledFix = True Then
                        ' For family documents, the handler's bttonClick must be set before
                        ' ExEvent.Raise, so that when Revit runs the external event the handler
                        ' reads "BugFix". Errors here are shown in a message box instead of being
                        ' swallowed.
                        If formdoc.IsFamilyDocument = True Then
                            handler.bttonClick = "BugFix"
                            ExEvent.Raise()
                        End If
                    End If
                Catch ex As Exception
                    MsgBox(ex.Message)
                End Try
            End If
        Catch ex As Exception

        End Try
    End Sub
    Private Sub Node3_NodeClick(sender As Object, e As EventArgs)
    End Sub
    ''' <summary>
    ''' Each of these node handlers opens a fixed building-code page in the default browser through
    ''' Process.Start. The node that is clicked chooses the page.
    ''' </summary>
    Private Sub Node4_NodeClick(sender As Object, e As EventArgs)
        Call Process.Start("http://www.dbh.govt.nz/UserFiles/File/Publications/Building/Compliance-documents/building-code-handbook-amendment-12.pdf")
    End Sub
    Private Sub Node5_NodeClick(sender As Object, e As EventArgs) Handles Node5.NodeClick
        Call Process.Start("https://www.building.govt.nz/building-code-compliance/b-stability/b1-structure/")
    End Sub
    Private Sub Node1_NodeClick(sender As Object, e As EventArgs) Handles Node1.NodeClick
        Call Process.Start("https://www.building.govt.nz/building-code-compliance/b-stability/b2-durability/")
    End Sub
    Private Sub Node9_NodeClick(sender As Object, e As EventArgs) Handles Node9.NodeClick
        Call Process.Start("https://www.building.govt.nz/building-code-compliance/c-protection-from-fire/c-clauses-c1-c6/")
    End Sub
    Private Sub Node10_NodeClick(sender As Object, e As EventArgs) Handles Node10.NodeClick
        Call Process.Start("https://www.building.govt.nz/building-code-compliance/d-access/d1-access-routes/")
    End Sub
    Private Sub Node11_NodeClick(sender As Object, e As EventArgs) Handles Node11.NodeClick
        Call Process.Start("https://www.building.govt.nz/building-code-compliance/d-access/d2-mechanical-installations-for-access/")
    End Sub
    Private Sub Node12_NodeClick(sender As Object, e As EventArgs) Handles Node12.NodeClick
        Call Process.Start("https://www.building.govt.nz/building-code-compliance/e-moisture/e1-surface-water/")
    End Sub
    Private Sub Node13_NodeClick(sender As Object, e As EventArgs) Handles Node13.NodeClick
        Call Process.Start("https://www.building.govt.nz/building-code-compliance/e-moisture/e2-external-moisture/")
    End Sub
    Private Sub Node14_NodeClick(sender As Object, e As EventArgs) Handles Node14.NodeClick
        Call Process.Start("https://www.building.govt.nz/building-code-compliance/e-moisture/e3-internal-moisture/")
    End Sub
    Private Sub Node15_NodeClick(sender As Object, e As EventArgs) Handles Node15.NodeClick
        Call Process.Start("https://www.building.govt.nz/building-code-compliance/f-safety-of-users/f1-hazardous-agents-on-site/")

    End Sub
    Private Sub Node16_NodeClick(sender As Object, e As EventArgs) Handles Node16.NodeClick
        Call Process.Start("https://www.building.govt.nz/building-code-compliance/f-safety-of-users/f2-hazardous-building-materials/")

    End Sub
    Private Sub Node17_NodeClick(sender As Object, e As EventArgs) Handles Node17.NodeClick
        Call Process.Start("https://www.building.govt.nz/building-code-compliance/f-safety-of-users/f3-hazardous-substances-and-processes/")
    End Sub
    Private Sub Node18_NodeClick(sender As Object, e As EventArgs) Handles Node18.NodeClick
        Call Process.Start("https://www.building.govt.nz/building-code-compliance/f-safety-of-users/")
    End Sub
    Private Sub Node19_NodeClick(sender As Object, e As EventArgs) Handles Node19.NodeClick
        Call Process.Start("https://www.building.govt.nz/building-code-compliance/f-safety-of-users/f5-construction-and-demolition-hazards/")

    End Sub
    Private Sub Node20_NodeClick(sender As Object, e As EventArgs) Handles Node20.NodeClick
        Call Process.Start("https://www.building.govt.nz/building-code-compliance/f-safety-of-users/f6-visibility-in-escape-routes/")

    End Sub
    Private Sub Node21_NodeClick(sender As Object, e As EventArgs) Handles Node21.NodeClick
        Call Process.Start("https://www.building.govt.nz/building-code-compliance/f-safety-of-users/f7-warning-systems/")

    End Sub
    Private Sub Node22_NodeClick(sender As Object, e As EventArgs) Handles Node22.NodeClick
        Call Process.Start("https://www.building.govt.nz/building-code-compliance/f-safety-of-users/f8-signs/")
    End Sub
    Private Sub Node23_NodeClick(sender As Object, e As EventArgs) Handles Node23.NodeClick
        Call Process.Start("https://www.building.govt.nz/building-code-compliance/g-services-and-facilities/g1-personal-hygiene/")

    End Sub
    Private Sub Node24_NodeClick(sender As Object, e As EventArgs) Handles Node24.NodeClick
        Call Process.Start("https://www.building.govt.nz/building-code-compliance/g-services-and-facilities/g2-laundering/")

    End Sub
    Private Sub Node25_NodeClick(sender As Object, e As EventArgs) Handles Node25.NodeClick
        Call Process.Start("https://www.building.govt.nz/building-code-compliance/g-services-and-facilities/g3-food-preparation-and-prevention-of-contamination/")


    End Sub
    Private Sub Node26_NodeClick(sender As Object, e As EventArgs) Handles Node26.NodeClick
        Call Process.Start("https://www.building.govt.nz/building-code-compliance/g-services-and-facilities/g4-ventilation/")


    End Sub
    Private Sub Node27_NodeClick(sender As Object, e As EventArgs) Handles Node27.NodeClick
        Call Process.Start("https://www.building.govt.nz/building-code-compliance/g-services-and-facilities/g5-interior-environment/")


    End Sub
    Private Sub Node28_NodeClick(sender As Object, e As EventArgs) Handles Node28.NodeClick
        Call Process.Start("https://www.building.govt.nz/building-code-compliance/g-services-and-facilities/g6-airborne-and-impact-sound/")

    End Sub
    Private Sub Node29_NodeClick(sender As Object, e As EventArgs) Handles Node29.NodeClick
        Call Process.Start("https://www.building.govt.nz/building-code-compliance/g-services-and-facilities/g7-natural-light/")

    End Sub
    Private Sub Node30_NodeClick(sender As Object, e As EventArgs) Handles Node30.NodeClick
        Call Process.Start("https://www.building.govt.nz/building-code-compliance/g-services-and-facilities/g8-artificial-light/")

    End Sub
    Private Sub Node31_NodeClick(sender As Object, e As EventArgs) Handles Node31.NodeClick
        Call Process.Start("https://www.building.govt.nz/building-code-compliance/g-services-and-facilities/g9-electricity/")

    End Sub
    Private Sub Node32_NodeClick(sender As Object, e As EventArgs) Handles Node32.NodeClick
        Call Process.Start("https://www.building.govt.nz/building-code-compliance/g-services-and-facilities/g10-piped-services/")

    End Sub
    Private Sub Node33_NodeClick(sender As Object, e As EventArgs) Handles Node33.NodeClick
        Call Process.Start("https://www.building.govt.nz/building-code-compliance/g-services-and-facilities/g11-gas-as-an-energy-source/")

    End Sub
    Private Sub Node34_NodeClick(sender As Object, e As EventArgs) Handles Node34.NodeClick
        Call Process.Start("https://www.building.govt.nz/building-code-compliance/g-services-and-facilities/g12-water-supplies/")

    End Sub
    Private Sub Node35_NodeClick(sender As Object, e As EventArgs) Handles Node35.NodeClick
        Call Process.Start("https://www.building.govt.nz/building-code-compliance/g-services-and-facilities/g13-foul-water/")

    End Sub
    Private Sub Node36_NodeClick(sender As Object, e As EventArgs) Handles Node36.NodeClick
        Call Process.Start("https://www.building.govt.nz/building-code-compliance/g-services-and-facilities/g14-industrial-liquid-waste/")

    End Sub
    Private Sub Node37_NodeClick(sender As Object, e As EventArgs) Handles Node37.NodeClick
        Call Process.Start("https://www.building.govt.nz/building-code-compliance/g-services-and-facilities/g15-solid-waste/")

    End Sub
    Private Sub Node38_NodeClick(sender As Object, e As EventArgs) Handles Node38.NodeClick
        Call Process.Start("https://www.building.govt.nz/building-code-compliance/h-energy-efficiency/h1-energy-efficiency/")

    End Sub
    ''' <summary>
    ''' Holding Shift skips the drag completely. Holding Ctrl marks the drop as an edit through
    ''' editMode.
    ''' </summary>
    Private Sub AdvTree_KNTree_NodeDragStart(sender As Object, e As EventArgs) Handles AdvTree_KNTree.NodeDragStart

        If My.Computer.Keyboard.ShiftKeyDown = False Then
            Try
                Dim snd As DevComponents.AdvTree.Node = sender
                Dim ptn As DevComponents.AdvTree.Node = snd.Parent
                Dim dpt As New IDropEvent
                If My.Computer.Keyboard.CtrlKeyDown = True Then
                    dpt.editMode = True
                Else
                    dpt.editMode = False
                End If
                dpt.selNode = snd
                dpt.pNode = ptn
                ' The dragged node and its parent are also stored in shared variables, so code
                ' outside this form can reach them after the drop.
                SharedDroppedNode = snd
                SharedDroppedPNode = ptn

                'suppress Keynotes and Cancel button click
                SharedCode.killSuppressProcess()
                ' These strings are passed to autoCloseDialog with True after suppressKill is
                ' raised. killSuppressProcess runs before both.
                Dim slist As New List(Of String)
                slist.Add("Keynotes|-|[MasterKey|ver|2://")
                slist.Add("Cancel")
                suppressKill = True
                SharedCode.autoCloseDialog(slist, True)

                ' Hands the node and the drop object to Revit. Revit calls back into dpt when the
                ' item is dropped in the application, and any exception from the drag is
                ' swallowed.
                Autodesk.Revit.UI.UIApplication.DoDragDrop(snd, dpt)
            Catch ex As Exception
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Each mode button stores its mode word, "Element", "Material" or "User", in the settings and
    ''' saves at once, so the choice persists. It also updates the host button's image, colour and
    ''' tooltip to match.
    ''' </summary>
    Private Sub SplitBtn_Element_Click(sender As Object, e As EventArgs) Handles SplitBtn_Element.Click

        My.Settings.sIsElementMode = "Element"
        Me.SPlitBtn_Host.Image = My.Resources.KNElementIcon16x16Trans
        Me.SPlitBtn_Host.ColorTable = DevComponents.DotNetBar.eButtonColor.Blue
        Me.SPlitBtn_Host.Tooltip = "Element Keynote Mode"
        My.Settings.Save()
    End Sub

    Private Sub SplitBtn_Material_Click(sender As Object, e As EventArgs) Handles SplitBtn_Material.Click
        My.Settings.sIsElementMode = "Material"
        Me.SPlitBtn_Host.Image = My.Resources.KNMaterialIcon16x16Trans
        Me.SPlitBtn_Host.ColorTable = DevComponents.DotNetBar.eButtonColor.Orange
        Me.SPlitBtn_Host.Tooltip = "Material Keynote Mode"
        My.Settings.Save()
    End Sub

    Private Sub PlitBtn_User_Click(sender As Object, e As EventArgs) Handles PlitBtn_User.Click
        My.Settings.sIsElementMode = "User"
        Me.SPlitBtn_Host.Image = My.Resources.KNUserIcon16x16
        Me.SPlitBtn_Host.ColorTable = DevComponents.DotNetBar.eButtonColor.Office2007WithBackground
        Me.SPlitBtn_Host.Tooltip = "User Keynote Mode"
        My.Settings.Save()
    End Sub
End Class
