' Reports exceptions to the user in a Revit TaskDialog that shows the message, with the stack
' trace behind an expander, and can email the report to support. errorReport is the public entry
' point; it calls tb_error, which shows the dialog and calls SendMail only when the user picks the
' email command link. SendMail reads SMTP settings from My.Settings, asks for a name and address
' through frm_email, and shows any mail error in a message box instead of raising it.
Imports SelneTix.CalnonorSvr
Imports Autodesk.Revit.UI
Imports System.Security
Imports System.Net


Module shared_Error
    Public email As String = Nothing

    'how we deal with exceptions.
    Public Sub errorReport(ByVal e As Exception)
        Call tb_error(e)
    End Sub

    Private Function tb_error(ByVal e As Exception) As Boolean
        ' The function always returns False, and errorReport ignores the result.
        tb_error = False

        Dim td As TaskDialog = New TaskDialog("Error Report") With
        {
            .Id = "TD_ID",
            .CommonButtons = TaskDialogCommonButtons.Ok,
            .DefaultButton = TaskDialogResult.Ok,
            .AllowCancellation = False,
            .MainIcon = TaskDialogIcon.TaskDialogIconWarning,
            .MainInstruction = "Error:",
            .MainContent = e.Message,
            .ExpandedContent = e.StackTrace.ToString(),
            .TitleAutoPrefix = True
        }

        ' This command link is the only route to SendMail; every other dialog result falls through
        ' the Select with no action.
        td.AddCommandLink(TaskDialogCommandLinkId.CommandLink1, "Email Error Report to Support.")

        Dim Td_Res = td.Show()
        Select Case Td_Res
            Case TaskDialogResult.CommandLink1
                SendMail(e)

            Case TaskDialogResult.Cancel

            Case TaskDialogResult.Close

            Case TaskDialogResult.No

            Case TaskDialogResult.None

            Case TaskDialogResult.Ok

        End Select
    End Function

    Private Sub SendMail(ByVal ex As Exception)

        Try
            Dim SmtpServer As New System.Net.Mail.SmtpClient(My.Settings.sMailHost, My.Settings.iMailPort)
            Dim SmtpMail As New System.Net.Mail.MailMessage

            SmtpServer.Credentials = New NetworkCredential(My.Settings.sMailUser, My.Settings.sMailPassword)
            SmtpServer.Host = My.Settings.sMailHost
            ' EnableSsl makes the SMTP client negotiate TLS before sending credentials.
            SmtpServer.EnableSsl = True
            Dim emailForm = New frm_email
            Dim nameAndEmail = emailForm.getEmailcredentials()
            ' The form is disposed once its text has been read; only the returned string is used
            ' afterwards.
            emailForm.Dispose()
            ' The text is read as "name*address". With exactly two parts, the address becomes the
            ' sender and the name is added to the subject, so "name*a@b" gives From a@b and a
            ' subject ending " - name". An empty address or any other count uses the default sender.
            Dim myArr() = Split(nameAndEmail, "*")
            If myArr.Count = 2 AndAlso myArr(1) <> "" Then
                SmtpMail.From = New System.Net.Mail.MailAddress(myArr(1))
            Else
                SmtpMail.From = New System.Net.Mail.MailAddress("support@connector.example")
            End If

            SmtpMail.To.Add("supportdesk@connector.example")
            SmtpMail.Subject = "Masterspec to Revit Connector Error Report"
            If myArr.Count = 2 Then
                SmtpMail.Subject = "Masterspec to Revit Connector Error Report" & " - " + myArr(0)
            End If

            ' Example: "Ann*" splits into two parts with an empty address, so the default sender
            ' is used, the subject ends " - Ann" and the body line is "Ann : ". Text without "*"
            ' gives one part, and the whole text becomes the body line.
            Dim senderText As String = myArr(0)
            If myArr.Count >= 2 Then
                senderText = myArr(0) + " : " + myArr(1)
            End If

            ' The body holds the add-in version, the sender line, the message, a separator line
            ' and the stack trace.
            SmtpMail.Body = String.Format("Version {0}", My.Application.Info.Version.ToString()) + Environment.NewLine + senderText + Environment.NewLine + ex.Message + Environment.NewLine + Environment.NewLine + "----------------------------------------------------------" + Environment.NewLine + Environment.NewLine + ex.StackTrace.ToString
            SmtpServer.Send(SmtpMail)
            SmtpMail.Dispose()
            SmtpServer.Dispose()
            MsgBox("email sent sucessfully")

        Catch mailEx As Exception
            ' Any failure while building or sending the mail, such as a malformed address, is
            ' shown here and not rethrown.
            MsgBox(mailEx.Message)

        End Try

    End Sub

End Module
