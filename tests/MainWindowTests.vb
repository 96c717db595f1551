''' <summary>
''' Checks the main window on its own: its title and status rows, the colour of the database box for
''' a missing versus an existing file, the choose-database button, the scanning button's log line
''' and the exit button. Each test writes its settings before creating the form; all but the exit
''' test dispose the form themselves, while that test expects the form to close itself.
''' </summary>
Public Class MainWindowTests

    <Fact>
    Public Sub MainWindowShowsTitleStatusRowsAndMissingDatabaseInCoral()
        SetSetting("Resolution.Verbose", "False")
        ' A default database that does not exist makes the form start with the coral warning.
        SetSetting("Capture.DefaultDatabaseLocation", Path.Combine(NewFolder(), "missing.mdb"))
        SetSetting("Capture.ChooseDataBase", "True")
        SetSetting("Capture.Version", "1.3")

        Using form As New GUI.mainform
            form.Show()
            Assert.Equal("Capture System - Planning Department - Northwind Council", form.Text)
            Assert.Equal(form.Text, form.flxstatus(1, 2))
            ' The last status row repeats the version label.
            Assert.Equal(form.lblVersion.Text, form.flxstatus(form.flxstatus.Rows.Count - 1, 2))
            Assert.StartsWith("Code Version ", form.lblVersion.Text)
            Assert.EndsWith("(1.3)", form.lblVersion.Text)
            Assert.Equal(Color.Coral, form.GroupBox3.BackColor)
            Assert.True(form.txtDBlocation.Visible)
            Assert.False(form.lblDBlocation.Visible)
        End Using
    End Sub
    <Fact>
    Public Sub ChooseDatabaseTakesTheChosenPathAndChecksIt()
        Dim archive As New Archive
        ' The form opens on one archive, and the file dialog is expected to hand back the other.
        Using form = ListTests.OpenOn(New Archive)
            form.txtDBlocation.Text = Path.Combine(NewFolder(), "missing.mdb")
            Assert.Equal(Color.Coral, form.GroupBox3.BackColor)
            ' AnswerDialogs closes the open-file dialog; the preset FileName is expected to be
            ' taken as the choice.
            form.OpenFileDialog1.FileName = archive.Path

            Dim dialogs = AnswerDialogs(Sub() form.BtnChooseDB.PerformClick())

            Assert.True(form.BtnChooseDB.Visible)
            Assert.Single(dialogs)
            Assert.Equal(archive.Path, form.txtDBlocation.Text)
            ' The box turns white once the chosen file exists.
            Assert.Equal(Color.White, form.GroupBox3.BackColor)
        End Using
    End Sub

    <Fact>
    Public Sub ScanningStartsTheScanningProgramWithTheDatabaseAndWaits()
        Dim database = Path.Combine(NewFolder(), "scans.mdb")
        SetSetting("Capture.DefaultDatabaseLocation", database)
        ' Deleted first so the assertion can match only this run's line.
        File.Delete("capturepro.log")
        Using form As New GUI.mainform
            form.Show()
            form.RibbonButton1.PerformClick()
        End Using
        Assert.Contains("scanning program started for " & database, File.ReadAllText("capturepro.log"))
    End Sub

    <Fact>
    Public Sub ExitApplicationClosesTheMainWindow()
        SetSetting("Resolution.Verbose", "False")
        Dim form As New GUI.mainform
        form.Show()
        form.RibbonButton2.PerformClick()
        Assert.Empty(Application.OpenForms)
        ' The quit that Exit leaves would end the next test's first dialog at once.
        Application.DoEvents()
    End Sub
End Class
