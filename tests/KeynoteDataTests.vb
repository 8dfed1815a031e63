Imports MasterKeyver2_2021

' The add-in's keynote data path: a downloaded full_<guid>.xml → SharedCode.get_KN_NextGenDoc → the entries,
' with their texts through txtFormater as the practice's display format and exclusions say.
<Collection("AddinSession")>
Public Class KeynoteDataTests

    ''' <summary>
    ''' Single throws when the key is missing or appears more than once, so it cannot look up F20,
    ''' which occurs twice.
    ''' </summary>
    Private Shared Function Entry(kn As List(Of cl_kn_NextGenDoc), key As String) As cl_kn_NextGenDoc
        Return kn.Single(Function(k) k.KeynoteNo = key)
    End Function

    <Fact>
    Public Sub DownloadedSpecificationGivesKeysParentsTypesAndStatuses()
        Using s As New AddinSession
            Dim kn = SharedCode.get_KN_NextGenDoc(AddinSession.SpecGuid)
            ' Each entry is flattened to one pipe-joined row of key, parent, type, status and
            ' deleted flag, so order and content are checked in one assert.
            Dim rows = kn.Select(Function(k) String.Join("|", k.KeynoteNo, k.KeynoteParant, k.KeynoteType, k.KeynoteStatus, k.KeynoteDeleted)).ToList()
            ' Both F20 sections and their clauses carry DuplicateWS. Deleted entries stay in the
            ' list with True. Sections and the project root have Root as parent.
            Assert.Equal({"F10|Root|WS||False", "F10_4.120|F10|Clause||False", "F10_4.120A|F10_4.120|CBICustom||False",
                          "F10_4.120B|F10_4.120|CBICustom||True", "F10_4.130|F10|Clause||False",
                          "F20|Root|WS|DuplicateWS|False", "F20_4.140|F20|Clause|DuplicateWS|False",
                          "F20|Root|WS|DuplicateWS|False", "F20_4.150|F20|Clause|DuplicateWS|False",
                          "Project Keynotes|Root|UserRoot||False", "PK1|Project Keynotes|UserCustom||False",
                          "PK2|Project Keynotes|UserCustom||True"}, rows)
            Dim bolts = Entry(kn, "F10_4.120A")
            Assert.Equal("M16 bolts", bolts.KeynoteText)
            Assert.Equal("kn-0001", bolts.KeynoteGUID)
            Assert.Equal("2021-03-04 10:11:12", bolts.dateModified)
            ' The stored modifier value is turned into a display name through
            ' SharedCode.PersonModified.
            Assert.Equal("Jo Bloggs", SharedCode.PersonModified(bolts.PersonModified))
            Assert.True(Entry(kn, "F10").showDocument)
            Assert.False(bolts.showDocument)
        End Using
    End Sub

    ''' <summary>
    ''' Format 0 keeps the texts as stored, 2 capitalises each word, 3 upper-cases, 4 lower-cases,
    ''' and 5 capitalises only the first letter.
    ''' </summary>
    <Theory>
    <InlineData(0, "Steel framing", "Bolted connections", "Project Keynotes")>
    <InlineData(2, "Steel Framing", "Bolted Connections", "Project Keynotes")>
    <InlineData(3, "STEEL FRAMING", "BOLTED CONNECTIONS", "PROJECT KEYNOTES")>
    <InlineData(4, "steel framing", "bolted connections", "project keynotes")>
    <InlineData(5, "Steel framing", "Bolted connections", "Project keynotes")>
    Public Sub DisplayFormatShapesTheTexts(format As Integer, section As String, clause As String, projectRoot As String)
        Using s As New AddinSession
            ' Clearing exclusions lets no word keep its own casing while the format is applied.
            SharedVars.exclusions = New List(Of String)
            SharedVars.txtFormat = format
            Dim kn = SharedCode.get_KN_NextGenDoc(AddinSession.SpecGuid)
            Assert.Equal(section, kn(0).KeynoteText)
            Assert.Equal(clause, kn(1).KeynoteText)
            ' The project root's key is formatted too, and PK1's parent key follows it, so parent
            ' links still match.
            Assert.Equal(projectRoot, kn.Single(Function(k) k.KeynoteType = "UserRoot").KeynoteNo)
            Assert.Equal(projectRoot, Entry(kn, "PK1").KeynoteParant)
        End Using
    End Sub

    <Fact>
    Public Sub ExclusionsKeepTheirOwnCasingAfterSpacesDigitsOrLetters()
        Using s As New AddinSession
            ' The leading number differs per entry. In the results, mm stays as a separate word,
            ' kg stays after the digits of 12kg, and ab stays after the letter in xab, while 5mmx
            ' is upper-cased in full.
            SharedVars.exclusions = New List(Of String) From {"1|mm", "2|kg", "3|ab"}
            SharedVars.txtFormat = 3
            Assert.Equal("STEEL 12kg PLATE mm Xab 5MMX", SharedCode.txtFormater("steel 12kg plate mm xab 5mmx"))
            SharedVars.txtFormat = 2
            ' Listed words take their listed casing even from upper-case input: 40KG MM becomes
            ' 40kg mm.
            Assert.Equal("Plate 40kg mm", SharedCode.txtFormater("plate 40KG MM"))
            ' AddinSession's Forget resets txtFormat but not exclusions, so they are cleared here
            ' to keep later tests from inheriting them.
            SharedVars.exclusions = New List(Of String)
        End Using
    End Sub

End Class
