Imports System.Runtime.InteropServices
Imports System.Text

''' <summary>
''' Win32 window calls used to find Revit's dialogs and press their buttons.
''' </summary>
Public Class User32

    ''' <summary>
    ''' Callback for EnumWindows and EnumChildWindows: called once per window with its handle and
    ''' the lParam given to the call; returning False stops the enumeration.
    ''' </summary>
    Public Delegate Function EnumWindowsProc(ByVal hwnd As Integer, ByVal lParam As Integer) As Boolean

    Public Const BM_SETSTATE As Integer = &HF3
    Public Const WM_LBUTTONDOWN As Integer = &H201
    Public Const WM_LBUTTONUP As Integer = &H202

    <DllImport("user32.dll")>
    Public Shared Function EnumWindows(ByVal lpEnumFunc As EnumWindowsProc, ByVal lParam As Integer) As Boolean
    End Function

    <DllImport("user32.dll")>
    Public Shared Function EnumChildWindows(ByVal hWndParent As Integer, ByVal lpEnumFunc As EnumWindowsProc, ByVal lParam As Integer) As Boolean
    End Function

    ''' <summary>
    ''' Copies at most nMaxCount - 1 characters of the title into lpString, so its capacity must be
    ''' at least nMaxCount. Returns the number of characters copied.
    ''' </summary>
    <DllImport("user32.dll", CharSet:=CharSet.Auto)>
    Public Shared Function GetWindowText(ByVal hWnd As Integer, ByVal lpString As StringBuilder, ByVal nMaxCount As Integer) As Integer
    End Function

    ''' <summary>
    ''' Synchronous: returns only after the target window has processed the message.
    ''' </summary>
    <DllImport("user32.dll", CharSet:=CharSet.Auto)>
    Public Shared Function SendMessage(ByVal hWnd As Integer, ByVal Msg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
    End Function

End Class
