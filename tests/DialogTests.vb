Imports System.Threading
Imports System.Windows.Forms
Imports MasterKeyver2_2021

' The add-in's dialogs, answered without a person: a WinForms timer on the dialog's own thread
' finds the open form, sets its controls and clicks its buttons.
Public Class DialogTests

    ' Runs show() on its own STA thread; answer(form) is called once the form named formName is
    ' open. A form still open 10 s later is closed, and the whole call gives up after 30 s.
    Private Shared Function RunDialog(Of T)(formName As String, show As Func(Of T), answer As Action(Of Form)) As T
        ' result and failure are written on the dialog thread and read here only after Join has
        ' returned, so the caller sees their final values once that thread has ended.
        Dim result As T = Nothing
        Dim failure As Exception = Nothing
        Dim th As New Thread(
            Sub()
                ' answered lets answer run only once per call. started is taken before show()
                ' runs, so the 10 s limit counts from the thread's start, not from when the form
                ' appears.
                Dim answered As Boolean = False
                Dim started As DateTime = DateTime.Now
                ' A WinForms timer raises Tick on the thread that started it. Here that is the
                ' dialog thread, so the handler runs inside the modal loop of show() and can touch
                ' the form's controls directly.
                Dim tm As New System.Windows.Forms.Timer With {.Interval = 100}
                AddHandler tm.Tick,
                    Sub()
                        ' Matching needs both Name and Visible. A form that is not yet shown, or
                        ' is already closed, gives Nothing, and the tick simply waits 100 ms for
                        ' the next try.
                        Dim f As Form = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(x) x.Name = formName AndAlso x.Visible)
                        If f Is Nothing Then Exit Sub
                        If Not answered Then
                            answered = True
                            ' If answer throws, for example on a failed Assert, the exception is
                            ' stored and the form is closed. show() then returns and the thread
                            ' ends, instead of waiting out the 30 s Join.
                            Try
                                answer(f)
                            Catch ex As Exception
                                failure = ex
                                f.Close()
                            End Try
                        ElseIf (DateTime.Now - started).TotalSeconds > 10 Then
                            f.Close()
                        End If
                    End Sub
                ' The timer must be started before show(), because show() blocks until the dialog
                ' closes.
                tm.Start()
                Try
                    result = show()
                Catch ex As Exception
                    failure = ex
                End Try
                ' Stopping here keeps the timer from firing again on this thread after show() has
                ' returned.
                tm.Stop()
            End Sub)
        ' As a background thread, a thread still stuck in a dialog after Join times out does not
        ' keep the test process alive.
        th.IsBackground = True
        ' WinForms dialogs need a single-threaded apartment, and the state must be set before
        ' Start.
        th.SetApartmentState(ApartmentState.STA)
        th.Start()
        ' Join returns False if the thread is still running after 30 s, and the assertion then
        ' fails with the form's name.
        Assert.True(th.Join(30000), formName & " did not close")
        ' The form name is added to the message, and the original exception is kept as the inner
        ' exception.
        If failure IsNot Nothing Then Throw New Exception(formName & ": " & failure.Message, failure)
        Return result
    End Function

    Private Shared Function Ctl(f As Form, name As String) As Control
        ' Passing True searches nested containers too. Indexing (0) throws if no control has that
        ' name.
        Return f.Controls.Find(name, True)(0)
    End Function

    Private Shared Sub Click(f As Form, name As String)
        ' PerformClick raises the button's Click as a user click would, so the form's own OK and
        ' Cancel handlers run.
        CType(Ctl(f, name), Button).PerformClick()
    End Sub

    <Fact>
    Public Sub EditKN_RejectsEmptyAndUsedNumbers_ReturnsNumberStarText()
        Dim result As String = RunDialog("frm_editKN",
            Function() New frm_editKN().editKN("C3", "Old text", New List(Of String) From {"A1", "B2"}, "Edit Custom Keynote", False, False),
            Sub(f)
                Assert.Equal("Edit Custom Keynote", f.Text)
                Assert.Equal("C3", Ctl(f, "txt_Number").Text)
                Ctl(f, "txt_Number").Text = ""
                Click(f, "btn_OK")
                ' A DialogResult of None after OK means the dialog refused the empty number and
                ' stays open for the next try.
                Assert.Equal(DialogResult.None, f.DialogResult)
                Ctl(f, "txt_Number").Text = "B2"
                Click(f, "btn_OK")
                Assert.Equal(DialogResult.None, f.DialogResult)
                ' B2 is in the list passed to editKN, so it is refused and a message is shown.
                Assert.NotEqual("", Ctl(f, "lbl_Message").Text)
                Ctl(f, "txt_Number").Text = "C4"
                Ctl(f, "txt_Text").Text = "New text"
                Click(f, "btn_OK")
            End Sub)
        ' Number and text are joined with "*": C4 and New text give C4*New text.
        Assert.Equal("C4*New text", result)

        ' CBI mode: the number is read-only, no list is checked, empty text still gives one "*".
        result = RunDialog("frm_editKN",
            Function() New frm_editKN().editKN("C3", "", Nothing, "Edit CBI Keynote", True, False),
            Sub(f)
                Assert.True(CType(Ctl(f, "txt_Number"), TextBox).ReadOnly)
                Click(f, "btn_OK")
            End Sub)
        Assert.Equal("C3*", result)

        ' Nothing for number and text with an empty list opens the dialog blank. Cancel gives
        ' Nothing even though a number was typed.
        result = RunDialog("frm_editKN",
            Function() New frm_editKN().editKN(Nothing, Nothing, New List(Of String), "Add Specification Keynote", False, True),
            Sub(f)
                Ctl(f, "txt_Number").Text = "D1"
                Click(f, "btn_Cancel")
            End Sub)
        Assert.Null(result)
    End Sub

    <Fact>
    Public Sub AddKN_RejectsExistingKey_ReturnsKeyTextLevel()
        ' Each line is tab-separated key, text and parent key. A has an empty parent, and A1 sits
        ' under A.
        Dim lines As New List(Of String) From {"A" & vbTab & "Walls" & vbTab & "", "A1" & vbTab & "Brick" & vbTab & "A"}
        Dim result As String = RunDialog("frm_addKN",
            Function() New frm_addKN().addKN(lines),
            Sub(f)
                ' A1 already appears as a key in lines, so the first OK is refused.
                Ctl(f, "txt_Key").Text = "A1"
                Ctl(f, "txt_Text").Text = "Block"
                Click(f, "btn_OK")
                Assert.Equal(DialogResult.None, f.DialogResult)
                Assert.NotEqual("", Ctl(f, "lbl_Message").Text)
                Ctl(f, "txt_Key").Text = "A2"
                ' With the child option, the result is key, text and level joined by "*": A2,
                ' Block and 2.
                CType(Ctl(f, "rdo_Child"), RadioButton).Checked = True
                Click(f, "btn_OK")
            End Sub)
        Assert.Equal("A2*Block*2", result)

        ' Cancel returns Nothing without any field being filled.
        result = RunDialog("frm_addKN", Function() New frm_addKN().addKN(lines), Sub(f) Click(f, "btn_Cancel"))
        Assert.Null(result)
    End Sub

End Class
