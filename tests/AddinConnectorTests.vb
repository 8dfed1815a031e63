' The add-in's jobs through the connector: licence check (A2), connection probe (A3), project list,
' download, last-updated check, upload and version info. SharedCode runs the real SelneTix.exe (from the
' install folder setting, or beside the add-in's assembly) against the service replacement
' (stubs/SpecService), started on a free loopback port with a copy of its sample data (SpecServiceFixture).
Imports System.Net
Imports System.Net.Sockets
Imports System.Windows.Forms
Imports Autodesk.Revit.UI
Imports MasterKeyver2_2021

''' <summary>
''' xUnit never runs classes of one collection in parallel. That matters here because each test
''' rewrites process-wide state (MySettings.Default, SharedVars, the TaskDialog hooks, the connector
''' configs). xUnit also builds a new instance per test, so the constructor and Dispose wrap every
''' test.
''' </summary>
<Collection("AddinSession")>
Public Class AddinConnectorTests
    Implements IClassFixture(Of SpecServiceFixture), IDisposable

    ''' <summary>
    ''' TowerA is the specification GUID sent to the service and used in the temp file names, such
    ''' as updatedCheck-&lt;TowerA&gt;.xml.
    ''' </summary>
    Private Const TowerA As String = SpecServiceFixture.SpecA
    Private ReadOnly svc As SpecServiceFixture
    Private ReadOnly settings As MasterKeyver2_2021.My.MySettings = MasterKeyver2_2021.My.MySettings.Default
    ''' <summary>
    ''' Field initializers run before the constructor body, so this captures the four settings
    ''' before the constructor overwrites them. Dispose restores them from this array in the same
    ''' order.
    ''' </summary>
    Private ReadOnly saved As String() = {settings.sUserName, settings.sPassword, settings.sInstallFolder, settings.sConnectionProbeUrl}
    Private ReadOnly addinConfig As String = Path.Combine(Path.GetDirectoryName(GetType(SharedCode).Assembly.Location), "SelneTix.exe.config")
    ''' <summary>
    ''' This is read once from the test's own output folder. Dispose writes it back over the config
    ''' beside the add-in's assembly, which the constructor replaces with the fixture's copy.
    ''' </summary>
    Private ReadOnly addinConfigText As String = File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SelneTix.exe.config"))
    Private ReadOnly install As String
    Private ReadOnly live As String
    Private ReadOnly folder As String

    ' The state OnStartup sets: instance GUID and temp folder, host version, settings (the install folder
    ' holds <revitVer>\SelneTix.exe; credentials of an account the service does not know as subscribed).
    ' The connector beside the add-in's assembly is pointed at the service too.
    Public Sub New(fixture As SpecServiceFixture)
        svc = fixture
        live = "http://127.0.0.1:" & svc.Port & "/"
        install = Path.Combine(svc.ConnectorFolder, "install")
        Directory.CreateDirectory(Path.Combine(install, "2021"))
        ' Overwriting on every test makes each test start with the fixture's connector and a
        ' config that points at the service directly. This holds even if an earlier test left
        ' another config behind.
        For Each f As String In {"SelneTix.exe", "RevitAPI.dll", "SelneTix.exe.config"}
            File.Copy(Path.Combine(svc.ConnectorFolder, f), Path.Combine(install, "2021", f), True)
        Next
        ' (The console runner shadow-copies the add-in's assembly without the connector the build puts beside it.)
        For Each f As String In {"SelneTix.exe", "RevitAPI.dll"}
            ' These are copied only when missing, while the config on the next line is always
            ' overwritten.
            If Not File.Exists(Path.Combine(Path.GetDirectoryName(addinConfig), f)) Then File.Copy(Path.Combine(svc.ConnectorFolder, f), Path.Combine(Path.GetDirectoryName(addinConfig), f))
        Next
        File.Copy(Path.Combine(svc.ConnectorFolder, "SelneTix.exe.config"), addinConfig, True)

        ' A new GUID per test gives each test its own masterKey temp folder. Files written by one
        ' test (updatedCheck-, CBIKeyNoteReturn.xml, info.txt) then never show up in another, and
        ' Dispose deletes the folder.
        SharedVars.RevitInstanceGUID = Guid.NewGuid().ToString
        SharedVars.revitVer = "2021"
        folder = Path.Combine(Path.GetTempPath(), "masterKey", SharedVars.RevitInstanceGUID)
        Directory.CreateDirectory(folder)
        settings.sInstallFolder = install & Path.DirectorySeparatorChar
        settings.sConnectionProbeUrl = live
        ' The service's subscribed set is static and never cleared. A fresh name is therefore
        ' unknown to it and gets the "not subscribed" reply, OutcomeID 5, until a test calls
        ' Subscribe.
        settings.sUserName = NewUser()
        settings.sPassword = "secret"
        SharedVars.internetConnectionDialogClicked = True
        SharedVars.internetConnectionAvaiable = True
        ' Resetting to 0 lets the project-list test see the value become 5 through its own call.
        SharedVars.txtFormat = 0
        ' Stale hooks would otherwise leak across tests. A queued answer would be consumed by the
        ' next dialog, and LastShown would still point at an old dialog.
        TaskDialog.TestAnswers.Clear()
        TaskDialog.LastShown = Nothing
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        File.WriteAllText(addinConfig, addinConfigText)
        settings.sUserName = saved(0) : settings.sPassword = saved(1) : settings.sInstallFolder = saved(2) : settings.sConnectionProbeUrl = saved(3)
        TaskDialog.TestAnswers.Clear()
        TaskDialog.LastShown = Nothing
        Directory.Delete(folder, True)
    End Sub

    ''' <summary>
    ''' The name is "mk" plus the first 10 hex digits of a new GUID, 12 characters in all, for
    ''' example mk3f2a9c01b7.
    ''' </summary>
    Private Shared Function NewUser() As String
        Return "mk" & Guid.NewGuid().ToString("N").Substring(0, 10)
    End Function

    ''' <summary>
    ''' Binding to port 0 lets the OS pick a free loopback port. After Stop nothing holds the port,
    ''' so a request to it normally finds no listener, or the port can be reused for the relay.
    ''' </summary>
    Private Shared Function FreePort() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        FreePort = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
    End Function

    ''' <summary>
    ''' This parses DateUpdated from the file the last-updated download writes into this test's
    ''' folder. It throws if no successful downloadNextGenProjectKNSmall for TowerA ran first in the
    ''' test.
    ''' </summary>
    Private Function Stamp() As DateTimeOffset
        Return DateTimeOffset.Parse(XElement.Load(Path.Combine(folder, "updatedCheck-" & TowerA & ".xml")).Element("DateUpdated").Value)
    End Function

    <Fact>
    Public Sub A2_CheckLic_NotSubscribedShowsFailedLogin_SubscribedIsRegistered_PasswordDecrypts()
        ' The answer is queued before the call so the Failed Login dialog closes itself with Ok
        ' instead of waiting for a user.
        TaskDialog.TestAnswers.Enqueue(TaskDialogResult.Ok)
        SharedCode.checkLic(1)
        Assert.False(SharedVars.Registered)
        ' The error code 5 is the OutcomeID the service returns for an account it does not know as
        ' subscribed.
        Assert.Equal(5, SharedVars.ErrorCode)
        Assert.Equal("Failed Login", TaskDialog.LastShown.Title)
        Assert.StartsWith("Thanks for your interest in Dortedex MasterKey.", TaskDialog.LastShown.MainContent)
        Assert.Equal("5. Not Subscribed:  UserName " & settings.sUserName, TaskDialog.LastShown.ExpandedContent)

        SpecService.Subscribe(settings.sUserName)
        ' LastShown is cleared so that the Null check below proves the second check showed no
        ' dialog at all.
        TaskDialog.LastShown = Nothing
        SharedCode.checkLic(1)
        Assert.True(SharedVars.Registered)
        Assert.Equal(1, SharedVars.ErrorCode)
        Assert.Null(TaskDialog.LastShown)

        ' activation.txt keeps the password as EncryptStr("MasterKey") wrote it (SetenvironmentUser).
        Dim stored As String = New EncryptStr("MasterKey").EncryptData("s3cret")
        Assert.NotEqual("s3cret", stored)
        Assert.Equal("s3cret", New EncryptStr("MasterKey").DecryptData(stored))
    End Sub

    <Fact>
    Public Sub A3_Probe_AnsweredIsTrue_NotAnsweredShowsDialogUntilRetryReachesService()
        ' The constructor points the probe at the live service, whose plain GET answers 200.
        Assert.True(SharedCode.IsConnectionAvailable())

        ' Nothing listens at the probe address: the code's dialog shows; the test points the probe at
        ' the live service and clicks Retry. frm_Internet1 first (a connection had been seen), then frm_Internet2.
        Dim shown As New List(Of String)
        ' A Windows Forms timer ticks on this thread while a message loop runs, such as the open
        ' dialog's. The handler can therefore act while IsConnectionAvailable is still waiting.
        Dim tm As New Timer With {.Interval = 100}
        AddHandler tm.Tick, Sub()
                                ' OpenForms is copied first because clicking can close a form and
                                ' change the collection during the loop.
                                For Each f As Form In Application.OpenForms.Cast(Of Form).ToArray()
                                    If (f.Name = "frm_Internet1" OrElse f.Name = "frm_Internet2") AndAlso f.Visible Then
                                        shown.Add(f.Name)
                                        ' The probe is restored before the click, so the retry
                                        ' that Button1 triggers reaches the service and the call
                                        ' returns True.
                                        settings.sConnectionProbeUrl = live
                                        CType(f.Controls.Find("Button1", True)(0), Button).PerformClick()
                                    End If
                                Next
                            End Sub
        tm.Start()
        Try
            For i As Integer = 1 To 2
                ' Each pass points the probe at a port with nothing listening, so the probe fails
                ' and a dialog opens. The timer then answers it.
                settings.sConnectionProbeUrl = "http://127.0.0.1:" & FreePort() & "/"
                Assert.True(SharedCode.IsConnectionAvailable())
            Next
        Finally
            ' The timer is stopped even on failure, so it cannot click dialogs in later tests.
            tm.Stop()
        End Try
        Assert.Equal({"frm_Internet1", "frm_Internet2"}, shown)
    End Sub

    <Fact>
    Public Sub ProjectList_SubscribedGivesRowsFormatAndExclusions_UnsubscribedOrBlankKeepsOldList()
        ' Clearing exclusions shows that the value asserted below comes from this call.
        SharedVars.exclusions = Nothing
        SpecService.Subscribe(settings.sUserName)
        Dim list As List(Of cl_Projects) = SharedCode.getProjectListFromNextGen(False)
        Assert.Same(list, SharedVars.NxtGenListofProjects)
        ' The date is read from the service data rather than written out, because the upload test
        ' moves spec_towerA's DateUpdated forward in the same shared data.
        Dim towerADate As String = XElement.Load(Path.Combine(svc.DataFolder, "spec_towerA.xml")).Element("Spec").Element("DateUpdated").Value
        ' The rows are sorted before comparing, so the order of the service's rows does not
        ' matter.
        Assert.Equal({TowerA & "|Tower A|Main Spec|Being Edited|" & towerADate & "|b7f2e1a0-0001-4000-8000-00000000b001|Acme Architects",
                      "6f1c2d3e-4b5a-4c7d-8e9f-0a1b2c3d4e02|City Library|Interior Fitout|Completed|2020-11-20T16:45:00+13:00|b7f2e1a0-0001-4000-8000-00000000b001|Acme Architects"},
                     list.Select(Function(p) String.Join("|", p.GUID, p.ProjName, p.SpecName, p.Status, p.UpdateDate, p.PracticeGUID, p.PracticeName)).OrderBy(Function(x) x))
        Assert.Equal(5, SharedVars.txtFormat)
        Assert.Equal({"2|mm"}, SharedVars.exclusions)

        ' A fresh user is unsubscribed, so the call returns Nothing.
        settings.sUserName = NewUser()
        Assert.Null(SharedCode.getProjectListFromNextGen(False))
        settings.sPassword = ""
        Assert.Null(SharedCode.getProjectListFromNextGen(False))
        ' A failed call leaves the list stored by the earlier successful call in place.
        Assert.Same(list, SharedVars.NxtGenListofProjects)
    End Sub

    <Fact>
    Public Sub Download_FullSpecificationGivesKeynoteEntries_UnknownSpecFails()
        ' A specification the service does not hold: the connector fails, nothing is written.
        Assert.False(SharedCode.downloadNextGenProjectKN("no-such-spec"))
        Assert.False(File.Exists(Path.Combine(folder, "full_no-such-spec.xml")))

        Assert.True(SharedCode.downloadNextGenProjectKN(TowerA))
        ' ToDictionary throws on a repeated KeynoteNo, so this line also checks that the keynote
        ' numbers are unique.
        Dim kn = SharedCode.get_KN_NextGenDoc(TowerA).ToDictionary(Function(k) k.KeynoteNo)
        ' (The upload test changes F10's keynote in the same service data, so G20 is read here.)
        Assert.Equal("Root|WS|Timber framing", String.Join("|", kn("G20").KeynoteParant, kn("G20").KeynoteType, kn("G20").KeynoteText))
        Assert.Equal("G20|Clause|Framing timber", String.Join("|", kn("G20_4.110").KeynoteParant, kn("G20_4.110").KeynoteType, kn("G20_4.110").KeynoteText))
        ' The parent chain runs Root, then work section G20, then clause G20_4.110, then keynote
        ' G20_4.110A. This matches the service's numbering for new keynotes: Prefix G, Number 20,
        ' "_4.", ClauseNo 110, and the letter Chr(65+0) = "A" for the first keynote.
        Assert.Equal("G20_4.110|CBICustom|SG8 radiata pine|kn-a-0002", String.Join("|", kn("G20_4.110A").KeynoteParant, kn("G20_4.110A").KeynoteType, kn("G20_4.110A").KeynoteText, kn("G20_4.110A").KeynoteGUID))
        Assert.Equal("UserCustom", kn("PK1").KeynoteType)
    End Sub

    <Fact>
    Public Sub LastUpdatedCheck_WritesDateUpdatedAndSetsInternet_UnknownSpecLeavesItFalse()
        Dim internet As Boolean = False
        ' The flag can only change because it is passed by reference. It stays False when the
        ' specification is unknown.
        Assert.False(SharedCode.downloadNextGenProjectKNSmall("no-such-spec", internet))
        Assert.False(internet)

        Assert.True(SharedCode.downloadNextGenProjectKNSmall(TowerA, internet))
        Assert.True(internet)
        ' the stamp of the service's stored document
        Assert.Equal(DateTimeOffset.Parse(XElement.Load(Path.Combine(svc.DataFolder, "spec_towerA.xml")).Element("Spec").Element("DateUpdated").Value), Stamp())
    End Sub

    <Fact>
    Public Sub Upload_ClauseKeynoteChange_ReturnedAndSeenInNextDownloadWithNewerStamp()
        ' This fetches the current stamp so the later comparison has a value to compare against.
        Assert.True(SharedCode.downloadNextGenProjectKNSmall(TowerA, False))
        Dim before As DateTimeOffset = Stamp()
        ' CBIkeyNoteUpload.xml as frm_mewMainUI.createCBICustomXMLData writes it (jobs.md 11.5)
        Dim upload = <Specification><SpecGUID><%= TowerA %></SpecGUID><WorkSections><WorkSection>
                             <WorkSectionGUID>ws-a-0001</WorkSectionGUID><Clauses><Clause><ClauseGUID>cl-a-0001</ClauseGUID>
                             <Keynotes><Keynote><KeynoteGUID>kn-a-0001</KeynoteGUID><KeynoteID></KeynoteID>
                                 <KeynoteText>M20 bolts</KeynoteText><DateLastUpdated_Client><%= DateTime.UtcNow.ToString() %></DateLastUpdated_Client>
                                 <PeopleGUID_UpdatedBy_Client></PeopleGUID_UpdatedBy_Client><IsActive>false</IsActive>
                             </Keynote></Keynotes></Clause></Clauses></WorkSection></WorkSections></Specification>
        ' The file is written into this test's temp folder, where the upload reads it.
        upload.Save(Path.Combine(folder, "CBIkeyNoteUpload.xml"))

        Assert.True(SharedCode.uploadloadCBIKNInfo())
        Dim ret As XElement = XElement.Load(Path.Combine(folder, "CBIKeyNoteReturn.xml"))
        ' Single fails if the returned clause keynotes hold zero or several entries with this
        ' GUID. The reply copies all keynotes of the clause.
        Dim returned = ret.Element("SynchKeynotesUp").Element("Specification").Descendants("Keynote").Single(Function(k) k.Element("KeynoteGUID").Value = "kn-a-0001")
        Assert.Equal("M20 bolts|false", returned.Element("KeynoteText").Value & "|" & returned.Element("IsDeleted").Value)

        Assert.True(SharedCode.downloadNextGenProjectKN(TowerA))
        ' F10_4.120A is the keynote number of kn-a-0001 in the sample data. The next full download
        ' shows the uploaded text under that number.
        Assert.Equal("M20 bolts", SharedCode.get_KN_NextGenDoc(TowerA).Single(Function(k) k.KeynoteNo = "F10_4.120A").KeynoteText)
        Assert.True(SharedCode.downloadNextGenProjectKNSmall(TowerA, False))
        ' The service writes at least the old stamp plus one second. For example, a stored
        ' 10:00:00 with the clock at 09:59:59 gives 10:00:01. Truncating to whole seconds never
        ' drops below that, so "greater" holds even if the clock has not moved.
        Assert.True(Stamp() > before)
    End Sub

    <Fact>
    Public Sub VersionInfo_CreateVerInfoFieldsReachTheService()
        SharedCode.createVerInfo(New Autodesk.Revit.ApplicationServices.ControlledApplication)
        ' Only the first line of info.txt is read, and its fields are split on "|".
        Dim fields As String() = File.ReadAllLines(Path.Combine(folder, "info.txt"))(0).Split("|"c)
        Assert.Equal({GetType(SharedCode).Assembly.GetName().Version.ToString, "2021-20200826_1250(x64)", Environment.OSVersion.ToString}, fields)

        ' The connector's list request, seen on its way to the service through a recording relay.
        Dim relayPort As Integer = FreePort()
        Dim bodies As New List(Of String)
        Dim relay As New HttpListener
        relay.Prefixes.Add("http://127.0.0.1:" & relayPort & "/")
        relay.Start()
        ' BeginGetContext is called once, so the relay serves only the first request. The check on
        ' a single body below relies on the list call making exactly one request.
        relay.BeginGetContext(Sub(ar)
                                  Dim ctx = relay.EndGetContext(ar)
                                  Try
                                      Dim body As String = New StreamReader(ctx.Request.InputStream).ReadToEnd()
                                      bodies.Add(body)
                                      Dim wc As New WebClient
                                      wc.Headers("Content-Type") = ctx.Request.ContentType
                                      wc.Headers("SOAPAction") = ctx.Request.Headers("SOAPAction")
                                      ' The body is forwarded to the live service at the same
                                      ' path, with the same Content-Type and SOAPAction. The
                                      ' service's reply is passed back to the connector.
                                      Dim reply As Byte() = Text.Encoding.UTF8.GetBytes(wc.UploadString(live & ctx.Request.Url.AbsolutePath.TrimStart("/"c), body))
                                      ctx.Response.ContentType = "text/xml; charset=utf-8"
                                      ctx.Response.OutputStream.Write(reply, 0, reply.Length)
                                  Finally
                                      ' Closing in Finally answers the connector even if
                                      ' forwarding throws, so the list call does not hang.
                                      ctx.Response.Close()
                                  End Try
                              End Sub, Nothing)
        Try
            ' This rewrites the install copy of the connector config so the connector sends its
            ' requests to the relay port.
            SpecServiceFixture.WriteConnectorConfig(Path.Combine(svc.ConnectorFolder, "SelneTix.exe.config"), Path.Combine(install, "2021", "SelneTix.exe.config"), relayPort)
            SpecService.Subscribe(settings.sUserName)
            ' The count of two matches the two specification rows in the service's sample data.
            Assert.Equal(2, SharedCode.getProjectListFromNextGen(False).Count)
        Finally
            relay.Close()
            ' The fixture's config is restored so later tests reach the service directly again.
            File.Copy(Path.Combine(svc.ConnectorFolder, "SelneTix.exe.config"), Path.Combine(install, "2021", "SelneTix.exe.config"), True)
        End Try
        Dim request As XElement = XDocument.Parse(bodies.Single()).Descendants().First(Function(e) e.Name.LocalName = "GetSpecDocList")
        ' The version fields in the request must equal the info.txt fields, in the same order.
        Assert.Equal(fields, {"UserStat_MasterKeyVersion", "UserStat_CADDesc", "UserStat_OS"}.Select(Function(n) request.Elements().First(Function(e) e.Name.LocalName = n).Value))
    End Sub

End Class
