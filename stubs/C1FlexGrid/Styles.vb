' Stand-in for the commercial grid control used by the terminal: cell styles, their collection,
' cell ranges, edit event arguments and the enums the terminal uses.
Namespace C1.Win.C1FlexGrid

    Public Enum AllowDraggingEnum
        None = 0
    End Enum

    Public Enum AllowSortingEnum
        None = 0
    End Enum

    Public Enum HighLightEnum
        Never = 0
        WithFocus = 1
    End Enum

    Public Enum SelectionModeEnum
        Cell = 0
        RowRange = 1
    End Enum

    ''' <summary>0 (unnamed) is the default: text left, numbers right, vertically centred.</summary>
    Public Enum TextAlignEnum
        CenterCenter = 4
    End Enum

    ''' <summary>0 (unnamed) is the default flat border.</summary>
    Public Enum BorderStyleEnum
        Raised = 1
    End Enum

    Public Enum CellStyleEnum
        Normal = 0
    End Enum

    Public Class CellBorder
        Public Property Color As Color = Color.Empty
        Public Property Style As BorderStyleEnum
    End Class

    ''' <summary>
    ''' Colours, font and alignment of cells. Empty colours, a Nothing font and alignment 0 are
    ''' unset and leave the value of the style beneath.
    ''' </summary>
    Public Class CellStyle
        Public Property Name As String
        Public Property BackColor As Color = Color.Empty
        Public Property ForeColor As Color = Color.Empty
        Public Property Font As Font
        Public Property TextAlign As TextAlignEnum
        Public ReadOnly Property Border As New CellBorder

        Public Sub New(ByVal name As String)
            Me.Name = name
        End Sub

        ''' <summary>Copies the set values of this style over the given one.</summary>
        Friend Sub ApplyTo(ByVal target As CellStyle)
            If Not BackColor.IsEmpty Then target.BackColor = BackColor
            If Not ForeColor.IsEmpty Then target.ForeColor = ForeColor
            If Font IsNot Nothing Then target.Font = Font
            If TextAlign <> 0 Then target.TextAlign = TextAlign
            If Not Border.Color.IsEmpty Then target.Border.Color = Border.Color
            If Border.Style <> 0 Then target.Border.Style = Border.Style
        End Sub
    End Class

    ''' <summary>
    ''' The grid's named styles. The string form is one style per entry, entries separated by "|":
    ''' Name:BackColor,ForeColor (colours as names or #RRGGBB, either may be empty). Index 0 is Normal.
    ''' </summary>
    Public Class CellStyleCollection
        Private ReadOnly mStyles As New List(Of CellStyle)

        Public Sub New(ByVal definition As String)
            Add("Normal")
            For Each entry As String In If(definition, "").Split("|"c)
                If entry.Trim = "" Then Continue For
                Dim parts() As String = entry.Split(":"c)
                Dim st As CellStyle = Add(parts(0).Trim)
                If parts.Length > 1 Then
                    Dim colours() As String = parts(1).Split(","c)
                    If colours(0).Trim <> "" Then st.BackColor = ColorTranslator.FromHtml(colours(0).Trim)
                    If colours.Length > 1 AndAlso colours(1).Trim <> "" Then st.ForeColor = ColorTranslator.FromHtml(colours(1).Trim)
                End If
            Next
        End Sub

        ''' <summary>Returns the style of that name, adding it when there is none.</summary>
        Public Function Add(ByVal name As String) As CellStyle
            Dim st As CellStyle = Item(name)
            If st Is Nothing Then
                st = New CellStyle(name)
                mStyles.Add(st)
            End If
            Return st
        End Function

        ''' <summary>The style of that name (ignoring case), or Nothing.</summary>
        Default Public ReadOnly Property Item(ByVal name As String) As CellStyle
            Get
                Return mStyles.Find(Function(s) String.Equals(s.Name, name, StringComparison.OrdinalIgnoreCase))
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As CellStyle
            Get
                Return mStyles(index)
            End Get
        End Property
    End Class

    ''' <summary>One cell of a grid; its Style is Nothing while the cell has none of its own.</summary>
    Public Class CellRange
        Private ReadOnly mGrid As C1FlexGrid
        Private ReadOnly mRow As Integer
        Private ReadOnly mCol As Integer

        Friend Sub New(ByVal grid As C1FlexGrid, ByVal row As Integer, ByVal col As Integer)
            mGrid = grid
            mRow = row
            mCol = col
        End Sub

        Public Property Style As CellStyle
            Get
                Return mGrid.Rows(mRow).GetStyle(mCol)
            End Get
            Set(ByVal value As CellStyle)
                mGrid.SetCellStyle(mRow, mCol, value)
            End Set
        End Property
    End Class

    Public Class RowColEventArgs
        Inherits EventArgs

        Public ReadOnly Property Row As Integer
        Public ReadOnly Property Col As Integer
        Public Property Cancel As Boolean

        Public Sub New(ByVal row As Integer, ByVal col As Integer)
            Me.Row = row
            Me.Col = col
        End Sub
    End Class

End Namespace
