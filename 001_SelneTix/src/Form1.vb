' Runs as a command-line helper: the first argument picks a request, the next three give an ID, a
' password and an output folder, and each request goes through a CalnonorSvr.MasterKey2Client
' object whose XML reply is saved into that folder. Version details for the requests come from the
' first line of info.txt in the same folder, and the keynote upload reads its input from an XML
' file there too. Form1_Load does all of this when the form loads, then closes the form, reporting
' the outcome through the exit code and message boxes. tb_error and SendMail are a separate path
' that shows an exception in a Revit task dialog and can mail it, asking for a name and sender
' address through frm_email.
Imports System.IO
Imports System.Xml
Imports System.Net.Mail
Imports Autodesk.Revit.UI

Public Class Form1


    ''' <summary>
    ''' Dispatches on the command-line arguments and always closes the form at the end. Exit code 0
    ''' means success, 1 means missing arguments or a failed request, and 2 means a blank parameter.
    ''' </summary>
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        Try
            Dim args() As String = System.Environment.GetCommandLineArgs()
            Dim fullspec As Boolean = False
            Dim docid As String = ""
            Dim lastupdated As Boolean = False
            ' args(0) is the executable path. Arguments 2 to 4 are read with no length check, so
            ' fewer than four arguments throw into the outer Catch, which sets exit code 1.
            If args.Length > 1 Then
                Dim docarg As String = args(1)
                ' A '#' splits the first argument into a prefix and a request: "Check#123" gives
                ' docarg "123" with lastupdated True, "Any#123" gives "123" with only fullspec
                ' True, and "123" with no '#' leaves both False. Text after a second '#' is
                ' dropped.
                Dim doc_arr() As String = Split(docarg, "#")
                If doc_arr.Count > 1 Then
                    docarg = doc_arr(1)
                    fullspec = True
                    If doc_arr(0) = "Check" Then lastupdated = True
                End If

                Dim dortedexid As String = args(2)
                Dim password As String = args(3)
                Dim output_dir As String = args(4)

                ' Lets a folder path be passed as one argument with '*' for each space, so
                ' C:\My*Files becomes C:\My Files.
                output_dir = output_dir.Replace("*", " ")


                If String.IsNullOrWhiteSpace(docarg) Then
                    MessageBox.Show("Parameter 1 Invalid", "Command Line Parameter", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    System.Environment.ExitCode = 2
                ElseIf String.IsNullOrWhiteSpace(dortedexid) Then
                    MessageBox.Show("Parameter 2 Invalid", "Command Line Parameter", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    System.Environment.ExitCode = 2
                ElseIf String.IsNullOrWhiteSpace(password) Then
                    MessageBox.Show("Parameter 3 Invalid", "Command Line Parameter", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    System.Environment.ExitCode = 2
                ElseIf String.IsNullOrWhiteSpace(output_dir) Then
                    MessageBox.Show("Parameter 4 Invalid", "Command Line Parameter", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    System.Environment.ExitCode = 2
                Else
                    'everthing passed apparently - get the spec data we want and close.
                    Try
                        ' These placeholders are used when info.txt cannot be opened or read,
                        ' because the empty Catch below swallows that error and the requests still
                        ' run.
                        Dim contents As String = "Test|Test|Test"
                        Try
                            Dim sr As New StreamReader(output_dir & "\info.txt")
                            contents = sr.ReadLine()
                            sr.Close()
                        Catch ex As Exception

                        End Try

                        ' The line needs at least three '|' fields in the order add-in version, host
                        ' version, operating system. Fewer fields throw and give exit code 1.
                        Dim input_arr() As String = Split(contents, "|")
                        Dim masterKeyVersion As String = input_arr(0)
                        Dim cadDescription As String = input_arr(1)
                        Dim osDescription As String = input_arr(2)


                        ' The Check prefix is tested before the request name, so "Check#Doc" asks
                        ' for the last-updated record of "Doc" rather than the project list.
                        If lastupdated = True Then
                            Try
                                Dim serv As New CalnonorSvr.MasterKey2Client

                                Dim xresult As XElement = serv.GetSpecDocLastUpdated(dortedexid, password, docarg)
                                ' The reply file name carries the request, e.g.
                                ' updatedCheck-123.xml for docarg "123".
                                xresult.Save(output_dir & "\updatedCheck-" & docarg & ".xml")
                                serv.Close()
                                System.Environment.ExitCode = 0
                            Catch ex As Exception
                                System.Environment.ExitCode = 1
                            End Try
                        Else
                            ' Only the exact text "Doc" picks the list request, which passes an
                            ' empty document ID and saves the reply as MKProjLst.xml.
                            If docarg = "Doc" Then
                                Try
                                    Dim serv As New CalnonorSvr.MasterKey2Client
                                    Dim result As XElement = serv.GetSpecDocList(dortedexid, password, "", "1", masterKeyVersion, cadDescription, osDescription)
                                    result.Save(output_dir & "\MKProjLst.xml")
                                    serv.Close()
                                    System.Environment.ExitCode = 0
                                Catch ex As Exception
                                    System.Environment.ExitCode = 1
                                End Try

                            ElseIf docarg = "CBIKN" Then
                                Try
                                    Dim noWorkSection As Boolean = False
                                    Dim ckeynote As XmlDocument = New XmlDocument()
                                    ' With no resolver, the load does not fetch external DTDs or
                                    ' entities the file refers to.
                                    ckeynote.XmlResolver = Nothing
                                    ckeynote.Load(output_dir & "\CBIkeyNoteUpload.xml")
                                    'read specid
                                    Dim specID As String = ""
                                    Dim wsectGuid As String = ""
                                    Dim clauseGuid As String = ""
                                    Dim keynoteGuid As String = ""
                                    Dim keynoteID As String = ""
                                    Dim keynoteText As String = ""
                                    Dim peopleIDupdate As String = ""
                                    Dim isActive As String = ""
                                    Dim nodes As XmlNodeList
                                    Dim activate As Boolean = True

                                    ' The absolute path matches only a root element named
                                    ' Specification; with any other root the loop does not run and
                                    ' specID stays empty.
                                    nodes = ckeynote.DocumentElement.SelectNodes("/Specification")
                                    For Each pspec As XmlNode In nodes
                                        specID = pspec.SelectSingleNode("SpecGUID").InnerText

                                    Next

                                    ' A missing child element inside this block is passed on to the
                                    ' Catch below, so nothing is uploaded and the exit code is 1.
                                    Try
                                        ' Each loop overwrites its variables, so only the last
                                        ' matching node supplies the values sent: with two
                                        ' keynotes in the file, only the second is uploaded.
                                        nodes = ckeynote.DocumentElement.SelectNodes("/Specification/WorkSections/WorkSection")
                                        For Each pwsect As XmlNode In nodes
                                            wsectGuid = pwsect.SelectSingleNode("WorkSectionGUID").InnerText
                                        Next
                                        ' An empty GUID, from no WorkSection node or empty text,
                                        ' sends control to the branch that uploads without work
                                        ' section and clause.
                                        If wsectGuid <> "" Then
                                            nodes = ckeynote.DocumentElement.SelectNodes("/Specification/WorkSections/WorkSection/Clauses/Clause")
                                            For Each pclause As XmlNode In nodes
                                                clauseGuid = pclause.SelectSingleNode("ClauseGUID").InnerText
                                            Next
                                            nodes = ckeynote.DocumentElement.SelectNodes("/Specification/WorkSections/WorkSection/Clauses/Clause/Keynotes/Keynote")
                                            For Each pkeyn As XmlNode In nodes
                                                keynoteGuid = pkeyn.SelectSingleNode("KeynoteGUID").InnerText
                                                keynoteID = pkeyn.SelectSingleNode("KeynoteID").InnerText
                                                keynoteText = pkeyn.SelectSingleNode("KeynoteText").InnerText
                                                peopleIDupdate = pkeyn.SelectSingleNode("PeopleGUID_UpdatedBy_Client").InnerText
                                                isActive = pkeyn.SelectSingleNode("IsActive").InnerText

                                            Next
                                            ' activate turns False only when the last keynote's
                                            ' IsActive text is exactly lowercase "false"; "False",
                                            ' or no keynote at all, leaves it True.
                                            If isActive = "false" Then activate = False
                                        Else
                                            noWorkSection = True
                                            ' Runs the same keynote query as the branch above;
                                            ' only the upload call further down differs between
                                            ' the two branches.
                                            nodes = ckeynote.DocumentElement.SelectNodes("/Specification/WorkSections/WorkSection/Clauses/Clause/Keynotes/Keynote")
                                            For Each pkeyn As XmlNode In nodes
                                                keynoteGuid = pkeyn.SelectSingleNode("KeynoteGUID").InnerText
                                                keynoteID = pkeyn.SelectSingleNode("KeynoteID").InnerText
                                                keynoteText = pkeyn.SelectSingleNode("KeynoteText").InnerText
                                                peopleIDupdate = pkeyn.SelectSingleNode("PeopleGUID_UpdatedBy_Client").InnerText
                                                isActive = pkeyn.SelectSingleNode("IsActive").InnerText

                                            Next
                                            If isActive = "false" Then activate = False

                                        End If

                                    Catch ex As Exception
                                        Throw
                                    End Try
                                    Dim serv As New CalnonorSvr.MasterKey2Client
                                    If noWorkSection = False Then
                                        ' With a work section, its GUID and the last clause GUID
                                        ' are sent with True as the fourth argument; the other
                                        ' branch sends empty strings and False. Both save the
                                        ' reply to CBIKeyNoteReturn.xml.
                                        Dim result As XElement = serv.SynchKeynoteUp(dortedexid, password, 2, True, "1", masterKeyVersion, specID, wsectGuid, clauseGuid, keynoteGuid, keynoteID, keynoteText, peopleIDupdate, activate, True)
                                        result.Save(output_dir & "\CBIKeyNoteReturn.xml")
                                        serv.Close()
                                        System.Environment.ExitCode = 0
                                    Else
                                        Dim result As XElement = serv.SynchKeynoteUp(dortedexid, password, 2, False, "1", masterKeyVersion, specID, "", "", keynoteGuid, keynoteID, keynoteText, peopleIDupdate, activate, True)
                                        result.Save(output_dir & "\CBIKeyNoteReturn.xml")
                                        serv.Close()
                                        System.Environment.ExitCode = 0
                                    End If

                                Catch ex As Exception
                                    System.Environment.ExitCode = 1
                                End Try
                            Else
                                ' Any other request is taken as a document ID; exceptions here
                                ' have no local Catch and reach the one below, which sets exit
                                ' code 1.
                                Dim serv As New CalnonorSvr.MasterKey2Client
                                Dim result As XElement = Nothing
                                ' Without a '#' prefix both the full document and its list entry
                                ' are fetched, so "123" writes full_123.xml and small_123.xml; a
                                ' non-Check prefix writes only small_123.xml.
                                If fullspec = False Then
                                    result = serv.GetSpecDoc(dortedexid, password, docarg, "1", masterKeyVersion)
                                    result.Save(output_dir & "\full_" & docarg & ".xml")
                                    serv.Close()

                                End If
                                ' A fresh client is made because the one above may already have
                                ' been closed after the first call.
                                serv = New CalnonorSvr.MasterKey2Client
                                result = serv.GetSpecDocList(dortedexid, password, docarg, "1", masterKeyVersion, cadDescription, osDescription)
                                result.Save(output_dir & "\small_" & docarg & ".xml")
                                serv.Close()
                                System.Environment.ExitCode = 0
                            End If

                        End If

                    Catch ex As Exception
                        System.Environment.ExitCode = 1
                    End Try

                End If

            Else
                System.Environment.ExitCode = 1

            End If

        Catch ex As Exception
            System.Environment.ExitCode = 1
        End Try
        ' Reached after every branch, including the failures caught above, so the form never stays
        ' open waiting for input.
        Me.Close()

    End Sub

    ''' <summary>
    ''' Shows the exception message, with its stack trace as expandable detail, in a task dialog
    ''' that cannot be cancelled and offers OK or a command link. The return value is always False,
    ''' whichever button is used.
    ''' </summary>
    Private Function tb_error(e As Exception) As Boolean

        'Create Task Dialog 
        Dim tb As New TaskDialog("Error Report")
        tb.Id = "TD_ID"
        tb.CommonButtons = TaskDialogCommonButtons.Ok
        tb.DefaultButton = TaskDialogResult.Ok
        tb.AllowCancellation = False
        tb.MainIcon = TaskDialogIcon.TaskDialogIconWarning

        tb.MainInstruction = "Error:"
        tb.MainContent = e.Message
        tb.ExpandedContent = e.StackTrace.ToString()
        tb.TitleAutoPrefix = True

        'Add custom button permitting errors to be emailed to support 
        tb.AddCommandLink(TaskDialogCommandLinkId.CommandLink1, "Email Error Report to Support.")
        Dim tdResult As TaskDialogResult
        tdResult = tb.Show()

        ' Only the command link starts the mail; OK closes the dialog and nothing more happens.
        Select Case tdResult
            Case TaskDialogResult.CommandLink1

                SendMail(e)

        End Select

        Return False

    End Function
    ''' <summary>
    ''' Mails the exception over SMTP with SSL on port 587, signing in with account details from the
    ''' application settings. Any failure, including one in the details dialog, is shown in a
    ''' message box and not raised, so the caller carries on.
    ''' </summary>
    Private Sub SendMail(ByVal ex As Exception)

        Try


            'Create Smtp Client 
            Dim smtpClient As New SmtpClient("smtp.gmail.com", 587)

            smtpClient.Credentials = New System.Net.NetworkCredential(My.Settings.sConnectorMailUser, My.Settings.sConnectorMailPassword)
            smtpClient.Host = "smtp.gmail.com"
            smtpClient.EnableSsl = True


            Dim msg As MailMessage = New MailMessage()

            Dim emailForm As New frm_email
            ' Blocks in a modal dialog until it is closed, then returns the two text boxes joined
            ' by '*'. For example "Jo*" splits into "Jo" and an empty address, giving the fixed
            ' sender with subject suffix " - Jo".
            Dim nameAndEmail As String = emailForm.getEmailcredentials()
            emailForm.Dispose()

            Dim arr() As String = Split(nameAndEmail, "*")

            ' A '*' typed in either field yields more than two parts, so the fixed sender and
            ' plain subject are used. An empty address also gives the fixed sender.
            If arr.Count() = 2 AndAlso arr(1) <> "" Then
                msg.From = New MailAddress(arr(1))
            Else
                msg.From = New MailAddress("support@connector.example")
            End If


            msg.To.Add("errors@connector.example")
            msg.Subject = "Dortedex to Revit Connector Error Report"
            If arr.Count() = 2 Then
                msg.Subject = "Dortedex to Revit Connector Error Report" & " - " & arr(0)
            End If


            ' The body is the application version, then "name : address", then the exception
            ' message, a dashed separator and the stack trace, each on its own line.
            msg.Body = String.Format("Version {0}", My.Application.Info.Version.ToString()) & System.Environment.NewLine & arr(0) & " : " & arr(1) & System.Environment.NewLine & ex.Message & System.Environment.NewLine & System.Environment.NewLine & "----------------------------------------------------------" & System.Environment.NewLine & System.Environment.NewLine & ex.StackTrace.ToString()
            smtpClient.Send(msg)
            msg.Dispose()
            smtpClient.Dispose()
            MsgBox("email sent sucessfully")

        Catch ex1 As Exception
            MsgBox(ex1.Message)
        End Try

    End Sub

End Class
