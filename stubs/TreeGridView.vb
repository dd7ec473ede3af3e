' Stand-in for the host library's tree grid (ISH.WinForms.TreeGridView): a DataGridView whose
' rows are TreeGridNodes with child nodes. Every node of the tree is a row of the grid; the rows
' of collapsed branches are hidden.
Imports System.ComponentModel

Namespace ISH.WinForms
    Public Class ExpandingEventArgs
        Inherits CancelEventArgs

        Public Sub New(node As TreeGridNode)
            Me.Node = node
        End Sub

        Public ReadOnly Property Node As TreeGridNode
    End Class

    Public Class TreeGridNodeCollection
        Implements IEnumerable

        Private ReadOnly m_Grid As TreeGridView
        Private ReadOnly m_Owner As TreeGridNode
        Private ReadOnly m_Nodes As New List(Of TreeGridNode)

        Friend Sub New(grid As TreeGridView, owner As TreeGridNode)
            m_Grid = grid
            m_Owner = owner
        End Sub

        Default Public ReadOnly Property Item(index As Integer) As TreeGridNode
            Get
                Return m_Nodes(index)
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return m_Nodes.Count
            End Get
        End Property

        Private ReadOnly Property Grid As TreeGridView
            Get
                Return If(m_Owner Is Nothing, m_Grid, m_Owner.Grid)
            End Get
        End Property

        Public Function Add(node As TreeGridNode) As TreeGridNode
            Dim index = If(m_Owner Is Nothing, m_Grid.Rows.Count, m_Owner.LastRowIndex() + 1)
            m_Nodes.Add(node)
            node.Parent = m_Owner
            If Grid IsNot Nothing Then Grid.InsertNode(index, node)
            Return node
        End Function

        Public Sub Remove(node As TreeGridNode)
            If Not m_Nodes.Remove(node) Then Return
            node.Grid?.RemoveNode(node)
            node.Parent = Nothing
        End Sub

        Public Sub Clear()
            For Each node In m_Nodes.ToList()
                Remove(node)
            Next
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return m_Nodes.ToList().GetEnumerator()
        End Function
    End Class

    Public Class TreeGridNode
        Inherits DataGridViewRow

        Private m_Height As Integer = -1

        Public Sub New()
            Nodes = New TreeGridNodeCollection(Nothing, Me)
        End Sub

        Public ReadOnly Property Nodes As TreeGridNodeCollection
        Public Property Parent As TreeGridNode
        Public Property ImageIndex As Integer = -1
        Public Property IsExpanded As Boolean
        Friend Property AttachedGrid As TreeGridView

        Friend ReadOnly Property Grid As TreeGridView
            Get
                Return If(Parent Is Nothing, AttachedGrid, Parent.Grid)
            End Get
        End Property

        Public ReadOnly Property HasChildren As Boolean
            Get
                Return Nodes.Count > 0
            End Get
        End Property

        Public ReadOnly Property Level As Integer
            Get
                Return If(Parent Is Nothing, 0, Parent.Level + 1)
            End Get
        End Property

        Public ReadOnly Property ImageList As ImageList
            Get
                Return Grid?.ImageList
            End Get
        End Property

        ''' <summary>A height of 0 keeps the row out of sight.</summary>
        Public Shadows Property Height As Integer
            Get
                Return If(m_Height = 0, 0, MyBase.Height)
            End Get
            Set(value As Integer)
                m_Height = value
                If value >= MinimumHeight Then MyBase.Height = value
            End Set
        End Property

        Friend ReadOnly Property Shown As Boolean
            Get
                Return m_Height <> 0 AndAlso (Parent Is Nothing OrElse (Parent.IsExpanded AndAlso Parent.Shown))
            End Get
        End Property

        Public Sub Remove()
            If Parent IsNot Nothing Then
                Parent.Nodes.Remove(Me)
            Else
                Grid?.Nodes.Remove(Me)
            End If
        End Sub

        Public Function Expand() As Boolean
            Return Grid IsNot Nothing AndAlso Grid.ExpandNode(Me)
        End Function

        ''' <summary>
        ''' Collapse raises no event here, so no handler can see or cancel it. The library's tree
        ''' grid raises NodeCollapsing before a node closes and NodeCollapsed after.
        ''' </summary>
        Public Sub Collapse()
            IsExpanded = False
            Grid?.UpdateVisibility(Me)
        End Sub

        ''' <summary>The grid row of this node's last descendant, or its own.</summary>
        Friend Function LastRowIndex() As Integer
            For i = Nodes.Count - 1 To 0 Step -1
                If Nodes(i).Index >= 0 Then Return Nodes(i).LastRowIndex()
            Next
            Return Index
        End Function
    End Class

    ''' <summary>Draws the node's indent, its expand glyph, its image and its text.</summary>
    Public Class TreeGridCell
        Inherits DataGridViewTextBoxCell

        ''' <summary>The text's size widened by the indent, the glyph and the image.</summary>
        Protected Overrides Function GetPreferredSize(graphics As Graphics, cellStyle As DataGridViewCellStyle, rowIndex As Integer, constraintSize As Size) As Size
            Dim size = MyBase.GetPreferredSize(graphics, cellStyle, rowIndex, constraintSize)
            Dim node = TryCast(OwningRow, TreeGridNode)
            Dim grid = TryCast(DataGridView, TreeGridView)
            If node Is Nothing OrElse grid Is Nothing Then Return size
            Dim imageWidth = If(grid.ImageList Is Nothing, 0, grid.ImageList.ImageSize.Width + 2)
            Return New Size(size.Width + (node.Level + 1) * grid.glypthWidth + imageWidth, size.Height)
        End Function

        Protected Overrides Sub Paint(graphics As Graphics, clipBounds As Rectangle, cellBounds As Rectangle, rowIndex As Integer,
                                      cellState As DataGridViewElementStates, value As Object, formattedValue As Object, errorText As String,
                                      cellStyle As DataGridViewCellStyle, advancedBorderStyle As DataGridViewAdvancedBorderStyle,
                                      paintParts As DataGridViewPaintParts)
            Dim node = TryCast(OwningRow, TreeGridNode)
            Dim grid = TryCast(DataGridView, TreeGridView)
            If node Is Nothing OrElse grid Is Nothing Then
                MyBase.Paint(graphics, clipBounds, cellBounds, rowIndex, cellState, value, formattedValue, errorText, cellStyle, advancedBorderStyle, paintParts)
                Return
            End If
            MyBase.Paint(graphics, clipBounds, cellBounds, rowIndex, cellState, Nothing, Nothing, errorText, cellStyle, advancedBorderStyle, paintParts)
            Dim x = cellBounds.X + node.Level * grid.glypthWidth
            Dim middle = cellBounds.Y + cellBounds.Height \ 2
            If node.HasChildren Then
                Dim box As New Rectangle(x + (grid.glypthWidth - 9) \ 2, middle - 4, 8, 8)
                graphics.FillRectangle(Brushes.White, box)
                graphics.DrawRectangle(Pens.Gray, box)
                graphics.DrawLine(Pens.Black, box.Left + 2, middle, box.Right - 2, middle)
                If Not node.IsExpanded Then graphics.DrawLine(Pens.Black, box.Left + 4, box.Top + 2, box.Left + 4, box.Bottom - 2)
            End If
            x += grid.glypthWidth
            If grid.ImageList IsNot Nothing AndAlso node.ImageIndex >= 0 AndAlso node.ImageIndex < grid.ImageList.Images.Count Then
                graphics.DrawImage(grid.ImageList.Images(node.ImageIndex), x, middle - grid.ImageList.ImageSize.Height \ 2)
                x += grid.ImageList.ImageSize.Width + 2
            End If
            Dim selected = (cellState And DataGridViewElementStates.Selected) <> 0
            TextRenderer.DrawText(graphics, CStr(formattedValue), cellStyle.Font, New Rectangle(x, cellBounds.Y, cellBounds.Right - x, cellBounds.Height),
                                  If(selected, cellStyle.SelectionForeColor, cellStyle.ForeColor), TextFormatFlags.VerticalCenter Or TextFormatFlags.Left Or TextFormatFlags.EndEllipsis)
        End Sub
    End Class

    Public Class TreeGridColumn
        Inherits DataGridViewTextBoxColumn

        Public Sub New()
            CellTemplate = New TreeGridCell()
        End Sub

        Public Property DefaultNodeImage As Image
    End Class

    Public Class TreeGridView
        Inherits DataGridView

        Public Event NodeExpanding As EventHandler(Of ExpandingEventArgs)

        Public Sub New()
            Nodes = New TreeGridNodeCollection(Me, Nothing)
            AllowUserToAddRows = False
        End Sub

        Public ReadOnly Property Nodes As TreeGridNodeCollection
        Public Property ImageList As ImageList
        Public Property glypthWidth As Integer = 15

        Public Function GetNodeForRow(index As Integer) As TreeGridNode
            Return TryCast(Rows(index), TreeGridNode)
        End Function

        Friend Sub InsertNode(index As Integer, node As TreeGridNode)
            If node.Parent Is Nothing Then node.AttachedGrid = Me
            If node.Cells.Count = 0 Then node.CreateCells(Me)
            Rows.Insert(index, node)
            node.Visible = node.Shown
            For Each child As TreeGridNode In node.Nodes
                InsertNode(node.LastRowIndex() + 1, child)
            Next
        End Sub

        Friend Sub RemoveNode(node As TreeGridNode)
            For Each child As TreeGridNode In node.Nodes
                RemoveNode(child)
            Next
            If node.Index >= 0 Then Rows.Remove(node)
            node.AttachedGrid = Nothing
        End Sub

        ''' <summary>NodeExpanding comes first; a cancel keeps the node collapsed.</summary>
        Friend Function ExpandNode(node As TreeGridNode) As Boolean
            ' Only NodeExpanding is raised here. The library's tree grid also raises NodeExpanded
            ' once the node has opened, and no handler of this stub gets that second event.
            Dim e As New ExpandingEventArgs(node)
            RaiseEvent NodeExpanding(Me, e)
            If e.Cancel Then Return False
            node.IsExpanded = True
            UpdateVisibility(node)
            Return True
        End Function

        ''' <summary>
        ''' Columns that size to their displayed cells follow the rows shown. They are measured here,
        ''' over the visible rows, because Mono's own sizing, which also runs on every layout, counts
        ''' hidden rows against the rows shown.
        ''' </summary>
        Friend Sub ResizeColumns()
            For Each column As DataGridViewColumn In Columns
                If column.InheritedAutoSizeMode = DataGridViewAutoSizeColumnMode.DisplayedCells Then column.Width = Math.Max(column.MinimumWidth,
                    Rows.Cast(Of DataGridViewRow)().Where(Function(r) r.Visible).Select(Function(r) r.Cells(column.Index).PreferredSize.Width).DefaultIfEmpty().Max())
            Next
        End Sub

        Friend Sub UpdateVisibility(node As TreeGridNode)
            If node.Index >= 0 Then node.Visible = node.Shown
            For Each child As TreeGridNode In node.Nodes
                UpdateVisibility(child)
            Next
            Invalidate()
        End Sub

        Protected Overrides Sub OnLayout(e As LayoutEventArgs)
            MyBase.OnLayout(e)
            ResizeColumns()
        End Sub

        Private Sub Toggle(node As TreeGridNode)
            If node.IsExpanded Then
                node.Collapse()
            ElseIf node.HasChildren Then
                node.Expand()
            End If
            ResizeColumns()
        End Sub

        Protected Overrides Sub OnCellMouseDown(e As DataGridViewCellMouseEventArgs)
            If e.RowIndex >= 0 AndAlso e.ColumnIndex >= 0 AndAlso TypeOf Columns(e.ColumnIndex) Is TreeGridColumn Then
                Dim node = GetNodeForRow(e.RowIndex)
                If node IsNot Nothing AndAlso e.X >= node.Level * glypthWidth AndAlso e.X < (node.Level + 1) * glypthWidth Then Toggle(node)
            End If
            MyBase.OnCellMouseDown(e)
        End Sub

        Protected Overrides Sub OnCellMouseDoubleClick(e As DataGridViewCellMouseEventArgs)
            If e.RowIndex >= 0 AndAlso GetNodeForRow(e.RowIndex) IsNot Nothing Then Toggle(GetNodeForRow(e.RowIndex))
            MyBase.OnCellMouseDoubleClick(e)
        End Sub
    End Class
End Namespace
