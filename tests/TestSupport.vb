Imports System.Configuration

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Settings and dialogs for the tests: the program reads App.config (linked as this assembly's
''' config), and its dialogs are modal, so a timer answers them while the code under test runs.
''' </summary>
Module TestSupport

    Sub SetSetting(key As String, value As String)
        Dim config = ConfigurationManager.OpenMappedExeConfiguration(New ExeConfigurationFileMap With {.ExeConfigFilename = AppDomain.CurrentDomain.SetupInformation.ConfigurationFile}, ConfigurationUserLevel.None)
        config.AppSettings.Settings.Remove(key)
        config.AppSettings.Settings.Add(key, value)
        config.Save()
        Reload()
    End Sub

    ''' <summary>Takes the settings as the program ships them: the App.exe.config that the build put beside App.exe.</summary>
    Sub UseShippedSettings()
        File.Copy("App.exe.config", AppDomain.CurrentDomain.SetupInformation.ConfigurationFile, True)
        Reload()
    End Sub

    Private Sub Reload()
        ConfigurationManager.RefreshSection("appSettings")
        ' Mono keeps the configuration it read first: drop it so that the saved file is read again.
        Dim system = GetType(ConfigurationManager).GetField("configSystem", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing)
        system.GetType().GetField("cfg", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)?.SetValue(system, Nothing)
    End Sub

    Function NewFolder() As String
        Dim folder = Path.Combine(Path.GetTempPath(), "capture-tests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>Runs the action, closing each modal dialog it opens; returns the dialogs' texts.</summary>
    Function AnswerDialogs(action As Action) As List(Of String)
        Dim texts As New List(Of String)
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick, Sub()
                                   For Each dialog In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Modal).ToList()
                                       Try
                                           texts.Add(AllText(dialog))
                                       Catch ex As Exception
                                           texts.Add(dialog.Text)
                                       End Try
                                       dialog.Close()
                                   Next
                               End Sub
        timer.Start()
        Try
            action()
        Finally
            timer.Stop()
        End Try
        Return texts
    End Function

    Private Function AllText(control As Control) As String
        Return control.Text & " " & String.Join(" ", control.Controls.Cast(Of Control)().Select(AddressOf AllText))
    End Function
End Module
