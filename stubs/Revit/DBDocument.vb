' Part of the plain stand-in of the host program's API (Autodesk Revit): the in-memory Document,
' its model file (the stand-in's own XML format, see README), and Transaction with the change record
' that drives the updaters.
Imports System.IO
Imports System.Xml.Linq

Namespace Autodesk.Revit.DB

    ''' <summary>
    ''' An open model: elements by id, one ProjectInfo, one KeynoteTable, one View. Build one in code
    ''' with New Document and AddElement, or read a model file with Document.Open.
    ''' </summary>
    Public Class Document
        Private ReadOnly mElements As New Dictionary(Of Integer, Element)
        Private mTransaction As Transaction
        Private ReadOnly mUndo As New List(Of Action)
        Private ReadOnly mAdded As New List(Of ElementId)
        Private ReadOnly mModified As New List(Of ElementId)

        Public Property Title As String = "Untitled"
        ''' <summary>The model file's full path; "" for a document never saved.</summary>
        Public Property PathName As String = ""
        Public Property IsWorkshared As Boolean
        Public Property IsFamilyDocument As Boolean
        ''' <summary>The session the document is open in (set by Application.OpenDocumentFile, or by the host).</summary>
        Public Property Application As Global.Autodesk.Revit.ApplicationServices.Application

        Public ReadOnly Property ProjectInformation As ProjectInfo
        Friend ReadOnly Property KeynoteTableElement As KeynoteTable
        ''' <summary>Host side: the document's view (what view activation hands out).</summary>
        Public ReadOnly Property ActiveView As View

        Public Sub New()
            ProjectInformation = CType(AddElement(New ProjectInfo), ProjectInfo)
            KeynoteTableElement = CType(AddElement(New KeynoteTable), KeynoteTable)
            ActiveView = CType(AddElement(New View("Level 1")), View)
        End Sub

        ''' <summary>True while a transaction is open: only then may the model change.</summary>
        Public ReadOnly Property IsModifiable As Boolean
            Get
                Return mTransaction IsNot Nothing
            End Get
        End Property

        Public Function GetElement(id As ElementId) As Element
            Dim e As Element = Nothing
            If id IsNot Nothing Then mElements.TryGetValue(id.IntegerValue, e)
            Return e
        End Function

        Public Function GetElement(ref As Reference) As Element
            Return GetElement(ref.ElementId)
        End Function

        ''' <summary>
        ''' Host side: puts an element into the document and gives it the next free id (or keeps the
        ''' id it has). Inside a transaction it counts as added (updater triggers "element addition").
        ''' </summary>
        Public Function AddElement(e As Element) As Element
            If e.Id Is Nothing Then e.Id = New ElementId(If(mElements.Count = 0, 1, mElements.Keys.Max + 1))
            If mElements.ContainsKey(e.Id.IntegerValue) Then Throw New ArgumentException("Element id " & e.Id.ToString & " is already used.")
            If IsModifiable Then RecordChange(e, Sub() mElements.Remove(e.Id.IntegerValue), True)
            e.Document = Me
            mElements(e.Id.IntegerValue) = e
            Return e
        End Function

        Friend ReadOnly Property Elements As IEnumerable(Of Element)
            Get
                Return mElements.Values
            End Get
        End Property

        ''' <summary>Loads a family file into the document (a family type named after the file). Needs a transaction.</summary>
        Public Function LoadFamily(filename As String) As Boolean
            If Not IsModifiable Then Throw New Exceptions.InvalidOperationException("The document is not modifiable: no transaction is open.")
            If Not File.Exists(filename) Then Return False
            Dim n As String = Path.GetFileNameWithoutExtension(filename)
            AddElement(New FamilySymbol(n, n))
            Return True
        End Function

        ''' <summary>Notes a change to an element in the open transaction (and how to undo it); refuses it when none is open.</summary>
        Friend Sub RecordChange(e As Element, undo As Action, added As Boolean)
            If Not IsModifiable Then Throw New Exceptions.InvalidOperationException("Attempt to modify the model outside of a transaction.")
            mUndo.Add(undo)
            If added Then
                mAdded.Add(e.Id)
            ElseIf Not mModified.Contains(e.Id) Then
                mModified.Add(e.Id)
            End If
        End Sub

        Friend Sub BeginTransaction(t As Transaction)
            If mTransaction IsNot Nothing Then Throw New Exceptions.InvalidOperationException("Another transaction is already open in this document.")
            mTransaction = t
        End Sub

        Friend Sub CommitTransaction()
            Try
                Dim added As List(Of ElementId) = mAdded.ToList
                Dim modified As List(Of ElementId) = mModified.Where(Function(id) Not added.Contains(id)).ToList
                UpdaterRegistry.RunUpdaters(Me, added, modified)
            Finally
                EndTransaction()
            End Try
        End Sub

        Friend Sub RollBackTransaction()
            For i As Integer = mUndo.Count - 1 To 0 Step -1
                mUndo(i)()
            Next
            EndTransaction()
        End Sub

        Private Sub EndTransaction()
            mTransaction = Nothing
            mUndo.Clear()
            mAdded.Clear()
            mModified.Clear()
        End Sub

        ''' <summary>
        ''' Host side: reads a model file of the stand-in's XML format (see README):
        ''' &lt;Model title workshared family&gt; with &lt;Element&gt;s (id, name, class Element|FamilySymbol|IndependentTag,
        ''' family, category, categoryName, type, owner; &lt;Parameter name value readOnly/&gt; children),
        ''' &lt;ProjectInformation&gt; (owner, Parameters) and &lt;KeynoteTable file&gt; (&lt;Entry key text parent/&gt;).
        ''' </summary>
        Public Shared Function Open(path As String) As Document
            Dim full As String = IO.Path.GetFullPath(path)
            Dim x As XElement = XDocument.Load(full).Root
            Dim doc As New Document
            doc.PathName = full
            doc.Title = If(CStr(x.Attribute("title")), IO.Path.GetFileNameWithoutExtension(full))
            doc.IsWorkshared = CStr(x.Attribute("workshared")) = "true"
            doc.IsFamilyDocument = CStr(x.Attribute("family")) = "true"
            For Each ex As XElement In x.Elements("Element")
                Dim cat As BuiltInCategory = BuiltInCategory.INVALID
                If ex.Attribute("category") IsNot Nothing Then cat = CType([Enum].Parse(GetType(BuiltInCategory), CStr(ex.Attribute("category"))), BuiltInCategory)
                Dim name As String = If(CStr(ex.Attribute("name")), "")
                Dim e As Element
                Select Case CStr(ex.Attribute("class"))
                    Case "FamilySymbol" : e = New FamilySymbol(name, If(CStr(ex.Attribute("family")), ""), cat, CStr(ex.Attribute("categoryName")))
                    Case "IndependentTag" : e = New IndependentTag(name, If(ex.Attribute("category") Is Nothing, BuiltInCategory.OST_KeynoteTags, cat))
                    Case Else : e = New Element(name, cat, CStr(ex.Attribute("categoryName")))
                End Select
                If ex.Attribute("type") IsNot Nothing Then e.IsElementType = CStr(ex.Attribute("type")) = "true"
                If ex.Attribute("id") IsNot Nothing Then e.Id = New ElementId(CInt(ex.Attribute("id")))
                ReadOwnerAndParameters(ex, e)
                doc.AddElement(e)
            Next
            Dim pi As XElement = x.Element("ProjectInformation")
            If pi IsNot Nothing Then ReadOwnerAndParameters(pi, doc.ProjectInformation)
            Dim kt As XElement = x.Element("KeynoteTable")
            If kt IsNot Nothing Then
                Dim entries As New List(Of KeynoteEntry)
                Dim ref As ExternalResourceReference = Nothing
                If kt.Attribute("file") IsNot Nothing Then
                    Dim f As String = IO.Path.Combine(IO.Path.GetDirectoryName(full), CStr(kt.Attribute("file")))
                    ref = ExternalResourceReference.CreateLocalResource(doc, ExternalResourceTypes.BuiltInExternalResourceTypes.KeynoteTable, ModelPathUtils.ConvertUserVisiblePathToModelPath(f), PathType.Absolute)
                    entries.AddRange(KeynoteTable.ReadKeynoteFile(f))
                End If
                For Each en As XElement In kt.Elements("Entry")
                    entries.Add(New KeynoteEntry(CStr(en.Attribute("key")), If(CStr(en.Attribute("parent")), ""), If(CStr(en.Attribute("text")), "")))
                Next
                doc.KeynoteTableElement.SetContent(entries, ref)
            End If
            Return doc
        End Function

        Private Shared Sub ReadOwnerAndParameters(x As XElement, e As Element)
            If x.Attribute("owner") IsNot Nothing Then e.Owner = CStr(x.Attribute("owner"))
            For Each px As XElement In x.Elements("Parameter")
                Dim bip As BuiltInParameter = CType([Enum].Parse(GetType(BuiltInParameter), CStr(px.Attribute("name"))), BuiltInParameter)
                e.AddParameter(bip, CStr(px.Attribute("value")), CStr(px.Attribute("readOnly")) = "true")
            Next
        End Sub
    End Class

    Public Enum TransactionStatus As Integer
        Uninitialized = 0
        Started = 1
        RolledBack = 2
        Committed = 3
    End Enum

    ''' <summary>
    ''' A change to a document. Restartable: Start, then Commit or RollBack, then Start again. On Commit
    ''' the registered updaters run (still inside the transaction) for the elements added and modified.
    ''' </summary>
    Public Class Transaction
        Private ReadOnly mDoc As Document
        Private mStatus As TransactionStatus = TransactionStatus.Uninitialized

        Public Sub New(doc As Document, name As String)
            mDoc = doc
            Me.Name = name
        End Sub

        Public ReadOnly Property Name As String

        Public Function GetStatus() As TransactionStatus
            Return mStatus
        End Function

        Public Function Start() As TransactionStatus
            If mStatus = TransactionStatus.Started Then Throw New Exceptions.InvalidOperationException("The transaction has already been started.")
            mDoc.BeginTransaction(Me)
            mStatus = TransactionStatus.Started
            Return mStatus
        End Function

        Public Function Commit() As TransactionStatus
            If mStatus <> TransactionStatus.Started Then Throw New Exceptions.InvalidOperationException("The transaction has not been started.")
            mStatus = TransactionStatus.Committed
            mDoc.CommitTransaction()
            Return mStatus
        End Function

        Public Function RollBack() As TransactionStatus
            If mStatus <> TransactionStatus.Started Then Throw New Exceptions.InvalidOperationException("The transaction has not been started.")
            mStatus = TransactionStatus.RolledBack
            mDoc.RollBackTransaction()
            Return mStatus
        End Function
    End Class

End Namespace
