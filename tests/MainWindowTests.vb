Public Class MainWindowTests

    <Fact>
    Public Sub MainWindowShowsTitleStatusRowsAndMissingDatabaseInCoral()
        SetSetting("Resolution.Verbose", "False")
        SetSetting("Capture.DefaultDatabaseLocation", Path.Combine(NewFolder(), "missing.mdb"))
        SetSetting("Capture.ChooseDataBase", "True")
        SetSetting("Capture.Version", "1.3")

        Using form As New GUI.mainform
            form.Show()
            Assert.Equal("Capture System - Planning Department - Northwind Council", form.Text)
            Assert.Equal(form.Text, form.flxstatus(1, 2))
            Assert.Equal(form.lblVersion.Text, form.flxstatus(form.flxstatus.Rows.Count - 1, 2))
            Assert.StartsWith("Code Version ", form.lblVersion.Text)
            Assert.EndsWith("(1.3)", form.lblVersion.Text)
            Assert.Equal(Color.Coral, form.GroupBox3.BackColor)
            Assert.True(form.txtDBlocation.Visible)
            Assert.False(form.lblDBlocation.Visible)
        End Using
    End Sub
End Class
