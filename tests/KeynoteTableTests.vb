Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports MasterKeyver2_2021

' S1 and E3: the model's keynote table fed from a downloaded specification through the add-in's
' external resource server, and read back by the current-keynotes external event; X4's label from the keynote file.
<Collection("AddinSession")>
Public Class KeynoteTableTests
    Implements IDisposable

    Private ReadOnly s As New AddinSession

    ' What the table holds for tests/data: sections at the root, clauses and keynotes under their parents;
    ' the duplicate section F20 (both copies, with their clauses) and the deleted F10_4.120B and PK2 left out.
    Private Shared ReadOnly Expected As String() = {"F10||Steel framing", "F10_4.120|F10|Bolted connections",
        "F10_4.120A|F10_4.120|M16 bolts", "F10_4.130|F10|Welded connections", "Project Keynotes||", "PK1|Project Keynotes|Site specific note"}

    Public Sub Dispose() Implements IDisposable.Dispose
        s.Dispose()
    End Sub

    ' The host loads the table from a resource of the server, as ExtEvent.changeResource2 browses and loads it.
    Private Function LoadFromServer(dbKey As String, results As KeyBasedTreeEntriesLoadResults) As ExternalResourceReference
        Dim browserData As New ExternalResourceBrowserData(s.Doc, SharedVars.mkServer.GetServerId(), "/", New ExternalResourceMatchOptions(ExternalResourceTypes.BuiltInExternalResourceTypes.KeynoteTable))
        browserData.AddResource("Tower A - Main Spec.txt", KeynotesDatabase.CurrentVersion, New Dictionary(Of String, String) From {{"DBKey", dbKey}})
        Dim ref As ExternalResourceReference = browserData.GetResources()(0)
        Dim t As New Transaction(s.Doc, "Reload")
        t.Start()
        KeynoteTable.GetKeynoteTable(s.Doc).LoadFrom(ref, results)
        t.Commit()
        Return ref
    End Function

    Private Function TableEntries() As List(Of String)
        Return KeynoteTable.GetKeynoteTable(s.Doc).GetKeyBasedTreeEntries().Cast(Of KeynoteEntry)().Select(Function(e) e.Key & "|" & e.ParentKey & "|" & e.KeynoteText).ToList
    End Function

    <Fact>
    Public Sub S1_TableLoadsSpecificationThroughServer_VersionFollowsServerStamp()
        SharedVars.kn_NextGenDoc = SharedCode.get_KN_NextGenDoc(AddinSession.SpecGuid)
        SharedVars.mk_ServerSideDataUpdated = "2021-03-04T10:11:12+13:00"
        Dim results As New KeyBasedTreeEntriesLoadResults
        Dim ref As ExternalResourceReference = LoadFromServer("1", results)

        Assert.Equal("MasterKey ver 2://Tower A - Main Spec.txt", ref.InSessionPath)
        Assert.Empty(results.GetFailureMessages())
        Assert.Equal(Expected, TableEntries())
        Assert.Equal(ResourceVersionStatus.Current, SharedVars.mkServer.GetResourceVersionStatus(ref))
        SharedVars.mk_ServerSideDataUpdated = "OutOfDate"   ' what the pane's refresh buttons set
        Assert.Equal(ResourceVersionStatus.OutOfDate, SharedVars.mkServer.GetResourceVersionStatus(ref))
    End Sub

    <Fact>
    Public Sub S1_DBKeyReadBack_InvalidKeyRejectedAndTableKept()
        SharedVars.kn_NextGenDoc = SharedCode.get_KN_NextGenDoc(AddinSession.SpecGuid)
        Assert.Equal("1", SharedCode.getDBIDfromProject(s.Doc))   ' no resource yet
        LoadFromServer("2", Nothing)
        Assert.Equal("2", SharedCode.getDBIDfromProject(s.Doc))

        Dim results As New KeyBasedTreeEntriesLoadResults
        Dim bad As ExternalResourceReference = LoadFromServer("abc", results)
        Assert.False(SharedVars.mkServer.IsResourceWellFormed(bad))
        Assert.NotEmpty(results.GetFailureMessages())
        Assert.Equal(Expected, TableEntries())
        Assert.Equal("2", SharedCode.getDBIDfromProject(s.Doc))
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() KeynotesDatabase.LoadKeynoteEntries("0", New KeyBasedTreeEntriesLoadContent))

        ' The host's rule that the server's LoadResource keeps: entries added but not built cannot be marked loaded.
        Dim unbuilt As New KeyBasedTreeEntriesLoadContent
        KeynotesDatabase.LoadKeynoteEntries("1", unbuilt)
        Assert.Throws(Of Autodesk.Revit.Exceptions.InvalidOperationException)(Sub() unbuilt.LoadStatus = ExternalResourceLoadStatus.Success)
    End Sub

    ' X4: the pane's label takes the document name from the keynote file's marker line (none without it); the file is
    ' free again after each read.
    <Fact>
    Public Sub X4_DocNameReadFromKeynoteFileMarker_FileReleasedAfterEachRead()
        Dim knFile As String = Path.Combine(s.Folder, "Tower A - Main Spec.txt")
        File.WriteAllLines(knFile, {"#DortedexDocName = Tower A - Main Spec", "F10" & vbTab & "Steel framing"})
        SharedVars.docKNPathLoc = knFile
        Try
            Assert.Equal("Tower A - Main Spec", SharedCode.readPIDOcNameStr())
            File.Open(knFile, FileMode.Open, FileAccess.ReadWrite, FileShare.None).Close()
            File.WriteAllLines(knFile, {"F10" & vbTab & "Steel framing"})
            Assert.Null(SharedCode.readPIDOcNameStr())
            File.Open(knFile, FileMode.Open, FileAccess.ReadWrite, FileShare.None).Close()
        Finally
            SharedVars.docKNPathLoc = ""
        End Try
    End Sub

    <Fact>
    Public Sub E3_CurrentDocKeynotesEventReadsTableAndClearsSharedBol()
        SharedVars.kn_NextGenDoc = SharedCode.get_KN_NextGenDoc(AddinSession.SpecGuid)
        LoadFromServer("1", Nothing)
        SharedVars.SharedBol = True
        SharedVars.kn_CurrentDoc.Add(New cl_kn_CurrentDoc With {.KeynoteNo = "stale"})

        ExternalEvent.Create(New ExtEvent_getCurrentDocKN).Raise()
        Assert.Equal(1, ExternalEvent.RunPending(s.UiApp))

        Assert.False(SharedVars.SharedBol)
        Assert.Equal(Expected, SharedVars.kn_CurrentDoc.Select(Function(k) k.KeynoteNo & "|" & k.KeynoteParant & "|" & k.KeynoteText).ToList)
    End Sub

End Class
