' Job C6, error report by e-mail: a failing add-in call reaches errorReport, its dialog's command link opens frm_email,
' and the report arrives at the mail server replacement (stubs/MailServer) as a stored message.
Imports System.Reflection
Imports System.Windows.Forms
Imports Autodesk.Revit.UI

Public Class MailTests
    ''' <summary>
    ''' Taking the assembly through frm_email gives both its file location, for the connector beside
    ''' it, and its types for reflection.
    ''' </summary>
    Private Shared ReadOnly AddIn As Assembly = GetType(MasterKeyver2_2021.frm_email).Assembly

    ' Runs SharedCode.downloadNextGenProjectKN with the connector beside the add-in moved aside, so starting it throws;
    ' the dialog is answered with its command link, frm_email with the typed name and address, message boxes are closed
    ' (their texts go to boxes). Returns the stored messages.
    Private Shared Function ReportByMail(typedName As String, typedAddress As String, boxes As List(Of String)) As String()
        ' A fresh folder per call keeps the stored messages of one run apart from any other.
        Dim folder = Path.Combine(Path.GetTempPath(), "mailtests-" & Guid.NewGuid().ToString("N"))
        Dim settings = MasterKeyver2_2021.My.MySettings.Default
        ' Host and port are saved here and restored in Finally, since the settings object is
        ' shared by the whole add-in.
        Dim oldHost = settings.sMailHost, oldPort = settings.iMailPort
        settings.sMailHost = "127.0.0.1"
        ' The port returned by Start is the one the add-in's mail settings now point at.
        settings.iMailPort = MailServer.SmtpServer.Start(0, folder)
        ' With the connector moved aside, starting it throws, which sends the download call down
        ' its error-report path.
        Dim exe = Path.Combine(Path.GetDirectoryName(AddIn.Location), "SelneTix.exe")
        If File.Exists(exe) Then File.Move(exe, exe & ".aside")
        ' The queued CommandLink1 answers the error dialog with its command link, which opens
        ' frm_email.
        TaskDialog.TestAnswers.Enqueue(TaskDialogResult.CommandLink1)
        Dim ticks = 0
        ' The timer runs on the test thread, and its ticks are handled while the add-in's modal
        ' forms pump messages.
        Dim timer As New System.Windows.Forms.Timer With {.Interval = 100}
        AddHandler timer.Tick, Sub()
                                   ticks += 1
                                   ' ToArray copies the list first, because closing a form changes
                                   ' OpenForms during the loop.
                                   For Each f As Form In Application.OpenForms.Cast(Of Form).ToArray()
                                       ' During the first 150 ticks, about 15 s, frm_email is
                                       ' filled and sent. After that, every open form is closed so
                                       ' the call cannot hang.
                                       If TypeOf f Is MasterKeyver2_2021.frm_email AndAlso ticks < 150 Then
                                           f.Controls.Find("TextBox1", True)(0).Text = typedName
                                           f.Controls.Find("TextBox2", True)(0).Text = typedAddress
                                           CType(f.Controls.Find("Button1", True)(0), Button).PerformClick()
                                       ElseIf f.GetType().Name = "MessageBoxForm" OrElse ticks >= 150 Then
                                           ' Mono's message box keeps its text in msgbox_text.
                                           Dim text = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                                           ' When the field is absent, the form's Text is taken
                                           ' instead.
                                           boxes.Add(If(text Is Nothing, f.Text, CStr(text.GetValue(f))))
                                           f.Close()
                                       End If
                                   Next
                               End Sub
        timer.Start()
        Try
            ' The call is made by reflection with the argument no-spec, and it must return False.
            Assert.False(AddIn.GetType("MasterKeyver2_2021.SharedCode").GetMethod("downloadNextGenProjectKN").Invoke(Nothing, {"no-spec"}))
        Finally
            timer.Stop()
            TaskDialog.TestAnswers.Clear()
            ' The connector is moved back even when the call or an assertion fails, so later runs
            ' find it again.
            If File.Exists(exe & ".aside") Then File.Move(exe & ".aside", exe)
            MailServer.SmtpServer.Stop()
            settings.sMailHost = oldHost : settings.iMailPort = oldPort
        End Try
        ' CRLF is turned into LF so Header and Body can split on vbLf alone.
        Dim mails = Directory.GetFiles(folder, "*.eml").Select(Function(f) File.ReadAllText(f).Replace(vbCrLf, vbLf)).ToArray()
        Directory.Delete(folder, True)
        Return mails
    End Function

    Private Shared Function Header(message As String, name As String) As String
        ' Takes the first line starting with the name and ": ", then cuts Length + 2 characters.
        ' For From: this skips five characters. It throws if no such line exists.
        Return message.Split(vbLf).First(Function(l) l.StartsWith(name & ": ")).Substring(name.Length + 2)
    End Function

    Private Shared Function Body(message As String) As String
        ' The body starts after the first empty line; + 2 skips both line feeds.
        Return message.Substring(message.IndexOf(vbLf & vbLf) + 2)
    End Function

    <Fact>
    Public Sub FailingCallIsMailedFromTheTypedAddress()
        Dim boxes As New List(Of String)
        Dim mails = ReportByMail("Jane Doe", "jane@example.org", boxes)
        Dim td = TaskDialog.LastShown
        ' LastShown is the dialog that errorReport raised for the failing call.
        Assert.Equal("Error:", td.MainInstruction)
        Assert.Single(mails)
        Assert.Equal("jane@example.org", Header(mails(0), "From"))
        Assert.Equal("supportdesk@connector.example", Header(mails(0), "To"))
        Assert.Equal("Masterspec to Revit Connector Error Report - Jane Doe", Header(mails(0), "Subject"))
        ' The body opens with a four-part version number, then the typed name and address joined
        ' by " : ".
        Assert.Matches("^Version \d+\.\d+\.\d+\.\d+\nJane Doe : jane@example.org\n", Body(mails(0)))
        ' The dialog's main and expanded texts, with a dashed separator between them, appear in
        ' the body.
        Assert.Contains(td.MainContent & vbLf & vbLf & "----------------------------------------------------------" & vbLf & vbLf & td.ExpandedContent.Replace(vbCrLf, vbLf).TrimEnd(), Body(mails(0)))
        ' Exactly one message box was closed, the one confirming the send.
        Assert.Equal({"email sent sucessfully"}, boxes)
    End Sub

    <Fact>
    Public Sub StarInTypedTextOrEmptyAddressGivesTheFixedSender()
        Dim boxes As New List(Of String)
        ' A "*" in the typed name gives the fixed sender and a subject without the name. The body
        ' shows the two parts around the star joined by " : ".
        Dim mails = ReportByMail("Jane*Doe", "jane@example.org", boxes)
        Assert.Single(mails)
        Assert.Equal("support@connector.example", Header(mails(0), "From"))
        Assert.Equal("Masterspec to Revit Connector Error Report", Header(mails(0), "Subject"))
        Assert.Contains(vbLf & "Jane : Doe" & vbLf, Body(mails(0)))
        Assert.Equal({"email sent sucessfully"}, boxes)
        ' An empty address also keeps the fixed sender; the name still reaches the subject.
        boxes.Clear()
        mails = ReportByMail("Jane Doe", "", boxes)
        Assert.Single(mails)
        Assert.Equal("support@connector.example", Header(mails(0), "From"))
        Assert.Equal("Masterspec to Revit Connector Error Report - Jane Doe", Header(mails(0), "Subject"))
        Assert.Equal({"email sent sucessfully"}, boxes)
    End Sub
End Class
