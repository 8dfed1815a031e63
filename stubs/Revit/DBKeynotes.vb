' Part of the plain stand-in of the host program's API (Autodesk Revit): the keynote table and the
' external resources it loads from (Autodesk.Revit.DB). A table loads either from a local keynote
' file (key<TAB>text<TAB>parent lines) or from a resource of a registered external resource server,
' whose LoadResource fills a KeyBasedTreeEntriesLoadContent.
Imports System.IO

Namespace Autodesk.Revit.DB

    Public Class KeyBasedTreeEntry
        Public ReadOnly Property Key As String
        Public ReadOnly Property ParentKey As String

        Friend Sub New(key As String, parentKey As String)
            Me.Key = key
            Me.ParentKey = parentKey
        End Sub
    End Class

    Public Class KeynoteEntry
        Inherits KeyBasedTreeEntry
        Public ReadOnly Property KeynoteText As String

        ''' <summary>An entry at the root of the tree.</summary>
        Public Sub New(key As String, keynoteText As String)
            Me.New(key, "", keynoteText)
        End Sub

        Public Sub New(key As String, parentKey As String, keynoteText As String)
            MyBase.New(key, parentKey)
            Me.KeynoteText = keynoteText
        End Sub
    End Class

    Public Class KeyBasedTreeEntries
        Implements IEnumerable(Of KeyBasedTreeEntry)
        Friend ReadOnly Items As List(Of KeyBasedTreeEntry)

        Friend Sub New(items As IEnumerable(Of KeyBasedTreeEntry))
            Me.Items = items.ToList
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of KeyBasedTreeEntry) Implements IEnumerable(Of KeyBasedTreeEntry).GetEnumerator
            Return Items.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Items.GetEnumerator()
        End Function
    End Class

    Public Class KeynoteEntries
        Inherits KeyBasedTreeEntries
        Friend Sub New(items As IEnumerable(Of KeynoteEntry))
            MyBase.New(items)
        End Sub
    End Class

    Public Class FailureMessage
        Private ReadOnly mText As String
        Friend Sub New(text As String)
            mText = text
        End Sub

        Public Function GetDescriptionText() As String
            Return mText
        End Function
    End Class

    Public Class KeyBasedTreeEntriesLoadResults
        Private ReadOnly mMessages As New List(Of FailureMessage)

        Public Function GetFailureMessages() As IList(Of FailureMessage)
            Return mMessages.ToList
        End Function

        Friend Sub Add(text As String)
            mMessages.Add(New FailureMessage(text))
        End Sub
    End Class

    Public Enum ExternalResourceLoadStatus As Integer
        Uninitialized = 0
        Failure = 1
        Success = 2
    End Enum

    ''' <summary>
    ''' What a server's LoadResource fills; LoadStatus tells the host whether it succeeded. Success may be
    ''' set only on content that is ready (key-based entries: built).
    ''' </summary>
    Public Class ExternalResourceLoadContent
        Private mStatus As ExternalResourceLoadStatus = ExternalResourceLoadStatus.Uninitialized

        Public Property LoadStatus As ExternalResourceLoadStatus
            Get
                Return mStatus
            End Get
            Set(value As ExternalResourceLoadStatus)
                If value = ExternalResourceLoadStatus.Success AndAlso Not IsReady() Then Throw New Exceptions.InvalidOperationException("The load content is not ready: its entries have not been built.")
                mStatus = value
            End Set
        End Property

        Friend Overridable Function IsReady() As Boolean
            Return True
        End Function
    End Class

    Public Class ExternalResourceLoadContext
    End Class

    ''' <summary>Added entries reach the table only through BuildEntries; Reset clears both.</summary>
    Public Class KeyBasedTreeEntriesLoadContent
        Inherits ExternalResourceLoadContent
        Private ReadOnly mAdded As New List(Of KeynoteEntry)
        Friend Entries As List(Of KeynoteEntry)

        Public Sub Reset()
            mAdded.Clear()
            Entries = Nothing
        End Sub

        Public Function AddEntry(entry As KeyBasedTreeEntry) As Boolean
            Dim k As KeynoteEntry = TryCast(entry, KeynoteEntry)
            If k Is Nothing Then k = New KeynoteEntry(entry.Key, entry.ParentKey, "")
            mAdded.Add(k)
            Entries = Nothing
            Return True
        End Function

        Public Sub BuildEntries()
            Entries = mAdded.ToList
        End Sub

        Friend Overrides Function IsReady() As Boolean
            Return Entries IsNot Nothing
        End Function
    End Class

    ''' <summary>The document's keynote table: its entries and the resource they came from.</summary>
    Public Class KeynoteTable
        Inherits Element
        Private mEntries As New List(Of KeynoteEntry)
        Private mReference As ExternalResourceReference

        Friend Sub New()
            MyBase.New("Keynote Table")
        End Sub

        Public Shared Function GetKeynoteTable(document As Document) As KeynoteTable
            Return document.KeynoteTableElement
        End Function

        Public Function GetKeyBasedTreeEntries() As KeyBasedTreeEntries
            Return New KeynoteEntries(mEntries)
        End Function

        Public Overrides Function GetExternalResourceReference(resourceType As ExternalResourceType) As ExternalResourceReference
            Return mReference
        End Function

        ''' <summary>Loads the entries again from the current resource. Needs a transaction.</summary>
        Public Function Reload(results As KeyBasedTreeEntriesLoadResults) As ExternalResourceLoadStatus
            If mReference Is Nothing Then
                If results IsNot Nothing Then results.Add("The keynote table has no resource to reload.")
                Return ExternalResourceLoadStatus.Failure
            End If
            Return LoadFrom(mReference, results)
        End Function

        ''' <summary>
        ''' Replaces the entries with those of the resource: a local file, or the registered server's
        ''' LoadResource. On failure the table stays as it was and results (when given) gets the reason.
        ''' Needs a transaction.
        ''' </summary>
        Public Function LoadFrom(resourceReference As ExternalResourceReference, results As KeyBasedTreeEntriesLoadResults) As ExternalResourceLoadStatus
            If Not Document.IsModifiable Then Throw New Exceptions.InvalidOperationException("The document is not modifiable: no transaction is open.")
            Dim entries As List(Of KeynoteEntry) = Nothing
            Dim reason As String = Nothing
            Try
                If resourceReference.ServerId = Guid.Empty Then
                    entries = ReadKeynoteFile(resourceReference.InSessionPath)
                Else
                    Dim server As IExternalResourceServer = TryCast(ExternalService.ExternalServiceRegistry.GetService(ExternalService.ExternalServices.BuiltInExternalServices.ExternalResourceService).GetServer(resourceReference.ServerId), IExternalResourceServer)
                    If server Is Nothing Then
                        reason = "The external resource server " & resourceReference.ServerId.ToString & " is not registered."
                    ElseIf Not server.IsResourceWellFormed(resourceReference) Then
                        reason = "The external resource is not well formed."
                    Else
                        Dim content As New KeyBasedTreeEntriesLoadContent
                        server.LoadResource(Guid.NewGuid, ExternalResourceTypes.BuiltInExternalResourceTypes.KeynoteTable, resourceReference, New ExternalResourceLoadContext, content)
                        If content.LoadStatus <> ExternalResourceLoadStatus.Success Then
                            reason = "The external resource server failed to load the resource."
                        Else
                            entries = content.Entries
                        End If
                    End If
                End If
            Catch ex As Exception
                reason = ex.Message
            End Try
            If entries Is Nothing Then
                If results IsNot Nothing Then results.Add(reason)
                Return ExternalResourceLoadStatus.Failure
            End If
            Dim oldEntries As List(Of KeynoteEntry) = mEntries
            Dim oldReference As ExternalResourceReference = mReference
            Document.RecordChange(Me, Sub() SetContent(oldEntries, oldReference), False)
            SetContent(entries, resourceReference)
            Return ExternalResourceLoadStatus.Success
        End Function

        Friend Sub SetContent(entries As List(Of KeynoteEntry), reference As ExternalResourceReference)
            mEntries = entries.ToList
            mReference = reference
        End Sub

        ''' <summary>Reads a keynote file: key TAB text TAB parent per line; blank lines and lines starting with # are skipped.</summary>
        Friend Shared Function ReadKeynoteFile(path As String) As List(Of KeynoteEntry)
            Dim result As New List(Of KeynoteEntry)
            For Each line As String In File.ReadAllLines(path)
                If line.Trim = "" OrElse line.StartsWith("#") Then Continue For
                Dim parts() As String = line.Split(ControlChars.Tab)
                result.Add(New KeynoteEntry(parts(0), If(parts.Length > 2, parts(2), ""), If(parts.Length > 1, parts(1), "")))
            Next
            Return result
        End Function
    End Class

    ''' <summary>A kind of external resource (compared by identity; one instance per kind).</summary>
    Public Class ExternalResourceType
        Friend ReadOnly Name As String
        Friend Sub New(name As String)
            Me.Name = name
        End Sub

        Public Shared Operator =(a As ExternalResourceType, b As ExternalResourceType) As Boolean
            Return a Is b
        End Operator

        Public Shared Operator <>(a As ExternalResourceType, b As ExternalResourceType) As Boolean
            Return a IsNot b
        End Operator
    End Class

    Public Class ExternalResourceTypes
        Public Class BuiltInExternalResourceTypes
            Public Shared ReadOnly Property KeynoteTable As New ExternalResourceType("KeynoteTable")
        End Class
    End Class

    Public Enum PathType As Integer
        Relative = 0
        Absolute = 1
    End Enum

    ''' <summary>
    ''' Where a resource comes from: a server (ServerId, reference information, version) or a local
    ''' file (ServerId = Guid.Empty, InSessionPath = the file path).
    ''' </summary>
    Public Class ExternalResourceReference
        Private ReadOnly mInfo As Dictionary(Of String, String)

        Public ReadOnly Property ServerId As Guid
        Public ReadOnly Property Version As String
        Public ReadOnly Property InSessionPath As String

        Public Sub New(serverId As Guid, referenceInformation As IDictionary(Of String, String), version As String, inSessionPath As String)
            Me.ServerId = serverId
            mInfo = New Dictionary(Of String, String)(referenceInformation)
            Me.Version = version
            Me.InSessionPath = inSessionPath
        End Sub

        Public Shared Function CreateLocalResource(document As Document, resourceType As ExternalResourceType, path As ModelPath, pathType As PathType) As ExternalResourceReference
            Return New ExternalResourceReference(Guid.Empty, New Dictionary(Of String, String), "", ModelPathUtils.ConvertModelPathToUserVisiblePath(path))
        End Function

        Public Function GetReferenceInformation() As IDictionary(Of String, String)
            Return New Dictionary(Of String, String)(mInfo)
        End Function

        ''' <summary>The last part of the in-session path, e.g. "name.txt".</summary>
        Public Function GetResourceShortDisplayName() As String
            Return InSessionPath.Substring(InSessionPath.LastIndexOfAny({"/"c, "\"c}) + 1)
        End Function
    End Class

    Public Class ExternalResourceMatchOptions
        Public Sub New(resourceType As ExternalResourceType)
        End Sub
    End Class

    ''' <summary>The resources a server offers in one folder; a server's SetupBrowserData fills it.</summary>
    Public Class ExternalResourceBrowserData
        Private ReadOnly mServerId As Guid
        Private ReadOnly mResources As New List(Of ExternalResourceReference)

        Public ReadOnly Property FolderPath As String

        Public Sub New(document As Document, serverId As Guid, folderPath As String, options As ExternalResourceMatchOptions)
            mServerId = serverId
            Me.FolderPath = folderPath
        End Sub

        ''' <summary>
        ''' Adds a resource; its in-session path is "server name://" followed by what the server's
        ''' GetInSessionPath makes of its saved path "folder/name" (the folder without its leading "/").
        ''' </summary>
        Public Sub AddResource(resourceName As String, resourceVersion As String, referenceInformation As IDictionary(Of String, String))
            Dim server As IExternalResourceServer = TryCast(ExternalService.ExternalServiceRegistry.GetService(ExternalService.ExternalServices.BuiltInExternalServices.ExternalResourceService).GetServer(mServerId), IExternalResourceServer)
            Dim savedPath As String = If(FolderPath.EndsWith("/"), FolderPath, FolderPath & "/").TrimStart("/"c) & resourceName
            If server IsNot Nothing Then savedPath = server.GetInSessionPath(New ExternalResourceReference(mServerId, referenceInformation, resourceVersion, savedPath), savedPath)
            mResources.Add(New ExternalResourceReference(mServerId, referenceInformation, resourceVersion, If(server Is Nothing, mServerId.ToString, server.GetName()) & "://" & savedPath))
        End Sub

        Public Function GetResources() As IList(Of ExternalResourceReference)
            Return mResources.ToList
        End Function
    End Class

    ''' <summary>What the host knows of a resource's version compared with the server's.</summary>
    Public Enum ResourceVersionStatus As Integer
        Current = 0
        OutOfDate = 1
    End Enum

    ''' <summary>A server that provides external resources (the add-in's keynote server implements it).</summary>
    Public Interface IExternalResourceServer
        Inherits ExternalService.IExternalServer
        Function SupportsExternalResourceType(resourceType As ExternalResourceType) As Boolean
        Sub SetupBrowserData(browserData As ExternalResourceBrowserData)
        Function IsResourceWellFormed(extRef As ExternalResourceReference) As Boolean
        Sub LoadResource(loadRequestId As Guid, resourceType As ExternalResourceType, resourceReference As ExternalResourceReference, loadContext As ExternalResourceLoadContext, loadContent As ExternalResourceLoadContent)
        Function GetResourceVersionStatus(extRef As ExternalResourceReference) As ResourceVersionStatus
        Function AreSameResources(reference1 As IDictionary(Of String, String), reference2 As IDictionary(Of String, String)) As Boolean
        Function GetIconPath() As String
        Function GetInSessionPath(err As ExternalResourceReference, savedPath As String) As String
        Function GetShortName() As String
        Sub GetTypeSpecificServerOperations(extensions As ExternalResourceServerExtensions)
    End Interface

    ''' <summary>Type-specific operations a resource server may add (none are used here).</summary>
    Public Class ExternalResourceServerExtensions
    End Class

End Namespace
