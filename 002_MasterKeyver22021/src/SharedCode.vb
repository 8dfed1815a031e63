' Shared helpers for a Revit add-in that links model keynotes to specification data fetched by an
' external connector executable. Two extensible-storage schemas, each found by a fixed GUID, store
' a keynote link on each element and a project GUID plus document name on the project information.
' Schema.Lookup only finds a schema that already exists in the session, so the create functions,
' or a loaded document that carries the schema, must come before any write or read. Remote data
' arrives by launching the connector, waiting for it to exit, then parsing the XML files it leaves
' in a per-instance temp folder. Parsing the project list sets NxtGenListofProjects, txtFormat and
' exclusions, and txtFormater then applies those while get_KN_NextGenDoc builds the keynote tree.
' Module-level globals such as ErrorCode, Registered, Lst_DocUsers, UnrelatedKNElements and the
' internet flags carry state between these calls.
Imports Autodesk.Revit.DB, Autodesk.Revit.DB.ExtensibleStorage, Autodesk.Revit.UI, System.IO, System.Windows.Forms, Microsoft

Module SharedCode

    ''' <summary>
    ''' Win32 GetWindowRect fills four 32-bit integers in the order left, top, right, bottom.
    ''' Marshalled into a System.Drawing.Rectangle, they land in X, Y, Width and Height, so the
    ''' Width and Height of the result hold the right and bottom screen coordinates, not sizes.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("user32.dll", EntryPoint:="GetWindowRect")>
    Private Function GetWindowRect(ByVal hWnd As IntPtr, ByRef rect As System.Drawing.Rectangle) As Boolean
    End Function

#Region " Setup Shared Parameters Schema"


    ''' <summary>
    ''' Builds the per-element keynote-link schema with four string fields that any add-in can read
    ''' and write. The finished schema is not kept; writeElementGUIDData and
    ''' getExistingMKRevitElements reach it again through Schema.Lookup with the same GUID, so this
    ''' must run first or they get Nothing. The field names are the exact keys those members pass to
    ''' GetField, so a rename must be made in all three places.
    ''' </summary>
    Public Sub createDataSchema()

        Try

            Dim sGuid As New Guid("985ab044-84d9-4a41-9fba-6da7025c8e4e")

            'create schema builder 
            Dim sb As New SchemaBuilder(sGuid)
            sb.SetReadAccessLevel(AccessLevel.Public)
            sb.SetWriteAccessLevel(AccessLevel.Public)
            sb.SetVendorId("CALRATO")
            sb.SetSchemaName("MasterKey")

            'create field1 for WSGUID with type String 
            Dim f1 As FieldBuilder = _
              sb.AddSimpleField("WS_GUID", GetType(String))
            f1.SetDocumentation("Work Section GUID")

            'create field2 for ClauseGuid 
            Dim f2 As FieldBuilder = _
            sb.AddSimpleField("Cluase_GUID", GetType(String))
            f2.SetDocumentation("Clause GUID")

            'create field3 for Clause KeyValue 
            Dim f3 As FieldBuilder = _
            sb.AddSimpleField("Cluase_KeyValue", GetType(String))
            f3.SetDocumentation("Clause KeyVale")

            Dim f4 As FieldBuilder = _
          sb.AddSimpleField("Cluase_KeyText", GetType(String))
            f4.SetDocumentation("Clause Key Text")

            'finish to build a Schema.
            Dim s As Schema = sb.Finish()

        Catch ex As Exception
            ' On failure the user sees two message boxes, the message and then the stack trace,
            ' and the schema is simply not created.
            MsgBox(ex.Message)
            MsgBox(ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Attaches a new entity of the keynote-link schema to selFam, holding the work-section GUID,
    ''' the optional clause GUID, the key value and the key text. The call changes the document, so
    ''' the caller must already hold an open transaction. Any exception, including one from a
    ''' missing schema or a missing transaction, goes to the journal through Logger and is not
    ''' rethrown.
    ''' </summary>
    Public Sub writeElementGUIDData(ByVal WSGUID As String, ByVal clauseGUID As String, _
                                    ByVal selFam As Element, ByVal keyValue As String, ByVal keyText As String)

        Try

            'Get schema by guid
            Dim sGuid As New Guid("985ab044-84d9-4a41-9fba-6da7025c8e4e")

            ' Lookup returns Nothing when no schema with this GUID exists in the session; the
            ' Entity constructor then throws and the Catch logs the error.
            Dim mkSchema As Schema = Schema.Lookup(sGuid)

            ' Instanciate the Entity 
            Dim e As Entity = New Entity(mkSchema)

            ' Get the Field from the schema
            Dim f1 As Field = mkSchema.GetField("WS_GUID")

            e.Set(Of String)(f1, WSGUID)


            ' Get the Guid Schema then set the data
            If clauseGUID Is Nothing Then
            Else
                ' The clause GUID field is set only for a non-empty value, so a Nothing or empty
                ' clauseGUID leaves that field unset rather than storing an empty string.
                If clauseGUID <> "" Then
                    Dim f2 As Field = mkSchema.GetField("Cluase_GUID")
                    e.Set(Of String)(f2, clauseGUID)
                End If
            End If


            Dim f3 As Field = mkSchema.GetField("Cluase_KeyValue")
            e.Set(Of String)(f3, keyValue)

            Dim f4 As Field = mkSchema.GetField("Cluase_KeyText")
            e.Set(Of String)(f4, keyText)
            ' SetEntity stores the entity under its schema on the element and replaces any entity
            ' of the same schema written earlier, so an element holds at most one keynote link.
            selFam.SetEntity(e)

            Logger("Shared Code line 101 -> " & vbCrLf & vbCrLf & "Added GUIDData to Element " & selFam.Name _
                & vbCrLf & " WSGUID -> " & WSGUID & vbCrLf & "ClauseGUId -> " & clauseGUID & vbCrLf & _
                "KeyValue -> " & keyValue & " -" & keyText)
        Catch ex As Exception
            Logger(ex.Message)
            Logger(ex.StackTrace)
        End Try

    End Sub

    ''' <summary>
    ''' Returns the DBKey entry from the reference information of the keynote table's external
    ''' resource. If the table has no external resource reference, or the dictionary has no DBKey,
    ''' the exception is caught and the fixed string "1" is returned instead, so a real key of "1"
    ''' looks the same as a failure.
    ''' </summary>
    Public Function getDBIDfromProject(doc As Document) As String
        Try
            Dim kt As KeynoteTable = KeynoteTable.GetKeynoteTable(doc)
            Dim er As ExternalResourceReference = kt.GetExternalResourceReference(ExternalResourceTypes.BuiltInExternalResourceTypes.KeynoteTable)

            Dim sr As Dictionary(Of String, String)

            sr = er.GetReferenceInformation()
            Return sr("DBKey")
        Catch ex As Exception
            Return "1"
        End Try
    End Function

    ''' <summary>
    ''' Builds the project-level schema with two string fields, PJ_GUID and PJ_DocName. The function
    ''' has no declared return type, so it returns Object: the finished Schema on success, or
    ''' Nothing after the error has been shown in two message boxes.
    ''' </summary>
    Public Function createPDataSchema()
        Try
            Dim PsGuid As New Guid("8d55f1d4-6d0e-4614-90da-f2ebed270eea")

            'create schema builder
            Dim psb As New SchemaBuilder(PsGuid)
            psb.SetReadAccessLevel(AccessLevel.Public)
            psb.SetWriteAccessLevel(AccessLevel.Public)
            psb.SetVendorId("CALRATO")
            psb.SetSchemaName("DorteDexPJGUID")

            'create first field with type String  
            Dim pf1 As FieldBuilder = psb.AddSimpleField("PJ_GUID", GetType(String))
            pf1.SetDocumentation("PJ GUID")


            Dim pf2 As FieldBuilder = psb.AddSimpleField("PJ_DocName", GetType(String))
            pf2.SetDocumentation("PJ DocName")


            'create the Schema
            Dim pschema As Schema = psb.Finish()
            Return pschema

        Catch ex As Exception
            MsgBox(ex.Message)
            MsgBox(ex.StackTrace)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Writes the project GUID and the document name into a new entity of the project schema on the
    ''' given ProjectInfo element. This changes the document, so it needs an open transaction, which
    ''' setSpecGUIDtoProject supplies. Errors are shown in message boxes and swallowed, so the
    ''' caller still reaches its commit.
    ''' </summary>
    Public Sub writePGUIDData(ByVal PGUID As String, ByVal PI As ProjectInfo, ByVal DocName As String)

        Try

            Dim pESGuid As New Guid("8d55f1d4-6d0e-4614-90da-f2ebed270eea")

            Dim pschema As Schema = Schema.Lookup(pESGuid)

            Dim pe As New Entity(pschema)

            Dim pf1 As Field = pschema.GetField("PJ_GUID")
            pe.[Set](Of String)(pf1, PGUID)

            PI.SetEntity(pe)

            Dim pf2 As Field = pschema.GetField("PJ_DocName")
            pe.[Set](Of String)(pf2, DocName)

            ' The entity is stored again after PJ_DocName is added, so the element ends up holding
            ' both fields; the earlier SetEntity call stored only PJ_GUID.
            PI.SetEntity(pe)

        Catch ex As Exception
            MsgBox(ex.Message)
            MsgBox(ex.StackTrace)
        End Try
    End Sub
#End Region

#Region "Read Shared Parameters"
    ''' <summary>
    ''' Reads PJ_GUID from the active document's project information. As a side result, it fills the
    ''' ByRef PJName with "ProjName - SpecName" taken from the matching entry in
    ''' NxtGenListofProjects. If several projects match, the last one wins; if none match or the
    ''' list is Nothing, PJName keeps the caller's value. Any exception, for example from a schema
    ''' that is not loaded, makes the function return Nothing.
    ''' </summary>
    Public Function readPGUIDData(ByRef PJName As String) As String
        Try
            Dim rValue As String
            Dim pinfo As ProjectInfo = get_cDoc.ProjectInformation

            Dim PESGuid As New Guid("8d55f1d4-6d0e-4614-90da-f2ebed270eea")
            Dim oSs As Schema = Schema.Lookup(PESGuid)

            Dim oE As Entity = pinfo.GetEntity(oSs)

            rValue = oE.Get(Of String)(oSs.GetField("PJ_GUID"))
            If NxtGenListofProjects IsNot Nothing Then
                Dim plst = From vp As cl_Projects In NxtGenListofProjects Where vp.GUID = rValue Select vp

                For Each p In plst
                    PJName = p.ProjName & " - " & p.SpecName
                Next

            End If
            Return rValue

        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Does the same read as readPGUIDData, but on a document the caller passes in and without the
    ''' project-name lookup; any failure returns Nothing.
    ''' </summary>
    Public Function readPGUIDDataFromNamedDoc(ByVal doc As Document) As String
        Try

            Dim pinfo As ProjectInfo = doc.ProjectInformation

            Dim PESGuid As New Guid("8d55f1d4-6d0e-4614-90da-f2ebed270eea")
            Dim oSs As Schema = Schema.Lookup(PESGuid)

            Dim oE As Entity = pinfo.GetEntity(oSs)

            Dim rValue As String = oE.Get(Of String)(oSs.GetField("PJ_GUID"))

            Return rValue
        Catch ex As Exception
            Return Nothing
        End Try
    End Function


