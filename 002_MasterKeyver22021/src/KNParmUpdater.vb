' Copies keynote data onto elements that Revit's dynamic update mechanism reports as modified.
' Execute does nothing while the shared ManRefresh flag in SharedVars is True. For each modified
' id it looks up keynote information through SharedCode and writes it back with
' writeElementGUIDData. When no information is found, or the first write throws, it writes a
' "custom" entry with empty number and text instead. The updater's identity is a fixed
' AddInId/UpdaterId pair held in shared fields, and the other interface methods return constants.
Imports Autodesk.Revit.DB

Public Class KNParmUpdater
    Implements IUpdater

    ' declare m_appID and m_updaterID
    Shared m_appId As AddInId = New AddInId(New System.Guid("f78aec42-4200-4111-ad0a-97accf4b9c2e"))
    Shared m_updaterId As UpdaterId = New UpdaterId(m_appId, New System.Guid("24b3eaa1-b364-4051-bd40-37ab8f0ef599"))


    ' implement needed method of IUpdater interface
    Public Sub Execute(data As UpdaterData) Implements IUpdater.Execute
        ' get document
        Try
            ' ManRefresh is a SharedVars module member reached unqualified. When it is True the
            ' whole pass is skipped, so changes made while it is set are not handled here at all.
            If ManRefresh = False Then
                Dim doc As Document = data.GetDocument()
                Dim modifiedElementIds As ICollection(Of ElementId) = data.GetModifiedElementIds()
                For Each id As ElementId In modifiedElementIds
                    Dim eKNParameter As Parameter = Nothing
                    ' The element is read from SharedCode.cDoc but written through doc. If the id
                    ' is not found in cDoc, modifiedElement is Nothing and the next line throws. The
                    ' outer Catch then ends the pass for every remaining id.
                    Dim modifiedElement As Element = SharedCode.cDoc.GetElement(id)
                    ' A Nothing keynote parameter skips only this first branch. The second
                    ' parameter check below still runs for the same element.
                    eKNParameter = modifiedElement.Parameter(BuiltInParameter.KEYNOTE_PARAM)
                    If eKNParameter IsNot Nothing Then
                        ' Orphaned entries are left untouched. Any other type is written with its
                        ' parent, GUID, number and text. A Nothing result writes "custom" with a
                        ' Nothing GUID and empty number and text.
                        Dim labeled_ElementInfo As cl_kn_NextGenDoc = SharedCode.getKNInfoFromElement(id)
                        Try
                            If labeled_ElementInfo IsNot Nothing Then
                                If labeled_ElementInfo.KeynoteType = "Orphaned" Then
                                Else
                                    SharedCode.writeElementGUIDData(labeled_ElementInfo.KeynoteParant, labeled_ElementInfo.KeynoteGUID, doc.GetElement(id), labeled_ElementInfo.KeynoteNo, labeled_ElementInfo.KeynoteText)
                                End If
                            Else
                                SharedCode.writeElementGUIDData("custom", Nothing, doc.GetElement(id), "", "")
                            End If
                        Catch ex As Exception
                            ' This is a single retry using the "custom" fallback. A failure here
                            ' is swallowed, so the loop carries on to the second check for this
                            ' same element.
                            Try
                                SharedCode.writeElementGUIDData("custom", Nothing, doc.GetElement(id), "", "")
                            Catch ex2 As Exception
                            End Try
                        End Try
                    End If
                    Dim eORG As Parameter = Nothing
                    ' This is a separate lookup that casts a negative integer to BuiltInParameter.
                    ' Tag info is fetched only when that parameter's string is exactly "User"; any
                    ' other value, or a missing parameter, skips it.
                    eORG = modifiedElement.Parameter(CType(-1140423, BuiltInParameter))
                    If eORG IsNot Nothing Then
                        If eORG.AsString = "User" Then
                            ' Orphaned and Removed types are left as they are, other types are
                            ' written as in the element branch, and Nothing writes the custom
                            ' fallback. Unlike the first branch, an exception here gets no retry.
                            Dim labeled_RCTagInfo As cl_kn_NextGenDoc = SharedCode.getKNInfoFromTag(id)
                            Try
                                If labeled_RCTagInfo IsNot Nothing Then
                                    If labeled_RCTagInfo.KeynoteType = "Orphaned" Then
                                    ElseIf labeled_RCTagInfo.KeynoteType = "Removed" Then

                                    Else
                                        SharedCode.writeElementGUIDData(labeled_RCTagInfo.KeynoteParant, labeled_RCTagInfo.KeynoteGUID, doc.GetElement(id), labeled_RCTagInfo.KeynoteNo, labeled_RCTagInfo.KeynoteText)
                                    End If
                                Else
                                    SharedCode.writeElementGUIDData("custom", Nothing, doc.GetElement(id), "", "")
                                End If

                            Catch ex As Exception

                            End Try
                        End If
                    End If
                Next
            End If

        Catch ex As Exception

        End Try

    End Sub

    ' implement needed method of IUpdater interface
    Public Function GetAdditionalInformation() As String Implements IUpdater.GetAdditionalInformation
        Return "MasterKeyver2"
    End Function

    ' implement needed method of IUpdater interface
    Public Function GetChangePriority() As ChangePriority Implements IUpdater.GetChangePriority
        ' The returned priority is constant and determines where Revit places this updater among
        ' others when it runs them.
        Return ChangePriority.Views
    End Function

    ' implement needed method of IUpdater interface
    Public Function GetUpdaterId() As UpdaterId Implements IUpdater.GetUpdaterId
        ' This returns the shared id built when the type was initialised, so the value never
        ' differs between instances or calls.
        Return m_updaterId
    End Function

    ' implement needed method of IUpdater interface
    Public Function GetUpdaterName() As String Implements IUpdater.GetUpdaterName
        Return "Calnonor Update"
    End Function
End Class
