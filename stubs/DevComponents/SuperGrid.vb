' Part of the small working replacement of DevComponents DotNetBar (outside code, not served here):
' it stands in for DevComponents.DotNetBar.SuperGrid (SuperGridControl, GridColumn, GridRow),
' built on a WinForms DataGridView.

Namespace DevComponents.DotNetBar.SuperGrid

    Public Enum RelativeSelection
        None
        NextCell
    End Enum

    Public Enum SelectionGranularity
        Cell
        Row
    End Enum

    Public Enum ColumnAutoSizeMode
        NotSet
        Fill
    End Enum

    ' Editor types: named only through GetType(...).
    Public Class GridComboTreeEditControl
    End Class

    ''' <summary>
    ''' Both editor classes are empty in this stub, while in DotNetBar they are working cell editor
    ''' controls; nothing in this stub ever creates either one.
    ''' </summary>
    Public Class GridComboBoxExEditControl
    End Class

    Public Class FilterColors
        Public Property SysFunction As Color
    End Class

    ''' <summary>A grid with one row per GridRow, a checkbox per row (column 0 of the DataGridView) and whole-row selection.</summary>
    Public Class SuperGridControl
        Inherits UserControl

        Friend ReadOnly Grid As New DataGridView With {
            .Dock = DockStyle.Fill, .AllowUserToAddRows = False, .AllowUserToDeleteRows = False,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .MultiSelect = True,
            .RowHeadersVisible = False, .Name = "Grid", .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None}

        Public Sub New()
            Dim check As New DataGridViewCheckBoxColumn With {.Name = "Checked", .HeaderText = "", .Width = 24, .Visible = False}
            Grid.Columns.Add(check)
            Controls.Add(Grid)
            _PrimaryGrid = New GridPanel(Me)
            AddHandler Grid.CurrentCellDirtyStateChanged, Sub(s, e)
                                                               If Grid.IsCurrentCellDirty Then Grid.CommitEdit(DataGridViewDataErrorContexts.Commit)
                                                           End Sub
        End Sub

        Public ReadOnly Property PrimaryGrid As GridPanel
        Public ReadOnly Property FilterExprColors As New FilterColors()
        ''' <summary>
        ''' The key is kept as given and never read, so no license check happens in this stub.
        ''' </summary>
        Public Property LicenseKey As String = ""
    End Class

    Public Class GridPanel
        Private ReadOnly m_Owner As SuperGridControl
        Private m_CheckBoxes As Boolean
        Private m_ShowRowHeaders As Boolean

        Friend Sub New(owner As SuperGridControl)
            m_Owner = owner
            _Columns = New GridColumnCollection(owner)
            _Rows = New GridRowCollection(owner)
        End Sub

        Public ReadOnly Property Columns As GridColumnCollection
        Public ReadOnly Property Rows As GridRowCollection

        Public Property CheckBoxes As Boolean
            Get
                Return m_CheckBoxes
            End Get
            Set(value As Boolean)
                m_CheckBoxes = value
                m_Owner.Grid.Columns(0).Visible = value
            End Set
        End Property

        Public Property ShowRowHeaders As Boolean
            Get
                Return m_ShowRowHeaders
            End Get
            Set(value As Boolean)
                m_ShowRowHeaders = value
                m_Owner.Grid.RowHeadersVisible = value
            End Set
        End Property

        Public Property SelectionGranularity As SelectionGranularity
            Get
                Return If(m_Owner.Grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect, SelectionGranularity.Row, SelectionGranularity.Cell)
            End Get
            Set(value As SelectionGranularity)
                m_Owner.Grid.SelectionMode = If(value = SelectionGranularity.Cell, DataGridViewSelectionMode.CellSelect, DataGridViewSelectionMode.FullRowSelect)
            End Set
        End Property

        Public Property InitialSelection As RelativeSelection
        ''' <summary>
        ''' Only stored here: rows are never drawn in alternating styles, unlike SuperGrid with this
        ''' flag set.
        ''' </summary>
        Public Property UseAlternateRowStyle As Boolean
    End Class

    Public Class GridColumnCollection
        Inherits System.Collections.ObjectModel.Collection(Of GridColumn)
        Private ReadOnly m_Owner As SuperGridControl
        Friend Sub New(owner As SuperGridControl)
            m_Owner = owner
        End Sub
        Protected Overrides Sub InsertItem(index As Integer, item As GridColumn)
            MyBase.InsertItem(index, item)
            m_Owner.Grid.Columns.Insert(index + 1, item.View)
        End Sub
    End Class

    Public Class GridRowCollection
        Inherits System.Collections.ObjectModel.Collection(Of GridRow)
        Private ReadOnly m_Owner As SuperGridControl
        Friend Sub New(owner As SuperGridControl)
            m_Owner = owner
        End Sub
        Protected Overrides Sub InsertItem(index As Integer, item As GridRow)
            MyBase.InsertItem(index, item)
            Dim values As New List(Of Object) From {item.m_Checked}
            values.AddRange(item.m_Values)
            Dim g = m_Owner.Grid
            While values.Count > g.Columns.Count
                g.Columns.Add(New DataGridViewTextBoxColumn())
            End While
            g.Rows.Insert(index, values.ToArray())
            item.m_View = g.Rows(index)
            g.ClearSelection()
        End Sub
        Protected Overrides Sub RemoveItem(index As Integer)
            Dim item = Me(index)
            MyBase.RemoveItem(index)
            m_Owner.Grid.Rows.RemoveAt(index)
            item.m_View = Nothing
        End Sub
        Protected Overrides Sub ClearItems()
            For Each r In Me
                r.m_View = Nothing
            Next
            MyBase.ClearItems()
            m_Owner.Grid.Rows.Clear()
        End Sub
    End Class

    ''' <summary>A column; Name is also its header text.</summary>
    Public Class GridColumn
        Friend ReadOnly View As New DataGridViewTextBoxColumn With {.SortMode = DataGridViewColumnSortMode.NotSortable}
        Private m_AllowEdit As Boolean = True
        Private m_ReadOnly As Boolean

        Public Property Name As String
            Get
                Return View.HeaderText
            End Get
            Set(value As String)
                View.HeaderText = value
                View.Name = value
            End Set
        End Property

        Public Property Width As Integer
            Get
                Return View.Width
            End Get
            Set(value As Integer)
                View.Width = value
            End Set
        End Property

        Public Property AutoSizeMode As ColumnAutoSizeMode
            Get
                Return If(View.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill, ColumnAutoSizeMode.Fill, ColumnAutoSizeMode.NotSet)
            End Get
            Set(value As ColumnAutoSizeMode)
                View.AutoSizeMode = If(value = ColumnAutoSizeMode.Fill, DataGridViewAutoSizeColumnMode.Fill, DataGridViewAutoSizeColumnMode.NotSet)
            End Set
        End Property

        Public Property AllowEdit As Boolean
            Get
                Return m_AllowEdit
            End Get
            Set(value As Boolean)
                m_AllowEdit = value
                View.ReadOnly = m_ReadOnly OrElse Not m_AllowEdit
            End Set
        End Property

        Public Property [ReadOnly] As Boolean
            Get
                Return m_ReadOnly
            End Get
            Set(value As Boolean)
                m_ReadOnly = value
                View.ReadOnly = m_ReadOnly OrElse Not m_AllowEdit
            End Set
        End Property

        ''' <summary>
        ''' Only stored in this stub: every column edits through a plain text box cell whatever type
        ''' is set, whereas SuperGrid uses the given type as the cell editor.
        ''' </summary>
        Public Property EditorType As Type
    End Class

    ''' <summary>A cell of a row; Value is shown in the grid as soon as it is written.</summary>
    Public Class GridCell
        Private ReadOnly m_Row As GridRow
        Private ReadOnly m_Index As Integer
        Friend Sub New(row As GridRow, index As Integer)
            m_Row = row
            m_Index = index
        End Sub
        Public Property Value As Object
            Get
                If m_Row.m_View IsNot Nothing Then Return m_Row.m_View.Cells(m_Index + 1).Value
                Return m_Row.m_Values(m_Index)
            End Get
            Set(value As Object)
                m_Row.m_Values(m_Index) = value
                If m_Row.m_View IsNot Nothing Then m_Row.m_View.Cells(m_Index + 1).Value = value
            End Set
        End Property
    End Class

    ''' <summary>A row built from its cell values.</summary>
    Public Class GridRow
        Friend ReadOnly m_Values As List(Of Object)
        Friend m_View As DataGridViewRow
        Friend m_Checked As Boolean

        Public Sub New(ParamArray values() As Object)
            m_Values = New List(Of Object)(If(values, New Object() {}))
        End Sub

        Public Property Tag As Object

        Public Property Checked As Boolean
            Get
                If m_View IsNot Nothing Then Return CBool(If(m_View.Cells(0).Value, False))
                Return m_Checked
            End Get
            Set(value As Boolean)
                m_Checked = value
                If m_View IsNot Nothing Then m_View.Cells(0).Value = value
            End Set
        End Property

        Public Property IsSelected As Boolean
            Get
                Return m_View IsNot Nothing AndAlso m_View.Selected
            End Get
            Set(value As Boolean)
                If m_View IsNot Nothing Then m_View.Selected = value
            End Set
        End Property

        Public ReadOnly Property Cells(index As Integer) As GridCell
            Get
                If index < 0 OrElse index >= m_Values.Count Then Throw New ArgumentOutOfRangeException(NameOf(index))
                Return New GridCell(Me, index)
            End Get
        End Property
    End Class

End Namespace
