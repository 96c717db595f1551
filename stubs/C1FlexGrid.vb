' Stand-in for the ComponentOne C1.Win.C1FlexGrid.C1FlexGrid control (not served by any registry),
' written for this program with only the members its forms call. Row 0 is the fixed header row and
' column 0 the fixed row-header column. The grid shows either a bound DataTable (grid column k is
' table column k-1 until columns are moved, grid row r is table row r-1) or values kept in its own
' rows. Boolean columns show check boxes that a click toggles where the column allows editing.
Imports System.Drawing
Imports System.Windows.Forms
Namespace C1.Win.C1FlexGrid
    Public Enum AllowDraggingEnum
        None
        Columns
        Rows
        Both
    End Enum
    ''' <summary>
    ''' This stub has only three states, while C1FlexGrid's CheckEnum also has tri-state values.
    ''' </summary>
    Public Enum CheckEnum
        None
        Checked
        Unchecked
    End Enum

    Public Class CellStyle
        Public Property Font As Font = Control.DefaultFont
        ''' <summary>A .NET format string, applied to DateTime values.</summary>
        Public Property Format As String
        ''' <summary>
        ''' BackColor and ForeColor are Friend fields here, so forms can set colours only through
        ''' the designer style string, unlike C1FlexGrid's public CellStyle properties.
        ''' </summary>
        Friend BackColor As Color = Color.Empty
        Friend ForeColor As Color = Color.Empty
    End Class

    Public Class CellStyleCollection
        Private ReadOnly m_styles As New Dictionary(Of String, CellStyle)(StringComparer.OrdinalIgnoreCase)
        Friend ReadOnly Normal As CellStyle = Named("Normal")
        Friend ReadOnly Fixed As CellStyle = Named("Fixed")

        ''' <summary>
        ''' Reads the designer's style string: tab-separated entries "Name{Key:Value;...}". Font,
        ''' BackColor and ForeColor are used; other keys and unreadable values are ignored.
        ''' </summary>
        Public Sub New(ByVal styles As String)
            Normal.BackColor = SystemColors.Window
            Normal.ForeColor = SystemColors.WindowText
            Fixed.BackColor = SystemColors.Control
            Fixed.ForeColor = SystemColors.ControlText
            For Each entry As String In If(styles, "").Split(ControlChars.Tab)
                Dim open As Integer = entry.IndexOf("{"c)
                Dim close As Integer = entry.LastIndexOf("}"c)
                If open <= 0 OrElse close < open Then Continue For
                Dim style As CellStyle = Named(entry.Substring(0, open).Trim())
                For Each setting As String In entry.Substring(open + 1, close - open - 1).Split(";"c)
                    Dim colon As Integer = setting.IndexOf(":"c)
                    If colon < 0 Then Continue For
                    Dim value As String = setting.Substring(colon + 1).Trim()
                    Try
                        Select Case setting.Substring(0, colon).Trim().ToLowerInvariant()
                            Case "font"
                                style.Font = CType(New FontConverter().ConvertFromInvariantString(value), Font)
                            Case "backcolor"
                                style.BackColor = CType(New ColorConverter().ConvertFromInvariantString(value), Color)
                            Case "forecolor"
                                style.ForeColor = CType(New ColorConverter().ConvertFromInvariantString(value), Color)
                        End Select
                    Catch
                    End Try
                Next
            Next
        End Sub

        ''' <summary>Adds (or replaces) a style that starts from the Normal style's font.</summary>
        Public Function Add(ByVal name As String) As CellStyle
            Dim style As New CellStyle With {.Font = Normal.Font}
            m_styles(name) = style
            Return style
        End Function

        Private Function Named(ByVal name As String) As CellStyle
            If Not m_styles.ContainsKey(name) Then m_styles(name) = New CellStyle
            Return m_styles(name)
        End Function
    End Class

    Public Class Column
        Friend ReadOnly Grid As C1FlexGrid
        ''' <summary>The bound table column shown here, or Nothing.</summary>
        Friend DataColumn As DataColumn
        Private m_visible As Boolean = True
        Private m_caption As String
        Private m_width As Integer = 85
        Private m_dataType As Type

        Friend Sub New(ByVal grid As C1FlexGrid)
            Me.Grid = grid
        End Sub

        Public Property Visible As Boolean
            Get
                Return m_visible
            End Get
            Set(ByVal value As Boolean)
                m_visible = value
                Grid.Changed()
            End Set
        End Property

        Public Property AllowEditing As Boolean = True

        ''' <summary>The header text.</summary>
        Public Property Caption As String
            Get
                Return m_caption
            End Get
            Set(ByVal value As String)
                m_caption = value
                Grid.Changed()
            End Set
        End Property

        Public Property Width As Integer
            Get
                Return m_width
            End Get
            Set(ByVal value As Integer)
                m_width = Math.Max(0, value)
                Grid.Changed()
            End Set
        End Property

        ''' <summary>
        ''' The bound column's type unless set here. Setting it changes only how the grid shows the
        ''' column (Boolean gives check boxes); the table column keeps its own type.
        ''' </summary>
        Public Property DataType As Type
            Get
                If m_dataType Is Nothing AndAlso DataColumn IsNot Nothing Then Return DataColumn.DataType
                Return m_dataType
            End Get
            Set(ByVal value As Type)
                m_dataType = value
                Grid.Changed()
            End Set
        End Property

        Default Public Property Item(ByVal row As Integer) As Object
            Get
                Return Grid(row, Grid.Cols.IndexOf(Me))
            End Get
            Set(ByVal value As Object)
                Grid(row, Grid.Cols.IndexOf(Me)) = value
            End Set
        End Property
    End Class

    Public Class ColumnCollection
        Private ReadOnly m_grid As C1FlexGrid
        Friend ReadOnly List As New List(Of Column)

        Friend Sub New(ByVal grid As C1FlexGrid)
            m_grid = grid
        End Sub

        Default Public ReadOnly Property Item(ByVal index As Integer) As Column
            Get
                Return List(index)
            End Get
        End Property

        ''' <summary>All columns, the fixed column 0 included. Setting it adds or removes columns at the end.</summary>
        Public Property Count As Integer
            Get
                Return List.Count
            End Get
            Set(ByVal value As Integer)
                While List.Count < value
                    List.Add(New Column(m_grid))
                End While
                If List.Count > value Then List.RemoveRange(value, List.Count - value)
                m_grid.Changed()
            End Set
        End Property

        ''' <summary>Moves a column; afterwards it is Cols([to]) and the columns between shift by one.</summary>
        Public Sub Move(ByVal from As Integer, ByVal [to] As Integer)
            Dim col As Column = List(from)
            List.RemoveAt(from)
            List.Insert([to], col)
            m_grid.Changed()
        End Sub

        Friend Function IndexOf(ByVal col As Column) As Integer
            Return List.IndexOf(col)
        End Function
    End Class

    Public Class Row
        Friend ReadOnly Grid As C1FlexGrid
        ''' <summary>The bound table row shown here, or Nothing.</summary>
        Friend ReadOnly DataRow As DataRow
        ''' <summary>Cell values kept by the grid itself (unbound cells).</summary>
        Friend ReadOnly Values As New Dictionary(Of Column, Object)
        Friend ReadOnly Styles As New Dictionary(Of Column, CellStyle)

        Friend Sub New(ByVal grid As C1FlexGrid, ByVal dataRow As DataRow)
            Me.Grid = grid
            Me.DataRow = dataRow
        End Sub

        Public ReadOnly Property Index As Integer
            Get
                Return Grid.Rows.IndexOf(Me)
            End Get
        End Property

        Default Public Property Item(ByVal col As Integer) As Object
            Get
                Return Grid(Index, col)
            End Get
            Set(ByVal value As Object)
                Grid(Index, col) = value
            End Set
        End Property
    End Class

    Public Class RowCollection
        Private ReadOnly m_grid As C1FlexGrid
        Friend ReadOnly List As New List(Of Row)

        Friend Sub New(ByVal grid As C1FlexGrid)
            m_grid = grid
        End Sub

        Default Public ReadOnly Property Item(ByVal index As Integer) As Row
            Get
                Return List(index)
            End Get
        End Property

        ''' <summary>All rows, the header row 0 included. Setting it adds or removes rows at the end.</summary>
        Public Property Count As Integer
            Get
                Return List.Count
            End Get
            Set(ByVal value As Integer)
                While List.Count < value
                    List.Add(New Row(m_grid, Nothing))
                End While
                If List.Count > value Then List.RemoveRange(value, List.Count - value)
                m_grid.Changed()
            End Set
        End Property

        ''' <summary>Inserts an empty row at index; the rows from there on move down one.</summary>
        Public Function Insert(ByVal index As Integer) As Row
            Dim row As New Row(m_grid, Nothing)
            List.Insert(index, row)
            m_grid.Changed()
            Return row
        End Function

        Friend Function IndexOf(ByVal row As Row) As Integer
            Return List.IndexOf(row)
        End Function
    End Class

    Public Class C1FlexGrid
        Inherits ScrollableControl
        Implements System.ComponentModel.ISupportInitialize

        Private Const CheckSize As Integer = 13
        Private Const CellPadding As Integer = 3
        Private m_styles As New CellStyleCollection(Nothing)

        ''' <summary>
        ''' Only stored here, so the user can never drag columns or rows in this stub; C1FlexGrid
        ''' lets the user move them with the mouse when this setting allows it.
        ''' </summary>
        Public Property AllowDragging As AllowDraggingEnum
        ''' <summary>
        ''' Kept but never read: setting it changes no column, unlike C1FlexGrid, which applies the
        ''' column layout held in this string.
        ''' </summary>
        Public Property ColumnInfo As String
        Public ReadOnly Property Cols As ColumnCollection
        Public ReadOnly Property Rows As RowCollection

        Public Sub New()
            Cols = New ColumnCollection(Me)
            Rows = New RowCollection(Me)
            SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or
                     ControlStyles.UserPaint Or ControlStyles.ResizeRedraw, True)
            AutoScroll = True
            Rows.Count = 1
            Cols.Count = 10
            Cols(0).Width = 17
        End Sub

        Public Property Styles As CellStyleCollection
            Get
                Return m_styles
            End Get
            Set(ByVal value As CellStyleCollection)
                If value IsNot Nothing Then m_styles = value
                Changed()
            End Set
        End Property

        ''' <summary>
        ''' A cell's value: row 0 gives the column caption; a bound cell reads and writes the table
        ''' row. A value the table column cannot take (e.g. text into a number column) is kept and
        ''' shown by the grid instead of throwing.
        ''' </summary>
        Default Public Property Item(ByVal row As Integer, ByVal col As Integer) As Object
            Get
                Dim r As Row = Rows(row), c As Column = Cols(col)
                If row = 0 Then Return c.Caption
                If r.Values.ContainsKey(c) Then Return r.Values(c)
                If r.DataRow IsNot Nothing AndAlso c.DataColumn IsNot Nothing Then Return r.DataRow(c.DataColumn)
                Return Nothing
            End Get
            Set(ByVal value As Object)
                Dim r As Row = Rows(row), c As Column = Cols(col)
                If row = 0 Then
                    c.Caption = If(value Is Nothing, Nothing, value.ToString())
                    Return
                End If
                r.Values(c) = value
                If r.DataRow IsNot Nothing AndAlso c.DataColumn IsNot Nothing Then
                    Try
                        r.DataRow(c.DataColumn) = If(value Is Nothing, DBNull.Value, value)
                        r.Values.Remove(c)
                    Catch ex As Exception When TypeOf ex Is ArgumentException OrElse TypeOf ex Is FormatException OrElse
                                               TypeOf ex Is InvalidCastException OrElse TypeOf ex Is DataException
                    End Try
                End If
                Invalidate()
            End Set
        End Property

        ''' <summary>Shows table dataMember of dataSource (a DataSet, or a DataTable itself).</summary>
        Public Sub SetDataBinding(ByVal dataSource As Object, ByVal dataMember As String)
            ' The table is copied once: rows added to it or removed from it later do not show
            ' until this is called again, unlike C1FlexGrid, which follows changes to its bound
            ' source.
            Dim table As DataTable = TryCast(dataSource, DataTable)
            If TypeOf dataSource Is DataSet Then table = CType(dataSource, DataSet).Tables(dataMember)
            ' The fixed column and header row stay; the rest is rebuilt from the table.
            Cols.List.RemoveRange(1, Cols.List.Count - 1)
            Rows.List.RemoveRange(1, Rows.List.Count - 1)
            If table IsNot Nothing Then
                For Each dc As DataColumn In table.Columns
                    Dim col As New Column(Me) With {.DataColumn = dc}
                    col.Caption = dc.Caption
                    Cols.List.Add(col)
                Next
                For Each dr As DataRow In table.Rows
                    If dr.RowState <> DataRowState.Deleted Then Rows.List.Add(New Row(Me, dr))
                Next
            End If
            Changed()
        End Sub

        Public Sub SetCellCheck(ByVal row As Integer, ByVal col As Integer, ByVal check As CheckEnum)
            ' The check state becomes the cell's Boolean value (None as Nothing), so a box appears
            ' only in a column whose DataType is Boolean; C1FlexGrid draws a check box beside the
            ' cell's own value in other columns too.
            Me(row, col) = If(check = CheckEnum.None, Nothing, CObj(check = CheckEnum.Checked))
        End Sub

        Public Sub SetCellStyle(ByVal row As Integer, ByVal col As Integer, ByVal style As CellStyle)
            Rows(row).Styles(Cols(col)) = style
            Invalidate()
        End Sub

        ''' <summary>Fits every non-fixed column to its widest text.</summary>
        Public Sub AutoSizeCols()
            For c As Integer = 1 To Cols.Count - 1
                AutoSizeCols(c)
            Next
        End Sub

        Public Sub AutoSizeCols(ByVal col As Integer)
            Dim widest As Integer = 0
            For r As Integer = 0 To Rows.Count - 1
                If r > 0 AndAlso IsCheckColumn(col) Then
                    widest = Math.Max(widest, CheckSize)
                Else
                    Dim measured As Size = TextRenderer.MeasureText(CellText(r, col), CellFont(r, col), Size.Empty, TextFormatFlags.NoPrefix Or TextFormatFlags.SingleLine)
                    widest = Math.Max(widest, measured.Width)
                End If
            Next
            Cols(col).Width = widest + 2 * CellPadding + 1
        End Sub

        Public Sub BeginInit() Implements System.ComponentModel.ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements System.ComponentModel.ISupportInitialize.EndInit
        End Sub

        ''' <summary>Updates the scroll size after a change of rows, columns or styles, and repaints.</summary>
        Friend Sub Changed()
            If Cols Is Nothing OrElse Rows Is Nothing Then Return
            Dim width As Integer = 0
            For Each c As Column In Cols.List
                If c.Visible Then width += c.Width
            Next
            AutoScrollMinSize = New Size(width, Rows.Count * RowHeight)
            Invalidate()
        End Sub

        Private ReadOnly Property RowHeight As Integer
            Get
                Return Styles.Normal.Font.Height + 4
            End Get
        End Property

        Private Function IsCheckColumn(ByVal col As Integer) As Boolean
            Return Cols(col).DataType Is GetType(Boolean)
        End Function

        Private Shared Function IsChecked(ByVal value As Object) As Boolean
            Return TypeOf value Is Boolean AndAlso CBool(value)
        End Function

        Private Function CellStyleOf(ByVal row As Integer, ByVal col As Integer) As CellStyle
            Dim style As CellStyle = Nothing
            Rows(row).Styles.TryGetValue(Cols(col), style)
            Return style
        End Function

        Private Function CellFont(ByVal row As Integer, ByVal col As Integer) As Font
            Dim style As CellStyle = CellStyleOf(row, col)
            Return If(style IsNot Nothing AndAlso style.Font IsNot Nothing, style.Font, Styles.Normal.Font)
        End Function

        Private Function CellText(ByVal row As Integer, ByVal col As Integer) As String
            Dim value As Object = Me(row, col)
            If value Is Nothing OrElse IsDBNull(value) Then Return ""
            Dim style As CellStyle = CellStyleOf(row, col)
            If TypeOf value Is DateTime AndAlso style IsNot Nothing AndAlso Not String.IsNullOrEmpty(style.Format) Then
                ' Only DateTime values use Format here; C1FlexGrid also applies Format strings to
                ' numbers.
                Return CDate(value).ToString(style.Format)
            End If
            Return value.ToString()
        End Function

        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            MyBase.OnPaint(e)
            Dim g As Graphics = e.Graphics
            g.Clear(SystemColors.AppWorkspace)
            Dim h As Integer = RowHeight
            ' Data rows scroll; the header row is drawn last at the top so it stays in view.
            For r As Integer = 1 To Rows.Count - 1
                Dim y As Integer = AutoScrollPosition.Y + r * h
                If y + h >= e.ClipRectangle.Top AndAlso y <= e.ClipRectangle.Bottom Then PaintRow(g, r, y, h)
            Next
            PaintRow(g, 0, 0, h)
            ControlPaint.DrawBorder(g, ClientRectangle, SystemColors.ControlDark, ButtonBorderStyle.Solid)
        End Sub

        Private Sub PaintRow(ByVal g As Graphics, ByVal r As Integer, ByVal y As Integer, ByVal h As Integer)
            Dim x As Integer = AutoScrollPosition.X
            For c As Integer = 0 To Cols.Count - 1
                If Not Cols(c).Visible Then Continue For
                PaintCell(g, r, c, New Rectangle(x, y, Cols(c).Width, h))
                x += Cols(c).Width
            Next
        End Sub

        Private Sub PaintCell(ByVal g As Graphics, ByVal r As Integer, ByVal c As Integer, ByVal rect As Rectangle)
            Dim fixed As Boolean = (r = 0 OrElse c = 0)
            Dim look As CellStyle = If(fixed, Styles.Fixed, Styles.Normal)
            Dim style As CellStyle = CellStyleOf(r, c)
            Dim back As Color = If(style IsNot Nothing AndAlso Not style.BackColor.IsEmpty, style.BackColor, look.BackColor)
            Dim fore As Color = If(style IsNot Nothing AndAlso Not style.ForeColor.IsEmpty, style.ForeColor, look.ForeColor)
            Using brush As New SolidBrush(back)
                g.FillRectangle(brush, rect)
            End Using
            Using pen As New Pen(If(fixed, SystemColors.ControlDark, SystemColors.ControlLight))
                g.DrawLine(pen, rect.Right - 1, rect.Top, rect.Right - 1, rect.Bottom - 1)
                g.DrawLine(pen, rect.Left, rect.Bottom - 1, rect.Right - 1, rect.Bottom - 1)
            End Using
            If r > 0 AndAlso IsCheckColumn(c) Then
                Dim box As New Rectangle(rect.X + (rect.Width - CheckSize) \ 2, rect.Y + (rect.Height - CheckSize) \ 2, CheckSize, CheckSize)
                ControlPaint.DrawCheckBox(g, box, If(IsChecked(Me(r, c)), ButtonState.Checked, ButtonState.Normal) Or ButtonState.Flat)
            Else
                Dim textRect As New Rectangle(rect.X + CellPadding, rect.Y, rect.Width - 2 * CellPadding, rect.Height)
                TextRenderer.DrawText(g, CellText(r, c), CellFont(r, c), textRect, fore, TextFormatFlags.VerticalCenter Or
                                      TextFormatFlags.SingleLine Or TextFormatFlags.NoPrefix Or TextFormatFlags.EndEllipsis)
            End If
        End Sub

        ''' <summary>The header row does not scroll, so scrolling repaints everything (also on wheel).</summary>
        Protected Overrides Sub OnScroll(ByVal se As ScrollEventArgs)
            MyBase.OnScroll(se)
            Invalidate()
        End Sub

        Protected Overrides Sub OnMouseWheel(ByVal e As MouseEventArgs)
            MyBase.OnMouseWheel(e)
            Invalidate()
        End Sub

        ''' <summary>A click on a check box cell toggles it where the column allows editing.</summary>
        Protected Overrides Sub OnMouseClick(ByVal e As MouseEventArgs)
            MyBase.OnMouseClick(e)
            Focus()
            ' A click only toggles check boxes: there is no cursor, selection or text editor,
            ' unlike C1FlexGrid, which selects the clicked cell and can edit it.
            If e.Button <> MouseButtons.Left OrElse e.Y < RowHeight Then Return
            Dim r As Integer = (e.Y - AutoScrollPosition.Y) \ RowHeight
            Dim x As Integer = AutoScrollPosition.X
            For c As Integer = 0 To Cols.Count - 1
                If Not Cols(c).Visible Then Continue For
                If e.X >= x AndAlso e.X < x + Cols(c).Width Then
                    If r >= 1 AndAlso r < Rows.Count AndAlso c >= 1 AndAlso Cols(c).AllowEditing AndAlso IsCheckColumn(c) Then
                        Me(r, c) = Not IsChecked(Me(r, c))
                    End If
                    Return
                End If
                x += Cols(c).Width
            Next
        End Sub
    End Class
End Namespace
