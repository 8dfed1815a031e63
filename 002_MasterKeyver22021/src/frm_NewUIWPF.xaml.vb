Imports System.Windows
Imports Autodesk.Revit.UI

''' <summary>
''' The MasterKey dockable pane: a WPF page that hosts the WinForms pane frm_mewMainUI.
''' </summary>
Public Class frm_NewUIWPF
    Implements IDockablePaneProvider

    Dim mainUI As frm_mewMainUI

    Private Sub SetupDockablePane(ByVal data As DockablePaneProviderData) Implements IDockablePaneProvider.SetupDockablePane
        Try
            data.FrameworkElement = Me

            ' The form is made and loaded here, in an API context, because its Load creates the
            ' external events.
            mainUI = New frm_mewMainUI
            SharedVars.WPFWidth = mainUI.Width
            SharedVars.WPFHeight = mainUI.Height
            mainUI.TopLevel = False
            mainUI.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
            WinFormsHost.Child = mainUI
            mainUI.Show()
            mainUI.CreateControl()

        Catch e As Exception
            shared_Error.errorReport(e)
        End Try
    End Sub

    ' The form snaps its size to WPFWidth/WPFHeight, so they follow the pane's size.
    Private Sub Page_SizeChanged(sender As Object, e As SizeChangedEventArgs)
        SharedVars.WPFWidth = CInt(e.NewSize.Width)
        SharedVars.WPFHeight = CInt(e.NewSize.Height)
        If mainUI IsNot Nothing Then
            mainUI.Width = SharedVars.WPFWidth
            mainUI.Height = SharedVars.WPFHeight
        End If
    End Sub
End Class