#End Region

    ''' <summary>
    ''' Opens a transaction on the active document around writePGUIDData so that the
    ''' extensible-storage write is allowed. writePGUIDData catches its own errors, so the
    ''' transaction is committed even when the write failed. Only errors from getting the document
    ''' or starting the transaction, such as another transaction already being open, reach this
    ''' Catch.
    ''' </summary>
    Public Sub setSpecGUIDtoProject(ByVal specGUID As String, ByVal docName As String)
        Try
            Dim pI As ProjectInfo = formapp.ActiveUIDocument.Document.ProjectInformation

            Dim myTran As New Transaction(formapp.ActiveUIDocument.Document, "Set Spec GUID")
            myTran.Start()
            writePGUIDData(specGUID, pI, docName)
            myTran.Commit()
        Catch ex As Exception
            MsgBox(ex.Message)
            MsgBox(ex.StackTrace)
        End Try

    End Sub

#Region "Boring Stuff"


    ''' <summary>
    ''' Turns the global ErrorCode, as set by checkLic, into a failed-login dialog and a False
    ''' result. Codes 2 to 5 each call TD_FailedLogin with a numbered reason and the stored user
    ''' name, and pass typeCheck through to choose the dialog text. Any other value, including 1,
    ''' returns True without showing anything.
    ''' </summary>
    Public Function showErrorDialog(ByVal typeCheck As Integer) As Boolean ' 1 = Launching MasterKey, 2 = Just before info is actually inserted, 
        Dim errorCodeStr As String = Nothing
        If ErrorCode = 5 Then
            TD_FailedLogin("5. Not Subscribed: " & " UserName " & My.Settings.sUserName, typeCheck)
            Return False
        ElseIf ErrorCode = 4 Then
            TD_FailedLogin("4. Authentication Failed: " & " UserName " & My.Settings.sUserName, typeCheck)
            Return False
        ElseIf ErrorCode = 3 Then
            TD_FailedLogin("3. System exception: " & " UserName " & My.Settings.sUserName, typeCheck)
            Return False
        ElseIf ErrorCode = 2 Then
            TD_FailedLogin("2. Total Failure: " & " UserName " & My.Settings.sUserName, typeCheck)
            Return False
        Else
            Return True
        End If
    End Function


    ''' <summary>
    ''' Checks the subscription by running the connector executable with the "Doc" command, then
    ''' reading the outcome it writes to MKProjLst.xml in this instance's temp folder. The result
    ''' goes into the globals ErrorCode and Registered, not into a return value.
    ''' getProjectListFromNextGen runs the same command and reads the same file to get the project
    ''' list.
    ''' </summary>
    Public Sub checkLic(ByVal typeCheck As Integer)
        ' ErrorCode 1 = pass

        Try

            Dim connPath As String = My.Settings.sInstallFolder & revitVer
            Dim tempFile As String = My.Computer.FileSystem.SpecialDirectories.Temp & "\masterKey\" & RevitInstanceGUID
            ' Spaces become "*" so the temp path stays a single token in the space-separated
            ' argument string. getProjectListFromNextGen reverses this before reading the file.
            ' User name and password are sent as separate tokens too, so neither may contain a
            ' space. Backslashes become "/" (a path separator for both systems): Mono's process
            ' start reads a backslash in the argument string as an escape and drops it.
            Dim arg1 As String = tempFile.Replace(" ", "*").Replace("\", "/")

            Dim arg As String = "Doc " & My.Settings.sUserName & " " & My.Settings.sPassword & " " & arg1

            Dim procStartInfo As New ProcessStartInfo(connPath & "\SelneTix.exe", arg)
            procStartInfo.UseShellExecute = False
            procStartInfo.CreateNoWindow = True
            Dim ExProc As New Process
            ExProc.StartInfo = procStartInfo
            ExProc.Start()
            ' WaitForExit blocks the calling thread until the connector exits, with no timeout.
            ExProc.WaitForExit()

            If ExProc.ExitCode = 0 Then

                Dim fpath As String = tempFile & "\MKProjLst.xml"
                ' If the connector exits with code 0 but writes no file, ErrorCode and Registered
                ' keep their previous values and the dialog check below uses the old Registered.
                If File.Exists(fpath) Then
                    Dim xmlDataDoc As New Xml.XmlDocument
                    xmlDataDoc.Load(fpath)
                    Dim xmlProjectNodes As Xml.XmlNodeList = xmlDataDoc.SelectNodes("SpecDataResponse")

                    ' pull in info from each node

                    For Each xNode As Xml.XmlNode In xmlProjectNodes

                        ' Only the first OutcomeID child of each SpecDataResponse node is read,
                        ' because Exit For ends the inner loop after it. Values 2 to 5 set
                        ' ErrorCode and clear Registered, and 1 sets Registered. Any other text
                        ' leaves both globals as they were.
                        For Each xInstNode As Xml.XmlNode In xNode.ChildNodes

                            If xInstNode.Name = "OutcomeID" Then

                                If xInstNode.InnerText = "5" Then ' we have failure with an authentication code
                                    ErrorCode = 5
                                    Registered = False
                                ElseIf xInstNode.InnerText = "4" Then
                                    ErrorCode = 4
                                    Registered = False
                                ElseIf xInstNode.InnerText = "3" Then
                                    ErrorCode = 3
                                    Registered = False
                                ElseIf xInstNode.InnerText = "2" Then
                                    ErrorCode = 2
                                    Registered = False
                                ElseIf xInstNode.InnerText = "1" Then
                                    ErrorCode = 1
                                    Registered = True
                                End If
                                Exit For
                            End If

                        Next
                    Next

                End If
                ' The dialog is shown only when registration failed, and its Boolean result is not
                ' used here.
                If Registered = False Then showErrorDialog(typeCheck)
            Else
                ' no internet connection found.
                If IsConnectionAvailable() = False Then
                End If
                ' A non-zero exit code always marks the user as unregistered.
                ' IsConnectionAvailable above is called only for its side effects, probing the
                ' network and possibly showing a connection dialog, and its result is ignored.
                Registered = False
            End If
        Catch ex As Exception
            ' Any exception, such as a missing connector executable or malformed XML, is reported
            ' through errorReport and also clears Registered.
            errorReport(ex)
            Registered = False
        End Try


    End Sub


#End Region

#Region "KN Data Funcitons"

    ''' <summary>
    ''' Resolves the keynote on an element's KEYNOTE_PARAM to its entry in the global kn_NextGenDoc
    ''' list. The string "Orphaned" gives a new placeholder whose KeynoteType is "Orphaned".
    ''' Otherwise an entry is returned only when exactly one item has that KeynoteNo; zero or
    ''' several matches give Nothing. A missing element or parameter throws, and that also returns
    ''' Nothing.
    ''' </summary>
    Public Function getKNInfoFromElement(id As ElementId) As cl_kn_NextGenDoc
        Try
            Dim e As Element = formdoc.GetElement(id)

            Dim ownerKNStr As String = e.Parameter(BuiltInParameter.KEYNOTE_PARAM).AsString

            If ownerKNStr = "Orphaned" Then
                Dim c As New cl_kn_NextGenDoc
                c.KeynoteType = "Orphaned"
                Return c
            Else
                Dim kNlst = From vp As cl_kn_NextGenDoc In kn_NextGenDoc Where vp.KeynoteNo = ownerKNStr Select vp

                If kNlst.Count = 0 Then
                    Return Nothing
                ElseIf kNlst.Count = 1 Then
                    ' The loop body returns on its first pass, which hands back the single match.
                    For Each c In kNlst
                        Return c
                    Next
                Else
                    Return Nothing
                End If
            End If


        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Works like getKNInfoFromElement for tags, but the keynote string comes from KEY_VALUE, and
    ''' both "Orphaned" and "Removed" produce placeholders with the matching KeynoteType. The lookup
    ''' and the Nothing rules are otherwise the same.
    ''' </summary>
    Public Function getKNInfoFromTag(id As ElementId) As cl_kn_NextGenDoc
        Try
            Dim e As Element = formdoc.GetElement(id)

            Dim ownerKNStr As String = e.Parameter(BuiltInParameter.KEY_VALUE).AsString

            If ownerKNStr = "Orphaned" Then
                Dim c As New cl_kn_NextGenDoc
                c.KeynoteType = "Orphaned"
                Return c
            ElseIf ownerKNStr = "Removed" Then
                Dim c As New cl_kn_NextGenDoc
                c.KeynoteType = "Removed"
                Return c
            Else
                Dim kNlst = From vp As cl_kn_NextGenDoc In kn_NextGenDoc Where vp.KeynoteNo = ownerKNStr Select vp

                If kNlst.Count = 0 Then
                    Return Nothing
                ElseIf kNlst.Count = 1 Then
                    For Each c In kNlst
                        Return c
                    Next
                Else
                    Return Nothing
                End If
            End If


        Catch ex As Exception
            Return Nothing
        End Try
    End Function

#End Region

#Region "Logic Rules"

    ''' <summary>
    ''' Scans the element types, materials and independent tags of the active document for entities
    ''' of the keynote-link schema. Elements whose Cluase_GUID holds something other than "custom"
    ''' become cl_ExistingRevitElements in the returned list, each with an owner name for
    ''' worksharing checks. When NewReconcileClicked is set, elements with an empty or "custom"
    ''' clause GUID that still carry a keynote string go to the global UnrelatedKNElements instead.
    ''' Every per-element failure is swallowed, so an element that cannot be read is left out.
    ''' </summary>
    Public Function getExistingMKRevitElements() As List(Of cl_ExistingRevitElements)
        Dim s As New List(Of cl_ExistingRevitElements)

        Dim col As FilteredElementCollector = New FilteredElementCollector(get_cDoc)
        Dim eidset As ICollection(Of ElementId) = col.OfClass(GetType(IndependentTag)).ToElementIds()

        ' The filter passes element types or anything in the materials category. Tags are added
        ' separately below because IndependentTag instances are not element types.
        Dim elemfilter As ElementFilter = New LogicalOrFilter( _
            New ElementIsElementTypeFilter(), New ElementCategoryFilter(BuiltInCategory.OST_Materials))

        Dim collector2 As FilteredElementCollector = _
                         New FilteredElementCollector(formapp.ActiveUIDocument.Document)


        collector2.WherePasses(elemfilter)

        Try
            ' UnionWith folds the tag collector into collector2; if it throws, the scan still runs
            ' over types and materials only.
            collector2.UnionWith(col.OfClass(GetType(IndependentTag)))
        Catch ex As Exception

        End Try

        Logger("Dortedex Final Elements count => " & collector2.Count.ToString)
        ' The global list is emptied on every call, so after the scan it holds only this call's
        ' findings, and it stays empty when NewReconcileClicked is False.
        UnrelatedKNElements.Clear()
        Logger("UnrelatedKNElements.Clear")
        For Each f As Element In collector2
            ' try get the GUIDData
            Try

                Dim schemaGuid As Guid = New Guid("985ab044-84d9-4a41-9fba-6da7025c8e4e")
                Dim entity1 As Entity = f.GetEntity(Schema.Lookup(schemaGuid))
                Dim WS_GUID As String = ""
                Dim Cluase_GUID As String = ""
                Dim Cluase_KeyValue As String = ""
                Dim Cluase_KeyText As String = ""

                ' Each field is read in its own Try, so one field that cannot be read leaves only
                ' that string empty while the others are still read.
                Try
                    WS_GUID = entity1.Get(Of String)(Schema.Lookup(schemaGuid).GetField("WS_GUID"))
                Catch ex As Exception

                End Try

                Try
                    Cluase_GUID = entity1.Get(Of String)(Schema.Lookup(schemaGuid).GetField("Cluase_GUID"))
                Catch ex As Exception

                End Try

                Try
                    Cluase_KeyValue = entity1.Get(Of String)(Schema.Lookup(schemaGuid).GetField("Cluase_KeyValue"))
                Catch ex As Exception

                End Try

                Try
                    Cluase_KeyText = entity1.Get(Of String)(Schema.Lookup(schemaGuid).GetField("Cluase_KeyText"))
                Catch ex As Exception

                End Try


                ' Three cases follow. A real clause GUID records a linked element. A "custom"
                ' GUID, or an empty one, which includes every element whose reads all failed, may
                ' record an unrelated keynote element during a reconcile.
                If Cluase_GUID <> "" Then
                    If Cluase_GUID <> "custom" Then

                        Dim owner As String = ""
                        ' Owner resolution: in a non-workshared file the current user owns
                        ' everything. In a workshared file, GetCheckoutStatus writes the owning
                        ' user into owner; when another user holds the element that name is kept,
                        ' and otherwise the current user name is used. If the call throws, owner
                        ' keeps the value it had, which may be empty.
                        If Not formdoc.IsWorkshared Then
                            owner = formapp.Application.Username
                        Else
                            Try
                                Dim cstat As CheckoutStatus = WorksharingUtils.GetCheckoutStatus(formdoc, f.Id, owner)
                                If cstat = CheckoutStatus.OwnedByOtherUser Then
                                Else
                                    owner = formapp.Application.Username
                                    'go on as before
                                End If

                            Catch ex As Exception

                            End Try
                        End If
                        Dim c As New cl_ExistingRevitElements
                        c.ElementName = f.Name
                        c.ElementID = f.Id
                        c.KeynoteNo = Cluase_KeyValue
                        c.KeynoteText = Cluase_KeyText
                        c.KeynoteWSGUID = WS_GUID
                        c.KeynoteClauseGUID = Cluase_GUID
                        c.OwnerName = owner
                        c.Cat = f.Category.Name
                        Try
                            ' The implicit conversion to FamilySymbol throws for any element that
                            ' is not one, such as a material, a tag or another kind of type. The
                            ' Catch then leaves FamilyName unset; the same pattern is used for the
                            ' unrelated items below.
                            Dim famSym As FamilySymbol = f
                            c.FamilyName = famSym.FamilyName
                        Catch ex As Exception

                        End Try

                        s.Add(c)
                    Else

                        ' For a "custom" clause GUID, unrelated keynote elements are collected
                        ' only during a reconcile.
                        If NewReconcileClicked Then
                            ' Elements whose category id equals OST_KeynoteTags are skipped. The id
                            ' string is converted to a number for the comparison. Elements with no
                            ' Category throw here, and the outer Try skips them.
                            If Not f.Category.Id.ToString = BuiltInCategory.OST_KeynoteTags Then
                                Dim ownerKNStr As String = ""


                                ' The keynote string comes from the first non-empty value among
                                ' KEY_VALUE, KEYNOTE_NUMBER and KEYNOTE_PARAM. A parameter the
                                ' element lacks makes Parameter return Nothing, so AsString throws
                                ' and the exception is caught. A Nothing from AsString compares
                                ' equal to "" in Visual Basic, so it also falls through to the
                                ' next parameter.
                                Try
                                    ownerKNStr = f.Parameter(BuiltInParameter.KEY_VALUE).AsString
                                Catch ex As Exception

                                End Try

                                Try
                                    If ownerKNStr = "" Then
                                        ownerKNStr = f.Parameter(BuiltInParameter.KEYNOTE_NUMBER).AsString
                                    End If
                                Catch ex As Exception

                                End Try

                                Try
                                    If ownerKNStr = "" Then
                                        ownerKNStr = f.Parameter(BuiltInParameter.KEYNOTE_PARAM).AsString
                                    End If
                                Catch ex As Exception

                                End Try


                                ' Only elements that actually carry a keynote string are recorded;
                                ' this branch does not set Cat, while the empty-GUID branch below
                                ' does.
                                If ownerKNStr <> "" Then


                                    Dim ufItem As New cl_ExistingUnrelatedKNRevitElements
                                    ufItem.ElementName = f.Name

                                    Try
                                        Dim famSym As FamilySymbol = f
                                        ufItem.familyname = famSym.FamilyName
                                    Catch ex As Exception

                                    End Try

                                    ufItem.ElementID = f.Id
                                    ufItem.KeynoteNo = ownerKNStr
                                    UnrelatedKNElements.Add(ufItem)
                                End If
                            End If
                        End If

                    End If
                Else

                    ' An empty clause GUID goes through the same collection as the "custom" case
                    ' above: it runs only during a reconcile, skips keynote tags and uses the same
                    ' parameter fallback order.
                    If NewReconcileClicked Then

                        If Not f.Category.Id.ToString = BuiltInCategory.OST_KeynoteTags Then

                            Dim ownerKNStr As String = ""

                            Try
                                ownerKNStr = f.Parameter(BuiltInParameter.KEY_VALUE).AsString
                            Catch ex As Exception

                            End Try

                            Try
                                If ownerKNStr = "" Then
                                    ownerKNStr = f.Parameter(BuiltInParameter.KEYNOTE_NUMBER).AsString
                                End If
                            Catch ex As Exception

                            End Try

                            Try
                                If ownerKNStr = "" Then
                                    ownerKNStr = f.Parameter(BuiltInParameter.KEYNOTE_PARAM).AsString
                                End If
                            Catch ex As Exception

                            End Try


                            If ownerKNStr <> "" Then
                                Dim ufItem As New cl_ExistingUnrelatedKNRevitElements
                                ufItem.ElementName = f.Name
                                ufItem.ElementID = f.Id
                                ufItem.KeynoteNo = ownerKNStr

                                Try
                                    Dim famSym As FamilySymbol = f
                                    ufItem.familyname = famSym.FamilyName
                                Catch ex As Exception

                                End Try

                                ufItem.Cat = f.Category.Name

                                UnrelatedKNElements.Add(ufItem)

                            End If
                        End If
                    End If
                End If

            Catch ex As Exception

            End Try
        Next

        ' Only linked elements are returned; unrelated ones are passed back through the
        ' UnrelatedKNElements global.
        Return s

    End Function

    ''' <summary>
    ''' Returns the active UI document's Document, or Nothing when there is no active document,
    ''' because reaching through the missing ActiveUIDocument throws and the Catch handles it.
    ''' </summary>
    Public Function get_cDoc() As Document
        Try
            Dim myDoc As Document = formapp.ActiveUIDocument.Document
            Return myDoc
        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Alias for get_cDoc.
    ''' </summary>
    Public Function cDoc() As Document
        Return get_cDoc()
    End Function

    ''' <summary>
    ''' Flattens the active document's keynote table into cl_kn_CurrentDoc items, copying the key,
    ''' text and parent key of each entry from GetKeyBasedTreeEntries in that order. Nothing is
    ''' caught here, so any exception reaches the caller.
    ''' </summary>
    Public Function get_KN_CurrentDoc() As List(Of cl_kn_CurrentDoc)
        Dim result As New List(Of cl_kn_CurrentDoc)
        Dim ktable As KeynoteTable = KeynoteTable.GetKeynoteTable(formapp.ActiveUIDocument.Document)


        For Each knote As KeynoteEntry In ktable.GetKeyBasedTreeEntries()
            Dim konot As New cl_kn_CurrentDoc
            konot.KeynoteNo = knote.Key
            konot.KeynoteText = knote.KeynoteText
            konot.KeynoteParant = knote.ParentKey
            result.Add(konot)

        Next
        Return result

    End Function

    ''' <summary>
    ''' Turns the KeynoteDisplayExceptions node into "PrecedingChar|ExceptionText" strings, the
    ''' format that processExclusions and checkpreChar split on "|". A child that lacks either
    ''' element throws before exclusions is assigned, so the previous exclusions list stays in
    ''' effect; the caller swallows that exception.
    ''' </summary>
    Private Sub get_Exclusions(ByVal n As Xml.XmlNode)
        Logger("Getting Exceptions")
        Dim explst As New List(Of String)
        For Each cNode As Xml.XmlNode In n
            Dim preChar As String = cNode.SelectSingleNode("PrecedingChar").InnerText
            Dim tStr As String = cNode.SelectSingleNode("ExceptionText").InnerText
            Dim aStr As String = preChar & "|" & tStr
            explst.Add(aStr)

            Logger(aStr)
        Next
        exclusions = explst
    End Sub

    ''' <summary>
    ''' Parses full_&lt;guid&gt;.xml from this instance's temp folder into a flat list that encodes
    ''' a tree through KeynoteParant. The tree holds work sections under "Root", their clauses, the
    ''' clauses' custom entries, and then a "Project Keynotes" root with the user's custom keynotes.
    ''' All texts pass through txtFormater, so txtFormat and exclusions should be loaded first.
    ''' Fields of each XML record are read by position, so a record that is too short throws and
    ''' ends the whole parse.
    ''' </summary>
    Public Function get_KN_NextGenDoc(guid As String) As List(Of cl_kn_NextGenDoc)
        Dim result As New List(Of cl_kn_NextGenDoc)
        Dim tempFile As String = My.Computer.FileSystem.SpecialDirectories.Temp & "\masterKey\" & RevitInstanceGUID.Replace(" ", "*")

        Dim xmlDataDoc As New Xml.XmlDocument
        xmlDataDoc.Load(tempFile & "\full_" & guid & ".xml")

        Dim xmlProjectNodes As Xml.XmlNodeList = xmlDataDoc.SelectNodes("SpecDataResponse/SpecData/Specification/WorkSections")

        For Each xNode As Xml.XmlNode In xmlProjectNodes

            Dim wsdata As List(Of String)
            For Each xInstNode As Xml.XmlNode In xNode.ChildNodes
                wsdata = New List(Of String)
                For Each xsNode As Xml.XmlElement In xInstNode.ChildNodes
                    wsdata.Add(xsNode.InnerText)
                Next
                ' Work-section fields by position: 0 is the GUID, 1 and 2 are joined into the
                ' keynote number, and 3 is the text. A section whose field 1 starts with "1" is
                ' left out together with all its clauses.
                If wsdata(1).StartsWith("1") Then
                Else

                    Dim status As String = ""

                    ' A repeated work-section number marks the earlier entry, its clauses and the
                    ' children of those clauses as "DuplicateWS". Through the status variable, the
                    ' new section and everything added under it get the same status.
                    Dim dupItems = From vp As cl_kn_NextGenDoc In result Where vp.KeynoteNo = wsdata(1) & wsdata(2) Select vp

                    If dupItems.Count > 0 Then
                        status = "DuplicateWS"

                        For Each dItem In dupItems
                            dItem.KeynoteStatus = "DuplicateWS"
                            Dim ceItems = From vp As cl_kn_NextGenDoc In result Where vp.KeynoteParant = dItem.KeynoteNo Select vp
                            For Each ce In ceItems
                                ce.KeynoteStatus = "DuplicateWS"
                                Dim pItems = From vp As cl_kn_NextGenDoc In result Where vp.KeynoteParant = ce.KeynoteNo Select vp
                                For Each p In pItems
                                    p.KeynoteStatus = "DuplicateWS"
                                Next
                            Next
                        Next

                    End If


                    Dim c = New cl_kn_NextGenDoc
                    c.KeynoteNo = wsdata(1) & wsdata(2)
                    c.KeynoteText = txtFormater(wsdata(3))
                    c.KeynoteParant = "Root"
                    c.KeynoteGUID = wsdata(0)
                    c.KeynoteType = "WS"
                    c.KeynoteStatus = status


                    result.Add(c)

                    For Each xcNodes As Xml.XmlNode In xInstNode.ChildNodes
                        If xcNodes.Name = "Clauses" Then
                            For Each xCNode As Xml.XmlNode In xcNodes.ChildNodes
                                Dim csubdata As New List(Of String)
                                Dim lastField As Xml.XmlElement = Nothing
                                For Each xCSNode As Xml.XmlElement In xCNode.ChildNodes
                                    csubdata.Add(xCSNode.InnerText)
                                    lastField = xCSNode
                                Next

                                Dim ch = New cl_kn_NextGenDoc
                                ' A clause number is the section number, then the literal "_4.",
                                ' then clause field 1. For section "F10" and clause field "2" the
                                ' key is "F10_4.2", which is also the KeynoteParant of that
                                ' clause's custom entries.
                                ch.KeynoteNo = c.KeynoteNo & "_4." & csubdata(1)
                                ch.KeynoteText = txtFormater(csubdata(2))
                                ch.KeynoteParant = c.KeynoteNo
                                ch.KeynoteGUID = csubdata(0)
                                ch.KeynoteType = "Clause"
                                ch.KeynoteStatus = status
                                result.Add(ch)

                                ' A clause with exactly four fields has custom entries nested
                                ' under its last field. Custom-entry fields by position are 0
                                ' GUID, 1 number, 2 text, 3 timestamp, 4 person GUID, 5 deleted
                                ' flag and 7 a skip flag.
                                If csubdata.Count = 4 Then
                                    For Each ccNode As Xml.XmlNode In lastField.ChildNodes

                                        Dim custdata As New List(Of String)
                                        For Each xccNode As Xml.XmlElement In ccNode.ChildNodes
                                            custdata.Add(xccNode.InnerText)
                                        Next


                                        Try

                                            ' Continue For skips this custom entry when field 7 is
                                            ' "true". An entry with fewer than eight fields throws
                                            ' here; the exception is caught and the entry is kept.
                                            If custdata(7) = "true" Then Continue For
                                        Catch ex As Exception

                                        End Try
                                        Dim cuc = New cl_kn_NextGenDoc

                                        cuc.KeynoteNo = txtFormater(custdata(1))
                                        cuc.KeynoteText = txtFormater(custdata(2))
                                        cuc.KeynoteParant = c.KeynoteNo & "_4." & csubdata(1)
                                        cuc.KeynoteGUID = custdata(0)

                                        ' Only the exact lower-case text "true" marks the entry as
                                        ' deleted; the user-custom loop below compares with "True"
                                        ' instead.
                                        If custdata(5) = "true" Then
                                            cuc.KeynoteDeleted = True
                                        Else

                                            cuc.KeynoteDeleted = False
                                        End If

                                        cuc.KeynoteType = "CBICustom"
                                        cuc.KeynoteStatus = status

                                        ' The timestamp is made readable by turning the ISO "T"
                                        ' separator into a space and cutting everything from the
                                        ' first "+", which drops a positive UTC offset. A negative
                                        ' offset or a "Z" suffix is left in place.
                                        Dim sd As String = custdata(3)
                                        sd = sd.Replace("T", " ")
                                        Dim n As Integer = sd.IndexOf("+")
                                        If n > -1 Then sd = sd.Remove(n, sd.Length - n)

                                        cuc.dateModified = sd
                                        cuc.PersonModified = custdata(4)
                                        result.Add(cuc)
                                    Next
                                End If
                            Next
                        End If
                    Next

                End If
            Next
        Next

        ' Fixed root for the user's own keynotes. Its number goes through txtFormater exactly like
        ' the parent key of each user keynote below, so both end up with the same casing and the
        ' children attach to it.
        Dim ctempItem = New cl_kn_NextGenDoc
        ctempItem.KeynoteNo = txtFormater("Project Keynotes")
        ctempItem.KeynoteText = ""
        ctempItem.KeynoteParant = "Root"
        ctempItem.KeynoteGUID = ""
        ctempItem.KeynoteType = "UserRoot"

        result.Add(ctempItem)

        Dim xmlUserNodes As Xml.XmlNodeList = xmlDataDoc.DocumentElement.SelectNodes("/SpecDataResponse/SpecData/Keynotes_Custom/Keynote_Custom")

        For Each xnode As Xml.XmlNode In xmlUserNodes

            ctempItem = New cl_kn_NextGenDoc
            ' User keynote numbers are upper-cased whatever txtFormat is.
            ctempItem.KeynoteNo = xnode.SelectSingleNode("KeynoteID_Custom").InnerText.ToUpper
            ctempItem.KeynoteText = txtFormater(xnode.SelectSingleNode("KeynoteText_Custom").InnerText)
            ctempItem.KeynoteParant = txtFormater("Project Keynotes")
            ctempItem.KeynoteGUID = xnode.SelectSingleNode("KeynoteGUID_Custom").InnerText

            ctempItem.KeynoteType = "UserCustom"

            Dim yn As String = xnode.SelectSingleNode("IsDeleted_Custom").InnerText

            ' Here the deleted flag must be exactly "True".
            If yn = "True" Then

                ctempItem.KeynoteDeleted = True

            Else
                ctempItem.KeynoteDeleted = False

            End If

            Dim dateStr As String = xnode.SelectSingleNode("DateLastUpdated_Custom").InnerText
            dateStr = dateStr.Replace("T", " ")

            ' remove from the +
            Dim n As Integer = dateStr.IndexOf("+")
            If n > -1 Then dateStr = dateStr.Remove(n, dateStr.Length - n)


            ctempItem.dateModified = dateStr

            ctempItem.PersonModified = xnode.SelectSingleNode("PeopleGUID_UpdatedBy_Custom").InnerText
            result.Add(ctempItem)
        Next

        xmlUserNodes = xmlDataDoc.DocumentElement.SelectNodes("/SpecDataResponse/SpecData/Specification/UserHistory/Person")

        ' Lst_DocUsers is rebuilt on every parse from the GUID and name of each person in the
        ' specification's user history. The PersonModified values set above are GUIDs, which
        ' get_PersonModified later turns into names.
        Lst_DocUsers.Clear()
        For Each xNode As Xml.XmlNode In xmlUserNodes
            Dim d As New cl_DocUsers
            d.PersonGUID = xNode.SelectSingleNode("PeopleGUID").InnerText
            d.PersonName = xNode.SelectSingleNode("PeopleName").InnerText
            Lst_DocUsers.Add(d)

        Next


        Return result
    End Function

#End Region

    ''' <summary>
    ''' Starts the dialog-suppression helper if it is installed at the fixed path for this Revit
    ''' version, passing the wanted title prefixes as its arguments. Each title is added with a
    ''' leading space, so a title that contains spaces reaches the helper as several space-separated
    ''' tokens. Any running helper is killed first, and the new Process is kept in killProcess; if
    ''' the helper is not installed, nothing happens.
    ''' </summary>
    Public Sub autoCloseDialog(ByVal lst As List(Of String), kill As Boolean)
        If File.Exists("C:\Program Files\Dortedex\Masterkey\" & revitVer & "\suppressDialogs.exe") Then
            Dim TitleStr As String = ""
            For Each st As String In lst
                TitleStr = TitleStr & " " & st
            Next
            Logger("Hunting for Dialog with Title that starts with => " & TitleStr)
            Dim processInfo As New ProcessStartInfo("C:\Program Files\Dortedex\Masterkey\" & revitVer & "\suppressDialogs.exe", TitleStr)

            processInfo.UseShellExecute = False
            processInfo.CreateNoWindow = True
            processInfo.WindowStyle = ProcessWindowStyle.Hidden
            processInfo.WorkingDirectory = "C:\Program Files\Dortedex\Masterkey\" & revitVer
            killSuppressProcess()
            killProcess = New Process()
            killProcess.StartInfo = processInfo
            killProcess.Start()
        End If

    End Sub


    ''' <summary>
    ''' Searches Lst_DocUsers one by one for a person GUID and returns that person's name. It
    ''' returns an empty string when the GUID is not found, including when get_KN_NextGenDoc has not
    ''' filled the list yet.
    ''' </summary>
    Public Function get_PersonModified(ByVal guid As String) As String
        Try
            For Each du As cl_DocUsers In Lst_DocUsers
                If du.PersonGUID = guid Then
                    Return du.PersonName
                End If
            Next
        Catch ex As Exception
            Return ""
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Alias for get_PersonModified.
    ''' </summary>
    Public Function PersonModified(ByVal guid As String) As String
        Return get_PersonModified(guid)
    End Function

    ''' <summary>
    ''' Kills every process whose name contains "suppressDialogs", not only the one started by
    ''' autoCloseDialog. A process that exits first or cannot be killed throws, and it is skipped.
    ''' </summary>
    Public Sub killSuppressProcess()
        For Each proc As Process In Process.GetProcesses()
            If proc.ProcessName.Contains("suppressDialogs") Then
                Try
                    proc.Kill()
                    Logger("Suppress D Process Killed.")
                Catch ex As Exception

                End Try
            End If
        Next
    End Sub


    ''' <summary>
    ''' Overwrites info.txt in this instance's temp folder with one line made of three "|"-separated
    ''' parts: the add-in assembly version, the Revit version and build joined by "-", and the OS
    ''' version. The folder must already exist; any failure, including a missing folder, is silently
    ''' ignored.
    ''' </summary>
    Public Sub createVerInfo(ByVal uiapp As Autodesk.Revit.ApplicationServices.ControlledApplication)
        Try
            Dim VerOSStr As New System.IO.StreamWriter(My.Computer.FileSystem.SpecialDirectories.Temp & "\masterKey\" & RevitInstanceGUID & "\info.txt", False)
            Dim logLine As String
            logLine = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString & "|"
            logLine += uiapp.VersionNumber & "-" & uiapp.VersionBuild & "|"
            logLine = logLine & System.Environment.OSVersion.ToString
            VerOSStr.WriteLine(logLine)
            VerOSStr.Close()
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Asks the connector to download a project's data by GUID, using the copy of the executable
    ''' next to this add-in's assembly; checkLic uses the install folder instead. Unlike the other
    ''' calls, the first argument is the bare GUID with no command word. The call blocks until the
    ''' connector exits. Exit code 0 gives True; any other code, or an exception reported through
    ''' errorReport, gives False.
    ''' </summary>
    Public Function downloadNextGenProjectKN(ByVal Guid As String) As Boolean

        Try
            ' generate arguments to run the nextgen connector with the following parameters

            ' make a temp location for storing the project file
            Dim tempFile As String = My.Computer.FileSystem.SpecialDirectories.Temp & "\masterKey\" & RevitInstanceGUID
            Dim arg1 As String = tempFile.Replace(" ", "*").Replace("\", "/")


            ' arg for project Pull
            Dim arg2 As String = Guid & " " & My.Settings.sUserName & " " & My.Settings.sPassword & " " & arg1

            ' get the current information of the connectors current path then declare the CalnoNor Connector location
            Dim defPath As String = System.Reflection.Assembly.GetExecutingAssembly().Location
            Dim dirName As String = Path.GetDirectoryName(defPath)

            Dim procStartInfo1 As New ProcessStartInfo(dirName & "\SelneTix.exe", arg2)
            procStartInfo1.UseShellExecute = False
            procStartInfo1.CreateNoWindow = True
            procStartInfo1.WorkingDirectory = dirName
            Dim Proc1 As New Process
            Proc1.StartInfo = procStartInfo1
            Proc1.Start()
            Proc1.WaitForExit()

            If Proc1.ExitCode = 0 Then
                Return True
            Else

                Return False
            End If
        Catch ex As Exception
            errorReport(ex)
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Runs the connector with the "CBIKN" command, the stored credentials and the temp path, and
    ''' blocks until it exits. Exit code 0 returns True; otherwise IsConnectionAvailable is called
    ''' for its side effects and False is returned. There is no Try here, so a failure to start the
    ''' process reaches the caller.
    ''' </summary>
    Public Function uploadloadCBIKNInfo() As Boolean
        Dim tempFile As String = My.Computer.FileSystem.SpecialDirectories.Temp & "\masterKey\" & RevitInstanceGUID
        Dim arg1 As String = tempFile.Replace(" ", "*").Replace("\", "/")

        Dim arg2 As String = "CBIKN " & My.Settings.sUserName & " " & My.Settings.sPassword & " " & arg1

        ' get the current information of the connectors current path then declare the CalnoNor Connector location
        Dim defPath As String = System.Reflection.Assembly.GetExecutingAssembly().Location
        Dim dirName As String = Path.GetDirectoryName(defPath)

        Dim procStartInfo1 As New ProcessStartInfo(dirName & "\SelneTix.exe", arg2)
        procStartInfo1.UseShellExecute = False
        procStartInfo1.CreateNoWindow = True
        procStartInfo1.WorkingDirectory = dirName
        Dim Proc1 As New Process
        Proc1.StartInfo = procStartInfo1
        Proc1.Start()
        Proc1.WaitForExit()

        If Proc1.ExitCode = 0 Then
            Return True
        Else
            If IsConnectionAvailable() = False Then
            End If
            Return False
        End If

    End Function
    ''' <summary>
    ''' Same launch as downloadNextGenProjectKN, but the GUID is prefixed with "Check#" to form one
    ''' first token. internet is set to True only on exit code 0; on failure it keeps the caller's
    ''' value. There is no Try here either.
    ''' </summary>
    Public Function downloadNextGenProjectKNSmall(ByVal Guid As String, ByRef internet As Boolean) As Boolean

        ' generate arguments to run the nextgen connector with the following parameters

        ' make a temp location for storing the project file
        Dim tempFile As String = My.Computer.FileSystem.SpecialDirectories.Temp & "\masterKey\" & RevitInstanceGUID
        Dim arg1 As String = tempFile.Replace(" ", "*").Replace("\", "/")


        ' arg for project Pull
        Dim arg2 As String = "Check#" & Guid & " " & My.Settings.sUserName & " " & My.Settings.sPassword & " " & arg1

        ' get the current information of the connectors current path then declare the CalnoNor Connector location
        Dim defPath As String = System.Reflection.Assembly.GetExecutingAssembly().Location
        Dim dirName As String = Path.GetDirectoryName(defPath)

        Dim procStartInfo1 As New ProcessStartInfo(dirName & "\SelneTix.exe", arg2)
        procStartInfo1.UseShellExecute = False
        procStartInfo1.CreateNoWindow = True
        procStartInfo1.WorkingDirectory = dirName
        Dim Proc1 As New Process
        Proc1.StartInfo = procStartInfo1
        Proc1.Start()
        Proc1.WaitForExit()

        If Proc1.ExitCode = 0 Then
            internet = True
            Return True
        Else
            If IsConnectionAvailable() = False Then
            End If
            Return False
        End If


    End Function

    ''' <summary>
    ''' Appends a time-stamped line to journalFile, but only when that file already exists, so
    ''' logging is off while the file is absent. Write errors are swallowed, so a logging failure
    ''' does not reach the caller.
    ''' </summary>
    Public Sub Logger(ByVal str As String)

        Try
            If File.Exists(journalFile) = True Then
                Dim fileWriter As New StreamWriter(journalFile, True)
                fileWriter.WriteLine(Date.Now.ToShortDateString & " " & Date.Now.ToLongTimeString & " -> " & str)
                fileWriter.Close()
            End If
        Catch ex As Exception
        End Try

    End Sub


    ''' <summary>
    ''' Probes the URL from the settings, and while the probe fails it keeps asking the user through
    ''' modal dialogs until a probe succeeds. All of this happens only when
    ''' internetConnectionDialogClicked is True; otherwise the function falls through and returns
    ''' False, the Boolean default. After a failed probe the flag stays cleared while the dialog is
    ''' open, so a call made in the meantime returns False at once. The flag is set again before the
    ''' next probe.
    ''' </summary>
    Public Function IsConnectionAvailable() As Boolean
        If internetConnectionDialogClicked Then
            Dim Status As Boolean = False
            Dim Url As New System.Uri(My.Settings.sConnectionProbeUrl)

            ' Create a new WebRequest object to the above URL
            Dim WebReq As System.Net.WebRequest = System.Net.WebRequest.Create(Url)

            ' Get a response from the Internet resource
            Dim WebResp As System.Net.WebResponse

            ' Try to get response from the given address
            ' If there is no connection available handle it here
            Try
                ' Get Response
                WebResp = WebReq.GetResponse()

                ' Close connection if successfully connected
                WebResp.Close()
                ' destroy the object
                WebReq = Nothing
                Status = True

                ' A successful probe returns here, before internetConnectionAvaiable is updated,
                ' so that flag keeps its previous value.
                Return True
            Catch ex As Exception
                ' This catch block handles an error if we could not
                ' get a response from the given URL
                WebReq = Nothing
                Status = False
            End Try

            If Status Then
                internetConnectionAvaiable = True
                Return True
            Else
                internetConnectionDialogClicked = False
                ' The first failure after a connection was known shows frm_Internet1; later
                ' failures, with internetConnectionAvaiable now False, show frm_Internet2. Each
                ' retry is a recursive call, so the stack grows by one frame for every failed
                ' probe.
                If internetConnectionAvaiable Then
                    Dim f As New frm_Internet1
                    f.ShowDialog()
                    internetConnectionAvaiable = False
                    internetConnectionDialogClicked = True
                    Return IsConnectionAvailable()
                Else
                    Dim f As New frm_Internet2
                    f.ShowDialog()
                    internetConnectionAvaiable = False
                    internetConnectionDialogClicked = True
                    Return IsConnectionAvailable()
                End If


            End If


        End If

    End Function

    ''' <summary>
    ''' Gets the user's project list by running the connector with the "Doc" command and then
    ''' parsing MKProjLst.xml. On success it also stores the list in NxtGenListofProjects and loads
    ''' txtFormat and exclusions, which txtFormater and processExclusions read. It returns Nothing
    ''' when credentials are missing, the connector exits non-zero, the file is absent, the outcome
    ''' is not "1", or an exception occurs; exceptions are reported through errorReport.
    ''' </summary>
    Public Function getProjectListFromNextGen(ByVal ShowLogin As Boolean) As List(Of cl_Projects)


        Try

            ' With ShowLogin, missing credentials open the settings form modally, and then
            ' showErrorDialog(1) decides from the ErrorCode global whether to continue. On a
            ' failed check the dockable pane is hidden and Nothing is returned.
            If ShowLogin Then
                Dim dwPane As DockablePane = formapp.GetDockablePane(SharedVars.docPaneID)
                If My.Settings.sUserName = "" Or My.Settings.sPassword = "" Then
                    Dim f As New frm_settings
                    f.ShowDialog()
                    If showErrorDialog(1) = False Then
                        dwPane.Hide()
                        Return Nothing
                    End If

                End If
            Else

                ' Without ShowLogin, missing credentials return Nothing without showing anything.
                If My.Settings.sUserName = "" Or My.Settings.sPassword = "" Then
                    Return Nothing
                End If
            End If

            ' generate arguments to run the nextgen connector with the following parameters

            ' make a temp location for storing the project file
            Dim connPath As String = My.Settings.sInstallFolder & revitVer
            Dim tempFile As String = My.Computer.FileSystem.SpecialDirectories.Temp & "\masterKey\" & RevitInstanceGUID
            Dim arg1 As String = tempFile.Replace(" ", "*").Replace("\", "/")

            Dim arg As String = "Doc " & My.Settings.sUserName & " " & My.Settings.sPassword & " " & arg1

            Dim procStartInfo As New ProcessStartInfo(connPath & "\SelneTix.exe", arg)
            procStartInfo.UseShellExecute = False
            procStartInfo.CreateNoWindow = True
            Dim ExProc As New Process
            ExProc.StartInfo = procStartInfo
            ExProc.Start()
            ExProc.WaitForExit()
            Dim fNode As DevComponents.AdvTree.Node = New DevComponents.AdvTree.Node

            ' Exit code 0 only means the connector ran; the OutcomeID inside the XML decides
            ' whether the call succeeded.
            If ExProc.ExitCode = 0 Then
                Dim prjlst As New List(Of cl_Projects)

                Dim xmlDataDoc As New Xml.XmlDocument
                ' Only the space escaping is reversed; the forward slashes stay, and Windows file
                ' APIs accept them as path separators.
                arg1 = arg1.Replace("*", " ")
                If File.Exists(arg1 & "\MKProjLst.xml") Then
                    xmlDataDoc.Load(arg1 & "\MKProjLst.xml")
                    Dim xmlProjectNodes As Xml.XmlNodeList = xmlDataDoc.SelectNodes("SpecDataResponse")

                    ' pull in info from each node

                    For Each xNode As Xml.XmlNode In xmlProjectNodes
                        Dim resCode As String = xNode.SelectSingleNode("OutcomeID").InnerText

                        ' Any outcome other than "1" returns Nothing before NxtGenListofProjects,
                        ' txtFormat or exclusions are changed. A missing OutcomeID makes
                        ' SelectSingleNode return Nothing, and reading InnerText then throws into
                        ' the outer Catch.
                        If resCode <> "1" Then ' We did not get a successful return

                            Return Nothing
                        End If
                        For Each xInstNode As Xml.XmlNode In xNode.ChildNodes

                            If xInstNode.Name = "SpecData" Then

                                For Each projNode As Xml.XmlNode In xInstNode.ChildNodes
                                    Dim dataList As New List(Of String)
                                    For Each xFields As Xml.XmlElement In projNode.ChildNodes
                                        dataList.Add(xFields.InnerText)
                                    Next
                                    Dim prjItem As New cl_Projects
                                    ' Project fields by position: 0 GUID, 1 project name, 3 spec
                                    ' name, 4 status, 6 update date, 8 practice GUID and 9
                                    ' practice name; positions 2, 5 and 7 are ignored. A project
                                    ' record with fewer than ten fields throws, and the outer
                                    ' Catch returns Nothing, leaving the previous
                                    ' NxtGenListofProjects in place.
                                    prjItem.GUID = dataList.Item(0)
                                    prjItem.ProjName = dataList.Item(1)
                                    prjItem.SpecName = dataList.Item(3)
                                    prjItem.Status = dataList.Item(4)
                                    prjItem.PracticeGUID = dataList.Item(8)
                                    prjItem.PracticeName = dataList.Item(9)
                                    prjItem.UpdateDate = dataList.Item(6)
                                    prjlst.Add(prjItem)
                                Next
                            End If
                        Next
                    Next

                    ' The global is replaced only after every record has parsed, so readPGUIDData
                    ' never sees a half-built list from this call.
                    NxtGenListofProjects = prjlst

                    ' get the txtForm info
                    xmlProjectNodes = xmlDataDoc.SelectNodes("SpecDataResponse")
                    For Each xNode As Xml.XmlNode In xmlProjectNodes
                        Try

                            ' If KeynoteDisplayPrefID is missing or not a number, the exceptions
                            ' list is not read either, because both are in one Try; the earlier
                            ' txtFormat and exclusions then stay in effect.
                            txtFormat = Convert.ToInt32(xNode.SelectSingleNode("KeynoteDisplayPrefID").InnerText)

                            get_Exclusions(xNode.SelectSingleNode("KeynoteDisplayExceptions"))

                        Catch ex As Exception

                        End Try


                    Next

                    Return prjlst


                Else
                    Return Nothing
                End If

            Else
                Return Nothing
            End If

        Catch ex As Exception
            errorReport(ex)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Adds a trigger for updaterId on every element, since the filter combines element types and
    ''' non-types with OR, and for any change type. updaterId must already be registered with
    ''' UpdaterRegistry for AddTrigger to succeed.
    ''' </summary>
    Public Sub setUpdaterTriggers()
        Dim elementFilter As ElementFilter = New LogicalOrFilter(
          New ElementIsElementTypeFilter(False), New ElementIsElementTypeFilter(True))

        UpdaterRegistry.AddTrigger(updaterId, elementFilter, [Element].GetChangeTypeAny())
    End Sub

    ''' <summary>
    ''' Removes every trigger of updaterId, which undoes setUpdaterTriggers.
    ''' </summary>
    Public Sub removeUpdaterTriggers()
        Dim fc As FilteredElementCollector = New FilteredElementCollector(formdoc)
        fc.WhereElementIsElementType()

        UpdaterRegistry.RemoveAllTriggers(updaterId)
    End Sub

    ''' <summary>
    ''' Finds the keynote file a saved model points to without opening the model, by reading its
    ''' transmission data. It returns the user-visible path of the first external reference of type
    ''' KeynoteTable, as last saved. It returns Nothing when the file has no transmission data or no
    ''' keynote reference.
    ''' </summary>
    Public Function getKNFilePath(docPathName As String) As String
        Dim m As Autodesk.Revit.DB.ModelPath = Autodesk.Revit.DB.ModelPathUtils.ConvertUserVisiblePathToModelPath(docPathName)

        Dim clrName As String = Autodesk.Revit.DB.ModelPathUtils.ConvertModelPathToUserVisiblePath(m)

        Dim td As Autodesk.Revit.DB.TransmissionData = Autodesk.Revit.DB.TransmissionData.ReadTransmissionData(m)

        If td Is Nothing Then
            Return Nothing
        Else

            Dim referencedFileIds As ICollection(Of ElementId) = td.GetAllExternalFileReferenceIds()

            For Each refId As Autodesk.Revit.DB.ElementId In referencedFileIds
                Dim curRef As Autodesk.Revit.DB.ExternalFileReference = td.GetLastSavedReferenceData(refId)

                If curRef.ExternalFileReferenceType = Autodesk.Revit.DB.ExternalFileReferenceType.KeynoteTable Then
                    Return Autodesk.Revit.DB.ModelPathUtils.ConvertModelPathToUserVisiblePath(curRef.GetPath())
                End If

            Next
        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Returns the screen rectangle of the current process's main window, which
    ''' showKNOutOfDateDialog uses to pick the monitor. If the process has no main window or the
    ''' call fails, bounds keeps its default empty value.
    ''' </summary>
    Public Function getRevitLocation() As System.Drawing.Rectangle
        Dim currentProcess As Diagnostics.Process = Diagnostics.Process.GetCurrentProcess()
        Dim currentProcessHWND As IntPtr = currentProcess.MainWindowHandle
        Dim bounds As System.Drawing.Rectangle = Nothing
        GetWindowRect(currentProcessHWND, bounds)
        Return bounds
    End Function


#Region "Dialogs"

    ''' <summary>
    ''' Shows a non-modal balloon, 325 by 185, in the bottom-right corner of the working area of the
    ''' screen that holds the Revit window. It slides up over 200 ms and stays until it is closed.
    ''' notificationDiaShowing is set to True here, and this method does not clear it. A global
    ''' Boolean flag decides which of the two balloon forms is used.
    ''' </summary>
    Public Sub showKNOutOfDateDialog()
        notificationDiaShowing = True

        Dim b As DevComponents.DotNetBar.Balloon
        If Dortedex = True Then
            b = New frm_knFileOutOfDate
        Else
            b = New frm_knFileOutOfDate2
        End If

        Dim rvtRect As System.Drawing.Rectangle = getRevitLocation()
        Dim workArea As System.Drawing.Rectangle = Screen.GetWorkingArea(rvtRect)

        b.Width = 325
        b.Height = 185
        b.Location = New System.Drawing.Point(workArea.Right - b.Width, workArea.Bottom - b.Height)
        b.AutoClose = False
        b.AlertAnimation = DevComponents.DotNetBar.eAlertAnimation.BottomToTop
        b.AlertAnimationDuration = 200
        b.Show()
    End Sub

    ''' <summary>
    ''' Asks whether to merge the backed-up keynote file into the new one. If newKNSet is set, the
    ''' flag is cleared and True is returned without asking. Otherwise a Yes/No dialog, defaulting
    ''' to No and with cancel disabled, returns True only for Yes.
    ''' </summary>
    Public Function TD_MergeQuestion() As Boolean
        Dim mergekn As Boolean = False

        If newKNSet = True Then
            newKNSet = False
            mergekn = True
            Return mergekn
        End If

        Dim taskDialog1 As TaskDialog = New TaskDialog("Previous Keynote File Found")
        taskDialog1.Id = "TD_ID"
        taskDialog1.CommonButtons = TaskDialogCommonButtons.Yes Or TaskDialogCommonButtons.No
        taskDialog1.DefaultButton = TaskDialogResult.No
        taskDialog1.AllowCancellation = False
        taskDialog1.MainIcon = TaskDialogIcon.TaskDialogIconWarning
        taskDialog1.MainInstruction = "Warning:"
        taskDialog1.MainContent = "We found a previous Keynote File assigned to this Project. We have backed it up with the """ & "-bak.txt" & """ extension. " &
          " Would you like to merge it into the new Keynote File now?  This can be done at a later date."

        Dim tResult As TaskDialogResult = taskDialog1.Show()

        Select Case tResult
            Case TaskDialogResult.No
                mergekn = False
            Case TaskDialogResult.Yes
                mergekn = True
        End Select
        Return mergekn
    End Function

    ''' <summary>
    ''' Shows a failed-login task dialog whose main text is chosen by typeCheck: 1, 2 and 3 each
    ''' select their own text, and any other value leaves the main text empty. errorCodeStr, the
    ''' numbered reason from showErrorDialog, appears only in the expandable details, and the dialog
    ''' result is not used.
    ''' </summary>
    Public Sub TD_FailedLogin(ByVal errorCodeStr As String, ByVal typeCheck As Integer)
        Dim taskDialog1 As TaskDialog = New TaskDialog("Failed Login")

        taskDialog1.Id = "TD_ID"
        taskDialog1.CommonButtons = TaskDialogCommonButtons.Ok
        taskDialog1.AllowCancellation = True
        taskDialog1.MainIcon = TaskDialogIcon.TaskDialogIconWarning

        taskDialog1.MainInstruction = "MasterKey Login."

        If typeCheck = 1 Then
            taskDialog1.MainContent = "Thanks for your interest in Dortedex MasterKey. You are" & _
                                            " currently not registered as a subscriber of the MasterKey service. To subscribe or check you current subscription details call us directly on 09 555 0100." & vbCrLf & vbCrLf &
                                            "If you need more information on how to link a Dortedex NextGen2 specification dynamically to your project's drawing keynotes please see www.keynote-service.example/masterkey"

        ElseIf typeCheck = 2 Then
            taskDialog1.MainContent = "You have received this warning message because MasterKey has detected that you are not currently logged in. Your login, password or access permissions are incorrect or have been updated." & vbCrLf & vbCrLf &
                "Please go to www.keynote-service.example and reset your current login details. Then open the MasterKey settings and input both your login and password details in full. " & vbCrLf & vbCrLf &
                "This will allow you to continue to update and share project keynote content with this project file and the Dortedex specification platform. " &
                vbCrLf & vbCrLf & "If you continue to receive this message after refreshing your details, please contact you BIM team leader or Dortedex directly.  Do not continue to Keynote until this is resolved."
        ElseIf typeCheck = 3 Then

            taskDialog1.MainContent = "You have still not updated you MasterKey authentication details. Any current keynoting content created in this session or in the specification will not be synchronised, possibly causing inaccurate project keynotes or issues when saving the project." & vbCrLf & vbCrLf &
          "Please go to www.keynote-service.example to update your login details and then login to MasterKey from the addin ribbon and open settings before closing this Revit session."

        End If
        taskDialog1.ExpandedContent = errorCodeStr
        Dim tResult As TaskDialogResult = taskDialog1.Show()

    End Sub

    ''' <summary>
    ''' Yes/No confirmation before deleting a keynote and its sub-keynotes. No is the default,
    ''' cancel is disabled, and only Yes returns True.
    ''' </summary>
    Public Function TD_DeleteKNQuestion() As Boolean
        Dim mergekn As Boolean = False
        Dim taskDialog1 As TaskDialog = New TaskDialog("Delete Keynote and Sub Keynotes?")
        taskDialog1.Id = "TD_ID"
        taskDialog1.CommonButtons = TaskDialogCommonButtons.Yes Or TaskDialogCommonButtons.No
        taskDialog1.DefaultButton = TaskDialogResult.No
        taskDialog1.AllowCancellation = False
        taskDialog1.MainIcon = TaskDialogIcon.TaskDialogIconWarning
        taskDialog1.MainInstruction = "Warning:"
        taskDialog1.MainContent = "This action will delete the selected Keynote and all Sub Keynotes as shown.  Are you sure you want to continue?"

        Dim tResult As TaskDialogResult = taskDialog1.Show()

        Select Case tResult
            Case TaskDialogResult.No
                mergekn = False
            Case TaskDialogResult.Yes
                mergekn = True
        End Select
        Return mergekn

    End Function


    ''' <summary>
    ''' Same confirmation pattern before a full project rebuild; it returns True only for Yes.
    ''' </summary>
    Public Function TD_RebuildKNQuestion() As Boolean
        Dim mergekn As Boolean = False
        Dim taskDialog1 As TaskDialog = New TaskDialog("Rebuild Masterkey Project?")
        taskDialog1.Id = "TD_ID"
        taskDialog1.CommonButtons = TaskDialogCommonButtons.Yes Or TaskDialogCommonButtons.No
        taskDialog1.DefaultButton = TaskDialogResult.No
        taskDialog1.AllowCancellation = False
        taskDialog1.MainIcon = TaskDialogIcon.TaskDialogIconWarning
        taskDialog1.MainInstruction = "Warning:"
        taskDialog1.MainContent = "This action will totally rebuild the MasterKey project in Revit. " & _
          " It could take sometime.  Only use this function if the Refresh option is not synchronizing correctly. " & _
          " It will also not show the changed keynotes dialog that shows using the refresh option.  Are you sure you want to continue?"

        Dim tResult As TaskDialogResult = taskDialog1.Show()

        Select Case tResult
            Case TaskDialogResult.No
                mergekn = False
            Case TaskDialogResult.Yes
                mergekn = True
        End Select
        Return mergekn
    End Function

#End Region

    ''' <summary>
    ''' Doubles every single quote, the escaping used in quoted SQL string literals, so "it's"
    ''' becomes "it''s".
    ''' </summary>
    Public Function fixOpStr(inputStr As String) As String
        Dim strName As String = inputStr.Replace("'", "''")
        Return strName
    End Function

#Region "String Formating"

    ''' <summary>
    ''' Applies the casing chosen by txtFormat, then restores exception words through
    ''' processExclusions. Value 1 keeps the text, 2 uses proper case, 3 upper case, 4 lower case
    ''' and 5 sentence case. Any other value returns the text untouched and skips the exclusions.
    ''' </summary>
    Public Function txtFormater(inputStr As String) As String
        If txtFormat = 1 Then ' just return what the user has entered

            inputStr = processExclusions(inputStr)
            Return inputStr

        ElseIf txtFormat = 4 Then ' all lowercase & process the exclusions

            inputStr = inputStr.ToLower
            inputStr = processExclusions(inputStr)
            Return inputStr

        ElseIf txtFormat = 3 Then ' all UPPERCASE & process the exclusions

            inputStr = inputStr.ToUpper
            inputStr = processExclusions(inputStr)
            Return inputStr

        ElseIf txtFormat = 2 Then ' Ini save process exclusions and return

            inputStr = StrConv(inputStr, VbStrConv.ProperCase)
            inputStr = processExclusions(inputStr)
            Return inputStr

        ElseIf txtFormat = 5 Then ' Sentence format and Process Exclusions save and create

            Dim s1 As String = inputStr.ToLower
            ' Sentence case first lower-cases everything, then upper-cases the first character of
            ' the string and the first character after each full stop followed by whitespace, so
            ' "walls. see note" becomes "Walls. See note". Without Multiline, ^ matches only the
            ' start of the whole text, and "?" or "!" do not start a new sentence.
            Dim reg As New System.Text.RegularExpressions.Regex("(^[a-z])|\.\s+(.)", System.Text.RegularExpressions.RegexOptions.ExplicitCapture)
            Dim s2 As String = reg.Replace(s1, Function(s As System.Text.RegularExpressions.Match) s.Value.ToUpper())
            inputStr = s2 ' do sentence format
            inputStr = processExclusions(inputStr)

            Return inputStr

        Else

            Return inputStr

        End If
    End Function


    ''' <summary>
    ''' Scans the keynote file at docKNPathLoc for the first line that begins with the document-name
    ''' marker and returns the text after the marker. It returns Nothing when no line matches or
    ''' when the file cannot be read.
    ''' </summary>
    Public Function readPIDOcNameStr() As String

        Try
            ' do we have a KeynoteFile Filepath location assigned to it.
            Dim strm As New StreamReader(docKNPathLoc)
            Dim dataIn As String = strm.ReadLine

            While Not dataIn Is Nothing
                If dataIn.StartsWith("#DortedexDocName = ") Then
                    Dim n As String = dataIn.Replace("#DortedexDocName = ", "")
                    strm.Close()
                    Return n
                End If
                dataIn = strm.ReadLine
            End While
            strm.Close()
        Catch ex As Exception

            Return Nothing
        End Try

    End Function


    ''' <summary>
    ''' Tests the character just before the first occurrence of an exclusion's text in Str, using
    ''' the same "precedingChar|text" strings as processExclusions. Code "1" accepts a space, "2" a
    ''' digit, and "3" anything that is neither; any other code returns False, the Boolean default.
    ''' For Str "10 mm" with "1|mm", the character before "mm" is a space, so the result is True.
    ''' </summary>
    Private Function checkpreChar(ByVal Str As String, ByVal ex As String) As Boolean
        ' prechar, spliter, string
        Dim preChar As String = Split(ex, "|").First
        Dim splitStr As String = Split(ex, "|").Last
        Dim sArr As String() = Split(Str, splitStr)
        ' If the text does not occur, the last character of Str is tested instead; if the text is
        ' at the very start, sArr(0) is empty and the index throws.
        Dim charStr As String = sArr(0)(sArr(0).Length - 1) ' get last character from the string to find the char to test
        If preChar = "1" Then
            If charStr = " " Then ' we have a space in front of the special work
                Return True
            Else
                Return False
            End If
        ElseIf preChar = "2" Then
            If IsNumeric(charStr) Then
                Return True
            Else
                Return False
            End If
        ElseIf preChar = "3" Then
            If charStr = " " Then ' we have a space in front of the special work
                Return False
            Else
                If IsNumeric(charStr) Then
                    Return False
                Else
                    Return True
                End If

            End If

        Else

        End If
    End Function

    ''' <summary>
    ''' Rewrites each case-insensitive occurrence of an exclusion's text back to the exclusion's own
    ''' spelling, but only where its code allows. Code "1" matches after one or more spaces, "2"
    ''' right after digits, both ending at a word boundary, and "3" right after a run of letters
    ''' that starts at a word boundary. With IgnoreCase, [A-Z] also matches lower-case letters. In
    ''' upper-case mode, "100 MM THICK" with "1|mm" becomes "100 mm THICK".
    ''' </summary>
    Private Function processExclusions(inputStr As String) As String
        Try


            For Each g In exclusions
                Dim sArr As String() = Split(g, "|")

                If sArr(0) = "1" Then ' test to see if the value is just a string with a preceeding space
                    ' The exclusion text goes into the pattern unescaped, so characters such as
                    ' "." or "(" keep their regex meaning. A text that makes an invalid pattern,
                    ' or an exclusions list that is Nothing, throws, and the Catch returns the
                    ' string with only the earlier exclusions applied.
                    inputStr = System.Text.RegularExpressions.Regex.Replace(inputStr, "(?<=\ +)" & sArr(1) & "\b", sArr(1), System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                ElseIf sArr(0) = "2" Then ' test to see if it is just a numeric value.
                    inputStr = System.Text.RegularExpressions.Regex.Replace(inputStr, "(?<=\d+)" & sArr(1) & "\b", sArr(1), System.Text.RegularExpressions.RegexOptions.IgnoreCase)

                ElseIf sArr(0) = "3" Then ' is the string used within a word where the first Character is uppercase already
                    inputStr = System.Text.RegularExpressions.Regex.Replace(inputStr, "(?<=\b[A-Z]+)" & sArr(1), sArr(1), System.Text.RegularExpressions.RegexOptions.IgnoreCase)

                End If
            Next

            Return inputStr

        Catch
            Return inputStr
        End Try

    End Function


#End Region

    ''' <summary>
    ''' In a workshared model, refuses keynote-table edits when another user has the keynote table
    ''' element checked out, naming that user in an error box. Non-workshared models, and every
    ''' other checkout state, return True.
    ''' </summary>
    Public Function doYouHavePermissiontoEditKNTable() As Boolean

        If formapp.ActiveUIDocument.Document.IsWorkshared Then
            Dim ktable As KeynoteTable = KeynoteTable.GetKeynoteTable(formapp.ActiveUIDocument.Document)
            Dim erName As String = ""
            Dim cstat As CheckoutStatus = WorksharingUtils.GetCheckoutStatus(formapp.ActiveUIDocument.Document, ktable.Id, erName)
            If cstat = CheckoutStatus.OwnedByOtherUser Then
                System.Windows.Forms.MessageBox.Show("You currently do not have permission to edit parts of MasterKey keynotes. User " & erName & " current owns these items and they must 'save to central' to release the keynotes before you are able to edit them.", "Permission Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False

            Else
                Return True
                'go on as before

            End If
        Else
            Return True
        End If

    End Function

    ''' <summary>
    ''' Same check for the project information element, which holds the project-schema entity
    ''' written by writePGUIDData.
    ''' </summary>
    Public Function doYouHavePermissiontoEditPInfo() As Boolean

        If formapp.ActiveUIDocument.Document.IsWorkshared Then
            Dim pInfo As ProjectInfo = formdoc.ProjectInformation
            Dim erName As String = ""
            Dim cstat As CheckoutStatus = WorksharingUtils.GetCheckoutStatus(formapp.ActiveUIDocument.Document, pInfo.Id, erName)
            If cstat = CheckoutStatus.OwnedByOtherUser Then
                System.Windows.Forms.MessageBox.Show("You currently do not have permission to edit parts of MasterKey keynotes. User " & erName & " current owns these items and they must 'save to central' to release the keynotes before you are able to edit them.", "Permission Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False

            Else
                Return True
                'go on as before

            End If
        Else
            Return True
        End If

    End Function

    ''' <summary>
    ''' Lists every entry of RevitMKElements whose OwnerName differs from the current Revit user,
    ''' and refuses with one message when there are any. getExistingMKRevitElements sets OwnerName
    ''' to the current user unless another user holds the element, and an entry whose owner lookup
    ''' left it empty also counts as held by someone else here.
    ''' </summary>
    Public Function doYouHavePermissiontoEditRevitElements() As Boolean
        Dim usersASK As IEnumerable(Of cl_ExistingRevitElements) = From eu As cl_ExistingRevitElements In RevitMKElements Where eu.OwnerName <> formapp.Application.Username Select eu

        If usersASK.Count > 0 Then
            Dim s As String = "You currently do not have permission to edit parts of the current Revit project that needs to be modified. The following users own these elements."
            s = s & vbCrLf
            For Each el In usersASK
                s = s & el.ElementName & vbTab & el.OwnerName & vbCrLf
            Next
            s = s & "These items must be released before you can continue."
            System.Windows.Forms.MessageBox.Show(s, "Permission Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        Else
            Return True
        End If

    End Function

End Module
