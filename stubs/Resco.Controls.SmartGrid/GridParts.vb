' Stand-in for the row, column, style and cell types of Resco.Controls.SmartGrid (Resco SmartGrid for .NET CF).
Imports System.Collections.ObjectModel

Namespace Resco.Controls.SmartGrid

    Public Enum Alignment
        TopLeft = 0
        Center = 1
    End Enum

    ''' <summary>Cell look. Empty colours and a missing font fall back to the grid's own.</summary>
    Public Class Style
        Public Property Name As String = ""
        Public Property Font As Font
        Public Property BackColor As Color = Color.Empty
        Public Property ForeColor As Color = Color.Empty
        Public Property TextAlignment As Alignment = Alignment.TopLeft
    End Class

    Public Class Column
        Public Property Name As String = ""
        Public Property HeaderText As String = ""
        Public Property Width As Integer = 50
        Public Property GridLine As Boolean = True
        ''' <summary>CustomizeCell is raised only for the cells of these columns.</summary>
        Public Property CustomizeCells As Boolean
    End Class

    ''' <summary>Cell values by column index; an unset cell reads back as "". Height 0 hides the row.</summary>
    Public Class Row
        Private ReadOnly _cells As New List(Of Object)
        Private _height As Integer = -1
        Friend Grid As SmartGrid

        Public Sub New(ByVal cellCount As Integer)
            _cells.Capacity = Math.Max(cellCount, 1)
        End Sub

        Default Public Property Item(ByVal index As Integer) As Object
            Get
                If index < _cells.Count AndAlso _cells(index) IsNot Nothing Then Return _cells(index)
                Return ""
            End Get
            Set(ByVal value As Object)
                While _cells.Count <= index
                    _cells.Add(Nothing)
                End While
                _cells(index) = value
                If Grid IsNot Nothing Then Grid.Invalidate()
            End Set
        End Property

        ''' <summary>The grid's RowHeight until set.</summary>
        Public Property Height As Integer
            Get
                If _height >= 0 Then Return _height
                If Grid IsNot Nothing Then Return Grid.RowHeight
                Return 0
            End Get
            Set(ByVal value As Integer)
                _height = value
                If Grid IsNot Nothing Then Grid.Invalidate()
            End Set
        End Property
    End Class

    Public Class RowCollection
        Inherits Collection(Of Row)
        Private ReadOnly _grid As SmartGrid

        Friend Sub New(ByVal grid As SmartGrid)
            _grid = grid
        End Sub

        Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As Row)
            item.Grid = _grid
            MyBase.InsertItem(index, item)
            _grid.RowsChanged()
        End Sub

        Protected Overrides Sub SetItem(ByVal index As Integer, ByVal item As Row)
            item.Grid = _grid
            MyBase.SetItem(index, item)
            _grid.RowsChanged()
        End Sub

        Protected Overrides Sub RemoveItem(ByVal index As Integer)
            MyBase.RemoveItem(index)
            _grid.RowsChanged()
        End Sub

        Protected Overrides Sub ClearItems()
            MyBase.ClearItems()
            _grid.RowsChanged()
        End Sub
    End Class

    ''' <summary>One cell as the grid paints it (CustomizeCell), or as tapped (SelectedCell, GetCellAtPoint).</summary>
    Public Class Cell
        Private _text As String

        Friend Sub New(ByVal row As Row, ByVal rowIndex As Integer, ByVal columnIndex As Integer, ByVal data As Object, ByVal height As Integer, ByVal header As Boolean)
            Me.Row = row
            Me.RowIndex = rowIndex
            Me.ColumnIndex = columnIndex
            Me.Data = data
            Me.Height = height
            Me.Header = header
        End Sub

        Public ReadOnly Property Row As Row
        Public ReadOnly Property RowIndex As Integer
        Public ReadOnly Property ColumnIndex As Integer
        Public ReadOnly Property Data As Object
        Public ReadOnly Property Height As Integer
        Public ReadOnly Property Header As Boolean
        Public Property Style As New Style
        Public Property Image As Image

        ''' <summary>The text drawn; the value's text until a handler changes it.</summary>
        Public Property Text As String
            Get
                If _text Is Nothing Then Return If(Data Is Nothing, "", Data.ToString)
                Return _text
            End Get
            Set(ByVal value As String)
                _text = value
            End Set
        End Property
    End Class

    Public Class CustomizeCellEventArgs
        Inherits EventArgs

        Public Sub New(ByVal cell As Cell)
            Me.Cell = cell
        End Sub

        Public ReadOnly Property Cell As Cell
    End Class

End Namespace
