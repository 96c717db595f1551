Imports System.Xml.Linq

Public Class PlanningTests

    ''' <summary>
    ''' A second planning application, 1006, which the test unticks so it must come through
    ''' untouched.
    ''' </summary>
    Private Const SecondApplication As String = "
INSERT INTO archive (serialnumber, is_PlanningApplication, fld1, fld2, fld3, fld4, fld5, fld6, created, imagereference, cabfilename)
  VALUES ('1006', -1, 'Ms', 'White', '6 Park Rd', 'Northwind', 'NW6 6FF', 'Loft conversion', '2026-12-07 10:00:00', '1006-1.tif', 'F1006.CAB');"

    <Fact>
    Public Sub RunCaptureProcessTurnsTheTickedPlanningApplicationIntoItsXmlFiles()
        ' The shipped settings give the real storage and log locations the assertions read.
        UseShippedSettings()
        Dim storage = Configuration.ConfigurationManager.AppSettings("Capture.Storage.Location")
        ' Starting a second early lets a log written within the same second still count as new.
        Dim started = Now.AddSeconds(-1)
        ' Old output is removed so every file loaded below comes from this run.
        If Directory.Exists(storage) Then Directory.Delete(storage, True)
        Dim archive As New Archive(SecondApplication)
        Using form = ListTests.OpenOn(archive)
            form.RibbonButton3.PerformClick()
            Assert.Equal("1006", form.DataGrid1(2, 2))
            ' Row 2 is 1006; unticking it leaves 1001 as the only application to process.
            form.DataGrid1.SetCellCheck(2, 1, C1.Win.C1FlexGrid.CheckEnum.Unchecked)
            ' Dates are stored as they are also where the day comes first.
            Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-GB")
            form.RibbonButton4.PerformClick()
            ' The culture is put back so the date formats used in the assertions below stay fixed.
            Threading.Thread.CurrentThread.CurrentCulture = Globalization.CultureInfo.InvariantCulture

            Dim folder = Path.Combine(storage, "GeneratedOutput", "1001")
            Dim application = XDocument.Load(Path.Combine(folder, "NWC-999-1001.XML")).Root
            Assert.Equal("Mr", application.Element("Applicant").Element("Title").Value)
            Assert.Equal("NW1 1AA", application.Element("SiteLocation").Element("PostCode").Value)
            Assert.Equal("1001", application.Element("RefNum").Value)
            ' The formatted number is "DC-" and the serial padded to eight digits.
            Assert.Equal("DC-00001001", application.Element("FormattedRefNum").Value)
            Assert.Equal("NWC-999-1001.XML", application.Element("FileName").Value)
            ' Empty FileName entries are dropped before the three images are compared.
            Assert.Equal({"1001-1.tif", "1001-2.tif", "1001-3.tif"}, application.Descendants("FileAttachment").Select(Function(a) a.Element("FileName").Value).Where(Function(n) n <> ""))

            Dim wrapper = XDocument.Load(Path.Combine(folder, "Planning.XML")).Root
            Assert.Equal("NWC-999-1001.XML", wrapper.Element("ProposalXML").Element("FileName").Value)
            Assert.Equal("DC-00001001", wrapper.Element("FormattedRefNum").Value)
            Assert.Equal("Smith", wrapper.Element("Applicant").Element("ApplicantName").Value)
            ' The first image is the application form; the remaining two become attachments with
            ' their descriptions and drawing numbers.
            Assert.Equal("1001-1.tif", wrapper.Element("PlanningApplication").Element("ApplicationForm").Element("FileName").Value)
            Assert.Equal({"1001-2.tif|Site plan|D1", "1001-3.tif|Elevations|D2"}, wrapper.Element("FileAttachments").Elements("FileAttachment").Select(Function(a) a.Element("FileName").Value & "|" & a.Element("Description").Value & "|" & a.Element("DrawingNumber").Value))

            ' Five rows are the three original rows plus two new ones recording the generated
            ' files; all are marked processed with SAS_Status 1.
            Assert.Equal("-1|1|5", archive.Sql("SELECT min(processed), min(SAS_Status), count(*) FROM archive WHERE serialnumber = '1001'"))
            Dim written = storage & "\GeneratedOutput\1001\"
            ' The two new rows, in recordid order, carry each XML file's description and full
            ' path.
            Assert.Equal("FullplanningXML|" & written & "NWC-999-1001.XML" & vbLf & "PlanningXML|" & written & "Planning.XML", archive.Sql("SELECT description, filename FROM archive WHERE serialnumber = '1001' AND templateid = '40001' ORDER BY recordid"))
            Dim today = Now.ToString("yyyy-MM-dd")
            ' All five rows get today's processed and SAS stamps, but only the two new rows are
            ' created today.
            Assert.Equal("5|5|2", archive.Sql("SELECT sum(date(processedwhen) = '" & today & "'), sum(date(SAS_ToProcess) = '" & today & "'), sum(date(created) = '" & today & "') FROM archive WHERE serialnumber = '1001'"))
            ' 1006 keeps processed 0 and an empty SAS_Status, and no folder is made for it.
            Assert.Equal("0|", archive.Sql("SELECT processed, SAS_Status FROM archive WHERE serialnumber = '1006'"))
            Assert.False(Directory.Exists(Path.Combine(storage, "GeneratedOutput", "1006")))

            ' Some file under the log folder must have been written since the test began.
            Assert.Contains(Directory.GetFiles(Configuration.ConfigurationManager.AppSettings("LogDir"), "*", SearchOption.AllDirectories), Function(f) File.GetLastWriteTime(f) >= started)
            ' The trace sits in an "Unknown" folder under today's date; the last line naming
            ' FullplanningXML is checked for the method that wrote it.
            Dim traced = File.ReadAllLines(Path.Combine(Configuration.ConfigurationManager.AppSettings("LogDir"), "Unknown", Now.ToString("yyyyMMdd"), "WW.TRC.txt")).Last(Function(l) l.Contains("(FullplanningXML)"))
            Assert.Contains("Method Name: ApplicationSubmission,", traced)
            ' After processing the grid holds the header and 1006 alone.
            Assert.Equal(2, form.DataGrid1.Rows.Count)
            Assert.Equal("1006", form.DataGrid1(1, 2))
            form.RibbonButton5.PerformClick()
            Assert.Equal("1001", form.DataGrid2(1, 2))
            Assert.Equal("Submission generated", form.DataGrid2(1, 1))

            ' After choosing another database, processing reads and marks that one.
            Dim other As New Archive
            ' Pointing the form at a fresh archive and listing again must make processing read and
            ' mark that archive, not the first.
            form.txtDBlocation.Text = other.Path
            form.RibbonButton3.PerformClick()
            form.RibbonButton4.PerformClick()
            Assert.Equal("-1", other.Sql("SELECT min(processed) FROM archive WHERE serialnumber = '1001'"))
        End Using
    End Sub
