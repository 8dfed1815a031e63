Imports System.Net
Imports System.Net.Sockets
Imports System.Text.RegularExpressions
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.ExtensibleStorage
Imports Autodesk.Revit.UI
Imports MasterKeyver2_2021

' U1 and U2: the add-in's updaters, called by the stand-in host when a transaction commits.
<Collection("AddinSession")>
Public Class UpdaterTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance of this class for every test, so each test gets a fresh session,
    ''' and Dispose runs after every test.
    ''' </summary>
    Private ReadOnly s As New AddinSession
    Private ReadOnly settings As MasterKeyver2_2021.My.MySettings = MasterKeyver2_2021.My.MySettings.Default
    ''' <summary>
    ''' These values are captured before any test changes the shared default settings. Dispose
    ''' writes them back by index, so the order here must match the order used there.
    ''' </summary>
    Private ReadOnly savedSettings As String() = {settings.sUserName, settings.sPassword, settings.sInstallFolder, settings.sConnectionProbeUrl}

    Public Sub Dispose() Implements IDisposable.Dispose
        settings.sUserName = savedSettings(0)
        settings.sPassword = savedSettings(1)
        settings.sInstallFolder = savedSettings(2)
        settings.sConnectionProbeUrl = savedSettings(3)
        ' The session is disposed only after the four settings are restored.
        s.Dispose()
    End Sub

    ''' <summary>
    ''' Transaction start and commit happen around the change, so assertions made after Commit
    ''' already see what the updaters did on commit.
    ''' </summary>
    Private Sub Commit(change As Action)
        Dim t As New Transaction(s.Doc, "Change")
        t.Start()
        change()
        t.Commit()
    End Sub

    ' The element's MasterKey link data (schema 985ab044-...) as WS|clause|key|text; "none" when it has none.
    Private Shared Function Link(e As Element) As String
        ' Any exception from the schema lookup, the entity read or a field read is returned as
        ' "none". An element with no link data is then compared as an ordinary string.
        Dim sc As Schema = Schema.Lookup(New Guid("985ab044-84d9-4a41-9fba-6da7025c8e4e"))
        Try
            Dim en As Entity = e.GetEntity(sc)
            ' The fields are joined in a fixed order. For example,
            ' "F10_4.120|kn-0001|F10_4.120A|M16 bolts" means WS_GUID is F10_4.120, the clause is
            ' kn-0001, the key value is F10_4.120A and the text is M16 bolts.
            Return String.Join("|", {"WS_GUID", "Cluase_GUID", "Cluase_KeyValue", "Cluase_KeyText"}.Select(Function(f) en.Get(Of String)(sc.GetField(f))))
        Catch ex As Exception
            Return "none"
        End Try
    End Function

    <Fact>
    Public Sub U1_KeynoteChangeWritesLinkData_SpecUnknownOrphanedAndUserTag()
        ' This is filled before the first commit, because the expected link data below comes from
        ' keys in this specification's list.
        SharedVars.kn_NextGenDoc = SharedCode.get_KN_NextGenDoc(AddinSession.SpecGuid)
        Dim wall As Element = s.Doc.AddElement(New FamilySymbol("Wall 1", "Basic Wall"))
        wall.AddParameter(BuiltInParameter.KEYNOTE_PARAM, "")
        Dim tag As Element = s.Doc.AddElement(New IndependentTag("User keynote 1"))
        tag.AddParameter(BuiltInParameter.KEY_VALUE, "")
        tag.AddParameter(CType(-1140423, BuiltInParameter), "User")

        ' An unknown key gives "custom" in the first field and leaves the other three empty.
        Commit(Sub() wall.Parameter(BuiltInParameter.KEYNOTE_PARAM).Set("ZZ9"))
        Assert.Equal("custom|||", Link(wall))
        Commit(Sub() wall.Parameter(BuiltInParameter.KEYNOTE_PARAM).Set("F10_4.120A"))
        Assert.Equal("F10_4.120|kn-0001|F10_4.120A|M16 bolts", Link(wall))
        ' The expected string is the same as before, so an unmatched key leaves the earlier link
        ' data in place.
        Commit(Sub() wall.Parameter(BuiltInParameter.KEYNOTE_PARAM).Set("Orphaned"))
        Assert.Equal("F10_4.120|kn-0001|F10_4.120A|M16 bolts", Link(wall))

        ' A tag whose keynote source is "User" gets "Project Keynotes" as its first field.
        Commit(Sub() tag.Parameter(BuiltInParameter.KEY_VALUE).Set("PK1"))
        Assert.Equal("Project Keynotes|uk-0001|PK1|Site specific note", Link(tag))
    End Sub

    ' checkLic(2) runs the real connector, found under sInstallFolder, against the service replacement.
    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub U2_NewTagGetsDroppedKeynoteAfterLicenceCheck_NextTagWithoutDropOnlyLinks(subscribed As Boolean)
        ' The same port is used for the service, the rewritten connector config and the probe URL,
        ' so all three point at one listener.
        Dim port As Integer = FreePort()
        Dim install As String = Path.Combine(Path.GetTempPath(), "mkinst-" & Guid.NewGuid().ToString("N"))
        Dim bin As String = AppDomain.CurrentDomain.BaseDirectory
        Directory.CreateDirectory(Path.Combine(install, "2021"))
        For Each f As String In {"SelneTix.exe", "RevitAPI.dll"}
            File.Copy(Path.Combine(bin, f), Path.Combine(install, "2021", f))
        Next
        File.WriteAllText(Path.Combine(install, "2021", "SelneTix.exe.config"),
                          Regex.Replace(File.ReadAllText(Path.Combine(bin, "SelneTix.exe.config")), "http://127\.0\.0\.1:\d+/", "http://127.0.0.1:" & port & "/"))
        Dim dataDir As String = Path.Combine(install, "specs")
        Directory.CreateDirectory(dataDir)
        Dim svc As SpecService = SpecService.Start(port, dataDir)
        Try
            settings.sInstallFolder = install & Path.DirectorySeparatorChar
            settings.sConnectionProbeUrl = "http://127.0.0.1:" & port & "/"
            ' A random suffix keeps a subscription made in one theory case from matching the user
            ' name in another.
            settings.sUserName = "u2" & Guid.NewGuid().ToString("N").Substring(0, 8)
            settings.sPassword = "secret"
            ' Unsubscribed runs queue an Ok answer for the failed-login dialog that the licence
            ' check shows.
            If subscribed Then SpecService.Subscribe(settings.sUserName) Else TaskDialog.TestAnswers.Enqueue(TaskDialogResult.Ok)

            SharedVars.kn_NextGenDoc = SharedCode.get_KN_NextGenDoc(AddinSession.SpecGuid)
            Dim dropped = SharedVars.kn_NextGenDoc.First(Function(k) k.KeynoteNo = "F10_4.120A")
            ' The dropped node's Tag carries the keynote, and the node is expected to be cleared
            ' once the first tag commits.
            SharedVars.SharedDroppedNode = New DevComponents.AdvTree.Node With {.Tag = dropped}
            Dim tag1 As Element = NewKeynoteTag("Tag 1")
            Commit(Sub() s.Doc.AddElement(tag1))

            Assert.Equal(subscribed, SharedVars.Registered)
            If subscribed Then
                Assert.Null(TaskDialog.LastShown)
            Else
                Assert.Equal("Failed Login", TaskDialog.LastShown.Title)
                Assert.StartsWith("You have received this warning message because MasterKey has detected that you are not currently logged in.", TaskDialog.LastShown.MainContent)
                Assert.Equal("5. Not Subscribed:  UserName " & settings.sUserName, TaskDialog.LastShown.ExpandedContent)
                ' This answer is queued for one more dialog on the unsubscribed path, and the
                ' Assert.Empty at the end requires it to be used.
                TaskDialog.TestAnswers.Enqueue(TaskDialogResult.Ok)
            End If
            ' All three keynote parameters of the new tag receive the dropped key.
            For Each p As Integer In {-1140418, -1140421, -1140422}
                Assert.Equal("F10_4.120A", tag1.Parameter(CType(p, BuiltInParameter)).AsString)
            Next
            Assert.Equal("F10_4.120|kn-0001|F10_4.120A|M16 bolts", Link(tag1))
            Assert.Null(SharedVars.SharedDroppedNode)

            ' a second tag, placed without a dropped keynote, keeps its own keynote and gets its link data
            Dim tag2 As Element = NewKeynoteTag("Tag 2")
            ' The key is set before the tag is added, so the commit sees a tag that already has
            ' its own keynote.
            tag2.Parameter(BuiltInParameter.KEY_VALUE).Set("PK1")
            Commit(Sub() s.Doc.AddElement(tag2))
            Assert.Equal("PK1", tag2.Parameter(BuiltInParameter.KEY_VALUE).AsString)
            Assert.Equal("", tag2.Parameter(BuiltInParameter.KEYNOTE_PARAM).AsString)
            Assert.Equal("Project Keynotes|uk-0001|PK1|Site specific note", Link(tag2))
            ' An empty queue shows that exactly as many dialogs appeared as answers were queued.
            Assert.Empty(TaskDialog.TestAnswers)
        Finally
            ' This cleanup runs even when an assertion fails; the changed settings are restored
            ' separately by Dispose.
            svc.Stop()
            Directory.Delete(install, True)
        End Try
    End Sub

    ' A user keynote tag as the host creates one: three empty keynote parameters, keynote source "User".
    Private Shared Function NewKeynoteTag(name As String) As Element
        Dim tag As New IndependentTag(name)
        For Each p As Integer In {-1140418, -1140421, -1140422}
            tag.AddParameter(CType(p, BuiltInParameter), "")
        Next
        tag.AddParameter(CType(-1140423, BuiltInParameter), "User")
        Return tag
    End Function

    ''' <summary>
    ''' Binding to port 0 makes the OS pick a free loopback port, which is read back and then
    ''' released.
    ''' </summary>
    Private Shared Function FreePort() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim port As Integer = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Return port
    End Function

End Class
