' Runs the form's long jobs on BackgroundWorker1, choosing the job by BGWType: 0 builds the
' project tree, 1 links the selected spec project to the open model, 2 reloads the local keynote
' table, and 3 uploads an edited keynote and merges the server's reply into
' SharedVars.kn_NextGenDoc. Any step that must touch the Revit model is handed over by setting
' handler.bttonClick (plus argument fields), raising ExEvent, and spinning until
' SharedVars.SharedBol is no longer True, so those steps run strictly one after another. Status
' text travels through progressMessageTxt and ReportProgress. The completion handler resets the
' progress bar and branches on BGWType again.
Imports Autodesk.Revit.Exceptions
Imports Autodesk.Revit.UI
Imports System.CodeDom
Imports System.ServiceModel
Imports DevComponents.AdvTree
Imports DevComponents.DotNetBar
Imports DevComponents.DotNetBar.Controls
Imports Autodesk.Revit.UI.Selection
Imports System.Xml
Imports System.ComponentModel
Imports System.Threading
Imports System.Net.WebRequestMethods

Partial Public Class frm_mewMainUI
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Runs on the worker thread. Nothing touches the model until two checks pass: a working
    ''' connection, then an idle flag.
    ''' </summary>
    Private Sub BackgroundWorker1_DoWork(sender As Object, e As DoWorkEventArgs) Handles BackgroundWorker1.DoWork
        SharedCode.Logger("In BkGroundWorker")

        ' Nothing means success. Any text set below has the form "message|title", which the
        ' completion handler splits on the pipe.
        e.Result = Nothing
        If SharedCode.IsConnectionAvailable() = False Then
            e.Result = "You currently do not have an internet connection or the NextGen2 server is down." & vbNewLine & vbNewLine & "MasterKey will not be available until this is resolved and Revit restarted.|MasterKey Error"
        Else
            ' Polls the idle flag up to 20 times, 100 ms apart, so it waits about 2 seconds at
            ' most and leaves early once the flag turns True.
            Dim counter As Integer = 0
            While counter <> 20
                Thread.Sleep(100)
                If SharedVars.isRevitIdol = True Then
                    Exit While
                End If
                counter += 1
            End While
            Logger("finished loop => " & SharedVars.isRevitIdol.ToString)

            ' If the model is still not idle after the wait, no job runs and only this warning is
            ' returned.
            If SharedVars.isRevitIdol = False Then
                e.Result = "You have pushed the MasterKey Refresh or Audit function." & vbNewLine & vbNewLine &
                    "Revit cannot perform this task until you escape edit mode, as the requested task requires MasterKey to write back to your local project keynote table." & vbNewLine & vbNewLine &
                    "To continue close this dialog and escape edit mode." & "|MasterKey Warning"
            Else

                ' Job 0 uses the cached project list when one exists and fetches it from the
                ' server otherwise.
                If BGWType = 0 Then
                    progressMessageTxt = "Connecting to NextGen Server."
                    BackgroundWorker1.ReportProgress(0)
                    If SharedVars.NxtGenListofProjects Is Nothing = True Then
                        buildProjectTree(getProjectListFromNextGen(True), False)
                    Else
                        buildProjectTree(SharedVars.NxtGenListofProjects, False)
                    End If
                ElseIf BGWType = 1 Then
                    Try
                        ' With no selection, selectedNode is Nothing and the next line throws. A
                        ' top-level selection leaves parentNode Nothing, which fails when building
                        ' the title. The Catch below turns either case into e.Result.
                        Dim selectedNode As Node = AdvTree_SpecList.SelectedNode
                        Dim parentNode As Node

                        parentNode = selectedNode.Parent
                        progressMessageTxt = "Checking exisiting Elements in Revit."
                        BackgroundWorker1.ReportProgress(0)
                        ' The flag is set before raising the event so the wait loop below cannot
                        ' pass before the handler has run.
                        SharedVars.SharedBol = True
                        handler.bttonClick = "getMKElements"
                        ExEvent.Raise()

                        Dim waitCount As Integer = 0
                        ' This wait has no limit, so the job continues only once the flag returns
                        ' to False.
                        While SharedVars.SharedBol = True
                            Thread.Sleep(100)
                            waitCount += 1
                        End While


                        If SharedCode.doYouHavePermissiontoEditRevitElements = False Then
                        End If

                        ' Orphaning is skipped when the previous step found no existing elements.
                        If SharedVars.RevitMKElements.Count > 0 Then
                            progressMessageTxt = "Orphaning existing Revit Elements."
                            BackgroundWorker1.ReportProgress(0)
                            SharedVars.SharedBol = True
                            handler.bttonClick = "orphanExRevitElements"
                            ExEvent.Raise()

                            waitCount = 0
                            While SharedVars.SharedBol = True
                                Thread.Sleep(100)
                                waitCount += 1
                            End While
                        End If



                        'Write the project GUID and title
                        progressMessageTxt = "Writing Project GUID."
                        BackgroundWorker1.ReportProgress(0)
                        SharedVars.SharedBol = True
                        handler.bttonClick = "writePGUID"
                        handler.PIArg1 = selectedNode.Tag
                        ' The title is "parent - child" with search highlighting removed. For
                        ' example, parent "Tower" and child "<font color='blue'><b>Stage
                        ' 1</b></font>" give "Tower - Stage 1".
                        Dim pText As String = removeSeachFormat(parentNode.Text) & " - " & removeSeachFormat(selectedNode.Text)
                        handler.PIArg2 = pText

                        ExEvent.Raise()

                        waitCount = 0
                        While SharedVars.SharedBol = True
                            Thread.Sleep(100)
                            waitCount += 1
                        End While

                        'Download data
                        progressMessageTxt = "Connecting to NextGen server."
                        BackgroundWorker1.ReportProgress(0)
                        ' On a successful download the keynotes are parsed into
                        ' SharedVars.kn_NextGenDoc. On failure a message box appears, the list
                        ' keeps its previous contents, and the remaining steps still run.
                        If SharedCode.downloadNextGenProjectKN(AdvTree_SpecList.SelectedNode.Tag) = True Then
                            progressMessageTxt = "Reading Masterspec Keynotes."
                            BackgroundWorker1.ReportProgress(0)
                            SharedVars.kn_NextGenDoc = SharedCode.get_KN_NextGenDoc(AdvTree_SpecList.SelectedNode.Tag)

                        Else
                            MsgBox("Failed")

                        End If
                        Dim projectName As String = ""
                        SharedCode.readPGUIDData(projectName)
                        ' Controls belong to the UI thread, so the label is set through Invoke
                        ' from this worker thread.
                        Me.Invoke(New MethodInvoker(Sub() LabelX1.Text = projectName))

                        ' The resource change runs only after a successful reload. projectName from
                        ' readPGUIDData is passed as the project name.
                        If SharedVars.wasReloadSucessfull Then
                            'Manage resource file
                            progressMessageTxt = "Changing Resource."
                            BackgroundWorker1.ReportProgress(0)
                            SharedVars.SharedBol = True
                            handler.ProjectName = projectName
                            handler.bttonClick = "changeResource"
                            ExEvent.Raise()

                            waitCount = 0
                            While SharedVars.SharedBol = True
                                Thread.Sleep(100)
                                waitCount += 1
                            End While
                        End If
                        ' Updates the form colour on the UI thread to reflect the reload result
                        ' before reconciling.
                        Me.Invoke(New MethodInvoker(AddressOf setBackColour))

                        'Reconcile elements
                        progressMessageTxt = "Reconciling Revit Elements."
                        BackgroundWorker1.ReportProgress(0)
                        ' Reconciliation runs whether or not the reload and resource change
                        ' happened.
                        SharedVars.SharedBol = True

                        handler.bttonClick = "reconcileElements"
                        ExEvent.Raise()


                        waitCount = 0
                        While SharedVars.SharedBol = True
                            Thread.Sleep(100)
                            waitCount += 1
                        End While
                    Catch ex As Exception
                        MsgBox(ex.Message & ex.StackTrace)
                        ' Any failure in the link sequence ends the job. The non-Nothing result
                        ' also stops the completion handler from switching tabs.
                        e.Result = ex.Message & "|MasterKey Error"
                    End Try

                    'Refresh local keynote table
                ElseIf BGWType = 2 Then
                    Logger("In BKWKWER 2")
                    Try
                        ' A manual refresh always reloads the table. An automatic refresh reloads
                        ' only when the setting is on, and otherwise marks the table as not
                        ' reloaded so the completion handler shows the out-of-sync text.
                        If SharedVars.manRefreshBtnClick = True Then
                            Logger("Manual refresh")
                            reloadKNTable()

                            Logger("Finsihed Reload KN Table")
                            SharedVars.manRefreshBtnClick = False
                        Else
                            If My.Settings.bAutoReloadKNTable4 = True Then
                                reloadKNTable()
                                SharedVars.manRefreshBtnClick = False
                            Else

                                SharedVars.wasReloadSucessfull = False
                                setBackColour()
                            End If
                        End If


                    Catch ex As Exception
                        MsgBox(ex.Message & ex.StackTrace)
                    End Try

                    'Upload edited keynote
                ElseIf BGWType = 3 Then
                    progressMessageTxt = "Uploading Keynote to NextGen Server."
                    BackgroundWorker1.ReportProgress(0)
                    Dim projectName As String = ""
                    ' The upload is attempted only if the request XML was built, and the merge
                    ' only if the upload succeeded. If either fails, the job ends with no message.
                    If createCBICustomXMLData(editedCell, readPGUIDData(projectName), Nothing) = True Then
                        If SharedCode.uploadloadCBIKNInfo = True Then

                            'Update the kn_NextGenDoc object to reflect the changes
                            Dim groupNode = editedCell.Parent.Parent
                            Dim CBINode As cl_kn_NextGenDoc = CType(groupNode.Tag, cl_kn_NextGenDoc)
                            Dim editedNode As Node = editedCell.Parent
                            Dim editedKN As cl_kn_NextGenDoc = CType(editedNode.Tag, cl_kn_NextGenDoc)

                            Dim nodeNxtGenDocGUID As String = DirectCast(groupNode.Tag, cl_kn_NextGenDoc).KeynoteGUID

                            Dim xmlDoc As New XmlDocument
                            ' The server's reply is read from a per-instance temp folder. Spaces
                            ' in the instance GUID are replaced with "*" in the folder name.
                            Dim xmlFolder As String = My.Computer.FileSystem.SpecialDirectories.Temp &
                                "\masterKey\" & SharedVars.RevitInstanceGUID.Replace(" ", "*")
                            Dim CBICustomAddList As New List(Of cl_kn_NextGenDoc)
                            xmlDoc.Load(xmlFolder & "\CBIKeyNoteReturn.xml")

                            Dim xmlNodeList As XmlNodeList = xmlDoc.DocumentElement.SelectNodes("/SynchKeynotesUpResponse/SynchKeynotesUp/Specification")
                            For Each specNode As XmlNode In xmlNodeList
                                ' Each Specification node overwrites both dates, so the last one
                                ' wins. Setting local equal to server marks the two sides as in
                                ' step.
                                SharedVars.mk_ServerSideDataUpdated = specNode.SelectSingleNode("DateUpdated").InnerText
                                SharedVars.mk_LocalSideDataUpdated = SharedVars.mk_ServerSideDataUpdated
                            Next

                            ' A group named "project keynotes" (any case) takes the user-custom
                            ' path. Every other group is treated as a clause whose custom keynotes
                            ' are replaced wholesale.
                            If groupNode.Name.ToLower = "project keynotes" Then
                                Try
                                    xmlNodeList = xmlDoc.DocumentElement.SelectNodes("/SynchKeynotesUpResponse/SynchKeynotesUp/Keynotes_Custom/Keynote_Custom")
                                    For Each kNode As XmlNode In xmlNodeList
                                        ' Reply entries are matched to the edited keynote by
                                        ' number, ignoring case. The stored copy gets the number
                                        ' in upper case.
                                        If kNode.SelectSingleNode("KeynoteID_Custom").InnerText.ToLower = editedKN.KeynoteNo.ToLower Then
                                            Dim tempNxtGen As New cl_kn_NextGenDoc

                                            tempNxtGen.KeynoteGUID = kNode.SelectSingleNode("KeynoteGUID_Custom").InnerText
                                            tempNxtGen.KeynoteNo = kNode.SelectSingleNode("KeynoteID_Custom").InnerText.ToUpper
                                            tempNxtGen.KeynoteParant = SharedCode.txtFormater("Project Keynotes")
                                            tempNxtGen.KeynoteText = SharedCode.txtFormater(kNode.SelectSingleNode("KeynoteText_Custom").InnerText)
                                            tempNxtGen.KeynoteType = "UserCustom"
                                            tempNxtGen.KeynoteDeleted = kNode.SelectSingleNode("IsDeleted_Custom").InnerText
                                            tempNxtGen.PersonModified = kNode.SelectSingleNode("PeopleGUID_UpdatedBy_Custom").InnerText
                                            tempNxtGen.dateModified = kNode.SelectSingleNode("DateLastUpdated_Custom").InnerText

                                            'Tree view data save
                                            editedNode.Tag = tempNxtGen

                                            'Check whether the kn_NextGenDoc already holds the keynote
                                            Dim existingKeynoteList As IEnumerable(Of cl_kn_NextGenDoc) =
                                                From qNxtNode In SharedVars.kn_NextGenDoc
                                                Where qNxtNode.KeynoteGUID = editedKN.KeynoteGUID
                                                Select qNxtNode
                                            ' If the edited keynote's GUID is already there, that
                                            ' entry gets its deleted flag updated, and nothing is
                                            ' added.
                                            If existingKeynoteList.Count > 0 Then
                                                For Each nextGenNode As cl_kn_NextGenDoc In existingKeynoteList
                                                    If nextGenNode.KeynoteGUID = editedKN.KeynoteGUID Then
                                                        nextGenNode.KeynoteDeleted = kNode.SelectSingleNode("IsDeleted_Custom").InnerText

                                                        Exit For
                                                    End If
                                                Next
                                                ' Stops scanning the reply once the existing entry
                                                ' has been updated. After an add, the scan goes on.
                                                Exit For
                                            Else
                                                'This will create a duplicate if there is more than one entry in the nextgen file. in this case a duplicate entry will have to be removed from the file.
                                                SharedVars.kn_NextGenDoc.Add(tempNxtGen)
                                            End If

                                        End If
                                    Next

                                Catch ex As Exception
                                    ' Errors here are reported and swallowed, so the group is
                                    ' still redrawn below.
                                    shared_Error.errorReport(ex)
                                End Try
                            Else
                                'Updating CBI Custom keynotes
                                xmlNodeList = xmlDoc.DocumentElement.SelectNodes("/SynchKeynotesUpResponse/SynchKeynotesUp/Specification/WorkSections/WorkSection/Clauses/Clause")
                                For Each aNode As XmlNode In xmlNodeList
                                    ' Takes every keynote under the first clause whose GUID equals
                                    ' the group's GUID, then stops looking.
                                    If aNode.SelectSingleNode("ClauseGUID").InnerText = nodeNxtGenDocGUID Then
                                        For Each kNode As XmlNode In aNode.SelectSingleNode("Keynotes")
                                            Dim tempNxtGen = New cl_kn_NextGenDoc

                                            tempNxtGen.KeynoteGUID = kNode.SelectSingleNode("KeynoteGUID").InnerText
                                            tempNxtGen.KeynoteNo = SharedCode.txtFormater(kNode.SelectSingleNode("KeynoteID_Masterspec").InnerText)
                                            tempNxtGen.KeynoteParant = CBINode.KeynoteNo
                                            tempNxtGen.KeynoteText = SharedCode.txtFormater(kNode.SelectSingleNode("KeynoteText").InnerText)
                                            tempNxtGen.KeynoteType = "CBICustom"
                                            tempNxtGen.KeynoteDeleted = kNode.SelectSingleNode("IsDeleted").InnerText
                                            tempNxtGen.dateModified = kNode.SelectSingleNode("DateLastUpdated").InnerText
                                            tempNxtGen.PersonModified = kNode.SelectSingleNode("PeopleGUID_UpdatedBy").InnerText
                                            CBICustomAddList.Add(tempNxtGen)
                                        Next
                                        Exit For
                                    End If
                                Next
                                'remove
                                For i = SharedVars.kn_NextGenDoc.Count - 1 To 0 Step -1
                                    Dim aKN = SharedVars.kn_NextGenDoc(i)
                                    If aKN.KeynoteParant = CBINode.KeynoteNo Then
                                        SharedVars.kn_NextGenDoc.RemoveAt(i)
                                    End If

                                Next

                                ' The fresh set from the reply replaces the removed entries,
                                ' keeping one copy per keynote the server returned.
                                For Each ctb As cl_kn_NextGenDoc In CBICustomAddList
                                    SharedVars.kn_NextGenDoc.Add(ctb)
                                Next
                            End If
                            ' Collapsing then expanding on the UI thread makes the group redraw
                            ' its children from the updated Tags and list.
                            Me.Invoke(New MethodInvoker(Sub() groupNode.Collapse()))
                            Me.Invoke(New MethodInvoker(Sub() groupNode.Expand()))
                        End If
                    End If


                End If
            End If
        End If

    End Sub


    ''' <summary>
    ''' Strips only the exact bold-blue wrapper that search highlighting adds to node text; any
    ''' other markup stays. "&lt;font color='blue'&gt;&lt;b&gt;Stage 1&lt;/b&gt;&lt;/font&gt;"
    ''' becomes "Stage 1".
    ''' </summary>
    Private Function removeSeachFormat(ByVal str As String) As String
        str = str.Replace("<font color='blue'><b>", "")
        str = str.Replace("</b></font>", "")
        Return str
    End Function

    ''' <summary>
    ''' Runs on the UI thread. The percentage is ignored, since every report passes 0; the bar shows
    ''' the latest step message in marquee style because the steps have no measurable progress.
    ''' </summary>
    Private Sub BackgroundWorker1_ProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles BackgroundWorker1.ProgressChanged
        ProgressBarX1.Text = progressMessageTxt
        ProgressBarX1.ProgressType = DevComponents.DotNetBar.eProgressItemType.Marquee
    End Sub

    ''' <summary>
    ''' Runs on the UI thread after DoWork returns or throws.
    ''' </summary>
    Private Sub BackgroundWorker1_RunWorkerCompleted(sender As Object,
                                                 e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BackgroundWorker1.RunWorkerCompleted
        ' killSuppressProcess is called unless suppressKill is True.
        If SharedVars.suppressKill = False Then
            SharedCode.killSuppressProcess()
        End If
        If e.Error IsNot Nothing Then
            ' A job that threw has no Result to read.
            errorReport(e.Error)
        ElseIf Not e.Result Is Nothing Then

            Dim theArray() As String = Split(e.Result, "|")

        End If
        ProgressBarX1.ProgressType = DevComponents.DotNetBar.eProgressItemType.Standard
        ProgressBarX1.Value = 100
        ' Jobs 3 and 4 both end by calling reloadrevitKNTable.
        If BGWType = 3 Then
            reloadrevitKNTable()
            ProgressBarX1.Text = "Keynote Sucessfully uploaded"
        ElseIf BGWType = 4 Then
            reloadrevitKNTable()
            ProgressBarX1.Text = "Keynote Sucessfully uploaded"
        ElseIf BGWType = 1 Then

            ' After linking a project, the view moves to the second tab; a failed link stays.
            If e.Error Is Nothing AndAlso e.Result Is Nothing Then
                SuperTabControl1.SelectedTab = SuperTabItem2
                tab2Click(False, True)
            End If
        ElseIf BGWType = 2 Then
            ' For job 2, an OutofSync.txt file in the instance's temp folder marks the table as
            ' not reloaded. The file is deleted so the same signal is acted on only once.
            If System.IO.File.Exists((My.Computer.FileSystem.SpecialDirectories.Temp & "\masterKey\" & SharedVars.RevitInstanceGUID) + "\OutofSync.txt") Then
                SharedVars.wasReloadSucessfull = False
                System.IO.File.Delete((My.Computer.FileSystem.SpecialDirectories.Temp & "\masterKey\" & SharedVars.RevitInstanceGUID) + "\OutofSync.txt")
            End If
        Else
            ProgressBarX1.Text = "Operation completed"
        End If
        ' These lines run for every job type and overwrite the text and value set by the branches
        ' above.
        ProgressBarX1.ProgressType = DevComponents.DotNetBar.eProgressItemType.Standard
        ProgressBarX1.Value = 0
        ProgressBarX1.Text = "MasterKey Ready…"

        ' Whenever the reload flag is False, this out-of-sync prompt replaces the ready text,
        ' whatever job just ran.
        If SharedVars.wasReloadSucessfull = False Then
            setBackColour()
            ProgressBarX1.Text = "Revit is NOT in sync with MasterKey - Click for more Information..."
        End If
    End Sub

End Class