End Class

''' <summary>
''' Each test here changes the metadata with Archive.UseMetaData; xUnit disposes the class after
''' every test, and Dispose points the metadata location back at metadata.mdb.
''' </summary>
Public Class PlanningFailureTests
    Implements IDisposable

    <Fact>
    Public Sub AFormWhoseTemplateIsMissingIsTracedAndLeftUnprocessed()
        Dim logs = NewFolder()
        ' A log folder of its own keeps the search below to this test's traces.
        SetSetting("LogDir", logs)
        SetSetting("Capture.Storage.Location", NewFolder())
        Archive.UseMetaData("UPDATE ApplicationForms SET XMLDocumentTemplate = 'missing.xml';")
        Dim scanned As New Archive
        Using form = ListTests.OpenOn(scanned)
            form.RibbonButton3.PerformClick()
            form.RibbonButton4.PerformClick()

            ' A maximum of 0 and still three rows: nothing was marked and no output rows were
            ' added.
            Assert.Equal("0|3", scanned.Sql("SELECT max(processed), count(*) FROM archive WHERE serialnumber = '1001'"))
            Assert.Equal("1001", form.DataGrid1(1, 2))
        End Using
        Dim traces = Directory.GetFiles(logs, "*.txt", SearchOption.AllDirectories).Select(AddressOf File.ReadAllText)
        Assert.Contains(traces, Function(t) t.Contains("Failed to Process application for UID = NWC-999-1001"))
    End Sub

    <Fact>
    Public Sub AnApplicationWithoutItsFormsFirstPageIsLeftUnprocessed()
        SetSetting("Capture.Storage.Location", NewFolder())
        ' '3' - PageNumber swaps pages 1 and 2 (3 - 1 = 2, 3 - 2 = 1), so the form's first page is
        ' no longer page 1.
        Archive.UseMetaData("UPDATE AppFormPages SET PageNumber = '3' - PageNumber;")
        Dim scanned As New Archive
        Using form = ListTests.OpenOn(scanned)
            form.RibbonButton3.PerformClick()
            form.RibbonButton4.PerformClick()

            Assert.Equal("0|3", scanned.Sql("SELECT max(processed), count(*) FROM archive WHERE serialnumber = '1001'"))
        End Using
    End Sub

    <Fact>
    Public Sub MappingRules()
        ' The form's page 1 is the master template, "10001" when the template is no form's page.
        Archive.UseMetaData("INSERT INTO AppFormPages VALUES (3, 2, '20001', '1'), (4, 2, '20002', '2');")
        Dim common As New GUI.Common
        ' 20002 is page 2 of form 2, whose page 1 is 20001.
        Assert.Equal("20001", common.GetmasterTemplateID(20002))
        Assert.Equal("10001", common.GetmasterTemplateID(77777))

        ' The reference number goes under Proposal only, as "DC-" and eight digits at least.
        Dim doc As New Xml.XmlDocument
        doc.LoadXml("<Root><Proposal><RefNum/><FormattedRefNum/></Proposal><Other><FormattedRefNum/></Other></Root>")
        ' "42" is padded to "DC-00000042" under Proposal, while the FormattedRefNum under Other
        ' stays empty.
        common.PopulateNonTemplateInformation(doc, "42")
        Assert.Equal("42|DC-00000042|", doc.SelectSingleNode("//Proposal/RefNum").InnerText & "|" & doc.SelectSingleNode("//Proposal/FormattedRefNum").InnerText & "|" & doc.SelectSingleNode("//Other/FormattedRefNum").InnerText)
        ' Nine digits are kept whole rather than cut to eight.
        common.PopulateNonTemplateInformation(doc, "123456789")
        Assert.Equal("DC-123456789", doc.SelectSingleNode("//Proposal/FormattedRefNum").InnerText)

        ' Parentage names the ancestors nearest first, without case; an element whose ancestors
        ' differ is not matched, so no value is read for it (with no reader, a match fails).
        doc.LoadXml("<Root><Agent><Address><Town/></Address></Agent><Applicant><Address><Town/></Address></Applicant></Root>")
        ' No Town has Address then Site above it, so nothing is read and the call succeeds.
        Assert.True(GUI.Common.addDetailsPlanning(doc, "fld4", Nothing, "Town", "Address|Site|"))
        ' Applicant's Town matches despite case, and reading with no reader fails.
        Assert.False(GUI.Common.addDetailsPlanning(doc, "fld4", Nothing, "Town", "address|APPLICANT|"))
        ' Town's parent is Address, not Applicant, so nothing matches.
        Assert.True(GUI.Common.addDetailsPlanning(doc, "fld4", Nothing, "Town", "Applicant|"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        SetSetting("Capture.MetaDataBase.Location", "metadata.mdb")
    End Sub
End Class
