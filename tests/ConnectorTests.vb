''' <summary>
''' Jobs C1-C5 of the connector, run as `mono SelneTix.exe mode user password folder` against the
''' specification service replacement, plus the connector's own exit-code checks.
''' </summary>
Public Class ConnectorTests
    Implements IClassFixture(Of SpecServiceFixture), IDisposable

    ''' <summary>
    ''' User is subscribed by several tests through SpecService.Subscribe. Unsubscribed is never
    ''' subscribed here, so it gets the service's refusal.
    ''' </summary>
    Private Const User As String = "connector.user@example.com"
    Private Const Unsubscribed As String = "connector.unsubscribed@example.com"
    Private ReadOnly svc As SpecServiceFixture
    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own output folder, and
    ''' Dispose removes it.
    ''' </summary>
    Private ReadOnly outDir As String = SpecServiceFixture.NewTempFolder()

    Public Sub New(fixture As SpecServiceFixture)
        svc = fixture
    End Sub

    Private Function Run(mode As String, Optional userName As String = User) As Integer
        Return svc.RunConnector(mode & " " & userName & " secret " & outDir)
    End Function

    Private Function Out(name As String) As XElement
        Return XElement.Load(Path.Combine(outDir, name))
    End Function

    ''' <summary>
    ''' Builds a one-worksection, one-clause, one-keynote upload for SpecA and saves it under the
    ''' name CBIKN mode reads from the output folder. The element is returned so a test can alter it
    ''' and save it again.
    ''' </summary>
    Private Function UploadFile(wsGuid As String, clauseGuid As String, keynoteGuid As String, keynoteId As String, text As String, isActive As String) As XElement
        Dim x = <Specification><SpecGUID><%= SpecServiceFixture.SpecA %></SpecGUID><WorkSections><WorkSection>
                    <WorkSectionGUID><%= wsGuid %></WorkSectionGUID><Clauses><Clause><ClauseGUID><%= clauseGuid %></ClauseGUID>
                    <Keynotes><Keynote><KeynoteGUID><%= keynoteGuid %></KeynoteGUID><KeynoteID><%= keynoteId %></KeynoteID>
                        <KeynoteText><%= text %></KeynoteText><DateLastUpdated_Client>04/03/2021 9:11:12 PM</DateLastUpdated_Client>
                        <PeopleGUID_UpdatedBy_Client></PeopleGUID_UpdatedBy_Client><IsActive><%= isActive %></IsActive>
                    </Keynote></Keynotes></Clause></Clauses></WorkSection></WorkSections></Specification>
        x.Save(Path.Combine(outDir, "CBIkeyNoteUpload.xml"))
        Return x
    End Function

    ''' <summary>
    ''' Expects exit code 0 and returns the SynchKeynotesUp part of the reply file the connector
    ''' writes.
    ''' </summary>
    Private Function Upload(wsGuid As String, clauseGuid As String, keynoteGuid As String, keynoteId As String, text As String, isActive As String) As XElement
        UploadFile(wsGuid, clauseGuid, keynoteGuid, keynoteId, text, isActive)
        Assert.Equal(0, Run("CBIKN"))
        Return Out("CBIKeyNoteReturn.xml").Element("SynchKeynotesUp")
    End Function

    ' C1: an account the service does not subscribe gets outcome 5 and no rows; subscribed by the test, the rows.
    <Fact>
    Public Sub C1_Doc_writes_the_specification_list_for_a_subscribed_account_only()
        ' A refused account still exits 0. The refusal is reported only inside the file, as
        ' OutcomeID 5 with no SpecData element.
        Assert.Equal(0, Run("Doc", Unsubscribed))
        Dim x = Out("MKProjLst.xml")
        Assert.Equal("5", x.Element("OutcomeID").Value)
        Assert.Null(x.Element("SpecData"))

        SpecService.Subscribe(User)
        Assert.Equal(0, Run("Doc"))
        x = Out("MKProjLst.xml")
        Assert.Equal("1", x.Element("OutcomeID").Value)
        Dim rows = x.Element("SpecData").Elements().ToList()
        ' The first field of each row is its GUID. Sorting makes the check independent of the
        ' order the service returns rows in.
        Assert.Equal({SpecServiceFixture.SpecA, SpecServiceFixture.SpecB}, rows.Select(Function(r) r.Elements().First().Value).OrderBy(Function(s) s))
        Assert.All(rows, Sub(r) Assert.Equal(10, r.Elements().Count()))
        Assert.Equal("5", x.Element("KeynoteDisplayPrefID").Value)
        Assert.Equal("mm", x.Element("KeynoteDisplayExceptions").Elements().First().Element("ExceptionText").Value)
    End Sub

    <Fact>
    Public Sub C2_downloads_full_and_small_specification()
        SpecService.Subscribe(User)
        ' A bare specification GUID as the mode downloads both the full_ and small_ files.
        Assert.Equal(0, Run(SpecServiceFixture.SpecB))
        Dim ws = Out("full_" & SpecServiceFixture.SpecB & ".xml").Element("SpecData").Element("Specification").Element("WorkSections").Elements().Single()
        Assert.Equal("Wall linings", ws.Element("Title").Value)
        Assert.Equal(SpecServiceFixture.SpecB, Out("small_" & SpecServiceFixture.SpecB & ".xml").Element("SpecData").Elements().Single().Element("SpecGUID").Value)
    End Sub

    <Fact>
    Public Sub C3_Get_downloads_only_the_summary()
        SpecService.Subscribe(User)
        ' The Get# prefix writes only the small_ summary, so the full_ file must be absent.
        Assert.Equal(0, Run("Get#" & SpecServiceFixture.SpecB))
        Assert.True(File.Exists(Path.Combine(outDir, "small_" & SpecServiceFixture.SpecB & ".xml")))
        Assert.False(File.Exists(Path.Combine(outDir, "full_" & SpecServiceFixture.SpecB & ".xml")))
    End Sub

    <Fact>
    Public Sub C4_Check_writes_the_last_updated_stamp()
        ' No Subscribe call is made before this check, and the stamp is written to
        ' updatedCheck-<guid>.xml.
        Assert.Equal(0, Run("Check#" & SpecServiceFixture.SpecB))
        Assert.Equal("2020-11-20T16:45:00+13:00", Out("updatedCheck-" & SpecServiceFixture.SpecB & ".xml").Element("DateUpdated").Value)
    End Sub

    <Fact>
    Public Sub C5_uploaded_clause_keynote_is_stored_and_downloaded()
        Dim newGuid As String = Guid.NewGuid().ToString()
        ' The empty KeynoteID and IsActive "false" describe a new clause keynote. It is accepted
        ' and returned with IsDeleted "false".
        Dim ret = Upload("ws-a-0001", "cl-a-0002", newGuid, "", "Fillet weld 6mm", "false")
        Dim stamp As String = ret.Element("Specification").Element("DateUpdated").Value
        Dim kn = ret...<Clause>.Single().<Keynotes>.Elements().Single()
        Assert.Equal(newGuid, kn.<KeynoteGUID>.Value)
        Assert.Equal("false", kn.<IsDeleted>.Value)

        Assert.Equal(0, Run(SpecServiceFixture.SpecA))
        ' The stored keynote must come back in a later full download of SpecA, under the clause it
        ' was sent with.
        Dim clause = Out("full_" & SpecServiceFixture.SpecA & ".xml")...<Clause>.Single(Function(c) c.<ClauseGUID>.Value = "cl-a-0002")
        Assert.Equal("Fillet weld 6mm", clause.<Keynotes>.Elements().Single(Function(k) k.<KeynoteGUID>.Value = newGuid).<KeynoteText>.Value)
        Assert.Equal(4, clause.Elements().Count())
        ' The last-updated stamp of the specification must equal the one returned by the upload,
        ' not the fixed value below.
        Assert.Equal(0, Run("Check#" & SpecServiceFixture.SpecA))
        Assert.Equal(stamp, Out("updatedCheck-" & SpecServiceFixture.SpecA & ".xml").Element("DateUpdated").Value)
        Assert.NotEqual("2021-03-04T10:11:12+13:00", stamp)
    End Sub

    <Fact>
    Public Sub C5_project_keynote_sent_with_IsActive_true_is_marked_deleted()
        ' Empty worksection and clause GUIDs make this a project keynote, returned under
        ' Keynotes_Custom. Sent active, it comes back with IsDeleted_Custom "True", capitalised
        ' unlike the clause case.
        Dim ret = Upload("", "", "uk-a-0001", "PK1", "Site specific note", "true")
        Dim kn = ret.Element("Keynotes_Custom").Elements().Single(Function(k) k.<KeynoteGUID_Custom>.Value = "uk-a-0001")
        Assert.Equal("True", kn.<IsDeleted_Custom>.Value)
    End Sub

    ' C5: a keynote lacking its text is not uploaded, and the run fails like a failed call.
    <Fact>
    Public Sub C5_keynote_lacking_its_text_is_not_uploaded()
        Dim newGuid As String = Guid.NewGuid().ToString()
        Dim x = UploadFile("ws-a-0001", "cl-a-0002", newGuid, "", "Fillet weld 6mm", "false")
        ' The file is saved a second time because UploadFile already wrote the complete version.
        x...<KeynoteText>.Remove()
        x.Save(Path.Combine(outDir, "CBIkeyNoteUpload.xml"))
        ' The rejected upload must leave no reply file. The download that follows shows the GUID
        ' never reached the service.
        Assert.Equal(1, Run("CBIKN"))
        Assert.False(File.Exists(Path.Combine(outDir, "CBIKeyNoteReturn.xml")))
        Assert.Equal(0, Run(SpecServiceFixture.SpecA))
        Assert.DoesNotContain(newGuid, File.ReadAllText(Path.Combine(outDir, "full_" & SpecServiceFixture.SpecA & ".xml")))
    End Sub

    <Fact>
    Public Sub Info_txt_is_read_from_the_output_folder()
        ' An info.txt holding only two |-separated fields makes the Doc run fail with exit 1,
        ' before any list file is written.
        File.WriteAllText(Path.Combine(outDir, "info.txt"), "only|two")
        Assert.Equal(1, Run("Doc"))
        Assert.False(File.Exists(Path.Combine(outDir, "MKProjLst.xml")))
    End Sub

    <Fact>
    Public Sub No_arguments_exit_1()
        Assert.Equal(1, svc.RunConnector(""))
    End Sub

    <Fact>
    Public Sub Blank_parameter_shows_the_message_and_exits_2()
        ' The user name is passed as an empty quoted argument. The second argument names the
        ' message box title that must appear, and nothing may be written to the folder.
        Assert.Equal(2, svc.RunConnector("Doc """" secret " & outDir, "Command Line Parameter"))
        Assert.Empty(Directory.GetFiles(outDir))
    End Sub

    <Fact>
    Public Sub Failed_call_exits_1()
        ' An unknown specification GUID makes the service call fail, giving exit 1 and an empty
        ' folder.
        Assert.Equal(1, Run("Check#no-such-spec"))
        Assert.Empty(Directory.GetFiles(outDir))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Deletes the folder recursively, along with every file the connector or UploadFile left
        ' in it.
        Directory.Delete(outDir, True)
    End Sub

End Class
