Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' The test's own SMTP server on the loopback: it accepts every message and keeps its raw text.
''' </summary>
Public Class SmtpListener
    Implements IDisposable

    ''' <summary>
    ''' Port 0 lets the system pick a free port, read back through Server.
    ''' </summary>
    Private ReadOnly m_listener As New TcpListener(IPAddress.Loopback, 0)
    ''' <summary>
    ''' Filled from the serving thread under SyncLock on the list itself.
    ''' </summary>
    Public ReadOnly Messages As New List(Of String)

    Public Sub New()
        m_listener.Start()
        ' A background thread does not keep the test process alive once the tests end.
        Dim thread As New Threading.Thread(AddressOf Serve) With {.IsBackground = True}
        thread.Start()
    End Sub

    Public ReadOnly Property Server As String
        Get
            Return "127.0.0.1:" & CType(m_listener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    ''' <summary>
    ''' Serves one client at a time, answering each command line and storing the body of each DATA.
    ''' </summary>
    Private Sub Serve()
        Try
            Do
                Using client = m_listener.AcceptTcpClient(), stream = client.GetStream(), reader As New StreamReader(stream), writer As New StreamWriter(stream) With {.AutoFlush = True, .NewLine = vbCrLf}
                    writer.WriteLine("220 localhost")
                    Dim line = reader.ReadLine()
                    ' The session ends on QUIT or when the client closes the connection.
                    Do While line IsNot Nothing AndAlso Not line.StartsWith("QUIT")
                        If line.StartsWith("DATA") Then
                            writer.WriteLine("354 go on")
                            Dim message As New Text.StringBuilder
                            line = reader.ReadLine()
                            ' The body runs until a line holding a single dot, which is not
                            ' stored.
                            Do Until line = "."
                                message.AppendLine(line)
                                line = reader.ReadLine()
                            Loop
                            SyncLock Messages
                                Messages.Add(message.ToString())
                            End SyncLock
                        End If
                        ' Every command gets 250, including the end of a DATA body.
                        writer.WriteLine("250 ok")
                        line = reader.ReadLine()
                    Loop
                    writer.WriteLine("221 bye")
                End Using
            Loop
        Catch ex As Exception
            ' The listener was stopped.
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_listener.Stop()
    End Sub
End Class
