' Stand-in for the commercial grid control used by the terminal: a plain grid with a fixed header
' row and a fixed first column, cell styles and images, check boxes in Boolean columns, and
' editing in a text box or drop-down list between the BeforeEdit and AfterEdit events.
Imports System.ComponentModel

Namespace C1.Win.C1FlexGrid

    Public Class C1FlexGrid
        Inherits Control
        Implements ISupportInitialize

        ''' <summary>Raised before a cell is edited or toggled; setting Cancel stops it.</summary>
        Public Event BeforeEdit(ByVal sender As Object, ByVal e As RowColEventArgs)
        ''' <summary>Raised after an edit or toggle has stored the cell's new value.</summary>
        Public Event AfterEdit(ByVal sender As Object, ByVal e As RowColEventArgs)

        Private mColumnInfo As String = ""
        Private mRow As Integer = -1
        Private mCol As Integer = -1
        Private mMouse As Point = New Point(-1, -1)
        Private mRedraw As Boolean = True
        Private mTopRow As Integer = 1
        Private mLeftCol As Integer = 1
        Private mEditor As Control
        Private mEditRow As Integer
        Private mEditCol As Integer

        Public Sub New()
            Rows = New RowCollection(Me)
            Cols = New ColumnCollection(Me)
            Styles = New CellStyleCollection("")
            DoubleBuffered = True
            SetStyle(ControlStyles.ResizeRedraw Or ControlStyles.Selectable, True)
        End Sub

        ''' <summary>
        ''' AllowDragging and AllowSorting are only stored in this stub. Clicking or dragging a
        ''' header never sorts or moves columns, unlike the library grid, which does both when these
        ''' properties allow it.
        ''' </summary>
        Public Property AllowDragging As AllowDraggingEnum
        Public Property AllowSorting As AllowSortingEnum
        Public Property AllowEditing As Boolean = True
        Public Property ExtendLastCol As Boolean
        Public Property HighLight As HighLightEnum = HighLightEnum.WithFocus
        Public Property SelectionMode As SelectionModeEnum
        ''' <summary>Items ("|"-separated) of the drop-down list for the next edit; "" edits in a text box.</summary>
        Public Property ComboList As String = ""
        Public Property Styles As CellStyleCollection
        Public ReadOnly Property Rows As RowCollection
        Public ReadOnly Property Cols As ColumnCollection

        ''' <summary>The columns in the string form described on ColumnCollection.</summary>
        Public Property ColumnInfo As String
            Get
                Return mColumnInfo
            End Get
            Set(ByVal value As String)
                mColumnInfo = value
                Cols.Load(value)
                Invalidate()
            End Set
        End Property

        ''' <summary>Current row (-1: none).</summary>
        Public Property Row As Integer
            Get
                Return mRow
            End Get
            Set(ByVal value As Integer)
                mRow = Math.Min(value, Rows.Count - 1)
                ShowCell(mRow, mCol)
            End Set
        End Property

        ''' <summary>Current column (-1: none).</summary>
        Public Property Col As Integer
            Get
                Return mCol
            End Get
            Set(ByVal value As Integer)
                mCol = Math.Min(value, Cols.Count - 1)
                ShowCell(mRow, mCol)
            End Set
        End Property

        ''' <summary>Row under the mouse (-1: none).</summary>
        Public ReadOnly Property MouseRow As Integer
            Get
                Return HitTest(mMouse).X
            End Get
        End Property

        ''' <summary>Column under the mouse (-1: none).</summary>
        Public ReadOnly Property MouseCol As Integer
            Get
                Return HitTest(mMouse).Y
            End Get
        End Property

        ''' <summary>False holds painting back until it is set True again.</summary>
        Public Property Redraw As Boolean
            Get
                Return mRedraw
            End Get
            Set(ByVal value As Boolean)
                mRedraw = value
                If value Then Invalidate()
            End Set
        End Property

        ''' <summary>Value of a cell, the column given by index or by name; Nothing when unset.</summary>
        Default Public Property Item(ByVal row As Integer, ByVal col As Object) As Object
            Get
                Return Rows(row)(col)
            End Get
            Set(ByVal value As Object)
                Rows(row)(col) = value
            End Set
        End Property

        Public Function GetCellRange(ByVal row As Integer, ByVal col As Integer) As CellRange
            Return New CellRange(Me, row, col)
        End Function

        Public Sub SetCellStyle(ByVal row As Integer, ByVal col As Integer, ByVal style As CellStyle)
            Rows(row).SetStyle(col, style)
            Invalidate()
        End Sub

        Public Sub SetCellImage(ByVal row As Integer, ByVal col As Integer, ByVal image As Image)
            Rows(row).SetImage(col, image)
            Invalidate()
        End Sub

        Public Function GetCellImage(ByVal row As Integer, ByVal col As Integer) As Image
            Return Rows(row).GetImage(col)
        End Function

        ''' <summary>Sets each visible column's width to its widest caption, value or image.</summary>
        Public Sub AutoSizeCols()
            For c As Integer = 0 To Cols.Count - 1
                Dim w As Integer = TextRenderer.MeasureText(If(Cols(c).Caption, ""), Font).Width
                For r As Integer = 1 To Rows.Count - 1
                    Dim img As Image = Rows(r).GetImage(c)
                    w = Math.Max(w, TextRenderer.MeasureText(CStr(Rows(r)(c)), Font).Width + If(img Is Nothing, 0, img.Width + 2))
                Next
                Cols(c).Width = w + 6
            Next
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub

        ''' <summary>Screen area of a cell in client coordinates (empty when scrolled out of view).</summary>
        Friend Function GetCellRect(ByVal row As Integer, ByVal col As Integer) As Rectangle
            Dim y As Integer = RowTop(row)
            If y < 0 Then Return Rectangle.Empty
            For Each cw As Rectangle In ColumnLayout()
                If cw.Y = col Then Return New Rectangle(cw.X, y, cw.Width, RowHeight)
            Next
            Return Rectangle.Empty
        End Function

        ''' <summary>Stores the open editor's value and raises AfterEdit.</summary>
        Private Sub FinishEditing()
            CloseEditor(True)
        End Sub

        ''' <summary>Removes the open editor, storing its value and raising AfterEdit when store is True.</summary>
        Private Sub CloseEditor(ByVal store As Boolean)
            Dim ed As Control = mEditor
            If ed Is Nothing Then Exit Sub
            mEditor = Nothing
            If store AndAlso TypeOf ed Is ComboBox Then
                If CType(ed, ComboBox).SelectedItem IsNot Nothing Then Rows(mEditRow)(mEditCol) = CType(ed, ComboBox).SelectedItem
            ElseIf store Then
                Rows(mEditRow)(mEditCol) = ed.Text
            End If
            Dim hadFocus As Boolean = ed.ContainsFocus
            Controls.Remove(ed)
            ed.Dispose()
            If hadFocus Then Focus()
            If store Then RaiseEvent AfterEdit(Me, New RowColEventArgs(mEditRow, mEditCol))
        End Sub

        ''' <summary>
        ''' Starts editing a cell as typing, F2 or Enter does: BeforeEdit, then a Boolean cell is
        ''' toggled at once, any other gets a text box (a drop-down list when ComboList is set).
        ''' </summary>
        Private Function StartEditing(ByVal row As Integer, ByVal col As Integer, ByVal typed As String) As Boolean
            FinishEditing()
            If Not AllowEditing OrElse row < 1 OrElse col < 1 OrElse row >= Rows.Count OrElse col >= Cols.Count Then Return False
            Dim e As New RowColEventArgs(row, col)
            RaiseEvent BeforeEdit(Me, e)
            If e.Cancel Then Return False
            If Cols(col).DataType Is GetType(Boolean) Then
                Rows(row)(col) = Not CBool(If(Rows(row)(col), False))
                RaiseEvent AfterEdit(Me, New RowColEventArgs(row, col))
                Return True
            End If
            ShowCell(row, col)
            Dim ed As Control
            ' ComboList is only split on "|" into a fixed drop-down list here. The library grid
            ' also reads a leading "|" as a list the user may type into, and "..." as an ellipsis
            ' button. This stub does neither.
            If ComboList <> "" Then
                Dim cb As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
                cb.Items.AddRange(ComboList.Split("|"c))
                cb.SelectedItem = CStr(Rows(row)(col))
                AddHandler cb.SelectionChangeCommitted, Sub() FinishEditing()
                ed = cb
            Else
                ed = New TextBox With {.BorderStyle = BorderStyle.None, .Text = If(typed, CStr(Rows(row)(col)))}
            End If
            ed.Font = Font
            ed.Bounds = GetCellRect(row, col)
            AddHandler ed.KeyDown, AddressOf Editor_KeyDown
            AddHandler ed.LostFocus, Sub() FinishEditing()
            mEditRow = row
            mEditCol = col
            mEditor = ed
            Controls.Add(ed)
            ed.Focus()
            If TypeOf ed Is TextBox Then CType(ed, TextBox).SelectionStart = ed.Text.Length
            Return True
        End Function

        Private Sub Editor_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
            If e.KeyCode = Keys.Enter Then
                e.Handled = True
                FinishEditing()
            ElseIf e.KeyCode = Keys.Escape Then
                e.Handled = True
                CloseEditor(False)
            End If
        End Sub

        Friend Sub RowsChanged()
            If mRow >= Rows.Count Then mRow = Rows.Count - 1
            If mEditor IsNot Nothing AndAlso mEditRow >= Rows.Count Then CloseEditor(False)
            Invalidate()
        End Sub

        Private ReadOnly Property RowHeight As Integer
            Get
                Return Font.Height + 4
            End Get
        End Property

        ''' <summary>Top of a row in client coordinates, -1 when it is scrolled out of view.</summary>
        Private Function RowTop(ByVal row As Integer) As Integer
            ' Row 0 and column 0 are always the only fixed header cells in this stub, unlike the
            ' library grid, where Rows.Fixed and Cols.Fixed set how many fixed rows and columns
            ' there are.
            If row = 0 Then Return 0
            If row < mTopRow OrElse row >= Rows.Count Then Return -1
            Dim y As Integer = (row - mTopRow + 1) * RowHeight
            Return If(y < ClientSize.Height, y, -1)
        End Function

        ''' <summary>The columns on screen: X = left, Width = width, Y = column index.</summary>
        Private Function ColumnLayout() As List(Of Rectangle)
            Dim list As New List(Of Rectangle)
            Dim x As Integer = 0
            For c As Integer = 0 To Cols.Count - 1
                If Not Cols(c).Visible OrElse (c > 0 AndAlso c < mLeftCol) Then Continue For
                If x >= ClientSize.Width Then Exit For
                list.Add(New Rectangle(x, c, Cols(c).Width, 0))
                x += Cols(c).Width
            Next
            If ExtendLastCol AndAlso list.Count > 0 AndAlso x < ClientSize.Width Then
                Dim last As Rectangle = list(list.Count - 1)
                list(list.Count - 1) = New Rectangle(last.X, last.Y, ClientSize.Width - last.X, 0)
            End If
            Return list
        End Function

        ''' <summary>Row (X) and column (Y) at a client point, -1 where there is none.</summary>
        Private Function HitTest(ByVal pt As Point) As Point
            Dim hit As New Point(-1, -1)
            If pt.Y < 0 OrElse pt.X < 0 Then Return hit
            For r As Integer = 0 To Rows.Count - 1
                Dim y As Integer = RowTop(r)
                If y >= 0 AndAlso pt.Y >= y AndAlso pt.Y < y + RowHeight Then hit.X = r
            Next
            For Each cw As Rectangle In ColumnLayout()
                If pt.X >= cw.X AndAlso pt.X < cw.X + cw.Width Then hit.Y = cw.Y
            Next
            If hit.X < 0 OrElse hit.Y < 0 Then Return New Point(-1, -1)
            Return hit
        End Function

        ''' <summary>Scrolls so that a cell is on screen, and repaints.</summary>
        Private Sub ShowCell(ByVal row As Integer, ByVal col As Integer)
            Dim shown As Integer = Math.Max(1, ClientSize.Height \ RowHeight - 1)
            If row >= 1 Then
                If row < mTopRow Then mTopRow = row
                If row >= mTopRow + shown Then mTopRow = row - shown + 1
            End If
            If col >= 1 Then
                If col < mLeftCol Then mLeftCol = col
                Do While mLeftCol < col AndAlso ClientSize.Width > 0 AndAlso ColumnRight(col) > ClientSize.Width
                    mLeftCol += 1
                Loop
            End If
            Invalidate()
        End Sub

        ''' <summary>Right edge of a column when the columns from mLeftCol on are laid out unclipped.</summary>
        Private Function ColumnRight(ByVal col As Integer) As Integer
            Dim x As Integer = 0
            For c As Integer = 0 To col
                If Cols(c).Visible AndAlso (c = 0 OrElse c >= mLeftCol) Then x += Cols(c).Width
            Next
            Return x
        End Function

        Protected Overrides Function IsInputKey(ByVal keyData As Keys) As Boolean
            Select Case keyData And Keys.KeyCode
                Case Keys.Up, Keys.Down, Keys.Left, Keys.Right, Keys.Enter, Keys.F2, Keys.PageUp, Keys.PageDown
                    Return True
            End Select
            Return MyBase.IsInputKey(keyData)
        End Function

        Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
            Select Case e.KeyCode
                Case Keys.Up : If mRow > 1 Then Row = mRow - 1
                Case Keys.Down : If mRow < Rows.Count - 1 Then Row = mRow + 1
                Case Keys.PageUp : Row = Math.Max(1, mRow - 10)
                Case Keys.PageDown : Row = Math.Min(Rows.Count - 1, mRow + 10)
                Case Keys.Left, Keys.Right
                    Dim c As Integer = mCol
                    Do
                        c += If(e.KeyCode = Keys.Left, -1, 1)
                    Loop While c >= 1 AndAlso c < Cols.Count AndAlso Not Cols(c).Visible
                    If c >= 1 AndAlso c < Cols.Count Then Col = c
                Case Keys.F2, Keys.Enter : StartEditing(mRow, mCol, Nothing)
            End Select
            MyBase.OnKeyDown(e)
        End Sub

        Protected Overrides Sub OnKeyPress(ByVal e As KeyPressEventArgs)
            MyBase.OnKeyPress(e)
            If Not e.Handled AndAlso Not Char.IsControl(e.KeyChar) Then
                e.Handled = True
                StartEditing(mRow, mCol, e.KeyChar.ToString)
            End If
        End Sub

        Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
            mMouse = e.Location
            FinishEditing()
            Focus()
            Dim hit As Point = HitTest(e.Location)
            If hit.X >= 1 AndAlso hit.Y >= 1 Then
                mRow = hit.X
                mCol = hit.Y
                ShowCell(mRow, mCol)
                If e.Button = MouseButtons.Left AndAlso Cols(mCol).DataType Is GetType(Boolean) Then StartEditing(mRow, mCol, Nothing)
            End If
            MyBase.OnMouseDown(e)
        End Sub

        Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
            mMouse = e.Location
            MyBase.OnMouseMove(e)
        End Sub

        Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
            mMouse = e.Location
            MyBase.OnMouseUp(e)
        End Sub

        Protected Overrides Sub OnMouseWheel(ByVal e As MouseEventArgs)
            mTopRow = Math.Max(1, Math.Min(Rows.Count - 1, mTopRow - Math.Sign(e.Delta) * 3))
            Invalidate()
            MyBase.OnMouseWheel(e)
        End Sub

        Protected Overrides Sub OnGotFocus(ByVal e As EventArgs)
            Invalidate()
            MyBase.OnGotFocus(e)
        End Sub

        Protected Overrides Sub OnLostFocus(ByVal e As EventArgs)
            Invalidate()
            MyBase.OnLostFocus(e)
        End Sub

        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            If Not mRedraw Then Exit Sub
            Dim g As Graphics = e.Graphics
            g.Clear(BackColor)
            If mTopRow >= Rows.Count Then mTopRow = Math.Max(1, Rows.Count - 1)
            Dim layout As List(Of Rectangle) = ColumnLayout()
            For r As Integer = 0 To Rows.Count - 1
                Dim y As Integer = RowTop(r)
                If y < 0 Then Continue For
                For Each cw As Rectangle In layout
                    PaintCell(g, r, cw.Y, New Rectangle(cw.X, y, cw.Width, RowHeight))
                Next
            Next
            MyBase.OnPaint(e)
        End Sub

        ''' <summary>The style a cell is painted with, built up from the grid to the cell's own.</summary>
        Private Function EffectiveStyle(ByVal row As Integer, ByVal col As Integer) As CellStyle
            Dim st As New CellStyle("") With {.BackColor = BackColor, .ForeColor = ForeColor, .Font = Font}
            If row = 0 OrElse col = 0 Then
                st.BackColor = SystemColors.Control
                st.ForeColor = SystemColors.ControlText
                If row = 0 Then
                    If Cols(col).StyleFixed IsNot Nothing Then Cols(col).StyleFixed.ApplyTo(st)
                    Cols(col).StyleFixedDisplay.ApplyTo(st)
                End If
                Return st
            End If
            Styles(0).ApplyTo(st)
            If Cols(col).TextAlign <> 0 Then st.TextAlign = Cols(col).TextAlign
            Cols(col).Style.ApplyTo(st)
            Dim own As CellStyle = Rows(row).GetStyle(col)
            If own IsNot Nothing Then own.ApplyTo(st)
            If HighLight = HighLightEnum.WithFocus AndAlso Focused AndAlso row = mRow AndAlso
               (col = mCol OrElse SelectionMode = SelectionModeEnum.RowRange) Then
                st.BackColor = SystemColors.Highlight
                st.ForeColor = SystemColors.HighlightText
            End If
            Return st
        End Function

        Private Sub PaintCell(ByVal g As Graphics, ByVal row As Integer, ByVal col As Integer, ByVal rc As Rectangle)
            Dim st As CellStyle = EffectiveStyle(row, col)
            Using b As New SolidBrush(st.BackColor)
                g.FillRectangle(b, rc)
            End Using
            If st.Border.Style = BorderStyleEnum.Raised OrElse row = 0 OrElse col = 0 Then
                ControlPaint.DrawBorder3D(g, rc, Border3DStyle.RaisedInner)
            Else
                Using p As New Pen(If(st.Border.Color.IsEmpty, Color.LightGray, st.Border.Color))
                    g.DrawLine(p, rc.Left, rc.Bottom - 1, rc.Right - 1, rc.Bottom - 1)
                    g.DrawLine(p, rc.Right - 1, rc.Top, rc.Right - 1, rc.Bottom - 1)
                End Using
            End If
            Dim textRect As Rectangle = Rectangle.Inflate(rc, -2, 0)
            Dim img As Image = If(row > 0, Rows(row).GetImage(col), Nothing)
            If img IsNot Nothing Then
                g.DrawImage(img, textRect.X, rc.Y + (rc.Height - img.Height) \ 2, img.Width, img.Height)
                textRect.X += img.Width + 2
                textRect.Width -= img.Width + 2
            End If
            Dim value As Object = If(row = 0, Cols(col).Caption, Rows(row)(col))
            If row > 0 AndAlso Cols(col).DataType Is GetType(Boolean) Then
                Dim box As New Rectangle(rc.X + (rc.Width - 13) \ 2, rc.Y + (rc.Height - 13) \ 2, 13, 13)
                ControlPaint.DrawCheckBox(g, box, If(CBool(If(value, False)), ButtonState.Checked, ButtonState.Normal) Or ButtonState.Flat)
            Else
                Dim flags As TextFormatFlags = TextFormatFlags.VerticalCenter Or TextFormatFlags.SingleLine Or TextFormatFlags.EndEllipsis Or TextFormatFlags.NoPrefix
                ' Only CenterCenter changes the horizontal placement here, so every other
                ' TextAlign value is drawn left-aligned, whereas the library grid honours each
                ' alignment value.
                If st.TextAlign = TextAlignEnum.CenterCenter Then flags = flags Or TextFormatFlags.HorizontalCenter
                TextRenderer.DrawText(g, CStr(value), st.Font, textRect, st.ForeColor, flags)
            End If
            If row = mRow AndAlso col = mCol AndAlso Focused Then ControlPaint.DrawFocusRectangle(g, Rectangle.Inflate(rc, -1, -1))
        End Sub

    End Class

End Namespace
