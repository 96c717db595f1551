' SKELETON (to be replaced): stand-ins for ADODB.Connection and ADOX.Catalog/Table/Column.
Namespace ADODB
    Public Class Connection
        Public Sub Open(ByVal connectionString As String)
        End Sub
        Public Sub Close()
        End Sub
    End Class
End Namespace
Namespace ADOX
    Public Class Catalog
        Public Property ActiveConnection As Object
        Public ReadOnly Property Tables As New Tables
    End Class
    Public Class Tables
        Default Public ReadOnly Property Item(ByVal name As String) As Table
            Get
                Return New Table
            End Get
        End Property
    End Class
    Public Class Table
        Public ReadOnly Property Columns As New Columns
    End Class
    Public Class Columns
        Default Public ReadOnly Property Item(ByVal name As String) As Column
            Get
                Return New Column
            End Get
        End Property
    End Class
    Public Class Column
    End Class
End Namespace
