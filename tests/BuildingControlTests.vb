Imports System.Xml.Linq

Public Class BuildingControlTests

    ''' <summary>
    ''' Gives serial 1003 two drawing rows and adds a building-notice row 1007 whose commencement
    ''' date is no real date and whose image name holds a space; the first test expects a blank date
    ''' and an underscore in the CAB name.
    ''' </summary>
    Private Const Applications As String = "
INSERT INTO archive (serialnumber, description, drawingnumber, created, imagereference)
  VALUES ('1003', 'Floor plans', 'P1', '2026-12-04 12:00:00', '1003-2.tif'), ('1003', 'Sections', 'P2', '2026-12-04 12:00:00', '1003-3.tif');
INSERT INTO archive (serialnumber, is_buildingnotice, APP_SURNAME, commencement_date, created, imagereference)
  VALUES ('1007', -1, 'Grey', '11/11/1111', '2026-12-08 09:00:00', '1007 1.tif');"

    ''' <summary>A form on version 1.2 over the archive, its images made in a folder of their own.</summary>
    Private Shared Function OpenOn(archive As Archive, smtpServer As String) As GUI.mainform
        Dim images = NewFolder()
        ' Each image the tests' rows refer to gets a small text file, so packing has something to
        ' read.
        For Each name In {"1003-1.tif", "1003-2.tif", "1003-3.tif", "1007 1.tif", "1008-1.tif"}
            File.WriteAllText(Path.Combine(images, name), "image " & name)
        Next
        ' The trailing slash matters because a later test builds an image path by appending a name
        ' straight onto this setting.
        SetSetting("Capture.FileLocation", images & "/")
        SetSetting("Capture.Storage.Location", NewFolder())
        SetSetting("Capture.smtpserver", smtpServer)
        Dim form = ListTests.OpenOn(archive, "1.2")
        ' Listing unprocessed applications here leaves the grid filled and ticked, so each test
        ' can run the process at once.
        form.RibbonButton3.PerformClick()
        Return form
    End Function

    <Fact>
    Public Sub RunCaptureProcessPackagesAndMailsEachTickedApplication()
        Dim archive As New Archive(Applications)
        Using mail As New SmtpListener, form = OpenOn(archive, mail.Server)
            ' Three rows are the header plus one row each for 1003 and 1007.
            Assert.Equal(3, form.DataGrid1.Rows.Count)
            Assert.Equal("Full Plans Submission", form.DataGrid1(1, 3))
            form.RibbonButton4.PerformClick()

            Dim storage = Configuration.ConfigurationManager.AppSettings("Capture.Storage.Location")
            Dim fullPlans = XDocument.Load(Path.Combine(storage, "generatedoutput", "1003", "{NWC-999-1003}.XML")).Root
            Assert.Equal("Brown", fullPlans.Element("Details").Element("APP_SURNAME").Value)
            ' The first document has no drawing number, so ?.Value yields Nothing and the joined
            ' text ends in a bare bar: "1003-1.tif|1003-1.CAB|".
            Assert.Equal({"1003-1.tif|1003-1.CAB|", "1003-2.tif|1003-2.CAB|P1", "1003-3.tif|1003-3.CAB|P2"}, fullPlans.Elements("Document").Select(Function(d) d.Element("FileName").Value & "|" & d.Element("CABFilename").Value & "|" & d.Element("DrawingNumber")?.Value))
            Dim notice = XDocument.Load(Path.Combine(storage, "generatedoutput", "1007", "{NWC-999-1007}.XML")).Root
            Assert.Equal("", notice.Element("Details").Element("COMMENCEMENT_DATE").Value)
            Assert.Equal("1007_1.CAB", notice.Element("Document").Element("CABFilename").Value)
            Assert.True(File.Exists(Path.Combine(Configuration.ConfigurationManager.AppSettings("Capture.WorkingFolder"), "1003-2.CAB")))

            Assert.Equal(2, mail.Messages.Count)
            Dim first = mail.Messages(0)
            Assert.Contains("Subject: {NWC-999-1003}", first)
            Assert.Contains("To: buildingcontrol@localhost", first)
            For Each attachment In {"{NWC-999-1003}.XML", "1003-1.CAB", "1003-2.CAB", "1003-3.CAB"}
                ' Quotes are stripped so the check holds whether or not the MIME headers quote the
                ' attachment name.
                Assert.Contains("name=" & attachment, first.Replace("""", ""))
            Next
            ' With rows at -1 or 0, a maximum of -1 means every row of both serials was marked;
            ' one row left at 0 would give "0".
            Assert.Equal("-1", archive.Sql("SELECT max(processed) FROM archive WHERE serialnumber IN ('1003', '1007')"))
            Assert.Equal(1, form.DataGrid1.Rows.Count)
        End Using
    End Sub

    <Fact>
    Public Sub WithTheMailServerDownNothingIsMarkedProcessed()
        Dim archive As New Archive(Applications)
        ' Disposing at once stops the listener, so its address has no server behind it and every
        ' send fails.
        Dim closed As New SmtpListener
        closed.Dispose()
        Using form = OpenOn(archive, closed.Server)
            form.RibbonButton4.PerformClick()

            ' A maximum of "0" shows that not every row was marked.
            Assert.Equal("0", archive.Sql("SELECT max(processed) FROM archive WHERE serialnumber IN ('1003', '1007')"))
            Assert.Equal(3, form.DataGrid1.Rows.Count)
        End Using
    End Sub

    <Fact>
    Public Sub ARowWithNoSupportedFlagIsReportedAndNotSent()
        Dim archive As New Archive("INSERT INTO archive (serialnumber, templateid, created, imagereference) VALUES ('1008', '52001', '2026-12-09 09:00:00', '1008-1.tif');")
        Using mail As New SmtpListener, form = OpenOn(archive, mail.Server)
            ' Set after OpenOn, which turns verbose off, so the report shows as a dialog.
            SetSetting("Resolution.Verbose", "True")
            Dim dialogs = AnswerDialogs(Sub() form.RibbonButton4.PerformClick())

            Assert.Contains("Application type not currently supported", dialogs(0))
            ' One minimum per serial in order: 1003 fully processed (-1), 1008 still at 0.
            Assert.Equal("-1" & vbLf & "0", archive.Sql("SELECT min(processed) FROM archive WHERE serialnumber IN ('1003', '1008') GROUP BY serialnumber ORDER BY serialnumber"))
            Assert.Equal(1, mail.Messages.Count)
        End Using
    End Sub

    <Fact>
    Public Sub AnImageThatCannotBePackedLeavesTheNextApplicationToBeProcessed()
        Dim archive As New Archive(Applications)
        Using mail As New SmtpListener, form = OpenOn(archive, mail.Server)
            File.Delete(Configuration.ConfigurationManager.AppSettings("Capture.FileLocation") & "1003-2.tif")
            ' AnswerDialogs closes the dialog the failed packing raises, which would otherwise
            ' block the run.
            AnswerDialogs(Sub() form.RibbonButton4.PerformClick())

            ' 1003 stays at 0 while 1007, after it, is still processed and is the one mail sent.
            Assert.Equal("0" & vbLf & "-1", archive.Sql("SELECT max(processed) FROM archive WHERE serialnumber IN ('1003', '1007') GROUP BY serialnumber ORDER BY serialnumber"))
            Assert.Equal(1, mail.Messages.Count)
        End Using
    End Sub
    <Fact>
    Public Sub CheckDocumentNameReplacesSpacesQuotesAndDotsAndKeepsFiftyCharacters()
        ' Spaces, the apostrophe and every dot but the extension's become underscores.
        Assert.Equal("My_file_v2_O_Neil.docx", GUI.SAPApplication.CheckDocumentName("My file.v2.O'Neil.docx"))
        ' Sixty characters plus ".docx" are cut to forty-five plus ".docx", fifty in all.
        Assert.Equal(New String("a"c, 45) & ".docx", GUI.SAPApplication.CheckDocumentName(New String("a"c, 60) & ".docx"))
        ' When the extension alone runs past fifty characters, an empty name is expected.
        Assert.Equal("", GUI.SAPApplication.CheckDocumentName("a." & New String("x"c, 60)))
    End Sub
End Class
