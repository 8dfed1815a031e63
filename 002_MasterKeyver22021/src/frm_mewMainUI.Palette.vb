' Fills the main form's keynote tree palette and controls how its expandable panels open.
' refreshKBPallette reads the keynote file at SharedVars.docKNPathLoc line by line. When it meets
' the Dortedex header it builds work-section and clause nodes from an XML spec export, and after
' the user header it builds project keynote nodes from tab-separated lines. refreshKBPalletteNew
' instead rebuilds the same AdvTree_KNTree from the visible entries of SharedVars.kn_NextGenDoc.
' The panel handler uses FindControlRecursive to find every ExpandablePanel and lets only one stay
' open, apart from ExpandablePanel1; revitidol sets a shared flag on Revit's first idle event.
Imports System.IO
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports DevComponents.AdvTree
Imports DevComponents.DotNetBar
Imports MasterKeyver2_2021.shared_Error
Imports MasterKeyver2_2021.SharedCode

Partial Public Class frm_mewMainUI
    Inherits System.Windows.Forms.Form

#Region "Window Properties"

#End Region


#Region "Revit Idling"
    ''' <summary>
    ''' Runs once: it unsubscribes itself before setting the flag, so later idle events never reach
    ''' it, and any failure is swallowed.
    ''' </summary>
    Private Sub revitidol(sender As Object, e As Autodesk.Revit.UI.Events.IdlingEventArgs)
        Try
            RemoveHandler SharedVars.sharedUIApp.Idling, AddressOf revitidol
            SharedVars.isRevitIdol = True
        Catch ex As Exception
        End Try
    End Sub

#End Region

