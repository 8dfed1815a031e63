' Part of the small working replacement of DevComponents DotNetBar (outside code, not served here):
' it stands in for DevComponents.DotNetBar (styles, tab control, bar and button items, labels, buttons,
' super tooltip, balloon, expandable panel and the enums), built on WinForms controls.
Imports System.ComponentModel

Namespace DevComponents.DotNetBar

#Region "Enums (style only unless noted)"
    Public Enum eCornerType
        Inherit
        Square
    End Enum
    Public Enum eStyleTextAlignment
        Near
    End Enum
    Public Enum eStyleBorderType
        None
        Solid
    End Enum
    Public Enum eDotNetBarStyle
        OfficeXP
        Office2007
        StyleManagerControlled
    End Enum
    ''' <summary>Keyboard shortcut of an input button; values are WinForms Keys values.</summary>
    Public Enum eShortcut As Integer
        None = 0
    End Enum
    Public Enum eButtonColor
        Flat
        Blue
        Orange
        OrangeWithBackground
        Office2007WithBackground
    End Enum
    Public Enum eImagePosition
        Left
        Right
        Far
    End Enum
    Public Enum eBarType
        Toolbar
        StatusBar
    End Enum
    Public Enum eTabStripAlignment
        Top
        Left
    End Enum
    Public Enum eSuperTabStyle
        Office2007
        Office2010BackstageBlack
    End Enum
    Public Enum eStyle
        Office2007Blue
        Metro
    End Enum
    ''' <summary>Marquee = busy (animated), Standard = a plain bar.</summary>
    Public Enum eProgressItemType
        Standard
        Marquee
    End Enum
    Public Enum eTooltipColor
        [Default]
        Lime
        Lemon
        Office2003
    End Enum
    Public Enum eAlertAnimation
        None
        BottomToTop
    End Enum
    Public Enum eEventSource
        Code
        Mouse
    End Enum
    Public Enum eColorSchemePart
        None
        PanelBackground
        PanelBackground2
        BarDockedBorder
        ItemText
        ItemPressedBackground
        ItemPressedBackground2
        PanelBorder
        PanelText
    End Enum
    Public Enum eBorderType
        None
        SingleLine
        RaisedInner
    End Enum
#End Region

