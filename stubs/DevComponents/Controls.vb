' Part of the small working replacement of DevComponents DotNetBar (outside code, not served here):
' it stands in for DevComponents.DotNetBar.Controls (MaskedTextBoxAdv, ProgressBarX), built on WinForms controls.
Imports System.ComponentModel
Imports DevComponents.DotNetBar

Namespace DevComponents.DotNetBar.Controls

    ''' <summary>An inline button of a MaskedTextBoxAdv: a real Button; a click (or its Shortcut) raises the box's event.</summary>
    Public Class InputButton
        Inherits Button
        Public Property Shortcut As eShortcut

        Public Sub New()
            Visible = False
            FlatStyle = FlatStyle.Flat
            FlatAppearance.BorderSize = 0
            Dock = DockStyle.Right
            Width = 20
            TabStop = False
        End Sub
    End Class

    ''' <summary>A text box with two inline buttons: ButtonCustom (raises ButtonCustomClick) and ButtonClear (raises ButtonClearClick).</summary>
    Public Class MaskedTextBoxAdv
        Inherits UserControl

        Private ReadOnly m_Box As New MaskedTextBox With {.Dock = DockStyle.Fill, .BorderStyle = BorderStyle.None, .Name = "TextBox"}

        Public Event ButtonCustomClick(sender As Object, e As EventArgs)
        Public Event ButtonClearClick(sender As Object, e As CancelEventArgs)

        Public Sub New()
            BorderStyle = BorderStyle.FixedSingle
            BackColor = SystemColors.Window
            _ButtonCustom = New InputButton With {.Name = "ButtonCustom"}
            _ButtonClear = New InputButton With {.Name = "ButtonClear", .Text = "x"}
            Controls.Add(m_Box)
            Controls.Add(_ButtonCustom)
            Controls.Add(_ButtonClear)
            AddHandler _ButtonCustom.Click, Sub(s, e) RaiseEvent ButtonCustomClick(Me, EventArgs.Empty)
            AddHandler _ButtonClear.Click, Sub(s, e) OnButtonClearClick()
            AddHandler m_Box.TextChanged, Sub(s, e) OnTextChanged(e)
            AddHandler m_Box.KeyDown, AddressOf Box_KeyDown
            Height = 20
        End Sub

        Public ReadOnly Property ButtonCustom As InputButton
        Public ReadOnly Property ButtonClear As InputButton
        Public ReadOnly Property BackgroundStyle As New ElementStyle()
        Public Property Style As eDotNetBarStyle

        <Browsable(True), EditorBrowsable(EditorBrowsableState.Always), DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)>
        Public Overrides Property Text As String
            Get
                Return m_Box.Text
            End Get
            Set(value As String)
                m_Box.Text = value
            End Set
        End Property

        ''' <summary>
        ''' Raises ButtonClearClick but never clears the text and ignores e.Cancel afterwards; in
        ''' DotNetBar the clear button empties the text unless a handler sets Cancel.
        ''' </summary>
        Private Sub OnButtonClearClick()
            Dim e As New CancelEventArgs()
            RaiseEvent ButtonClearClick(Me, e)
        End Sub

        Private Sub Box_KeyDown(sender As Object, e As KeyEventArgs)
            Dim k = CType(e.KeyData, eShortcut)
            If k = eShortcut.None Then Return
            If ButtonClear.Visible AndAlso k = ButtonClear.Shortcut Then
                e.Handled = True
                OnButtonClearClick()
            ElseIf ButtonCustom.Visible AndAlso k = ButtonCustom.Shortcut Then
                e.Handled = True
                RaiseEvent ButtonCustomClick(Me, EventArgs.Empty)
            End If
        End Sub

        Protected Overrides Sub OnLayout(e As LayoutEventArgs)
            MyBase.OnLayout(e)
            ButtonCustom.Width = ClientSize.Height
            ButtonClear.Width = ClientSize.Height
        End Sub
    End Class

    ''' <summary>A progress bar with a text overlay; Marquee animates while busy.</summary>
    Public Class ProgressBarX
        Inherits Control

        Private m_Value As Integer
        Private m_Minimum As Integer = 0
        Private m_Maximum As Integer = 100
        Private m_Type As eProgressItemType = eProgressItemType.Standard
        Private m_MarqueePos As Integer
        Private WithEvents m_Timer As New Timer With {.Interval = 60}

        Public Sub New()
            SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.UserPaint Or ControlStyles.ResizeRedraw, True)
        End Sub

        Public ReadOnly Property BackgroundStyle As New ElementStyle()
        Public Property ChunkColor As Color = Color.FromArgb(252, 151, 61)
        Public Property ChunkColor2 As Color
        Public Property TextVisible As Boolean

        Public Property Minimum As Integer
            Get
                Return m_Minimum
            End Get
            Set(value As Integer)
                m_Minimum = value
                Invalidate()
            End Set
        End Property

        Public Property Maximum As Integer
            Get
                Return m_Maximum
            End Get
            Set(value As Integer)
                m_Maximum = value
                Invalidate()
            End Set
        End Property

        Public Property Value As Integer
            Get
                Return m_Value
            End Get
            Set(value As Integer)
                m_Value = Math.Max(m_Minimum, Math.Min(m_Maximum, value))
                Invalidate()
            End Set
        End Property

        Public Property ProgressType As eProgressItemType
            Get
                Return m_Type
            End Get
            Set(value As eProgressItemType)
                m_Type = value
                m_Timer.Enabled = (value = eProgressItemType.Marquee)
                Invalidate()
            End Set
        End Property

        Protected Overrides Sub OnTextChanged(e As EventArgs)
            MyBase.OnTextChanged(e)
            Invalidate()
        End Sub

        Private Sub m_Timer_Tick(sender As Object, e As EventArgs) Handles m_Timer.Tick
            m_MarqueePos = (m_MarqueePos + 6) Mod Math.Max(1, Width + Width \ 3)
            Invalidate()
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            Dim g = e.Graphics
            g.Clear(SystemColors.Control)
            Dim r = ClientRectangle
            ' Only a flat chunk in ChunkColor is painted, and ChunkColor2 and BackgroundStyle are
            ' kept but never drawn, whereas DotNetBar shades the chunk towards ChunkColor2 and
            ' paints the BackgroundStyle.
            Using b As New SolidBrush(If(ChunkColor.IsEmpty, SystemColors.Highlight, ChunkColor))
                If m_Type = eProgressItemType.Marquee Then
                    g.FillRectangle(b, m_MarqueePos - Width \ 3, 0, Width \ 3, Height)
                ElseIf m_Maximum > m_Minimum Then
                    g.FillRectangle(b, 0, 0, CInt(r.Width * (m_Value - m_Minimum) / (m_Maximum - m_Minimum)), r.Height)
                End If
            End Using
            ControlPaint.DrawBorder(g, r, SystemColors.ControlDark, ButtonBorderStyle.Solid)
            If TextVisible Then TextRenderer.DrawText(g, Text, Font, r, ForeColor, TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or TextFormatFlags.EndEllipsis)
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then m_Timer.Dispose()
            MyBase.Dispose(disposing)
        End Sub
    End Class

End Namespace
