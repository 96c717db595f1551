' Stand-in for System.Data.OleDb with the Jet provider, over SQLite, written for this program: Mono's
' OleDb is not implemented. The Data Source of the Jet connection string names a SQLite file, opened
' through Mono.Data.Sqlite, and the program's Jet SQL is rewritten for SQLite (JetSql). Only the
' members the program calls are here.
Imports System.Globalization
Imports System.Text
Imports Mono.Data.Sqlite

Namespace System.Data.OleDb

    Public Enum OleDbType
        [Date] = 7
    End Enum

    Public Class OleDbConnection
        Private m_cn As SqliteConnection
        Public Property ConnectionString As String
        ''' <summary>As in OleDb, a connection runs no other command while a reader is open on it.</summary>
        Friend OpenReader As OleDbDataReader

        Shared Sub New()
            SqliteFunction.RegisterFunction(GetType(JetInStr))
            SqliteFunction.RegisterFunction(GetType(JetLeft))
        End Sub

        Public Sub New()
        End Sub

        Public Sub New(ByVal connectionString As String)
            Me.ConnectionString = connectionString
        End Sub

        Public ReadOnly Property State As ConnectionState
            Get
                If m_cn Is Nothing Then Return ConnectionState.Closed
                Return m_cn.State
            End Get
        End Property

        Friend ReadOnly Property Sqlite As SqliteConnection
            Get
                Return m_cn
            End Get
        End Property

        Public Sub Open()
            m_cn = OpenFile(ConnectionString)
        End Sub

        ''' <summary>
        ''' Opens the Data Source of a Jet connection string. A missing file throws, as Jet does.
        ''' WAL lets a reader stay open on one connection while another one writes, and the timeout
        ''' makes a writer wait for another writer instead of failing.
        ''' </summary>
        Friend Shared Function OpenFile(ByVal jet As String) As SqliteConnection
            Dim file As String = ""
            For Each part As String In jet.Split(";"c)
                Dim kv() As String = part.Split(New Char() {"="c}, 2)
                If kv.Length = 2 AndAlso String.Equals(kv(0).Trim(), "Data Source", StringComparison.OrdinalIgnoreCase) Then file = kv(1).Trim()
            Next
            Dim cn As New SqliteConnection("Data Source=" & file.Replace("\"c, "/"c) & ";FailIfMissing=True;Journal Mode=Wal;Default Timeout=30")
            cn.Open()
            Return cn
        End Function

        Public Sub Close()
            If m_cn IsNot Nothing Then m_cn.Close()
            OpenReader = Nothing
        End Sub

        Public Sub Dispose()
            Close()
        End Sub

        Public Function BeginTransaction(ByVal level As IsolationLevel) As OleDbTransaction
            Return New OleDbTransaction(m_cn.BeginTransaction(level))
        End Function
    End Class

    Public Class OleDbTransaction
        Friend ReadOnly Tx As SqliteTransaction

        Friend Sub New(ByVal tx As SqliteTransaction)
            Me.Tx = tx
        End Sub

        Public Sub Commit()
            Tx.Commit()
        End Sub

        Public Sub Rollback()
            Tx.Rollback()
        End Sub
    End Class

    Public Class OleDbParameter
        Public Property ParameterName As String
        Public Property Value As Object

        Public Sub New(ByVal name As String, ByVal value As Object)
            ParameterName = name
            Me.Value = value
        End Sub
    End Class

    ''' <summary>Jet binds the parameters to the ? marks by position; their names are labels.</summary>
    Public Class OleDbParameterCollection
        Inherits List(Of OleDbParameter)

        Public Function AddWithValue(ByVal name As String, ByVal value As Object) As OleDbParameter
            Add(New OleDbParameter(name, value))
            Return Me(Count - 1)
        End Function

        Public Overloads Function Add(ByVal name As String, ByVal type As OleDbType) As OleDbParameter
            Return AddWithValue(name, Nothing)
        End Function
    End Class

    Public Class OleDbCommand
        Public Property CommandText As String
        Public Property CommandType As CommandType = CommandType.Text
        Public Property Connection As OleDbConnection
        Public ReadOnly Property Parameters As New OleDbParameterCollection
        Private m_tx As OleDbTransaction

        Public Sub New()
        End Sub

        Public Sub New(ByVal sql As String)
            CommandText = sql
        End Sub

        Public Sub New(ByVal sql As String, ByVal conn As OleDbConnection)
            CommandText = sql
            Connection = conn
        End Sub

        Public Sub New(ByVal sql As String, ByVal conn As OleDbConnection, ByVal tx As OleDbTransaction)
            Me.New(sql, conn)
            m_tx = tx
        End Sub

        ''' <summary>The SQLite command: the SQL rewritten, the n-th ? bound to the n-th parameter.</summary>
        Friend Function Build() As SqliteCommand
            Dim marks As Integer
            If Connection.OpenReader IsNot Nothing Then Throw New InvalidOperationException("There is already an open DataReader associated with this Connection which must be closed first.")
            Dim cmd As New SqliteCommand(JetSql.Translate(CommandText, marks), Connection.Sqlite)
            If m_tx IsNot Nothing Then cmd.Transaction = m_tx.Tx
            For i As Integer = 1 To marks
                cmd.Parameters.AddWithValue("@p" & i, JetSql.Value(Parameters(i - 1).Value))
            Next
            Return cmd
        End Function

        Public Function ExecuteNonQuery() As Integer
            Using cmd As SqliteCommand = Build()
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        Public Function ExecuteReader() As OleDbDataReader
            Return ExecuteReader(CommandBehavior.Default)
        End Function

        Public Function ExecuteReader(ByVal behavior As CommandBehavior) As OleDbDataReader
            Dim cmd As SqliteCommand = Build()
            Connection.OpenReader = New OleDbDataReader(cmd, cmd.ExecuteReader(behavior), Connection)
            Return Connection.OpenReader
        End Function

        Public Sub Dispose()
        End Sub
    End Class

    ''' <summary>
    ''' NULL reads as DBNull, DATETIME columns as DateTime and YESNO columns as Boolean (from -1/0).
    ''' Column names compare without case.
    ''' </summary>
    Public Class OleDbDataReader
        Private ReadOnly m_cmd As SqliteCommand
        Private ReadOnly m_rd As SqliteDataReader
        Private ReadOnly m_cn As OleDbConnection

        Friend Sub New(ByVal cmd As SqliteCommand, ByVal rd As SqliteDataReader, ByVal cn As OleDbConnection)
            m_cmd = cmd
            m_rd = rd
            m_cn = cn
        End Sub

        Public Function Read() As Boolean
            Return m_rd.Read()
        End Function

        Default Public ReadOnly Property Item(ByVal name As String) As Object
            Get
                Return m_rd.GetValue(m_rd.GetOrdinal(name))
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As Object
            Get
                Return m_rd.GetValue(index)
            End Get
        End Property

        Public ReadOnly Property HasRows As Boolean
            Get
                Return m_rd.HasRows
            End Get
        End Property

        Public ReadOnly Property FieldCount As Integer
            Get
                Return m_rd.FieldCount
            End Get
        End Property

        Public Function GetName(ByVal index As Integer) As String
            Return m_rd.GetName(index)
        End Function

        ''' <summary>With CommandBehavior.CloseConnection this also closes the connection.</summary>
        Public Sub Close()
            m_rd.Close()
            m_cmd.Dispose()
            If m_cn.OpenReader Is Me Then m_cn.OpenReader = Nothing
        End Sub
    End Class

    Public Class OleDbDataAdapter
        Public Property SelectCommand As OleDbCommand

        Public Sub New(ByVal sql As String, ByVal conn As OleDbConnection)
            SelectCommand = New OleDbCommand(sql, conn)
        End Sub

        ''' <summary>
        ''' As DbDataAdapter.Fill: a closed connection is opened for the fill and closed again, the
        ''' table is created or given the columns it lacks, and the rows are appended.
        ''' </summary>
        Public Function Fill(ByVal ds As DataSet, ByVal tableName As String) As Integer
            Dim cn As OleDbConnection = SelectCommand.Connection
            Dim wasClosed As Boolean = cn.State = ConnectionState.Closed
            If wasClosed Then cn.Open()
            Try
                Using cmd As SqliteCommand = SelectCommand.Build(), da As New SqliteDataAdapter(cmd)
                    Return da.Fill(ds, tableName)
                End Using
            Finally
                If wasClosed Then cn.Close()
            End Try
        End Function
    End Class

    ''' <summary>
    ''' Rewrites Jet SQL for SQLite in one pass that copies '...' literals and [names] unchanged:
    ''' "text" becomes 'text', #date# (month first, as Jet reads it) becomes 'yyyy-MM-dd HH:mm:ss',
    ''' true/false become -1/0, + (text join, Null if a part is Null) becomes ||, Left( becomes
    ''' JetLeft(, each ? becomes @p1, @p2, ... and ; is dropped.
    ''' </summary>
    Friend Module JetSql
        Function Translate(ByVal sql As String, ByRef marks As Integer) As String
            Dim sb As New StringBuilder
            Dim i, j As Integer
            marks = 0
            While i < sql.Length
                Dim c As Char = sql(i)
                Select Case c
                    Case "'"c, "["c
                        j = EndOf(sql, i, If(c = "["c, "]"c, c))
                        sb.Append(sql, i, j - i + 1)
                        i = j
                    Case """"c
                        j = EndOf(sql, i, c)
                        sb.Append("'").Append(sql.Substring(i + 1, j - i - 1).Replace("""""", """").Replace("'", "''")).Append("'")
                        i = j
                    Case "#"c
                        j = sql.IndexOf("#"c, i + 1)
                        Dim d As DateTime = DateTime.Parse(sql.Substring(i + 1, j - i - 1), CultureInfo.InvariantCulture)
                        sb.Append("'").Append(d.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)).Append("'")
                        i = j
                    Case "?"c
                        marks += 1
                        sb.Append("@p").Append(marks)
                    Case "+"c
                        sb.Append("||")
                    Case ";"c
                    Case Else
                        If Char.IsLetter(c) OrElse c = "_"c Then
                            j = i
                            While j < sql.Length AndAlso (Char.IsLetterOrDigit(sql(j)) OrElse sql(j) = "_"c)
                                j += 1
                            End While
                            Dim word As String = sql.Substring(i, j - i)
                            Select Case word.ToLowerInvariant()
                                Case "true"
                                    word = "-1"
                                Case "false"
                                    word = "0"
                                Case "left"
                                    If sql.Substring(j).TrimStart().StartsWith("(") Then word = "JetLeft"
                            End Select
                            sb.Append(word)
                            i = j - 1
                        Else
                            sb.Append(c)
                        End If
                End Select
                i += 1
            End While
            Return sb.ToString()
        End Function

        ' Index of the quote that closes the literal opened at i; a doubled quote stays inside.
        Private Function EndOf(ByVal sql As String, ByVal i As Integer, ByVal q As Char) As Integer
            Dim j As Integer = sql.IndexOf(q, i + 1)
            While q <> "]"c AndAlso j + 1 < sql.Length AndAlso sql(j + 1) = q
                j = sql.IndexOf(q, j + 2)
            End While
            Return j
        End Function

        ' Parameter values as Jet stores them: dates as the same text as #date#, True as -1.
        Function Value(ByVal v As Object) As Object
            If v Is Nothing Then Return DBNull.Value
            If TypeOf v Is DateTime Then Return CDate(v).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
            If TypeOf v Is Boolean Then Return If(CBool(v), -1, 0)
            Return v
        End Function
    End Module

    ''' <summary>Jet's InStr(start, text, find): 1-based, case-insensitive, 0 when absent, Null in gives Null.</summary>
    <SqliteFunction(Name:="InStr", Arguments:=3, FuncType:=FunctionType.Scalar)>
    Friend Class JetInStr
        Inherits SqliteFunction

        Public Overrides Function Invoke(ByVal args() As Object) As Object
            For Each a As Object In args
                If IsDBNull(a) Then Return DBNull.Value
            Next
            Return InStr(CInt(args(0)), CStr(args(1)), CStr(args(2)), CompareMethod.Text)
        End Function
    End Class

    ''' <summary>Jet's Left(text, n); Null gives Null.</summary>
    <SqliteFunction(Name:="JetLeft", Arguments:=2, FuncType:=FunctionType.Scalar)>
    Friend Class JetLeft
        Inherits SqliteFunction

        Public Overrides Function Invoke(ByVal args() As Object) As Object
            If IsDBNull(args(0)) Then Return DBNull.Value
            Return Strings.Left(CStr(args(0)), CInt(args(1)))
        End Function
    End Class
End Namespace