#Region "Styles"
    ''' <summary>Style object; only Font and TextColor are used (by tree nodes), the rest keeps its value.</summary>
    Public Class ElementStyle
        Public Property [Class] As String = ""
        Public Property Name As String = ""
        Public Property Description As String = ""
        Public Property CornerType As eCornerType
        Public Property CornerDiameter As Integer
        Public Property TextColor As Color
        Public Property TextLineAlignment As eStyleTextAlignment
        Public Property WordWrap As Boolean
        Public Property Font As Font
        Public Property BackColor As Color
        Public Property BackColor2 As Color
        Public Property BackColorGradientAngle As Integer
        Public Property BorderBottom As eStyleBorderType
        Public Property BorderLeft As eStyleBorderType
        Public Property BorderRight As eStyleBorderType
        Public Property BorderTop As eStyleBorderType
        Public Property BorderBottomWidth As Integer
        Public Property BorderLeftWidth As Integer
        Public Property BorderRightWidth As Integer
        Public Property BorderTopWidth As Integer
        Public Property BorderColor As Color
        Public Property PaddingBottom As Integer
        Public Property PaddingLeft As Integer
        Public Property PaddingRight As Integer
        Public Property PaddingTop As Integer
    End Class

    Public Class StyleManager
        Inherits Component
        Public Sub New()
        End Sub
        Public Sub New(container As IContainer)
            If container IsNot Nothing Then container.Add(Me)
        End Sub
        ''' <summary>
        ''' Setting ManagerStyle or MetroColorParameters here restyles nothing; the DotNetBar
        ''' StyleManager applies the chosen style to the application's DotNetBar controls.
        ''' </summary>
        Public Property ManagerStyle As eStyle
        Public Property MetroColorParameters As DevComponents.DotNetBar.Metro.ColorTables.MetroColorGeneratorParameters
    End Class
#End Region

#Region "Items"
    ''' <summary>Base of tab and button items: Name, Text, Visible and Click.</summary>
    Public MustInherit Class BaseItem
        Inherits Component

        Private m_Name As String = ""
        Private m_Text As String = ""
        Private m_Visible As Boolean = True

        Public Event Click(sender As Object, e As EventArgs)

        Public Property Name As String
            Get
                Return m_Name
            End Get
            Set(value As String)
                m_Name = value
                OnAppearanceChanged()
            End Set
        End Property

        Public Property Text As String
            Get
                Return m_Text
            End Get
            Set(value As String)
                m_Text = value
                OnAppearanceChanged()
            End Set
        End Property

        Public Property Visible As Boolean
            Get
                Return m_Visible
            End Get
            Set(value As Boolean)
                m_Visible = value
                OnAppearanceChanged()
            End Set
        End Property

        Public Property Tag As Object

        Public ReadOnly Property SubItems As New SubItemsCollection(Me)

        Protected Friend Overridable Sub OnAppearanceChanged()
        End Sub

        Protected Friend Overridable Sub OnSubItemsChanged()
        End Sub

        ''' <summary>Raises Click, as the item's control does when the user clicks it.</summary>
        Protected Friend Overridable Sub OnClick(e As EventArgs)
            RaiseEvent Click(Me, e)
        End Sub
    End Class

    Public Class SubItemsCollection
        Inherits System.Collections.ObjectModel.Collection(Of BaseItem)
        Private ReadOnly m_Owner As BaseItem
        Friend Sub New(owner As BaseItem)
            m_Owner = owner
        End Sub
        Public Sub AddRange(items As BaseItem())
            For Each i In items
                MyBase.Add(i)
            Next
        End Sub
        Protected Overrides Sub InsertItem(index As Integer, item As BaseItem)
            MyBase.InsertItem(index, item)
            If m_Owner IsNot Nothing Then m_Owner.OnSubItemsChanged()
        End Sub
        Protected Overrides Sub RemoveItem(index As Integer)
            MyBase.RemoveItem(index)
            If m_Owner IsNot Nothing Then m_Owner.OnSubItemsChanged()
        End Sub
    End Class

    ''' <summary>A plain item (used for the tab control's menu and close boxes).</summary>
    Public Class GenericItem
        Inherits BaseItem
    End Class
#End Region

#Region "SuperTabControl"
    ''' <summary>Tabs in a strip at the left; clicking a tab shows its page and raises the item's Click.</summary>
    Public Class SuperTabControl
        Inherits Panel
        Implements ISupportInitialize

        ''' <summary>
        ''' The strip is always a 26-pixel column at the left, whatever TabAlignment says; in
        ''' DotNetBar the strip is placed according to TabAlignment.
        ''' </summary>
        Private ReadOnly m_Strip As New FlowLayoutPanel With {.Dock = DockStyle.Left, .Width = 26, .FlowDirection = FlowDirection.TopDown, .WrapContents = False, .Margin = Padding.Empty, .Padding = Padding.Empty, .Name = "TabStrip"}
        Private m_Selected As SuperTabItem
        Private m_SelectedIndex As Integer

        Public Sub New()
            Controls.Add(m_Strip)
        End Sub

        Public ReadOnly Property Tabs As New TabsCollection(Me)
        Public ReadOnly Property ControlBox As New SuperTabControlBox()

        ' style only
        Public Property HorizontalText As Boolean
        Public Property RotateVerticalText As Boolean
        Public Property ReorderTabsEnabled As Boolean
        Public Property SelectedTabFont As Font
        Public Property TabFont As Font
        Public Property TabAlignment As eTabStripAlignment
        Public Property TabHorizontalSpacing As Integer
        Public Property TabVerticalSpacing As Integer
        Public Property TabStripColor As DevComponents.DotNetBar.Rendering.SuperTabColorTable
        Public Property TabStyle As eSuperTabStyle

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
            If m_Selected Is Nothing AndAlso Tabs.Count > 0 Then SelectedTabIndex = m_SelectedIndex
        End Sub

        ''' <summary>Selects a tab and shows its page without raising the item's Click.</summary>
        Public Property SelectedTab As SuperTabItem
            Get
                Return m_Selected
            End Get
            Set(value As SuperTabItem)
                ' Changing the selection here raises no selection-changed event, which DotNetBar's
                ' SuperTabControl does raise.
                m_Selected = value
                For Each t In Tabs.OfType(Of SuperTabItem)()
                    If t.AttachedControl IsNot Nothing Then t.AttachedControl.Visible = (t Is value)
                    t.UpdateButton()
                Next
                If value IsNot Nothing AndAlso value.AttachedControl IsNot Nothing Then value.AttachedControl.BringToFront()
                m_Strip.SendToBack()
            End Set
        End Property

        Public Property SelectedTabIndex As Integer
            Get
                Return If(m_Selected Is Nothing, m_SelectedIndex, Tabs.IndexOf(m_Selected))
            End Get
            Set(value As Integer)
                m_SelectedIndex = value
                If value >= 0 AndAlso value < Tabs.Count Then SelectedTab = TryCast(Tabs(value), SuperTabItem)
            End Set
        End Property

        Friend Sub AddTabButton(item As SuperTabItem)
            m_Strip.Controls.Add(item.TabButton)
            item.m_Owner = Me
            If m_Selected Is Nothing Then
                If item.AttachedControl IsNot Nothing Then item.AttachedControl.Visible = False
            End If
        End Sub

        Friend Sub TabButtonClicked(item As SuperTabItem)
            SelectedTab = item
            item.OnClick(EventArgs.Empty)
        End Sub

        Protected Overrides Sub OnControlAdded(e As ControlEventArgs)
            MyBase.OnControlAdded(e)
            If e.Control IsNot m_Strip Then
                Dim p = TryCast(e.Control, SuperTabControlPanel)
                If p IsNot Nothing AndAlso m_Selected IsNot Nothing AndAlso p.TabItem IsNot m_Selected Then p.Visible = False
                m_Strip.SendToBack()
            End If
        End Sub

        Protected Overrides Sub OnLayout(levent As LayoutEventArgs)
            MyBase.OnLayout(levent)
            Dim h = Math.Max(40, (m_Strip.Height - 4) \ Math.Max(1, Tabs.Count))
            For Each t In Tabs.OfType(Of SuperTabItem)()
                t.TabButton.Size = New Size(m_Strip.Width - 2, Math.Min(h, 160))
            Next
        End Sub
    End Class

    Public Class TabsCollection
        Inherits System.Collections.ObjectModel.Collection(Of BaseItem)
        Private ReadOnly m_Owner As SuperTabControl
        Friend Sub New(owner As SuperTabControl)
            m_Owner = owner
        End Sub
        Public Sub AddRange(items As BaseItem())
            For Each i In items
                MyBase.Add(i)
            Next
        End Sub
        Protected Overrides Sub InsertItem(index As Integer, item As BaseItem)
            MyBase.InsertItem(index, item)
            Dim t = TryCast(item, SuperTabItem)
            If t IsNot Nothing Then m_Owner.AddTabButton(t)
        End Sub
    End Class

    Public Class SuperTabControlBox
        Inherits BaseItem
        Public ReadOnly Property MenuBox As New GenericItem()
        Public ReadOnly Property CloseBox As New GenericItem()
    End Class

    Public Class SuperTabControlPanel
        Inherits Panel
        Public Property TabItem As SuperTabItem
    End Class

    ''' <summary>A tab; its button in the strip is named after the item (find it with Controls.Find(Name, True)).</summary>
    Public Class SuperTabItem
        Inherits BaseItem

        Friend m_Owner As SuperTabControl
        Private m_Attached As SuperTabControlPanel
        Friend ReadOnly TabButton As New VerticalTabButton()

        Public Sub New()
            AddHandler TabButton.Click, Sub(s, e)
                                            If m_Owner IsNot Nothing Then m_Owner.TabButtonClicked(Me)
                                        End Sub
        End Sub

        Public Property AttachedControl As SuperTabControlPanel
            Get
                Return m_Attached
            End Get
            Set(value As SuperTabControlPanel)
                m_Attached = value
                If value IsNot Nothing AndAlso m_Owner IsNot Nothing AndAlso m_Owner.SelectedTab IsNot Nothing Then value.Visible = (m_Owner.SelectedTab Is Me)
            End Set
        End Property

        Public Property GlobalItem As Boolean
        Public Property TabColor As DevComponents.DotNetBar.Rendering.SuperTabItemColorTable

        Protected Friend Overrides Sub OnAppearanceChanged()
            UpdateButton()
        End Sub

        Friend Sub UpdateButton()
            TabButton.Name = Name
            TabButton.Caption = Text
            TabButton.Visible = Visible
            TabButton.Selected = m_Owner IsNot Nothing AndAlso m_Owner.SelectedTab Is Me
            TabButton.Invalidate()
        End Sub
    End Class

    ''' <summary>The tab's button in the strip; its caption is written bottom to top.</summary>
    Public Class VerticalTabButton
        Inherits Button
        Friend Caption As String = ""
        Friend Selected As Boolean

        Public Sub New()
            FlatStyle = FlatStyle.Flat
            Margin = New Padding(1)
            Text = ""
        End Sub

        Protected Overrides Sub OnPaint(pevent As PaintEventArgs)
            MyBase.OnPaint(pevent)
            Dim g = pevent.Graphics
            If Selected Then
                Using b As New SolidBrush(Color.FromArgb(252, 151, 61))
                    g.FillRectangle(b, ClientRectangle)
                End Using
            End If
            Dim st = g.Save()
            g.TranslateTransform(0, Height)
            g.RotateTransform(-90)
            Using f As New Font(Font, If(Selected, FontStyle.Bold, FontStyle.Regular)), sf As New StringFormat With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center}
                g.DrawString(Caption, f, SystemBrushes.ControlText, New RectangleF(0, 0, Height, Width), sf)
            End Using
            g.Restore(st)
        End Sub
    End Class
