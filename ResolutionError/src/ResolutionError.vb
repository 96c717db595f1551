Imports System.Configuration.ConfigurationSettings
Imports Resolution.Common

Public Class ResolutionError

    ''' <summary>
    ''' Shows the error when Resolution.Verbose or v_OverrideVerbose is on, then always logs it. The
    ''' result is never set, so callers get Nothing.
    ''' </summary>
    Public Shared Function detailedError(ByVal Msg As String, ByVal where As String, Optional ByVal v_OverrideVerbose As Boolean = False) As Object
        '****************************************
        'discription:   Handles all Module errors and the writing of errors to the errlog.
        '****************************************

        Dim l_verbose As Boolean
        Dim l_logfilelocation As String
        Dim l_systemname As String
        Dim o_error As Object
        Dim l_frmerror As DisplayError

        Try
            ' Any setting that fails Boolean conversion lands in the Catch, which turns the dialog
            ' on.
            l_verbose = AppSettings.Item("Resolution.Verbose")
        Catch
            l_verbose = True
        End Try

        ''if on screen mode is on then build a message box
        If l_verbose Or v_OverrideVerbose Then
            l_frmerror = New DisplayError
            l_frmerror.LblWhereErrorOccured.Text = where
            l_frmerror.LblDetailedErrorMsg.Text = Msg
            ' Blocks until the user responds, so the log is written after the dialog closes.
            l_frmerror.ShowDialog()
            l_frmerror.Dispose()
        End If
        l_logfilelocation = AppSettings.Item("ErrorFileLocation")
        ' In VB a missing key (Nothing) also equals "", so it too gets the default.
        If l_logfilelocation = "" Then
            l_logfilelocation = "C:/program files/resolution/"
        End If

        l_systemname = AppSettings.Item("SystemName")
        If l_systemname = "" Then
            l_systemname = "General"
        End If

        ' Declared as Object, so WriteError is bound at run time.
        o_error = New RSObject("Error", l_logfilelocation, l_systemname)
        o_error.WriteError(Msg + " " + vbCrLf + where)
        o_error = Nothing

    End Function
    Public Shared Function WriteErrorOnly(ByVal Msg As String, ByVal where As String) As String
        '****************************************
        'discription:   writes the error to the error file with out informing the user in any way
        '****************************************
        Dim l_logfilelocation As String
        Dim l_systemname As String
        Dim o_error As Object

        l_logfilelocation = AppSettings.Item("ErrorFileLocation")
        If l_logfilelocation = "" Then
            l_logfilelocation = "C:/program files/resolution/"
        End If

        l_systemname = AppSettings.Item("SystemName")
        If l_systemname = "" Then
            l_systemname = "General"
        End If

        o_error = New RSObject("Error", l_logfilelocation, l_systemname)
        o_error.WriteError(Msg + " " + vbCrLf + where)
        o_error = Nothing

        ' Gives back the folder actually used, including the default.
        Return l_logfilelocation
    End Function
End Class
