' Handles a drop from a keynote tree into Revit. Depending on the dropped node and the mode, it
' loads a tag family, writes the node's name into a picked keynote tag, or posts one of Revit's
' built-in keynote commands. After each non-family drop, a two-second timer sets a flag, and the
' next Revit Idling event after that unhooks itself and calls killSuppressProcess. Separately,
' closeKNDialog polls top-level windows every 100 ms for a title with a fixed prefix and clicks
' its child button captioned "Cancel". TagFilter limits picking to keynote tags.
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.DB.Events
Imports Autodesk.Revit.UI.Selection
Imports Autodesk.Revit.UI.Events

Imports System
Imports System.Reflection
Imports System.Collections.Generic
Imports Autodesk.Revit
Imports Autodesk.Revit.DB.Mechanical
Imports System.Linq
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Windows.Forms
Imports Autodesk.Windows

Imports System.Data.OleDb
Imports System.Net.Mail
Imports DevComponents.AdvTree
Imports System.Drawing.Drawing2D

Imports PickAndDrop_Revit2019
Imports Microsoft.VisualBasic
Public Class IDropEvent
    Implements Autodesk.Revit.UI.IDropHandler
    ''' <summary>
    ''' Replaced on every Execute; revitidol uses it later to detach its Idling handler.
    ''' </summary>
    Public doc As UIDocument = Nothing
    ''' <summary>
    ''' Execute reads it without a null check: its Text selects the family-load branch and its Name
    ''' is the value written into keynote parameters.
    ''' </summary>
    Public selNode As Node
    Public pNode As Node
    Public user As Boolean = False
    ''' <summary>
    ''' When True, a drop edits a picked tag directly instead of posting a keynote command.
    ''' </summary>
    Public editMode As Boolean = False
    ''' <summary>
    ''' Shared across drops; it provides the two-second delay before the idle cleanup may run.
    ''' </summary>
    Dim t As New Timer()
    ''' <summary>
    ''' Set only by T_Tick; until then revitidol ignores Idling events.
    ''' </summary>
    Private processIdol As Boolean = False
    Public Sub Execute(ByVal document As UIDocument, ByVal data As Object) Implements IDropHandler.Execute
        Try
            ProcessedUpdaterOnce = False
            doc = document
            document.RefreshActiveView()


            ' Both sides are lowered, so the file-name match ignores case.
            If selNode.Text.ToLower = "Dortedex_KN_Tag.RFA".ToLower Then
                ' The family file is expected in the folder holding this assembly.
                Dim codeBase As String = Assembly.GetExecutingAssembly().Location
                Dim folderPath As String = Path.GetDirectoryName(codeBase)
                ' Loading uses formdoc rather than the dropped-on document, inside its own
                ' transaction.
                Dim t As Transaction = New Transaction(formdoc, "Load Tag")
                t.Start()
                formdoc.LoadFamily(folderPath & "\Dortedex_KN_Tag.RFA")
                t.Commit()
                MsgBox("Family Loaded into Project")
                Exit Sub
            End If

            SharedBol = False

            ' Selection is emptied by handing SetElementIds an empty list before either branch
            ' runs.
            Dim sel = document.Selection
            Dim seleIds = sel.GetElementIds()
            seleIds.Clear()
            sel.SetElementIds(New List(Of ElementId))

            If editMode Then
                adduserKeynotes(document)
            Else
                ' For any value other than these three strings, no command is posted, but the idle
                ' cleanup is still armed below.
                If My.Settings.sIsElementMode = "Element" Then
                    Dim elementCommandId As RevitCommandId = RevitCommandId.LookupPostableCommandId(PostableCommand.ElementKeynote)
                    document.Application.PostCommand(elementCommandId)
                ElseIf My.Settings.sIsElementMode = "Material" Then
                    Dim elementCommandId As RevitCommandId = RevitCommandId.LookupPostableCommandId(PostableCommand.MaterialKeynote)
                    document.Application.PostCommand(elementCommandId)
                ElseIf My.Settings.sIsElementMode = "User" Then
                    Dim elementCommandId As RevitCommandId = RevitCommandId.LookupPostableCommandId(PostableCommand.UserKeynote)
                    document.Application.PostCommand(elementCommandId)
                End If
            End If
            ' The handler stays attached across idle events until the timer has fired.
            AddHandler document.Application.Idling, AddressOf revitidol
            t.Interval = 2000
            AddHandler t.Tick, AddressOf T_Tick

            t.Start()

        Catch ex As Exception
            Call errorReport(ex)
        End Try

    End Sub

    Private Sub revitidol(ByVal sender As Object, ByVal e As IdlingEventArgs)
        ' Idling fires repeatedly, so the handler removes itself on its first run after the tick
        ' and the cleanup happens once per hook.
        If processIdol Then
            Try
                RemoveHandler doc.Application.Idling, AddressOf revitidol
                Call killSuppressProcess()
                suppressKill = False
            Catch ex As Exception

            End Try

        End If
    End Sub


    Private Sub T_Tick(sender As Object, e As EventArgs)

        ' Stopping on the first tick makes the two-second delay one-shot.
        t.Stop()
        processIdol = True
    End Sub
    ''' <summary>
    ''' EnumWindows callback: True continues enumeration, False stops it. Untitled and non-matching
    ''' windows are skipped, and the first match has its children searched before enumeration ends.
    ''' </summary>
    Public Function EnumWindowsProc(ByVal hwnd As Integer, ByVal lParam As Integer) As Boolean

        ' Titles are read into a 256-character buffer, so longer titles arrive truncated; the
        ' prefix test still works.
        Dim sb As New System.Text.StringBuilder(256)
        User32.GetWindowText(hwnd, sb, sb.Capacity)

        Dim windowText As String = sb.ToString()

        If windowText.Length = 0 Then
            'do nothing
            Return True
        End If

        If (windowText.StartsWith("Keynotes - [MasterKey ver 2://")) Then
            'do nothing
        Else
            Return True
        End If
        User32.EnumChildWindows(hwnd, AddressOf EnumChildProc, 0)
        Return False
    End Function

    Public Function EnumChildProc(ByVal hwnd As Integer, ByVal lParam As Integer) As Boolean

        Dim sb As New System.Text.StringBuilder(256)
        User32.GetWindowText(hwnd, sb, sb.Capacity)
        Dim windowText As String = sb.ToString()

        If windowText.Length = 0 Then
            'do nothing
            Return True
        End If

        ' Only a child whose text is exactly "Cancel" is clicked.
        If (windowText = "Cancel") Then
            'do nothing
        Else
            Return True
        End If

        ' The button is shown pressed, then sent a left-button down and up, which clicks it.
        User32.SendMessage(hwnd, User32.BM_SETSTATE, 1, 0)

        User32.SendMessage(hwnd, User32.WM_LBUTTONDOWN, 0, 0)
        User32.SendMessage(hwnd, User32.WM_LBUTTONUP, 0, 0)
        User32.SendMessage(hwnd, User32.BM_SETSTATE, 1, 0)

        ' Polling ends after a successful click, and clearing timer2 makes the next closeKNDialog
        ' build a fresh timer.
        timer2.Stop()
        timer2 = Nothing

        Return False
    End Function
    Public timer2 As Timer
    Public timer_interval As Integer = 100
    Public Sub closeKNDialog()
        ' Resets the attempt budget so each call may poll anew.
        timer_attempts = 0
        If timer2 Is Nothing Then
            timer2 = New Timer
        End If

        timer2.Interval = timer_interval
        ' A timer kept from an earlier call already has the handler; it is attached only once.
        RemoveHandler timer2.Tick, AddressOf Timer2_Tick
        AddHandler timer2.Tick, AddressOf Timer2_Tick
        timer2.Start()
    End Sub
    Private Sub Timer2_Tick(sender As Object, e As EventArgs)
        ' 500 attempts at the default 100 ms give up after about 50 seconds.
        If timer_attempts < 500 Then
            User32.EnumWindows(AddressOf EnumWindowsProc, 0)
        Else
            timer2.Stop()
        End If
        timer_attempts += 1
    End Sub


    ''' <summary>
    ''' Prompts for one keynote tag and writes selNode.Name into three keynote parameters. Each Set
    ''' has its own Try, so a parameter the tag lacks does not stop the others. Pressing ESC makes
    ''' PickObject throw into the outer Catch before the transaction starts.
    ''' </summary>
    Private Sub adduserKeynotes(ByVal document As UIDocument)
        Dim sel = document.Selection
        Dim seleIds = sel.GetElementIds()
        seleIds.Clear()
        sel.SetElementIds(New List(Of ElementId))
        seleIds.Clear()

        Dim selection As Reference = Nothing
        Dim tag As Element = Nothing
        Dim trans As New Transaction(document.Document, "Set Keynote")
        Try
            selection = document.Selection.PickObject(ObjectType.Element, New TagFilter, "Select a Keynote Tag to edit, or press ESC to end the command.")

            tag = document.Document.GetElement(selection)

            trans.Start()

            Try
                tag.Parameter(BuiltInParameter.KEY_VALUE).Set(selNode.Name)
            Catch ex As Exception
            End Try
            Try
                tag.Parameter(BuiltInParameter.KEYNOTE_PARAM).Set(selNode.Name)
            Catch ex As Exception
            End Try
            Try
                tag.Parameter(BuiltInParameter.REFERENCE_KEYNOTE).Set(selNode.Name)
            Catch ex As Exception
            End Try
            trans.Commit()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Shows a small self-closing balloon 16 px up and left of the cursor, with a tick image for
    ''' True and a cross for False.
    ''' </summary>
    Private Sub showResultBollon(ByVal result As Boolean)

        Dim bobox As DevComponents.DotNetBar.Balloon = New frm_NotificationBollon()

        Dim point As New System.Drawing.Point()

        point.X = System.Windows.Forms.Cursor.Position.X - 16
        point.Y = System.Windows.Forms.Cursor.Position.Y - 16

        bobox.Location = point
        bobox.AutoClose = True
        bobox.AutoCloseTimeOut = 1
        bobox.AlertAnimation = DevComponents.DotNetBar.eAlertAnimation.BottomToTop
        bobox.AlertAnimationDuration = 100

        If result Then
            bobox.BackgroundImage = My.Resources.tick
        Else
            bobox.BackgroundImage = My.Resources.cross
        End If

        bobox.Show(False)

    End Sub


End Class

Friend Class TagFilter : Implements Autodesk.Revit.UI.Selection.ISelectionFilter

    ''' <summary>
    ''' The only allowed category is keynote tags, compared by integer category id.
    ''' </summary>
    Private Shared _categories As Integer() = New Integer() {BuiltInCategory.OST_KeynoteTags}
    Private Shared _list As List(Of Integer) = New List(Of Integer)(_categories)

    Public Function AllowElement(e As Element) As Boolean _
      Implements ISelectionFilter.AllowElement


        ' Elements without a category are rejected before the id lookup.
        Return (Not (e.Category Is Nothing) _
            AndAlso _list.Contains(e.Category.Id.IntegerValue))

    End Function

    Public Function AllowReference(r As Reference, p As XYZ) As Boolean _
      Implements ISelectionFilter.AllowReference

        ' Every reference passes; filtering is done only on the element.
        Return True
    End Function
End Class
