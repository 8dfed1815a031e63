' Stamps newly added elements in a project document with the keynote number from a node the user
' has dropped, and records keynote data on user keynotes. setUpUpdater registers it with a trigger
' on keynote tag additions, so Execute receives the ids of the added tags. SharedVars carries the
' dropped node in and the ProcessedUpdaterOnce flag out. The node is cleared once an element is
' stamped, so later additions take the branch that only records data. displayWarning asks before a
' different existing number is overwritten, and a No answer ends the whole run.
Imports Autodesk.Revit
Imports Autodesk.Revit.ApplicationServices
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports System.Windows.Forms


Imports ES = Autodesk.Revit.DB.ExtensibleStorage

Public Class KNTagsUpdater
    Implements IUpdater
    ''' <summary>
    ''' Both ids are built from fixed GUIDs in the shared constructor, so GetUpdaterId reports the
    ''' same id in every session. That lets the IsUpdaterRegistered check in setUpUpdater recognise
    ''' an updater that is already registered.
    ''' </summary>
    Private Shared m_appId As AddInId
    Private Shared m_updaterId As UpdaterId

    Shared Sub New()
        m_appId = New AddInId(New System.Guid("f78aec42-4200-4111-ad0a-97accf4b9c2e"))
        m_updaterId = New UpdaterId(m_appId, New System.Guid("948bee13-f710-44e4-8f9f-4a15021b46c5"))
    End Sub

    ''' <summary>
    ''' Runs once per triggering change, with the ids of the added elements. Exceptions inside the
    ''' outer Try are swallowed. ProcessedUpdaterOnce is set on every normal exit, including the
    ''' early returns after a declined warning.
    ''' </summary>
    Public Sub Execute(data As UpdaterData) Implements IUpdater.Execute

        Call SharedCode.checkLic(2)
        Dim e As cl_kn_NextGenDoc

        'get keynote number from shared variable
        Try
            Dim doc As Autodesk.Revit.DB.Document = data.GetDocument()
            Dim ids As ICollection(Of ElementId)

            ' There are two paths. With a dropped node, added elements get its keynote number and
            ' then user keynote data is recorded. Without one, only the recording runs. Family
            ' documents are skipped on both paths.
            If Not SharedVars.SharedDroppedNode Is Nothing Then
                e = SharedVars.SharedDroppedNode.Tag

                If Not doc.IsFamilyDocument Then
                    ids = data.GetAddedElementIds()
                    SharedVars.timer_attempts = 500


                    For Each Id As ElementId In ids

                        Dim IndependantTag As Element = doc.GetElement(Id)

                        ' Each of the three keynote parameters goes through the same steps: read,
                        ' warn if different, write. If the element lacks the parameter, Parameter
                        ' returns Nothing. The read then throws into the inner Catch and the Set
                        ' throws into the outer one, so that parameter is skipped and the next is
                        ' tried.
                        Try
                            Try
                                Dim val As String = IndependantTag.Parameter(BuiltInParameter.KEY_VALUE).AsString
                                ' VB treats Nothing as equal to "", so a missing value and an
                                ' empty one both skip the prompt. Example: existing "A10" and
                                ' dropped "B20" give a prompt. Yes writes "B20". No returns at
                                ' once, leaving later parameters and ids unwritten and
                                ' SharedDroppedNode still set unless an earlier element cleared
                                ' it. An existing "B20" gives no prompt and is rewritten
                                ' unchanged.
                                If val <> "" Then
                                    'check if existing keynote is the same as new keynote
                                    If val <> e.KeynoteNo Then
                                        'throw error message
                                        If displayWarning(val, e.KeynoteNo) = False Then
                                            SharedVars.ProcessedUpdaterOnce = True
                                            Return
                                        End If
                                    End If
                                End If
                            Catch ex As Exception

                            End Try

                            IndependantTag.Parameter(BuiltInParameter.KEY_VALUE).Set(e.KeynoteNo)

                        Catch ex As Exception

                        End Try


                        ' Same steps for the keynote parameter. An element whose three values all
                        ' differ from the new number can prompt up to three times.
                        Try
                            Try
                                Dim val As String = IndependantTag.Parameter(BuiltInParameter.KEYNOTE_PARAM).AsString
                                If val <> "" Then
                                    'check if existing keynote is the same as new keynote
                                    If val <> e.KeynoteNo Then
                                        'throw error message
                                        If displayWarning(val, e.KeynoteNo) = False Then
                                            SharedVars.ProcessedUpdaterOnce = True
                                            Return
                                        End If
                                    End If
                                End If
                            Catch ex As Exception

                            End Try

                            IndependantTag.Parameter(BuiltInParameter.KEYNOTE_PARAM).Set(e.KeynoteNo)

                        Catch ex As Exception

                        End Try

                        ' Same steps for the reference keynote parameter. A No here returns even
                        ' though the first two parameters may already hold the new number.
                        Try
                            Try
                                Dim val As String = IndependantTag.Parameter(BuiltInParameter.REFERENCE_KEYNOTE).AsString
                                If val <> "" Then
                                    'check if existing keynote is the same as new keynote
                                    If val <> e.KeynoteNo Then
                                        'throw error message
                                        If displayWarning(val, e.KeynoteNo) = False Then
                                            SharedVars.ProcessedUpdaterOnce = True
                                            Return
                                        End If
                                    End If
                                End If
                            Catch ex As Exception

                            End Try

                            IndependantTag.Parameter(BuiltInParameter.REFERENCE_KEYNOTE).Set(e.KeynoteNo)

                        Catch ex As Exception

                        End Try
                        ' Cleared after the first element, so the next Execute takes the branch
                        ' without a dropped node. The remaining ids in this loop still use e,
                        ' which was read before clearing.
                        SharedVars.SharedDroppedNode = Nothing

                        Dim KeyParam As Parameter = Nothing

                        ' Built-in parameter looked up by an integer cast to BuiltInParameter.
                        ' Keynote data is written to the element only when this parameter exists
                        ' and its string is "User".
                        KeyParam = IndependantTag.Parameter(CType(-1140423, BuiltInParameter))


                        If Not KeyParam Is Nothing Then
                            If KeyParam.AsString = "User" Then

                                ' When no keynote info is found for the tag, the element is still
                                ' written with the "custom" parent, no GUID and empty number and
                                ' text. A failure while writing is ignored for that element only.
                                Dim keynoteInfo = SharedCode.getKNInfoFromTag(Id)
                                Try
                                    If Not keynoteInfo Is Nothing Then
                                        SharedCode.writeElementGUIDData(keynoteInfo.KeynoteParant, keynoteInfo.KeynoteGUID, doc.GetElement(Id), keynoteInfo.KeynoteNo, keynoteInfo.KeynoteText)
                                    Else
                                        SharedCode.writeElementGUIDData("custom", Nothing, doc.GetElement(Id), "", "")
                                    End If
                                Catch ex As Exception
                                End Try

                            End If
                        End If

                    Next

                End If

            Else


                If Not doc.IsFamilyDocument Then
                    ids = data.GetAddedElementIds()

                    For Each Id As ElementId In ids

                        Dim KeyParam As Parameter = Nothing
                        Dim TempTag As Element = doc.GetElement(Id)


                        ' Same lookup and write as on the dropped-node path, for additions made
                        ' with no dropped node pending.
                        KeyParam = TempTag.Parameter(CType(-1140423, BuiltInParameter))


                        If Not KeyParam Is Nothing Then
                            If KeyParam.AsString = "User" Then

                                Dim keynoteInfo = SharedCode.getKNInfoFromTag(Id)
                                Try
                                    If Not keynoteInfo Is Nothing Then
                                        SharedCode.writeElementGUIDData(keynoteInfo.KeynoteParant, keynoteInfo.KeynoteGUID, doc.GetElement(Id), keynoteInfo.KeynoteNo, keynoteInfo.KeynoteText)
                                    Else
                                        SharedCode.writeElementGUIDData("custom", Nothing, doc.GetElement(Id), "", "")
                                    End If
                                Catch ex As Exception
                                End Try

                            End If
                        End If

                    Next

                End If

            End If

        Catch ex As Exception

        End Try
        SharedVars.ProcessedUpdaterOnce = True
    End Sub

    ''' <summary>
    ''' Shows a modal Yes/No box and returns True only for Yes. Any other result counts as a
    ''' refusal.
    ''' </summary>
    Private Function displayWarning(ByVal oldtxt As String, ByVal newtxt As String) As Boolean
        Dim response = MessageBox.Show("You are about to replace Keynote " & oldtxt & " with new keynote " & newtxt & ".  This will effect all instances of this element in this project.  Are you sure you want to do this?", "Keynote Warning.", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        If response = System.Windows.Forms.DialogResult.Yes Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function GetAdditionalInformation() As String Implements IUpdater.GetAdditionalInformation
        Return "Dortedex - MasterKey"
    End Function

    Public Function GetChangePriority() As ChangePriority Implements IUpdater.GetChangePriority
        Return CType(14, ChangePriority)
    End Function

    ''' <summary>
    ''' Returns the shared id, so every instance of this class reports the same updater.
    ''' </summary>
    Public Function GetUpdaterId() As UpdaterId Implements IUpdater.GetUpdaterId
        Return m_updaterId
    End Function

    Public Function GetUpdaterName() As String Implements IUpdater.GetUpdaterName
        Return "MasterKey"
    End Function


End Class