#End Region

#Region "Bar and ButtonItem"
    ''' <summary>A tool/status bar on a ToolStrip; each ButtonItem is shown by a ToolStrip item of the same Name.</summary>
    Public Class Bar
        Inherits ToolStrip
        Implements ISupportInitialize

        Private m_Initializing As Boolean

        Public Sub New()
            MyBase.New(New ToolStripItem() {})
            GripStyle = ToolStripGripStyle.Hidden
            _Items = New BarItemsCollection(Me)
        End Sub

        Public Shadows ReadOnly Property Items As BarItemsCollection

        ' style only
        Public Property AntiAlias As Boolean
        Public Property CanReorderTabs As Boolean
        Public Property CanUndock As Boolean
        Public Property IsMaximized As Boolean
        Public Property BarType As eBarType
        Public Property DockTabStripHeight As Integer
        Public Property Style As eDotNetBarStyle
        Public Property UseHook As Boolean

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
            m_Initializing = True
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
            m_Initializing = False
            Rebuild()
        End Sub

        Friend Sub Rebuild()
            If m_Initializing Then Return
            MyBase.Items.Clear()
            For Each i In Items
                Dim b = TryCast(i, ButtonItem)
                ' Only ButtonItem entries get a ToolStrip view; any other BaseItem in Items is
                ' kept but never shown, while a DotNetBar Bar displays each kind of item it holds.
                If b IsNot Nothing Then MyBase.Items.Add(b.CreateView(True))
            Next
        End Sub
    End Class

    Public Class BarItemsCollection
        Inherits System.Collections.ObjectModel.Collection(Of BaseItem)
        Private ReadOnly m_Owner As Bar
        Friend Sub New(owner As Bar)
            m_Owner = owner
        End Sub
        Public Sub AddRange(items As BaseItem())
            For Each i In items
                MyBase.Add(i)
            Next
        End Sub
        Protected Overrides Sub InsertItem(index As Integer, item As BaseItem)
            MyBase.InsertItem(index, item)
            Dim b = TryCast(item, ButtonItem)
            If b IsNot Nothing Then b.m_Bar = m_Owner
            m_Owner.Rebuild()
        End Sub
        Protected Overrides Sub RemoveItem(index As Integer)
            MyBase.RemoveItem(index)
            m_Owner.Rebuild()
        End Sub
    End Class

    ''' <summary>A button (or split button with sub-items) of a Bar.</summary>
    Public Class ButtonItem
        Inherits BaseItem

        Friend m_Bar As Bar
        Private m_View As ToolStripItem
        Private m_TopLevel As Boolean
        Private m_Image As Image
        Private m_Tooltip As String = ""

        Public Sub New()
        End Sub

        Public Sub New(name As String, text As String)
            Me.Name = name
            Me.Text = text
        End Sub

        Public Property Image As Image
            Get
                Return m_Image
            End Get
            Set(value As Image)
                m_Image = value
                OnAppearanceChanged()
            End Set
        End Property

        Public Property Tooltip As String
            Get
                Return m_Tooltip
            End Get
            Set(value As String)
                m_Tooltip = value
                OnAppearanceChanged()
            End Set
        End Property

        Public Property AutoExpandOnClick As Boolean
        Public Property SplitButton As Boolean
        ' style only
        Public Property ImageFixedSize As Size
        Public Property ColorTable As eButtonColor
        Public Property ImagePosition As eImagePosition

        ''' <summary>The ToolStrip item that shows this item (Nothing until the bar shows it).</summary>
        Friend Function CreateView(topLevel As Boolean) As ToolStripItem
            m_TopLevel = topLevel
            If SubItems.Count > 0 Then
                Dim sb = If(topLevel, CType(New ToolStripSplitButton(), ToolStripDropDownItem), New ToolStripMenuItem())
                For Each s In SubItems.OfType(Of ButtonItem)()
                    sb.DropDownItems.Add(s.CreateView(False))
                Next
                Dim split = TryCast(sb, ToolStripSplitButton)
                If split IsNot Nothing Then
                    AddHandler split.ButtonClick, Sub(o, e)
                                                      If AutoExpandOnClick Then split.ShowDropDown() Else OnClick(EventArgs.Empty)
                                                  End Sub
                Else
                    AddHandler sb.Click, Sub(o, e) OnClick(EventArgs.Empty)
                End If
                m_View = sb
            Else
                Dim v As ToolStripItem = If(topLevel, CType(New ToolStripButton(), ToolStripItem), New ToolStripMenuItem())
                AddHandler v.Click, Sub(o, e) OnClick(EventArgs.Empty)
                m_View = v
            End If
            UpdateView()
            Return m_View
        End Function

        Protected Friend Overrides Sub OnAppearanceChanged()
            UpdateView()
        End Sub

        Protected Friend Overrides Sub OnSubItemsChanged()
            If m_Bar IsNot Nothing AndAlso m_View IsNot Nothing Then m_Bar.Rebuild()
        End Sub

        Private Sub UpdateView()
            Dim v = m_View
            If v Is Nothing Then Return
            v.Name = Name
            v.Text = Text
            v.Image = m_Image
            v.ToolTipText = m_Tooltip
            v.Visible = Visible
            If m_TopLevel Then v.DisplayStyle = If(m_Image IsNot Nothing, ToolStripItemDisplayStyle.Image, ToolStripItemDisplayStyle.Text)
        End Sub
    End Class
#End Region

#Region "LabelX, ButtonX"
    Public Class LabelX
        Inherits Label

        Public ReadOnly Property BackgroundStyle As New ElementStyle()
        Private m_ImagePosition As eImagePosition = eImagePosition.Left
        Private m_TextAlignment As StringAlignment = StringAlignment.Near

        Public Property ImagePosition As eImagePosition
            Get
                Return m_ImagePosition
            End Get
            Set(value As eImagePosition)
                m_ImagePosition = value
                ImageAlign = If(value = eImagePosition.Far OrElse value = eImagePosition.Right, ContentAlignment.MiddleRight, ContentAlignment.MiddleLeft)
            End Set
        End Property

        Public Property TextAlignment As StringAlignment
            Get
                Return m_TextAlignment
            End Get
            Set(value As StringAlignment)
                m_TextAlignment = value
                TextAlign = If(value = StringAlignment.Center, ContentAlignment.MiddleCenter, If(value = StringAlignment.Far, ContentAlignment.MiddleRight, ContentAlignment.MiddleLeft))
            End Set
        End Property

        ''' <summary>Label text always wraps within its width; the value is kept.</summary>
        Public Property WordWrap As Boolean
    End Class

    Public Class ButtonX
        Inherits Button
        Public Property ColorTable As eButtonColor
        Public Property ImageFixedSize As Size
        Public Property Style As eDotNetBarStyle
        Private m_ImagePosition As eImagePosition = eImagePosition.Left
        Public Property ImagePosition As eImagePosition
            Get
                Return m_ImagePosition
            End Get
            Set(value As eImagePosition)
                m_ImagePosition = value
                If value = eImagePosition.Right OrElse value = eImagePosition.Far Then TextImageRelation = TextImageRelation.TextBeforeImage Else TextImageRelation = TextImageRelation.ImageBeforeText
            End Set
        End Property
    End Class
