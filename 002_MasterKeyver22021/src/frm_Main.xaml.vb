' Shows a Revit keynote text file as a WPF tree in a dockable pane, and lets the user drag
' keynotes into Revit, add or remove them, import other keynote files and sync a specification
' export. Each load starts from docKNPathLoc: refreshKBPallette reads the file, and for a file
' headed "#Dortedex Specific Keynotes" it builds the master branch from the calnonorSpecexport.xml
' beside it, while user keynotes are read as tab-separated key, description and parent-key lines.
' Top-level keynotes get a placeholder child, and their children are filled on first expansion
' from allKNLines, so that cache must be reloaded after any write to the file. refreshSpecDoc runs
' an external connector, compares the new export with its backup, rewrites the file and hands work
' to Revit through an external event. Timers poll the file's write time and set a shared
' out-of-date flag that TView_MouseEnter acts on.
Imports System.IO
Imports System.Timers
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.ExtensibleStorage
Imports Autodesk.Revit.UI
Imports Autodesk.Windows

Public Class frm_Main
    Implements IDockablePaneProvider

    ''' <summary>
    ''' Set to True by doesClauseStillExit when a clause keeps its GUID and number but its text
    ''' differs from the backup export.
    ''' </summary>
    Dim reloadKNFile As Boolean = False
    ''' <summary>
    ''' Flat list read in groups of five strings: GUID, new key or number, text, kind ("WorkSection"
    ''' or "Clause") and action ("Remove" or "Update"). compareExportedXMLS fills it and passes it
    ''' to the handler.
    ''' </summary>
    Dim clausestoBeUpdated As New List(Of String)
    Dim CalnonorAssigned As Boolean = False
    ''' <summary>
    ''' A field declared without As is Object whatever it is initialised with, so calls on it such
    ''' as .items.clear() or .tag bind late. It always points at the current user keynote root that
    ''' new user nodes are added under.
    ''' </summary>
    Dim UserKNNode = New TreeViewItem()
    ''' <summary>
    ''' Root of the master branch built from the specification export; searchMSKN starts here.
    ''' </summary>
    Dim masterKNNode = New TreeViewItem()
    ''' <summary>
    ''' Path of the last file whose lines were appended as user keynotes, by import or by merge.
    ''' </summary>
    Dim knPath As String
    ''' <summary>
    ''' Shared so the shared timer handlers can detach from it and replace it.
    ''' </summary>
    Shared aTimer As Timer
    ''' <summary>
    ''' Filled by getExistingCustKN before a sync truncates the keynote file, then written back by
    ''' btn_ProDocName_Copy_Click.
    ''' </summary>
    Dim customClausesToBeKept As New List(Of String)
    ''' <summary>
    ''' Cached lines of the keynote file. cKNExpanded_click and searchUsernode read only this list,
    ''' never the file, so a stale cache shows stale children.
    ''' </summary>
    Dim allKNLines As New List(Of String)
    ''' <summary>
    ''' Exact file lines that removeKN_Click drops when it rewrites the keynote file.
    ''' </summary>
    Dim listToDelete As New List(Of String)
    Dim tmpTreeView As New TreeView

    ''' <summary>
    ''' Revit calls this when the pane is registered. Besides placing the pane, it creates the
    ''' external event used by refreshSpecDoc and compareExportedXMLS and starts the first polling
    ''' timer.
    ''' </summary>
    Private Sub SetupDockablePane(ByVal data As DockablePaneProviderData) Implements IDockablePaneProvider.SetupDockablePane
        Try

            'Passing Current Pane to Frame Work Element
            data.FrameworkElement = Me

            'Setting Pane Position
            data.InitialState.DockPosition = DockPosition.Floating

            'Allowing the Ability to move Pane
            data.InitialState.SetFloatingRectangle(New Autodesk.Revit.DB.Rectangle(10, 10, 710, 710))

            ' Code running outside a Revit API call, such as button handlers, can only reach the
            ' document by setting handler fields and calling ExEvent.Raise, which lets Revit run
            ' the handler when it is idle.
            SharedVars.handler = New ExtEvent()
            SharedVars.ExEvent = ExternalEvent.Create(SharedVars.handler)

            ' Create a timer with a two second interval.
            aTimer = New Timer(2000)
            ' Hook up the Elapsed event for the timer.  
            aTimer.Enabled = True
            ' System.Timers raises Elapsed on a thread-pool thread, so the timer handlers only
            ' read and set shared flags and never touch the pane's controls.
            AddHandler aTimer.Elapsed, AddressOf OnTimedEvent

        Catch e As Exception
            shared_Error.errorReport(e)
        End Try

    End Sub

    ''' <summary>
    ''' Runs every two seconds until SharedVars.DocStateIni becomes True. It then detaches itself
    ''' from the first timer and points aTimer at a new ten-second timer that checks the file date.
    ''' </summary>
    Private Shared Sub OnTimedEvent(source As Object, e As ElapsedEventArgs)

        If SharedVars.DocStateIni = True Then
            RemoveHandler aTimer.Elapsed, AddressOf OnTimedEvent

            ' Create a timer with a ten second interval.
            aTimer = New Timer(10000)
            ' Hook up the Elapsed event for the timer.  
            aTimer.Enabled = True
            AddHandler aTimer.Elapsed, AddressOf CheckKNDateTimedEvent
        End If

    End Sub

    ''' <summary>
    ''' Compares the time-of-day string stored in docKNTime by Application_ViewActivated with the
    ''' file's current write time. A difference sets KNFileOutOfDate, which TView_MouseEnter handles
    ''' on the UI thread.
    ''' </summary>
    Private Shared Sub CheckKNDateTimedEvent(source As Object, e As ElapsedEventArgs)

        ' While the notification dialog is showing, no check is made.
        If SharedVars.notificationDiaShowing = False Then        'Check Date Time on opened KN File.

            ' File.GetLastWriteTime rejects an empty path, so there is no check when no keynote
            ' file is known.
            If SharedVars.docKNPathLoc <> "" Then

                If SharedVars.docKNTime <> "" Then               'Check current file date time to see if we can read the time so we do not throw and exception.

                    If SharedVars.docKNTime <> File.GetLastWriteTime(SharedVars.docKNPathLoc).ToLongTimeString Then

                        SharedVars.KNFileOutOfDate = True

                    End If
                End If
            End If
        End If

    End Sub

    Public Sub showNotBool()

    End Sub
    ''' <summary>
    ''' Used when Dortedex is False. It builds only the top-level keynotes of the whole file under
    ''' "Keynotes Loaded".
    ''' </summary>
    Private Sub builduserKN()

        ' Called only by refreshKBPallette after it has cleared TView, so each call adds a single
        ' "Keynotes Loaded" root.
        Try

            Dim oneLine As String
            If docKNPathLoc <> "" Then
                If File.Exists(docKNPathLoc) Then
                    Dim sReader As New StreamReader(docKNPathLoc)
                    oneLine = sReader.ReadLine
                    Dim knNode = New TreeViewItem
                    Dim keyNotecol() As String
                    Dim keyNoteStr, keyNoteDescript, KN_GUID As String
                    knNode.Header = "Keynotes Loaded"
                    TView.Items.Add(knNode)
                    UserKNNode = knNode
                    While Not (oneLine Is Nothing)
                        ' Lines starting with "#" are section markers or remarks and never become
                        ' nodes.
                        If Not oneLine.StartsWith("#") Then
                            ' A count of -1 keeps every tab-separated field, giving key,
                            ' description and parent key in that order.
                            keyNotecol = Split(oneLine, vbTab, -1, CompareMethod.Binary)
                            keyNoteStr = keyNotecol(0)
                            keyNoteDescript = Nothing
                            KN_GUID = Nothing
                            '---------------------------------------------------------------
                            If keyNotecol.Count > 1 Then
                                keyNoteDescript = keyNotecol(1)
                                If keyNotecol.Count > 2 Then KN_GUID = keyNotecol(2)
                            End If
                            ' need to check for level of keynote by
                            If keyNoteDescript = "" Then
                                Dim ktag As New TreeViewItem
                                ktag.Header = keyNoteStr
                                Dim clauseInfo As List(Of String) = New List(Of String)
                                clauseInfo.Add(keyNoteStr)
                                clauseInfo.Add(keyNoteDescript)
                                clauseInfo.Add(KN_GUID)
                                ' The Tag triple {key, description, parent key} is what
                                ' cKNExpanded_click matches children against (Tag(0)) and what
                                ' removeKN_Click joins back into a file line.
                                ktag.Tag = clauseInfo
                                ktag.ContextMenu = BuildMenu()
                                AddHandler ktag.Expanded, AddressOf cKNExpanded_click
                                AddHandler ktag.PreviewMouseLeftButtonDown, AddressOf clauseUserNodeMouseDown
                                knNode.Items.Add(ktag)
                                ' The empty placeholder child makes WPF draw an expander, so the
                                ' user can open the node and fire cKNExpanded_click, which
                                ' replaces it with the real children.
                                ktag.Items.Add(dummyTag)
                            End If

                        End If
                        '------------------------------------------------------------
                        oneLine = sReader.ReadLine
                    End While
                    sReader.Close()
                End If
            End If

        Catch ex As Exception
            shared_Error.errorReport(ex)
        End Try

    End Sub
    ''' <summary>
    ''' Updates the path label and then rebuilds the tree. A file without Dortedex mode gets the
    ''' flat user tree. Otherwise the tree comes from the spec export plus the lines after the user
    ''' marker.
    ''' </summary>
    Public Sub refreshKBPallette()
        Try

            ' A path that no longer exists is cleared, so the steps below and later handlers treat
            ' the document as having no keynote file.
            If docKNPathLoc <> "" Then
                If File.Exists(docKNPathLoc) Then
                    lbl_1.Content = "KN File: " & docKNPathLoc
                    lbl_1.ToolTip = "KN File: " & docKNPathLoc

                Else
                    lbl_1.Content = "No keynote file found."
                    lbl_1.ToolTip = "No keynote file found."
                    docKNPathLoc = ""
                End If
                lbl_1.Visibility = Windows.Visibility.Visible
                lbl_2.Visibility = Windows.Visibility.Visible
            Else
                lbl_1.Content = "No keynote file found."
                lbl_1.ToolTip = "No keynote file found."
            End If

            ' In Dortedex mode TView is cleared below only when the Dortedex marker is found.
            ' Application_ViewActivated clears it itself before calling here.
            If Dortedex = False Then
                'Only build user KN and insert in treenode.
                TView.Items.Clear()
                lbl_2.Visibility = Windows.Visibility.Hidden
                builduserKN()
                Exit Sub
            End If
            ' TView_MouseEnter looks for this exact leading text to swap in the document name read
            ' from project information.
            lbl_2.Content = "MS Doc: Not Reporting Yet. "
            lbl_2.ToolTip = "MS Doc: Not Reporting Yet."
            If docKNPathLoc <> "" Then
                If File.Exists(docKNPathLoc) Then

                    Dim boolRead As Boolean = False

                    ' Lines are scanned once. The Dortedex marker triggers the XML build, and
                    ' every line after "#User Specific Keynotes" is parsed as a user keynote.
                    Dim sReader As New StreamReader(docKNPathLoc)
                    Dim oneLine As String = sReader.ReadLine
                    While Not (oneLine Is Nothing)
                        If oneLine = "#Dortedex Specific Keynotes" Then
                            Dim doc As New Xml.XmlDocument
                            ' The export must sit in the same folder as the keynote file under
                            ' this fixed name. A missing file throws and ends the rebuild through
                            ' the error report.
                            doc.Load(Path.GetDirectoryName(docKNPathLoc) & "\calnonorSpecexport.xml")

                            ' Each child of a WorkSections element is one work section. Its child
                            ' elements are read by position: 0 is the section GUID, 1 and 2 join
                            ' into the section key, 3 is the title, and a Clauses element holds
                            ' the clauses.
                            Dim ndList As Xml.XmlNodeList = doc.SelectNodes("SpecDataResponse/SpecData/Specification/WorkSections")
                            TView.Items.Clear()
                            Dim ktag = New TreeViewItem
                            ktag.Header = "MasterKeyver2 Keynotes"
                            AddHandler ktag.PreviewMouseDown, AddressOf expandOnMouseCLick
                            TView.Items.Add(ktag)
                            masterKNNode = ktag

                            For Each nd As Xml.XmlNode In ndList
                                For Each nWorkSection As Xml.XmlNode In nd.ChildNodes
                                    Dim wsLine As New List(Of String)

                                    ' InnerText is taken from every child in order, the Clauses
                                    ' element included, so the indices used below depend on the
                                    ' export keeping that element order.
                                    For Each NewXMLElemnt As Xml.XmlElement In nWorkSection.ChildNodes
                                        wsLine.Add(NewXMLElemnt.InnerText)
                                    Next
                                    Dim subnode As New TreeViewItem
                                    ' A prefix "F" and a number "10" give the header "F10 -
                                    ' title". This node's Tag is the plain string "F10", not a
                                    ' list like clause and user nodes.
                                    subnode.Header = wsLine(1) & wsLine(2) & " - " & wsLine(3)
                                    subnode.Tag = wsLine(1) & wsLine(2)
                                    ktag.Items.Add(subnode)
                                    'get clause tage and create tree node and append...
                                    For Each nClause As Xml.XmlNode In nWorkSection.ChildNodes
                                        ' Each clause's child elements are read by position: 0 is
                                        ' the clause GUID, 1 is its number and 2 is its text.
                                        If nClause.Name = "Clauses" Then
                                            For Each ctChild As Xml.XmlNode In nClause.ChildNodes
                                                Dim oneclause As List(Of String) = New List(Of String)
                                                For Each ctChildInner As Xml.XmlElement In ctChild.ChildNodes
                                                    oneclause.Add(ctChildInner.InnerText)
                                                Next
                                                ' The number is shown with a "4." prefix, so clause
                                                ' 5 reads "4.5 text".
                                                Dim clausenodeText As String = "4." & oneclause(1) & " " & oneclause(2)
                                                Dim csubnode As New TreeViewItem
                                                csubnode.Header = clausenodeText
                                                Dim clauseInfo As List(Of String) = New List(Of String)
                                                ' The Tag list {work section GUID, clause GUID,
                                                ' "4.n"} is the data that clauseNodeMouseDown drags
                                                ' into Revit.
                                                clauseInfo.Add(wsLine(0))
                                                clauseInfo.Add(oneclause(0))
                                                clauseInfo.Add("4." & oneclause(1))
                                                'serious problem if descption has , I think
                                                csubnode.Tag = clauseInfo
                                                AddHandler csubnode.PreviewMouseLeftButtonDown, AddressOf clauseNodeMouseDown
                                                subnode.Items.Add(csubnode)
                                            Next
                                        End If

                                    Next

                                Next 'nWorkSection
                            Next  'nSpecWorkSections

                            ' The user root is created empty and re-pointed by UserKNNode, so the
                            ' user-section lines parsed below are attached to this node.
                            Dim UserKN = New TreeViewItem()
                            UserKN.Header = "User Keynotes"
                            TView.Items.Add(UserKN)
                            UserKNNode = UserKN

                        End If

                        ' The marker is tested after this block, so the "#User Specific Keynotes"
                        ' line itself is never parsed as a keynote.
                        If boolRead Then
                            Dim keyNotecol() As String
                            Dim keyNoteStr, keyNoteDescript, KN_GUID As String
                            keyNotecol = Split(oneLine, vbTab, -1, CompareMethod.Binary)
                            keyNoteStr = keyNotecol(0)
                            keyNoteDescript = Nothing
                            KN_GUID = Nothing
                            '---------------------------------------------------------------
                            If keyNotecol.Count > 1 Then
                                keyNoteDescript = keyNotecol(1)
                                If keyNotecol.Count > 2 Then KN_GUID = keyNotecol(2)
                            End If
                            ' need to check for level of keynote by
                            If keyNoteDescript = "" Then
                                Dim ktag As New TreeViewItem
                                ktag.Header = keyNoteStr
                                Dim clauseInfo As List(Of String) = New List(Of String)
                                clauseInfo.Add(keyNoteStr)
                                clauseInfo.Add(keyNoteDescript)
                                clauseInfo.Add(KN_GUID)
                                ktag.Tag = clauseInfo
                                ktag.ContextMenu = BuildMenu()
                                AddHandler ktag.Expanded, AddressOf cKNExpanded_click
                                AddHandler ktag.PreviewMouseLeftButtonDown, AddressOf clauseUserNodeMouseDown
                                UserKNNode.Items.Add(ktag)
                                ktag.Items.Add(dummyTag)
                            End If

                        End If
                        If oneLine = "#User Specific Keynotes" Then
                            boolRead = True
                        End If
                        'bool to tell if at the beginning section of the user specific keynote lines
                        oneLine = sReader.ReadLine
                    End While
                    sReader.Close()
                End If
            End If

        Catch ex As Exception
            shared_Error.errorReport(ex)

        End Try

    End Sub
    ''' <summary>
    ''' Reorders a node's children by header text. The order is by characters, not numbers, so "B10
    ''' Walls" comes before "B2 Doors".
    ''' </summary>
    Private Sub orderSubNodes(ByVal pnode As TreeViewItem)

        Dim items As New List(Of TreeViewItem)
        ' The children are copied out first because the Items collection is cleared before they
        ' are added back.
        For Each node As TreeViewItem In pnode.Items
            items.Add(node)
        Next

        Dim newSortedItems = _
                From nd As TreeViewItem
                    In items
                    Order By nd.Header
                    Select nd

        ' A WPF element can sit in only one Items collection, so the old entries must be removed
        ' before the sorted ones are re-added.
        pnode.Items.Clear()
        For Each nd As TreeViewItem In newSortedItems
            pnode.Items.Add(nd)
        Next
    End Sub
    ''' <summary>
    ''' Climbs while the parent is also a TreeViewItem. A top-level item's parent is the TreeView, a
    ''' different type, so that item is returned as the root.
    ''' </summary>
    Private Function FindRootNode(ByVal treeNode As TreeViewItem) As TreeViewItem
        While treeNode.Parent IsNot Nothing
            If treeNode.GetType() Is treeNode.Parent.GetType() Then treeNode = DirectCast(treeNode.Parent, TreeViewItem) Else Return treeNode
        End While

        Return treeNode
    End Function
    Private Sub removeKN_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Try
            Dim tvi As TreeViewItem
            ' TView_ContextMenuOpening selects the right-clicked item, so this is the node whose
            ' menu was used.
            tvi = TView.SelectedItem
            ' Expanding the whole subtree fires cKNExpanded_click on every unopened node and
            ' replaces the placeholders with real children. Without it, getTVItoDelete would see
            ' only placeholders and the descendants' lines would stay in the file.
            tvi.ExpandSubtree()
            If TD_DeleteKNQuestion() = True Then    'question Box and then set thing set up to be a user keynote
                listToDelete.Clear()
                ' This rebuilds the file line as key, TAB, description, TAB, parent key, leaving out
                ' the columns the line did not have. A line is removed only if it matches this text
                ' exactly.
                listToDelete.Add(String.Join(vbTab, CType(tvi.Tag, List(Of String)).Where(Function(c) c IsNot Nothing)))
                getTVItoDelete(tvi)

                'need to read the file and rewrite without deleted KN.
                File.Copy(docKNPathLoc, Path.GetDirectoryName(docKNPathLoc) & "\tmp.txt", True)
                Dim sReader As New StreamReader(Path.GetDirectoryName(docKNPathLoc) & "\tmp.txt")
                'if later on know that a user speficied a new key note file while revit session than the docKNPathLoc is null and this line will throw an error.
                Dim sWriter As New StreamWriter(docKNPathLoc, False)
                Dim oneLine As String
                oneLine = sReader.ReadLine
                While Not (oneLine Is Nothing)
                    ' Each line is compared with every entry in listToDelete. On a match, Continue
                    ' While reads the next line without writing this one.
                    For Each s As String In listToDelete
                        If s = oneLine Then
                            ' the line is found in the listToDelete so delete from the text file which we have not created.
                            oneLine = sReader.ReadLine
                            Continue While
                        End If
                    Next
                    sWriter.WriteLine(oneLine)
                    oneLine = sReader.ReadLine
                End While
                sReader.Close()

                File.Delete(Path.GetDirectoryName(docKNPathLoc) & "\tmp.txt")
                sWriter.Close()
                Dim ParentNode As TreeViewItem
                ParentNode = tvi.Parent
                ' The node is removed from the tree directly, and the rest of the tree keeps its
                ' loaded state.
                ParentNode.Items.Remove(tvi)

                showKNOutOfDateDialog()

            End If
        Catch ex As Exception
            shared_Error.errorReport(ex)
        End Try

    End Sub
    ''' <summary>
    ''' Adds one file line per descendant, recursing through expanded children. A child with Tag
    ''' {"B10","Walls","B"} produces "B10&lt;tab&gt;Walls&lt;tab&gt;B". Unlike the selected node's
    ''' line, it always has three columns.
    ''' </summary>
    Private Sub getTVItoDelete(ByVal pnode As TreeViewItem)

        For Each ChildNode As TreeViewItem In pnode.Items
            listToDelete.Add(ChildNode.Tag(0) + vbTab + ChildNode.Tag(1) + vbTab + ChildNode.Tag(2))
            If ChildNode.HasItems Then
                getTVItoDelete(ChildNode)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Asks frm_addKN for a new keynote, places it relative to the right-clicked node, and appends
    ''' "key&lt;tab&gt;description&lt;tab&gt;parent key" to the file.
    ''' </summary>
    Private Sub addKN_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Try
            Dim parentNode As TreeViewItem
            Dim selectedNode As TreeViewItem
            Dim addKN As New frm_addKN(),
                newKN As String
            selectedNode = TView.SelectedItem
            parentNode = selectedNode.Parent
            ' The form receives every file line. It returns Nothing when no keynote is made, or
            ' text that is split on "*" into key, description and level.
            newKN = addKN.addKN(allKNLines) ' just call new KN like eixisting KN
            If newKN Is Nothing Then
                Exit Sub
            End If
            Dim keyNotecol() As String
            keyNotecol = Split(newKN, "*", -1, CompareMethod.Binary)
            Dim NewKeyNote As String = keyNotecol(0),
                 NewKeyNoteDesc As String = keyNotecol(1)
            Dim newKNLevel As String = keyNotecol(2)
            ' With B10 selected under B: level "1" adds the new keynote under B's parent, level
            ' "2" adds it under B10, and any other level adds it under B next to B10.
            If newKNLevel = "1" Then
                parentNode = parentNode.Parent
            ElseIf newKNLevel = "2" Then
                parentNode = selectedNode
            End If


            ' A root node has its empty triple Tag only after an import. Without it, a keynote
            ' added under the root is given one here, so the new keynote gets an empty parent key.
            If parentNode.Tag Is Nothing Then parentNode.Tag = New List(Of String) From {"", "", ""}

            Dim cnode As New TreeViewItem
            cnode.Header = NewKeyNote & " " & NewKeyNoteDesc
            Dim clauseInfo As List(Of String) = New List(Of String)
            clauseInfo.Add(NewKeyNote)
            clauseInfo.Add(NewKeyNoteDesc)
            ' The parent's key becomes the third column. That column is what cKNExpanded_click
            ' uses to find this line as a child of the parent.
            clauseInfo.Add(parentNode.Tag(0))
            cnode.Tag = clauseInfo
            AddHandler cnode.Expanded, AddressOf cKNExpanded_click
            AddHandler cnode.PreviewMouseLeftButtonDown, AddressOf clauseUserNodeMouseDown
            parentNode.Items.Add(cnode)
            ' The placeholder lets the new keynote be expanded later to show children added under
            ' it.
            cnode.Items.Add(dummyTag)
            orderSubNodes(parentNode)
            ' The line is appended at the very end of the file, whatever section that is.
            Dim sWriter As StreamWriter = New StreamWriter(docKNPathLoc, True) 'APPEND TEXT
            sWriter.WriteLine(NewKeyNote + vbTab + NewKeyNoteDesc + vbTab + parentNode.Tag(0))

            sWriter.Close()
            showKNOutOfDateDialog()

        Catch ex As Exception
            shared_Error.errorReport(ex)

        End Try

    End Sub

    ''' <summary>
    ''' Fills the shared InfoCenter item with the fixed out-of-date message, with text as its
    ''' tooltip, and shows it as a balloon through ComponentManager.
    ''' </summary>
    Public Shared Sub ShowBalloonTip(ByVal category As String, ByVal title As String, ByVal text As String)

        SharedVars.ri.Category = "Keynote File is out of Date."
        SharedVars.ri.Title = "Your keynote file has been modified and needs" & Environment.NewLine &
                                                             "to be reloaded.  Click on the button below and" & Environment.NewLine &
                                                             "then click on the Reload Button in the next Dialog."
        SharedVars.ri.TooltipText = text
        SharedVars.ri.IsFavorite = False
        SharedVars.ri.IsNew = False
        ComponentManager.InfoCenterPaletteManager.ShowBalloon(SharedVars.ri)

    End Sub

    ''' <summary>
    ''' Clicking the balloon result calls showKNOutOfDateDialog, the same call the file-changing
    ''' handlers make.
    ''' </summary>
    Private Shared Sub ri_ResultClicked(sender As Object, e As Autodesk.Internal.InfoCenter.ResultClickEventArgs)

        showKNOutOfDateDialog()

    End Sub

    ''' <summary>
    ''' Appends a chosen keynote file to the current one as a user section and shows its top-level
    ''' keynotes under the user root.
    ''' </summary>
    Private Sub importKNFile_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Try
            Dim dlg = New Microsoft.Win32.OpenFileDialog()
            dlg.Filter = "Txt Files (*.txt)|*.txt"
            dlg.Multiselect = False
            dlg.Title = "Select Existing Keynote File to Import."
            Dim result = dlg.ShowDialog()
            ' ShowDialog returns a nullable Boolean. A cancelled dialog gives False or Nothing,
            ' and either one skips the import.
            If result = True Then
                'open dialog box for existing KN file.  read and write KN to end of file.
                Dim sWriter As StreamWriter = New StreamWriter(docKNPathLoc, True)
                sWriter.WriteLine("#User Specific Keynotes")
                Dim umdata As New List(Of String)
                umdata.Add("")
                umdata.Add("")
                umdata.Add("")
                ' The empty triple on the user root gives keynotes later added directly under it
                ' an empty parent key.
                UserKNNode.tag = umdata
                Dim knPath As String = dlg.FileName
                Me.knPath = knPath
                Dim sReader As New StreamReader(knPath)
                Dim oneLine As String
                oneLine = sReader.ReadLine
                While Not (oneLine Is Nothing)
                    Dim col() As String = Split(oneLine, vbTab, -1, CompareMethod.Binary)

                    ' A line without a tab, such as a "#" remark or a bare key, is not shown as a
                    ' node but is still copied, because the GoTo jumps straight to the WriteLine.
                    If col.Count = 1 Then

                        GoTo line
                    End If
                    Dim keyNoteStr, keyNoteDescript, KN_GUID As String
                    keyNoteStr = col(0)
                    keyNoteDescript = Nothing
                    KN_GUID = Nothing
                    '---------------------------------------------------------------
                    If col.Count > 1 Then
                        keyNoteDescript = col(1)
                        If col.Count > 2 Then KN_GUID = col(2)
                    End If
                    ' need to check for level of keynote by
                    If keyNoteDescript = "" Then
                        Dim ktag As New TreeViewItem
                        ktag.Header = keyNoteStr
                        Dim clauseInfo As List(Of String) = New List(Of String)
                        clauseInfo.Add(keyNoteStr)
                        clauseInfo.Add(keyNoteDescript)
                        clauseInfo.Add(KN_GUID)
                        ktag.Tag = clauseInfo
                        ktag.ContextMenu = BuildMenu()
                        AddHandler ktag.Expanded, AddressOf cKNExpanded_click
                        AddHandler ktag.PreviewMouseLeftButtonDown, AddressOf clauseUserNodeMouseDown
                        UserKNNode.Items.Add(ktag)
                        ktag.Items.Add(dummyTag)
                    End If
line:
                    sWriter.WriteLine(oneLine)
                    '------------------------------------------------------------
                    oneLine = sReader.ReadLine

                End While

                sReader.Close()
                sWriter.Close()

                showKNOutOfDateDialog()
                ' The cache is reloaded so that expanding imported nodes finds their children
                ' among the appended lines.
                allKNLines = getallKNLines()

            End If

        Catch ex As Exception
            shared_Error.errorReport(ex)
        End Try

    End Sub
    ''' <summary>
    ''' Returns a new, empty item on each call. Each node needs its own placeholder because one
    ''' element cannot sit in two Items collections.
    ''' </summary>
    Private Function dummyTag() As TreeViewItem
        Dim tvi = New TreeViewItem
        Return tvi
    End Function
    ''' <summary>
    ''' Loads one level of children for a user keynote on its first expansion. The children are the
    ''' cached lines whose third column equals this node's key.
    ''' </summary>
    Private Sub cKNExpanded_click(ByVal sender As Object, ByVal e As RoutedEventArgs)

        Dim selectedNode As TreeViewItem = TryCast(sender, TreeViewItem)

        ' Clearing removes the placeholder and any children left from an earlier state before the
        ' matches are added.
        selectedNode.Items.Clear()
        Dim oneLine As String
        Try
            For Each oneLine In allKNLines

                Dim col() As String = Split(oneLine, vbTab, -1, CompareMethod.Binary)
                Dim keyNoteStr, keyNoteDescript, KN_GUID As String
                keyNoteStr = col(0)
                keyNoteDescript = Nothing
                KN_GUID = Nothing
                '---------------------------------------------------------------
                If col.Count > 1 Then
                    keyNoteDescript = col(1)
                    If col.Count > 2 Then KN_GUID = col(2)
                End If

                ' Expanding node B matches "B10<tab>Walls<tab>B" and "B20<tab>Doors<tab>B", but
                ' not "B10A<tab>Brick<tab>B10", which waits for B10 to be expanded.
                If KN_GUID = selectedNode.Tag(0) Then
                    Dim ktag As New TreeViewItem
                    ktag.Header = keyNoteStr & " " & keyNoteDescript
                    Dim clauseInfo As List(Of String) = New List(Of String)
                    clauseInfo.Add(keyNoteStr)
                    clauseInfo.Add(keyNoteDescript)
                    clauseInfo.Add(KN_GUID)
                    ktag.Tag = clauseInfo
                    ktag.ContextMenu = BuildMenu()
                    AddHandler ktag.Expanded, AddressOf cKNExpanded_click
                    AddHandler ktag.PreviewMouseLeftButtonDown, AddressOf clauseUserNodeMouseDown
                    selectedNode.Items.Add(ktag)

                    ' Each child gets its own placeholder, so every level is loaded only when it
                    ' is opened.
                    ktag.Items.Add(dummyTag)
                End If

            Next
            ' The handler is detached after the first load, so collapsing and re-expanding keeps
            ' the children built from allKNLines as it was at that moment.
            RemoveHandler selectedNode.Expanded, AddressOf cKNExpanded_click
            orderSubNodes(selectedNode)

        Catch ex As Exception
            shared_Error.errorReport(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Runs on every view switch. The pane is hidden for family documents, and the keynote file and
    ''' tree are reloaded only when the active document changes or there was no previous view.
    ''' </summary>
    Public Function Application_ViewActivated(sender As Object, args As Autodesk.Revit.UI.Events.ViewActivatedEventArgs)
        Dim dp As DockablePane = formapp.GetDockablePane(docPaneID)

        If args.Document.IsFamilyDocument <> True Then

            ' Switching between views of the same document only shows the pane, without reading
            ' the file again.
            If args.PreviousActiveView Is Nothing OrElse args.CurrentActiveView.Document IsNot args.PreviousActiveView.Document Then

                formdoc = args.CurrentActiveView.Document

                docKNPathLoc = getKNFilePath(args.CurrentActiveView.Document.PathName)

                If docKNPathLoc <> "" Then
                    Dim d As DateTime = File.GetLastWriteTime(docKNPathLoc)
                    ' This time-of-day string is the baseline that CheckKNDateTimedEvent compares
                    ' against every ten seconds.
                    docKNTime = d.ToLongTimeString
                End If

                ' The tree is cleared here because the Dortedex branch of refreshKBPallette clears
                ' it only when it finds the marker line.
                TView.Items.Clear()

                refreshKBPallette()
                allKNLines = getallKNLines()
            End If
            dp.Show()
        Else
            dp.Hide()
        End If

    End Function


    ''' <summary>
    ''' Reads the "WS_GUID" string stored with extensible storage on the project information
    ''' element. Any exception during the read gives Nothing, and btn_ProDocName_Copy_Click then
    ''' falls back to failedGUID.
    ''' </summary>
    Public Function readPI() As String
        Try

            Dim p As ProjectInfo = formapp.ActiveUIDocument.Document.ProjectInformation

            Dim s As Schema = createPDataSchema()
            Dim e As Entity = p.GetEntity(s)

            readPI = e.Get(Of String)(s.GetField("WS_GUID"))

        Catch ex As Exception
            readPI = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads "WS_DocName" in the same way. TView_MouseEnter shows it in lbl_2, and Nothing leaves
    ''' just "MS Doc: ".
    ''' </summary>
    Public Function readPIDocName() As String
        Try

            Dim p As ProjectInfo = formapp.ActiveUIDocument.Document.ProjectInformation

            Dim s As Schema = createPDataSchema()
            Dim e As Entity = p.GetEntity(s)

            readPIDocName = e.Get(Of String)(s.GetField("WS_DocName"))

        Catch ex As Exception
            readPIDocName = Nothing
        End Try
    End Function

    Private Sub btn_ProDocName_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btn_ProDocName.Click

    End Sub
    Private Sub doesProJNameExist(ByVal node As TreeViewItem, ByVal name As String, ByVal status As String)

    End Sub
    ''' <summary>
    ''' Maps "Complete" to "Completed" and "Editing" to "Being Edited". Any other value, Nothing
    ''' included, gives "Archived".
    ''' </summary>
    Private Function getStatus(ByVal status As String) As String
        Select Case status

            Case "Complete"
                getStatus = "Completed"
            Case "Editing"
                getStatus = "Being Edited"
            Case Else
                getStatus = "Archived"
        End Select
    End Function
    ''' <summary>
    ''' Runs the connector for a specification GUID, rebuilds the keynote file and master tree from
    ''' the new export, offers to merge an older plain keynote file, and then raises an
    ''' external-event command.
    ''' </summary>
    Private Sub refreshSpecDoc(ByVal guid As String, ByVal newMSDoc As Boolean)

        Try
            Dim DocName As String = ""


            ' The tree is emptied first. If the connector fails and there is no merge, the pane
            ' stays empty until the next refresh.
            TView.Items.Clear()

            Dim compareKN As Boolean = False

            ' Keeping the previous export as -bak.xml gives compareExportedXMLS an old copy to
            ' compare with the new one.
            If File.Exists(Path.GetDirectoryName(docKNPathLoc) & "\calnonorSpecexport.xml") Then
                File.Copy(Path.GetDirectoryName(docKNPathLoc) & "\calnonorSpecexport.xml", Path.GetDirectoryName(docKNPathLoc) & "\calnonorSpecexport-bak.xml", True)
            End If

            ' Spaces in the folder become '*' so the path stays one token in the space-separated
            ' argument string: GUID, user name, password, folder. The password is quoted, so a
            ' space in it does not split it.
            Dim tempPath As String = Path.GetDirectoryName(docKNPathLoc).Replace(" ", "*")
            Dim Args As String = guid & " " & My.Settings.sUserName & " " & """" & My.Settings.sPassword & """" & " " & tempPath

            ' The connector is looked for under the install folder setting followed by the Revit
            ' version text.
            Dim connectorPath As String = My.Settings.sInstallFolder & SharedVars.revitVer

            Dim startInfo As New ProcessStartInfo(connectorPath & "\SelneTix.exe", Args)
            ' CreateNoWindow takes effect only when UseShellExecute is False, so both are needed
            ' to run the connector without a console window.
            startInfo.UseShellExecute = False
            startInfo.CreateNoWindow = True
            Dim p As New Process
            p.StartInfo = startInfo
            p.Start()
            ' WaitForExit blocks the UI thread until the connector finishes, so the export is
            ' complete before it is read.
            p.WaitForExit()

            If p.ExitCode = 0 Then
                ' The comparison must run before the keynote file is rewritten below. It reads the
                ' new export and the backup made above.
                compareExportedXMLS()

                'after building the save xml has the bool for compareKN called and if paths is a xml file then it should extract the user keynotes i the new xml file to the userkn.txt file

                If File.Exists(docKNPathLoc) Then
                    Dim sReader As New StreamReader(docKNPathLoc)
                    Dim chkMS As String = sReader.ReadLine
                    sReader.Close()

                    ' A first line other than the Dortedex header means the file held only user
                    ' keynotes. It is saved as -bak.txt and offered for merging after the rebuild.
                    If chkMS <> "#Dortedex Specific Keynotes" Then
                        File.Copy(docKNPathLoc, docKNPathLoc.Replace(".txt", "-bak.txt"), True)

                        compareKN = True

                    End If

                End If
                ' Opening with append False truncates the file. Every earlier line is gone unless
                ' it was saved to -bak.txt or to customClausesToBeKept.
                Dim sWriter As StreamWriter = New StreamWriter(docKNPathLoc, False) 'Does not appending text, makes a new file each time

                sWriter.WriteLine("#Dortedex Specific Keynotes")

                ' "Dortedex Clauses" has no description, so it is the top-level keynote that every
                ' work-section line names as its parent.
                sWriter.WriteLine("Dortedex Clauses")

                Dim doc As New Xml.XmlDocument
                doc.Load(Path.GetDirectoryName(docKNPathLoc) & "\calnonorSpecexport.xml")

                ' DocName takes element 3 of each Specification, so the last Specification in the
                ' export wins.
                Dim ndList As Xml.XmlNodeList = doc.SelectNodes("SpecDataResponse/SpecData/Specification")
                For Each nd As Xml.XmlNode In ndList
                    Dim oneLine As New List(Of String)
                    For Each newElem As Xml.XmlElement In nd.ChildNodes
                        oneLine.Add(newElem.InnerText)
                    Next
                    DocName = oneLine(3)
                Next


                ndList = doc.SelectNodes("SpecDataResponse/SpecData/Specification/WorkSections")
                Dim ktag = New TreeViewItem
                ktag.Header = txtFormater("MasterKeyver2 Keynotes")
                AddHandler ktag.PreviewMouseDown, AddressOf expandOnMouseCLick
                TView.Items.Add(ktag)
                masterKNNode = ktag

                For Each nd As Xml.XmlNode In ndList
                    For Each nWorkSection As Xml.XmlNode In nd.ChildNodes

                        Dim oneLine As New List(Of String)


                        For Each NewXMLElemnt As Xml.XmlElement In nWorkSection.ChildNodes
                            oneLine.Add(NewXMLElemnt.InnerText)
                        Next

                        ' Work sections whose key part at index 1 starts with "1" are left out of
                        ' both the tree and the file.
                        If oneLine(1).StartsWith("1") Then
                            Continue For
                        End If

                        Dim subnode As New TreeViewItem
                        subnode.Header = oneLine(1) & oneLine(2) & " - " & txtFormater(oneLine(3))
                        subnode.Tag = oneLine(1) & oneLine(2)
                        ktag.Items.Add(subnode)
                        ' Writes, for example, "F10<tab>Title<tab>Dortedex Clauses". txtFormater
                        ' receives the title and the parent column as one string.
                        sWriter.WriteLine(oneLine(1) & oneLine(2) & vbTab & txtFormater(oneLine(3) & vbTab & "Dortedex Clauses"))
                        For Each nClause As Xml.XmlNode In nWorkSection.ChildNodes
                            If nClause.Name = "Clauses" Then
                                For Each ctChild As Xml.XmlNode In nClause.ChildNodes

                                    Dim oneclause As New List(Of String)
                                    For Each ctChildInner As Xml.XmlElement In ctChild.ChildNodes
                                        oneclause.Add(ctChildInner.InnerText)
                                    Next

                                    Dim csubnode As New TreeViewItem
                                    csubnode.Header = "4." & oneclause(1) & " " & txtFormater(oneclause(2))
                                    Dim clauseInfo As New List(Of String)
                                    clauseInfo.Add(oneLine(0))
                                    clauseInfo.Add(oneclause(0))
                                    clauseInfo.Add("4." & oneclause(1))
                                    csubnode.Tag = clauseInfo
                                    AddHandler csubnode.PreviewMouseLeftButtonDown, AddressOf clauseNodeMouseDown
                                    subnode.Items.Add(csubnode)
                                    ' subnode.Tag is the section key string, so clause 5 of F10 is
                                    ' written as "F10_4.5<tab>text<tab>F10", a child of the
                                    ' section line.
                                    sWriter.WriteLine(subnode.Tag + "_4." + oneclause(1) + vbTab + (txtFormater(oneclause(2)) + vbTab + oneLine(1) + oneLine(2)))
                                Next
                            End If
                        Next
                    Next

                Next
                ' The file is closed before the merge below opens it again in append mode.
                sWriter.Close()
                Dim UserKN = New TreeViewItem()
                UserKN.Header = txtFormater("User Keynotes")
                TView.Items.Add(UserKN)

                UserKNNode = UserKN

            Else
                If Not IsConnectionAvailable() Then

                End If

            End If

            ' A merge is offered only when the file before the sync was a plain keynote file that
            ' has just been backed up.
            If compareKN = True Then
                Dim mergeUserKN As Boolean = TD_MergeQuestion() 'This method seems long for someting so simple. Maybe could be shorted but need it working
                ' first.
                If mergeUserKN = True Then

                    ' The merge appends the user marker and then every backed-up line, with
                    ' txtFormater applied to the whole line and not just the description.
                    Dim sWriter As New StreamWriter(docKNPathLoc, True) 'APPEND TEXT
                    sWriter.WriteLine("#User Specific Keynotes")
                    Dim umdata As New List(Of String)
                    umdata.Add("")
                    umdata.Add("")
                    umdata.Add("")
                    UserKNNode.tag = umdata
                    Dim knPath As String = docKNPathLoc.Replace(".txt", "-bak.txt")
                    Me.knPath = knPath
                    Dim sReader As New StreamReader(knPath)
                    Dim oneLine As String
                    oneLine = sReader.ReadLine
                    While Not (oneLine Is Nothing)
                        Dim col() As String = Split(oneLine, vbTab, -1, CompareMethod.Binary)
                        Dim keyNoteStr, keyNoteDescript, KN_GUID As String
                        keyNoteStr = col(0)
                        keyNoteDescript = Nothing
                        KN_GUID = Nothing
                        '---------------------------------------------------------------
                        If col.Count > 1 Then
                            keyNoteDescript = txtFormater(col(1))
                            If col.Count > 2 Then KN_GUID = col(2)
                        End If
                        ' need to check for level of keynote by
                        If keyNoteDescript = "" Then
                            ' Merged top-level nodes get the expand and drag handlers but no
                            ' context menu, unlike the nodes built in builduserKN.
                            Dim ktag As New TreeViewItem
                            ktag.Header = txtFormater(keyNoteStr)
                            Dim clauseInfo As List(Of String) = New List(Of String)
                            clauseInfo.Add(keyNoteStr)
                            clauseInfo.Add(keyNoteDescript)
                            clauseInfo.Add(KN_GUID)
                            ktag.Tag = clauseInfo
                            AddHandler ktag.Expanded, AddressOf cKNExpanded_click
                            AddHandler ktag.PreviewMouseLeftButtonDown, AddressOf clauseUserNodeMouseDown
                            UserKNNode.Items.Add(ktag)
                            ktag.Items.Add(dummyTag)
                        End If

                        '------------------------------------------------------------
                        sWriter.WriteLine(txtFormater(oneLine))
                        oneLine = sReader.ReadLine

                    End While

                    sReader.Close()
                    sWriter.Close()
                End If
            End If

            ' Fields are set on the handler before Raise, and the handler reads them when Revit
            ' runs it. "ClausesChecked" goes with a plain sync, and "PIGuidUpdate" carries the
            ' document name for a newly chosen document.
            If newMSDoc = False Then

                handler.bttonClick = "ClausesChecked"
                handler.WSGUIDRemoved = guid
                ExEvent.Raise()

            Else
                Try

                Catch ex As Exception
                End Try
                handler.bttonClick = "PIGuidUpdate"
                handler.WSGUIDRemoved = guid
                handler.docName = DocName
                ExEvent.Raise()

            End If

        Catch ex As Exception
            shared_Error.errorReport(ex)
        End Try
    End Sub


    Private Sub docNodeClick(ByVal sender As Object, ByVal e As RoutedEventArgs)
        'read the select node where _*** is deleted. should send to a method to read the WSguid etc
        'update the new xml file with the refresh ms doc method

        Dim ss As TreeViewItem = e.Source
        ' The clicked node's Tag is used as the specification GUID. True makes refreshSpecDoc
        ' raise "PIGuidUpdate" rather than "ClausesChecked".
        refreshSpecDoc(ss.Tag, True)
        showKNOutOfDateDialog()

    End Sub
    ''' <summary>
    ''' Attached to the master root. A press on the node the event came from opens it if it has
    ''' children.
    ''' </summary>
    Private Sub expandOnMouseCLick(ByVal sender As Object, ByVal e As RoutedEventArgs)

        Dim ss As TreeViewItem = e.Source
        If ss.HasItems Then
            ss.IsExpanded = True
        End If


    End Sub

    ''' <summary>
    ''' UIApplication.DoDragDrop starts a Revit drag-and-drop with the node as its data, and the
    ''' IDropEvent object handles the drop. The node is expanded only after that call returns.
    ''' </summary>
    Private Sub clauseNodeMouseDown(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim ss As TreeViewItem = e.Source


        Dim dropEvent As New IDropEvent
        UIApplication.DoDragDrop(ss, dropEvent)

        If ss.HasItems Then
            ss.IsExpanded = True
        End If

    End Sub
    ''' <summary>
    ''' Same as clauseNodeMouseDown except that user is set to True, because user nodes carry a
    ''' {key, description, parent key} Tag instead of the master layout.
    ''' </summary>
    Private Sub clauseUserNodeMouseDown(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim ss As TreeViewItem = e.Source

        Dim dropEvent As New IDropEvent
        dropEvent.user = True
        UIApplication.DoDragDrop(ss, dropEvent)

    End Sub
    ''' <summary>
    ''' Queues a "Remove" group for each work section and clause of the backup export that is
    ''' missing from the new export, and raises "ClausesChecked" with the list.
    ''' </summary>
    Private Sub compareExportedXMLS()

        clausestoBeUpdated.Clear()



        ' On a first sync there is no backup, so nothing is compared and no event is raised from
        ' here.
        If IO.File.Exists(Path.GetDirectoryName(docKNPathLoc) & "\calnonorSpecexport-bak.xml") Then
            Dim sDocBackup As New Xml.XmlDocument
            sDocBackup.Load(Path.GetDirectoryName(docKNPathLoc) & "\calnonorSpecexport-bak.xml")

            Dim ndWSList As Xml.XmlNodeList = sDocBackup.SelectNodes("SpecDataResponse/SpecData/Specification/WorkSections")
            For Each nWSXML As Xml.XmlNode In ndWSList
                For Each nWorkSection As Xml.XmlNode In nWSXML.ChildNodes
                    Dim WSGuid As String = Nothing
                    ' Only the first child element, the section GUID, is read, and then the loop
                    ' exits.
                    For Each NewXMLElemnt As Xml.XmlElement In nWorkSection.ChildNodes
                        WSGuid = NewXMLElemnt.InnerText
                        Exit For
                    Next

                    If doesWSStillExit(WSGuid) = False Then
                        clausestoBeUpdated.Add(WSGuid)
                        clausestoBeUpdated.Add("")
                        clausestoBeUpdated.Add("")
                        clausestoBeUpdated.Add("WorkSection")
                        clausestoBeUpdated.Add("Remove")
                    End If


                    For Each nClause As Xml.XmlNode In nWorkSection.ChildNodes

                        If nClause.Name = "Clauses" Then

                            For Each ctChild As Xml.XmlNode In nClause.ChildNodes
                                Dim oneclause As List(Of String) = New List(Of String)
                                For Each ctChildInner As Xml.XmlElement In ctChild.ChildNodes
                                    oneclause.Add(ctChildInner.InnerText)
                                Next

                                ' doesClauseStillExit may add its own "Update" group before
                                ' returning True, so a renumbered clause gets an update rather
                                ' than a removal.
                                If doesClauseStillExit(oneclause(0), oneclause(1), oneclause(2)) = False Then
                                    Try
                                        clausestoBeUpdated.Add(oneclause(0))
                                        clausestoBeUpdated.Add(oneclause(1))
                                        clausestoBeUpdated.Add(oneclause(2))
                                        clausestoBeUpdated.Add("Clause")
                                        clausestoBeUpdated.Add("Remove")
                                    Catch ex As Exception

                                    End Try

                                End If

                            Next

                        End If

                    Next
                Next 'nWorkSection

            Next  'nSpecWorkSections
            ' The event is raised here and again at the end of refreshSpecDoc, with bttonClick set
            ' to the same command both times.
            handler.bttonClick = "ClausesChecked"
            handler.clausestoBeUpdatedEXTEVENT = clausestoBeUpdated
            ExEvent.Raise()
        End If

    End Sub
    ''' <summary>
    ''' Returns True whenever the clause GUID is still in the new export. A changed number also
    ''' queues an "Update" group keyed like "F10_4.5". A changed text only sets reloadKNFile. The
    ''' export is loaded from disk on every call, once per clause in the backup.
    ''' </summary>
    Private Function doesClauseStillExit(ByVal CL_GUID As String, ByVal CL_No As String, ByVal CL_Text As String) As Boolean

        Dim sDoc As New Xml.XmlDocument
        ' The new export is loaded from disk again on every call.
        sDoc.Load(Path.GetDirectoryName(docKNPathLoc) & "\calnonorSpecexport.xml")

        Dim ndWSList As Xml.XmlNodeList = sDoc.SelectNodes("SpecDataResponse/SpecData/Specification/WorkSections")
        For Each nWSXML As Xml.XmlNode In ndWSList
            For Each nWorkSection As Xml.XmlNode In nWSXML.ChildNodes
                For Each wsChild As Xml.XmlElement In nWorkSection.ChildNodes

                    For Each NewXMLElement As Xml.XmlNode In nWorkSection.ChildNodes

                        Dim oneLine As New List(Of String)
                        For Each NewXMLElemnt As Xml.XmlElement In nWorkSection.ChildNodes
                            oneLine.Add(NewXMLElemnt.InnerText)
                        Next

                        If NewXMLElement.Name = "Clauses" Then


                            For Each nClause As Xml.XmlNode In NewXMLElement.ChildNodes
                                Dim oneclause As New List(Of String)
                                For Each NewXMLElemnt As Xml.XmlElement In nClause.ChildNodes
                                    oneclause.Add(NewXMLElemnt.InnerText)
                                Next

                                ' Clauses are matched by GUID only. The number is checked before
                                ' the text, so a clause whose number and text both changed gets
                                ' only the "Update" group.
                                If CL_GUID = oneclause(0) Then
                                    If CL_No <> oneclause(1) Then
                                        clausestoBeUpdated.Add(CL_GUID)
                                        ' A clause moved from number 3 to 7 in section F10 is
                                        ' queued with the new key "F10_4.7".
                                        clausestoBeUpdated.Add(oneLine(1) & oneLine(2) & "_4." & oneclause(1))
                                        clausestoBeUpdated.Add("")
                                        clausestoBeUpdated.Add("Clause")
                                        clausestoBeUpdated.Add("Update")
                                        Return True


                                    ElseIf CL_Text <> oneclause(2) Then
                                        'This is the bool that will stop the kn to be reloaded down the method in updateWS
                                        reloadKNFile = True
                                        Return True

                                    Else

                                        Return True

                                    End If

                                End If
                            Next
                        End If

                    Next
                Next 'nWorkSection
            Next  'nSpecWorkSections
        Next

        ' False means the clause GUID is in no work section of the new export, which makes
        ' compareExportedXMLS queue a removal.
        Return False

    End Function
    ''' <summary>
    ''' Returns True when any work section in the new export has this GUID as its first child
    ''' element. Exit For limits each section to that first element.
    ''' </summary>
    Private Function doesWSStillExit(ByVal WS_GUID As String) As Boolean
        Dim sDoc As New Xml.XmlDocument
        sDoc.Load(Path.GetDirectoryName(docKNPathLoc) & "\calnonorSpecexport.xml")

        Dim ndWSList As Xml.XmlNodeList = sDoc.SelectNodes("SpecDataResponse/SpecData/Specification/WorkSections")
        For Each nWSXML As Xml.XmlNode In ndWSList
            For Each nWorkSection As Xml.XmlNode In nWSXML.ChildNodes

                For Each NewXMLElemnt As Xml.XmlElement In nWorkSection.ChildNodes
                    If WS_GUID = NewXMLElemnt.InnerText Then
                        Return True
                    End If
                    Exit For
                Next

            Next
        Next


        Return False
    End Function
    Private Sub Page_Loaded_1(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' Loaded is raised again each time the pane is shown, so the handlers are removed before
        ' they are added and each stays attached once.
        RemoveHandler formapp.ViewActivated, New EventHandler(Of Autodesk.Revit.UI.Events.ViewActivatedEventArgs)(AddressOf Application_ViewActivated)
        RemoveHandler AppDomain.CurrentDomain.UnhandledException, AddressOf CurrentDomainOnUnhandledException
        AddHandler formapp.ViewActivated, New EventHandler(Of Autodesk.Revit.UI.Events.ViewActivatedEventArgs)(AddressOf Application_ViewActivated)
        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf CurrentDomainOnUnhandledException
        ' Exceptions from the first refresh are ignored here, and the pane simply stays as it is.
        Try

            refreshKBPallette()
            allKNLines = getallKNLines()

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' The sync button. It saves the user keynotes, runs refreshSpecDoc, which truncates the file,
    ''' and then appends the saved keynotes again.
    ''' </summary>
    Private Sub btn_ProDocName_Copy_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btn_ProDocName_Copy.Click
        Try
            ' The settings dialog opens when either credential is empty, and the sync continues
            ' after it closes whatever was entered.
            If (My.Settings.sUserName = "" Or My.Settings.sPassword = "") Then
                Dim sett As New frm_settings
                sett.ShowDialog()
            End If
            ' This must run before refreshSpecDoc, because that call truncates the keynote file
            ' these lines are read from.
            getExistingCustKN()
            ' The stored project GUID is used if it can be read. Otherwise the sync runs with
            ' failedGUID.
            Dim prguid As String = readPI()
            If prguid Is Nothing Then
                refreshSpecDoc(failedGUID, False)
            Else
                refreshSpecDoc(prguid, False)
            End If

            ' Each kept line is written back with its description passed through txtFormater. A
            ' sync that did not rewrite the file, such as a failed connector run, leaves the marker
            ' and the kept lines in it, so they are written back only when the marker is gone.
            If customClausesToBeKept.Count > 0 AndAlso Not getallKNLines().Contains("#User Specific Keynotes") Then
                Dim sWriter As StreamWriter = New StreamWriter(docKNPathLoc, True) 'APPEND TEXT
                sWriter.WriteLine("#User Specific Keynotes")
                sWriter.Close()
                'check orignal file for user keynotes

                'get all open user clauses still open

                For Each keynote As String In customClausesToBeKept
                    ' Each kept line opens and closes its own append writer.
                    Dim sWriteCustomKN As StreamWriter = New StreamWriter(docKNPathLoc, True)
                    Dim col() As String = Split(keynote, vbTab, -1, CompareMethod.Binary)
                    Dim keyNoteStr, keyNoteDescript, KN_GUID As String

                    keyNoteStr = col(0)
                    keyNoteDescript = Nothing
                    KN_GUID = Nothing

                    If col.Count > 1 Then
                        keyNoteDescript = txtFormater(col(1))
                        If col.Count > 2 Then KN_GUID = col(2)
                    End If
                    ' need to check for level of keynote by

                    If keyNoteDescript = "" Then

                        Dim ktag As New TreeViewItem
                        ktag.Header = txtFormater(keyNoteStr)
                        Dim clauseInfo As List(Of String) = New List(Of String)
                        clauseInfo.Add(keyNoteStr)
                        clauseInfo.Add(keyNoteDescript)
                        clauseInfo.Add(KN_GUID)
                        ktag.Tag = clauseInfo
                        AddHandler ktag.Expanded, AddressOf cKNExpanded_click
                        AddHandler ktag.PreviewMouseLeftButtonDown, AddressOf clauseUserNodeMouseDown
                        UserKNNode.Items.Add(ktag)
                        ktag.Items.Add(dummyTag)

                    End If
                    ' Only the description column is replaced. "B10<tab>Walls<tab>B" is written
                    ' back with txtFormater's result in place of "Walls" and the other columns
                    ' unchanged.
                    If col.Count > 1 Then col(1) = keyNoteDescript
                    sWriteCustomKN.WriteLine(Join(col, vbTab))
                    sWriteCustomKN.Close()

                Next


            End If


            showKNOutOfDateDialog()
            allKNLines = getallKNLines()
        Catch ex As Exception
            shared_Error.errorReport(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Work the timers cannot do off the UI thread happens here, when the pointer enters the tree:
    ''' showing the out-of-date dialog, a first load, and filling in the document name.
    ''' </summary>
    Private Sub TView_MouseEnter(ByVal sender As Object, ByVal e As Input.MouseEventArgs) Handles TView.MouseEnter

        If SharedVars.notificationDiaShowing = False Then
            If SharedVars.KNFileOutOfDate = True Then
                showKNOutOfDateDialog()
                allKNLines = getallKNLines()

            End If
        End If

        ' An empty path label means the pane was never filled, so a first refresh is tried and any
        ' errors are ignored.
        If lbl_1.Content = "" Then
            Try
                refreshKBPallette()
                allKNLines = getallKNLines()
            Catch ex As Exception

            End Try
        End If

        ' The placeholder written by refreshKBPallette is replaced once with the document name
        ' from project information.
        If lbl_2.Content IsNot Nothing AndAlso lbl_2.Content.ToString.StartsWith("MS Doc: Not Reporting Yet.") Then
            Dim ss As String = readPIDocName()
            lbl_2.Content = "MS Doc: " & ss
        End If

    End Sub

    ''' <summary>
    ''' customClausesToBeKept is cleared first and at each marker, so it ends up holding only the
    ''' lines after the last one, or none.
    ''' </summary>
    Private Sub getExistingCustKN()
        customClausesToBeKept.Clear()

        ' With no path, the list stays empty and nothing is written back after a sync.
        If docKNPathLoc <> "" Then
            Dim boolRead As Boolean = False
            Dim sReader As New StreamReader(docKNPathLoc)
            Dim oneLine As String = sReader.ReadLine
            While Not (oneLine Is Nothing)
                ' The test comes before the marker check, so the marker line itself is never kept.
                If boolRead = True Then
                    customClausesToBeKept.Add(oneLine)
                End If
                If oneLine = "#User Specific Keynotes" Then
                    boolRead = True
                    customClausesToBeKept.Clear()
                End If

                oneLine = sReader.ReadLine

            End While
            sReader.Close()
        End If
    End Sub

    ''' <summary>
    ''' Search button. In Dortedex mode it filters the master branch in place and lists matching
    ''' user-section lines. Otherwise it lists matching lines from the whole file.
    ''' </summary>
    Private Sub Image_MouseDown_1(ByVal sender As Object, ByVal e As Input.MouseButtonEventArgs)
        If txtbx_search.Text <> "" Then
            If txtbx_search.Text <> "Search..." Then
                tmpTreeView = TView
                Try
                    ' allKNLines is narrowed to the user section only for searchUsernode and then
                    ' reset to the whole file, because later expansions need every line.
                    If Dortedex = True Then


                        searchMSKN(masterKNNode, txtbx_search.Text)
                        masterKNNode.ExpandSubtree()

                        allKNLines = getallCustomKNLines()


                        ' searchUsernode clears UserKNNode again, so the placeholder item that
                        ' searchMSKN added is replaced by the results.
                        searchUsernode()
                        allKNLines = getallKNLines()
                        UserKNNode.ExpandSubtree()
                    Else
                        allKNLines = getallKNLines()


                        searchUsernode()
                        UserKNNode.ExpandSubtree()
                    End If
                Catch ex As Exception
                    shared_Error.errorReport(ex)
                End Try
            End If
        End If


    End Sub
    ''' <summary>
    ''' Matching ignores case. A matching node makes its parent visible, and a non-matching node is
    ''' collapsed. The search recurses into all children, so when section "F10 - Walls" does not
    ''' match "brick" but its clause "4.2 Brick" does, F10 is made visible again.
    ''' </summary>
    Private Sub searchMSKN(ByVal n As TreeViewItem, ByVal searchStr As String)
        For Each c As TreeViewItem In n.Items
            Dim s As String = c.Header
            s = s.ToLower
            If s.Contains(searchStr.ToLower) Then
                Dim p As TreeViewItem = c.Parent
                p.Visibility = Windows.Visibility.Visible
            Else
                c.Visibility = Windows.Visibility.Collapsed
            End If
            If c.HasItems = True Then
                searchMSKN(c, searchStr)
            End If
        Next

        ' This runs on every recursive call, and each run clears UserKNNode first, so the user
        ' root ends with a single placeholder item.
        UserKNNode.items.clear()

        Dim tvi = New TreeViewItem()
        tvi.Header = "Search not available for user keynotes yet!"
        UserKNNode.items.add(tvi)


    End Sub

    ''' <summary>
    ''' Clearing the search resets the box text and rebuilds the whole tree, which undoes the
    ''' visibility changes made by searchMSKN.
    ''' </summary>
    Private Sub Image_MouseDown_2(ByVal sender As Object, ByVal e As Input.MouseButtonEventArgs)
        txtbx_search.Text = "Search..."
        refreshKBPallette()
    End Sub


    Private Sub txtbx_search_PreviewMouseDown(ByVal sender As Object, ByVal e As Input.MouseButtonEventArgs) Handles txtbx_search.PreviewMouseDown
        ' The hint text is removed on the first press, so a search never runs for "Search...",
        ' which Image_MouseDown_1 also skips.
        If txtbx_search.Text = "Search..." Then
            txtbx_search.Text = ""
        End If

    End Sub
    ''' <summary>
    ''' Enter runs the same search steps as Image_MouseDown_1, without the checks for empty or hint
    ''' text.
    ''' </summary>
    Private Sub txtbx_search_PreviewKeyDown(ByVal sender As Object, ByVal e As Input.KeyEventArgs) Handles txtbx_search.PreviewKeyDown
        If e.Key = Input.Key.Enter Then
            If Dortedex = True Then


                searchMSKN(masterKNNode, txtbx_search.Text)
                masterKNNode.ExpandSubtree()

                allKNLines = getallCustomKNLines()


                searchUsernode()
                allKNLines = getallKNLines()
                UserKNNode.ExpandSubtree()
            Else
                allKNLines = getallKNLines()


                searchUsernode()
                UserKNNode.ExpandSubtree()
            End If
        End If

    End Sub
    ''' <summary>
    ''' Replaces the user root's children with a flat list of every cached line containing the
    ''' search text, ignoring case.
    ''' </summary>
    Private Sub searchUsernode()
        UserKNNode.items.clear()

        For Each line As String In allKNLines
            If line.ToLower.Contains(txtbx_search.Text.ToLower) Then
                Dim col() As String = Split(line, vbTab, -1, CompareMethod.Binary)
                Dim subnode As New TreeViewItem
                ' A matching line with fewer than three columns, such as a "#" marker, throws at
                ' col(1) or col(2) before Add, so it is skipped. "B10<tab>Walls<tab>B" is listed
                ' for "wall".
                Try
                    subnode.Header = col(0) & " " & col(1)
                    Dim clauseInfo As List(Of String) = New List(Of String)
                    clauseInfo.Add(col(0))
                    clauseInfo.Add(col(1))
                    clauseInfo.Add(col(2))
                    subnode.Tag = clauseInfo
                    ' Results can be dragged but have no expand handler, placeholder or context
                    ' menu.
                    AddHandler subnode.PreviewMouseLeftButtonDown, AddressOf clauseUserNodeMouseDown
                    UserKNNode.Items.Add(subnode)
                Catch ex As Exception

                End Try

            End If
        Next
    End Sub
    Private Sub addUserKnRMCMenu()

    End Sub

    ''' <summary>
    ''' Each user node gets its own menu. Add and Remove act on TView.SelectedItem, which
    ''' TView_ContextMenuOpening sets to the right-clicked node.
    ''' </summary>
    Private Function BuildMenu() As ContextMenu
        Dim cms As New ContextMenu()
        Dim mi = New MenuItem()
        Dim mi2 = New MenuItem
        Dim miEditKN = New MenuItem()
        mi.Header = "Add Keynote"
        AddHandler mi.Click, AddressOf addKN_Click

        mi2.Header = "Remove Keynote"
        AddHandler mi2.Click, AddressOf removeKN_Click

        miEditKN.Header = "Edit Keynote"

        cms.Items.Add(mi)
        cms.Items.Add(mi2)
        cms.Items.Add(miEditKN)
        Return cms
    End Function

    Private Sub TView_ContextMenuOpening(ByVal sender As Object, ByVal e As ContextMenuEventArgs) Handles TView.ContextMenuOpening
        Try


            Dim sourceObject As DependencyObject = TryCast(e.OriginalSource, DependencyObject)

            ' The press lands on an inner visual such as the header text, so the visual tree is
            ' walked up to the TreeViewItem that contains it.
            Dim tvi As TreeViewItem = TryCast(GetDependencyObjectFromVisualTree(sourceObject, GetType(TreeViewItem)), TreeViewItem)
            ' Selecting the item is what lets addKN_Click and removeKN_Click find it through
            ' TView.SelectedItem.
            tvi.IsSelected = True
            Dim rootNode = FindRootNode(tvi)

            ' Setting Handled stops the menu from opening, so master keynotes never show a menu.
            If rootNode.Header = "MasterKeyver2 Keynotes" Then
                e.Handled = True
            ElseIf tvi.Header = "User Keynotes" Then
                If rootNode.HasItems Then
                    e.Handled = True
                End If
            End If
        Catch ex As Exception
            shared_Error.errorReport(ex)

        End Try

    End Sub

    ''' <summary>
    ''' Returns startObject or its nearest visual ancestor of targetType, or Nothing when the top of
    ''' the visual tree is reached without a match.
    ''' </summary>
    Private Shared Function GetDependencyObjectFromVisualTree(ByVal startObject As DependencyObject, ByVal targetType As Type) As DependencyObject
        ' Walk the visual tree to get the parent(ItemsControl) 
        ' of this control

        Dim parent As DependencyObject = startObject

        While parent IsNot Nothing

            If targetType.IsInstanceOfType(parent) Then

                Exit While

            End If
            parent = VisualTreeHelper.GetParent(parent)

        End While

        Return parent

    End Function
    ''' <summary>
    ''' Returns every line of the keynote file, markers and remarks included. The list is empty when
    ''' there is no path or no file. The local list hides the field of the same name, and callers
    ''' assign the result to the field.
    ''' </summary>
    Private Function getallKNLines() As List(Of String)
        Dim allKNLines As New List(Of String)
        If docKNPathLoc = "" OrElse Not File.Exists(docKNPathLoc) Then
            Return allKNLines
        End If
        Dim oneLine As String
        Dim sReader As New StreamReader(docKNPathLoc)
        oneLine = sReader.ReadLine
        While Not (oneLine Is Nothing)

            allKNLines.Add(oneLine)
            oneLine = sReader.ReadLine

        End While
        sReader.Close()
        Return allKNLines
    End Function
    ''' <summary>
    ''' Returns the lines after the first "#User Specific Keynotes" marker, or none if the file has
    ''' no marker or there is no file.
    ''' </summary>
    Private Function getallCustomKNLines() As List(Of String)
        Dim allKNLines As New List(Of String)
        If docKNPathLoc = "" OrElse Not File.Exists(docKNPathLoc) Then
            Return allKNLines
        End If
        Dim oneLine As String
        Dim sReader As New StreamReader(docKNPathLoc)
        oneLine = sReader.ReadLine
        Dim boolRead As Boolean = False

        While Not (oneLine Is Nothing)
            If boolRead = True Then
                allKNLines.Add(oneLine)
            End If

            ' The test comes after the add, so the marker line is excluded. Reading stays on from
            ' the first marker, unlike getExistingCustKN, which restarts at each one.
            If oneLine = "#User Specific Keynotes" Then
                boolRead = True
            End If

            oneLine = sReader.ReadLine
        End While
        sReader.Close()
        Return allKNLines
    End Function
    ''' <summary>
    ''' Objects thrown that are not Exception are ignored. For the rest, the message and stack trace
    ''' are shown in a Revit TaskDialog. Handling this event does not stop the runtime from ending
    ''' the process.
    ''' </summary>
    Private Sub CurrentDomainOnUnhandledException(ByVal sender As Object, ByVal e As UnhandledExceptionEventArgs)
        Dim ex = TryCast(e.ExceptionObject, Exception)
        If ex Is Nothing Then Return

        TaskDialog.Show("exception", String.Format("{0}" & vbLf & "{1}", ex.Message, ex.StackTrace))
    End Sub
End Class
