' Runs keynote work inside Revit's API context when an external event is raised, picking the
' action from the bttonClick string that callers set before raising it. Most actions hook Revit's
' Idling event once, so that when Revit next goes idle the shared flags isRevitIdol and SharedBol
' are updated and the window-watch timer is stopped. Reload and resource-change actions start a
' Windows Forms timer whose ticks scan top-level windows and mark the reload as failed if a window
' titled with the application's version name appears. Reconciliation checks each element owned by
' the current user against the entries in SharedVars.kn_NextGenDoc and rewrites its keynote
' parameters and stored GUID data to Removed, Duplicate WS or the current keynote number, then can
' open a reconcile form.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Text
Imports System.Windows
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.UI.Selection
Imports Autodesk.Revit

''' <summary>
''' Revit calls Execute on its main thread after the event is raised, so every document change below
''' happens in a valid API context; the caller passes its request through the public fields before
''' raising the event.
''' </summary>
Public Class ExtEvent
    Implements Autodesk.Revit.UI.IExternalEventHandler
    ''' <summary>
    ''' Action selector read by Execute; a value that matches no Case does nothing beyond the log
    ''' line and the view refresh.
    ''' </summary>
    Public bttonClick As String
    Public tView As System.Windows.Controls.TreeView
    Public btn_topbutton As System.Windows.Controls.Button
    Public WSGUIDRemoved As String
    Public clauseNo As String = Nothing
    Public clauseTxt As String = Nothing
    Public clausestoBeUpdatedEXTEVENT As List(Of String) = New List(Of String)
    Public docName As String = ""
    Public changeResource As Boolean = False
    Public ProjectName As String = ""
    Public exKNValues As List(Of String) = New List(Of String)
    Public ShowResultDialog As Boolean = False
    Public AddModifyProjectSpecificSP As Boolean = False
    Public ProjectSPecificLocation As String = ""
    ''' <summary>
    ''' Kept from the last Execute call so that revitidol can detach itself from the same
    ''' application's Idling event.
    ''' </summary>
    Dim sharedApp As UIApplication

    ''' <summary>
    ''' Arguments handed unchanged to SharedCode.setSpecGUIDtoProject by the writePGUID action.
    ''' </summary>
    Public PIArg1 As String = ""
    Public PIArg2 As String = ""

    ''' <summary>
    ''' Created on first use by changeResource or reloadResource and reused afterwards; it is
    ''' stopped and disposed both by revitidol and at the end of the reloadResource case.
    ''' </summary>
    Public timer2 As System.Windows.Forms.Timer = Nothing
    ''' <summary>
    ''' Tick interval in milliseconds, applied each time the timer is started, so a window check
    ''' runs roughly ten times a second while the timer is running.
    ''' </summary>
    Public timer_interval As Integer = 100

    ''' <summary>
    ''' One-shot Idling handler: it removes itself on its first call, so each action that adds it
    ''' gets exactly one idle notification. It then reports that Revit is idle again and stops the
    ''' window-watch timer. Errors while stopping the timer are swallowed so the flags are still
    ''' set.
    ''' </summary>
    Private Sub revitidol(ByVal sender As Object, ByVal e As Autodesk.Revit.UI.Events.IdlingEventArgs)
        Try
            RemoveHandler sharedApp.Idling, AddressOf revitidol
            SharedVars.SharedBol = False
            SharedVars.isRevitIdol = True
            Try
                If timer2 IsNot Nothing Then
                    timer2.Stop()
                    timer2.Dispose()
                    timer2.Enabled = False
                End If
            Catch ex As Exception

            End Try
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Each tick walks all top-level windows through EnumWindowsProc. Because a Windows Forms timer
    ''' ticks only while the thread pumps messages, ticks during the synchronous reload can arrive
    ''' only when something, such as a modal window, runs a message loop.
    ''' </summary>
    Private Sub Timer2_Tick(sender As Object, e As EventArgs)
        User32.EnumWindows(AddressOf EnumWindowsProc, 0)
    End Sub

    ''' <summary>
    ''' Every action begins with a log line and a refresh of the active view. The application is
    ''' stored in sharedApp before any Idling handler is attached, because revitidol needs it to
    ''' detach.
    ''' </summary>
    Public Sub Execute(app As UIApplication) Implements IExternalEventHandler.Execute
        SharedCode.Logger("in ext event")
        app.ActiveUIDocument.RefreshActiveView()
        sharedApp = app
        Select Case bttonClick
            ' Sets the idle flag at once, without waiting for an Idling notification.
            Case "isRevitIdol"
                SharedVars.isRevitIdol = True
                SharedCode.Logger("isRevitIdol = True")
            Case "getMKElements"
                ' Idling handler is attached first; it fires only after Execute returns, so the
                ' flags it sets report that the list below has been rebuilt.
                AddHandler app.Idling, AddressOf revitidol

                ' The existing list is emptied before its reference is replaced, so any other
                ' holder of the old list also sees it empty.
                SharedVars.RevitMKElements.Clear()
                SharedVars.RevitMKElements = SharedCode.getExistingMKRevitElements()

            Case "getcurrentDocKN"
                AddHandler app.Idling, AddressOf revitidol
                SharedVars.kn_CurrentDoc.Clear()
                SharedVars.kn_CurrentDoc = SharedCode.get_KN_CurrentDoc()

            ' Marks every element in SharedVars.RevitMKElements as Orphaned, so that list must
            ' already be filled, for example by a prior getMKElements call.
            Case "orphanExRevitElements"
                AddHandler app.Idling, AddressOf revitidol
                orpahnClausesFromLst(app.ActiveUIDocument.Document)

            Case "changeResource"
                AddHandler app.Idling, AddressOf revitidol
                ' Creates the timer only when none exists; the Tick handler is attached once at
                ' that point, so reusing the timer does not add duplicate handlers.
                If timer2 Is Nothing = True Then
                    timer2 = New System.Windows.Forms.Timer
                    AddHandler timer2.Tick, New System.EventHandler(AddressOf Timer2_Tick)
                End If

                ' Timer is started before changeResource2 so that any window appearing during the
                ' load can be detected.
                timer2.Interval = timer_interval
                timer2.Start()
                changeResource2(app.ActiveUIDocument.Document)
            ' Errors from writing the project GUID are swallowed; the Idling handler is still
            ' attached and will fire.
            Case "writePGUID"
                AddHandler app.Idling, AddressOf revitidol
                Try
                    SharedCode.setSpecGUIDtoProject(PIArg1, PIArg2)
                Catch ex As Exception

                End Try

            ' Reload path: start the window watch, reload the keynote table, reconcile elements
            ' against the new entries, then stop the watch. If reloadResource or reconciliation
            ' throws, SharedBol is left for revitidol to clear.
            Case "reloadResource"
                AddHandler app.Idling, AddressOf revitidol
                If timer2 Is Nothing = True Then
                    timer2 = New System.Windows.Forms.Timer
                    AddHandler timer2.Tick, New System.EventHandler(AddressOf Timer2_Tick)
                End If

                timer2.Interval = timer_interval
                timer2.Start()

                Try
                    reloadResource()
                    reconcileElements(app.ActiveUIDocument.Document)
                    SharedVars.SharedBol = False
                Catch ex As Exception

                End Try

                ' Timer is stopped here as soon as the reload work ends. revitidol stops it again
                ' on the next idle, and that call is wrapped in its own Try.
                If timer2 IsNot Nothing Then
                    timer2.Stop()
                    timer2.Dispose()
                    timer2.Enabled = False

                End If

            ' Reconcile-only action attaches no Idling handler, so isRevitIdol is not updated for
            ' this action.
            Case "reconcileElements"
                Try
                    reconcileElements(app.ActiveUIDocument.Document)
                    SharedVars.SharedBol = False
                Catch ex As Exception

                End Try

        End Select


    End Sub
    ''' <summary>
    ''' EnumWindows callback: returning True asks for the next window and False ends the walk.
    ''' Titles are read into a 256-character buffer, so longer titles are cut off and cannot match.
    ''' </summary>
    Public Function EnumWindowsProc(ByVal hwnd As Integer, ByVal lParam As Integer) As [Boolean]
        Dim sb As New Text.StringBuilder(256)
        User32.GetWindowText(hwnd, sb, sb.Capacity)
        Dim windowTitle As String = sb.ToString
        If windowTitle.Length = 0 Then
            Return True ' continue enumeration 
        ElseIf windowTitle = SharedVars.formapp.Application.VersionName Then
            timer2.Stop()
            SharedVars.wasReloadSucessfull = False
            Return False
        Else
            Return True
        End If
    End Function
    ''' <summary>
    ''' Rebuilds the element list, then for each element owned by the current user looks up its
    ''' clause by KeynoteGUID. A missing clause or a deleted one sets the element to Removed, a
    ''' DuplicateWS status sets it to Duplicate WS, and a changed keynote number is copied in. Only
    ''' missing and deleted clauses are added to the attention list shown in the form.
    ''' </summary>
    Private Sub reconcileElements(doc As Document)

        SharedCode.Logger("In EXTEvent - Reconcile ELements")

        Dim mkelementsThatNeedAttention As List(Of cl_ExistingRevitElements) = New List(Of cl_ExistingRevitElements)

        ' One Transaction object on SharedCode.get_cDoc, not on the doc argument, is started and
        ' finished many times. Each Start must be matched by a Commit or RollBack before the next
        ' Start. Elements are also fetched from get_cDoc; doc is used only for the form.
        Dim trans_orphan As Transaction = New Transaction(SharedCode.get_cDoc, "Set Keynote")

        Try
            SharedVars.RevitMKElements.Clear()
            SharedVars.RevitMKElements = SharedCode.getExistingMKRevitElements()

            SharedCode.Logger("RevitMK Elements Count => " & SharedVars.RevitMKElements.Count.ToString)

            ' An exception anywhere in this loop reaches the outer Catch, which rolls back and
            ' skips all remaining elements.
            For Each revelem As cl_ExistingRevitElements In SharedVars.RevitMKElements
                ' Only elements whose OwnerName equals the current Revit user name are reconciled;
                ' elements owned by other users are left unchanged.
                If revelem.OwnerName = SharedVars.formapp.Application.Username Then
                    ' Every keynote entry whose KeynoteGUID matches the element's clause GUID is
                    ' collected. If several match, each is applied in turn and the last one
                    ' decides the final value.
                    Dim kn As IEnumerable(Of cl_kn_NextGenDoc) = (From ee As cl_kn_NextGenDoc In SharedVars.kn_NextGenDoc
                                                                      Where ee.KeynoteGUID = revelem.KeynoteClauseGUID
                                                                  Select ee)
                    ' A clause GUID that is not found among the keynote entries means the clause
                    ' no longer exists.
                    If kn.Count = 0 Then
                        'means clause no longer exists
                        mkelementsThatNeedAttention.Add(revelem)
                        Dim elem As Element = SharedCode.get_cDoc.GetElement(revelem.ElementID)
                        Dim foundone As Boolean = False
                        ' Each parameter write runs in its own small transaction, so a failure
                        ' such as a missing parameter is rolled back without undoing the other
                        ' writes.
                        Try
                            trans_orphan.Start()
                            Dim KeynoteValue As String = elem.Parameter(BuiltInParameter.KEY_VALUE).AsString
                            ' A value already Orphaned is left untouched and sets foundone, which
                            ' later prevents the GUID data from being rewritten as Removed.
                            If KeynoteValue <> "Orphaned" Then
                                elem.Parameter(BuiltInParameter.KEY_VALUE).[Set]("Removed")
                                trans_orphan.Commit()
                            Else
                                trans_orphan.RollBack()
                                foundone = True
                            End If
                        Catch ex As Exception
                            trans_orphan.RollBack()
                        End Try

                        Try
                            trans_orphan.Start()
                            Dim ItemDescrip As String = elem.Parameter(BuiltInParameter.KEYNOTE_PARAM).AsString
                            If ItemDescrip <> "Orphaned" Then
                                elem.Parameter(BuiltInParameter.KEYNOTE_PARAM).[Set]("Removed")
                                trans_orphan.Commit()
                            Else
                                trans_orphan.RollBack()
                                foundone = True
                            End If
                        Catch ex As Exception
                            trans_orphan.RollBack()
                        End Try
                        Try
                            trans_orphan.Start()
                            Dim ItemStatus As String = elem.Parameter(BuiltInParameter.KEYNOTE_PARAM).AsString
                            If ItemStatus <> "Orphaned" Then
                                elem.Parameter(BuiltInParameter.KEYNOTE_PARAM).[Set]("Removed")
                                trans_orphan.Commit()
                            Else
                                trans_orphan.RollBack()
                                foundone = True
                            End If
                        Catch ex As Exception
                            trans_orphan.RollBack()
                        End Try
                        ' Only when no checked parameter was Orphaned is the element's stored GUID
                        ' data rewritten as Removed, with empty parent and text. The in-memory
                        ' KeynoteNo is updated to match.
                        If foundone = False Then
                            trans_orphan.Start()
                            SharedCode.writeElementGUIDData("", Nothing, elem, "Removed", "")
                            trans_orphan.Commit()

                            revelem.KeynoteNo = "Removed"
                        End If
                    Else
                        ' Example: an element recorded as A.10 whose clause is now numbered A.12,
                        ' not deleted and not DuplicateWS, takes the final branch. Its parameters
                        ' and GUID data are set to A.12 and revelem.KeynoteNo becomes A.12.
                        For Each k As cl_kn_NextGenDoc In kn
                            ' A deleted clause keeps its parent, GUID and text in the written GUID
                            ' data, unlike the missing-clause case. Only the keynote number
                            ' becomes Removed.
                            If k.KeynoteDeleted = True Then
                                mkelementsThatNeedAttention.Add(revelem)
                                Dim elem As Element = SharedCode.get_cDoc.GetElement(revelem.ElementID)

                                Try
                                    trans_orphan.Start()

                                    elem.Parameter(BuiltInParameter.KEY_VALUE).[Set]("Removed")
                                    trans_orphan.Commit()
                                Catch ex As Exception
                                    trans_orphan.RollBack()
                                End Try
                                Try
                                    trans_orphan.Start()

                                    elem.Parameter(BuiltInParameter.KEYNOTE_PARAM).[Set]("Removed")
                                    trans_orphan.Commit()
                                Catch ex As Exception
                                    trans_orphan.RollBack()
                                End Try
                                Try
                                    trans_orphan.Start()

                                    elem.Parameter(BuiltInParameter.KEYNOTE_PARAM).[Set]("Removed")
                                    trans_orphan.Commit()
                                Catch ex As Exception
                                    trans_orphan.RollBack()
                                End Try

                                ' GUID data writes are not in their own Try, so a failure here
                                ' goes to the outer handler and ends the whole loop.
                                trans_orphan.Start()
                                SharedCode.writeElementGUIDData(k.KeynoteParant, k.KeynoteGUID, elem, "Removed", k.KeynoteText)
                                trans_orphan.Commit()

                                revelem.KeynoteNo = "Removed"
                            ElseIf k.KeynoteStatus = "DuplicateWS" Then

                                Dim elem As Element = SharedCode.get_cDoc.GetElement(revelem.ElementID)

                                Try
                                    trans_orphan.Start()

                                    elem.Parameter(BuiltInParameter.KEY_VALUE).[Set]("Duplicate WS")
                                    trans_orphan.Commit()
                                Catch ex As Exception
                                    trans_orphan.RollBack()
                                End Try
                                Try
                                    trans_orphan.Start()

                                    elem.Parameter(BuiltInParameter.KEYNOTE_PARAM).[Set]("Duplicate WS")
                                    trans_orphan.Commit()
                                Catch ex As Exception
                                    trans_orphan.RollBack()
                                End Try
                                Try
                                    trans_orphan.Start()

                                    elem.Parameter(BuiltInParameter.KEYNOTE_PARAM).[Set]("Duplicate WS")
                                    trans_orphan.Commit()
                                Catch ex As Exception
                                    trans_orphan.RollBack()
                                End Try

                                trans_orphan.Start()
                                SharedCode.writeElementGUIDData(k.KeynoteParant, k.KeynoteGUID, elem, "Duplicate WS", k.KeynoteText)
                                trans_orphan.Commit()

                                revelem.KeynoteNo = "Duplicate WS"

                            Else
                                ' Elements whose number already matches the clause are skipped, so
                                ' no transaction is opened for them.
                                If revelem.KeynoteNo <> k.KeynoteNo Then

                                    Dim elem As Element = SharedCode.get_cDoc.GetElement(revelem.ElementID)

                                    Try
                                        trans_orphan.Start()

                                        elem.Parameter(BuiltInParameter.KEY_VALUE).[Set](k.KeynoteNo)
                                        trans_orphan.Commit()
                                    Catch ex As Exception
                                        trans_orphan.RollBack()
                                    End Try
                                    Try
                                        trans_orphan.Start()

                                        elem.Parameter(BuiltInParameter.KEYNOTE_PARAM).[Set](k.KeynoteNo)
                                        trans_orphan.Commit()
                                    Catch ex As Exception
                                        trans_orphan.RollBack()
                                    End Try
                                    Try
                                        trans_orphan.Start()

                                        elem.Parameter(BuiltInParameter.KEYNOTE_PARAM).[Set](k.KeynoteNo)
                                        trans_orphan.Commit()
                                    Catch ex As Exception
                                        trans_orphan.RollBack()
                                    End Try

                                    trans_orphan.Start()
                                    SharedCode.writeElementGUIDData(k.KeynoteParant, k.KeynoteGUID, elem, k.KeynoteNo, k.KeynoteText)
                                    trans_orphan.Commit()

                                    revelem.KeynoteNo = k.KeynoteNo
                                End If
                            End If

                        Next
                    End If
                End If
            Next
        Catch ex As Exception
            trans_orphan.RollBack()
            SharedCode.Logger(ex.Message + vbCrLf + ex.StackTrace)
        End Try
        ' The form is shown only when a new reconcile was requested. It opens if there are
        ' elements needing attention or unrelated keynote elements, and it receives the same
        ' attention list in both cases, which may be empty.
        If SharedVars.NewReconcileClicked = True Then
            SharedCode.Logger("mkelementsThatNeedAttention.Count => " & mkelementsThatNeedAttention.Count.ToString)
            SharedCode.Logger("UnrelatedKNElements.Count  => " & SharedVars.UnrelatedKNElements.Count.ToString)


            Try
                If mkelementsThatNeedAttention.Count > 0 Then
                    SharedCode.Logger("1 About to load form")
                    Dim ffm As New frm_reconcile
                    ffm.mkElementsLst = mkelementsThatNeedAttention
                    ffm.doc = doc
                    ffm.ShowDialog()

                ElseIf SharedVars.UnrelatedKNElements.Count > 0 Then
                    SharedCode.Logger("2 About to load form")
                    Dim ffm As New frm_reconcile
                    ffm.mkElementsLst = mkelementsThatNeedAttention
                    ffm.doc = doc
                    ffm.ShowDialog()
                End If
            Catch ex As Exception
                SharedCode.Logger(ex.Message)
            End Try

        End If

        ' The request flag is cleared on every run, even when the form was not shown, so the next
        ' reconcile shows the form only if it is requested again.
        SharedVars.NewReconcileClicked = False
        SharedCode.Logger("finished reconcile")

    End Sub

    ''' <summary>
    ''' Reloads the document's keynote table from its current source inside a transaction. Failure
    ''' messages returned by the reload are logged one by one afterwards.
    ''' </summary>
    Private Sub reloadResource()

        Dim results As KeyBasedTreeEntriesLoadResults = New KeyBasedTreeEntriesLoadResults()
        Dim failureMessages As List(Of FailureMessage) = New List(Of FailureMessage)()

        Dim transaction4 As Transaction = Nothing
        Try
            SharedCode.Logger("Going to reload Reosurce.")

            ' ManRefresh marks a reload in progress; it is cleared when the reload ends, failed or not.
            SharedVars.ManRefresh = True

            Dim doc As Document = SharedCode.get_cDoc
            Dim table As KeynoteTable = KeynoteTable.GetKeynoteTable(doc)
            transaction4 = New Transaction(doc, "Reload")

            transaction4.Start()
            ' Reload fills results; its failure messages are read only after the commit succeeds.
            ' If an exception occurs, the list stays empty and the log reports a count of zero.
            table.Reload(results)
            transaction4.Commit()

            failureMessages = results.GetFailureMessages()
            SharedVars.ManRefresh = False
            SharedCode.Logger("Sucessfully Reloaded Resource.")
        Catch ex As Exception
            ' Rolls back only a transaction that is still open, so an exception thrown after the
            ' commit does not attempt a rollback.
            If transaction4 IsNot Nothing AndAlso transaction4.GetStatus() = TransactionStatus.Started Then transaction4.RollBack()
            SharedVars.ManRefresh = False
            SharedCode.Logger(ex.Message & vbCrLf & ex.StackTrace)
        End Try

        Try
            SharedCode.Logger("Msg Failure count => " & failureMessages.Count.ToString)
            For Each failureMessage As FailureMessage In failureMessages
                SharedCode.Logger(failureMessage.GetDescriptionText())
            Next
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Points the keynote table at a resource named after the project. It adds that resource to
    ''' browser data for the keynote-table resource type, then looks for a resource whose short name
    ''' is ProjectName plus .txt. The first match is loaded into the keynote table of
    ''' SharedVars.formdoc. Everything runs inside one transaction on doc, which is committed at the
    ''' end.
    ''' </summary>
    Private Sub changeResource2(doc As Document)
        Dim table As KeynoteTable = KeynoteTable.GetKeynoteTable(doc)


        Dim transaction4 As Transaction = New Transaction(doc, "Reload")

        transaction4.Start()

        Dim externalResourceMatchOptions As New ExternalResourceMatchOptions(ExternalResourceTypes.BuiltInExternalResourceTypes.KeynoteTable)


        ' Browser data covers the root folder "/" of the external resource server whose id is the
        ' GUID given, limited to keynote-table resources.
        Dim browserData As ExternalResourceBrowserData = New ExternalResourceBrowserData(doc, New Guid("c0de18ec-d48b-4db5-9403-c3362db09fe9"), "/", externalResourceMatchOptions)

        Dim prefs As Dictionary(Of String, String) = New Dictionary(Of String, String)()
        Dim projName As String = ""
        Try
            SharedCode.readPGUIDData(projName)
            ' Assigning the integer 1 to a String gives "1", which is stored under the DBKey
            ' preference for the added resource.
            Dim DBkey As String = 1

            prefs("DBKey") = DBkey
            ' The resource name is the project and spec name read above, plus ".txt".
            browserData.AddResource(projName & ".txt", KeynotesDatabase.CurrentVersion, prefs)
        Catch ex As Exception

        End Try
        ' now we have to see if the file needed already exists in the resources. 

        Try
            Dim extResources As List(Of ExternalResourceReference) = browserData.GetResources()
            For Each resourc As ExternalResourceReference In extResources
                ' The match uses the public ProjectName field set by the caller, not the projName
                ' read from the GUID data above, so the two must agree for the added resource to
                ' be found.
                If resourc.GetResourceShortDisplayName = ProjectName & ".txt" Then
                    ' Load failure messages are shown to the user in message boxes. Only the first
                    ' matching resource is loaded, because of the Exit For.
                    Dim KeyTable As KeynoteTable = KeynoteTable.GetKeynoteTable(SharedVars.formdoc)
                    Dim results2 As KeyBasedTreeEntriesLoadResults = New KeyBasedTreeEntriesLoadResults()
                    KeyTable.LoadFrom(resourc, results2)
                    For Each msg As FailureMessage In results2.GetFailureMessages
                        MsgBox(msg.GetDescriptionText)
                    Next
                    Exit For
                End If
            Next

        Catch ex As Exception
            shared_Error.errorReport(ex)
        End Try
        ' The commit runs even when the lookup or load failed, because those errors are reported
        ' and caught above.
        transaction4.Commit()
    End Sub

    ''' <summary>
    ''' Marks every element in SharedVars.RevitMKElements as Orphaned in one transaction, writing
    ''' Orphaned as parent, keynote number and text of its GUID data while keeping its clause GUID.
    ''' </summary>
    Private Sub orpahnClausesFromLst(doc As Document)
        Dim trans_orphan As Transaction = New Transaction(doc, "Assign Keynote")
        Try
            trans_orphan.Start()
            For Each revelem As cl_ExistingRevitElements In SharedVars.RevitMKElements

                Dim elem As Element = doc.GetElement(revelem.ElementID)
                Try

                    ' Errors for one element are reported and the loop moves on, so the final
                    ' single commit keeps every change that succeeded. Errors from the keynote
                    ' parameter writes are swallowed silently.
                    SharedCode.writeElementGUIDData("Orphaned", revelem.KeynoteClauseGUID, elem, "Orphaned", "Orphaned")
                    Try
                        elem.Parameter(BuiltInParameter.KEYNOTE_PARAM).[Set]("Orphaned")
                    Catch ex As Exception

                    End Try
                    Try
                        elem.Parameter(BuiltInParameter.KEYNOTE_PARAM).[Set]("Orphaned")
                    Catch ex As Exception

                    End Try
                Catch ex As Exception
                    shared_Error.errorReport(ex)
                End Try
            Next
            trans_orphan.Commit()
        Catch ex As Exception
            ' Rollback here undoes all elements at once, because they share the single
            ' transaction.
            trans_orphan.RollBack()
        End Try

    End Sub

    Public Function GetName() As String Implements IExternalEventHandler.GetName
        GetName = GetName
    End Function


    Private Sub ProcessCollectors(ByVal collector As FilteredElementCollector, ByVal guidLst As List(Of String), ByVal test As Boolean)
        Dim Cnt As Integer = 0
        Dim changed As Integer = 0
        Dim unchanged As Integer = 0
        Dim NotAllowed As List(Of String) = New List(Of String)

    End Sub
End Class
