' Stand-in for the ADODB.Connection and ADOX catalog COM objects over SQLite, written for this
' program: Mono has no COM. The connection opens the same SQLite file as stubs/OleDb.vb, and the
' catalog looks tables and columns up in it; as in ADOX, a missing one throws, and names compare
' without case. Only the members the program calls are here.
Imports Mono.Data.Sqlite

Namespace ADODB
    Public Class Connection
        Friend Sqlite As SqliteConnection

        ''' <summary>Throws when the file is missing or is not a database.</summary>
        Public Sub Open(ByVal connectionString As String)
            Sqlite = System.Data.OleDb.OleDbConnection.OpenFile(connectionString)
        End Sub

        Public Sub Close()
            Sqlite.Close()
        End Sub
    End Class
End Namespace

Namespace ADOX
    Public Class Catalog
        Public Property ActiveConnection As Object

        Public ReadOnly Property Tables As Tables
            Get
                Return New Tables(CType(ActiveConnection, ADODB.Connection).Sqlite)
            End Get
        End Property
    End Class

    Public Class Tables
        Private ReadOnly m_cn As SqliteConnection

        Friend Sub New(ByVal cn As SqliteConnection)
            m_cn = cn
        End Sub

        Default Public ReadOnly Property Item(ByVal name As String) As Table
            Get
                Using cmd As New SqliteCommand("SELECT name FROM sqlite_master WHERE type IN ('table', 'view') AND name = @name COLLATE NOCASE", m_cn)
                    cmd.Parameters.AddWithValue("@name", name)
                    Dim found As Object = cmd.ExecuteScalar()
                    If found Is Nothing Then Throw NotFound()
                    Return New Table(m_cn, CStr(found))
                End Using
            End Get
        End Property

        Friend Shared Function NotFound() As Exception
            Return New Runtime.InteropServices.COMException("Item cannot be found in the collection corresponding to the requested name or ordinal.", &H800A0CC1)
        End Function
    End Class

    Public Class Table
        Private ReadOnly m_cn As SqliteConnection
        Private ReadOnly m_name As String

        Friend Sub New(ByVal cn As SqliteConnection, ByVal name As String)
            m_cn = cn
            m_name = name
        End Sub

        Public ReadOnly Property Columns As Columns
            Get
                Return New Columns(m_cn, m_name)
            End Get
        End Property
    End Class

    Public Class Columns
        Private ReadOnly m_cn As SqliteConnection
        Private ReadOnly m_table As String

        Friend Sub New(ByVal cn As SqliteConnection, ByVal table As String)
            m_cn = cn
            m_table = table
        End Sub

        Default Public ReadOnly Property Item(ByVal name As String) As Column
            Get
                Using cmd As New SqliteCommand("PRAGMA table_info([" & m_table & "])", m_cn), rd As SqliteDataReader = cmd.ExecuteReader()
                    While rd.Read()
                        If String.Equals(rd.GetString(1), name, StringComparison.OrdinalIgnoreCase) Then Return New Column
                    End While
                End Using
                Throw Tables.NotFound()
            End Get
        End Property
    End Class

    Public Class Column
    End Class
End Namespace
