' Connects Revit application events to this keynote form and keeps its data in step with whichever
' project document is active. On load it subscribes to synchronise-with-central, dockable-frame
' focus and view-activation events, creates the external events, adds the change-report columns
' and starts the refresh timer. When a view from a different project becomes active, the stored
' project GUIDs of the two documents are compared. Keynote data is then taken from the
' per-instance temp cache or downloaded, and the keynote table reload is started on a background
' worker. Other helpers read the keynote file and GUIDs, check exported sub-clause numbering into
' clausestoBeUpdated and updateReportDT, and search or collect tree nodes.
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.ExtensibleStorage
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.UI.Events
Imports System.IO
Imports Autodesk.Revit.DB.Architecture
Imports Autodesk.Revit.UI.Selection
Imports Autodesk.Internal.InfoCenter

Partial Public Class frm_mewMainUI
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Left with no action, so expanding or collapsing this panel changes nothing.
    ''' </summary>
    Private Sub ExpandablePanel4_ExpandedChanged(ByVal sender As Object, ByVal e As DevComponents.DotNetBar.ExpandedChangeEventArgs)
        Return

    End Sub

    Private Sub ExpandablePanel5_ExpandedChanged(ByVal sender As Object, ByVal e As DevComponents.DotNetBar.ExpandedChangeEventArgs)
        Return
    End Sub

    Private Sub ExpandablePanel6_ExpandedChanged(ByVal sender As Object, ByVal e As DevComponents.DotNetBar.ExpandedChangeEventArgs)
        Return
    End Sub

    ''' <summary>
    ''' Runs after a synchronise with central finishes: it records the reload as successful,
    ''' refreshes the back colour and reruns the tab 2 refresh with both flags set to True.
    ''' </summary>
    Public Function Application_DocumentSyncedWithCentral(sender As Object, args As Autodesk.Revit.DB.Events.DocumentSynchronizedWithCentralEventArgs)
        wasReloadSucessfull = True
        setBackColour()
        tab2Click(True, True)
    End Function

    Public Function Application_DocumentSyncingWithCentral(sender As Object, args As Autodesk.Revit.DB.Events.DocumentSynchronizingWithCentralEventArgs)
        ' Passing True makes the options relinquish all element and workset ownership, and
        ' checked-out elements are also set, so the user keeps no ownership after the synchronise.
        Dim relinquishOp As RelinquishOptions = New RelinquishOptions(True)
        relinquishOp.CheckedOutElements = True
        args.Options.SetRelinquishOptions(relinquishOp)
    End Function

    Private Sub frm_mewMainUI_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load
        Try
            ' These two handlers are attached to the controlled application, so they fire for
            ' synchronise events on any document, not only the one the form is showing.
            AddHandler sharedUIApp.ControlledApplication.DocumentSynchronizingWithCentral, AddressOf Application_DocumentSyncingWithCentral

            AddHandler sharedUIApp.ControlledApplication.DocumentSynchronizedWithCentral, AddressOf Application_DocumentSyncedWithCentral

            Bar1.UseHook = True
            ' Revit API work can only run inside an external event's handler, so both handlers are
            ' wrapped in ExternalEvent objects here, while the form loads, before anything raises
            ' them.
            handler = New ExtEvent()
            ExEvent = ExternalEvent.Create(handler)
            handlerPlaceKeynote = New ExtEventPlaceKeynote()
            ExEventPlaceKeynote = ExternalEvent.Create(handlerPlaceKeynote)

            sharedFrm = Me
            AddHandler sharedUIApp.DockableFrameFocusChanged, AddressOf Application_DockableDiaChanged
            AddHandler sharedUIApp.ViewActivated, AddressOf Application_ViewActivated

            ' The column order must match the index-based writes in doesSubClauseStillExit, where
            ' Item(0) to Item(5) fill these six columns in this order.
            updateReportDT.Columns.Add("Change Type")
            updateReportDT.Columns.Add("Keynote Type")
            updateReportDT.Columns.Add("Old Keynote Value")
            updateReportDT.Columns.Add("Old Keynote Text")
            updateReportDT.Columns.Add("New Keynote Value")
            updateReportDT.Columns.Add("New Keynote Text")

            ' The setting is in seconds and the timer expects milliseconds, so a setting of 5
            ' gives 5000. Stopping first makes the new interval count from now.
            Timer_RefreshCheck.Stop()
            Timer_RefreshCheck.Interval = My.Settings.iRefreshFocus4 * 1000
            Timer_RefreshCheck.Start()
        Catch ex As Exception
            errorReport(ex)
        End Try


    End Sub

    Public Sub Application_DockableDiaChanged(sender As Object, args As DockableFrameFocusChangedEventArgs)

        ' The form is resized to the stored WPF size on every focus change, gained or lost.
        Me.Width = WPFWidth
        Me.Height = WPFHeight

        Try

            If args.FocusGained = True Then

                If SuperTabControl1.SelectedTab.Name = "SuperTabItem2" Then
                    ' RunWorkerAsync throws when the worker is still running, so the check skips a
                    ' start rather than queuing a second run.
                    If BackgroundWorker2.IsBusy <> True Then
                        ' Start the asynchronous operation.
                        BackgroundWorker2.RunWorkerAsync()
                    End If
                End If

                ' While the pane has focus the timer uses the focused refresh setting, and once
                ' focus is lost it switches to the out-of-focus setting. Both are converted from
                ' seconds to milliseconds.
                Timer_RefreshCheck.Stop()
                Timer_RefreshCheck.Interval = My.Settings.iRefreshFocus4 * 1000
                Timer_RefreshCheck.Start()


            Else


                Timer_RefreshCheck.Stop()
                Timer_RefreshCheck.Interval = My.Settings.iRefreshOutFocus4 * 1000
                Timer_RefreshCheck.Start()

            End If

        Catch ex As Exception
            errorReport(ex)
            ' A failure here also clears frm_Ini, as well as reporting the error.
            frm_Ini = False


        End Try


    End Sub

    ''' <summary>
    ''' Compares the project GUIDs stored in the document of the previously active view and the document of the newly activated view.
    ''' </summary>
    Private Function CheckDocGUIDS(args As Autodesk.Revit.UI.Events.ViewActivatedEventArgs) As Boolean

        ' Returns True only when both documents give the same GUID string. In VB, two documents
        ' with no GUID compare equal. Any exception also returns False, so the caller then treats
        ' the activation as a project change.
        Try
            Dim projectGUID As String

            Dim PrevActiveDoc As Document = args.PreviousActiveView.Document
            Dim CurrentActiveDoc As Document = args.CurrentActiveView.Document

            Dim prevProjectGUID As String = readPGUIDDataFromNamedDoc(PrevActiveDoc)
            projectGUID = readPGUIDDataFromNamedDoc(CurrentActiveDoc)
            If prevProjectGUID <> projectGUID Then
                Return False
            End If

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reacts to view changes by reloading keynote data only when the newly active document belongs
    ''' to a different project than the previous one.
    ''' </summary>
    Public Sub Application_ViewActivated(sender As Object, args As Autodesk.Revit.UI.Events.ViewActivatedEventArgs)
        Try

            ' Errors from this early-exit check are swallowed, so a failing check lets processing
            ' continue instead of stopping the handler.
            Try

                If args.Document.IsFamilyDocument = True Then
                    Exit Sub
                End If

                ' PrevActiveDocName holds the last path handled here. Switching views inside the
                ' same saved document exits at once, but an empty stored name never matches.
                If PrevActiveDocName <> "" Then
                    If PrevActiveDocName = args.CurrentActiveView.Document.PathName Then
                        Exit Sub
                    End If
                End If
            Catch ex As Exception

            End Try


            Dim ActiveDocNamePath As String = ""
            Dim prevDocNamePath As String = ""

            Try
                ActiveDocNamePath = args.CurrentActiveView.Document.PathName
                ' The stored name is updated only when reading the path succeeds. An exception
                ' maps the active path to "New Doc" and leaves the previous value in place.
                PrevActiveDocName = ActiveDocNamePath
            Catch ex As Exception
                ActiveDocNamePath = "New Doc"
            End Try

            Try
                prevDocNamePath = args.PreviousActiveView.Document.PathName
            Catch ex As Exception

            End Try
            ' An unsaved document has an empty PathName, so it is labelled "New Doc" for the
            ' comparison below.
            If ActiveDocNamePath = "" Then
                ActiveDocNamePath = "New Doc"
            End If
            ' The reload runs only when both the file paths and the stored project GUIDs of the
            ' two documents differ.
            If prevDocNamePath <> ActiveDocNamePath Then
                If CheckDocGUIDS(args) = False Then

                    ' formdoc is switched to the newly active document before any project data is
                    ' read.
                    formdoc = args.CurrentActiveView.Document


                    Dim projectName As String = ""
                    Dim projectGUID As String = readPGUIDData(projectName)

                    ' A project with a stored GUID loads keynote data and opens tab 2; a project
                    ' without one clears that state and opens tab 1.
                    If projectGUID IsNot Nothing Then

                        LabelX1.Text = projectName

                        ' Cache files sit in a per-Revit-instance folder under the user's temp
                        ' directory, named by project GUID.
                        Dim tempFldpath As String = My.Computer.FileSystem.SpecialDirectories.Temp + "\masterKey\" + RevitInstanceGUID.Replace(" ", "*")

                        If System.IO.File.Exists(tempFldpath + "\full_" + projectGUID + ".xml") Then
                            ' When the cached full file already exists, the DateUpdated value from
                            ' the update-check file seeds both the server and local timestamps, so
                            ' the two start out equal.
                            Dim xmlStateDoc_1 As XElement = XElement.Load(tempFldpath + "\updatedCheck-" + projectGUID + ".xml")
                            mk_ServerSideDataUpdated = xmlStateDoc_1.Element("DateUpdated").Value
                            mk_LocalSideDataUpdated = xmlStateDoc_1.Element("DateUpdated").Value
                            kn_NextGenDoc = get_KN_NextGenDoc(projectGUID)

                        Else

                            Dim smallDownloadFlag As Boolean
                            ' The full download runs first, and the small download only if it
                            ' succeeds. The timestamps and keynote document are loaded only when
                            ' both succeed, so a failed download leaves them unchanged.
                            If downloadNextGenProjectKN(projectGUID) = True Then
                                If downloadNextGenProjectKNSmall(projectGUID, smallDownloadFlag) Then
                                    Dim xmlStateDoc_1 As XElement = XElement.Load(tempFldpath + "\updatedCheck-" + projectGUID + ".xml")
                                    mk_ServerSideDataUpdated = xmlStateDoc_1.Element("DateUpdated").Value
                                    mk_LocalSideDataUpdated = xmlStateDoc_1.Element("DateUpdated").Value
                                    kn_NextGenDoc = get_KN_NextGenDoc(projectGUID)


                                End If
                            End If
                        End If


                        ' The linked-models button is shown only for workshared documents, in both
                        ' branches.
                        If args.Document.IsWorkshared <> True Then
                            Btn_Linked.Visible = False
                        Else
                            Btn_Linked.Visible = True
                        End If


                        ' The table reload starts in the background, then tab 2 is selected and
                        ' refreshed with both flags False.
                        reloadrevitKNTable()

                        SuperTabControl1.SelectedTab = SuperTabItem2
                        tab2Click(False, False)
                    Else
                        ' With no project GUID, both timestamps are emptied and the keynote
                        ' document is cleared so no data from the previous project stays shown.
                        mk_ServerSideDataUpdated = ""
                        mk_LocalSideDataUpdated = ""
                        kn_NextGenDoc.Clear()
                        SuperTabControl1.SelectedTab = SuperTabItem1
                        tab1Click()

                        If args.Document.IsWorkshared <> True Then

                            Btn_Linked.Visible = False
                        Else

                            Btn_Linked.Visible = True
                        End If


                    End If


                End If


            End If

        Catch ex As Exception
            errorReport(ex)
        End Try
    End Sub

    Private Sub reloadrevitKNTable()
        ' BGWType is set to 2 even when the worker is busy and the start is skipped.
        BGWType = 2
        If BackgroundWorker1.IsBusy <> True Then
            ' Start the asynchronous operation.
            BackgroundWorker1.RunWorkerAsync()

        Else



        End If
    End Sub

    ''' <summary>
    ''' Collects every line that follows the "#User Specific Keynotes" marker in the keynote file
    ''' into customClausesToBeKept.
    ''' </summary>
    Private Sub getExistingCustKN()
        Try

            ' When the keynote file is missing, or the existence check throws, the backup path is
            ' used instead.
            If System.IO.File.Exists(docKNPathLoc) = False Then
                docKNPathLoc = bakKNPath
            End If
        Catch ex As Exception
            docKNPathLoc = bakKNPath
        End Try

        ' With an empty path nothing is read, and customClausesToBeKept keeps whatever it already
        ' held.
        If docKNPathLoc <> "" Then

            Dim ReadUserText As Boolean = False


            Dim knReader As StreamReader = New StreamReader(docKNPathLoc)
            Dim knLine As String = knReader.ReadLine()
            While (knLine IsNot Nothing)

                ' The add check comes before the marker test, so the marker line itself is never
                ' stored. A repeated marker clears the list, so only lines after the last marker
                ' are kept.
                If ReadUserText Then
                    customClausesToBeKept.Add(knLine)
                End If

                If knLine = "#User Specific Keynotes" Then
                    ReadUserText = True
                    customClausesToBeKept.Clear()
                End If

                knLine = knReader.ReadLine()

            End While

            knReader.Close()
        End If
    End Sub
    ''' <summary>
    ''' Reads the WS_GUID string field from the extensible-storage entity on the active document's
    ''' ProjectInformation, using the schema from createPDataSchema. Any error returns Nothing.
    ''' </summary>
    Public Function readPIGUID() As String

        Try


            Dim pInfo As ProjectInfo = formapp.ActiveUIDocument.Document.ProjectInformation
            Dim pSchema As Schema = createPDataSchema()


            Dim pEntity As Entity = pInfo.GetEntity(pSchema)
            Dim PIGuid As String = pEntity.Get(Of String)(pSchema.GetField("WS_GUID"))

            Return PIGuid

        Catch ex As Exception
            Return Nothing
        End Try

    End Function


    ''' <summary>
    ''' Scans the keynote file for the first line starting with the "#DortedexGUID = " prefix and
    ''' returns the rest of that line, so "#DortedexGUID = abc" gives "abc". Without such a line, or
    ''' on an error, the result is Nothing.
    ''' </summary>
    Public Function readPIGUIDStr() As String
        Try

            Dim line As String
            Dim PIGuid As String = Nothing

            Using reader As StreamReader = New StreamReader(docKNPathLoc)
                line = reader.ReadLine()

                While (line IsNot Nothing)

                    If line.StartsWith("#DortedexGUID = ") Then

                        PIGuid = line.Replace("#DortedexGUID = ", "")
                        Return pIGUID

                    End If

                    line = reader.ReadLine()

                End While
            End Using

        Catch ex As Exception
            Return Nothing
        End Try


    End Function
    Private Sub Node9_NodeDoubleClick(sender As Object, e As EventArgs)

    End Sub

    Private Sub Node9_NodeMouseDown(sender As Object, e As System.Windows.Forms.MouseEventArgs)

    End Sub

    ''' <summary>
    ''' Builds a new bold 10-point Arial style with square corners on every call, returned through
    ''' the function name.
    ''' </summary>
    Private Function nodeStyleBold() As DevComponents.DotNetBar.ElementStyle
        nodeStyleBold = New DevComponents.DotNetBar.ElementStyle()
        nodeStyleBold.Class = ""
        nodeStyleBold.CornerType = DevComponents.DotNetBar.eCornerType.Square
        nodeStyleBold.Name = "ElementStyleRoot"
        Dim fontN As System.Drawing.Font = New System.Drawing.Font("Arial", 10.0!, System.Drawing.FontStyle.Bold)
        nodeStyleBold.Font = fontN
    End Function

    Private Sub ExpandablePanel1_MouseEnter(sender As Object, e As EventArgs)

    End Sub

    Private Sub AdvTree_KNTree_BeforeExpand(sender As Object, e As DevComponents.AdvTree.AdvTreeNodeCancelEventArgs)

        Dim selNodeExpand As DevComponents.AdvTree.Node = e.Node
        ' Every child of the node about to expand is removed, including children added with
        ' dummyTag in addKNOLD.
        selNodeExpand.Nodes.Clear()
    End Sub

    ''' <summary>
    ''' Asks frm_addKN for a new keynote, adds it to the tree under the level chosen by its type,
    ''' and appends it to the keynote file.
    ''' </summary>
    Private Sub addKNOLD()
        Try
            Dim selNodeAddKN As DevComponents.AdvTree.Node = AdvTree_KNTree.SelectedNode
            Dim selNodeAddKNParent As DevComponents.AdvTree.Node = selNodeAddKN.Parent
            Dim frmNew As New frm_addKN
            Dim newKNReturn As String = frmNew.addKN(allKNLines)

            If Not newKNReturn Is Nothing Then
                ' The returned string has the form description*value*type, so "Brick*F10*2" gives
                ' description "Brick", value "F10" and type "2".
                Dim newKNArray() As String = Split(newKNReturn, "*")
                Dim clDescription As String = newKNArray(0)
                Dim clValue As String = newKNArray(1)
                Dim clType As String = newKNArray(2)

                ' Type "1" places the keynote under the selected node's grandparent and type "2"
                ' under the selected node; any other type leaves it under the selected node's
                ' parent, as a sibling.
                If clType = "1" Then
                    selNodeAddKNParent = selNodeAddKNParent.Parent
                Else
                    If clType = "2" Then
                        selNodeAddKNParent = selNodeAddKN
                    End If
                End If

                Dim NewClauseToAdd As New DevComponents.AdvTree.Node
                NewClauseToAdd.Text = clDescription + " " + clValue
                NewClauseToAdd.Name = "custom"
                Dim newTagKN As New List(Of String)
                newTagKN.Add(clDescription)
                newTagKN.Add(clValue)
                ' The tag keeps the description, the value and the first tag item of the new
                ' parent, which is also written to the file below.
                newTagKN.Add(selNodeAddKNParent.Tag(0))
                NewClauseToAdd.Tag = newTagKN ' Add Parent Level
                AddHandler NewClauseToAdd.NodeClick, AddressOf kn_Click
                selNodeAddKNParent.Nodes.Add(NewClauseToAdd)

                NewClauseToAdd.Nodes.Add(dummyTag())
                orderSubNodes(selNodeAddKNParent)

                ' The file is opened in append mode, so the keynote is added as a new
                ' tab-separated line at the end.
                Dim sWriter As StreamWriter = New StreamWriter(docKNPathLoc, True)
                sWriter.WriteLine(clDescription + vbTab + clValue + vbTab + selNodeAddKNParent.Tag(0))
                sWriter.Close()
                showKNOutOfDateDialog()

            End If
        Catch ex As Exception
            errorReport(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Depth-first, it adds the Name of every descendant of pNode, but not pNode itself, to
    ''' listToDelete, each parent before its children.
    ''' </summary>
    Private Sub getTVItoDelete(ByVal pNode As DevComponents.AdvTree.Node)
        For Each subNode As DevComponents.AdvTree.Node In pNode.Nodes
            listToDelete.Add(subNode.Name)
            If subNode.HasChildNodes = True Then
                getTVItoDelete(subNode)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Looks up the sub-clause CL_GUID in the exported specification XML. It returns True when the
    ''' GUID is found and False when it is absent or the lookup fails. If the numbering has changed,
    ''' an update entry is also queued.
    ''' </summary>
    Private Function doesSubClauseStillExit(CL_GUID As String, CL_No As String, CL_Text As String, leftString As String, subclause As Boolean, kParent As String) As Boolean
        Dim tempFldpath As String = My.Computer.FileSystem.SpecialDirectories.Temp + "\masterKey\" + RevitInstanceGUID.Replace(" ", "*")
        ' The folder is built with spaces replaced by "*", and the replacement is reversed here to
        ' get the real folder path.
        tempFldpath = tempFldpath.Replace("*", " ")

        Dim subclauseDoc As New System.Xml.XmlDocument
        subclauseDoc.Load(tempFldpath + "\calnonorSpecexport.xml")
        Dim workSectionCLS As System.Xml.XmlNodeList

        workSectionCLS = subclauseDoc.SelectNodes("SpecDataResponse/SpecData/Specification/WorkSections")

        For Each node As System.Xml.XmlNode In workSectionCLS
            For Each workSectionNode As System.Xml.XmlNode In node.ChildNodes
                For Each workSectionElement As System.Xml.XmlElement In workSectionNode.ChildNodes
                    For Each availableSub As System.Xml.XmlNode In workSectionNode.ChildNodes

                        ' pickList holds the inner text of each child of the current work section.
                        ' Items 1 and 2 form the start of the expected keynote number.
                        Dim pickList As New List(Of String)

                        For Each SesubClauses As System.Xml.XmlElement In workSectionNode.ChildNodes
                            pickList.Add(SesubClauses.InnerText)
                        Next


                        If availableSub.Name = "Clauses" Then

                            For Each clausstage As System.Xml.XmlNode In availableSub.ChildNodes

                                Try
                                    Dim clauseKS As System.Xml.XmlNode = Nothing
                                    Dim clauseGUID As String = Nothing

                                    Dim clauses As New List(Of String)


                                    For Each bits As System.Xml.XmlElement In clausstage.ChildNodes
                                        clauses.Add(bits.InnerText)
                                        clauseKS = bits
                                    Next

                                    ' Only clause entries with exactly four child elements are
                                    ' checked. The last child, held in clauseKS, contains the
                                    ' sub-clauses, and item 0 of each sub-clause is its GUID.
                                    If clauses.Count = 4 Then

                                        For Each custClauses As System.Xml.XmlNode In clauseKS.ChildNodes
                                            Dim subClauses As New List(Of String)
                                            For Each custClausesBit As System.Xml.XmlElement In custClauses.ChildNodes
                                                subClauses.Add(custClausesBit.InnerText)
                                            Next
                                            If subClauses(0) = CL_GUID Then



                                                If subclause = True Then


                                                    ' The expected number is
                                                    ' pickList(1)+pickList(2)+"_4."+clauses(1)+"
                                                    ' "+subClauses(2), so "F", "10", "2" and "A" give
                                                    ' "F10_4.2 A". Both sides pass through txtFormater
                                                    ' before comparing.
                                                    If txtFormater(CL_No) <> txtFormater(pickList(1) + pickList(2) + "_4." + clauses(1) + " " + subClauses(2)) Then
                                                        ' Each update adds five entries to
                                                        ' clausestoBeUpdated in a fixed order: GUID, new
                                                        ' number, an empty string, "Sub Clause" and
                                                        ' "UpdateNo".
                                                        clausestoBeUpdated.Add(CL_GUID)
                                                        clausestoBeUpdated.Add(txtFormater(pickList(1) + pickList(2) + "_4." + clauses(1) + " " + subClauses(2)))

                                                        clausestoBeUpdated.Add("")
                                                        clausestoBeUpdated.Add("Sub Clause")
                                                        clausestoBeUpdated.Add("UpdateNo")


                                                        Dim dr As DataRow = updateReportDT.NewRow
                                                        dr.Item(0) = "Update"
                                                        dr.Item(1) = "Sub Clause"
                                                        dr.Item(2) = CL_No
                                                        dr.Item(3) = ""
                                                        dr.Item(4) = txtFormater(pickList(1) + pickList(2) + "_4." + clauses(1) + " " + subClauses(2))
                                                        dr.Item(5) = ""
                                                        updateReportDT.Rows.Add(dr)

                                                        Return True
                                                    End If

                                                Else


                                                    ' This branch compares the same formatted values,
                                                    ' but it stores and reports the unformatted new
                                                    ' number.
                                                    If txtFormater(CL_No) <> txtFormater(pickList(1) + pickList(2) + "_4." + clauses(1) + " " + subClauses(2)) Then
                                                        clausestoBeUpdated.Add(CL_GUID)
                                                        clausestoBeUpdated.Add(pickList(1) + pickList(2) + "_4." + clauses(1) + " " + subClauses(2))

                                                        clausestoBeUpdated.Add("")
                                                        clausestoBeUpdated.Add("Sub Clause")
                                                        clausestoBeUpdated.Add("UpdateNo")
                                                        Dim dr As DataRow = updateReportDT.NewRow
                                                        dr.Item(0) = "Update"
                                                        dr.Item(1) = "Sub Clause"
                                                        dr.Item(2) = CL_No
                                                        dr.Item(3) = ""
                                                        dr.Item(4) = pickList(1) + pickList(2) + "_4." + clauses(1) + " " + subClauses(2)
                                                        dr.Item(5) = ""
                                                        updateReportDT.Rows.Add(dr)

                                                        Return True
                                                    End If
                                                End If
                                                ' A matching GUID whose number has not changed still
                                                ' returns True, with nothing queued.
                                                Return True
                                            End If

                                        Next
                                    End If
                                Catch ex As Exception
                                    ' On an error both message boxes are shown and the search
                                    ' stops with False.
                                    MsgBox(ex.Message)
                                    MsgBox(ex.StackTrace)
                                    Return False
                                End Try

                            Next
                        End If


                    Next
                Next
            Next
        Next

        Return False

    End Function

    ''' <summary>
    ''' Recursively searches the tree for a node whose Text equals name and whose parent's Text
    ''' equals status, and stores the match in foundDocNode.
    ''' </summary>
    Private Sub doesProJNameExist(node As DevComponents.AdvTree.Node, name As String, status As String)
        For Each subNode As DevComponents.AdvTree.Node In node.Nodes

            If subNode.Text = name Then

                Dim nodeDocPath = subNode.Parent

                If nodeDocPath.Text = status Then
                    foundDocNode = subNode
                    ' Exit For ends only the loop at this depth. foundDocNode is never cleared
                    ' here, so with no match it keeps its earlier value.
                    Exit For
                End If

            End If

            If subNode.HasChildNodes = True Then

                doesProJNameExist(subNode, name, status)
            End If

        Next

    End Sub
    ''' <summary>
    ''' Maps "Complete" to "Completed" and "Editing" to "Being Edited". Any other value, including
    ''' an empty string, maps to "Archived".
    ''' </summary>
    Private Function getStatus(status As String) As String

        Select Case status
            Case "Complete"
                Return "Completed"

            Case "Editing"
                Return "Being Edited"

            Case Else

                Return "Archived"
        End Select

    End Function

End Class
