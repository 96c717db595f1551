' SKELETON (to be replaced): stand-in for C1.Win.C1FlexGrid.
Imports System.Windows.Forms
Namespace C1.Win.C1FlexGrid
    Public Enum AllowDraggingEnum
        None
        Columns
        Rows
        Both
    End Enum
    Public Enum CheckEnum
        None
        Checked
        Unchecked
    End Enum
    Public Class CellStyle
        Public Property Font As System.Drawing.Font = Control.DefaultFont
        Public Property Format As String
    End Class
    Public Class CellStyleCollection
        Public Sub New(ByVal styles As String)
        End Sub
        Public Function Add(ByVal name As String) As CellStyle
            Return New CellStyle
        End Function
    End Class
    Public Class Column
        Public Property Visible As Boolean = True
        Public Property AllowEditing As Boolean = True
        Public Property Caption As String
        Public Property Width As Integer
        Public Property DataType As Type
        Default Public Property Item(ByVal row As Integer) As Object
            Get
                Return Nothing
            End Get
            Set(ByVal value As Object)
            End Set
        End Property
    End Class
    Public Class ColumnCollection
        Default Public ReadOnly Property Item(ByVal index As Integer) As Column
            Get
                Return New Column
            End Get
        End Property
        Public Property Count As Integer
        Public Sub Move(ByVal from As Integer, ByVal [to] As Integer)
        End Sub
    End Class
    Public Class Row
        Public ReadOnly Property Index As Integer
        Default Public Property Item(ByVal col As Integer) As Object
            Get
                Return Nothing
            End Get
            Set(ByVal value As Object)
            End Set
        End Property
    End Class
    Public Class RowCollection
        Default Public ReadOnly Property Item(ByVal index As Integer) As Row
            Get
                Return New Row
            End Get
        End Property
        Public Property Count As Integer
        Public Function Insert(ByVal index As Integer) As Row
            Return New Row
        End Function
    End Class
    Public Class C1FlexGrid
        Inherits Control
        Implements System.ComponentModel.ISupportInitialize
        Public Property AllowDragging As AllowDraggingEnum
        Public Property ColumnInfo As String
        Public Property Styles As CellStyleCollection
        Public ReadOnly Property Cols As New ColumnCollection
        Public ReadOnly Property Rows As New RowCollection
        Default Public Property Item(ByVal row As Integer, ByVal col As Integer) As Object
            Get
                Return Nothing
            End Get
            Set(ByVal value As Object)
            End Set
        End Property
        Public Sub SetDataBinding(ByVal dataSource As Object, ByVal dataMember As String)
        End Sub
        Public Sub SetCellCheck(ByVal row As Integer, ByVal col As Integer, ByVal check As CheckEnum)
        End Sub
        Public Sub SetCellStyle(ByVal row As Integer, ByVal col As Integer, ByVal style As CellStyle)
        End Sub
        Public Sub AutoSizeCols()
        End Sub
        Public Sub AutoSizeCols(ByVal col As Integer)
        End Sub
        Public Sub BeginInit() Implements System.ComponentModel.ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements System.ComponentModel.ISupportInitialize.EndInit
        End Sub
    End Class
End Namespace
