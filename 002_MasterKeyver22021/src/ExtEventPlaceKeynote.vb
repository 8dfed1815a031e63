' Handles an event raised from the add-in, and either writes the selected tree node's name into a
' keynote tag the user picks or posts a keynote placement command. In edit mode, Execute asks for
' a tag and sets its keynote parameters inside one transaction. Otherwise it starts a timer and
' then posts the Element, Material or User keynote command chosen in settings. On each tick the
' timer enumerates top-level windows, finds the keynotes dialog by its title prefix and clicks
' that dialog's Cancel child. The timer stops once Cancel is clicked or after 500 ticks, counted
' in SharedVars.
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.UI.Selection
Imports Autodesk.Revit.DB
Imports System.Text

Public Class ExtEventPlaceKeynote
    Implements IExternalEventHandler

    ' The implementation of IExternalEventHandler.Execute runs in
    ' the Revit API environment, in response to a call of
    ' ExternalEvent.Raise() from the add-In environment.

    Public editMode As Boolean

    ''' <summary>
    ''' Its Name is the value written to the tag, so it must be set before the event is raised in
    ''' edit mode.
    ''' </summary>
    Public selNode As DevComponents.AdvTree.Node
    Public pNode As DevComponents.AdvTree.Node

    Public user As Boolean = False
    Public timer2 As System.Windows.Forms.Timer
    Public timer_interval As Integer = 100
    Public Sub Execute(ByVal app As Autodesk.Revit.UI.UIApplication) Implements Autodesk.Revit.UI.IExternalEventHandler.Execute
        Threading.Thread.Sleep(400)
        Dim uiDocument As UIDocument = app.ActiveUIDocument
        Try
            If editMode Then
                adduserKeynotes(uiDocument)
            Else
                ' Ticks arrive through the UI message loop, so they can only run after Execute
                ' returns and the posted command has begun.
                closeKNDialog()
                ' Any other setting value posts no command, but the timer still runs.
                If My.Settings.sIsElementMode = "Element" Then
                    Dim placeId As RevitCommandId = RevitCommandId.LookupPostableCommandId(PostableCommand.ElementKeynote)
                    uiDocument.Application.PostCommand(placeId)
                ElseIf My.Settings.sIsElementMode = "Material" Then
                    Dim placeId As RevitCommandId = RevitCommandId.LookupPostableCommandId(PostableCommand.MaterialKeynote)
                    uiDocument.Application.PostCommand(placeId)
                ElseIf My.Settings.sIsElementMode = "User" Then
                    Dim placeId As RevitCommandId = RevitCommandId.LookupPostableCommandId(PostableCommand.UserKeynote)
                    uiDocument.Application.PostCommand(placeId)
                End If
            End If
        Catch ex As Exception
            shared_Error.errorReport(ex)
        End Try
    End Sub

    Private Sub adduserKeynotes(document As UIDocument)
        Dim tagId As Reference
        Dim elementIds As Collections.Generic.ICollection(Of ElementId)
        elementIds = document.Selection.GetElementIds
        ' Empties the current selection so the pick starts from nothing.
        document.Selection.GetElementIds.Clear()
        document.Selection.SetElementIds(New List(Of ElementId))
        elementIds.Clear()
        tagId = Nothing
        Dim T As New Transaction(document.Document, "Set Keynote")
        Try
            ' Pressing ESC makes PickObject throw, which the outer Catch absorbs before the
            ' transaction starts, so nothing changes.
            tagId = document.Selection.PickObject(ObjectType.Element, New TagFilter, "Select a Keynote Tag to edit, or press ESC to end the command.")
            Dim tagEle As Element = document.Document.GetElement(tagId)

            T.Start()
            'Note: lookup builtin Paramenters here .......... 
            'https://apidocs.co/apps/revit/2018/a9ee000b-f53f-1f6b-5014-8f295d11b1b3.htm
            Try
                ' Each parameter is set in its own Try, so a tag that lacks one or rejects the
                ' value still has the other two tried. All three receive the same node name.
                tagEle.Parameter(BuiltInParameter.KEY_VALUE).Set(selNode.Name)
            Catch ex As Exception
            End Try
            Try
                tagEle.Parameter(BuiltInParameter.KEYNOTE_PARAM).Set(selNode.Name)
            Catch ex As Exception
            End Try
            Try
                tagEle.Parameter(BuiltInParameter.REFERENCE_KEYNOTE).Set(selNode.Name)
            Catch ex As Exception
            End Try

            T.Commit()
        Catch ex As Exception
        End Try

    End Sub
    Public Function EnumWindowsProc(ByVal hwnd As Integer, ByVal lParam As Integer) As Boolean
        Dim titleBuffer As New StringBuilder(256)
        User32.GetWindowText(hwnd, titleBuffer, titleBuffer.Capacity)
        Dim winTitle As String = titleBuffer.ToString
        ' Returning True continues enumeration. False stops it once the matching window has been
        ' handled.
        If winTitle.Length = 0 Then Return True
        If winTitle.StartsWith("Keynotes - [MasterKey 2016://") Then
        Else
            Return True
        End If
        User32.EnumChildWindows(hwnd, New User32.EnumWindowsProc(AddressOf EnumChildProc), 0)
        Return False
    End Function
    Public Function EnumChildProc(ByVal hwnd As Integer, ByVal lParam As Integer) As Boolean
        Dim titleBuffer As New StringBuilder(256)
        User32.GetWindowText(hwnd, titleBuffer, titleBuffer.Capacity)
        Dim winTitle As String = titleBuffer.ToString
        If winTitle.Length = 0 Then Return True

        If winTitle = "Cancel" Then
        Else
            Return True
        End If
        ' Simulates a click by sending the pressed state and mouse down and up messages straight
        ' to the button's handle.
        User32.SendMessage(hwnd, User32.BM_SETSTATE, 1, Nothing)
        User32.SendMessage(hwnd, User32.WM_LBUTTONDOWN, 0, Nothing)
        User32.SendMessage(hwnd, User32.WM_LBUTTONUP, 0, Nothing)
        User32.SendMessage(hwnd, User32.BM_SETSTATE, 1, Nothing)
        timer2.Stop()
        ' Clearing the field makes the next closeKNDialog build a new timer and attach its
        ' handler.
        timer2 = Nothing
        Return False
    End Function

    Public Sub closeKNDialog()
        SharedVars.timer_attempts = 0

        If timer2 Is Nothing Then
            timer2 = New System.Windows.Forms.Timer
            AddHandler timer2.Tick, New System.EventHandler(AddressOf Timer2_Tick)
        End If
        timer2.Interval = timer_interval
        timer2.Start()
    End Sub
    Private Sub Timer2_Tick(ByVal sender As Object, ByVal e As EventArgs)
        ' At the default 100 ms interval, 500 attempts give up after roughly 50 seconds.
        If SharedVars.timer_attempts < 500 Then
            User32.EnumWindows(New User32.EnumWindowsProc(AddressOf EnumWindowsProc), 0)
        Else
            timer2.Stop()
        End If
        SharedVars.timer_attempts = SharedVars.timer_attempts + 1
    End Sub
    Public Function GetName() As String Implements IExternalEventHandler.GetName
        GetName = Nothing
        Return GetName
    End Function
End Class