#Region "Place Holder.."

    Public Sub refreshKBPallette()
        Dim objReader As StreamReader = Nothing
        Try

            ' Nothing is read and the tree is left as it is when no path is set or the file is
            ' missing.
            If SharedVars.docKNPathLoc <> "" Then
                If File.Exists(SharedVars.docKNPathLoc) Then


                    objReader = New StreamReader(SharedVars.docKNPathLoc)
                    Dim ln As String
                    ' Becomes True only after the "#User Specific Keynotes" line has been seen,
                    ' because it is set at the end of the loop body. The header line itself is
                    ' therefore never parsed as an entry.
                    Dim ssUser As Boolean = False
                    ln = objReader.ReadLine()

                    Do Until ln Is Nothing
                        ' The header must match the whole line exactly, including case, before the
                        ' tree is cleared and rebuilt from the XML.
                        If ln = "#Dortedex Specific Keynotes" Then
                            Dim xDoc As New System.Xml.XmlDocument
                            ' The spec export must sit in the same folder as the keynote file, and
                            ' it is read only when the Dortedex header line is reached.
                            xDoc.Load(System.IO.Path.GetDirectoryName(SharedVars.docKNPathLoc) & "\calnonorSpecexport.xml")
                            ' The path is taken from the document root, so the export's root
                            ' element must be SpecDataResponse.
                            Dim wsNodes = xDoc.SelectNodes("SpecDataResponse/SpecData/Specification/WorkSections")
                            AdvTree_KNTree.Nodes.Clear()

                            Dim masterKNNodeTmp As New Node
                            masterKNNodeTmp.Text = "MasterKeyver2 Keynotes"
                            masterKNNodeTmp.ContextMenu = CMS_MSRMCMenu
                            masterKNNodeTmp.Style = nodeStyleBold()
                            AdvTree_KNTree.Nodes.Add(masterKNNodeTmp)
                            ' Stored in the form field so other members can reach the root that
                            ' this pass built.
                            masterKNNode = masterKNNodeTmp

                            For Each worksection As System.Xml.XmlNode In wsNodes
                                For Each nd As System.Xml.XmlNode In worksection.ChildNodes
                                    Dim childvals As New List(Of String)
                                    ' Collects the inner text of every child element by position,
                                    ' including the Clauses element. So indexes 0 to 3 are simply
                                    ' the first four children.
                                    For Each valueNode As System.Xml.XmlElement In nd.ChildNodes
                                        childvals.Add(valueNode.InnerText)
                                    Next

                                    Dim nodeTmp As New Node
                                    With nodeTmp
                                        .ContextMenu = CMS_MSRMCMenu
                                        ' For values ("a","12","34","Title"), the text is "1234 -
                                        ' Title" and the tag is "1234". Fewer than four values
                                        ' throws, and the outer handler then ends the whole
                                        ' refresh.
                                        .Text = childvals(1) & childvals(2) & " - " & childvals(3)
                                        .Tag = childvals(1) & childvals(2)
                                    End With
                                    masterKNNodeTmp.Nodes.Add(nodeTmp)
                                    ' Walks the same children again, but only the Clauses element
                                    ' is expanded into child nodes.
                                    For Each secnds As System.Xml.XmlNode In nd.ChildNodes
                                        'Clauses
                                        If secnds.Name = "Clauses" Then
                                            For Each clausenode As System.Xml.XmlNode In secnds.ChildNodes
                                                Dim clausedata As New List(Of String)
                                                For Each valueNode As System.Xml.XmlElement In clausenode.ChildNodes
                                                    clausedata.Add(valueNode.InnerText)
                                                Next

                                                Dim clausenodeTmp As New Node
                                                With clausenodeTmp
                                                    .ContextMenu = CMS_MSRMCMenu
                                                    ' For clause values ("p1","2","Text"), the text is
                                                    ' "4.2 Text" and the tag becomes the list
                                                    ' [childvals(0), "p1", "4.2"]. At least three values
                                                    ' are needed.
                                                    .Text = "4." & clausedata(1) & " " & clausedata(2)
                                                    Dim keynoteNumberSec As New List(Of String)
                                                    keynoteNumberSec.Add(childvals(0)) 'workSection
                                                    keynoteNumberSec.Add(clausedata(0)) ' Pharagraph
                                                    keynoteNumberSec.Add("4." & clausedata(1))
                                                    .Tag = keynoteNumberSec
                                                    AddHandler .NodeMouseDown, AddressOf clauseNodeMouseDown
                                                End With
                                                nodeTmp.Nodes.Add(clausenodeTmp)
                                            Next
                                        End If
                                    Next
                                Next
                            Next

                            ' Added after the master root, so the project node sits second in the
                            ' tree and exists before any user lines are processed.
                            Dim userKNNodeTmp As New Node
                            userKNNodeTmp.Text = "Project Keynotes"
                            userKNNodeTmp.Style = nodeStyleBold()
                            UserKNNode = userKNNodeTmp
                            AdvTree_KNTree.Nodes.Add(Me.UserKNNode)
                        End If

                        If ssUser = True Then
                            If ln.StartsWith("#") = False Then
                                ' Worked case: "A" & vbTab & "B" splits into two parts. The
                                ' description becomes "B", reading tsv(2) throws and is caught,
                                ' and the section stays "".
                                Dim tsv As String() = Split(ln, vbTab)
                                Dim ClauseNumber As String = tsv(0)
                                Dim ClauseDescription As String = ""
                                Dim ClauseSection As String = ""
                                If tsv.Count > 1 Then
                                    Try
                                        ClauseDescription = tsv(1)
                                    Catch ex As Exception

                                    End Try
                                    Try
                                        ClauseSection = tsv(2)
                                    Catch ex As Exception

                                    End Try

                                End If
                                If ClauseDescription = "" Then
                                    Dim nwNode As New Node
                                    nwNode.Text = ClauseNumber
                                    nwNode.Name = "custom"
                                    Dim datapts As New List(Of String)
                                    datapts.Add(ClauseNumber)
                                    datapts.Add(ClauseDescription)
                                    datapts.Add(ClauseSection)
                                    nwNode.Tag = datapts
                                    nwNode.ContextMenu = CMS_CKNEditors
                                    AddHandler nwNode.NodeMouseDown, AddressOf clauseUserNodeMouseDown
                                    UserKNNode.nodes.Add(nwNode)
                                    ' Each project node gets the dummyTag child before any real
                                    ' children, and the parent's context menu is removed once an
                                    ' entry exists.
                                    nwNode.Nodes.Add(dummyTag)
                                    UserKNNode.ContextMenu = Nothing
                                End If
                            End If
                        Else
                            ' Until the user header is reached, each line reassigns the
                            ' load-custom-keynotes menu to the project node.
                            UserKNNode.ContextMenu = CMS_LoadCustomKeynotes
                        End If
                        If ln = "#User Specific Keynotes" Then
                            ssUser = True
                        End If
                        ln = objReader.ReadLine()
                    Loop
                    objReader.Close()

                    ' The tag root is appended after the file has been read, so it always comes
                    ' last in the tree.
                    Dim MasterKeyNode As New Node
                    MasterKeyNode.Text = "Dortedex Keynote Tag"
                    MasterKeyNode.Style = nodeStyleBold()
                    AdvTree_KNTree.Nodes.Add(MasterKeyNode)
                    Dim KeyNoter As New Node
                    KeyNoter.Text = "Dortedex_KN_Tag.RFA"
                    KeyNoter.Tooltip = "Drag and Drop to load and insert Sample Keynote Tag."
                    AddHandler KeyNoter.NodeMouseDown, AddressOf KNTagNodeClick
                    MasterKeyNode.Nodes.Add(KeyNoter)
                End If
            End If
        Catch ex As Exception
            ' A read that fails part way still releases the keynote file.
            If objReader IsNot Nothing Then objReader.Close()
            errorReport(ex)
        End Try
    End Sub

    Public Sub refreshKBPalletteNew()

        ' Only keynotes with showDocument set to True become nodes; the query is enumerated by the
        ' loop below.
        Dim kn_nextgen_nodes = From kn In SharedVars.kn_NextGenDoc
                               Where kn.showDocument = True
                               Select kn

        AdvTree_KNTree.Nodes.Clear()
        ' Clearing happens before BeginUpdate, and every node is added between BeginUpdate and
        ' EndUpdate so the tree redraws once for the whole batch.
        AdvTree_KNTree.BeginUpdate()
        For Each keynote In kn_nextgen_nodes
            Dim parentNode As New Node
            parentNode.Name = keynote.KeynoteNo

            Dim keynoteNo As New Cell()
            keynoteNo.Text = keynote.KeynoteNo

            Dim keynoteTxt As New Cell()
            keynoteTxt.Text = ""
            If keynote.KeynoteText <> "" Then
                keynoteTxt.Text = " - " & keynote.KeynoteText
            End If
            keynoteNo.Editable = False
            keynoteTxt.Editable = False
            parentNode.Cells.Add(keynoteNo)
            parentNode.Cells.Add(keynoteTxt)

            ' The node keeps the keynote object itself, so handlers can read all its fields from
            ' the Tag.
            parentNode.Tag = keynote

            ' A placeholder child is added so the node has a child before any real children are
            ' attached.
            Dim dummy As New Node
            parentNode.Nodes.Add(dummy)
            Dim status As String
            status = ""
            ' status starts empty and is passed to formatNodeTxt only for "DuplicateWS" keynotes.
            ' Any other keynote gets no status text in its tooltip.
            If keynote.KeynoteStatus = "DuplicateWS" Then
                formatNodeTxt(parentNode, status)
            End If
            ' The four known values are prefixed, so "In Sync" becomes "   Status: In Sync"; any
            ' other value is appended without the prefix.
            If status = "Out of Sync" Then
                status = "   Status: " & status
            ElseIf status = "In Sync" Then
                status = "   Status: " & status
            ElseIf status = "Duplicate Worksection" Then
                status = "   Status: " & status
            ElseIf status = "Keynote Deleted" Then
                status = "   Status: " & status
            End If

            Dim ntp As New NodeSuperTooltipProvider(parentNode)
            ' The provider is kept on the keynote so code holding the keynote can reach its node's
            ' tooltip later.
            keynote.superToolTipProv = ntp
            ' The tooltip combines the keynote number, the "person - date" line with any status,
            ' and the keynote text, in the lemon colour.
            SuperTooltip1.SetSuperTooltip(ntp, New SuperTooltipInfo(keynote.KeynoteNo, personModified(keynote.PersonModified) & " - " & keynote.dateModified & status, keynote.KeynoteText, My.Resources.MasterKeyIconS, Nothing, eTooltipColor.Lemon, True, False, Nothing))

            parentNode.Tag = keynote
            AdvTree_KNTree.Nodes.Add(parentNode)

        Next
        AdvTree_KNTree.EndUpdate()
    End Sub

    ''' <summary>
    ''' Returns every line of the keynote file in order, and an empty list for an empty file. The
    ''' path must point to an existing file or StreamReader throws.
    ''' </summary>
    Private Function getallKNLines() As List(Of String)
        Dim allData As New List(Of String)
        Dim line As String
        Dim objReader As New StreamReader(SharedVars.docKNPathLoc)
        line = objReader.ReadLine()
        Do Until line Is Nothing
            allData.Add(line)
            line = objReader.ReadLine()
        Loop
        objReader.Close()
        Return allData
    End Function

    Private Sub ExpandablePanel2_ExpandedChanging(sender As Object, e As ExpandedChangeEventArgs)
        ' Only mouse-driven changes are handled; changes from any other source go through as
        ' requested.
        If e.EventSource = eEventSource.Mouse Then
            If Not e.NewExpandedValue Then
                ' A mouse click cannot collapse a panel, so a panel closes only when another one
                ' is opened.
                e.Cancel = True
            Else
                Dim targetExpandablePanel = DirectCast(sender, ExpandablePanel)
                Dim list = New List(Of Control)()
                ' Every other ExpandablePanel on the form is collapsed and restyled, except the
                ' one named ExpandablePanel1, which is never touched here.
                For Each ctrlExpPanel As ExpandablePanel In FindControlRecursive(list, Me, GetType(ExpandablePanel))
                    If ctrlExpPanel.Name <> targetExpandablePanel.Name Then
                        If ctrlExpPanel.Name <> "ExpandablePanel1" Then
                            ctrlExpPanel.Expanded = False
                            unSectedTitle(ctrlExpPanel)
                        End If
                    End If
                Next
                If e.NewExpandedValue Then
                    setSectedTitle(targetExpandablePanel)
                Else
                    unSectedTitle(targetExpandablePanel)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Searches depth first, adding a parent before its children into the same list that it
    ''' returns. It matches the exact type only, so subclasses are not collected, and a Nothing
    ''' parent returns the list unchanged.
    ''' </summary>
    Public Shared Function FindControlRecursive(ByVal list As List(Of Control), ByVal parent As Control, ByVal ctrlType As Type) As List(Of Control)
        If parent Is Nothing Then Return list
        If parent.[GetType]() Is ctrlType Then
            list.Add(parent)
        End If
        For Each child As Control In parent.Controls
            FindControlRecursive(list, child, ctrlType)
        Next
        Return list
    End Function

    ''' <summary>
    ''' Gives the opened panel's title the pressed-item colours, a white bold font and a 30 pixel
    ''' height, and hides its expand button.
    ''' </summary>
    Private Sub setSectedTitle(expPanel As ExpandablePanel)
        With expPanel
            .Style.BackColor1.ColorSchemePart = eColorSchemePart.PanelBackground
            .Style.BackColor2.ColorSchemePart = eColorSchemePart.PanelBackground2
            .Style.Border = eBorderType.SingleLine
            .Style.BorderColor.ColorSchemePart = eColorSchemePart.BarDockedBorder
            .Style.ForeColor.ColorSchemePart = eColorSchemePart.ItemText
            .Style.GradientAngle = 90
            .ExpandButtonVisible = False
            .StyleMouseDown.BackColor1.Color = System.Drawing.Color.FromArgb(&HFF, &H80, &H80)
            .TabIndex = 0
            .TitleHeight = 30
            .TitleStyle.Alignment = StringAlignment.Center
            .TitleStyle.BackColor1.ColorSchemePart = eColorSchemePart.ItemPressedBackground
            .TitleStyle.BackColor2.ColorSchemePart = eColorSchemePart.ItemPressedBackground2
            .TitleStyle.Border = eBorderType.RaisedInner
            .TitleStyle.BorderColor.ColorSchemePart = eColorSchemePart.PanelBorder
            .TitleStyle.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
            .TitleStyle.ForeColor.Color = System.Drawing.Color.White
            .TitleStyle.GradientAngle = 90
        End With
    End Sub
#End Region

End Class
