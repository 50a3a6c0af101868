' Stand-in for the commercial grid control used by the terminal: its columns and rows.
Namespace C1.Win.C1FlexGrid

    Public Class Column
        Friend ReadOnly Grid As C1FlexGrid
        Friend Caption As String
        Friend DataType As Type = GetType(Object)
        Private mWidth As Integer = 60
        Private mVisible As Boolean = True
        Private mStyleFixed As CellStyle

        Friend Sub New(ByVal grid As C1FlexGrid)
            Me.Grid = grid
        End Sub

        Public Property Name As String = ""
        Public ReadOnly Property Index As Integer
            Get
                Return Grid.Cols.IndexOf(Me)
            End Get
        End Property

        Public Property Visible As Boolean
            Get
                Return mVisible
            End Get
            Set(ByVal value As Boolean)
                mVisible = value
                Grid.Invalidate()
            End Set
        End Property

        Public Property Width As Integer
            Get
                Return mWidth
            End Get
            Set(ByVal value As Integer)
                mWidth = value
                Grid.Invalidate()
            End Set
        End Property

        Public Property TextAlign As TextAlignEnum

        ''' <summary>Style of the column's cells, under each cell's own style.</summary>
        Public ReadOnly Property Style As New CellStyle("")

        ''' <summary>Style of the column's header cell (Nothing: the grid's header colours).</summary>
        Public Property StyleFixed As CellStyle
            Get
                Return mStyleFixed
            End Get
            Set(ByVal value As CellStyle)
                mStyleFixed = value
                Grid.Invalidate()
            End Set
        End Property

        ''' <summary>Shown over StyleFixed in the header cell.</summary>
        Public ReadOnly Property StyleFixedDisplay As New CellStyle("")
    End Class

    ''' <summary>
    ''' The columns. ColumnInfo, their string form, is one column per entry, entries separated by
    ''' ";": Name,Caption,DataType,Width,Visible (DataType "Boolean" or empty; empty Width and
    ''' Visible keep 60 and True).
    ''' </summary>
    Public Class ColumnCollection
        Private ReadOnly mGrid As C1FlexGrid
        Private ReadOnly mCols As New List(Of Column)

        Friend Sub New(ByVal grid As C1FlexGrid)
            mGrid = grid
        End Sub

        Friend Sub Load(ByVal info As String)
            mCols.Clear()
            For Each entry As String In If(info, "").Split(";"c)
                If entry.Trim = "" Then Continue For
                Dim parts() As String = (entry & ",,,,").Split(","c)
                Dim c As New Column(mGrid)
                c.Name = parts(0).Trim
                c.Caption = parts(1).Trim
                If parts(2).Trim = "Boolean" Then c.DataType = GetType(Boolean)
                If parts(3).Trim <> "" Then c.Width = CInt(parts(3))
                If parts(4).Trim <> "" Then c.Visible = CBool(parts(4))
                mCols.Add(c)
            Next
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return mCols.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As Column
            Get
                Return mCols(index)
            End Get
        End Property

        ''' <summary>The column of that name (ignoring case), or Nothing.</summary>
        Default Public ReadOnly Property Item(ByVal name As String) As Column
            Get
                Return mCols.Find(Function(c) String.Equals(c.Name, name, StringComparison.OrdinalIgnoreCase))
            End Get
        End Property

        Friend Function IndexOf(ByVal col As Column) As Integer
            Return mCols.IndexOf(col)
        End Function

        ''' <summary>Index of a column given by number or by name; an unknown name throws.</summary>
        Friend Function IndexOf(ByVal col As Object) As Integer
            If TypeOf col Is String Then
                Dim c As Column = Item(CStr(col))
                If c Is Nothing Then Throw New ArgumentException("No column named " & CStr(col))
                Return c.Index
            End If
            Return CInt(col)
        End Function
    End Class

    ''' <summary>One row: values (Nothing when unset), own cell styles and images by column.</summary>
    Public Class Row
        Private ReadOnly mGrid As C1FlexGrid
        Private ReadOnly mValues As New Dictionary(Of Integer, Object)
        Private ReadOnly mStyles As New Dictionary(Of Integer, CellStyle)
        Private ReadOnly mImages As New Dictionary(Of Integer, Image)

        Friend Sub New(ByVal grid As C1FlexGrid)
            mGrid = grid
        End Sub

        ''' <summary>The value in a column given by index or by name.</summary>
        Default Public Property Item(ByVal col As Object) As Object
            Get
                Dim value As Object = Nothing
                mValues.TryGetValue(mGrid.Cols.IndexOf(col), value)
                Return value
            End Get
            Set(ByVal value As Object)
                Dim c As Integer = mGrid.Cols.IndexOf(col)
                If mGrid.Cols(c).DataType Is GetType(Boolean) AndAlso value IsNot Nothing Then
                    Try
                        value = CBool(value)
                    Catch ex As InvalidCastException
                        value = False
                    End Try
                End If
                mValues(c) = value
                mGrid.Invalidate()
            End Set
        End Property

        Friend Function GetStyle(ByVal col As Integer) As CellStyle
            Dim st As CellStyle = Nothing
            mStyles.TryGetValue(col, st)
            Return st
        End Function

        Friend Sub SetStyle(ByVal col As Integer, ByVal st As CellStyle)
            If st Is Nothing Then mStyles.Remove(col) Else mStyles(col) = st
        End Sub

        Friend Function GetImage(ByVal col As Integer) As Image
            Dim img As Image = Nothing
            mImages.TryGetValue(col, img)
            Return img
        End Function

        Friend Sub SetImage(ByVal col As Integer, ByVal img As Image)
            If img Is Nothing Then mImages.Remove(col) Else mImages(col) = img
        End Sub
    End Class

    ''' <summary>The rows; row 0 is the fixed header row.</summary>
    Public Class RowCollection
        Private ReadOnly mGrid As C1FlexGrid
        Private ReadOnly mRows As New List(Of Row)

        Friend Sub New(ByVal grid As C1FlexGrid)
            mGrid = grid
            mRows.Add(New Row(grid))
        End Sub

        ''' <summary>Growing adds empty rows at the end, shrinking drops the last ones.</summary>
        Public Property Count As Integer
            Get
                Return mRows.Count
            End Get
            Set(ByVal value As Integer)
                While mRows.Count < value
                    mRows.Add(New Row(mGrid))
                End While
                If mRows.Count > value Then mRows.RemoveRange(value, mRows.Count - value)
                mGrid.RowsChanged()
            End Set
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As Row
            Get
                Return mRows(index)
            End Get
        End Property
    End Class

End Namespace
