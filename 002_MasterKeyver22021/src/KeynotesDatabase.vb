Imports Autodesk.Revit.DB



''' <summary>
'''     Contains all Keynotes DB-related functions and data
''' </summary>
Friend NotInheritable Class KeynotesDatabase

    #Region " KeynotesDatabase Constructors and Destructor "

    Private Sub New()
    End Sub

    #End Region

    #Region " KeynotesDatabase Properties "

    ''' <summary>
    '''     Current Database version
    ''' </summary>
    Public Shared ReadOnly Property CurrentVersion As String
        Get
            ' Falls back to the current time when no server timestamp is set. In VB, Nothing also
            ' compares equal to "".
            Dim dbtime As String = Date.Now.ToString
            If Not mk_ServerSideDataUpdated = "" Then
                dbtime = mk_ServerSideDataUpdated
            End If

            ' Every read of this property writes a log line.
            Logger("Mkey Date Stamp =>  " & dbtime)
            Return dbtime
        End Get
    End Property

    #End Region

    #Region " KeynotesDatabase Methods "

    Public Shared Function IsValidDBKey(ByVal key As String) As Boolean
        ' The key is read as a Boolean. "True" or a nonzero number passes, "False" or "0" fails,
        ' and other text throws InvalidCastException.
        Return CBool(key)
    End Function

    ''' <summary>
    '''     Performs loading the new KeyBasedTree data into KeynotesDatabaseEntries
    '''     class.
    ''' </summary>
    ''' 
    ''' <param name="key">
    '''     Key
    ''' </param>
    ''' 
    ''' <param name="kdrlc">
    '''     KeyBasedTreeEntriesLoadContent object
    ''' </param>
    Public Shared Sub LoadKeynoteEntries(ByVal key As String, ByRef kdrlc As KeyBasedTreeEntriesLoadContent)
        If Not IsValidDBKey(key) Then
            Throw New ArgumentOutOfRangeException("key", key, "The specified key cannot be found in the database")
        End If

        If kdrlc Is Nothing Then
            Throw New ArgumentNullException("kdrlc")
        End If

        ' A failure on one entry is swallowed, so the remaining entries still load.
        For Each nodedocument In kn_NextGenDoc
            Try
                ' Entries marked "DuplicateWS" and deleted entries never reach the table.
                If Not nodedocument.KeynoteStatus = "DuplicateWS" Then 'we don't want duplicate ws keynotes in the Revit dtb
                    If Not nodedocument.KeynoteDeleted Then
                        ' A "Root" parent makes a top-level entry, and any other value becomes the
                        ' entry's parent key.
                        If nodedocument.KeynoteParant = "Root" Then
                            kdrlc.AddEntry(New KeynoteEntry(nodedocument.KeynoteNo, nodedocument.KeynoteText))
                        Else
                            kdrlc.AddEntry(New KeynoteEntry(nodedocument.KeynoteNo, nodedocument.KeynoteParant, nodedocument.KeynoteText))
                        End If
                    End If
                End If

            Catch ex As Exception

            End Try
        Next



    End Sub

#End Region

End Class