#End Region

#Region "SuperTooltip"
    ''' <summary>A target that decides itself when its super tooltip shows (DisplayTooltip) and hides (HideTooltip).</summary>
    Public Interface ISuperTooltipInfoProvider
        ''' <summary>The target's visible rectangle in screen coordinates; the tooltip shows below it.</summary>
        ReadOnly Property ComponentRectangle As Rectangle
        Event DisplayTooltip As EventHandler
        Event HideTooltip As EventHandler
    End Interface

    Public Class SuperTooltipInfo
        Public Property HeaderText As String
        Public Property FooterText As String
        Public Property BodyText As String
        Public Property BodyImage As Image
        Public Property FooterImage As Image
        Public Property Color As eTooltipColor
        Public Property HeaderVisible As Boolean = True
        Public Property FooterVisible As Boolean = True
        Public Property CustomSize As Size

        Public Sub New()
        End Sub

        Public Sub New(headerText As String, footerText As String, bodyText As String, bodyImage As Image, footerImage As Image, color As eTooltipColor)
            Me.HeaderText = headerText
            Me.FooterText = footerText
            Me.BodyText = bodyText
            Me.BodyImage = bodyImage
            Me.FooterImage = footerImage
            Me.Color = color
        End Sub

        Public Sub New(headerText As String, footerText As String, bodyText As String, bodyImage As Image, footerImage As Image, color As eTooltipColor, headerVisible As Boolean, footerVisible As Boolean, customSize As Size)
            Me.New(headerText, footerText, bodyText, bodyImage, footerImage, color)
            Me.HeaderVisible = headerVisible
            Me.FooterVisible = footerVisible
            Me.CustomSize = customSize
        End Sub
    End Class

    Public Class MarkupLinkClickEventArgs
        Inherits EventArgs
        Public Property Text As String = ""
    End Class

    ''' <summary>Keeps a SuperTooltipInfo per target; a provider target shows and hides it through its events.</summary>
    Public Class SuperTooltip
        Inherits Component

        Private ReadOnly m_Infos As New Dictionary(Of Object, SuperTooltipInfo)
        Private m_Popup As SuperTooltipPopup

        Public Event MarkupLinkClick(sender As Object, e As MarkupLinkClickEventArgs)

        Public Sub New()
        End Sub

        Public Sub New(container As IContainer)
            If container IsNot Nothing Then container.Add(Me)
        End Sub

        Public Property DefaultTooltipSettings As SuperTooltipInfo
        Public Property LicenseKey As String = ""

        ''' <summary>
        ''' Only a target that implements ISuperTooltipInfoProvider ever shows its tooltip here; for
        ''' a plain Control the info is stored but nothing watches its mouse, whereas DotNetBar
        ''' shows the tooltip when the mouse hovers over the control.
        ''' </summary>
        Public Sub SetSuperTooltip(target As Object, info As SuperTooltipInfo)
            Dim known = m_Infos.ContainsKey(target)
            If info Is Nothing Then
                m_Infos.Remove(target)
            Else
                m_Infos(target) = info
            End If
            Dim p = TryCast(target, ISuperTooltipInfoProvider)
            If p IsNot Nothing AndAlso Not known AndAlso info IsNot Nothing Then
                AddHandler p.DisplayTooltip, AddressOf Provider_Display
                AddHandler p.HideTooltip, AddressOf Provider_Hide
            End If
        End Sub

        Public Function GetSuperTooltip(target As Object) As SuperTooltipInfo
            Dim info As SuperTooltipInfo = Nothing
            m_Infos.TryGetValue(target, info)
            Return info
        End Function

        Private Sub Provider_Display(sender As Object, e As EventArgs)
            Dim info = GetSuperTooltip(sender)
            If info Is Nothing Then Return
            Dim r = CType(sender, ISuperTooltipInfoProvider).ComponentRectangle
            HideTooltip()
            m_Popup = New SuperTooltipPopup(info) With {.Location = New Point(r.Left, r.Bottom + 2)}
            m_Popup.Show()
        End Sub

        Private Sub Provider_Hide(sender As Object, e As EventArgs)
            HideTooltip()
        End Sub

        Public Sub HideTooltip()
            If m_Popup IsNot Nothing Then
                m_Popup.Close()
                m_Popup.Dispose()
                m_Popup = Nothing
            End If
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then HideTooltip()
            MyBase.Dispose(disposing)
        End Sub
    End Class

    ''' <summary>The tooltip window: header (bold), body with its image, footer.</summary>
    Friend Class SuperTooltipPopup
        Inherits Form

        Public Sub New(info As SuperTooltipInfo)
            FormBorderStyle = FormBorderStyle.None
            ShowInTaskbar = False
            TopMost = True
            StartPosition = FormStartPosition.Manual
            BackColor = If(info.Color = eTooltipColor.Lemon, Color.LemonChiffon, If(info.Color = eTooltipColor.Lime, Color.Honeydew, SystemColors.Info))
            Dim panel As New FlowLayoutPanel With {.FlowDirection = FlowDirection.TopDown, .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink, .Padding = New Padding(4), .Location = Point.Empty}
            If info.HeaderVisible AndAlso Not String.IsNullOrEmpty(info.HeaderText) Then panel.Controls.Add(New Label With {.Text = Markup(info.HeaderText), .AutoSize = True, .Font = New Font(Font, FontStyle.Bold), .Name = "Header"})
            panel.Controls.Add(New Label With {.Text = Markup(info.BodyText), .AutoSize = True, .MaximumSize = New Size(300, 0), .Image = info.BodyImage, .ImageAlign = ContentAlignment.TopLeft, .Padding = New Padding(If(info.BodyImage IsNot Nothing, info.BodyImage.Width + 4, 0), 0, 0, 0), .TextAlign = ContentAlignment.TopLeft, .Name = "Body"})
            If info.FooterVisible AndAlso Not String.IsNullOrEmpty(info.FooterText) Then panel.Controls.Add(New Label With {.Text = Markup(info.FooterText), .AutoSize = True, .Name = "Footer"})
            Controls.Add(panel)
            AutoSize = True
            AutoSizeMode = AutoSizeMode.GrowAndShrink
        End Sub

        ''' <summary>
        ''' Markup tags are stripped to plain text, so links cannot be clicked and MarkupLinkClick
        ''' is never raised; DotNetBar renders the markup and raises MarkupLinkClick when a link is
        ''' clicked.
        ''' </summary>
        Private Shared Function Markup(s As String) As String
            Return DevComponents.AdvTree.Markup.Strip(If(s, ""))
        End Function

        Protected Overrides ReadOnly Property ShowWithoutActivation As Boolean
            Get
                Return True
            End Get
        End Property
    End Class
