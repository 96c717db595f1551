' Reports an error by optionally showing it in a modal dialog and then appending it to an
' Error.Log file, or appends it without the dialog. The log folder and root name come from
' application settings, with defaults when a setting is missing or empty.
Namespace GUI
Public Class ResolutionError
    Public Sub New()
    End Sub

    Public Shared Sub detailedError(ByVal Msg As String, ByVal where As String, Optional ByVal v_OverrideVerbose As Boolean = False)
        'verbose mode is set to true o implemented
        Dim l_Verbose As Boolean
        Try
            ' An unconvertible setting such as abc throws and falls back to True, so verbose mode
            ' is on unless the setting is False or 0.
            l_Verbose = CBool(System.Configuration.ConfigurationManager.AppSettings("Resolution.Verbose"))
        Catch
            l_Verbose = True
        End Try

        ' ShowDialog blocks, so the log entry below is written only after the user closes the
        ' dialog.
        If l_Verbose = True Or v_OverrideVerbose Then
            Dim Disp As New DisplayError
            Disp.LblWhereErrorOccured.Text = where
            Disp.LblDetailedErrorMsg.Text = Msg
            Disp.ShowDialog()
            Disp.Dispose()
        End If

        Dim ResError As RSObject

        Dim l_strDirectory As String = System.Configuration.ConfigurationManager.AppSettings("ErrorFileLocation")
        ' A missing key counts as empty too, since VB compares Nothing equal to an empty string.
        If l_strDirectory = "" Then
            l_strDirectory = "C:/program files/resolution/"
        End If
        Dim l_strName As String = System.Configuration.ConfigurationManager.AppSettings("SystemName")
        If l_strName = "" Then
            l_strName = "General"
        End If

        ' Writes to Error.Log in that folder; the name becomes the root element only when the file
        ' is new.
        ResError = New RSObject("Error", l_strDirectory, l_strName)
        ResError.WriteError(Msg & " " & vbCrLf & where)
        ResError = Nothing

    End Sub

    Public Shared Function WriteErrorOnly(ByVal Msg As String, ByVal where As String) As String
        Dim ResError As RSObject
        Dim l_strDirectory As String = System.Configuration.ConfigurationManager.AppSettings("ErrorFileLocation")
        If l_strDirectory = "" Then
            l_strDirectory = "C:/program files/resolution/"
        End If
        Dim l_strName As String = System.Configuration.ConfigurationManager.AppSettings("SystemName")
        If l_strName = "" Then
            l_strName = "General"
        End If
        ResError = New RSObject("Error", l_strDirectory, l_strName)
        ResError.WriteError(Msg & " " & vbCrLf & where)
        ResError = Nothing
        ' Returns the folder actually used, after any default substitution.
        Return l_strDirectory
    End Function

End Class
End Namespace
