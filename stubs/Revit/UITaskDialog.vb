' Part of the plain stand-in of the host program's API (Autodesk Revit): Autodesk.Revit.UI.TaskDialog and its enums.
' Show builds a real modal WinForms dialog and returns what was clicked.
Imports System.Drawing
Imports System.Windows.Forms

Namespace Autodesk.Revit.UI

    ''' <summary>
    ''' Revit's TaskDialogCommonButtons also has None, Cancel, Retry and Close. This stub has only
    ''' Ok, Yes and No.
    ''' </summary>
    <Flags>
    Public Enum TaskDialogCommonButtons
        Ok = 1
        Yes = 2
        No = 4
    End Enum

    Public Enum TaskDialogResult
        None = 0
        Ok = 1
        Cancel = 2
        Yes = 6
        No = 7
        Close = 8
        CommandLink1 = 1001
    End Enum

    ''' <summary>
    ''' Revit's TaskDialogIcon also has icons besides the warning one. This stub has only the
    ''' warning icon.
    ''' </summary>
    Public Enum TaskDialogIcon
        TaskDialogIconWarning = 1
    End Enum

    ''' <summary>
    ''' Revit defines CommandLink1 to CommandLink4. This stub has only the first.
    ''' </summary>
    Public Enum TaskDialogCommandLinkId
        CommandLink1 = 1001
    End Enum

    Public Class TaskDialog

        ''' <summary>Test hook: when it holds an answer, the next dialog shown clicks that answer itself.</summary>
        Public Shared ReadOnly TestAnswers As New Queue(Of TaskDialogResult)
        ''' <summary>Test hook: the last dialog shown, for reading its texts.</summary>
        Public Shared Property LastShown As TaskDialog

        Public ReadOnly Property Title As String
        Public Property Id As String
        Public Property CommonButtons As TaskDialogCommonButtons
        Public Property DefaultButton As TaskDialogResult
        Public Property AllowCancellation As Boolean = True
        Public Property MainIcon As TaskDialogIcon
        Public Property MainInstruction As String
        Public Property MainContent As String
        Public Property ExpandedContent As String
        Public Property TitleAutoPrefix As Boolean
        ''' <summary>The command links added, in order (readable by tests).</summary>
        Public ReadOnly CommandLinks As New List(Of KeyValuePair(Of TaskDialogCommandLinkId, String))

        Public Sub New(title As String)
            Me.Title = title
        End Sub

        Public Sub AddCommandLink(id As TaskDialogCommandLinkId, text As String)
            CommandLinks.Add(New KeyValuePair(Of TaskDialogCommandLinkId, String)(id, text))
        End Sub

        Public Shared Function Show(title As String, mainInstruction As String) As TaskDialogResult
            Dim td As New TaskDialog(title)
            td.MainInstruction = mainInstruction
            Return td.Show()
        End Function

        ''' <summary>
        ''' Revit shows a native Windows task dialog. This stub builds a WinForms form instead and
        ''' records itself in LastShown. When TestAnswers holds an entry, it dequeues that entry and
        ''' clicks the matching button once the form is shown, which Revit never does.
        ''' </summary>
        Public Function Show() As TaskDialogResult
            LastShown = Me
            Dim answer As TaskDialogResult? = Nothing
            SyncLock TestAnswers
                If TestAnswers.Count > 0 Then answer = TestAnswers.Dequeue()
            End SyncLock

            Dim result As TaskDialogResult = If(AllowCancellation, TaskDialogResult.Cancel, TaskDialogResult.Close)
            Using frm As New Form
                frm.Text = Title
                frm.FormBorderStyle = FormBorderStyle.FixedDialog
                frm.StartPosition = FormStartPosition.CenterScreen
                frm.MinimizeBox = False
                frm.MaximizeBox = False
                frm.ControlBox = AllowCancellation
                frm.AutoSize = True
                frm.AutoSizeMode = AutoSizeMode.GrowAndShrink

                Dim pnl As New FlowLayoutPanel With {.FlowDirection = FlowDirection.TopDown, .WrapContents = False, .AutoSize = True, .Padding = New Padding(10)}
                frm.Controls.Add(pnl)

                If MainIcon = TaskDialogIcon.TaskDialogIconWarning Then
                    pnl.Controls.Add(New PictureBox With {.Image = SystemIcons.Warning.ToBitmap(), .Size = New Size(32, 32)})
                End If
                If MainInstruction <> "" Then
                    pnl.Controls.Add(New Label With {.Text = MainInstruction, .AutoSize = True, .MaximumSize = New Size(460, 0), .Font = New Font(frm.Font.FontFamily, 11, FontStyle.Bold)})
                End If
                If MainContent <> "" Then
                    pnl.Controls.Add(New Label With {.Text = MainContent, .AutoSize = True, .MaximumSize = New Size(460, 0)})
                End If

                Dim buttons As New List(Of Button)
                Dim onClick As EventHandler = Sub(s, e)
                                                  result = CType(CType(s, Button).Tag, TaskDialogResult)
                                                  frm.Close()
                                              End Sub
                For Each cl In CommandLinks
                    Dim b As New Button With {.Text = "→ " & cl.Value, .Tag = CType(CInt(cl.Key), TaskDialogResult), .Width = 440, .Height = 36, .TextAlign = ContentAlignment.MiddleLeft}
                    AddHandler b.Click, onClick
                    pnl.Controls.Add(b)
                    buttons.Add(b)
                Next

                If ExpandedContent <> "" Then
                    Dim txt As New TextBox With {.Text = ExpandedContent, .Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Both, .Size = New Size(440, 140), .Visible = False}
                    Dim exp As New Button With {.Text = "Show details", .AutoSize = True}
                    AddHandler exp.Click, Sub()
                                              txt.Visible = Not txt.Visible
                                              exp.Text = If(txt.Visible, "Hide details", "Show details")
                                          End Sub
                    pnl.Controls.Add(exp)
                    pnl.Controls.Add(txt)
                End If

                Dim row As New FlowLayoutPanel With {.FlowDirection = FlowDirection.LeftToRight, .AutoSize = True}
                Dim common As New List(Of KeyValuePair(Of TaskDialogCommonButtons, TaskDialogResult)) From {
                    New KeyValuePair(Of TaskDialogCommonButtons, TaskDialogResult)(TaskDialogCommonButtons.Yes, TaskDialogResult.Yes),
                    New KeyValuePair(Of TaskDialogCommonButtons, TaskDialogResult)(TaskDialogCommonButtons.No, TaskDialogResult.No),
                    New KeyValuePair(Of TaskDialogCommonButtons, TaskDialogResult)(TaskDialogCommonButtons.Ok, TaskDialogResult.Ok)}
                Dim cb As TaskDialogCommonButtons = CommonButtons
                If cb = 0 AndAlso CommandLinks.Count = 0 Then cb = TaskDialogCommonButtons.Ok
                For Each c In common
                    If (cb And c.Key) = 0 Then Continue For
                    Dim b As New Button With {.Text = c.Value.ToString(), .Tag = c.Value}
                    AddHandler b.Click, onClick
                    row.Controls.Add(b)
                    buttons.Add(b)
                    If c.Value = DefaultButton Then frm.AcceptButton = b
                Next
                pnl.Controls.Add(row)

                AddHandler frm.Shown, Sub()
                                          If answer Is Nothing Then Return
                                          frm.BeginInvoke(New MethodInvoker(Sub()
                                                                                Dim hit = buttons.FirstOrDefault(Function(b) CType(b.Tag, TaskDialogResult) = answer.Value)
                                                                                If hit IsNot Nothing Then
                                                                                    hit.PerformClick()
                                                                                Else
                                                                                    ' A queued answer that has no button on the form is
                                                                                    ' still returned. This path exists only through the
                                                                                    ' stub's test hook.
                                                                                    result = answer.Value
                                                                                    frm.Close()
                                                                                End If
                                                                            End Sub))
                                      End Sub
                frm.ShowDialog()
            End Using
            Return result
        End Function

    End Class

End Namespace
