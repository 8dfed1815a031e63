' Part of the small working replacement of DevComponents DotNetBar (outside code, not served here):
' it stands in for DevComponents.AdvTree (AdvTree, Node, Cell and their collections and event arguments),
' built on the WinForms TreeView and TreeNode.
Imports System.ComponentModel

Namespace DevComponents.AdvTree

    Public Enum eExpandButtonType
        Rectangle
        Triangle
    End Enum

    Public Class NodeConnector
        Public Property LineColor As Color
    End Class

    Public Class AdvTreeNodeCancelEventArgs
        Inherits CancelEventArgs
        Public ReadOnly Property Node As Node
        Public Sub New(node As Node)
            Me.Node = node
        End Sub
    End Class

    Public Class TreeNodeMouseEventArgs
        Inherits MouseEventArgs
        Public ReadOnly Property Node As Node
        Public Sub New(node As Node, button As MouseButtons, clicks As Integer, x As Integer, y As Integer)
            MyBase.New(button, clicks, x, y, 0)
            Me.Node = node
        End Sub
    End Class

    Public Class CellEditEventArgs
        Inherits CancelEventArgs
        Public ReadOnly Property Cell As Cell
        Public Sub New(cell As Cell)
            Me.Cell = cell
        End Sub
    End Class

    Public Class TreeDragDropEventArgs
        Inherits EventArgs
        Public ReadOnly Property Node As Node
        Public Sub New(node As Node)
            Me.Node = node
        End Sub
    End Class

    ''' <summary>One cell of a node; cell 0 holds the node's own text. Text is kept as the raw markup.</summary>
    Public Class Cell
        Private m_Text As String = ""
        Friend m_Parent As Node

        Public Sub New()
        End Sub

        Public Sub New(text As String)
            m_Text = text
        End Sub

        Public Property Text As String
            Get
                Return m_Text
            End Get
            Set(value As String)
                m_Text = If(value, "")
                If m_Parent IsNot Nothing Then m_Parent.UpdateView()
            End Set
        End Property

        Public Property Name As String = ""
        Public Property Editable As Boolean = True
        Public Property Enabled As Boolean = True
        Public Property Tooltip As String = ""
        Public Property Tag As Object

        Public ReadOnly Property Parent As Node
            Get
                Return m_Parent
            End Get
        End Property

        ''' <summary>Where the cell is drawn, in the tree's client coordinates (empty when not shown).</summary>
        Public ReadOnly Property Bounds As Rectangle
            Get
                If m_Parent Is Nothing OrElse m_Parent.TreeControl Is Nothing Then Return Rectangle.Empty
                Return m_Parent.TreeControl.GetCellBounds(Me)
            End Get
        End Property
    End Class

    Public Class CellCollection
        Implements IEnumerable(Of Cell)
        Private ReadOnly m_Owner As Node
        Private ReadOnly m_List As New List(Of Cell)

        Friend Sub New(owner As Node)
            m_Owner = owner
        End Sub

        Public Function Add(cell As Cell) As Integer
            If cell.m_Parent IsNot Nothing AndAlso cell.m_Parent IsNot m_Owner Then cell.m_Parent.Cells.Remove(cell)
            cell.m_Parent = m_Owner
            m_List.Add(cell)
            m_Owner.UpdateView()
            Return m_List.Count - 1
        End Function

        Public Sub AddRange(cells As Cell())
            For Each c In cells
                Add(c)
            Next
        End Sub

        Public Sub Insert(index As Integer, cell As Cell)
            cell.m_Parent = m_Owner
            m_List.Insert(index, cell)
            m_Owner.UpdateView()
        End Sub

        Public Sub Remove(cell As Cell)
            If m_List.Remove(cell) Then
                cell.m_Parent = Nothing
                m_Owner.UpdateView()
            End If
        End Sub

        Public Sub RemoveAt(index As Integer)
            Remove(m_List(index))
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return m_List.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As Cell
            Get
                Return m_List(index)
            End Get
        End Property

        Public Function IndexOf(cell As Cell) As Integer
            Return m_List.IndexOf(cell)
        End Function

        Public Function GetEnumerator() As IEnumerator(Of Cell) Implements IEnumerable(Of Cell).GetEnumerator
            Return New List(Of Cell)(m_List).GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    ''' <summary>Child nodes of a node or the root nodes of a tree, kept in the underlying TreeNodeCollection.</summary>
    Public Class NodeCollection
        Implements IEnumerable(Of Node)
        Private ReadOnly m_Inner As TreeNodeCollection

        Friend Sub New(inner As TreeNodeCollection)
            m_Inner = inner
        End Sub

        Public Function Add(node As Node) As Integer
            If node.TreeView IsNot Nothing OrElse node.Parent IsNot Nothing Then node.Remove()
            Return m_Inner.Add(node)
        End Function

        Public Sub AddRange(nodes As Node())
            For Each n In nodes
                Add(n)
            Next
        End Sub

        Public Sub Insert(index As Integer, node As Node)
            If node.TreeView IsNot Nothing OrElse node.Parent IsNot Nothing Then node.Remove()
            m_Inner.Insert(index, node)
        End Sub

        Public Sub Remove(node As Node)
            m_Inner.Remove(node)
        End Sub

        Public Sub RemoveAt(index As Integer)
            m_Inner.RemoveAt(index)
        End Sub

        Public Sub Clear()
            m_Inner.Clear()
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return m_Inner.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As Node
            Get
                Return CType(m_Inner(index), Node)
            End Get
        End Property

        Public Function Contains(node As Node) As Boolean
            Return m_Inner.Contains(node)
        End Function

        Public Function IndexOf(node As Node) As Integer
            Return m_Inner.IndexOf(node)
        End Function

        Public Function GetEnumerator() As IEnumerator(Of Node) Implements IEnumerable(Of Node).GetEnumerator
            Return m_Inner.OfType(Of Node)().ToList().GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    ''' <summary>A tree node with cells; the TreeNode shows the cells' text without markup, side by side.</summary>
    Public Class Node
        Inherits TreeNode

        Private ReadOnly m_Cells As CellCollection
        Private ReadOnly m_Nodes As NodeCollection
        Private m_Style As DevComponents.DotNetBar.ElementStyle

        Public Event NodeClick(sender As Object, e As EventArgs)
        Public Event NodeDoubleClick(sender As Object, e As EventArgs)
        Public Event NodeMouseDown(sender As Object, e As MouseEventArgs)

        Public Sub New()
            MyBase.New()
            m_Nodes = New NodeCollection(MyBase.Nodes)
            m_Cells = New CellCollection(Me)
            m_Cells.Add(New Cell())
        End Sub

        Public Sub New(text As String)
            Me.New()
            Me.Text = text
        End Sub

        ''' <summary>The raw markup of cell 0, returned exactly as it was set.</summary>
        Public Shadows Property Text As String
            Get
                Return m_Cells(0).Text
            End Get
            Set(value As String)
                m_Cells(0).Text = value
            End Set
        End Property

        Public ReadOnly Property Cells As CellCollection
            Get
                Return m_Cells
            End Get
        End Property

        Public Shadows ReadOnly Property Nodes As NodeCollection
            Get
                Return m_Nodes
            End Get
        End Property

        Public Shadows ReadOnly Property Parent As Node
            Get
                Return TryCast(MyBase.Parent, Node)
            End Get
        End Property

        Public ReadOnly Property TreeControl As AdvTree
            Get
                Return TryCast(MyBase.TreeView, AdvTree)
            End Get
        End Property

        Public ReadOnly Property HasChildNodes As Boolean
            Get
                Return MyBase.Nodes.Count > 0
            End Get
        End Property

        Public Property Selectable As Boolean = True
        Public Property Editable As Boolean = True
        Public Property DragDropEnabled As Boolean = True

        ''' <summary>Per-node right-click menu (a ContextMenuStrip).</summary>
        Public Shadows Property ContextMenu As Object

        Public Property Tooltip As String
            Get
                Return MyBase.ToolTipText
            End Get
            Set(value As String)
                MyBase.ToolTipText = value
            End Set
        End Property

        Public Property Style As DevComponents.DotNetBar.ElementStyle
            Get
                Return m_Style
            End Get
            Set(value As DevComponents.DotNetBar.ElementStyle)
                m_Style = value
                UpdateView()
            End Set
        End Property

        Public Property Expanded As Boolean
            Get
                Return MyBase.IsExpanded
            End Get
            Set(value As Boolean)
                If value Then Expand() Else Collapse()
            End Set
        End Property

        ''' <summary>Expands the node; the tree's BeforeExpand is raised first, synchronously, and can cancel.</summary>
        Public Shadows Sub Expand()
            Dim tree = TreeControl
            If tree IsNot Nothing AndAlso Not MyBase.IsExpanded Then
                If Not tree.RaiseBeforeExpand(Me) Then Return
                tree.m_ExpandRaised = Me
                Try
                    MyBase.Expand()
                Finally
                    tree.m_ExpandRaised = Nothing
                End Try
            Else
                MyBase.Expand()
            End If
        End Sub

        Public Shadows Sub ExpandAll()
            Expand()
            If Not MyBase.IsExpanded AndAlso TreeControl IsNot Nothing Then Return
            For Each n In m_Nodes
                n.ExpandAll()
            Next
        End Sub

        Public Shadows ReadOnly Property FullPath As String
            Get
                Dim sep = If(MyBase.TreeView IsNot Nothing, MyBase.TreeView.PathSeparator, "\")
                Return If(Parent Is Nothing, Text, Parent.FullPath & sep & Text)
            End Get
        End Property

        Friend Sub RaiseNodeClick()
            RaiseEvent NodeClick(Me, EventArgs.Empty)
        End Sub

        Friend Sub RaiseNodeDoubleClick()
            RaiseEvent NodeDoubleClick(Me, EventArgs.Empty)
        End Sub

        Friend Sub RaiseNodeMouseDown(e As MouseEventArgs)
            RaiseEvent NodeMouseDown(Me, e)
        End Sub

        ''' <summary>The text the TreeView shows: every non-empty cell without its markup, side by side.</summary>
        Friend ReadOnly Property DisplayText As String
            Get
                Return String.Join(AdvTree.CellSeparator, m_Cells.Select(Function(c) Markup.Strip(c.Text)).Where(Function(s) s <> ""))
            End Get
        End Property

        Friend Sub UpdateView()
            If m_Cells Is Nothing OrElse m_Cells.Count = 0 Then Return
            Dim shown = DisplayText
            If MyBase.Text <> shown Then MyBase.Text = shown
            Dim st = Style
            If st IsNot Nothing AndAlso st.Font IsNot Nothing Then
                If MyBase.NodeFont IsNot st.Font Then MyBase.NodeFont = st.Font
            End If
            If st IsNot Nothing AndAlso Not st.TextColor.IsEmpty AndAlso MyBase.ForeColor <> st.TextColor Then MyBase.ForeColor = st.TextColor
        End Sub
    End Class

    ''' <summary>Simple collection of element styles (AdvTree.Styles).</summary>
    Public Class ElementStyleCollection
        Inherits List(Of DevComponents.DotNetBar.ElementStyle)
    End Class

    ''' <summary>The tree control: a TreeView whose nodes are <see cref="Node"/>s, drawn with their markup.</summary>
    Public Class AdvTree
        Inherits TreeView
        Implements ISupportInitialize

        Friend Const CellSeparator As String = "   "

        Private ReadOnly m_Nodes As NodeCollection
        Private m_Initializing As Boolean
        Friend m_ExpandRaised As Node
        Private m_InNativeDoubleClick As Boolean
        Private m_DownNode As Node
        Private m_DownPoint As Point
        Private m_DownWasSelected As Boolean
        Private m_DragStarted As Boolean
        Private m_Editor As TextBox
        Private m_EditCell As Cell
        Private ReadOnly m_Tip As New ToolTip()
        Private m_TipText As String = ""

        Public Shadows Event BeforeExpand(sender As Object, e As AdvTreeNodeCancelEventArgs)
        Public Event NodeClick(sender As Object, e As TreeNodeMouseEventArgs)
        Public Event NodeDoubleClick(sender As Object, e As TreeNodeMouseEventArgs)
        Public Event NodeMouseDown(sender As Object, e As TreeNodeMouseEventArgs)
        Public Event BeforeCellEdit(sender As Object, e As CellEditEventArgs)
        Public Event AfterCellEditComplete(sender As Object, e As CellEditEventArgs)
        Public Event BeforeNodeDragStart(sender As Object, e As AdvTreeNodeCancelEventArgs)
        Public Event NodeDragStart(sender As Object, e As EventArgs)
        Public Event BeforeNodeDrop(sender As Object, e As TreeDragDropEventArgs)

        Public Sub New()
            MyBase.New()
            m_Nodes = New NodeCollection(MyBase.Nodes)
            MyBase.HideSelection = False
            MyBase.DrawMode = TreeViewDrawMode.OwnerDrawText
            MyBase.PathSeparator = ";"
        End Sub

        ' ---- style-only members: they keep their value ----
        Public ReadOnly Property BackgroundStyle As New DevComponents.DotNetBar.ElementStyle()
        ''' <summary>
        ''' In this stub, the style and licence members from LicenseKey to ExpandBackColor only keep
        ''' the value assigned to them. Nothing reads them, so the connector lines, expand buttons
        ''' and background look the same whatever they hold, and the look comes only from
        ''' OnDrawNode. In the library's AdvTree, settings such as NodesConnector, ExpandButtonType
        ''' and BackgroundStyle change how the control is drawn.
        ''' </summary>
        Public Property LicenseKey As String = ""
        Public Property NodesConnector As NodeConnector
        Public Property NodeStyle As DevComponents.DotNetBar.ElementStyle
        Public ReadOnly Property Styles As New ElementStyleCollection()
        Public Property ExpandButtonType As eExpandButtonType = eExpandButtonType.Triangle
        Public Property FormattingEnabled As Boolean
        Public Property ExpandBackColor As Color = SystemColors.Window

        ' ---- behaviour ----
        Public Property CellEdit As Boolean
        Public Property DoubleClickTogglesNode As Boolean = True

        Public Shadows ReadOnly Property Nodes As NodeCollection
            Get
                Return m_Nodes
            End Get
        End Property

        Public Shadows Property SelectedNode As Node
            Get
                Return TryCast(MyBase.SelectedNode, Node)
            End Get
            Set(value As Node)
                MyBase.SelectedNode = value
            End Set
        End Property

        ''' <summary>
        ''' In this stub, SelectedNodes is a new list built on each call from the single
        ''' SelectedNode, so it holds zero or one node, and adding to it selects nothing. The
        ''' library's AdvTree can hold several selected nodes when multiple selection is turned on.
        ''' </summary>
        Public ReadOnly Property SelectedNodes As List(Of Node)
            Get
                Dim l As New List(Of Node)
                If SelectedNode IsNot Nothing Then l.Add(SelectedNode)
                Return l
            End Get
        End Property

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
            m_Initializing = True
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
            m_Initializing = False
        End Sub

        Public Shadows Sub ExpandAll()
            For Each n In m_Nodes
                n.ExpandAll()
            Next
        End Sub

        ''' <summary>First node in the whole tree whose Name equals name, or Nothing.</summary>
        Public Function FindNodeByName(name As String) As Node
            Return FindIn(m_Nodes, name)
        End Function

        Private Shared Function FindIn(nodes As NodeCollection, name As String) As Node
            For Each n In nodes
                If n.Name = name Then Return n
                Dim f = FindIn(n.Nodes, name)
                If f IsNot Nothing Then Return f
            Next
            Return Nothing
        End Function

        Public Shadows Function GetNodeAt(x As Integer, y As Integer) As Node
            Return TryCast(MyBase.GetNodeAt(x, y), Node)
        End Function

        Public Shadows Function GetNodeAt(pt As Point) As Node
            Return GetNodeAt(pt.X, pt.Y)
        End Function

        ''' <summary>The cell drawn under the client point, or Nothing.</summary>
        Public Function GetCellAt(x As Integer, y As Integer) As Cell
            Dim n = GetNodeAt(x, y)
            If n Is Nothing Then Return Nothing
            For Each c In n.Cells
                Dim r = GetCellBounds(c)
                If Not r.IsEmpty AndAlso x >= r.Left AndAlso x < r.Right Then Return c
            Next
            Return Nothing
        End Function

        Friend Function GetCellBounds(cell As Cell) As Rectangle
            Dim n = cell.Parent
            If n Is Nothing OrElse n.TreeView IsNot Me Then Return Rectangle.Empty
            Dim nb = n.Bounds
            If nb.IsEmpty Then Return Rectangle.Empty
            Dim x = nb.X
            Dim sepW = TextRenderer.MeasureText(CellSeparator, NodeFontOf(n), New Size(Integer.MaxValue, Integer.MaxValue), TextFormatFlags.NoPadding).Width
            For Each c In n.Cells
                Dim w = MeasureMarkup(c.Text, NodeFontOf(n))
                If w = 0 Then
                    If c Is cell Then Return Rectangle.Empty
                    Continue For
                End If
                If c Is cell Then Return New Rectangle(x, nb.Y, w, nb.Height)
                x += w + sepW
            Next
            Return Rectangle.Empty
        End Function

        Private Function NodeFontOf(n As Node) As Font
            Return If(n.NodeFont, Font)
        End Function

        ' ---- expansion ----

        ''' <summary>Raises BeforeExpand; returns False when a handler cancelled.</summary>
        Friend Function RaiseBeforeExpand(node As Node) As Boolean
            If m_Initializing Then Return True
            Dim e As New AdvTreeNodeCancelEventArgs(node)
            RaiseEvent BeforeExpand(Me, e)
            Return Not e.Cancel
        End Function

        Protected Overrides Sub OnBeforeExpand(e As TreeViewCancelEventArgs)
            MyBase.OnBeforeExpand(e)
            If m_InNativeDoubleClick Then
                e.Cancel = True
                Return
            End If
            Dim n = TryCast(e.Node, Node)
            If n IsNot Nothing AndAlso n IsNot m_ExpandRaised Then
                If Not RaiseBeforeExpand(n) Then e.Cancel = True
            End If
        End Sub

        Protected Overrides Sub OnBeforeCollapse(e As TreeViewCancelEventArgs)
            MyBase.OnBeforeCollapse(e)
            If m_InNativeDoubleClick Then e.Cancel = True
        End Sub

        Protected Overrides Sub OnBeforeSelect(e As TreeViewCancelEventArgs)
            Dim n = TryCast(e.Node, Node)
            If n IsNot Nothing AndAlso Not n.Selectable Then e.Cancel = True
            MyBase.OnBeforeSelect(e)
        End Sub

        ' ---- mouse: the same path a user's click takes ----

        Protected Overrides Sub WndProc(ByRef m As Message)
            Const WM_LBUTTONDBLCLK As Integer = &H203
            Const WM_CONTEXTMENU As Integer = &H7B
            If m.Msg = WM_CONTEXTMENU Then Return ' menus are shown on right mouse-up (see OnMouseUp)
            If m.Msg = WM_LBUTTONDBLCLK Then
                ' the TreeView toggles the node itself here; the toggle is done in OnMouseDoubleClick instead
                m_InNativeDoubleClick = True
                Try
                    MyBase.WndProc(m)
                Finally
                    m_InNativeDoubleClick = False
                End Try
                Return
            End If
            MyBase.WndProc(m)
        End Sub

        Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
            EndEdit(True)
            Dim n = GetNodeAt(e.X, e.Y)
            m_DownNode = If(e.Clicks < 2, n, Nothing)
            m_DownPoint = e.Location
            m_DragStarted = False
            m_DownWasSelected = n IsNot Nothing AndAlso n Is SelectedNode
            If n IsNot Nothing AndAlso e.Clicks < 2 Then
                If n.Selectable AndAlso (e.Button = MouseButtons.Left OrElse e.Button = MouseButtons.Right) Then SelectedNode = n
                RaiseEvent NodeMouseDown(Me, New TreeNodeMouseEventArgs(n, e.Button, e.Clicks, e.X, e.Y))
                n.RaiseNodeMouseDown(e)
            End If
            MyBase.OnMouseDown(e)
        End Sub

        Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
            MyBase.OnMouseMove(e)
            If e.Button = MouseButtons.Left AndAlso m_DownNode IsNot Nothing AndAlso Not m_DragStarted Then
                Dim ds = SystemInformation.DragSize
                If Math.Abs(e.X - m_DownPoint.X) > ds.Width \ 2 OrElse Math.Abs(e.Y - m_DownPoint.Y) > ds.Height \ 2 Then
                    m_DragStarted = True
                    Dim n = m_DownNode
                    If n.DragDropEnabled Then
                        Dim ce As New AdvTreeNodeCancelEventArgs(n)
                        RaiseEvent BeforeNodeDragStart(Me, ce)
                        If Not ce.Cancel Then RaiseEvent NodeDragStart(n, EventArgs.Empty)
                    End If
                End If
            ElseIf e.Button = MouseButtons.None Then
                UpdateTooltip(e.X, e.Y)
            End If
        End Sub

        Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
            MyBase.OnMouseUp(e)
            Dim n = m_DownNode
            m_DownNode = Nothing
            If m_DragStarted Then Return
            If n Is Nothing OrElse GetNodeAt(e.X, e.Y) IsNot n Then
                If n Is Nothing AndAlso e.Button = MouseButtons.Right AndAlso ContextMenuStrip IsNot Nothing Then ContextMenuStrip.Show(Me, e.Location)
                Return
            End If
            If e.Button = MouseButtons.Right Then
                Dim menu = TryCast(n.ContextMenu, ContextMenuStrip)
                If menu Is Nothing Then menu = ContextMenuStrip
                If menu IsNot Nothing Then menu.Show(Me, e.Location)
                Return
            End If
            If e.Button <> MouseButtons.Left Then Return
            RaiseEvent NodeClick(Me, New TreeNodeMouseEventArgs(n, e.Button, 1, e.X, e.Y))
            n.RaiseNodeClick()
            If m_DownWasSelected AndAlso n.TreeView Is Me Then
                Dim c = GetCellAt(e.X, e.Y)
                If c IsNot Nothing Then BeginCellEdit(c)
            End If
        End Sub

        Protected Overrides Sub OnMouseDoubleClick(e As MouseEventArgs)
            MyBase.OnMouseDoubleClick(e)
            Dim n = GetNodeAt(e.X, e.Y)
            If n Is Nothing Then Return
            If n.Selectable Then SelectedNode = n
            RaiseEvent NodeDoubleClick(Me, New TreeNodeMouseEventArgs(n, e.Button, 2, e.X, e.Y))
            n.RaiseNodeDoubleClick()
            If DoubleClickTogglesNode AndAlso n.TreeView Is Me Then
                If n.IsExpanded Then n.Collapse() Else n.Expand()
            End If
        End Sub

        Protected Overrides Sub OnMouseLeave(e As EventArgs)
            MyBase.OnMouseLeave(e)
            m_Tip.SetToolTip(Me, "")
            m_TipText = ""
        End Sub

        Private Sub UpdateTooltip(x As Integer, y As Integer)
            Dim txt = ""
            Dim c = GetCellAt(x, y)
            If c IsNot Nothing AndAlso Not String.IsNullOrEmpty(c.Tooltip) Then
                txt = c.Tooltip
            Else
                Dim n = GetNodeAt(x, y)
                If n IsNot Nothing Then txt = If(n.Tooltip, "")
            End If
            If txt <> m_TipText Then
                m_TipText = txt
                m_Tip.SetToolTip(Me, txt)
            End If
        End Sub

        Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
            MyBase.OnKeyDown(e)
            If e.KeyCode = Keys.F2 AndAlso SelectedNode IsNot Nothing Then
                Dim c = SelectedNode.Cells.FirstOrDefault(Function(x) x.Editable AndAlso x.Enabled AndAlso x.Text <> "")
                If c IsNot Nothing Then BeginCellEdit(c)
            End If
        End Sub

        ' ---- in-place cell editing ----

        ''' <summary>Starts editing a cell as a click on it does: BeforeCellEdit, then a TextBox over the cell.</summary>
        Private Sub BeginCellEdit(cell As Cell)
            If Not CellEdit Then Return
            Dim n = cell.Parent
            If n Is Nothing OrElse Not n.Editable OrElse Not cell.Editable OrElse Not cell.Enabled Then Return
            Dim e As New CellEditEventArgs(cell)
            RaiseEvent BeforeCellEdit(Me, e)
            If e.Cancel OrElse cell.Parent Is Nothing OrElse cell.Parent.TreeView IsNot Me Then Return
            Dim r = GetCellBounds(cell)
            If r.IsEmpty Then r = cell.Parent.Bounds
            If r.Width < 80 Then r.Width = 80
            m_EditCell = cell
            m_Editor = New TextBox With {.Text = cell.Text, .Bounds = New Rectangle(r.X, r.Y, Math.Max(r.Width, ClientSize.Width - r.X - 2), r.Height), .Font = NodeFontOf(cell.Parent), .Name = "CellEditor"}
            AddHandler m_Editor.KeyDown, AddressOf Editor_KeyDown
            AddHandler m_Editor.LostFocus, AddressOf Editor_LostFocus
            Controls.Add(m_Editor)
            m_Editor.Focus()
            m_Editor.SelectAll()
        End Sub

        Private Sub Editor_KeyDown(sender As Object, e As KeyEventArgs)
            If e.KeyCode = Keys.Enter Then
                e.SuppressKeyPress = True
                EndEdit(True)
            ElseIf e.KeyCode = Keys.Escape Then
                e.SuppressKeyPress = True
                EndEdit(False)
            End If
        End Sub

        Private Sub Editor_LostFocus(sender As Object, e As EventArgs)
            EndEdit(True)
        End Sub

        ''' <summary>Ends an edit in progress; on commit the text goes into the cell, then AfterCellEditComplete.</summary>
        Private Sub EndEdit(commit As Boolean)
            Dim ed = m_Editor
            Dim cell = m_EditCell
            If ed Is Nothing Then Return
            m_Editor = Nothing
            m_EditCell = Nothing
            RemoveHandler ed.LostFocus, AddressOf Editor_LostFocus
            Dim txt = ed.Text
            Controls.Remove(ed)
            ed.Dispose()
            If commit Then
                cell.Text = txt
                RaiseEvent AfterCellEditComplete(Me, New CellEditEventArgs(cell))
            End If
        End Sub

        ' ---- drawing of the markup ----

        Protected Overrides Sub OnDrawNode(e As DrawTreeNodeEventArgs)
            Dim n = TryCast(e.Node, Node)
            If n Is Nothing OrElse e.Bounds.IsEmpty Then
                e.DrawDefault = True
                MyBase.OnDrawNode(e)
                Return
            End If
            Dim selected = (e.State And TreeNodeStates.Selected) <> 0
            Dim back = If(selected, SystemColors.Highlight, BackColor)
            Using b As New SolidBrush(back)
                e.Graphics.FillRectangle(b, e.Bounds)
            End Using
            Dim baseFont = NodeFontOf(n)
            Dim baseColor = If(selected, SystemColors.HighlightText, If(n.ForeColor.IsEmpty, ForeColor, n.ForeColor))
            Dim x = e.Bounds.X
            Dim sepW = TextRenderer.MeasureText(CellSeparator, baseFont, New Size(Integer.MaxValue, Integer.MaxValue), TextFormatFlags.NoPadding).Width
            For Each c In n.Cells
                Dim w = MeasureMarkup(c.Text, baseFont)
                If w = 0 Then Continue For
                For Each run In Markup.Parse(c.Text)
                    Using f As New Font(baseFont, baseFont.Style Or run.Style)
                        Dim col = If(selected OrElse run.Color.IsEmpty, baseColor, run.Color)
                        If Not c.Enabled AndAlso Not selected Then col = SystemColors.GrayText
                        TextRenderer.DrawText(e.Graphics, run.Text, f, New Point(x, e.Bounds.Y + 1), col, TextFormatFlags.NoPadding Or TextFormatFlags.NoPrefix)
                        x += TextRenderer.MeasureText(run.Text, f, New Size(Integer.MaxValue, Integer.MaxValue), TextFormatFlags.NoPadding Or TextFormatFlags.NoPrefix).Width
                    End Using
                Next
                x += sepW
            Next
        End Sub

        Private Function MeasureMarkup(text As String, baseFont As Font) As Integer
            Dim w = 0
            For Each run In Markup.Parse(text)
                Using f As New Font(baseFont, baseFont.Style Or run.Style)
                    w += TextRenderer.MeasureText(run.Text, f, New Size(Integer.MaxValue, Integer.MaxValue), TextFormatFlags.NoPadding Or TextFormatFlags.NoPrefix).Width
                End Using
            Next
            Return w
        End Function

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then m_Tip.Dispose()
            MyBase.Dispose(disposing)
        End Sub
    End Class

    ''' <summary>The text markup of nodes and cells: b, i, u, strike and font color; anything else is literal text.</summary>
    Friend Module Markup

        Friend Class Run
            Public Text As String
            Public Style As FontStyle
            Public Color As Color
        End Class

        ''' <summary>
        ''' The library's text markup also understands further tags, such as line breaks, spans and
        ''' links. In this stub only b, i, u, strike and font with a color attribute are recognised,
        ''' and any other tag, including a font size attribute, stays in the text and is drawn
        ''' literally.
        ''' </summary>
        Private ReadOnly TagRx As New System.Text.RegularExpressions.Regex(
            "^<(/?)(b|i|u|strike|font)(?:\s+color\s*=\s*(?:'([^']*)'|""([^""]*)""|([^\s>]*)))?\s*>",
            System.Text.RegularExpressions.RegexOptions.IgnoreCase)

        Friend Function Parse(text As String) As List(Of Run)
            Dim runs As New List(Of Run)
            If String.IsNullOrEmpty(text) Then Return runs
            Dim counts As New Dictionary(Of String, Integer) From {{"b", 0}, {"i", 0}, {"u", 0}, {"strike", 0}}
            Dim colours As New Stack(Of Color)
            Dim sb As New System.Text.StringBuilder()
            Dim flush = Sub()
                            If sb.Length = 0 Then Return
                            Dim st = FontStyle.Regular
                            If counts("b") > 0 Then st = st Or FontStyle.Bold
                            If counts("i") > 0 Then st = st Or FontStyle.Italic
                            If counts("u") > 0 Then st = st Or FontStyle.Underline
                            If counts("strike") > 0 Then st = st Or FontStyle.Strikeout
                            runs.Add(New Run With {.Text = sb.ToString(), .Style = st, .Color = If(colours.Count > 0, colours.Peek(), Color.Empty)})
                            sb.Clear()
                        End Sub
            Dim i = 0
            While i < text.Length
                Dim ch = text(i)
                If ch = "<"c Then
                    Dim m = TagRx.Match(text.Substring(i))
                    If m.Success Then
                        flush()
                        Dim closing = m.Groups(1).Value = "/"
                        Dim tag = m.Groups(2).Value.ToLowerInvariant()
                        If tag = "font" Then
                            If closing Then
                                If colours.Count > 0 Then colours.Pop()
                            Else
                                Dim v = m.Groups(3).Value & m.Groups(4).Value & m.Groups(5).Value
                                colours.Push(ParseColour(v, If(colours.Count > 0, colours.Peek(), Color.Empty)))
                            End If
                        ElseIf closing Then
                            If counts(tag) > 0 Then counts(tag) -= 1
                        Else
                            counts(tag) += 1
                        End If
                        i += m.Length
                        Continue While
                    End If
                ElseIf ch = "&"c AndAlso i + 1 < text.Length AndAlso text(i + 1) = "&"c Then
                    sb.Append("&"c)
                    i += 2
                    Continue While
                End If
                sb.Append(ch)
                i += 1
            End While
            flush()
            Return runs
        End Function

        Private Function ParseColour(v As String, fallback As Color) As Color
            Try
                v = v.Trim()
                If v.StartsWith("#") Then Return ColorTranslator.FromHtml(v)
                Dim c = Color.FromName(v)
                If c.IsKnownColor Then Return c
            Catch
            End Try
            Return fallback
        End Function

        ''' <summary>The text as shown: markup tags removed, && shown as &.</summary>
        Friend Function Strip(text As String) As String
            Return String.Concat(Parse(text).Select(Function(r) r.Text))
        End Function
    End Module

End Namespace