#End Region

#Region "Balloon"
    ''' <summary>A borderless, top-most popup form shown where Location says; with AutoClose it closes after AutoCloseTimeOut seconds.</summary>
    Public Class Balloon
        Inherits Form

        Private m_Activate As Boolean = True
        Private WithEvents m_CloseTimer As Timer

        Public Sub New()
            FormBorderStyle = FormBorderStyle.None
            ShowInTaskbar = False
            TopMost = True
            StartPosition = FormStartPosition.Manual
        End Sub

        Public Property AutoClose As Boolean = True
        ''' <summary>Seconds before an AutoClose balloon closes itself.</summary>
        Public Property AutoCloseTimeOut As Integer = 5
        ''' <summary>
        ''' AlertAnimation and AlertAnimationDuration are kept but ignored, so the balloon appears
        ''' at once, where DotNetBar animates it in.
        ''' </summary>
        Public Property AlertAnimation As eAlertAnimation
        Public Property AlertAnimationDuration As Integer = 200

        Public Overloads Sub Show(activate As Boolean)
            m_Activate = activate
            MyBase.Show()
        End Sub

        Protected Overrides ReadOnly Property ShowWithoutActivation As Boolean
            Get
                Return Not m_Activate
            End Get
        End Property

        Protected Overrides Sub OnShown(e As EventArgs)
            MyBase.OnShown(e)
            If AutoClose AndAlso AutoCloseTimeOut > 0 Then
                m_CloseTimer = New Timer With {.Interval = AutoCloseTimeOut * 1000}
                m_CloseTimer.Start()
            End If
        End Sub

        Private Sub m_CloseTimer_Tick(sender As Object, e As EventArgs) Handles m_CloseTimer.Tick
            m_CloseTimer.Stop()
            Close()
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing AndAlso m_CloseTimer IsNot Nothing Then m_CloseTimer.Dispose()
            MyBase.Dispose(disposing)
        End Sub
    End Class
