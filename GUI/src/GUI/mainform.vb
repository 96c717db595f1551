' Windows form that drives capture processing against an Access (Jet) database, whose archive
' table holds rows that share a serial number for each application. The two list views run the
' same grouped query, keeping Processed = 0 applications in DataGrid1 and Processed = -1
' applications in DataGrid2, after DBValid has checked the file and the archive columns. Both
' views set m_strConnection, which processing then uses, so a list view must run before
' processing. BtnProcess_Click walks the ticked DataGrid1 rows and hands each application's
' archive rows to the version-specific routines in functions; for version 1.2 it also calls
' ProcessBCApplication, which packages and mails the application. It sets Processed to -1 only
' when updateDb ends up True. m_isDatabaseCorrect, m_objSAPApplication, updateDb and
' m_objConnection carry state between these methods, and each step writes progress to the
' flxstatus log through addStatusRow.
Imports System.Configuration
Imports System.Text.RegularExpressions
Imports System.IO
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.OleDb.OleDbConnection
Imports ADODB
Imports C1.Win.C1FlexGrid


Namespace GUI
Public Class mainform
    Inherits System.Windows.Forms.Form

    Const m_IsiFormsUsed As Boolean = False
    ''' <summary>
    ''' Jet connection string for the chosen database file, set by DBValid and the two list views
    ''' and read by the processing code.
    ''' </summary>
    Private m_strConnection As String
    Private m_strToAddress As String
    ''' <summary>
    ''' Folder prefix that ProcessBCApplication puts in front of each archive row's imagereference
    ''' value to find the image file.
    ''' </summary>
    Private m_strFileLocation As String = ConfigurationManager.AppSettings("Capture.FileLocation")
    ''' <summary>
    ''' Only ever cleared by the checks in DBValid and fieldexists; the list views set it back to
    ''' True before calling DBValid, so a single failed check blocks that one display.
    ''' </summary>
    Private m_isDatabaseCorrect As Boolean = True
    ''' <summary>
    ''' Built per application by the version 1.2 submission functions and then filled with documents
    ''' by ProcessBCApplication; BtnProcess_Click resets it to Nothing for each application.
    ''' </summary>
    Private m_objSAPApplication As SAPApplication
    ''' <summary>
    ''' Decides whether the current application gets its Processed flag set at the end of its pass
    ''' through BtnProcess_Click.
    ''' </summary>
    Private updateDb As Boolean = True
    Private m_strWORKING_FOLDER As String = ConfigurationManager.AppSettings("Capture.WorkingFolder")
    Private m_strversion As String = ConfigurationManager.AppSettings("Capture.Version")
    ''' <summary>
    ''' Cell style that addStatusRow applies to both cells of every log row.
    ''' </summary>
    Private m_RowStyle As CellStyle
    ''' <summary>
    ''' One connection shared across processing runs. It is opened on demand, closed by the
    ''' CloseConnection reader in ProcessBCApplication, and closed again in BtnProcess_Click's
    ''' Finally.
    ''' </summary>
    Private m_objConnection As System.Data.OleDb.OleDbConnection = New System.Data.OleDb.OleDbConnection()

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Process1 is pointed at the configured program, with the default database path as its
        ' argument, so launching it opens that same database.
        Process1.StartInfo.FileName = ConfigurationManager.AppSettings("Capture.Pro.StartInfo.FileName")
        Process1.StartInfo.Arguments = ConfigurationManager.AppSettings("capture.DefaultDatabaseLocation")


        'setupgrid
        m_RowStyle = flxstatus.Styles.Add("rowStyle")
        ' Keeps the style's font family and size but forces the Regular weight.
        m_RowStyle.Font = New Font(m_RowStyle.Font.FontFamily.Name, m_RowStyle.Font.Size, FontStyle.Regular)

        setupgrid()
        Try
            ' Shows the assembly version alongside the configured version string, and the same
            ' text opens the status log.
            lblVersion.Text = "Code Version " & Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString() & " (" & m_strversion & ")"
            addStatusRow(lblVersion.Text)
            ' A missing config key makes ToString throw on Nothing, which jumps to the Catch and
            ' leaves the later labels and the window title unset.
            lblAppConfigDate.Text = "App Config : " & ConfigurationManager.AppSettings("Capture.AppConfigDate").ToString
            ' Setting Text raises txtDBlocation_TextChanged, which checks that the configured file
            ' exists and colours the group box.
            txtDBlocation.Text = ConfigurationManager.AppSettings("Capture.DefaultDatabaseLocation").ToString
            lblDBlocation.Text = txtDBlocation.Text

            ' ChooseDataBase decides whether the user may pick a database or only sees the
            ' configured path.
            DatabaseDisplayBoxes(ConfigurationManager.AppSettings("Capture.ChooseDataBase"))
            Me.Text = "Capture System - " + ConfigurationManager.AppSettings("Capture.Department").ToString + " Department - " + ConfigurationManager.AppSettings("Capture.RegisteredUser").ToString
            addStatusRow(Me.Text)

        Catch exErr As Exception

            ' Only a fixed message is shown here; the exception's own text is not passed on.
            ResolutionError.detailedError("Error initialising", "Selecting Database", False)


        End Try

    End Sub

    ''' <summary>
    ''' Only the text "TRUE" in any letter case shows the editable path box and the choose button;
    ''' any other value, including a missing key, shows the read-only label instead.
    ''' </summary>
    Private Sub DatabaseDisplayBoxes(ByVal v_configsetting As String)
        Dim v_showDbBox, v_showDBch, v_displayDB As Boolean
        If UCase(v_configsetting) = "TRUE" Then
            v_showDbBox = True
            v_showDBch = True
            v_displayDB = False
        Else
            v_showDbBox = False
            v_showDBch = False
            v_displayDB = True
        End If

        txtDBlocation.Visible = v_showDbBox
        BtnChooseDB.Visible = v_showDBch
        lblDBlocation.Visible = v_displayDB
    End Sub

    ''' <summary>
    ''' Checks that the file exists, opens it through ADODB and then checks the archive table for
    ''' seven columns. The outcome is reported through m_isDatabaseCorrect, which callers read after
    ''' the call, and m_strConnection is set as a side effect.
    ''' </summary>
    Private Function DBValid(ByRef r_selectedDB As String)
        Dim v_conn1 As New ADODB.Connection
        If Not File.Exists(r_selectedDB) Then
            ResolutionError.detailedError("Database " & r_selectedDB & " does not exist", "Selecting Database", False)
            m_isDatabaseCorrect = False
        Else
            ' The connection string is built from txtDBlocation.Text; both callers pass that same
            ' text as r_selectedDB.
            m_strConnection = "Provider=Microsoft.Jet.OLEDB.4.0; Ole DB Services=-4;Data Source=" & txtDBlocation.Text
            Try

                ' A failed open clears the flag and leaves at once, before any column check runs.
                v_conn1.Open(m_strConnection)
            Catch e As Exception
                ResolutionError.detailedError(e.Message + ":" + e.StackTrace, "Error connecting to database" + m_strConnection, False)
                m_isDatabaseCorrect = False
                Return False
            End Try
            Try
                ' Each fieldexists call catches its own failure and clears the flag, so all seven
                ' columns are checked even after one is missing.
                fieldexists("processed", v_conn1)
                fieldexists("templateid", v_conn1)
                fieldexists("serialnumber", v_conn1)
                fieldexists("imagereference", v_conn1)
                fieldexists("recordid", v_conn1)
                fieldexists("created", v_conn1)
                fieldexists("description", v_conn1)


            Catch ex As Exception
                ResolutionError.detailedError(ex.Message + ":" + ex.StackTrace, "Processing Display of Data in Database", False)
                m_isDatabaseCorrect = False
            Finally
                ' The ADODB connection is closed whether or not a check failed.
                v_conn1.Close()
                v_conn1 = Nothing
            End Try
        End If
    End Function

    ''' <summary>
    ''' Builds an ADOX catalog over the open connection and looks up the archive table and then the
    ''' named column. Item throws when either is missing, and the Catch turns that into
    ''' m_isDatabaseCorrect = False; the result is reported only through that flag.
    ''' </summary>
    Private Function fieldexists(ByVal v_fieldname As String, ByVal v_adoconnection As ADODB.Connection)
        Dim r_cat As New ADOX.Catalog
        Dim r_col As ADOX.Column
        Dim r_tbl As ADOX.Table
        Try
            r_cat.ActiveConnection = v_adoconnection
            r_tbl = r_cat.Tables.Item("archive")
            r_col = r_tbl.Columns.Item(v_fieldname)
        Catch
            m_isDatabaseCorrect = False
        End Try

    End Function

    ''' <summary>
    ''' Lists the unprocessed applications in DataGrid1. It validates the database, fills a grouped
    ''' query into a DataSet, adds a ticked "Process ?" column, binds the grid, and then rewrites
    ''' the applicant and template cells row by row.
    ''' </summary>
    Private Sub BtnDisplay_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' flexgrid 

        DataGrid2.Visible = False
        DataGrid1.Visible = False
        PleaseWait.Visible = True
        Dim m_ds As New DataSet
        Dim ccol As Integer

        Dim cn As System.Data.OleDb.OleDbConnection
        Try

            Dim da As System.Data.OleDb.OleDbDataAdapter
            Dim sqlSelect As String
            ' Reset before DBValid, because the checks can only clear the flag.
            m_isDatabaseCorrect = True
            RibbonButton4.Enabled = True
            addStatusRow("Retrieving information about records yet to be processed")
            ' Repaints the form so the status row shows before the slow database work starts.
            Update()


            DBValid(txtDBlocation.Text)
            If m_isDatabaseCorrect Then


                m_strConnection = "Provider=Microsoft.Jet.OLEDB.4.0; Ole DB Services=-4;Data Source=" & txtDBlocation.Text


                Try
                    ' cn is assigned before PopulateTemplateIDs runs, so if that call throws, the
                    ' Fill below still has a connection.
                    cn = New System.Data.OleDb.OleDbConnection(m_strConnection)
                    Dim fTemplate As New functions
                    fTemplate.PopulateTemplateIDs(m_strConnection)
                Catch ex1 As Exception
                    ResolutionError.detailedError(ex1.Message + ":" + ex1.StackTrace, "Processing Display of Data in Database", False)
                End Try


                Dim l_applicant1fld, l_applicant2fld, l_location1fld, l_location2fld, l_location3fld, l_desc As String
                ' The displayed columns come from config and are joined into the SQL text, so each
                ' setting must name a real archive column.
                l_applicant1fld = ConfigurationManager.AppSettings("Capture.Display.applicant1fld")
                l_applicant2fld = ConfigurationManager.AppSettings("Capture.Display.applicant2fld")

                l_location1fld = ConfigurationManager.AppSettings("Capture.Display.location1fld")
                l_location2fld = ConfigurationManager.AppSettings("Capture.Display.location2fld")
                l_location3fld = ConfigurationManager.AppSettings("Capture.Display.location3fld")
                l_desc = ConfigurationManager.AppSettings("Capture.Display.worktodofield")

                ' The self-join pairs each Archive row with every row of the same serial, so a row
                ' whose serial has 3 rows adds 3 to the # Documents count of its group. HAVING
                ' keeps unprocessed rows whose templateid appears anywhere in the configured
                ' templateIDs text; for example, a list "A,B" and a templateid "B" gives InStr =
                ' 3, which is above 0, so the row is kept.
                sqlSelect = "SELECT archive.SerialNumber,archive.templateID as [Application type], " & _
                "archive." & l_applicant1fld & " + ' ' + archive." & l_applicant2fld & " as Applicant, " & _
                "archive." & l_location1fld & "  + ' ' + archive." & l_location2fld & " + ' ' + archive." & _
                l_location3fld & " as Location, left(archive." & l_desc & ",15) as [Work to be done], archive.Created as [Entered Date]," & _
                "Count(Archive_1.RecordId) AS [# Documents]  FROM Archive INNER JOIN Archive AS Archive_1 ON " & _
                "Archive.SerialNumber = Archive_1.SerialNumber " & _
                "GROUP BY Archive.SerialNumber, Archive.templateid, [archive].[" & l_applicant1fld & "]+' '+[archive].[" & l_applicant2fld & _
                "], Archive." & l_location1fld & _
                "+' '+archive." & l_location2fld & "+' '+archive." & l_location3fld & _
                ", left(Archive." & l_desc & ",15), Archive.Created, InStr(1,""" & ConfigurationManager.AppSettings("Capture.templateIDs") & _
                """,archive.[templateid]), Archive.Processed " & _
                "HAVING (((InStr(1,""" & ConfigurationManager.AppSettings("Capture.templateIDs") & _
                """,archive.[templateid]))>0) AND ((Archive.Processed)=0));"

                ' Fill opens and closes cn itself.
                da = New System.Data.OleDb.OleDbDataAdapter(sqlSelect, cn)
                da.Fill(m_ds, "ApplicationsReady")

                Dim colOK As Boolean = True
                Try
                    Dim l_processCaption As String = "Process ?"

                    DataGrid1.Cols(0).Visible = False

                    ' The Boolean column defaults to True, so every listed application starts
                    ' ticked for processing.
                    Dim l_column As DataColumn = New DataColumn
                    l_column.DataType = Type.GetType("System.Boolean")
                    l_column.ColumnName = l_processCaption
                    l_column.DefaultValue = True

                    m_ds.Tables("ApplicationsReady").Columns.Add(l_column)

                Catch ex As Exception

                    ' If Add fails, for example because the column already exists, the column move
                    ' below is skipped.
                    colOK = False
                End Try
                DataGrid1.SetDataBinding(m_ds, "ApplicationsReady")
                If colOK Then
                    ' The query yields 7 columns, which sit in grid columns 1 to 7 after the fixed
                    ' column 0, so the added tick column lands at 8. Moving it to 1 shifts the
                    ' others right: serial 2, template 3, applicant 4, location 5, work 6, entered
                    ' date 7, document count 8.
                    DataGrid1.Cols.Move(8, 1)
                End If
                Dim f As New functions
                Dim l_common As New Common
                Dim l_cn As OleDbConnection = l_common.MakeMetaDataConnection

                Dim l_styleDate As C1.Win.C1FlexGrid.CellStyle = DataGrid1.Styles.Add("DateStyle")
                l_styleDate.Format = "dd-MM-yyyy HH:mm"

                ' Row 0 is the header, so data rows run from 1 to Count - 1.
                For i As Integer = 1 To DataGrid1.Rows.Count - 1


                    If ConfigurationManager.AppSettings("Capture.Version") = "1.3" Then
                        ' Only for version "1.3" exactly, the applicant cell is rebuilt from the
                        ' raw template id in column 3 and the serial in column 2. This must run
                        ' before column 3 is replaced by the template type on the next line.
                        DataGrid1.Rows(i).Item(4) = f.getapplicantInfo(DataGrid1.Rows(i).Item(3), DataGrid1.Rows(i).Item(2), m_strConnection, l_cn)
                    End If

                    DataGrid1.Rows(i).Item(3) = f.getTemplateType(DataGrid1.Rows(i).Item(3))
                    ' Column 7 holds the entered date after the move at the top.
                    DataGrid1.SetCellStyle(i, 7, l_styleDate)



                Next

                DataGrid1.Visible = True
                ' Locks grid columns 2 up to the table's column count (8 here), leaving only the
                ' tick column 1 editable.
                For ccol = 2 To m_ds.Tables(0).Columns.Count
                    DataGrid1.Cols(ccol).AllowEditing = False
                Next

                DataGrid1.Cols(1).Visible = True
                DataGrid1.AutoSizeCols()
                ' Rows.Count includes the header row, hence the minus one.
                addStatusRow("Retrieved " & (DataGrid1.Rows.Count() - 1) & " records awaiting processing")
                RibbonButton4.Enabled = True
                DataGrid1.Visible = True
                PleaseWait.Visible = False
                Update()
            Else
                ' Reached when the file is missing or any checked column is absent.
                ResolutionError.detailedError("Database is not in correct format", "assessing Database structure", False)
            End If
        Catch ex As Exception
            ResolutionError.detailedError(ex.Message + ":" + ex.StackTrace, "Processing Display of Data in Database", False)
        Finally
        End Try
    End Sub
    ''' <summary>
    ''' Reads r_fieldname from the first archive row matching the template id and serial, and writes
    ''' that value into the row whose recordid is r_recordid. v_boolean chooses between passing the
    ''' original value and its String copy. A null value writes nothing; no match makes Rows(0)
    ''' throw, and the error is reported through the bare Catch.
    ''' </summary>
    Private Sub ConsolidateField(ByRef r_fieldname As String, ByRef r_Serialnumber As String, ByRef r_templateid As String, ByRef r_recordid As Integer, ByVal v_boolean As Boolean)
        Dim sqlSelect As String
        Dim da As System.Data.OleDb.OleDbDataAdapter
        Dim m_ds As New DataSet
        Dim l_fieldContents As String
        Dim p_command As OleDbCommand
        Dim l_cn As New OleDbConnection(m_strConnection)

        Try
            ' The field name is joined into the SQL, so it must be an archive column. OleDb binds
            ' ? markers by position, so the parameters must be added in marker order and their
            ' names are only labels.
            sqlSelect = "select " & r_fieldname & " from archive where templateid = ? and serialnumber = ?"
            da = New System.Data.OleDb.OleDbDataAdapter(sqlSelect, l_cn)
            da.SelectCommand.Parameters.AddWithValue("@templateid", r_templateid)
            da.SelectCommand.Parameters.AddWithValue("@serialnumber", r_Serialnumber)
            da.Fill(m_ds, "ApplicationsReady")
            If Not IsDBNull(m_ds.Tables(0).Rows(0).Item(0)) Then
                l_fieldContents = m_ds.Tables(0).Rows(0).Item(0)
                sqlSelect = "update archive set " & r_fieldname & " = ? where recordid = " & r_recordid
                p_command = New OleDbCommand(sqlSelect)
                If v_boolean Then
                    p_command.Parameters.AddWithValue("@fieldContents", m_ds.Tables(0).Rows(0).Item(0))
                Else
                    p_command.Parameters.AddWithValue("@fieldContents", l_fieldContents)
                End If
                p_command.Connection = l_cn

                ' Fill has already closed the connection it opened, so it is opened here just for
                ' the update and closed right after it.
                If l_cn.State = ConnectionState.Closed Then

                    l_cn.Open()
                End If
                p_command.ExecuteNonQuery()
                l_cn.Close()
            End If
        Catch
            ResolutionError.detailedError(Err.Description, "Consolidating data for " + r_fieldname + " on application " + r_Serialnumber, False)
        End Try

    End Sub
    ''' <summary>
    ''' Processes every ticked row of DataGrid1. For each application it reads its archive rows,
    ''' runs the version-specific processing, sets Processed = -1 with a timestamp when updateDb is
    ''' True, and at the end refreshes the list.
    ''' </summary>
    Private Sub BtnProcess_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim strserial As String = ""
        Dim l_version As String
        Dim l_sql As String
        Dim v_strID As String
        Dim v_NumProcessed, v_NumNotProcessed, recordsvisible As Integer
        Dim r_reader As OleDbDataReader
        v_NumProcessed = 0
        v_NumNotProcessed = 0
        recordsvisible = 0


        Try
            ' Disabled while running, so a second click cannot start another pass; the list
            ' refresh at the end enables it again.
            RibbonButton4.Enabled = False
            RibbonButton4.Text = "Processing..."
            addStatusRow("Processing applications...")
        Catch ex1 As Exception
            ResolutionError.detailedError(ex1.Message, "Setting up buttons and labels", False)
        End Try
        Try

            ' Uses the connection string left by the last list view.
            If m_objConnection.State = ConnectionState.Closed Then
                m_objConnection.ConnectionString = m_strConnection
                m_objConnection.Open()

            End If

            ' v_NumProcessed counts every visited row, ticked or not, and doubles as the row index
            ' offset by the header. For example, 3 data rows give Count = 4, so the loop runs for
            ' 0, 1 and 2 and reads grid rows 1, 2 and 3.
            While v_NumProcessed < DataGrid1.Rows.Count() - 1
                ' Column 1 is the tick column and column 2 the serial, as arranged by
                ' BtnDisplay_Click.
                If CBool(DataGrid1.Cols(1)(v_NumProcessed + 1)) Then
                    strserial = DataGrid1.Cols(2)(v_NumProcessed + 1)
                    addStatusRow("Processing application: " + strserial)
                    ' Both are reset for each application, so nothing is left over from the previous one.
                    updateDb = False
                    m_objSAPApplication = Nothing


                    ' Rows whose templateid is 'unknown' are left out of processing.
                    l_sql = "select * from archive where [serialnumber] = ? and templateid <> 'unknown' "

                    ' A CloseConnection reader in ProcessBCApplication closes the connection, also
                    ' for an application that is not marked processed.
                    If m_objConnection.State = ConnectionState.Closed Then m_objConnection.Open()
                    ' A new command per application; the same object is reused below for the
                    ' Processed update.
                    Dim v_Command As OleDbCommand = New OleDbCommand(l_sql, m_objConnection)
                    v_Command.Parameters.AddWithValue("@serialnumber", strserial)

                    v_Command.CommandType = CommandType.Text
                    r_reader = v_Command.ExecuteReader()
                    ' The id joins the configured CouncilID, the literal "-999-" and the serial,
                    ' and is passed on as the application's uid.
                    v_strID = ConfigurationManager.AppSettings("Capture.CouncilID") & "-999-" & strserial

                    While r_reader.Read()
                        l_version = ConfigurationManager.AppSettings("Capture.Version")
                        If l_version = "1.3" Then
                            ' The same substring test on templateIDs that the display query uses.
                            If InStr(ConfigurationManager.AppSettings("Capture.templateIDs"), r_reader("templateid")) > 0 Then


                                Dim f As New functions

                                ' Any row processed successfully marks the application.
                                updateDb = f.ProcessApplication(r_reader("templateid"), r_reader, m_strConnection, v_strID) Or updateDb
                                ' Runs for every matching row, whatever ProcessApplication
                                ' returned.
                                f.UpdateSASField(strserial, m_strConnection)
                            End If

                        ElseIf l_version = "1.2" Then
                            Dim f As New functions
                            ' -1 is Jet's True. The flags are tried in this order and the first
                            ' set one wins. Since every row read overwrites m_objSAPApplication,
                            ' the last supported row of the application decides its type.
                            If r_reader("is_fullplans") = -1 Then
                                m_objSAPApplication = f.FullPlansSubmission(r_reader)
                            ElseIf r_reader("is_buildingnotice") = -1 Then
                                m_objSAPApplication = f.BuildingNoticeSubmission(r_reader)
                            ElseIf r_reader("is_regularisationCert") = -1 Then
                                m_objSAPApplication = f.RegularisationCertificateSubmission(r_reader)
                            ElseIf r_reader("is_replacementDandW") = -1 Then
                                m_objSAPApplication = f.ReplacementDoorsAndWindowsSubmission(r_reader)
                            Else
                                ResolutionError.detailedError("", "Application type not currently supported", False)
                            End If
                        End If
                    End While
                    ' The reader must be closed before the same connection runs the update or
                    ' ProcessBCApplication's reader.
                    r_reader.Close()

                    'updates for version 1.2 only
                    l_version = ConfigurationManager.AppSettings("Capture.Version")
                    If l_version = "1.2" Then
                        ' Version 1.2 only. This adds the documents to the m_objSAPApplication
                        ' built in the read loop above. It must come after r_reader.Close, because
                        ' one OleDb connection cannot run a second command while a reader is open.
                        ' An application of no supported type is neither sent nor marked.
                        updateDb = m_objSAPApplication IsNot Nothing AndAlso ProcessBCApplication(strserial, v_strID, v_NumNotProcessed, recordsvisible)
                    End If

                    If updateDb Then

                        ' Setting Processed to -1 moves the application from the unprocessed list
                        ' (Processed = 0) to the submitted list (Processed = -1).
                        l_sql = "update archive set processed = -1, processedwhen = ? where [serialnumber] = ?"
                        v_Command.Connection = m_objConnection
                        v_Command.CommandType = CommandType.Text
                        v_Command.CommandText = l_sql
                        ' Clearing drops the select's serial parameter before the date and the
                        ' serial are added, in the order of the ? marks.
                        v_Command.Parameters.Clear()
                        v_Command.Parameters.AddWithValue("@processedwhen", Now())
                        v_Command.Parameters.AddWithValue("@serialnumber", strserial)
                        If m_objConnection.State = ConnectionState.Closed Then
                            m_objConnection.Open()
                        End If
                        ' Zero affected rows only shows a message; the loop goes on to the next
                        ' application.
                        If v_Command.ExecuteNonQuery() = 0 Then
                            MsgBox("Failed to update record " & l_sql)
                        End If
                    End If

                    addStatusRow("Completed processing for " & strserial)
                Else
                    v_NumNotProcessed = v_NumNotProcessed + 1
                End If
                v_NumProcessed = v_NumProcessed + 1
                ' The count includes ignored rows as well as processed ones.
                addStatusRow("successfully processed " & v_NumProcessed & " records. " & v_NumNotProcessed & " ignored.")
            End While

            addStatusRow("Finished Capture processing")
            RibbonButton4.Text = "Process"
            ' The list is reloaded here and again in Finally.
            BtnDisplay_Click(sender, e)

        Catch e1 As Exception
            ' Any exception ends the loop, so later ticked applications are left for another run.
            ResolutionError.detailedError(e1.Message + vbNewLine + e1.StackTrace, "Processing application", False)

        Finally
            ' A reader left open by an error is closed, and so is the connection, which the next
            ' run opens again on the database then displayed.
            If Not r_reader Is Nothing Then r_reader.Close()
            m_objConnection.Close()
            BtnDisplay_Click(sender, e)
            Update()
        End Try
    End Sub

    ''' <summary>
    ''' Version 1.2 path: makes a CAB file of each archive row's image and adds it as a document with
    ''' its details, writes the XML under the serial's output folder, then mails the package. Returns
    ''' True only when the package was sent.
    ''' </summary>
    Private Function ProcessBCApplication(ByVal v_strserial As String, ByVal v_struid As String, ByRef IntNonProcessed As Integer, ByRef IntProcessed As Integer) As Boolean
        Dim l_strCABFullPath As String
        Dim l_cabResult As Long
        Dim r_strEmailErrorLocation As String
        Dim r_strCABARCDirectory As String
        Dim r_reader As OleDbDataReader
        Dim v_commandtext As String
        Dim r_strImageReference, r_strImageName As String
        v_commandtext = "select * from archive where [serialnumber] = ?"

        Dim v_Command As OleDbCommand = New OleDbCommand(v_commandtext, m_objConnection)
        v_Command.Parameters.AddWithValue("@serialnumber", v_strserial)
        v_Command.CommandType = CommandType.Text
        ' CloseConnection makes closing this reader also close m_objConnection, which
        ' BtnProcess_Click reopens for the next application.
        r_reader = v_Command.ExecuteReader(CommandBehavior.CloseConnection)
        r_strEmailErrorLocation = ConfigurationManager.AppSettings("Capture.EmailErrorLocation")
        r_strCABARCDirectory = ConfigurationManager.AppSettings("Capture.CABARCDirectory")
        ' This object is used to name and build the CAB files.
        Dim l_objSMTPEMail As New SMTPEMail(r_strEmailErrorLocation, "Capture", r_strCABARCDirectory)

        While r_reader.Read()
            r_strImageReference = m_strFileLocation & r_reader("imagereference")
            r_strImageName = Path.GetFileName(r_strImageReference)
            l_strCABFullPath = l_objSMTPEMail.GetCABFileFullPath(r_strImageReference)
            l_cabResult = l_objSMTPEMail.CreateCABFile(l_strCABFullPath, r_strImageReference)
            ' Any result other than 1 stops the package: the reader and the connection are closed
            ' and False is returned, so the application is not marked processed.
            If l_cabResult <> 1 Then
                MsgBox("Error creating CAB file" & l_strCABFullPath & r_strImageReference)
                r_reader.Close()
                Return False
            End If

            ' Documents are keyed by file name alone, and the detail entries below use the same
            ' key.
            m_objSAPApplication.DocumentAdd(r_strImageName)


            ' A missing column or a failed detail assignment is reported, and the loop moves on to
            ' the next row.
            Try

                m_objSAPApplication.DocumentDetails(r_strImageName, "CABFilename") = l_objSMTPEMail.GetCABFileName(r_strImageName)
                m_objSAPApplication.DocumentDetails(r_strImageName, "DrawingNumber") = r_reader("drawingnumber").ToString
                m_objSAPApplication.DocumentDetails(r_strImageName, "RevisionNumber") = r_reader("revisionnumber").ToString
                m_objSAPApplication.DocumentDetails(r_strImageName, "SheetNumber") = r_reader("sheetnumber").ToString
                m_objSAPApplication.DocumentDetails(r_strImageName, "Description") = r_reader("description").ToString

            Catch ex As Exception

                ResolutionError.detailedError(Err.Description & ex.Source, "Adding values ", False)
            End Try
        End While
        r_reader.Close()

        Dim l_output_directory As String

        ' The XML name is the uid in braces; for example, serial 123 with council id C gives
        ' "{C-999-123}".
        m_objSAPApplication.XMLFileName = "{" & v_struid & "}"


        ' Output goes to Storage.Location\generatedoutput\serial\; CreateDirectory also creates
        ' any missing parent folders.
        l_output_directory = ConfigurationManager.AppSettings("Capture.Storage.Location") & "\generatedoutput\" & v_strserial & "\"
        If Not System.IO.Directory.Exists(l_output_directory) Then
            System.IO.Directory.CreateDirectory(l_output_directory)
        End If

        m_objSAPApplication.WriteXML(l_output_directory)

        Dim l_smtpserver As String
        l_smtpserver = ConfigurationManager.AppSettings("Capture.smtpserver")
        Dim r_strsendtoEmail As String
        r_strsendtoEmail = ConfigurationManager.AppSettings("Capture.sendToEmail")
        Dim r_strFromEmail As String

        r_strFromEmail = ConfigurationManager.AppSettings("Capture.FromEmail")

        Dim l_storagelocation As String
        l_storagelocation = ConfigurationManager.AppSettings("Capture.Storage.Location")

        ' Only a sent package counts as processed.
        Return New SAPPackage(Application.StartupPath, r_strCABARCDirectory).Send(m_objSAPApplication, l_storagelocation, r_strsendtoEmail, r_strFromEmail, v_struid, l_smtpserver) = SMTPEMail.ClassResult.cr_Success
    End Function


    ''' <summary>
    ''' Lists the already processed applications in DataGrid2, using the same flow as
    ''' BtnDisplay_Click but keeping Processed = -1. It adds the SAS status fields and a "Submission
    ''' Status" text column that starts as "Unknown".
    ''' </summary>
    Private Sub BtnSubmittedApps_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' flexgrid 
        DataGrid1.Visible = False
        DataGrid2.Visible = False
        PleaseWait.Visible = True
        ' Forces a repaint so the please-wait panel is visible before the query runs.
        Refresh()

        Dim ccol As Integer
        Dim cn As System.Data.OleDb.OleDbConnection
        Dim m_ds As New DataSet

        Try

            Dim da As System.Data.OleDb.OleDbDataAdapter
            Dim sqlSelect As String
            m_isDatabaseCorrect = True
            RibbonButton4.Enabled = False
            addStatusRow("Getting information for applications already processed by Capture.")
            Update()


            DBValid(txtDBlocation.Text)
            If m_isDatabaseCorrect Then


                m_strConnection = "Provider=Microsoft.Jet.OLEDB.4.0; Ole DB Services=-4;Data Source=" & txtDBlocation.Text


                Try
                    cn = New System.Data.OleDb.OleDbConnection(m_strConnection)
                    Dim fTemplate As New functions
                    fTemplate.PopulateTemplateIDs(m_strConnection)
                Catch ex1 As Exception
                    ResolutionError.detailedError(ex1.Message + ":" + ex1.StackTrace, "Processing Display of Data in Database", False)
                End Try


                Dim l_applicant1fld, l_applicant2fld, l_location1fld, l_location2fld, l_location3fld, l_desc As String
                l_applicant1fld = ConfigurationManager.AppSettings("Capture.Display.applicant1fld")
                l_applicant2fld = ConfigurationManager.AppSettings("Capture.Display.applicant2fld")

                l_location1fld = ConfigurationManager.AppSettings("Capture.Display.location1fld")
                l_location2fld = ConfigurationManager.AppSettings("Capture.Display.location2fld")
                l_location3fld = ConfigurationManager.AppSettings("Capture.Display.location3fld")
                l_desc = ConfigurationManager.AppSettings("Capture.Display.worktodofield")
                ' Same grouping and template filter as the unprocessed list, with SAS_Status and
                ' SAS_ToProcess added to both the select and the GROUP BY.
                sqlSelect = "SELECT archive.SerialNumber,archive.templateID as [Application type], " & _
                  "archive." & l_applicant1fld & " + ' ' + archive." & l_applicant2fld & " as Applicant, " & _
                  "archive." & l_location1fld & "  + ' ' + archive." & l_location2fld & " + ' ' + archive." & _
                  l_location3fld & " as Location, left(archive." & l_desc & ",15) as [Work to be done], archive.created as [App Created]," & _
                  "Count(Archive_1.RecordId) AS [# Documents],Archive.SAS_Status as [Current Status], archive.SAS_ToProcess as [Last Status Change] " & _
                  " FROM Archive INNER JOIN Archive AS Archive_1 ON " & _
                  "Archive.SerialNumber = Archive_1.SerialNumber " & _
                  "GROUP BY Archive.SerialNumber, Archive.templateid, [archive].[" & l_applicant1fld & "]+' '+[archive].[" & l_applicant2fld & _
                  "], Archive." & l_location1fld & _
                  "+' '+archive." & l_location2fld & "+' '+archive." & l_location3fld & _
                  ", left(Archive." & l_desc & ",15), Archive.created, InStr(1,""" & ConfigurationManager.AppSettings("Capture.templateIDs") & _
                  """,archive.[templateid]), Archive.Processed,archive.SAS_status,archive.SAS_ToProcess " & _
                  "HAVING (((InStr(1,""" & ConfigurationManager.AppSettings("Capture.templateIDs") & _
                  """,archive.[templateid]))>0) AND ((Archive.Processed)=-1));"

                Tracer.Trace(sqlSelect, False, "SQLText.txt", False)
                da = New System.Data.OleDb.OleDbDataAdapter(sqlSelect, cn)
                da.Fill(m_ds, "ApplicationsReady")


                Dim f As New functions
                Try
                    Dim v_statusString As String = "Submission Status"
                    Dim v_datacol As New DataColumn
                    v_datacol.DataType = GetType(System.String)
                    v_datacol.ColumnName = v_statusString
                    v_datacol.DefaultValue = "Unknown"
                    m_ds.Tables("ApplicationsReady").Columns.Add(v_datacol)
                Catch

                End Try

                ' The 9 query columns occupy grid columns 1 to 9, so the added status column lands
                ' at 10. Moving it to 1 gives: serial 2, template 3, applicant 4, location 5, work
                ' 6, created 7, document count 8, raw SAS_Status 9, last status change 10.
                DataGrid2.SetDataBinding(m_ds, "ApplicationsReady")
                DataGrid2.Refresh()
                DataGrid2.Cols.Move(10, 1)

                Dim l_common As New Common


                Dim l_styleDate As C1.Win.C1FlexGrid.CellStyle = DataGrid2.Styles.Add("DateStyle")
                l_styleDate.Format = "dd-MMM-yyyy HH:mm"
                Dim l_cn As OleDbConnection = l_common.MakeMetaDataConnection
                ' Column 9 holds the raw SAS_Status that getSASStatus reads, so its type is set to
                ' String.
                DataGrid2.Cols(9).DataType = GetType(System.String)
                For i As Integer = 1 To DataGrid2.Rows.Count - 1
                    If ConfigurationManager.AppSettings("Capture.Version") = "1.3" Then
                        ' Each cell rewrite has its own Try, so one failure leaves only that cell
                        ' unchanged and the loop carries on.
                        Try
                            DataGrid2.Rows(i).Item(4) = f.getapplicantInfo(DataGrid2.Rows(i).Item(3), DataGrid2.Rows(i).Item(2), m_strConnection, l_cn)
                        Catch ex As Exception

                        End Try

                    End If

                    Try
                        DataGrid2.Rows(i).Item(3) = f.getTemplateType(DataGrid2.Rows(i).Item(3))

                    Catch ex As Exception
                    End Try

                    Try

                        ' The readable status goes into the added column 1; a failure shows
                        ' "Unable to determine" instead.
                        DataGrid2.Rows(i).Item(1) = f.getSASStatus(DataGrid2.Rows(i).Item(9))
                    Catch SASerr As Exception
                        DataGrid2.Rows(i).Item(1) = "Unable to determine"


                    End Try


                    ' Columns 10 and 7 hold the last status change and created dates.
                    DataGrid2.SetCellStyle(i, 10, l_styleDate)
                    DataGrid2.SetCellStyle(i, 7, l_styleDate)
                Next

                ' Locks grid columns 2 to 10, the query columns plus the added one.
                For ccol = 2 To m_ds.Tables(0).Columns.Count
                    DataGrid2.Cols(ccol).AllowEditing = False
                Next
                DataGrid2.Cols(0).Visible = False
                Try
                    ' Hides the raw status column once it has been turned into readable text in
                    ' column 1.
                    DataGrid2.Cols(9).Visible = False
                Catch ex As Exception

                End Try

                DataGrid2.AutoSizeCols()
                addStatusRow("Retrieved " & (DataGrid2.Rows.Count() - 1) & " records already processed.")
                ' Processing reads DataGrid1, so the process button stays off while this list is
                ' shown.
                RibbonButton4.Enabled = False

                DataGrid2.Visible = True
                PleaseWait.Visible = False
                Update()
            Else
                ResolutionError.detailedError("Database is not in correct format", "assessing Database structure", False)
            End If


        Catch ex As Exception
            ResolutionError.detailedError(ex.Message + ":" + ex.StackTrace, "Processing Display of Data in Database", False)
        Finally
        End Try

    End Sub

    Private Sub info(ByVal info As String)
        MsgBox("Info:" & info)
    End Sub
 
    Private Sub BtnChooseDB_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnChooseDB.Click
     
        With OpenFileDialog1
            ' Only .mdb files are offered.
            .Filter = "MS Access Databases|*.mdb"
            .ShowDialog()
            If .FileName <> "" Then
                ' Setting Text runs the file-exists check in txtDBlocation_TextChanged.
                txtDBlocation.Text = .FileName
            End If
        End With

    End Sub

    Private Sub btnExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Application.Exit()
    End Sub

    Private Sub LaunchiFormWindow(ByVal sender As System.Object, ByVal e As System.EventArgs)


    End Sub
    Private Sub BtnSelect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub
    Private Sub BtnRegisteredUser_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        MsgBox(ConfigurationManager.AppSettings("Capture.RegisteredUser").ToString, , "Registered User")
    End Sub
    ''' <summary>
    ''' WaitForExit blocks the form until the launched program ends; Close then releases the process
    ''' resources so Process1 can be started again.
    ''' </summary>
    Private Sub BtnLaunchCapturePro_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Process1.Start()
        Process1.WaitForExit()
        Process1.Close()
    End Sub
    Private Sub Process1_Exited(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Process1.Exited

    End Sub
    Private Sub BtnChooseDB_MouseHover(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnChooseDB.MouseHover
        toolTip.SetToolTip(BtnChooseDB, "Click this button to choose which database you want to process applications from")

    End Sub
    Private Sub BtnSubmittedApps_MouseHover(ByVal sender As System.Object, ByVal e As System.EventArgs)
        toolTip.SetToolTip(RibbonButton5, "Click here to see details of the applications that have already been processed")
    End Sub
    Private Sub btnExit_MouseHover(ByVal sender As System.Object, ByVal e As System.EventArgs)
        toolTip.SetToolTip(RibbonButton2, "Click here to leave the Application")


    End Sub
    Private Sub BtnLaunchCapturePro_MouseHover(ByVal sender As System.Object, ByVal e As System.EventArgs)
        toolTip.SetToolTip(RibbonButton1, "launches the Capture Pro utility to manage the indexing of scanned documents")

    End Sub
    Private Sub BtnDisplay_MouseHover(ByVal sender As System.Object, ByVal e As System.EventArgs)
        toolTip.SetToolTip(RibbonButton3, "Displays the applications which are ready for processing in the " & txtDBlocation.Text & " database")
    End Sub
    Private Sub BtnProcess_MouseHover(ByVal sender As System.Object, ByVal e As System.EventArgs)
        toolTip.SetToolTip(RibbonButton4, "Processes the selected application listed below")
    End Sub

    ''' <summary>
    ''' Same launch as BtnLaunchCapturePro_Click; the form stays blocked until the program exits.
    ''' </summary>
    Private Sub RibbonButton1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RibbonButton1.Click
        Process1.Start()
        Process1.WaitForExit()
        Process1.Close()
    End Sub

    ''' <summary>
    ''' Shows both tick buttons for the unprocessed list; each of them later hides itself and shows
    ''' the other.
    ''' </summary>
    Private Sub RibbonButton3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RibbonButton3.Click
        btnAdd.Visible = True
        btnRemove.Visible = True
        DescLabel.Text = "Applications Scanned, but not yet marked for Capture processing"
        BtnDisplay_Click(sender, e)

    End Sub

    ''' <summary>
    ''' The tick buttons act only on DataGrid1, so they are hidden for the submitted list.
    ''' </summary>
    Private Sub RibbonButton5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RibbonButton5.Click
        btnAdd.Visible = False
        btnRemove.Visible = False
        DescLabel.Text = "Applications which have been scanned and marked for Capture processing."
        BtnSubmittedApps_Click(sender, e)
    End Sub

    Private Sub RibbonButton4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RibbonButton4.Click
        BtnProcess_Click(sender, e)
    End Sub

    Private Sub RibbonButton2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RibbonButton2.Click
        Application.Exit()
    End Sub

    Private Sub PleaseWait_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PleaseWait.Click

    End Sub

    ''' <summary>
    ''' Clears the tick in column 1 for every data row, then offers only the opposite action.
    ''' </summary>
    Private Sub btnRemove_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRemove.Click
        For r As Integer = 1 To DataGrid1.Rows.Count - 1
            DataGrid1.SetCellCheck(r, 1, C1.Win.C1FlexGrid.CheckEnum.Unchecked)

        Next
        btnAdd.Visible = True
        btnRemove.Visible = False
    End Sub

    ''' <summary>
    ''' Ticks column 1 for every data row, then offers only the clear action.
    ''' </summary>
    Private Sub btnAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAdd.Click

        For r As Integer = 1 To DataGrid1.Rows.Count - 1
            DataGrid1.SetCellCheck(r, 1, C1.Win.C1FlexGrid.CheckEnum.Checked)
        Next
        btnRemove.Visible = True
        btnAdd.Visible = False
    End Sub

    ''' <summary>
    ''' Inserts each message at row 1, just under the header, so the newest entry is always at the
    ''' top. The Action column is autosized but kept at least 200 pixels wide, and any error is
    ''' swallowed so logging never interrupts the caller.
    ''' </summary>
    Public Sub addStatusRow(ByVal msg As String)
        Try
            Dim l_row As Row
            l_row = flxstatus.Rows.Insert(1)
            flxstatus.Item(l_row.Index, 1) = Format(Now, "dd/MM/yy") & " " & Format(Now, "h:mm:ss")
            flxstatus.Item(l_row.Index, 2) = msg
            flxstatus.AutoSizeCols(2)
            If flxstatus.Cols(2).Width < 200 Then flxstatus.Cols.Item(2).Width = 200
            flxstatus.SetCellStyle(l_row.Index, 1, m_RowStyle)
            flxstatus.SetCellStyle(l_row.Index, 2, m_RowStyle)

        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Leaves the log grid with one fixed header row and three columns, hiding column 0, so data
    ''' rows start at 1 as addStatusRow expects.
    ''' </summary>
    Private Sub setupgrid()
        Try

            flxstatus.Cols.Item(0).Visible = False
            flxstatus.Rows.Count = 1

            flxstatus.Cols.Count = 3
            flxstatus.Cols(1).Caption = "Time"
            flxstatus.Cols(2).Caption = "Action"
            Dim l_styleDate As C1.Win.C1FlexGrid.CellStyle = DataGrid2.Styles.Add("DateStyle")
            l_styleDate.Format = "dd-MMM-yyyy HH:mm"
        Catch ex As Exception

        End Try

     
    End Sub

    ''' <summary>
    ''' This runs on every keystroke in the path box and logs a message for each missing path.
    ''' "c:\" is the designer's initial text.
    ''' </summary>
    Private Sub txtDBlocation_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtDBlocation.TextChanged

        ' The background turns white for an existing file and coral for a missing one, as a visual
        ' cue beside the path box.
        If File.Exists(txtDBlocation.Text) Then
            GroupBox3.BackColor = Color.White

        Else
            ' Logged for any missing path; the extra line below names the path unless it is still
            ' the designer's text.
            addStatusRow("Default database in configuration does not exist")
            If txtDBlocation.Text <> "c:\" Then
                addStatusRow("Selected database " & txtDBlocation.Text & " does not exist")
            End If
            GroupBox3.BackColor = Color.Coral
        End If
    End Sub
End Class
End Namespace
