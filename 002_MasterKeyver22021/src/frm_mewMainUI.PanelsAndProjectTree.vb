' Manages the form's stack of expandable side panels and builds the specification tree.
' Mouse-driven expand events on the panels act like an accordion: a click can only open a panel,
' and opening one collapses and restyles every other panel except ExpandablePanel1, using
' unSectedTitle for the unselected look and setSectedTitle for the opened one. setPanelHeight
' sizes an opened panel so the title bars below it still fit. buildProjectTree turns a flat list
' of cl_Projects rows, one per specification, into a tree grouped by status and then by project.
' It can filter that tree by the text in MaskedTextBoxAdv2, and double-clicking a specification
' leaf calls docNodeClick.
Imports DevComponents.DotNetBar
Imports DevComponents.DotNetBar.Metro
Imports System.Data.OleDb
Imports System.IO.Directory
Imports DevComponents.DotNetBar.Controls
Imports DevComponents.AdvTree
Imports Autodesk
Imports DevComponents.DotNetBar.SuperGrid


Partial Public Class frm_mewMainUI
    Inherits System.Windows.Forms.Form

#Region "Temp Left Side Menu for Design Selection Removed"
    ''' <summary>
    ''' Restores the unselected look of a panel: colour-scheme gradients for body and title, a
    ''' raised title border, centred title text and a 30-pixel title bar. That 30 is the same
    ''' per-header height setPanelHeight reserves, so the two must change together.
    ''' </summary>
    Private Sub unSectedTitle(expPanel As DevComponents.DotNetBar.ExpandablePanel)

        expPanel.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground
        expPanel.Style.BackColor2.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground2
        expPanel.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine
        expPanel.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.BarDockedBorder
        expPanel.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.ItemText
        expPanel.ExpandButtonVisible = True
        expPanel.Style.GradientAngle = 90
        expPanel.StyleMouseDown.BackColor1.Color = Color.FromArgb(CType(255, Byte), CType(128, Byte), CType(128, Byte))
        expPanel.TabIndex = 0
        expPanel.TitleHeight = 30
        expPanel.TitleStyle.Alignment = StringAlignment.Center
        expPanel.TitleStyle.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground
        expPanel.TitleStyle.BackColor2.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground2
        expPanel.TitleStyle.Border = DevComponents.DotNetBar.eBorderType.RaisedInner
        expPanel.TitleStyle.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder
        expPanel.TitleStyle.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText
        expPanel.TitleStyle.Font = New Font("Microsoft Sans Serif", 8.25!, FontStyle.Regular, GraphicsUnit.Point, CType(0, Byte))
        expPanel.TitleStyle.GradientAngle = 90


    End Sub


    ''' <summary>
    ''' Acts only on changes the user makes with the mouse. Changes from any other event source pass
    ''' through without being cancelled or restyled.
    ''' </summary>
    Private Sub ExpandablePanel3_ExpandedChanging(sender As Object, e As ExpandedChangeEventArgs)
        If e.EventSource = DevComponents.DotNetBar.eEventSource.Mouse Then
            If Not e.NewExpandedValue Then
                ' Cancelling a mouse collapse means the open panel can't be closed by clicking its
                ' own header. It closes only when another panel is opened.
                e.Cancel = True
            Else

                Dim exPnl As ExpandablePanel = CType(sender, ExpandablePanel)

                Dim ContainedCtrls As New List(Of Control)


                ' Each result is cast to ExpandablePanel, so the search must yield only that type.
                ' Every panel found other than the sender and ExpandablePanel1 is collapsed and
                ' given the unselected style. ExpandablePanel1 keeps whatever state it has.
                For Each specPanel As ExpandablePanel In FindControlRecursive(ContainedCtrls, Me, GetType(ExpandablePanel))
                    ' Panels are matched by Name, not by reference, so two panels sharing a name
                    ' would be treated as the same one.
                    If Not specPanel.Name = exPnl.Name Then
                        If Not specPanel.Name = "ExpandablePanel1" Then
                            specPanel.Expanded = False
                            unSectedTitle(specPanel)
                        End If
                    End If

                Next
                If e.NewExpandedValue Then
                    setSectedTitle(exPnl)

                Else
                    unSectedTitle(exPnl)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same accordion behaviour as ExpandablePanel3_ExpandedChanging. The copies must be kept in
    ''' step when any of them changes.
    ''' </summary>
    Private Sub ExpandablePanel4_ExpandedChanging(sender As Object, e As ExpandedChangeEventArgs)


        If e.EventSource = DevComponents.DotNetBar.eEventSource.Mouse Then
            If Not e.NewExpandedValue Then
                e.Cancel = True
            Else

                Dim exPnl As ExpandablePanel = CType(sender, ExpandablePanel)

                Dim ContainedCtrls As New List(Of Control)


                For Each specPanel As ExpandablePanel In FindControlRecursive(ContainedCtrls, Me, GetType(ExpandablePanel))
                    If Not specPanel.Name = exPnl.Name Then
                        If Not specPanel.Name = "ExpandablePanel1" Then
                            specPanel.Expanded = False
                            unSectedTitle(specPanel)
                        End If
                    End If

                Next
                If e.NewExpandedValue Then
                    setSectedTitle(exPnl)

                Else
                    unSectedTitle(exPnl)
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Same accordion behaviour as the other panel handlers, except that opening this panel also
    ''' collapses every node in AdvTree2.
    ''' </summary>
    Private Sub ExpandablePanel5_ExpandedChanging(sender As Object, e As ExpandedChangeEventArgs)
        If e.EventSource = DevComponents.DotNetBar.eEventSource.Mouse Then
            If Not e.NewExpandedValue Then
                e.Cancel = True
            Else

                Dim exPnl As ExpandablePanel = CType(sender, ExpandablePanel)

                Dim ContainedCtrls As New List(Of Control)


                For Each specPanel As ExpandablePanel In FindControlRecursive(ContainedCtrls, Me, GetType(ExpandablePanel))
                    If Not specPanel.Name = exPnl.Name Then
                        If Not specPanel.Name = "ExpandablePanel1" Then
                            specPanel.Expanded = False
                            unSectedTitle(specPanel)
                        End If
                    End If

                Next
                If e.NewExpandedValue Then
                    setSectedTitle(exPnl)
                    AdvTree2.CollapseAll()
                Else
                    unSectedTitle(exPnl)

                End If


            End If
        End If
    End Sub


    ''' <summary>
    ''' Same accordion behaviour as ExpandablePanel3_ExpandedChanging.
    ''' </summary>
    Private Sub ExpandablePanel6_ExpandedChanging(sender As Object, e As ExpandedChangeEventArgs)
        If e.EventSource = DevComponents.DotNetBar.eEventSource.Mouse Then
            If Not e.NewExpandedValue Then
                e.Cancel = True
            Else

                Dim exPnl As ExpandablePanel = CType(sender, ExpandablePanel)

                Dim ContainedCtrls As New List(Of Control)


                For Each specPanel As ExpandablePanel In FindControlRecursive(ContainedCtrls, Me, GetType(ExpandablePanel))
                    If Not specPanel.Name = exPnl.Name Then
                        If Not specPanel.Name = "ExpandablePanel1" Then
                            specPanel.Expanded = False
                            unSectedTitle(specPanel)
                        End If
                    End If

                Next
                If e.NewExpandedValue Then
                    setSectedTitle(exPnl)

                Else
                    unSectedTitle(exPnl)
                End If
            End If
        End If
    End Sub


    ''' <summary>
    ''' Reserves 30 pixels for each of the headers below the clicked one, out of six, and gives the
    ''' panel the rest of the form height below its top edge. Example: header 2 on an 800-pixel form
    ''' with the panel at Y=90 gives 6-2=4 headers, so 120 pixels are reserved and the height is
    ''' 800-120-90=590.
    ''' </summary>
    Private Sub setPanelHeight(headerNoClicked As Integer, exPanel As ExpandablePanel)
        Dim TotalGreyArea = 6 - headerNoClicked
        Dim H1 = Me.Height
        Dim H2 = H1 - (TotalGreyArea * 30) - exPanel.Location.Y
        exPanel.Size = New Size(exPanel.Width, H2)

    End Sub
