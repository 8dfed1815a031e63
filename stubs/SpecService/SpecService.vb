' Small working replacement of the specification web service: serves the SOAP contracts
' CalnonorSvr.IMasterKey2 (the connector SelneTix.exe) and MKSvr.ISpecDocExport (the add-in's
' "Test export") on 127.0.0.1, from specification documents kept as XML files in a data folder,
' and answers a plain GET / with 200 (the add-in's connection probe).
' Sign-in is a plain stand-in: user name and password are taken as given. The subscription check
' stays in force: the list reply says "not subscribed" (OutcomeID 5, no rows) for every account
' until a test's own call to Subscribe marks it subscribed.
Imports System.Net
Imports System.Text
Imports System.Threading

Public Class SpecService

    Private Shared ReadOnly SoapNs As XNamespace = "http://schemas.xmlsoap.org/soap/envelope/"
    Private Shared ReadOnly Subscribed As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    Private Shared ReadOnly DataLock As New Object

    Private ReadOnly listener As New HttpListener
    Private ReadOnly dataFolder As String

    ''' <summary>Starts serving on http://127.0.0.1:port/ from the specification files in dataFolder.</summary>
    Public Shared Function Start(port As Integer, dataFolder As String) As SpecService
        Dim svc As New SpecService(dataFolder)
        svc.listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        svc.listener.Start()
        Dim t As New Thread(AddressOf svc.Listen)
        t.IsBackground = True
        t.Start()
        Return svc
    End Function

    ''' <summary>Marks an account subscribed (for tests only): its list reply then carries OutcomeID 1 and the rows.</summary>
    Public Shared Sub Subscribe(userName As String)
        SyncLock Subscribed
            Subscribed.Add(userName)
        End SyncLock
    End Sub

    Public Sub [Stop]()
        listener.Close()
    End Sub

    Private Sub New(folder As String)
        dataFolder = folder
    End Sub

    Private Sub Listen()
        Try
            While listener.IsListening
                Dim ctx As HttpListenerContext = listener.GetContext()
                ThreadPool.QueueUserWorkItem(Sub() Serve(ctx))
            End While
        Catch ex As Exception
            ' the listener was closed
        End Try
    End Sub

    Private Sub Serve(ctx As HttpListenerContext)
        Dim status As Integer = 200
        Dim reply As String
        Dim contentType As String = "text/xml; charset=utf-8"
        Try
            If ctx.Request.HttpMethod = "GET" Then
                contentType = "text/plain; charset=utf-8"
                reply = "Specification service replacement"
            Else
                Dim body As String
                Using sr As New StreamReader(ctx.Request.InputStream, Encoding.UTF8)
                    body = sr.ReadToEnd()
                End Using
                Dim request As XElement = XDocument.Parse(body).Root.Element(SoapNs + "Body").Elements().First()
                Try
                    Dim result As XElement
                    SyncLock DataLock
                        result = Answer(request)
                    End SyncLock
                    Dim ns As XNamespace = request.Name.Namespace
                    reply = Envelope(New XElement(ns + (request.Name.LocalName & "Response"), New XElement(ns + (request.Name.LocalName & "Result"), result)))
                Catch ex As Exception
                    status = 500
                    reply = Envelope(New XElement(SoapNs + "Fault", New XElement("faultcode", "s:Client"), New XElement("faultstring", ex.Message)))
                End Try
            End If
        Catch ex As Exception
            status = 400
            contentType = "text/plain; charset=utf-8"
            reply = ex.Message
        End Try
        Try
            Dim bytes As Byte() = New UTF8Encoding(False).GetBytes(reply)
            ctx.Response.StatusCode = status
            ctx.Response.KeepAlive = False
            ctx.Response.ContentType = contentType
            ctx.Response.ContentLength64 = bytes.Length
            ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
            ctx.Response.OutputStream.Close()
        Catch ex As Exception
        End Try
    End Sub

    Private Shared Function Envelope(content As XElement) As String
        Return New XElement(SoapNs + "Envelope", New XAttribute(XNamespace.Xmlns + "s", SoapNs.NamespaceName), New XElement(SoapNs + "Body", content)).ToString(SaveOptions.DisableFormatting)
    End Function

    ''' <summary>Does the work of one operation; parameters are read by element name.</summary>
    Private Function Answer(request As XElement) As XElement
        Dim p = Function(name As String) As String
                    Dim el = request.Elements().FirstOrDefault(Function(x) x.Name.LocalName = name)
                    Return If(el Is Nothing, "", el.Value)
                End Function
        Dim user As String = p("Username")
        Dim isSubscribed As Boolean
        SyncLock Subscribed
            isSubscribed = Subscribed.Contains(user)
        End SyncLock

        Select Case request.Name.LocalName
            Case "GetSpecDocList"
                Dim res As New XElement("SpecDataResponse", New XElement("OutcomeID", If(isSubscribed, "1", "5")))
                If isSubscribed Then
                    Dim rows As New XElement("SpecData")
                    For Each doc In Documents()
                        Dim row As XElement = doc.Root.Element("Spec")
                        If p("SpecGUID") = "" OrElse row.Element("SpecGUID").Value = p("SpecGUID") Then rows.Add(row)
                    Next
                    res.Add(rows)
                    Dim practice As String = Path.Combine(dataFolder, "practice.xml")
                    If File.Exists(practice) Then res.Add(XDocument.Load(practice).Root.Elements())
                End If
                Return res
            Case "GetSpecDoc"
                Dim doc = FindDocument(p("SpecGUID"))
                Return New XElement("SpecDataResponse", doc.Root.Element("SpecData"))
            Case "GetSpecDocLastUpdated"
                Dim doc = FindDocument(p("SpecGUID"))
                Return New XElement("SpecDocLastUpdated", New XElement("SpecGUID", p("SpecGUID")), doc.Root.Element("Spec").Element("DateUpdated"))
            Case "SynchKeynoteUp"
                Dim doc = FindDocument(p("SpecGUID"))
                Return SynchKeynoteUp(doc, user, p("IsClauseKeynote") = "true", p("WorkSectionGUID"), p("ClauseGUID"), p("KeynoteGUID"), p("KeynoteID_Custom"), p("KeynoteText"), p("PeopleGUID_UpdatedBy"), p("IsDeleted") = "true", p("IsActive") = "true")
        End Select
        Throw New InvalidOperationException("Unknown operation " & request.Name.LocalName)
    End Function

    Private Function Documents() As List(Of XDocument)
        Dim docs As New List(Of XDocument)
        For Each f In Directory.GetFiles(dataFolder, "*.xml").OrderBy(Function(x) x)
            Dim d = XDocument.Load(f)
            If d.Root.Name = "SpecDocument" Then docs.Add(d)
        Next
        Return docs
    End Function

    Private Function FindDocument(specGuid As String) As XDocument
        For Each f In Directory.GetFiles(dataFolder, "*.xml")
            Dim d = XDocument.Load(f, LoadOptions.SetBaseUri)
            If d.Root.Name = "SpecDocument" AndAlso d.Root.Element("Spec").Element("SpecGUID").Value = specGuid Then Return d
        Next
        Throw New FileNotFoundException("No specification " & specGuid)
    End Function

    ''' <summary>
    ''' Stores one keynote change (a clause keynote under its clause, a project keynote under
    ''' Keynotes_Custom), moves the document's DateUpdated and returns the clause's keynotes or the
    ''' project keynotes.
    ''' </summary>
    Private Function SynchKeynoteUp(doc As XDocument, user As String, isClauseKeynote As Boolean, wsGuid As String, clauseGuid As String, keynoteGuid As String, keynoteId As String, keynoteText As String, peopleGuid As String, isDeleted As Boolean, isActive As Boolean) As XElement
        Dim specData As XElement = doc.Root.Element("SpecData")
        Dim spec As XElement = specData.Element("Specification")
        Dim dateEl As XElement = doc.Root.Element("Spec").Element("DateUpdated")
        Dim stamp As DateTimeOffset = DateTimeOffset.Now
        Dim old As DateTimeOffset
        If DateTimeOffset.TryParse(dateEl.Value, old) AndAlso stamp <= old.AddSeconds(1) Then stamp = old.AddSeconds(1)
        Dim stampStr As String = stamp.ToString("yyyy-MM-ddTHH:mm:sszzz")

        If peopleGuid = "" Then
            Dim history As XElement = spec.Element("UserHistory")
            Dim person = history.Elements("Person").FirstOrDefault(Function(x) String.Equals(x.Element("PeopleName").Value, user, StringComparison.OrdinalIgnoreCase))
            If person Is Nothing Then
                person = New XElement("Person", New XElement("PeopleGUID", Guid.NewGuid().ToString()), New XElement("PeopleName", user))
                history.Add(person)
            End If
            peopleGuid = person.Element("PeopleGUID").Value
        End If

        Dim reply As New XElement("Specification", New XElement("DateUpdated", stampStr))
        Dim customs As New XElement("Keynotes_Custom")
        If isClauseKeynote Then
            Dim ws = spec.Element("WorkSections").Elements().FirstOrDefault(Function(x) x.Element("WorkSectionGUID").Value = wsGuid)
            If ws Is Nothing Then Throw New ArgumentException("No work section " & wsGuid)
            Dim clause = ws.Element("Clauses").Elements().FirstOrDefault(Function(x) x.Element("ClauseGUID").Value = clauseGuid)
            If clause Is Nothing Then Throw New ArgumentException("No clause " & clauseGuid)
            If clause.Element("Keynotes") Is Nothing Then clause.Add(New XElement("Keynotes"))
            Dim keynotes As XElement = clause.Element("Keynotes")
            Dim kn = keynotes.Elements().FirstOrDefault(Function(x) x.Element("KeynoteGUID").Value = keynoteGuid)
            If kn Is Nothing Then
                If keynoteId = "" Then keynoteId = ws.Element("Prefix").Value & ws.Element("Number").Value & "_4." & clause.Element("ClauseNo").Value & Chr(65 + keynotes.Elements().Count())
                kn = New XElement("Keynote", New XElement("KeynoteGUID", keynoteGuid), New XElement("KeynoteID_Masterspec", keynoteId),
                                  New XElement("KeynoteText"), New XElement("DateLastUpdated"), New XElement("PeopleGUID_UpdatedBy"),
                                  New XElement("IsDeleted"), New XElement("IsActive"), New XElement("IsRemoved", "false"))
                keynotes.Add(kn)
            End If
            kn.SetElementValue("KeynoteText", keynoteText)
            kn.SetElementValue("DateLastUpdated", stampStr)
            kn.SetElementValue("PeopleGUID_UpdatedBy", peopleGuid)
            kn.SetElementValue("IsDeleted", isDeleted.ToString().ToLower())
            kn.SetElementValue("IsActive", isActive.ToString().ToLower())
            reply.Add(New XElement("WorkSections", New XElement("WorkSection", New XElement("WorkSectionGUID", wsGuid),
                      New XElement("Clauses", New XElement("Clause", New XElement("ClauseGUID", clauseGuid), New XElement(keynotes))))))
        Else
            If specData.Element("Keynotes_Custom") Is Nothing Then specData.Add(New XElement("Keynotes_Custom"))
            Dim stored As XElement = specData.Element("Keynotes_Custom")
            Dim kn = stored.Elements("Keynote_Custom").FirstOrDefault(Function(x) x.Element("KeynoteGUID_Custom").Value = keynoteGuid)
            If kn Is Nothing Then
                kn = New XElement("Keynote_Custom", New XElement("KeynoteGUID_Custom", keynoteGuid), New XElement("KeynoteID_Custom"),
                                  New XElement("KeynoteText_Custom"), New XElement("IsDeleted_Custom"), New XElement("DateLastUpdated_Custom"),
                                  New XElement("PeopleGUID_UpdatedBy_Custom"))
                stored.Add(kn)
            End If
            If keynoteId <> "" Then kn.SetElementValue("KeynoteID_Custom", keynoteId)
            kn.SetElementValue("KeynoteText_Custom", keynoteText)
            kn.SetElementValue("IsDeleted_Custom", If(isDeleted, "True", "False"))
            kn.SetElementValue("DateLastUpdated_Custom", stampStr)
            kn.SetElementValue("PeopleGUID_UpdatedBy_Custom", peopleGuid)
            customs = New XElement(stored)
        End If

        dateEl.Value = stampStr
        doc.Save(New Uri(doc.BaseUri).LocalPath)
        Return New XElement("SynchKeynotesUpResponse", New XElement("SynchKeynotesUp", reply, customs))
    End Function

End Class
