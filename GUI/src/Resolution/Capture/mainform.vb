' Lists applications from the archive table of a chosen Jet (.mdb) database, lets the user tick
' which to send on, and processes the ticked ones as the Capture.Version setting directs.
' BtnDisplay_Click validates the database through DBValid and fieldexists, fills the shared
' m_objDataSet and sets m_strConnection. BtnProcess_Click depends on both, so a display must come
' first. Version 1.3 hands each record to functions.ProcessApplication. Version 1.2 builds an
' SAPApplication from record flags, which ProcessBCApplication fills with CAB-packed documents,
' writes as XML and sends. Successful applications get processed = -1, which moves them from the
' display list to the submitted list.
Imports System.ComponentModel
Imports System.IO
Imports System.Configuration
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports System.Xml
Imports ADODB
Imports ADOX
Imports C1.Win.C1FlexGrid
Imports Resolution.Capture
Imports Resolution.Capture.Common
Imports Resolution.Common
Imports Resolution.Error
Imports Resolution.SAP.Packager
Namespace Resolution.Capture
Public Class mainform

    Private Const m_IsiFormsUsed As Boolean = False

    ''' <summary>
    ''' Holds the single "ApplicationsReady" table that both list views fill and BtnProcess_Click
    ''' walks. Clear empties rows but keeps the table and its columns, so the same object is reused
    ''' on every display.
    ''' </summary>
    Private m_objDataSet As New System.Data.DataSet

    ''' <summary>
    ''' Jet connection string for the database named in txtDBlocation, rebuilt by DBValid and by
    ''' both list views. BtnProcess_Click and ConsolidateField use whatever value the last view
    ''' left, even if the text box has changed since.
    ''' </summary>
    Private m_strConnection As String
    Private m_strToAddress As String
    ''' <summary>
    ''' Prefix joined in front of each record's imagereference in ProcessBCApplication to give the
    ''' image's path.
    ''' </summary>
    Private m_strFileLocation As String = System.Configuration.ConfigurationSettings.AppSettings("Capture.FileLocation")
    ''' <summary>
    ''' Validity flag for the chosen database. The list views set it True before calling DBValid,
    ''' and DBValid and fieldexists only ever set it False, so it is True afterwards only if every
    ''' check passed.
    ''' </summary>
    Private m_isDatabaseCorrect As Boolean = True

    ''' <summary>
    ''' Built from record flags in the 1.2 branch of BtnProcess_Click, reset to Nothing for each
    ''' application, and filled with documents by ProcessBCApplication.
    ''' </summary>
    Private m_objSAPApplication As SAPApplication
    ''' <summary>
    ''' True when the current application should be marked processed in the archive table; decided
    ''' afresh for each application.
    ''' </summary>
    Private updateDb As Boolean = True
    Private m_strWORKING_FOLDER As String = System.Configuration.ConfigurationSettings.AppSettings("Capture.WorkingFolder")
    ''' <summary>
    ''' Shown in brackets after the assembly version on the version label.
    ''' </summary>
    Private m_strversion As String = System.Configuration.ConfigurationSettings.AppSettings("Capture.Version")
    ''' <summary>
    ''' Connection shared by BtnProcess_Click and ProcessBCApplication; it is opened at the start of
    ''' a run and closed in that run's Finally block.
    ''' </summary>
    Private m_objConnection As New System.Data.OleDb.OleDbConnection

    ''' <summary>
    ''' Configures the external process from settings, then fills the labels and title from further
    ''' settings. The first failure inside the Try is reported once and leaves the remaining labels
    ''' as the designer set them. For example, a missing key returns Nothing, and calling ToString
    ''' on it throws.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'This call is required by the Win Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

        Process1.StartInfo.FileName = System.Configuration.ConfigurationSettings.AppSettings("Capture.Pro.StartInfo.FileName")
        ' The launched program receives the default database path as its command line, not the
        ' path later chosen in the text box.
        Process1.StartInfo.Arguments = System.Configuration.ConfigurationSettings.AppSettings("capture.DefaultDatabaseLocation")

        Try
            lblVersion.Text = "Code Version " & System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString & " (" & m_strversion & ")"
            lblAppConfigDate.Text = "App Config : " & System.Configuration.ConfigurationSettings.AppSettings("Capture.AppConfigDate").ToString
            ' The text box is the source of every later connection string; the label mirrors it
            ' for when the box is hidden.
            txtDBlocation.Text = System.Configuration.ConfigurationSettings.AppSettings("Capture.DefaultDatabaseLocation").ToString
            lblDBlocation.Text = txtDBlocation.Text
            DatabaseDisplayBoxes(System.Configuration.ConfigurationSettings.AppSettings("Capture.ChooseDataBase"))
            Me.Text = "Capture System - " & System.Configuration.ConfigurationSettings.AppSettings("Capture.Department").ToString & " Department - " & System.Configuration.ConfigurationSettings.AppSettings("Capture.RegisteredUser").ToString

        Catch ex As Exception
            ResolutionError.detailedError("Error initialising", "Selecting Database", False)
        End Try
    End Sub
    ''' <summary>
    ''' Only the value "TRUE", in any letter case, shows the editable path box and the chooser
    ''' button and hides the read-only label. Any other value, including a missing setting, does the
    ''' reverse, so the user then cannot change databases.
    ''' </summary>
    Private Sub DatabaseDisplayBoxes(ByVal v_configsetting As String)


        Dim btnvisibleValue As Boolean
        Dim visibleValue As Boolean
        Dim lblvisibleValue As Boolean
        If UCase(v_configsetting) = "TRUE" Then
            visibleValue = True
            btnvisibleValue = True
            lblvisibleValue = False
        Else
            visibleValue = False
            btnvisibleValue = False
            lblvisibleValue = True
        End If
        txtDBlocation.Visible = visibleValue
        BtnChooseDB.Visible = btnvisibleValue
        lblDBlocation.Visible = lblvisibleValue


    End Sub

    ''' <summary>
    ''' Checks the chosen database in three steps: the file must exist, a connection must open, and
    ''' the archive table must have the seven columns below. The outcome is reported through
    ''' m_isDatabaseCorrect and error messages, not through the return value, which callers ignore.
    ''' The existence check uses the argument while the connection uses txtDBlocation.Text; both
    ''' callers pass the text box value, so they name the same file.
    ''' </summary>
    Private Function DBValid(ByRef r_selectedDB As String)
        Dim v_adoconnection As New ADODB.Connection
        If Not System.IO.File.Exists(r_selectedDB) Then
            ResolutionError.detailedError("Database " & r_selectedDB & " does not exist", "Selecting Database", False)
            m_isDatabaseCorrect = False
            Exit Function
        Else
            m_strConnection = "Provider=Microsoft.Jet.OLEDB.4.0; Ole DB Services=-4;Data Source=" & txtDBlocation.Text
            Try
                v_adoconnection.Open(m_strConnection)
            Catch ex As Exception
                ResolutionError.detailedError(ex.Message & ":" & ex.StackTrace, "Error connecting to database" & m_strConnection, False)
                m_isDatabaseCorrect = False
                Return False
            End Try
            Try
                ' fieldexists handles its own errors, so a missing column only clears the flag and
                ' the remaining checks still run. The Finally closes the connection on every path
                ' out of this Try.
                fieldexists("processed", v_adoconnection)
                fieldexists("templateid", v_adoconnection)
                fieldexists("serialnumber", v_adoconnection)
                fieldexists("imagereference", v_adoconnection)
                fieldexists("recordid", v_adoconnection)
                fieldexists("created", v_adoconnection)
                fieldexists("description", v_adoconnection)
            Catch ex As Exception
                ResolutionError.detailedError(ex.Message & ":" & ex.StackTrace, "Processing Display of Data in Database", False)
                m_isDatabaseCorrect = False
                Exit Function
            Finally
                v_adoconnection.Close()
                v_adoconnection = Nothing
            End Try
        End If

    End Function

    ''' <summary>
    ''' Looks the column up through an ADOX catalog on the open connection. Indexing the Tables or
    ''' Columns collection by a missing name raises an error, which the Catch turns into
    ''' m_isDatabaseCorrect = False. The return value itself is never set, and a missing archive
    ''' table fails every check.
    ''' </summary>
    Private Function fieldexists(ByVal v_fieldname As String, ByVal v_adoconnection As ADODB.Connection)
        Dim o_CAT As New ADOX.Catalog
        Dim v_column As ADOX.Column
        Dim o_tbl As ADOX.Table

        Try
            o_CAT.ActiveConnection = v_adoconnection
            o_tbl = o_CAT.Tables("archive")
            v_column = o_tbl.Columns(v_fieldname)
        Catch ex As Exception
            m_isDatabaseCorrect = False
            Exit Function
        End Try

    End Function

    ''' <summary>
    ''' Builds the list of applications waiting to be processed. The steps run in this order: reset
    ''' labels, validate the database, rebuild the connection string, run a grouped query, add the
    ''' "Process ?" tick column, bind the grid, then replace cell text row by row. BtnProcess_Click
    ''' calls this again to refresh the list after a run.
    ''' </summary>
    Private Sub BtnDisplay_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnDisplay.Click
        Dim i As Integer

        Dim dataAdapter As System.Data.OleDb.OleDbDataAdapter
        Dim metaDataConn As OleDb.OleDbConnection
        Dim v_strSQL As String
        Dim objConn As System.Data.OleDb.OleDbConnection
        Dim rowIndex As Integer
        Try
            ' Set before validation, because DBValid can only clear the flag.
            m_isDatabaseCorrect = True
            LblNotProcessed.Visible = False
            LblNotProcessedVal.Visible = False
            LblProcessed.Visible = False
            LblProcessedVal.Visible = False
            lblRecordsToProcess.Visible = True
            lblRecordstoProcessVal.Visible = True
            Me.BtnSelect.Visible = True
            BtnProcess.Enabled = True
            lblRecordsToProcess.Text = "Records to be processed"
            lblinfo.Text = "Getting information from database"
            ' Update repaints now, since the work below runs on the interface thread and the new
            ' label text would otherwise not show until it ends.
            Me.Update()
            DBValid(txtDBlocation.Text)
            If Not (m_isDatabaseCorrect) Then
                ResolutionError.detailedError("Database is not in correct format", "assessing Database structure", False)
                Exit Sub
            End If


            m_strConnection = "Provider=Microsoft.Jet.OLEDB.4.0; Ole DB Services=-4;Data Source=" & txtDBlocation.Text
            m_objDataSet.Clear()
            Try
                objConn = New OleDb.OleDbConnection(m_strConnection)
                Dim l_functions As New functions
                ' An error here is reported and the display still goes on to build and run the
                ' query.
                l_functions.PopulateTemplateIDs(m_strConnection)

            Catch exp As Exception
                ResolutionError.detailedError(exp.Message & ":" & exp.StackTrace, "Processing Display of Data in Database", False)
            End Try
            ' These configured names are pasted into the query text twice, in the select list and
            ' in GROUP BY. Each must be an actual archive column, and both copies of each
            ' expression must match.
            Dim applicant1fld, applicant2fld, Location1fld, Location2fld, Location3fld, worktodofield As String

            applicant1fld = System.Configuration.ConfigurationSettings.AppSettings("Capture.Display.applicant1fld")
            applicant2fld = System.Configuration.ConfigurationSettings.AppSettings("Capture.Display.applicant2fld")
            Location1fld = System.Configuration.ConfigurationSettings.AppSettings("Capture.Display.location1fld")
            Location2fld = System.Configuration.ConfigurationSettings.AppSettings("Capture.Display.location2fld")
            Location3fld = System.Configuration.ConfigurationSettings.AppSettings("Capture.Display.location3fld")
            worktodofield = System.Configuration.ConfigurationSettings.AppSettings("Capture.Display.worktodofield")

            Dim v_sqlParts(14) As String
            ' The self-join pairs every archive row with every row sharing its serial number, so a
            ' group holding one archive row counts as many documents as there are records with
            ' that serial. The work text is cut to its first 15 characters.
            v_sqlParts(0) = "SELECT archive.SerialNumber,archive.templateID as [Application type], " & _
                            "archive." & applicant1fld & " + ' ' + archive." & applicant2fld & " as Applicant, " & _
                            "archive." & Location1fld & "  + ' ' + archive." & Location2fld & " + ' ' + archive." & Location3fld & " as Location, " & _
                            "left(archive." & worktodofield
            v_sqlParts(1) = ",15) as [Work to be done], " & _
                             "archive.Created as [Entered Date],Count(Archive_1.RecordId) AS [# Documents]  " & _
                             "FROM Archive INNER JOIN Archive AS Archive_1 ON Archive.SerialNumber = Archive_1.SerialNumber " & _
                             "GROUP BY Archive.SerialNumber, Archive.templateid, " & _
                             "[archive].[" & applicant1fld & "]+' '+[archive].[" & applicant2fld & "], " & _
                             "Archive." & Location1fld & "+' '+archive." & Location2fld & "+' '+archive." & Location3fld & "," & _
                             " left(Archive." & worktodofield & ",15), Archive.Created, InStr(1,""" & System.Configuration.ConfigurationSettings.AppSettings("Capture.templateIDs")

            ' InStr(1, list, templateid) > 0 keeps rows whose template id occurs anywhere in the
            ' configured list. With list "AB,CD", id "CD" gives 4 and is kept, while id "EF" gives
            ' 0 and is dropped. The list sits inside double quotes in the SQL, so it cannot itself
            ' contain a double quote.
            v_sqlParts(2) = """,archive.[templateid]), Archive.Processed HAVING (((InStr(1,""" & System.Configuration.ConfigurationSettings.AppSettings("Capture.templateIDs")

            ' Processed = 0 selects records not yet marked. BtnProcess_Click sets the field to -1
            ' on success, so processed applications drop out of this list.
            v_sqlParts(3) = """,archive.[templateid]))>0) AND ((Archive.Processed)=0));"
            v_strSQL = v_sqlParts(0) & v_sqlParts(1) & v_sqlParts(2) & v_sqlParts(3)
            m_objDataSet.Clear()

            dataAdapter = New System.Data.OleDb.OleDbDataAdapter(v_strSQL, objConn)
            dataAdapter.Fill(m_objDataSet, "ApplicationsReady")
            Dim fieldaddedsuccess As Boolean = True
            Try
                Dim checkheading As String = "Process ?"
                DataGrid1.Cols(0).Visible = False
                Dim boolColumn As New DataColumn
                boolColumn.DataType = System.Type.GetType("System.Boolean")
                boolColumn.ColumnName = checkheading
                ' Every listed application therefore starts ticked, and BtnProcess_Click processes
                ' each row the user leaves ticked.
                boolColumn.DefaultValue = True
                ' Clear empties rows but keeps columns, so on a later display the column already
                ' exists and is not added again. Rebinding rebuilds the grid columns in table
                ' order, so the tick column is moved to the front on every display.
                If Not m_objDataSet.Tables("ApplicationsReady").Columns.Contains(checkheading) Then m_objDataSet.Tables("ApplicationsReady").Columns.Add(boolColumn)
            Catch ex As Exception
                fieldaddedsuccess = False

            End Try
            DataGrid1.SetDataBinding(m_objDataSet, "ApplicationsReady")
            If fieldaddedsuccess Then
                ' The query returns seven columns, so the tick is the eighth table column. Grid
                ' column 0 is the fixed column, so table column k shows as grid column k + 1 and
                ' the tick starts at grid 8. After Move(8, 1), grid 1 is the tick, 2 the serial
                ' number, 3 the template id, 4 the applicant, 5 the location and 7 the date.
                DataGrid1.Cols.Move(8, 1)
            End If
            Dim funcs As New functions
            Dim l_common As New Common
            metaDataConn = l_common.MakeMetaDataConnection
            ' Row 0 is the header row, so data rows start at 1. For version 1.3 the applicant and
            ' location cells are replaced by values looked up from the template id in column 3 and
            ' the serial number in column 2. Column 3 is replaced by getTemplateType only
            ' afterwards, because both lookups need the raw template id.
            For rowIndex = 1 To DataGrid1.Rows.Count - 1
                If System.Configuration.ConfigurationSettings.AppSettings("Capture.Version") = "1.3" Then

                    DataGrid1.Rows(rowIndex).Item(4) = funcs.getapplicantInfo(DataGrid1.Rows(rowIndex).Item(3), DataGrid1.Rows(rowIndex).Item(2), m_strConnection, metaDataConn)
                    DataGrid1.Rows(rowIndex).Item(5) = funcs.getLocationInfo(DataGrid1.Rows(rowIndex).Item(3), DataGrid1.Rows(rowIndex).Item(2), m_strConnection, metaDataConn)
                End If
                DataGrid1.Rows(rowIndex).Item(3) = funcs.getTemplateType(DataGrid1.Rows(rowIndex).Item(3))
            Next

            DataGrid1.Visible = True
            ' With eight table columns, i runs from 2 to 8 and locks every grid column except the
            ' tick in column 1, so the tick is the only cell the user can change.
            For i = 2 To m_objDataSet.Tables(0).Columns.Count
                DataGrid1.Cols(i).AllowEditing = False
            Next
            DataGrid1.Cols(1).Visible = True
            Try
                DataGrid1.Cols(9).Visible = False
                DataGrid1.Cols(7).Visible = True
            Catch exp As Exception

            End Try

            DataGrid1.AutoSizeCols()

            ' The count is of grouped table rows, one per application shown.
            lblRecordstoProcessVal.Text = m_objDataSet.Tables(0).Rows.Count.ToString
            lblinfo.Text = "Retrieved data from database"
            BtnProcess.Enabled = True
            Me.Update()


        Catch exy As Exception
            ResolutionError.detailedError(exy.Message & ":" & exy.StackTrace, "Processing Display of Data in Database", False)

        Finally

        End Try


    End Sub

    ''' <summary>
    ''' Reads a field from the first archive row matching the template id and serial number and, if
    ''' it is not null, writes it into the record given by r_recordid. v_boolean chooses whether the
    ''' value keeps its own type or is first turned into a string. If no row matches, Rows(0) throws
    ''' and the bare Catch reports Err.Description. No return value is ever set.
    ''' </summary>
    Private Function ConsolidateField(ByRef r_fieldname As String, ByRef r_Serialnumber As String, ByRef r_templateid As String, ByRef r_recordid As Integer, ByVal v_boolean As Boolean)
        'takes the string and populates all records within the same document with the same data

        Dim v_fieldValue As Object
        Dim objConn As New System.Data.OleDb.OleDbConnection(m_strConnection)
        Dim dataAdapter As System.Data.OleDb.OleDbDataAdapter
        Dim dsDataPackage As New System.Data.DataSet
        Dim v_strSQL As String
        Dim v_fieldString As String
        Try


            ' The field name goes into the SQL text itself, so it must be a valid archive column
            ' name. OleDb binds ? markers by position, so parameters are added in marker order.
            v_strSQL = "select " & r_fieldname & " from archive where templateid = ? and serialnumber = ?"
            dataAdapter = New System.Data.OleDb.OleDbDataAdapter(v_strSQL, objConn)
            dataAdapter.SelectCommand.Parameters.Add(New System.Data.OleDb.OleDbParameter("@templateid", r_templateid))
            dataAdapter.SelectCommand.Parameters.Add(New System.Data.OleDb.OleDbParameter("@serialnumber", r_Serialnumber))
            dataAdapter.Fill(dsDataPackage, "ApplicationsReady")

            If Not IsDBNull(dsDataPackage.Tables(0).Rows(0).Item(0)) Then
                v_fieldString = dsDataPackage.Tables(0).Rows(0).Item(0)
                v_fieldValue = dsDataPackage.Tables(0).Rows(0).Item(0)
                v_strSQL = "update archive set " & r_fieldname & " = ? where recordid = " & r_recordid

                Dim objCmd1 As New System.Data.OleDb.OleDbCommand(v_strSQL)
                If v_boolean Then
                    objCmd1.Parameters.Add(New System.Data.OleDb.OleDbParameter("@value", v_fieldValue))
                Else
                    objCmd1.Parameters.Add(New System.Data.OleDb.OleDbParameter("@value", v_fieldString))
                End If
                objCmd1.Connection = objConn
                If objConn.State = ConnectionState.Closed Then
                    objConn.Open()
                End If
                objCmd1.ExecuteNonQuery()


            End If

        Catch
            ResolutionError.detailedError(Err.Description, "Consolidating data for " & r_fieldname & " on application " & r_Serialnumber, False)
        End Try

    End Function
    ''' <summary>
    ''' Processes every application in the displayed table whose tick is set and counts the rest as
    ''' not processed. It relies on the last display having filled m_objDataSet and set
    ''' m_strConnection. For each application it reads the archive records, handles them as the
    ''' configured version requires, and marks the serial number processed if updateDb ends True.
    ''' </summary>
    Private Sub BtnProcess_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnProcess.Click
        Dim loopCount As Integer
        Dim v_unprocessedPDFs As Integer
        Dim v_processedPDFs As Integer

        Dim v_serialnumber As String

        v_unprocessedPDFs = 0
        v_processedPDFs = 0
        Try
            BtnProcess.Enabled = False
            BtnProcess.Text = "Processing..."
            lblinfo.Text = "Processing information"
            lblRecordsToProcess.Text = "Processing record :"
            Me.Update()
            lblRecordsToProcess.Visible = True
            lblRecordstoProcessVal.Visible = True
            LblProcessed.Visible = False
            LblProcessedVal.Visible = False
            LblNotProcessed.Visible = False
            LblNotProcessedVal.Visible = False
            Me.BtnSelect.Visible = False


        Catch ex As Exception
            ResolutionError.detailedError(ex.Message, "Setting up buttons and labels", False)
        End Try
        Dim l_reader As System.Data.OleDb.OleDbDataReader
        Try

            Dim l_sqlcommand As OleDb.OleDbCommand
            ' The connection is closed at the end of each run, so the connection string of the
            ' database last displayed is applied here.
            If m_objConnection.State = ConnectionState.Closed Then
                m_objConnection.ConnectionString = m_strConnection
                m_objConnection.Open()
            End If
            For loopCount = 0 To m_objDataSet.Tables(0).Rows.Count - 1
                ' Progress is one-based: the first row shows 1.
                lblRecordstoProcessVal.Text = loopCount + 1
                Me.Update()
                ' The "Process ?" tick is read from the same table row as the serial number, so the
                ' grid's row order and column order do not matter.
                If m_objDataSet.Tables(0).Rows(loopCount).Item("Process ?") Then


                    ' Column 0 of the table is SerialNumber, the first column of the display
                    ' query, which the display never overwrites.
                    v_serialnumber = m_objDataSet.Tables(0).Rows(loopCount).Item(0)
                    ' Both are reset for each application, so nothing is left over from the previous one.
                    m_objSAPApplication = Nothing
                    updateDb = False
                    ' Records whose template is 'unknown' are left out of processing.
                    Dim strsql As String = "select * from archive where [serialnumber] = ? and templateid <> 'unknown' "
                    l_sqlcommand = New System.Data.OleDb.OleDbCommand(strsql, m_objConnection)
                    l_sqlcommand.CommandType = CommandType.Text
                    l_sqlcommand.Parameters.Add(New System.Data.OleDb.OleDbParameter("@serialnumber", v_serialnumber))
                    l_reader = l_sqlcommand.ExecuteReader()
                    ' With Capture.CouncilID "X" and serial "42" the id is "X-999-42".
                    ' ProcessBCApplication later uses it, in braces, as the XML file name.
                    Dim v_strUID As String = System.Configuration.ConfigurationSettings.AppSettings("Capture.CouncilID") & "-999" & "-" & v_serialnumber

                    Do While l_reader.Read()
                        Select Case System.Configuration.ConfigurationSettings.AppSettings("Capture.Version")

                            Case "1.3"
                                ' Only records whose template id occurs in the configured list are
                                ' handed on. Or, unlike OrElse, always evaluates
                                ' ProcessApplication, so every such record is processed even after
                                ' one has succeeded.
                                If InStr(System.Configuration.ConfigurationSettings.AppSettings("Capture.templateIDs"), l_reader("templateid")) > 0 Then
                                    Dim l_funcs As New functions

                                    ' Any record processed successfully marks the application.
                                    updateDb = l_funcs.ProcessApplication(l_reader("templateid"), l_reader, m_strConnection, v_strUID) Or updateDb
                                End If
                            ' The flags are tested in this order, and the first equal to -1, Jet's
                            ' stored true, picks the builder. Each record reassigns
                            ' m_objSAPApplication, so with several records the object from the
                            ' last matching record is the one sent. A record with no flag set is
                            ' reported and leaves the previous object in place. For any other
                            ' version neither branch runs, updateDb stays False and nothing is
                            ' marked.
                            Case "1.2"
                                Dim l_funcs As New functions
                                If l_reader("is_fullplans") = -1 Then
                                    m_objSAPApplication = l_funcs.FullPlansSubmission(l_reader)
                                ElseIf l_reader("is_buildingnotice") = -1 Then
                                    m_objSAPApplication = l_funcs.BuildingNoticeSubmission(l_reader)
                                ElseIf l_reader("is_regularisationCert") = -1 Then
                                    m_objSAPApplication = l_funcs.RegularisationCertificateSubmission(l_reader)
                                ElseIf l_reader("is_replacementDandW") = -1 Then
                                    m_objSAPApplication = l_funcs.ReplacementDoorsAndWindowsSubmission(l_reader)

                                Else
                                    ResolutionError.detailedError("", "Application type not currently supported", False)

                                End If

                        End Select

                    Loop

                    ' Closed here because the update below and the reader in ProcessBCApplication
                    ' use the same connection, which serves only one open reader at a time.
                    l_reader.Close()

                    Select Case System.Configuration.ConfigurationSettings.AppSettings("Capture.Version")

                        Case "1.2"

                            ' This relies on m_objSAPApplication having been built by the 1.2
                            ' branch in the reader loop above. An application without one is
                            ' neither sent nor marked. It adds to the two counters by reference.
                            updateDb = m_objSAPApplication IsNot Nothing AndAlso ProcessBCApplication(v_serialnumber, v_strUID, v_unprocessedPDFs, v_processedPDFs)

                        Case "1.3"
                            ' A failed 1.3 application raises neither counter.
                            If updateDb Then v_processedPDFs = v_processedPDFs + 1

                    End Select
                    ' updateDb was reset for this application above, so only this application's
                    ' result decides the update.
                    If updateDb = True Then

                        ' Parameters.Clear drops the select's serial parameter, and the two new
                        ' ones are added in the order of the ? markers, date first. The update
                        ' marks every record with that serial number, including those with
                        ' template 'unknown'.
                        strsql = "update archive set processed = -1, processedwhen = ? where [serialnumber] = ?"
                        l_sqlcommand.Connection = m_objConnection
                        l_sqlcommand.CommandType = CommandType.Text
                        l_sqlcommand.CommandText = strsql
                        l_sqlcommand.Parameters.Clear()
                        ' Now is the local time.
                        l_sqlcommand.Parameters.Add("@processedwhen", OleDb.OleDbType.Date).Value = Now
                        l_sqlcommand.Parameters.Add(New System.Data.OleDb.OleDbParameter("@serialnumber", v_serialnumber))
                        If m_objConnection.State = ConnectionState.Closed Then
                            m_objConnection.Open()
                        End If
                        ' Zero rows affected means no record with that serial number was found.
                        If l_sqlcommand.ExecuteNonQuery() = 0 Then
                            MsgBox("Failed to update record " & strsql)
                        End If


                    End If
                Else
                    ' Unticked rows count as not processed.
                    v_unprocessedPDFs = v_unprocessedPDFs + 1

                End If

            Next
            ' Shows the totals, then reloads the list. Because the display selects Processed = 0,
            ' applications just marked drop out.
            lblRecordsToProcess.Visible = False
            lblRecordstoProcessVal.Visible = False
            LblProcessed.Visible = True
            LblProcessedVal.Visible = True
            LblProcessedVal.Text = v_processedPDFs.ToString
            LblNotProcessed.Visible = True
            LblNotProcessedVal.Visible = True
            LblNotProcessedVal.Text = v_unprocessedPDFs.ToString
            lblinfo.Text = "Finished processing"
            BtnProcess.Text = "Process"
            Me.BtnSelect.Visible = True
            BtnDisplay_Click(sender, e)
            Me.Update()

        Catch exy As Exception
            ResolutionError.detailedError(exy.Message & vbCrLf & exy.StackTrace, "Processing application", False)

        Finally
            ' A reader left open by an error in the read loop is closed, and so is the connection,
            ' which the next run opens again on the database then displayed.
            If Not l_reader Is Nothing Then l_reader.Close()
            m_objConnection.Close()
            BtnDisplay_Click(sender, e)
            Me.Update()
        End Try

    End Sub

    ''' <summary>
    ''' Builds and sends one version 1.2 application. Each archive record of the serial number has
    ''' its image packed into a CAB file and added as a document with its details; unlike the
    ''' caller's query, this one keeps 'unknown' templates. The application is then written as XML
    ''' and sent. It needs m_objConnection open with no other reader on it, and m_objSAPApplication
    ''' already built. A successful send adds one to IntProcessed and returns True; a failed send
    ''' adds one to IntNonProcessed and returns False. A CAB failure returns False without touching
    ''' either counter.
    ''' </summary>
    Private Function ProcessBCApplication(ByVal v_strserial As String, ByVal v_struid As String, ByRef IntNonProcessed As Integer, ByRef IntProcessed As Integer) As Boolean
        Dim strsql As String
        Dim sqlcommand As System.Data.OleDb.OleDbCommand
        Dim reader As System.Data.OleDb.OleDbDataReader
        Dim workingFolder As String
        ' Declared as Object, so the calls on it are late-bound and resolved only at run time.
        Dim objSMTPEMail As Object
        Dim strEmailErrorLocation As String
        Dim longret As Long
        Dim imageReference As String

        Dim sapdoc As SAPPackage
        Dim emailresult As SMTPEMail.ClassResult

        Dim strSMTP As String
        Dim v_sendtoEmail As String
        Dim fromEmail As String
        Dim v_sapfolder As String
        Dim strabsoluteImagereference As String
        Dim strfilename As String

        Dim strCABFullPath As String
        strsql = "select * from archive where [serialnumber] = ?"

        sqlcommand = New System.Data.OleDb.OleDbCommand(strsql, m_objConnection)
        sqlcommand.CommandType = CommandType.Text
        sqlcommand.Parameters.Add(New System.Data.OleDb.OleDbParameter("@serialnumber", v_strserial))

        reader = sqlcommand.ExecuteReader(CommandBehavior.SingleResult)

        strEmailErrorLocation = System.Configuration.ConfigurationSettings.AppSettings("Capture.EmailErrorLocation")
        workingFolder = System.Configuration.ConfigurationSettings.AppSettings("Capture.CABARCDirectory")
        objSMTPEMail = New SMTPEMail(strEmailErrorLocation, "Capture", workingFolder)

        Do While reader.Read()

            imageReference = m_strFileLocation & reader("imagereference")
            strfilename = Path.GetFileName(imageReference)


            strCABFullPath = objSMTPEMail.GetCABFileFullPath(imageReference)
            longret = objSMTPEMail.CreateCABFile(strCABFullPath, imageReference)
            ' Any return other than 1 stops the whole application. Documents added so far stay in
            ' m_objSAPApplication, which the caller resets before the next application.
            If longret <> 1 Then
                MsgBox("Error creating CAB file" & strCABFullPath & imageReference)
                reader.Close()
                ProcessBCApplication = False
                Exit Function
            End If
            ' Documents and their details are keyed by the bare file name, without its folder.
            m_objSAPApplication.DocumentAdd(strfilename)

            Try
                ' A failure on any detail is reported and the loop goes on to the next record,
                ' keeping the details set before the failure. ToString turns a null column into an
                ' empty string.
                m_objSAPApplication.DocumentDetails(strfilename, "CABFilename") = objSMTPEMail.GetCABFileName(strfilename)
                m_objSAPApplication.DocumentDetails(strfilename, "DrawingNumber") = reader("drawingnumber").ToString
                m_objSAPApplication.DocumentDetails(strfilename, "RevisionNumber") = reader("revisionnumber").ToString
                m_objSAPApplication.DocumentDetails(strfilename, "SheetNumber") = reader("sheetnumber").ToString
                m_objSAPApplication.DocumentDetails(strfilename, "Description") = reader("description").ToString

            Catch ex As Exception
                ResolutionError.detailedError(Err.Description & ex.Source, "Adding values ", False)
            End Try

        Loop
        reader.Close()
        ' With uid "X-999-42" the XML file name is "{X-999-42}".
        m_objSAPApplication.XMLFileName = "{" & v_struid & "}"
        'output to xml file

        v_sapfolder = System.Configuration.ConfigurationSettings.AppSettings("Capture.Storage.Location") & "\generatedoutput\" & v_strserial & "\"

        If Not Directory.Exists(v_sapfolder) Then
            Directory.CreateDirectory(v_sapfolder)
        End If
        m_objSAPApplication.WriteXML(v_sapfolder)

        sapdoc = New SAPPackage(Application.StartupPath, workingFolder)

        strSMTP = System.Configuration.ConfigurationSettings.AppSettings("Capture.smtpserver")
        v_sendtoEmail = System.Configuration.ConfigurationSettings.AppSettings("Capture.sendToEmail")
        fromEmail = System.Configuration.ConfigurationSettings.AppSettings("Capture.FromEmail")
        ' The variable now holds the storage root rather than the per-serial folder, and that root
        ' is what Send receives.
        v_sapfolder = System.Configuration.ConfigurationSettings.AppSettings("Capture.Storage.Location")

        emailresult = sapdoc.Send(m_objSAPApplication, v_sapfolder, v_sendtoEmail, fromEmail, v_struid, strSMTP)
        ' Only cr_Success counts as sent.
        If emailresult = SMTPEMail.ClassResult.cr_Success Then
            IntProcessed = IntProcessed + 1

            Return True
        Else
            IntNonProcessed = IntNonProcessed + 1
            Return False
        End If


    End Function

    ''' <summary>
    ''' Lists applications already marked processed, for viewing only. The query mirrors
    ''' BtnDisplay_Click's, but selects Processed = -1 and shows the processedwhen time as the date.
    ''' Select is hidden and Process disabled, so a normal display must run before anything can be
    ''' processed again. Both views fill the same table name in m_objDataSet.
    ''' </summary>
    Private Sub BtnSubmittedApps_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnSubmittedApps.Click
        Dim i As Integer

        Dim dataAdapter As System.Data.OleDb.OleDbDataAdapter
        Dim metaDataConn As OleDb.OleDbConnection
        Dim v_strSQL As String
        Dim objConn As System.Data.OleDb.OleDbConnection
        Dim rowIndex As Integer
        Try
            m_isDatabaseCorrect = True
            LblNotProcessed.Visible = False
            LblNotProcessedVal.Visible = False
            LblProcessed.Visible = False
            LblProcessedVal.Visible = False
            lblRecordsToProcess.Visible = True
            lblRecordstoProcessVal.Visible = True
            Me.BtnSelect.Visible = False
            BtnProcess.Enabled = False
            lblRecordsToProcess.Text = "Records which have been processed"
            lblinfo.Text = "Getting information from database.."
            Me.Update()

            DBValid(txtDBlocation.Text)
            If Not (m_isDatabaseCorrect) Then
                ResolutionError.detailedError("Database is not in correct format", "assessing Database structure", False)
                Exit Sub
            End If


            m_strConnection = "Provider=Microsoft.Jet.OLEDB.4.0; Ole DB Services=-4;Data Source=" & txtDBlocation.Text
            m_objDataSet.Clear()
            Try
                objConn = New OleDb.OleDbConnection(m_strConnection)
                Dim l_functions As New functions
                l_functions.PopulateTemplateIDs(m_strConnection)

            Catch exp As Exception
                ResolutionError.detailedError(exp.Message & ":" & exp.StackTrace, "Processing Display of Data in Database", False)
            End Try
            Dim applicant1fld, applicant2fld, Location1fld, Location2fld, Location3fld, worktodofield As String

            applicant1fld = System.Configuration.ConfigurationSettings.AppSettings("Capture.Display.applicant1fld")
            applicant2fld = System.Configuration.ConfigurationSettings.AppSettings("Capture.Display.applicant2fld")
            Location1fld = System.Configuration.ConfigurationSettings.AppSettings("Capture.Display.location1fld")
            Location2fld = System.Configuration.ConfigurationSettings.AppSettings("Capture.Display.location2fld")
            Location3fld = System.Configuration.ConfigurationSettings.AppSettings("Capture.Display.location3fld")
            worktodofield = System.Configuration.ConfigurationSettings.AppSettings("Capture.Display.worktodofield")

            Dim v_sqlParts(14) As String
            v_sqlParts(0) = "SELECT archive.SerialNumber,archive.templateID as [Application type], " & _
                            "archive." & applicant1fld & " + ' ' + archive." & applicant2fld & " as Applicant, " & _
                            "archive." & Location1fld & "  + ' ' + archive." & Location2fld & " + ' ' + archive." & Location3fld & " as Location, " & _
                            "left(archive." & worktodofield
            v_sqlParts(1) = ",15) as [Work to be done], " & _
                             "archive.processedwhen as [Submitted Date],Count(Archive_1.RecordId) AS [# Documents]  " & _
                             "FROM Archive INNER JOIN Archive AS Archive_1 ON Archive.SerialNumber = Archive_1.SerialNumber " & _
                             "GROUP BY Archive.SerialNumber, Archive.templateid, " & _
                             "[archive].[" & applicant1fld & "]+' '+[archive].[" & applicant2fld & "], " & _
                             "Archive." & Location1fld & "+' '+archive." & Location2fld & "+' '+archive." & Location3fld & "," & _
                             " left(Archive." & worktodofield & ",15), Archive.processedwhen, InStr(1,""" & System.Configuration.ConfigurationSettings.AppSettings("Capture.templateIDs")

            v_sqlParts(2) = """,archive.[templateid]), Archive.Processed HAVING (((InStr(1,""" & System.Configuration.ConfigurationSettings.AppSettings("Capture.templateIDs")

            v_sqlParts(3) = """,archive.[templateid]))>0) AND ((Archive.Processed)=-1));"
            v_strSQL = v_sqlParts(0) & v_sqlParts(1) & v_sqlParts(2) & v_sqlParts(3)
            m_objDataSet.Clear()

            dataAdapter = New System.Data.OleDb.OleDbDataAdapter(v_strSQL, objConn)
            dataAdapter.Fill(m_objDataSet, "ApplicationsReady")
            Dim fieldaddedsuccess As Boolean = True
            Try
                Dim checkheading As String = "Process ?"
                DataGrid1.Cols(0).Visible = False
                Dim boolColumn As New DataColumn
                boolColumn.DataType = System.Type.GetType("System.Boolean")
                boolColumn.ColumnName = checkheading
                boolColumn.DefaultValue = True
                ' Unlike BtnDisplay_Click, the column is added without a check. If Add throws,
                ' fieldaddedsuccess is False and the move below is skipped.
                m_objDataSet.Tables("ApplicationsReady").Columns.Add(boolColumn)
            Catch ex As Exception
                fieldaddedsuccess = False

            End Try
            DataGrid1.SetDataBinding(m_objDataSet, "ApplicationsReady")
            DataGrid1.Refresh()
            If fieldaddedsuccess Then
                DataGrid1.Cols.Move(8, 1)
            End If
            Dim funcs As New functions
            Dim l_common As New Common
            metaDataConn = l_common.MakeMetaDataConnection
            For rowIndex = 1 To DataGrid1.Rows.Count - 1
                If System.Configuration.ConfigurationSettings.AppSettings("Capture.Version") = "1.3" Then

                    DataGrid1.Rows(rowIndex).Item(4) = funcs.getapplicantInfo(DataGrid1.Rows(rowIndex).Item(3), DataGrid1.Rows(rowIndex).Item(2), m_strConnection, metaDataConn)
                    DataGrid1.Rows(rowIndex).Item(5) = funcs.getLocationInfo(DataGrid1.Rows(rowIndex).Item(3), DataGrid1.Rows(rowIndex).Item(2), m_strConnection, metaDataConn)
                End If
                DataGrid1.Rows(rowIndex).Item(3) = funcs.getTemplateType(DataGrid1.Rows(rowIndex).Item(3))
            Next

            DataGrid1.Visible = True
            For i = 2 To m_objDataSet.Tables(0).Columns.Count
                DataGrid1.Cols(i).AllowEditing = False
            Next
            ' The tick column is hidden, since nothing in this view is processed.
            DataGrid1.Cols(1).Visible = False
            Try
                DataGrid1.Cols(9).Visible = True
                DataGrid1.Cols(7).Visible = False
            Catch exp As Exception

            End Try

            DataGrid1.AutoSizeCols()

            lblRecordstoProcessVal.Text = m_objDataSet.Tables(0).Rows.Count.ToString
            lblinfo.Text = "Retrieved data from database"
            BtnProcess.Enabled = False
            Me.Update()


        Catch exy As Exception
            ResolutionError.detailedError(exy.Message & ":" & exy.StackTrace, "Processing Display of Data in Database", False)

        Finally

        End Try


    End Sub


    Private Sub info(ByVal info As String)
        MsgBox("Info:" & info)
    End Sub

    ''' <summary>
    ''' Sets the path only; the file is validated at the next display. A cancelled dialog leaves
    ''' FileName as it was, so the box keeps or receives the last file chosen.
    ''' </summary>
    Private Sub BtnChooseDB_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnChooseDB.Click
        With OpenFileDialog1
            ' Only .mdb files are offered, matching the Jet provider used for every connection.
            .Filter = "MS Access Databases|*.mdb"
            .ShowDialog()
            If .FileName <> "" Then
                txtDBlocation.Text = .FileName
            End If
        End With
    End Sub

    Private Sub btnExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExit.Click
        Application.Exit()
    End Sub


    Private Sub LaunchiFormWindow(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    ''' <summary>
    ''' Any text other than "Select All", in any letter case, takes the deselect branch, and each
    ''' click flips the text. Grid column 1 is the tick column after the display's move, and row 0
    ''' is the header, so rows start at 1.
    ''' </summary>
    Private Sub BtnSelect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnSelect.Click
        Dim v_intx As Integer
        If UCase(BtnSelect.Text) = "SELECT ALL" Then
            BtnSelect.Text = "Deselect All"
            For v_intx = 1 To DataGrid1.Rows.Count - 1
                DataGrid1.SetCellCheck(v_intx, 1, C1.Win.C1FlexGrid.CheckEnum.Checked)

            Next
        Else
            BtnSelect.Text = "Select All"
            For v_intx = 1 To DataGrid1.Rows.Count - 1
                DataGrid1.SetCellCheck(v_intx, 1, C1.Win.C1FlexGrid.CheckEnum.Unchecked)

            Next

        End If

    End Sub

    Private Sub BtnRegisteredUser_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        ' A missing Capture.RegisteredUser setting makes ToString throw here.
        MsgBox(System.Configuration.ConfigurationSettings.AppSettings("Capture.RegisteredUser").ToString, MsgBoxStyle.OKOnly, "Registered User")

    End Sub

    Private Sub BtnLaunchCapturePro_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnLaunchCapturePro.Click
        ' WaitForExit blocks the interface thread until the launched program ends, so this form
        ' neither repaints nor responds meanwhile. Close then frees the resources the component
        ' holds for that process.
        Process1.Start()
        Process1.WaitForExit()
        Process1.Close()


    End Sub

    Private Sub Process1_Exited(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Process1.Exited

    End Sub

    Private Sub BtnChooseDB_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnChooseDB.MouseHover
        toolTip.SetToolTip(BtnChooseDB, "Click this button to choose which database you want to process applications from")

    End Sub

    Private Sub BtnSubmittedApps_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnSubmittedApps.MouseHover
        toolTip.SetToolTip(BtnSubmittedApps, "Click here to see details of the applications that have already been processed")
    End Sub

    Private Sub btnExit_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnExit.MouseHover
        toolTip.SetToolTip(btnExit, "Click here to leave the Application")
    End Sub

    Private Sub BtnLaunchCapturePro_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnLaunchCapturePro.MouseHover
        toolTip.SetToolTip(BtnLaunchCapturePro, "launches the Capture Pro utility to manage the indexing of scanned documents")
    End Sub

    Private Sub BtnDisplay_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnDisplay.MouseHover
        ' The path is read at hover time, so the tip follows changes to the text box.
        toolTip.SetToolTip(BtnDisplay, "Displays the applications which are ready for processing in the " & txtDBlocation.Text & " database")

    End Sub

    Private Sub BtnProcess_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnProcess.MouseHover
        toolTip.SetToolTip(BtnProcess, "Processes the selected application listed below")

    End Sub


End Class

End Namespace