#End Region
#Region "Project Spec Tree Built"
    Private Sub ExpandablePanel2_ExpandedChanged(sender As Object, e As ExpandedChangeEventArgs)


    End Sub
    ''<summary>Builds the Active Project Specification tree.</summary>
    ''<param name="pList"> list of all the projects, this will then loop through the nested tables and add them to the tree.</param>
    Private Sub buildProjectTree(pList As List(Of cl_Projects), search As Boolean)
        ' Any exception while building is passed to errorReport. Nodes are added as they are
        ' built, so the part of the tree already built stays on screen.
        Try

            ' The tree is rebuilt from scratch on every call, so the search view and the normal
            ' view replace each other rather than merging.
            AdvTree_SpecList.Nodes.Clear()
            If AdvTree_SpecList.Nodes.Count = 0 Then
                Dim ProjList As New Node

                ProjList.Text = SharedVars.SharedPracaticeName & " - Specifications"
                ProjList.Selectable = False
                ProjList.Editable = False
                ProjList.Style = nodeStyleBold()
                AdvTree_SpecList.Nodes.Add(ProjList)
                ' ProjNode holds the three status groups. None of the structural nodes can be
                ' selected or edited, and ContextMenuStrip1 is attached to ProjNode and the group
                ' nodes but not to the header.
                Dim ProjNode As New Node
                ProjNode.Text = "Specifications (Double click to select and Link Specification.)"
                ProjNode.Selectable = False
                ProjNode.Editable = False
                ProjNode.ContextMenu = Me.ContextMenuStrip1
                ProjNode.Style = nodeStyleBold()
                AdvTree_SpecList.Nodes.Add(ProjNode)


                Dim editingNode = New Node
                editingNode.Text = "Being Edited"
                editingNode.Selectable = False
                editingNode.Editable = False
                editingNode.Style = nodeStyleBold()
                editingNode.ContextMenu = Me.ContextMenuStrip1

                ProjNode.Nodes.Add(editingNode)

                Dim compNode = New Node
                compNode.Text = "Completed"
                compNode.Selectable = False
                compNode.Editable = False
                compNode.Style = nodeStyleBold()
                compNode.ContextMenu = Me.ContextMenuStrip1

                ProjNode.Nodes.Add(compNode)

                Dim ArchivedNode = New Node
                ArchivedNode.Text = "Archived"
                ArchivedNode.Selectable = False
                ArchivedNode.Editable = False
                ArchivedNode.Style = nodeStyleBold()
                ArchivedNode.ContextMenu = Me.ContextMenuStrip1
                ProjNode.Nodes.Add(ArchivedNode)


                ' pList has one row per specification, so a project appears once for each of its
                ' specs. A Like pattern with no wildcard characters matches only that exact status
                ' text. Sorting by ProjName puts a project's rows together, which the ProjName
                ' check relies on to create one node per project. Example: rows (A,s1), (A,s2),
                ' (B,s3) give nodes A and B.
                Dim Jquery = From j In pList Where j.ProjStatus Like "Being Edited" Order By j.ProjName Select j
                Dim ProjName As String = ""
                For Each job As cl_Projects In Jquery
                    If job.ProjName <> ProjName Then

                        ' Overwritten for each project, so the header ends up with the practice
                        ' name of the last Being Edited project in name order. With no such
                        ' project, the shared name set above stays.
                        ProjList.Text = job.PracticeName & " - Specifications"
                        ProjName = job.ProjName
                        Dim EdtProjNode As New Node
                        EdtProjNode.Text = job.ProjName
                        ' The project node carries the GUID of the project's first row in the
                        ' sorted sequence, which is one of its specification GUIDs.
                        EdtProjNode.Tag = job.GUID
                        Dim tjson As Collections.Generic.IEnumerable(Of cl_Projects)

                        ' The query is deferred, so pList and the search box are read each time
                        ' tjson is enumerated, both for Count and for the loop below.
                        If search = False Then
                            tjson = From ed In pList Where ed.ProjName = job.ProjName AndAlso
                                                   ed.ProjStatus Like "Being Edited" Order By ed.SpecName Select ed
                        Else
                            ' In search mode, specs whose names contain the box text, ignoring
                            ' case, are kept. Example with "wall": "Smith House" shows only its
                            ' spec "Walls". "Wallace St" has no matching spec but its own name
                            ' matches, so all its specs are shown. A project matching on neither
                            ' is skipped.
                            tjson = From ed In pList Where ed.ProjName = job.ProjName AndAlso
                       ed.ProjStatus Like "Being Edited" AndAlso
                       ed.SpecName.ToLower.Contains(Me.MaskedTextBoxAdv2.Text.ToLower) Order By ed.SpecName Select ed
                            If tjson.Count = 0 Then
                                If job.ProjName.ToLower.Contains(Me.MaskedTextBoxAdv2.Text.ToLower) = False Then
                                    ' ProjName is already set, so the remaining rows of this
                                    ' skipped project are also passed over by the name check.
                                    Continue For
                                End If
                                tjson = From ed In pList Where ed.ProjName = job.ProjName AndAlso
                                     ed.ProjStatus Like "Being Edited" Order By ed.SpecName Select ed
                            End If


                        End If
                        ' In search mode both the project node and its spec nodes are highlighted
                        ' through colourSearchNode.
                        If search = True Then
                            colourSearchNode(EdtProjNode, True)
                        End If
                        editingNode.Nodes.Add(EdtProjNode)
                        For Each Spec As cl_Projects In tjson

                            Dim EdtSpecNode As New Node
                            EdtSpecNode.Text = Spec.SpecName
                            EdtSpecNode.Tag = Spec.GUID
                            ' Each rebuild wires new leaf nodes to docNodeClick, which receives a
                            ' node whose Tag holds the specification GUID.
                            AddHandler EdtSpecNode.NodeDoubleClick, AddressOf docNodeClick
                            If search = True Then
                                colourSearchNode(EdtSpecNode, True)
                            End If
                            EdtProjNode.Nodes.Add(EdtSpecNode)

                        Next Spec

                    End If

                Next job


                ' Completed projects follow the same grouping and search rules, except that the
                ' header text is not touched here.
                Dim qcompJson = From j In pList Where j.ProjStatus Like "Completed" Order By j.ProjName Select j

                ' Reset so that a project whose name also appeared under Being Edited still gets
                ' its own node in this group.
                ProjName = ""
                For Each job As cl_Projects In qcompJson

                    If job.ProjName <> ProjName Then
                        ProjName = job.ProjName
                        Dim compProjNode As New Node
                        compProjNode.Text = job.ProjName
                        compProjNode.Tag = job.GUID
                        Dim tjson As Collections.Generic.IEnumerable(Of cl_Projects)
                        If search = False Then
                            tjson = From ed In pList Where ed.ProjName = job.ProjName AndAlso
                       ed.ProjStatus Like "Completed" Order By ed.SpecName Select ed

                        Else
                            tjson = From ed In pList Where ed.ProjName = job.ProjName AndAlso
                           ed.ProjStatus Like "Completed" AndAlso
                           ed.SpecName.ToLower.Contains(Me.MaskedTextBoxAdv2.Text.ToLower) Order By ed.SpecName Select ed
                            If tjson.Count = 0 Then
                                If job.ProjName.ToLower.Contains(Me.MaskedTextBoxAdv2.Text.ToLower) = False Then
                                    Continue For
                                End If
                                tjson = From ed In pList Where ed.ProjName = job.ProjName AndAlso
                                     ed.ProjStatus Like "Completed" Order By ed.SpecName Select ed
                            End If

                        End If
                        If search = True Then
                            colourSearchNode(compProjNode, True)

                        End If
                        compNode.Nodes.Add(compProjNode)

                        For Each Spec As cl_Projects In tjson
                            Dim compSpecNode As New Node
                            compSpecNode.Text = Spec.SpecName
                            compSpecNode.Tag = Spec.GUID
                            AddHandler compSpecNode.NodeDoubleClick, AddressOf docNodeClick
                            If search = True Then
                                colourSearchNode(compSpecNode, True)
                            End If

                            compProjNode.Nodes.Add(compSpecNode)
                        Next Spec

                    End If
                Next job
                ' Archived projects ignore the search. Every archived project and spec is listed,
                ' none highlighted, whatever is in the search box.
                Dim qArchiveJson = From j In pList Where j.ProjStatus Like "Archived" Order By j.ProjName Select j
                ProjName = ""
                For Each job As cl_Projects In qArchiveJson

                    If job.ProjName <> ProjName Then
                        ProjName = job.ProjName
                        Dim archProjNode As New Node
                        archProjNode.Text = job.ProjName
                        archProjNode.Tag = job.GUID
                        ArchivedNode.Nodes.Add(archProjNode)
                        Dim tjson = From ed In pList Where ed.ProjName = job.ProjName AndAlso
                               ed.ProjStatus Like "Archived" Order By ed.SpecName Select ed
                        For Each Spec As cl_Projects In tjson
                            Dim archSpecNode As New Node
                            archSpecNode.Text = Spec.SpecName
                            archSpecNode.Tag = Spec.GUID
                            AddHandler archSpecNode.NodeDoubleClick, AddressOf docNodeClick
                            archProjNode.Nodes.Add(archSpecNode)
                        Next Spec
                    End If
                Next job

                ' Expands everything and then closes the Completed and Archived groups, so only
                ' Being Edited is open by default. Collapsing a group keeps its children's
                ' expanded state, so they show already open when the user expands the group.
                If ProjNode.HasChildNodes Then
                    ProjNode.ExpandAll()

                    compNode.Expanded = False
                    ArchivedNode.Expanded = False

                End If
            End If

        Catch ex As Exception
            ' Errors are reported rather than rethrown, so a failed build leaves the form usable
            ' with a partial tree.
            errorReport(ex)
        End Try

    End Sub

#End Region


End Class