#End Region

#Region "ExpandablePanel (used only in code no event reaches)"
    Public Class ColorPart
        Public Property ColorSchemePart As eColorSchemePart
        Public Property Color As Color
    End Class

    Public Class PanelStyle
        Public ReadOnly Property BackColor1 As New ColorPart()
        Public ReadOnly Property BackColor2 As New ColorPart()
        Public ReadOnly Property BorderColor As New ColorPart()
        Public ReadOnly Property ForeColor As New ColorPart()
        Public Property Border As eBorderType
        Public Property GradientAngle As Integer
        Public Property Alignment As StringAlignment
        Public Property Font As Font
    End Class

    Public Class ExpandedChangeEventArgs
        Inherits CancelEventArgs
        Public ReadOnly Property EventSource As eEventSource
        Public ReadOnly Property NewExpandedValue As Boolean
        Public Sub New(source As eEventSource, newExpandedValue As Boolean)
            EventSource = source
            Me.NewExpandedValue = newExpandedValue
        End Sub
    End Class

    Public Class ExpandablePanel
        Inherits Panel

        Private m_Expanded As Boolean = True

        Public Event ExpandedChanging(sender As Object, e As ExpandedChangeEventArgs)

        Public ReadOnly Property Style As New PanelStyle()
        Public ReadOnly Property TitleStyle As New PanelStyle()
        Public ReadOnly Property StyleMouseDown As New PanelStyle()
        Public Property ExpandButtonVisible As Boolean = True
        Public Property TitleHeight As Integer = 26

        Public Property Expanded As Boolean
            Get
                Return m_Expanded
            End Get
            Set(value As Boolean)
                If value = m_Expanded Then Return
                Dim e As New ExpandedChangeEventArgs(eEventSource.Code, value)
                RaiseEvent ExpandedChanging(Me, e)
                If e.Cancel Then Return
                ' Only the flag changes: the panel keeps its size, draws no title bar and raises
                ' no ExpandedChanged, while DotNetBar's ExpandablePanel collapses to its title and
                ' raises ExpandedChanged.
                m_Expanded = value
            End Set
        End Property
    End Class
