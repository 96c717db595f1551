' Writes timestamped, indented trace lines to text files kept per user and per day under a
' configured log directory. Trace gets its folder from GetTraceDir, writes a header when a file is
' new, then appends one line, and can copy that line into a shared information log. Indent and
' Outdent change a shared depth that later Trace calls show as leading spaces, and AppTrace sets
' it back to zero. Settings come from appSettings, with built-in defaults when a setting is
' absent.
#Region "Imports"

Imports System
Imports System.Diagnostics
Imports System.IO
Imports System.Net.Mail
Imports System.Configuration

#End Region

Namespace GUI
Public Class Tracer

#Region "Private Declarations"

    ''' <summary>
    ''' Nesting depth shared by every caller in the process; Trace prints two spaces for each level.
    ''' </summary>
    Private Shared m_indent As Long

#End Region


    ''' <summary>
    ''' Restart the trace Log. This is usefull for any interested components
    ''' that need to create a Trace from the start.
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub AppTrace() 'Restart the trace Log
        m_indent = 0
    End Sub

#Region "Trace the message"

    ''' <summary>
    ''' Trace the message if required
    ''' </summary>
    ''' <param name="msg">Message to be trace.</param>
    ''' <param name="v_stacktrace">Boolean. Normally True.</param> 
    ''' <param name="v_filename">If passed then the trace will be placed here.</param>   
    ''' <param name="v_AddToGeneric">If True the message is also written to the information log.</param>   
    ''' 
    Public Shared Sub Trace(ByVal msg As String, Optional ByVal v_stacktrace As Boolean = True, Optional ByVal v_filename As String = "", Optional ByVal v_AddToGeneric As Boolean = False)

        Dim indentSpace As String
        Dim traceMessage As String
        Dim traceFileName As String

        ' Only IOException is caught here, so a failed write is dropped silently while other
        ' exceptions still reach the caller.
        Try
            Dim v_regno As Integer = 999
            Dim v_username As String = "Unknown"

            Dim genericFileName As String = ""
            Dim message As String

            ' An empty v_filename selects WW.TRC.txt; a name such as "Errors" gives WW.Errors.txt
            ' in the same dated folder.
            If v_filename = "" Then
                traceFileName = GetTraceDir(v_username) & "\WW.TRC.txt"
            Else
                traceFileName = GetTraceDir(v_username) & "\WW." & v_filename & ".txt"
            End If

            If v_AddToGeneric Then
                genericFileName = GetTraceDir(v_username) & "\Information.txt"

                ' The header is written only when the file does not exist yet, and because the
                ' folder is dated, each day begins a new file.
                If Not File.Exists(genericFileName) Then
                    Dim writer As StreamWriter = File.CreateText(genericFileName)
                    writer.Write("Information Log for " & FormatDateTime(Today, DateFormat.LongDate) & vbNewLine)
                    writer.Write("Capture 2008 DLL version: " & FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly().Location).FileVersion & vbNewLine)
                    CloseWriter(writer)
                End If
            End If


            'Create a file to write to.
            If Not File.Exists(traceFileName) Then
                Dim writer As StreamWriter = File.CreateText(traceFileName)
                writer.Write("Trace Log " & Format(Now, "") & vbNewLine)
                writer.Write("Capture 2008 DLL version: " & FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly().Location).FileVersion & vbNewLine)
                writer.Write("User ID : " & v_regno & " (" & v_username & ")" & vbNewLine & vbNewLine)
                CloseWriter(writer)
            End If

            ' With a depth of 3 this gives six spaces, placed just before msg.
            indentSpace = Space(CInt(m_indent * 2))

            If v_stacktrace Then
                Dim trace As StackTrace = New StackTrace(True)

                ' Frame 1 is the method that called Trace, so the name and line number point at
                ' the logging code; the line number is 0 when no debug symbols are available.
                Dim frame As StackFrame = trace.GetFrame(1) ' 0 is here, 1 is parent, ...
                traceMessage = Now.ToString("HH:mm:ss") & " : Method Name: " & frame.GetMethod().Name & ", Line Number: " & frame.GetFileLineNumber() & ". " & indentSpace & msg
            Else
                traceMessage = Now.ToString("HH:mm:ss") & " : ~ " & indentSpace & msg
            End If

            ' Each call opens, appends and closes the file, so no handle stays open between calls.
            Dim sw As StreamWriter = File.AppendText(traceFileName)
            sw.WriteLine(traceMessage)
            CloseWriter(sw)

            If v_AddToGeneric Then
                message = Now.ToString("HH:mm:ss") & " ~ " & indentSpace & msg
                sw = File.AppendText(genericFileName)
                sw.WriteLine(message)
                CloseWriter(sw)
            End If

        Catch ex As IOException
        End Try
    End Sub
#End Region

#Region " Tracer Utility functions"
    Public Shared Sub Indent()
        m_indent += 1
    End Sub

    Public Shared Sub Outdent()
        ' Keeps the depth at zero or above, because Space throws for a negative count.
        If m_indent > 0 Then
            m_indent -= 1
        End If
    End Sub

    ' Get the log directory
    Public Shared Function GetTraceDir(ByVal v_username As Object) As String
        Dim logDir As String = GetWWACSetting("LogDir", "C:\")
        ' Adds a trailing backslash when the setting lacks one.
        If logDir.Substring(logDir.Length - 1) <> "\" Then
            logDir &= "\"
        End If

        logDir = Path.Combine(logDir, CStr(v_username))
        logDir = Path.Combine(logDir, Now.ToString("yyyyMMdd"))

        If Not Directory.Exists(logDir) Then
            Directory.CreateDirectory(logDir)
        End If
        Return logDir
    End Function

    Public Shared Function GetSysErrorText() As String
        Return GetWWACSetting("SysErrorText", "A system error has occurred. Please contact Northwind Helpdesk. 01632 960000")
    End Function

    Private Shared Function GetWWACSetting(ByVal setting As String, ByVal defaultValue As String) As String
        ' A missing key returns Nothing, which VB compares as equal to "", so both missing and
        ' empty settings use defaultValue.
        Return If((ConfigurationManager.AppSettings(setting) <> ""), ConfigurationManager.AppSettings(setting), defaultValue)
    End Function

    Private Shared Sub CloseWriter(ByVal _writer As StreamWriter)
        _writer.Flush()
        _writer.Close()
    End Sub

#End Region

End Class
End Namespace
