' Builds the specification tree on this form and styles keynote rows to show how they compare with
' the Revit keynote table. getSpecsList makes sure credentials and a keynote file path exist, then
' runs an external executable that writes an XML export into the keynote file's folder. It parses
' that export into a Specifications root holding Being Edited, Completed and Archived groups, each
' with project nodes and document leaves. Double clicking a leaf runs docNodeClick, which checks
' permission and the current keynote link, then starts BackgroundWorker1. formatNodeTxt marks up a
' row's cells and reports the outcome through its ByRef status. State is shared through
' SharedVars, mainly docKNPathLoc and foundDocNode.
Imports System.ComponentModel
Imports System.IO
Imports System.Xml
Imports Autodesk.Revit.DB
Imports DevComponents
Imports DevComponents.AdvTree

Partial Public Class frm_mewMainUI
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The tree is only rebuilt when it is empty, so a caller wanting a reload must clear
    ''' AdvTree_SpecList first.
    ''' </summary>
    Private Sub getSpecsList(ByVal forceRefresh As Boolean)
        If _
            Me.AdvTree_SpecList.Nodes.Count = 0 Then
            ' Placeholder shown while the external process runs. On success it is cleared with the
            ' rest of the tree; on failure it is retitled and kept.
            Dim newNode As New Node
            newNode.Text = "Please wait while connecting to server..."
            newNode.Selectable = False
            newNode.Editable = False

            Me.AdvTree_SpecList.Nodes.Add(newNode)
            Try
                Dim needToUpdate As Boolean = False
                ' If either stored credential is empty, the settings dialog opens modally first.
                ' The values are then used as stored, whatever the dialog left.
                If _
                    My.Settings.sUserName = "" Or My.Settings.sPassword = "" Then
                    Dim psw As New frm_settings()
                    psw.ShowDialog()
                End If

                ' A missing path and a path that cannot be checked are both turned into an empty
                ' string, so the single test below handles both.
                Try
                    If Not (System.IO.File.Exists(SharedVars.docKNPathLoc)) Then
                        SharedVars.docKNPathLoc = ""
                    End If
                Catch ex As Exception
                    SharedVars.docKNPathLoc = ""
                End Try

                ' With no keynote file, the user is asked for one; cancelling clears the
                ' placeholder and leaves the tree empty. Otherwise an empty file is created
                ' (append False truncates any existing one), and needToUpdate raises the external
                ' event at the end.
                If _
                    SharedVars.docKNPathLoc = "" Then
                    Dim knSet As New frm_KNSettingDiaMessage
                    If Not knSet.runDialog Then
                        Me.AdvTree_SpecList.Nodes.Clear()
                        Return
                    End If
                    SharedVars.newKNSet = True
                    Dim xSW = New IO.StreamWriter(SharedVars.docKNPathLoc, False)
                    xSW.Close()
                    needToUpdate = True
                End If

                ' The Revit version string is appended straight onto the install folder, with no
                ' separator added here.
                Dim exe As String = My.Settings.sInstallFolder & SharedVars.revitVer
                Dim KN As String = Path.GetDirectoryName(SharedVars.docKNPathLoc)
                Dim f As String
                ' Spaces in the folder become asterisks so the path travels as one argument, and
                ' the password is quoted. For example, C:\My Keys gives the arguments: Doc user
                ' "pw" C:\My*Keys.
                KN = KN.Replace(" ", "*")
                f = "Doc " & My.Settings.sUserName & " " & """" & My.Settings.sPassword & """" & " " & KN
                Dim startInfo As New ProcessStartInfo(exe & "\SelneTix.exe", f)
                startInfo.UseShellExecute = False
                startInfo.CreateNoWindow = True

                Dim p As New Process
                p.StartInfo = startInfo
                ' WaitForExit blocks the calling thread until the process ends; only exit code 0
                ' is treated as a written export.
                p.Start()
                p.WaitForExit()
                Dim SpecificationsNode As New Node
                If _
                p.ExitCode = 0 Then
                    Me.AdvTree_SpecList.Nodes.Clear()
                    Dim docMasterFile As New XmlDocument
                    ' With no resolver, external resources referenced by the XML are not fetched
                    ' while loading.
                    docMasterFile.XmlResolver = Nothing
                    ' The export is read from the same folder as the keynote file, the folder
                    ' passed to the process.
                    docMasterFile.Load(Path.GetDirectoryName(SharedVars.docKNPathLoc) & "\calnonorDocexport.xml")
                    ' A relative name selected from the document node matches the root element
                    ' only when it is named SpecDataResponse.
                    Dim specDocNodes As Xml.XmlNodeList = docMasterFile.SelectNodes("SpecDataResponse")
                    SpecificationsNode.Text = "Specifications (Double click to select and Link Specification.)"
                    SpecificationsNode.Selectable = False
                    SpecificationsNode.Editable = False
                    SpecificationsNode.ContextMenu = ContextMenuStrip1
                    SpecificationsNode.Style = nodeStyleBold()
                    Me.AdvTree_SpecList.Nodes.Add(SpecificationsNode)

                    ' All three status groups are added even when no record falls into them.
                    Dim eBeingEditedNode As New Node
                    eBeingEditedNode.Text = "Being Edited"
                    eBeingEditedNode.Selectable = False
                    eBeingEditedNode.Editable = False
                    eBeingEditedNode.Style = nodeStyleBold()
                    eBeingEditedNode.ContextMenu = ContextMenuStrip1
                    SpecificationsNode.Nodes.Add(eBeingEditedNode)
                    Dim eCompNode As New Node
                    eCompNode.Text = "Completed"
                    eCompNode.Selectable = False
                    eCompNode.Editable = False
                    eCompNode.Style = nodeStyleBold()
                    eCompNode.ContextMenu = ContextMenuStrip1
                    SpecificationsNode.Nodes.Add(eCompNode)
                    Dim eArchNode As New Node
                    eArchNode.Text = "Archived"
                    eArchNode.Selectable = False
                    eArchNode.Editable = False
                    eArchNode.Style = nodeStyleBold()
                    eArchNode.ContextMenu = ContextMenuStrip1
                    SpecificationsNode.Nodes.Add(eArchNode)
                    For Each specDocNode As XmlNode In specDocNodes
                        For Each SpecNode As XmlNode In specDocNode.ChildNodes
                            If SpecNode.Name = "SpecData" Then
                                For Each childNode As XmlNode In SpecNode.ChildNodes
                                    ' Each record's child element texts are collected in order.
                                    ' The indexes used are 0 for the leaf Tag, 1 for the project
                                    ' name, 3 for the leaf text and 4 for the status. A record
                                    ' with fewer than five children throws, which the outer Catch
                                    ' reports, and the remaining records are skipped.
                                    Dim ItemArray As New List(Of String)
                                    For Each item As XmlElement In childNode.ChildNodes
                                        ItemArray.Add(item.InnerText)
                                    Next
                                    'Now Populate Tree
                                    'Check if doc exist,
                                    'Check if Chapter Exist
                                    Dim ProjName As String = ItemArray(1)
                                    Dim PNode As New Node
                                    PNode.ContextMenu = ContextMenuStrip1
                                    ' foundDocNode is reset before each lookup. Afterwards, a
                                    ' non-Nothing value is treated as an existing project node
                                    ' that should receive this leaf.
                                    SharedVars.foundDocNode = Nothing
                                    SpecificationsNode.ContextMenu = ContextMenuStrip1
                                    doesProJNameExist(SpecificationsNode, ProjName, getStatus(ItemArray(4)))

                                    ' A project that is already present gets the leaf added under
                                    ' it. Otherwise a new project node is created under the group
                                    ' chosen by status.
                                    If _
                                        Not IsNothing(SharedVars.foundDocNode) Then
                                        PNode.Text = ItemArray(3)
                                        PNode.Tag = ItemArray(0)
                                        ' Each leaf gets its own handler, so double clicking any
                                        ' document leaf runs docNodeClick.
                                        AddHandler PNode.NodeDoubleClick, AddressOf Me.docNodeClick
                                        SharedVars.foundDocNode.Nodes.Add(PNode)
                                    Else
                                        Dim cNode As New Node
                                        cNode.ContextMenu = ContextMenuStrip1

                                        cNode.Text = ItemArray(1)
                                        ' Only "Complete" and "Editing" map to their own groups;
                                        ' any other value, for example "Draft" or an empty string,
                                        ' lands in Archived.
                                        If ItemArray(4) = "Complete" Then
                                            eCompNode.Nodes.Add(cNode)
                                        ElseIf ItemArray(4) = "Editing" Then
                                            eBeingEditedNode.Nodes.Add(cNode)
                                        Else
                                            eArchNode.Nodes.Add(cNode)
                                        End If

                                        PNode.Text = ItemArray(3)
                                        PNode.Tag = ItemArray(0)
                                        AddHandler PNode.NodeDoubleClick, AddressOf Me.docNodeClick
                                        cNode.Nodes.Add(PNode)
                                    End If
                                Next
                            End If
                        Next
                    Next
                    ' Everything is expanded and then Completed and Archived are collapsed,
                    ' leaving Being Edited open. Because the three groups are always added, this
                    ' branch always runs.
                    If SpecificationsNode.HasChildNodes Then
                        SpecificationsNode.ExpandAll()
                        eCompNode.Expanded = False
                        eArchNode.Expanded = False
                    End If
                Else
                    If Not (SharedCode.IsConnectionAvailable()) Then
                    End If

                    ' The retitled placeholder stays in the tree, so later calls return early
                    ' until the tree is cleared.
                    newNode.Text = "Unable to connect to server..."
                End If

                If _
                    needToUpdate Then
                    ' After a new keynote file is created, the handler's command is set and
                    ' ExEvent is raised so that work runs through Revit's external event.
                    handler.bttonClick = "PostCommand"
                    ExEvent.Raise()
                End If

            Catch ex As Exception
                ' Failures are reported here, and the placeholder stays in the tree.
                shared_Error.errorReport(ex)
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Works on the selected node rather than sender. The label joins the parent text and the leaf
    ''' text, for example "Tower - Arch", and is compared with the keynote link's short name minus
    ''' ".txt", such as "Tower - Arch.txt".
    ''' </summary>
    Private Sub docNodeClick(ByVal sender As Object, ByVal e As EventArgs)
        Dim changeNode As Node = Me.AdvTree_SpecList.SelectedNode
        Dim parentnode As Node = changeNode.Parent
        Dim selDoc As String = parentnode.Text & " - " & changeNode.Text
        ' The permission check comes first, so without permission no prompt appears.
        If Not (SharedCode.doYouHavePermissiontoEditPInfo()) Then Exit Sub
        Dim kNTBL As KeynoteTable = KeynoteTable.GetKeynoteTable(SharedVars.formapp.ActiveUIDocument.Document)
        Dim framExRef As ExternalResourceReference = kNTBL.GetExternalResourceReference(ExternalResourceTypes.BuiltInExternalResourceTypes.KeynoteTable)
        If framExRef.InSessionPath.StartsWith("MasterKey ver 2://") Then
            If framExRef.GetResourceShortDisplayName.Replace(".txt", "") <> selDoc Then

                Dim response As DialogResult = MessageBox.Show("This will Orphan all previous MasterKey Keynotes.  Are you sure you want to contine?", "Change Dortedex Specification.", MessageBoxButtons.OKCancel, MessageBoxIcon.Exclamation)
                If response = DialogResult.Cancel Then
                    Exit Sub
                End If
            End If
        ElseIf framExRef.InSessionPath.StartsWith("MasterKey 20") Then

            Dim messageBody As New frm_UpgradeFromVer1Warning
            If Not (messageBody.run) Then
                Exit Sub
            End If
        End If

        ' BGWType 1 tells the background worker what to run. If the worker is busy, the click is
        ' dropped without notice.
        BGWType = 1
        If BackgroundWorker1.IsBusy <> True Then BackgroundWorker1.RunWorkerAsync()
    End Sub
    ''' <summary>
    ''' Counts the kn_NextGenDoc entries whose ChapterName equals knP. It returns True only for two
    ''' or more matches, so a single match gives False.
    ''' </summary>
    Private Function doesKNHaveChildNodes(ByVal knP As String) As Boolean
        Dim kNRoot = From kn_Gen In SharedVars.kn_NextGenDoc Where kn_Gen.ChapterName = knP Select kn_Gen
        If kNRoot.Count > 1 Then Return True
        Return False
    End Function
    ''' <summary>
    ''' n.Tag must hold a cl_kn_NextGenDoc. Cells 1 and 2 are wrapped in display markup, and status
    ''' is set only on some paths; otherwise it keeps the caller's value.
    ''' </summary>
    Private Sub formatNodeTxt(ByVal n As Node, ByRef status As String)
        Dim selecteditem As cl_kn_NextGenDoc
        selecteditem = n.Tag
        Dim KNType As String

        ' When the last reload did not succeed, the row is checked against the live keynote table
        ' by key. Otherwise only the stored item data is used.
        If Not (SharedVars.wasReloadSucessfull) Then
            Dim cDoc As Autodesk.Revit.DB.Document = SharedCode.get_cDoc()
            Dim tblKN As KeynoteTable = KeynoteTable.GetKeynoteTable(cDoc)
            Dim kEntrys As KeynoteEntries = tblKN.GetKeyBasedTreeEntries()
            Dim kNDoc = (From kN As KeynoteEntry In kEntrys Where kN.Key = selecteditem.KeynoteKey Select kN)

            ' If the key is absent from the table, a deleted item is struck through and offered
            ' Reinstate. Any other item is shown orange and reported "Out of Sync".
            If kNDoc.Count = 0 Then
                If selecteditem.KeynoteDeleted Then
                    Try
                        ' Replacing the whole text with its wrapped form works as a wrap. With
                        ' empty text, String.Replace throws on the empty search value and the
                        ' empty Catch leaves the cell unchanged.
                        n.Cells(1).Text = n.Cells(1).Text.Replace(n.Cells(1).Text, "<font color='silver'><i><strike>" & n.Cells(1).Text & "</strike></i></font>")
                        Try
                            n.Cells(2).Text = n.Cells(2).Text.Replace(n.Cells(2).Text, "<font color='silver'><i><strike>" & n.Cells(2).Text & "</strike></i></font>")
                        Catch ex As Exception
                        End Try
                    Catch ex As Exception
                    End Try

                    n.Cells(2).Enabled = False
                    n.DragDropEnabled = False
                    Dim reinstateCell As New Cell
                    reinstateCell.Text = "<font color='blue'><u>  Reinstate</u></font>"
                    reinstateCell.Enabled = True
                    ' The extra cell follows cells 1 and 2, and disabling cell 2 plus drag-drop
                    ' keeps the deleted row from being moved.
                    n.Cells.Add(reinstateCell)
                    n.ContextMenu = CMS_KeynoteOP
                Else
                    n.Cells(1).Text = n.Cells(1).Text.Replace(n.Cells(1).Text, "<font color=" & Chr(34) & "#FC973D" & Chr(34) & ">" & n.Cells(1).Text & "</font>")
                    Try
                        n.Cells(2).Text = n.Cells(2).Text.Replace(n.Cells(2).Text, "<font color=" & Chr(34) & "#FC973D" & Chr(34) & ">" & n.Cells(2).Text & "</font>")
                    Catch ex As Exception

                    End Try
                    status = "Out of Sync"
                End If
            Else

                ' The checks run in this order: a text mismatch gives orange and "Out of Sync";
                ' DuplicateWS gives silver with status unchanged; deleted gives strike and
                ' "Keynote Deleted"; CBICustom or UserCustom gives blue and "In Sync". Each of the
                ' first three returns immediately.
                For Each kEnt As KeynoteEntry In kNDoc
                    If kEnt.KeynoteText <> selecteditem.KeynoteText Then
                        n.Cells(1).Text = n.Cells(1).Text.Replace(n.Cells(1).Text, "<font color=" & Chr(34) & "#FC973D" & Chr(34) & ">" & n.Cells(1).Text & "</font>")
                        Try
                            n.Cells(2).Text = n.Cells(2).Text.Replace(n.Cells(2).Text, "<font color=" & Chr(34) & "#FC973D" & Chr(34) & ">" & n.Cells(2).Text & "</font>")
                        Catch ex As Exception
                        End Try

                        status = "Out of Sync"
                        Return
                    End If
                    If selecteditem.KeynoteStatus = "DuplicateWS" Then
                        Try
                            n.Text = n.Text.Replace(n.Text, "<font color='silver'>" & n.Text & "</font>")
                        Catch ex As Exception
                        End Try
                        Try
                            n.Cells(1).Text = n.Cells(1).Text.Replace(n.Cells(1).Text, "<font color='silver'>" & n.Cells(1).Text & "</font>")
                        Catch ex As Exception
                        End Try
                        Try
                            n.Cells(2).Text = n.Cells(2).Text.Replace(n.Cells(2).Text, "<font color='silver'>" & n.Cells(2).Text & "</font>")
                        Catch ex As Exception
                        End Try
                        Return
                    End If

                    KNType = selecteditem.KeynoteType

                    If selecteditem.KeynoteDeleted Then

                        Try
                            n.Cells(1).Text = n.Cells(1).Text.Replace(n.Cells(1).Text, "<font color='silver'><i><strike>" & n.Cells(1).Text & "</strike></i></font>")
                            Try
                                n.Cells(2).Text = n.Cells(2).Text.Replace(n.Cells(2).Text, "<font color='silver'><i><strike>" & n.Cells(2).Text & "</strike></i></font>")
                            Catch ex As Exception
                            End Try
                        Catch ex As Exception
                        End Try
                        n.Cells(2).Enabled = False
                        n.DragDropEnabled = False
                        Dim reinstateCell As New Cell
                        reinstateCell.Text = "<font color='blue'><u>  Reinstate</u></font>"
                        reinstateCell.Enabled = True
                        n.Cells.Add(reinstateCell)
                        n.ContextMenu = CMS_KeynoteOP
                        status = "Keynote Deleted"
                        Return
                    End If
                    If KNType = "CBICustom" Or KNType = "UserCustom" Then
                        Try
                            ' Ampersands are doubled before the colour is added, so "A & B"
                            ' becomes "A && B" and is then wrapped in blue.
                            n.Cells(1).Text = n.Cells(1).Text.Replace("&", "&&")
                            Try
                                n.Cells(2).Text = n.Cells(2).Text.Replace("&", "&&")
                            Catch ex As Exception
                            End Try
                        Catch ex As Exception
                        End Try
                        'add color
                        Try
                            n.Cells(1).Text = n.Cells(1).Text.Replace(n.Cells(1).Text, "<font color='blue'>" & n.Cells(1).Text & "</font>")
                            Try
                                n.Cells(2).Text = n.Cells(2).Text.Replace(n.Cells(2).Text, "<font color='blue'>" & n.Cells(2).Text & "</font>")
                            Catch ex As Exception
                            End Try
                            n.ContextMenu = CMS_KeynoteOP
                        Catch ex As Exception
                        End Try

                        status = "In Sync"
                    End If
                Next
            End If
        Else
            ' This path needs no table lookup and applies the same styling from the stored item,
            ' but it never assigns status.
            Try
                If selecteditem.KeynoteStatus = "DuplicateWS" Then
                    Try
                        n.Text = n.Text.Replace(n.Text, "<font color='silver'>" & n.Text & "</font>")
                    Catch ex As Exception
                    End Try
                    Try
                        n.Cells(1).Text = n.Cells(1).Text.Replace(n.Cells(1).Text, "<font color='silver'>" & n.Cells(1).Text & "</font>")
                    Catch ex As Exception
                    End Try
                    Try
                        n.Cells(2).Text = n.Cells(2).Text.Replace(n.Cells(2).Text, "<font color='silver'>" & n.Cells(2).Text & "</font>")
                    Catch ex As Exception
                    End Try
                    Return
                End If
            Catch ex As Exception
            End Try

            KNType = selecteditem.KeynoteType
            ' A deleted item takes priority over the custom-type colouring and receives the same
            ' Reinstate cell as above.
            If selecteditem.KeynoteDeleted Then

                Try
                    n.Cells(1).Text = n.Cells(1).Text.Replace(n.Cells(1).Text, "<font color='silver'><i><strike>" & n.Cells(1).Text & "</strike></i></font>")
                    Try
                        n.Cells(2).Text = n.Cells(2).Text.Replace(n.Cells(2).Text, "<font color='silver'><i><strike>" & n.Cells(2).Text & "</strike></i></font>")
                    Catch ex As Exception
                    End Try
                Catch ex As Exception
                End Try
                n.Cells(2).Enabled = False
                n.DragDropEnabled = False
                Dim reinstateCell As New Cell
                reinstateCell.Text = "<font color='blue'><u>  Reinstate</u></font>"
                reinstateCell.Enabled = True
                n.Cells.Add(reinstateCell)
                n.ContextMenu = CMS_KeynoteOP
            Else
                ' Rows of other keynote types keep their plain text and context menu.
                If KNType = "CBICustom" Or KNType = "UserCustom" Then
                    Try
                        n.Cells(1).Text = n.Cells(1).Text.Replace("&", "&&")
                        Try
                            n.Cells(2).Text = n.Cells(2).Text.Replace("&", "&&")
                        Catch ex As Exception
                        End Try
                    Catch ex As Exception
                    End Try

                    'add color
                    Try
                        n.Cells(1).Text = n.Cells(1).Text.Replace(n.Cells(1).Text, "<font color='blue'>" & n.Cells(1).Text & "</font>")
                        Try
                            n.Cells(2).Text = n.Cells(2).Text.Replace(n.Cells(2).Text, "<font color='blue'>" & n.Cells(2).Text & "</font>")
                        Catch ex As Exception
                        End Try
                        n.ContextMenu = CMS_KeynoteOP
                    Catch ex As Exception
                    End Try

                End If
            End If
        End If
    End Sub

End Class