#End Region

End Namespace

Namespace DevComponents.DotNetBar.Rendering
    ' Colour tables: style only, they keep their values.
    Public Class SuperTabColorTable
        Public Property Background As SuperTabLinearGradientColorTable
    End Class
    Public Class SuperTabLinearGradientColorTable
        Public Property Colors As Color()
    End Class
    Public Class SuperTabItemColorTable
        Public Property [Default] As New SuperTabColorStates()
    End Class
    Public Class SuperTabColorStates
        Public Property Normal As New SuperTabItemStateColorTable()
        Public Property Selected As New SuperTabItemStateColorTable()
        Public Property SelectedMouseOver As New SuperTabItemStateColorTable()
    End Class
    Public Class SuperTabItemStateColorTable
        Public Property Background As New SuperTabLinearGradientColorTable()
        Public Property InnerBorder As Color
    End Class
End Namespace

Namespace DevComponents.DotNetBar.Metro
    Friend Module MetroNamespace
    End Module
End Namespace

Namespace DevComponents.DotNetBar.Metro.ColorTables
    ' Style only: the two colours are kept.
    Public Structure MetroColorGeneratorParameters
        Public Property CanvasColor As Color
        Public Property BaseColor As Color
        Public Sub New(canvasColor As Color, baseColor As Color)
            Me.CanvasColor = canvasColor
            Me.BaseColor = baseColor
        End Sub
    End Structure
End Namespace
