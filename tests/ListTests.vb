''' <summary>
''' Drives the main form over a test archive to check the unprocessed list with its tick column and
''' tick buttons, the processed list with its status text, the Jet query rules the lists depend on,
''' and the dialogs for a missing or malformed database. OpenOn writes the version and turns verbose
''' dialogs off before creating the form, then shows it and points it at the archive; the other test
''' classes reuse it, and tests wanting dialogs switch verbose back on afterwards.
''' </summary>
Public Class ListTests

    ''' <summary>
    ''' Callers from the building-control tests pass "1.2" instead of the default version.
    ''' </summary>
    Friend Shared Function OpenOn(archive As Archive, Optional version As String = "1.3") As GUI.mainform
        SetSetting("Capture.Version", version)
        SetSetting("Resolution.Verbose", "False")
        Dim form As New GUI.mainform
        form.Show()
        form.txtDBlocation.Text = archive.Path
        Return form
    End Function

    <Fact>
    Public Sub RequireCaptureProcessingListsUnprocessedApplicationsTicked()
        Dim archive As New Archive
        Using form = OpenOn(archive)
            form.RibbonButton3.PerformClick()

            Dim grid = form.DataGrid1
            ' Two rows are the header and the single unprocessed record, matching "Retrieved 1
            ' records" in the status grid.
            Assert.Equal(2, grid.Rows.Count)
            ' Column 1 holds the tick; row 1 is the first record.
            Assert.True(CBool(grid.Cols(1)(1)))
            Assert.Equal("1001", grid(1, 2))
            Assert.Equal("Planning Application", grid(1, 3))
            Assert.Equal("Mr Smith", grid(1, 4))
            Assert.Equal("1 High St Northwind NW1 1AA", grid(1, 5))
            ' The description is expected cut to fifteen characters.
            Assert.Equal("Single storey r", grid(1, 6))
            Assert.Equal(New DateTime(2026, 12, 1, 10, 0, 0), grid(1, 7))
            Assert.Equal(3, CInt(grid(1, 8)))
            Assert.Equal("Retrieved 1 records awaiting processing", form.flxstatus(1, 2))
            Assert.Equal("10001", archive.Sql("SELECT templateid FROM archive WHERE serialnumber = '1001' AND is_PlanningApplication"))
        End Using
    End Sub

    <Fact>
    Public Sub RemoveAllAndAddAllUntickAndTickEveryRow()
        ' Putting 1002 back to 0 gives two unprocessed records, so three rows with the header.
        Dim archive As New Archive("UPDATE archive SET processed = 0 WHERE serialnumber = '1002';")
        Using form = OpenOn(archive)
            form.RibbonButton3.PerformClick()
            Dim grid = form.DataGrid1
            Assert.Equal(3, grid.Rows.Count)

            form.btnRemove.PerformClick()
            Assert.False(CBool(grid.Cols(1)(1)) Or CBool(grid.Cols(1)(2)))
            form.btnAdd.PerformClick()
            Assert.True(CBool(grid.Cols(1)(1)) And CBool(grid.Cols(1)(2)))
        End Using
    End Sub

    <Fact>
    Public Sub CaptureProcessedListsProcessedApplicationsWithStatusText()
        Dim archive As New Archive
        Using form = OpenOn(archive)
            form.RibbonButton5.PerformClick()

            Dim grid = form.DataGrid2
            Assert.Equal(2, grid.Rows.Count)
            Assert.Equal("1002", grid(1, 2))
            Assert.Equal("Submission generated", grid(1, 1))
            Assert.False(grid.Cols(9).Visible)
            Assert.Equal("Retrieved 1 records already processed.", form.flxstatus(1, 2))
        End Using
    End Sub

    <Fact>
    Public Sub JetRulesTheListsRestOn()
        ' A Null part blanks a + join; "unknown" matches 'Unknown'; only listed template ids show.
        Dim archive As New Archive("
INSERT INTO archive (serialnumber, is_PlanningApplication, fld2, fld3, fld4, fld5, created) VALUES ('1004', -1, 'Green', '3 Mill Ln', NULL, 'NW4 4DD', '2026-12-05 08:00:00');
INSERT INTO archive (serialnumber, templateid, fld1, fld2, created) VALUES ('1005', '99999', 'Dr', 'Black', '2026-12-06 08:00:00');")
        Using form = OpenOn(archive)
            form.RibbonButton3.PerformClick()

            Dim grid = form.DataGrid1
            ' The template id of 1005 is not one the list accepts, so only 1001 and 1004 follow
            ' the header.
            Assert.Equal(3, grid.Rows.Count)
            Assert.Equal("1004", grid(2, 2))
            ' 1004 has no fld1, so its name joined with + is blank rather than just the surname.
            Assert.Equal("", grid(2, 4))
            ' With fld4 Null the whole address is expected Null or Nothing, not a shortened
            ' string.
            Assert.True(IsDBNull(grid(2, 5)) OrElse grid(2, 5) Is Nothing)
        End Using
        Dim f As New GUI.functions
        f.UpdateSASField("1004", "Data Source=" & archive.Path)
        ' Only the date and hour of the stamp are compared, so the seconds between call and check
        ' don't matter.
        Assert.Equal(Now.ToString("yyyy-MM-dd HH"), archive.Sql("SELECT substr(SAS_ToProcess, 1, 13) FROM archive WHERE serialnumber = '1004'"))
    End Sub

    <Fact>
    Public Sub MissingDatabaseOrWrongFormatIsReported()
        Dim missing = Path.Combine(NewFolder(), "none.mdb")
        ' One archive lacks the archive table, the other its description column; both should be
        ' reported as wrongly formatted.
        Dim noTable As New Archive("DROP TABLE archive; CREATE TABLE other (x);")
        Dim noColumn As New Archive("ALTER TABLE archive DROP COLUMN description;")
        Using form = OpenOn(noTable)
            SetSetting("Resolution.Verbose", "True")
            For Each database In {missing, noTable.Path, noColumn.Path}
                form.txtDBlocation.Text = database
                Dim dialogs = AnswerDialogs(Sub() form.RibbonButton3.PerformClick())
                If database = missing Then
                    Assert.Contains("Database " & missing & " does not exist", dialogs(0))
                Else
                    ' Each dialog holding the message is reduced to it, so exactly one dialog is
                    ' required while text around the message is ignored.
                    Assert.Equal({"Database is not in correct format"}, dialogs.Select(Function(d) If(d.Contains("Database is not in correct format"), "Database is not in correct format", d)))
                End If
            Next
        End Using
    End Sub
End Class
