' Turns the archive rows captured for one serial number into submission output:
' ApplicationSubmission fills a resolution XML from the row of the master template, saves it with
' a second wrapper document named Planning.XML, and inserts one archive row for each saved file.
' Helper methods tag rows with template IDs from their flag columns, look up status text, form
' names, location and applicant strings, and mark rows for SAS. The four Submission builders each
' create a new SAPApplication in m_objSAPApplication and then copy named columns into it through
' addDetails, so a builder must run before addDetails is used. m_objConnection is shared:
' PopulateTemplateIDs assigns it before populateTemplateID uses it, and GetAllArchiveRecords
' replaces it with the connection behind the reader it returns.
Imports ADODB
Imports System.Configuration
Imports System.Xml
Namespace GUI
Public Class functions
    ''' <summary>
    ''' Assigned anew by each Submission builder and then filled by addDetails; addDetails writes
    ''' into whichever object the last builder assigned.
    ''' </summary>
    Private m_objSAPApplication As SAPApplication
    Dim m_CaptureCommon As New Common
    ''' <summary>
    ''' Set by each Submission builder from a configuration key and by ApplicationSubmission from
    ''' the form's SendToEmailAddress information.
    ''' </summary>
    Dim m_strToAddress As String
    ''' <summary>
    ''' Shared connection: PopulateTemplateIDs assigns and closes it around its populateTemplateID
    ''' calls, and GetAllArchiveRecords replaces it with the connection owned by the reader it
    ''' returns.
    ''' </summary>
    Private m_objConnection As OleDb.OleDbConnection
    ''' <summary>
    ''' The barcode template IDs are read from the application settings once, when the instance is
    ''' built. PopulateTemplateIDs writes them into archive rows and getTemplateType matches them; a
    ''' missing key leaves the field Nothing.
    ''' </summary>
    Dim m_FullPlansIDPage1 As String = ConfigurationManager.AppSettings("Capture.Barcode.Fullplans.Page1")
    Dim m_BuildingNoticeIDPage1 As String = ConfigurationManager.AppSettings("Capture.Barcode.BuildingNotice.Page1")
    Dim m_RegularisationCertificateIDPage1 As String = ConfigurationManager.AppSettings("Capture.Barcode.RegularisationCertificate.Page1")
    Dim m_ReplacementDandWIDPage1 As String = ConfigurationManager.AppSettings("Capture.Barcode.ReplacementDandW.Page1")
    ''' <summary>
    ''' These planning IDs are only written by PopulateTemplateIDs when Capture.Version is "1.3".
    ''' </summary>
    Dim m_HouseholderApplicationID As String = ConfigurationManager.AppSettings("Capture.Barcode.Planning.HouseholderApplication")
    Dim m_ListedBuildingID As String = ConfigurationManager.AppSettings("Capture.Barcode.Planning.ListedBuilding")
    Dim m_planningapplicationID As String = ConfigurationManager.AppSettings("Capture.Barcode.Planning.PlanningApplication")
    Dim m_ldc191ID As String = ConfigurationManager.AppSettings("Capture.Barcode.Planning.Ldc191")
    Dim m_ldc192ID As String = ConfigurationManager.AppSettings("Capture.Barcode.Planning.Ldc192")
    Dim m_WoodlandApplicationID As String = ConfigurationManager.AppSettings("Capture.Barcode.Planning.WoodlandApplication")
    Dim m_AdvertisementConsentID = ConfigurationManager.AppSettings("Capture.Barcode.Planning.AdvertisementConsent")
    ''' <summary>
    ''' Reused on every ApplicationSubmission call; Load replaces whatever the previous call left in
    ''' the document.
    ''' </summary>
    Dim m_objResolutionXMLDoc As New XmlDocument
    ''' <summary>
    ''' Wrapper document, loaded from the form's DataSpaceXMLDocument template and saved as
    ''' Planning.XML.
    ''' </summary>
    Dim m_datagateXMLDoc As New XmlDocument

    ''' <summary>
    ''' Processes the application.
    ''' </summary>
    ''' <param name="r_templateID">The templateID of the record in the DB.</param>
    ''' <param name="r_objdatareader">The data reader containing the record.</param>
    ''' <param name="r_connstring">The Database connection string.</param>
    ''' <param name="r_strUID">The UID of the record</param>
    ''' <returns>boolean true if the form was processed, otherwise false.</returns>
    ''' <remarks></remarks>
    Public Function ProcessApplication(ByVal r_templateID As String, ByVal r_objdatareader As System.Data.OleDb.OleDbDataReader, ByRef r_connstring As String, ByRef r_strUID As String) As Boolean
        ' The result is exactly that of ApplicationSubmission; a False result is also traced
        ' together with the UID so the failed record can be found.
        If ApplicationSubmission(r_objdatareader, r_connstring, r_strUID) = True Then
            Return True
        Else
            Tracer.Trace("Failed to Process application for UID = " & r_strUID, True, "Application submission")
            Return False
        End If
    End Function
    ''' <summary>
    ''' Sets SAS_Status to 1 and stamps SAS_ToProcess with the current time on every archive row
    ''' with the given serial number. Errors are traced rather than thrown, so the caller never
    ''' learns of a failure.
    ''' </summary>
    Public Sub UpdateSASField(ByVal v_strserialnumber As String, ByVal v_ConnectionString As String)
        Dim strSQLCmd As String
        Dim objcomm As OleDb.OleDbCommand
        Dim objsasconnection As OleDb.OleDbConnection
        Try
            'Update the SAS field for these records....set to TRUE
            objsasconnection = New OleDb.OleDbConnection
            objsasconnection.ConnectionString = v_ConnectionString
            objsasconnection.Open()

            ' The timestamp and the serial number are passed as parameters, in that order.
            strSQLCmd = "update archive set SAS_Status = 1, SAS_ToProcess = ? where [serialnumber] = ?"
            objcomm = New OleDb.OleDbCommand(strSQLCmd)
            objcomm.Connection = objsasconnection
            objcomm.CommandType = CommandType.Text
            objcomm.Parameters.AddWithValue("@sastoprocess", Now)
            objcomm.Parameters.AddWithValue("@serialnumber", v_strserialnumber)
            ' Zero rows affected means no archive row carries this serial number; a message box is
            ' shown and the method carries on without an error.
            If (objcomm.ExecuteNonQuery = 0) Then
                MsgBox("Failed to update record " & strSQLCmd)
            End If

        Catch ex As Exception
            Tracer.Trace("Error in Updating SAS." & ex.Message, True, "UpdateForSAS")
        Finally
            objsasconnection.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Populates the barcodID information in the database so that the application form can be identified.
    ''' </summary>
    ''' <returns>TRUE if populated the database</returns>
    ''' <remarks></remarks>
    Public Function PopulateTemplateIDs(ByVal m_strconnection As String) As Boolean
        ' The new connection goes into the shared field so that every populateTemplateID call
        ' below reuses it; the first call opens it and the Finally block closes it.
        m_objConnection = New OleDb.OleDbConnection(m_strconnection)
        Try

            ' Capture.Version picks which flag columns are mapped. Any value other than "1.2" or
            ' "1.3" updates nothing yet still returns True; a missing setting makes ToString throw
            ' on Nothing, which is caught and returns False.
            If (ConfigurationManager.AppSettings("Capture.Version").ToString = "1.2") Then
                ' Each call only changes rows whose templateid is still 'Unknown', so the order of
                ' calls decides ties. For example, a row with both is_fullPlans and
                ' is_buildingnotice true gets m_FullPlansIDPage1, and the later call no longer
                ' matches it.
                populateTemplateID("IS_fullPlans", m_FullPlansIDPage1)
                populateTemplateID("is_buildingnotice", m_BuildingNoticeIDPage1)
                populateTemplateID("is_regularisationCert", m_RegularisationCertificateIDPage1)
                populateTemplateID("is_replacementDandW", m_ReplacementDandWIDPage1)
            ElseIf ConfigurationManager.AppSettings("Capture.Version").ToString = "1.3" Then
                populateTemplateID("is_PlanningApplication", m_planningapplicationID)
                populateTemplateID("is_HouseholderApplication", m_HouseholderApplicationID)
                populateTemplateID("is_ListedBuildingApplication", m_ListedBuildingID)
                populateTemplateID("is_ldc191Application", m_ldc191ID)
                populateTemplateID("is_ldc192Application", m_ldc192ID)
                populateTemplateID("is_WoodlandApplication", m_WoodlandApplicationID)
                populateTemplateID("is_AdvertisementConsentApplication", m_AdvertisementConsentID)
            End If
            ' Reached even when single updates failed, because populateTemplateID catches and
            ' traces its own errors.
            Return True

        Catch ex As Exception
            Tracer.Trace(ex.Message, True, "populating templateID")
            Return False
        Finally
            m_objConnection.Close()
        End Try
    End Function


    ''' <summary>
    ''' Returns the description text for a SAS status code, or "Error retrieving" when the lookup
    ''' fails in any way.
    ''' </summary>
    Public Function getSASStatus(ByVal v_statusid As Integer) As String
        Dim Conn As OleDb.OleDbConnection
        Dim recordSet As OleDb.OleDbDataReader
        Dim strSQLCmd As String
        Dim objcmd As OleDb.OleDbCommand
        Dim strDescription As String
        Try

            ' ExecuteReader needs an open connection, and no Open call follows, so the connection
            ' returned here is used as it comes.
            Conn = m_CaptureCommon.MakeMetaDataConnection


            ' The status ID is an Integer, so it is concatenated directly into the SQL text.
            strSQLCmd = "select description from SAS_StatusCodes where id_statuscode = " & v_statusid
            objcmd = New OleDb.OleDbCommand(strSQLCmd, Conn)
            objcmd.CommandType = CommandType.Text
            recordSet = objcmd.ExecuteReader()
            ' Only the first row is read. If there is no row, or the description is DBNull,
            ' reading or casting the value throws and the Catch returns "Error retrieving".
            recordSet.Read()
            strDescription = CType(recordSet(0), String)
            Conn.Close()
            Return strDescription
        Catch
            ' Conn is still Nothing when MakeMetaDataConnection itself threw, hence the check
            ' before closing.
            If Not Conn Is Nothing Then Conn.Close()
            Return "Error retrieving"
        End Try
    End Function

    ''' <summary>
    ''' Maps a template ID to a readable form name. Select Case tests the cases in order, so the
    ''' first matching configured ID wins; "10001" is matched as a literal, and any other ID falls
    ''' back to the form's "nameofform" information.
    ''' </summary>
    Public Function getTemplateType(ByVal v_templateID As String) As String
        Dim strTemplateType As String

        Select Case v_templateID
            Case m_FullPlansIDPage1
                strTemplateType = "Full Plans Submission"
            Case m_BuildingNoticeIDPage1
                strTemplateType = "Building Notice"
            Case m_RegularisationCertificateIDPage1
                strTemplateType = "Regularisation Certificate"
            Case m_ReplacementDandWIDPage1
                strTemplateType = "Replacement Doors and Windows"
            Case "10001"
                strTemplateType = "Planning Application"
            Case Else
                strTemplateType = m_CaptureCommon.GetApplicationFormInfo(v_templateID, "nameofform")
        End Select
        Return strTemplateType
    End Function


    ''' <summary>
    ''' Builds one location string from three configured XML elements. Each element name and
    ''' parentage is turned into an archive column name through r_dbconn, and the query itself runs
    ''' on a separate connection built from r_connstring. Without an As clause the function returns
    ''' Object.
    ''' </summary>
    Public Function getLocationInfo(ByRef r_templateID As String, ByRef r_serialnumber As String, ByRef r_connstring As String, ByRef r_dbconn As OleDb.OleDbConnection)
        ' Declared As Object, so the Open, close and dispose calls below are late-bound.
        Dim objconn As Object = New OleDb.OleDbConnection(r_connstring)
        Try
            Dim Location1, Location2, Location3 As String, strsqlCommand As String
            Dim StrLocation As String
            Location1 = m_CaptureCommon.GetFldnameGivenXMLInfo(ConfigurationManager.AppSettings("Capture.XMLData.Location1.ElementName"), ConfigurationManager.AppSettings("Capture.XMLData.Location1.ElementParentage"), r_templateID, r_dbconn)
            Location2 = m_CaptureCommon.GetFldnameGivenXMLInfo(ConfigurationManager.AppSettings("Capture.XMLData.Location2.ElementName"), ConfigurationManager.AppSettings("Capture.XMLData.Location2.ElementParentage"), r_templateID, r_dbconn)
            Location3 = m_CaptureCommon.GetFldnameGivenXMLInfo(ConfigurationManager.AppSettings("Capture.XMLData.Location3.ElementName"), ConfigurationManager.AppSettings("Capture.XMLData.Location3.ElementParentage"), r_templateID, r_dbconn)

            ' The resolved column names are placed in the SQL text, while the template ID and
            ' serial number are bound as ? parameters in that order. For example, columns A, B and
            ' C give SELECT A + ' ' + B + ' ' + C as Location.
            strsqlCommand = "SELECT " & Location1 & "  + ' ' + " & Location2 & " + ' ' + " & Location3 & " as Location  FROM Archive  where (  ([templateid] = ?) ) and (serialnumber = ?)"
            Dim objcommand As New OleDb.OleDbCommand(strsqlCommand, objconn)
            objcommand.CommandType = CommandType.Text
            objcommand.Parameters.AddWithValue("@templateid", r_templateID)
            objcommand.Parameters.AddWithValue("@serialnumber", r_serialnumber)
            objconn.Open()
            Dim objdatareader As OleDb.OleDbDataReader = objcommand.ExecuteReader
            ' Only the first matching row is used. With no row, or a DBNull result that cannot be
            ' cast to String, an exception is thrown and the Catch returns an empty string.
            objdatareader.Read()
            StrLocation = CType(objdatareader.Item(0), String)
            objdatareader.Close()

            objconn.close()
            objconn.dispose()
            Return StrLocation
        Catch
            objconn.close()
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Same pattern as getLocationInfo, but joins the applicant title and surname columns with a
    ''' space and returns a String, or an empty string on any failure.
    ''' </summary>
    Public Function getapplicantInfo(ByRef r_templateID As String, ByRef r_serialnumber As String, ByRef r_connstring As String, ByRef r_dbconn As OleDb.OleDbConnection) As String
        Dim objconn As Object = New OleDb.OleDbConnection(r_connstring)
        Try
            Dim Applicanttitle, applicantsurname As String
            Dim strsqlCommand As String
            Dim applicantName As String
            Applicanttitle = m_CaptureCommon.GetFldnameGivenXMLInfo(ConfigurationManager.AppSettings("Capture.XMLData.ApplicantTitle.ElementName"), ConfigurationManager.AppSettings("Capture.XMLData.ApplicantTitle.ElementParentage"), r_templateID, r_dbconn)
            applicantsurname = m_CaptureCommon.GetFldnameGivenXMLInfo(ConfigurationManager.AppSettings("Capture.XMLData.ApplicantSurname.ElementName"), ConfigurationManager.AppSettings("Capture.XMLData.ApplicantSurname.ElementParentage"), r_templateID, r_dbconn)

            ' Column names come from the metadata lookup and are placed in the text; only the
            ' template ID and serial number are bound, in that order.
            strsqlCommand = "SELECT " & Applicanttitle & " + ' ' + " & applicantsurname & " as Applicant  FROM Archive  where (  ([templateid] = ?) ) and (serialnumber = ?)"
            Dim objcommand As New OleDb.OleDbCommand(strsqlCommand, objconn)
            objcommand.CommandType = CommandType.Text
            objcommand.Parameters.AddWithValue("@templateid", r_templateID)
            objcommand.Parameters.AddWithValue("@serialnumber", r_serialnumber)
            objconn.Open()
            Dim objdatareader As OleDb.OleDbDataReader = objcommand.ExecuteReader
            objdatareader.Read()
            applicantName = CType(objdatareader.Item(0), String)
            objdatareader.Close()
            objconn.close()
            Return applicantName
        Catch
            objconn.close()
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Writes v_templateID into every archive row whose flag column v_dbfield is true and whose
    ''' templateid is still 'Unknown'. m_objConnection must already be assigned by
    ''' PopulateTemplateIDs.
    ''' </summary>
    Private Sub populateTemplateID(ByVal v_dbfield As String, ByVal v_templateID As String)
        Dim strSQLCmd As String
        Dim objcmd As System.Data.OleDb.OleDbCommand
        Try

            ' Both values are placed in the SQL text: the column name bare and the template ID in
            ' quotes. For example, "is_ldc191Application" with ID X gives: update archive set
            ' templateid = 'X' where is_ldc191Application = true and templateid = 'Unknown'.
            strSQLCmd = "update archive set templateid = '" & v_templateID & "' where " & v_dbfield & " = true and templateid = 'Unknown'"
            ObjCmd = New OleDb.OleDbCommand(strSQLCmd)
            ObjCmd.Connection = m_objConnection
            ' The shared connection is opened only once, by the first call; later calls find it
            ' open, and PopulateTemplateIDs closes it at the end.
            If m_objConnection.State = ConnectionState.Closed Then
                m_objConnection.Open()
            End If
            ObjCmd.ExecuteNonQuery()
        Catch ex As Exception
            ' Failures are traced only when Capture.Version is not "1.3"; under "1.3" they are
            ' dropped without a trace.
            If ConfigurationManager.AppSettings("Capture.Version").ToString <> "1.3" Then
                Tracer.Trace("Updating " & v_dbfield & ex.Message, True)
            End If
        End Try
    End Sub


    ''' <summary>
    ''' A new connection replaces m_objConnection and is left open, because the returned reader
    ''' needs it; closing the reader closes it.
    ''' </summary>
    Private Function GetAllArchiveRecords(ByRef r_serialnumber As String, ByRef r_connstring As String) As OleDb.OleDbDataReader
        ' Returns every archive row of the serial number, both the application form row and its
        ' attachment rows; ApplicationSubmission matches the form row itself.
        Dim StrComm As String = "select * from archive where serialnumber = ?"
        m_objConnection = New OleDb.OleDbConnection(r_connstring)
        Dim objcmd As New OleDb.OleDbCommand(StrComm, m_objConnection)
        objcmd.CommandType = CommandType.Text
        objcmd.Parameters.AddWithValue("@serialnumber", r_serialnumber)
        m_objConnection.Open()
        Return objcmd.ExecuteReader(CommandBehavior.CloseConnection)
    End Function

    ''' <summary>
    ''' Returns the first application type whose flag column is true, testing them in a fixed order.
    ''' A row with both is_householder and is_planningapplication true gives "Householder"; a row
    ''' with no true flag gives "Unknown type of application".
    ''' </summary>
    Private Function GetApplicationType(ByVal v_objdatareader As OleDb.OleDbDataReader) As String
        Try
            If CType(v_objdatareader.Item("is_householder"), Boolean) = True Then Return "Householder"
            If CType(v_objdatareader.Item("is_advertisementconsent"), Boolean) = True Then Return "AdvertisementConsent"
            If CType(v_objdatareader.Item("is_listedbuilding"), Boolean) = True Then Return "ListedBuilding"
            If CType(v_objdatareader.Item("is_ldc191"), Boolean) = True Then Return "LDC191"
            If CType(v_objdatareader.Item("is_ldc192"), Boolean) = True Then Return "LDC192"
            If CType(v_objdatareader.Item("is_woodland"), Boolean) = True Then Return "WoodlandApplication"
            If CType(v_objdatareader.Item("is_planningapplication"), Boolean) = True Then Return "PlanningApplication"

            Return "Unknown type of application"
        Catch ex As Exception
            Tracer.Trace(ex.message, True, "GetApplicationType Function")

        End Try

    End Function


    ''' <summary>
    ''' Main path for one serial number: loads the resolution template and fills it from the master
    ''' template's row, saves it as &lt;UID&gt;.XML, builds and saves the Planning.XML wrapper that
    ''' lists form and attachment files, and inserts one archive row for each saved file. Returns
    ''' False on any exception or when no form data was populated.
    ''' </summary>
    Private Function ApplicationSubmission(ByRef r_objdatareader As System.Data.OleDb.OleDbDataReader, ByRef r_connstring As String, ByRef r_strUID As String) As Boolean
        ' Used for the two archive queries and both inserts below; it stays open until the Finally
        ' block, separate from the connection behind objtemplateDataReader.
        Dim cnntemp As New OleDb.OleDbConnection

        Dim objtemplateDataReader As System.Data.OleDb.OleDbDataReader = Nothing
        Try

            Dim applicationFormFound As Boolean = False

            ' The serial number ties together the form row and all its attachment rows in the
            ' archive.
            Dim strserialnumber As String = CType(r_objdatareader.Item("serialnumber"), String)
            cnntemp.ConnectionString = r_connstring
            cnntemp.Open()

            ' This replaces the shared m_objConnection; the Finally block closes the reader and
            ' with it that connection.
            objtemplateDataReader = GetAllArchiveRecords(strserialnumber, r_connstring)

            ' The row's templateid is cast to Integer for the master lookup, but to String for the
            ' form information calls below. Rows are later compared with the result as Object.
            Dim templateID As Object = m_CaptureCommon.GetmasterTemplateID(CType(r_objdatareader.Item("templateid"), Integer))
            Dim strtempName As String = m_CaptureCommon.GetApplicationFormInfo(CType(r_objdatareader.Item("templateid"), String), "XMLDocumentTemplate")
            ' Resolution template path: <startup folder>\schema\<XMLDocumentTemplate of the form>.
            Dim strPathname As String = IO.Path.Combine((Application.StartupPath & "\schema\"), strtempName)

            Dim strDataSpaceXMLdocTemp As String = m_CaptureCommon.GetApplicationFormInfo(CType(r_objdatareader.Item("templateid"), String), "DataSpaceXMLDocument")
            ' Wrapper template path: <startup folder>\capturedc\schema\<DataSpaceXMLDocument of
            ' the form>.
            Dim strDataSpaceXMLdoc As String = IO.Path.Combine(Application.StartupPath & "\capturedc\schema\", strDataSpaceXMLdocTemp)



            ' If several rows match the master template, strNameofForm keeps the type of the last
            ' one read.
            Dim strNameofForm As String
            'Load the resolution schema into the wtrequest
            m_objResolutionXMLDoc.Load(strPathname)

            While objtemplateDataReader.Read()
                ' Only rows belonging to the master template count as the application form.
                ' applicationFormFound is True when any such row was populated. If no row
                ' matches, strNameofForm stays Nothing, but the output branch below is then
                ' skipped.
                If Not IsDBNull(objtemplateDataReader.Item("templateid")) AndAlso objtemplateDataReader.Item("templateid") = templateID Then

                    strNameofForm = GetApplicationType(objtemplateDataReader)
                    If Not IsDBNull((objtemplateDataReader.Item("templateid"))) Then
                        ' Or, not OrElse, is used so PopulateGenericItems still runs for every
                        ' matching row after one has already succeeded; the flag only records that
                        ' at least one succeeded.
                        applicationFormFound = applicationFormFound Or m_CaptureCommon.PopulateGenericItems(m_objResolutionXMLDoc, objtemplateDataReader)
                    End If
                End If
            End While

            ' Runs whether or not a form row was found, but the document only reaches disk inside
            ' the If below.
            m_CaptureCommon.PopulateNonTemplateInformation(m_objResolutionXMLDoc, strserialnumber)

            ' If no form row matched, or the generic items could not be populated, no files are
            ' written, no rows are inserted and the function returns False.
            If applicationFormFound Then

                ' These configured names serve twice: as reader fields for attachment metadata,
                ' and as column names in both inserts.
                Dim drawingdescriptionField As String = ConfigurationManager.AppSettings("Capture.Drawing.Description")
                Dim drawingnumberField As String = ConfigurationManager.AppSettings("Capture.Drawing.DrawingNumber")
                Dim revisionnumberField As String = ConfigurationManager.AppSettings("Capture.Drawing.Revisionnumber")
                Dim sheetnumberField As String = ConfigurationManager.AppSettings("Capture.Drawing.SheetNumber")
                Dim storageLocation As String = ConfigurationManager.AppSettings("Capture.Storage.Location")


                'Add the leaf node types for the XML 


                Dim strXMLfile As String = r_strUID & ".XML"

                ' Called on the Common type, not through m_CaptureCommon. On False the function
                ' returns before any file is written; the Finally block still closes the reader
                ' and cnntemp.
                If Not Common.PopulateFileAttachmentLeaves(r_connstring, r_objdatareader, m_objResolutionXMLDoc, strXMLfile, strNameofForm) Then
                    Return False
                End If


                ' For example, a storage location D:\Store and serial number 123 give
                ' D:\Store\GeneratedOutput\123\, with <UID>.XML saved inside it.
                Dim outputFolder As String = storageLocation + "\GeneratedOutput\" + r_objdatareader.Item("serialnumber") + "\"

                Dim strXMLSavelocation As String = IO.Path.Combine(outputFolder, strXMLfile)


                ' CreateDirectory also creates any missing parent folders of the path.
                If Not System.IO.Directory.Exists(outputFolder) Then
                    System.IO.Directory.CreateDirectory(outputFolder)
                End If

                ' XmlDocument.Save overwrites an existing file of the same name, so reprocessing
                ' the same UID replaces the earlier output.
                m_objResolutionXMLDoc.Save(strXMLSavelocation)

                'Now deal with the datagateXMlfile
                m_datagateXMLDoc.Load(strDataSpaceXMLdoc)
                m_strToAddress = m_CaptureCommon.GetApplicationFormInfo(CType(r_objdatareader.Item("templateid"), String), "SendToEmailAddress")

                ' The wrapper gets the resolution file name, the UID, and the form's NameOFForm
                ' and id_appform values.
                m_CaptureCommon.populateWrapperFields(m_datagateXMLDoc, strXMLfile, r_objdatareader, r_strUID, m_CaptureCommon.GetApplicationFormInfo(CType(r_objdatareader.Item("templateid"), String), "NameOFForm"), m_CaptureCommon.GetApplicationFormInfo(CType(r_objdatareader.Item("templateid"), String), "id_appform"))

                Dim strMyCommand As String
                ' Rows of the master template become application-form leaves. Each leaf's
                ' description is the form type plus " Development", for example "Householder
                ' Development".
                strMyCommand = "select * from archive where [serialnumber] = ? and templateid=? "
                Dim objcmd = New System.Data.OleDb.OleDbCommand(strMyCommand, cnntemp)
                objcmd.CommandType = CommandType.Text
                ' The ? placeholders bind by position: serial number first, then the template ID
                ' as text.
                objcmd.Parameters.AddWithValue("@serialnumber", r_objdatareader.Item("serialnumber").ToString)
                objcmd.Parameters.AddWithValue("@templateid", Convert.ToString(templateID))
                Dim objtempdatareader As OleDb.OleDbDataReader
                objtempdatareader = objcmd.ExecuteReader
                'select the rest of the records that match the SERIALNUMBER BUT ARE THE SAME APPLICATION FORM

                While (objtempdatareader.Read())
                    m_CaptureCommon.addapplicationformLeaves(m_datagateXMLDoc, objtempdatareader.Item("filename").ToString, strNameofForm & " Development", strNameofForm, objtempdatareader.Item("cabfilename"))
                End While

                objtempdatareader.Close()


                'Select all filenames with the same serialnumber but are not the application form
                strMyCommand = "select * from archive where [serialnumber] = ? and templateid<>?"
                ' Every remaining row of the serial number, whatever its template, becomes a file
                ' attachment leaf.
                objcmd = New OleDb.OleDbCommand(strMyCommand, cnntemp)
                objcmd.CommandType = CommandType.Text
                objcmd.Parameters.AddWithValue("@serialnumber", r_objdatareader.Item("serialnumber").ToString)
                objcmd.Parameters.AddWithValue("@templateid", Convert.ToString(templateID))
                ' Create new DataReader and execute the query.
                objtempdatareader = objcmd.ExecuteReader
                Dim filedesc As String
                Dim drawingnumber As String
                Dim revisionnumber As String
                Dim sheetnumber As String

                While (objtempdatareader.Read())
                    'Work out the filedescription and drawing numbers.....

                    filedesc = m_CaptureCommon.GetFileDescription(objtempdatareader, drawingdescriptionField)

                    ' "1", "a" and "1" are passed as the third argument, the same literals that
                    ' the inserts below write into these columns.
                    drawingnumber = m_CaptureCommon.GetField(objtempdatareader, drawingnumberField, "1")
                    revisionnumber = m_CaptureCommon.GetField(objtempdatareader, revisionnumberField, "a")
                    sheetnumber = m_CaptureCommon.GetField(objtempdatareader, sheetnumberField, "1")


                    m_CaptureCommon.addfileAttachmentLeaves(m_datagateXMLDoc, objtempdatareader.Item("filename").ToString, filedesc, objtempdatareader.Item("cabfilename").ToString, strNameofForm, drawingnumber, sheetnumber, revisionnumber)

                End While


                objtempdatareader.Close()

                'Calls a function in the capturecommon class to sort out the nodes in the document
                m_CaptureCommon.deletenode(m_datagateXMLDoc, "FileAttachment", 0)

                ' Planning.XML goes into the same GeneratedOutput folder as <UID>.XML, so each
                ' serial number holds one Planning.XML.
                Dim strFileName As String = IO.Path.Combine(storageLocation & "\GeneratedOutput\" & r_objdatareader.Item("serialnumber").ToString & "\", "Planning.XML")
                m_datagateXMLDoc.Save(strFileName)


                'Insert the records for the deal with later.


                strMyCommand = "insert into archive(created,imagereference,filename,Serialnumber,is_supportinginfo,templateid,processed,sas_status,"
                ' The four configured drawing columns are appended to the fixed column list, so
                ' they line up with the last four values.
                strMyCommand = strMyCommand & drawingdescriptionField & ","
                strMyCommand = strMyCommand & drawingnumberField & ","
                strMyCommand = strMyCommand & revisionnumberField & ","
                strMyCommand = strMyCommand & sheetnumberField
                strMyCommand = strMyCommand & ") values ("
                ' The created date is the first parameter.
                strMyCommand = strMyCommand & "?,"
                ' Values map by position: the four ? fill created, imagereference, filename and
                ' Serialnumber; then is_supportinginfo=true, templateid=40001, processed=false,
                ' sas_status=1; then description 'FullplanningXML', drawing '1', revision 'a',
                ' sheet '1'.
                strMyCommand = strMyCommand & "?,"
                strMyCommand = strMyCommand & "?,"
                strMyCommand = strMyCommand & "?,"
                strMyCommand = strMyCommand & "true,"
                strMyCommand = strMyCommand & "40001,"
                strMyCommand = strMyCommand & "false,"
                strMyCommand = strMyCommand & "1,"
                strMyCommand = strMyCommand & "'FullplanningXML',"
                strMyCommand = strMyCommand & "'1',"
                strMyCommand = strMyCommand & "'a',"
                strMyCommand = strMyCommand & "'1'"
                strMyCommand = strMyCommand & ")"

                Dim objinsertcommand As New OleDb.OleDbCommand(strMyCommand, cnntemp)
                objinsertcommand.CommandType = CommandType.Text
                ' OleDb binds ? placeholders by position, not by name, so these must be added in
                ' the order created, imagereference, filename, serialnumber. Both path parameters
                ' carry the same full path of the saved file.
                objinsertcommand.Parameters.AddWithValue("@created", Now)
                objinsertcommand.Parameters.AddWithValue("@imagereference", strXMLSavelocation)
                objinsertcommand.Parameters.AddWithValue("@filename", strXMLSavelocation)
                objinsertcommand.Parameters.AddWithValue("@serialnumber", r_objdatareader.Item("serialnumber").ToString)
                ' The number of affected rows is only traced; no check is made on it.
                Dim recordsinsert As Integer = objinsertcommand.ExecuteNonQuery
                Tracer.Trace("Inserted " & recordsinsert & " record into database (FullplanningXML)", True)

                'Insert the records for the deal with later.


                strMyCommand = "insert into archive(created,imagereference,filename,Serialnumber,is_supportinginfo,templateid,processed,sas_status,"
                ' Same column list and literal values as the first insert, except that the
                ' description is 'PlanningXML'.
                strMyCommand = strMyCommand & drawingdescriptionField & ","
                strMyCommand = strMyCommand & drawingnumberField & ","
                strMyCommand = strMyCommand & revisionnumberField & ","
                strMyCommand = strMyCommand & sheetnumberField
                strMyCommand = strMyCommand & ") values ("
                strMyCommand = strMyCommand & "?,"
                strMyCommand = strMyCommand & "?,"
                strMyCommand = strMyCommand & "?,"
                strMyCommand = strMyCommand & "?,"
                strMyCommand = strMyCommand & "true,"
                strMyCommand = strMyCommand & "40001,"
                strMyCommand = strMyCommand & "false,"
                strMyCommand = strMyCommand & "1,"
                strMyCommand = strMyCommand & "'PlanningXML',"
                strMyCommand = strMyCommand & "'1',"
                strMyCommand = strMyCommand & "'a',"
                strMyCommand = strMyCommand & "'1'"
                strMyCommand = strMyCommand & ")"

                objinsertcommand = New OleDb.OleDbCommand(strMyCommand, cnntemp)
                objinsertcommand.CommandType = CommandType.Text
                objinsertcommand.Parameters.AddWithValue("@created", Now)
                ' Here both path parameters carry the full path of the saved Planning.XML.
                objinsertcommand.Parameters.AddWithValue("@imagereference", strFileName)
                objinsertcommand.Parameters.AddWithValue("@filename", strFileName)
                objinsertcommand.Parameters.AddWithValue("@serialnumber", r_objdatareader.Item("serialnumber").ToString)
                recordsinsert = objinsertcommand.ExecuteNonQuery
                Tracer.Trace("Inserted " & recordsinsert & " record into database (Planning.XML)", True)
            End If

            ' True means the output files were written and the rows inserted.
            Return applicationFormFound
        Catch ex As Exception
            ' Any failure, including file or XML errors, returns False. Rows inserted before the
            ' failure stay, since no transaction wraps the inserts.
            Tracer.Trace(ex.Message & ex.StackTrace, True, "Template Match function")
            Return False
        Finally
            ' Closing the archive reader also closes the connection it was opened with, because of
            ' CommandBehavior.CloseConnection.
            If Not objtemplateDataReader Is Nothing Then objtemplateDataReader.Close()
            cnntemp.Close()
        End Try

    End Function
    ''' <summary>
    ''' Builds a SAPApplication for the fixed doors-and-windows schema and copies applicant, agent,
    ''' location, cost, planning and glazing columns into it. On an exception the error is traced
    ''' and the function ends without a Return, giving Nothing.
    ''' </summary>
    Public Function ReplacementDoorsAndWindowsSubmission(ByRef r_objdatareader As OleDb.OleDbDataReader) As SAPApplication
        Try
            Dim strSchemaName As String = "SAPReplacementDoorsAndWindows1_0.xsd"
            'Return the Local Authority schema
            Dim LocalAuthoritySchema As String = IO.Path.Combine((Application.StartupPath & "\schema\"), strSchemaName)

            'Instantiate Object with Local Authority schema
            m_objSAPApplication = New SAPApplication(Application.StartupPath, LocalAuthoritySchema, "Details", "Document")
            ' The XML property is set to the schema file name only, not the full path passed to
            ' the constructor.
            m_objSAPApplication.XML = strSchemaName

            m_strToAddress = ConfigurationManager.AppSettings("Capture.sendToEmail.DoorsAndWindows")

            ' With the two-argument overload, the column name is also used as the XML field name;
            ' columns that are empty or DBNull are skipped.
            addDetails("App_title", r_objdatareader)
            addDetails("APP_FORENAME", r_objdatareader)
            addDetails("APP_SURNAME", r_objdatareader)
            addDetails("APP_add1", r_objdatareader)
            addDetails("APP_add2", r_objdatareader)
            addDetails("APP_add3", r_objdatareader)
            addDetails("APP_add4", r_objdatareader)
            addDetails("APP_postcode", r_objdatareader)
            addDetails("APP_tel", r_objdatareader)
            addDetails("APP_fax", r_objdatareader)
            addDetails("APP_email", r_objdatareader)



            addDetails("Age_title", r_objdatareader)
            addDetails("Age_foreNAME", r_objdatareader)
            addDetails("Age_SURNAME", r_objdatareader)
            addDetails("age_add1", r_objdatareader)
            addDetails("age_add2", r_objdatareader)
            addDetails("age_add3", r_objdatareader)
            addDetails("age_add4", r_objdatareader)
            addDetails("age_postcode", r_objdatareader)
            addDetails("age_tel", r_objdatareader)
            addDetails("age_fax", r_objdatareader)
            addDetails("age_email", r_objdatareader)

            addDetails("loc_add1", r_objdatareader)
            addDetails("loc_add2", r_objdatareader)
            addDetails("loc_add3", r_objdatareader)
            addDetails("loc_add4", r_objdatareader)
            addDetails("loc_postcode", r_objdatareader)
            addDetails("loc_tel", r_objdatareader)
            addDetails("loc_fax", r_objdatareader)
            addDetails("loc_email", r_objdatareader)
            addDetails("work_desc", r_objdatareader)


            addDetails("EST_COST", r_objdatareader)

            addDetails("PLANNING_PERMISSION", r_objdatareader)
            addDetails("PLANNING_PERMISSION_NUMBER", r_objdatareader)
            addDetails("GLAZING_TYPE", r_objdatareader)
            addDetails("GLAZING_GAP", r_objdatareader)
            addDetails("GLAZING_GAP_GAS", r_objdatareader)
            Return m_objSAPApplication
        Catch ex As Exception
            Tracer.Trace("Adding details to Regularisation certificate Notice XML object" & ex.Message, True)
        End Try

    End Function

    ''' <summary>
    ''' Same construction as the doors-and-windows builder, with the regularisation schema. It adds
    ''' work date, present and previous use, fire act and services fields; the result is Nothing
    ''' after any exception.
    ''' </summary>
    Public Function RegularisationCertificateSubmission(ByRef r_objdatareader As OleDb.OleDbDataReader) As SAPApplication
        Try
            Dim strSchemaName As String = "SAPRegularisationCertificate1_0.xsd"
            'Return the Local Authority schema
            Dim LocalAuthoritySchema As String = IO.Path.Combine((Application.StartupPath & "\schema\"), strSchemaName)

            'Instantiate Object with Local Authority schema
            m_objSAPApplication = New SAPApplication(Application.StartupPath, LocalAuthoritySchema, "Details", "Document")
            m_objSAPApplication.XML = strSchemaName
            m_strToAddress = ConfigurationManager.AppSettings("Capture.sendToEmail.RegularisationCerts")

            addDetails("App_title", r_objdatareader)
            addDetails("APP_FORENAME", r_objdatareader)
            addDetails("APP_SURNAME", r_objdatareader)
            addDetails("APP_add1", r_objdatareader)
            addDetails("APP_add2", r_objdatareader)
            addDetails("APP_add3", r_objdatareader)
            addDetails("APP_add4", r_objdatareader)
            addDetails("APP_postcode", r_objdatareader)
            addDetails("APP_tel", r_objdatareader)
            addDetails("APP_fax", r_objdatareader)
            addDetails("APP_email", r_objdatareader)



            addDetails("Age_title", r_objdatareader)
            addDetails("Age_foreNAME", r_objdatareader)
            addDetails("Age_SURNAME", r_objdatareader)
            addDetails("age_add1", r_objdatareader)
            addDetails("age_add2", r_objdatareader)
            addDetails("age_add3", r_objdatareader)
            addDetails("age_add4", r_objdatareader)
            addDetails("age_postcode", r_objdatareader)
            addDetails("age_tel", r_objdatareader)
            addDetails("age_fax", r_objdatareader)
            addDetails("age_email", r_objdatareader)

            addDetails("loc_add1", r_objdatareader)
            addDetails("loc_add2", r_objdatareader)
            addDetails("loc_add3", r_objdatareader)
            addDetails("loc_add4", r_objdatareader)
            addDetails("loc_postcode", r_objdatareader)
            addDetails("loc_tel", r_objdatareader)
            addDetails("loc_fax", r_objdatareader)
            addDetails("loc_email", r_objdatareader)
            addDetails("work_desc", r_objdatareader)


            addDetails("WORK_DATE", r_objdatareader)
            ' The three-argument overload maps a column to a differently named XML field, here
            ' PRESENTUSE to present_use.
            addDetails("PRESENTUSE", r_objdatareader, "present_use")
            addDetails("PREVIOUSUSE", r_objdatareader, "previous_use")

            addDetails("EST_COST", r_objdatareader)

            addDetails("FIREACT", r_objdatareader)
            addDetails("SERVICES_WATER", r_objdatareader)
            addDetails("SERVICES_FOUL", r_objdatareader)
            addDetails("SERVICES_SURFACE_WATER", r_objdatareader)
            Return m_objSAPApplication
        Catch ex As Exception
            Tracer.Trace("Adding details to Regularisation certificate Notice XML object" & ex.Message, True)
        End Try

    End Function

    ''' <summary>
    ''' Same construction with the building notice schema. It adds use, storey count, commencement
    ''' date, cost and extra information fields.
    ''' </summary>
    Public Function BuildingNoticeSubmission(ByRef r_objdatareader As OleDb.OleDbDataReader) As SAPApplication
        Try
            Dim strSchemaName As String = "SAPBuildingNotice1_0.xsd"
            'Return the Local Authority schema
            Dim LocalAuthoritySchema As String = IO.Path.Combine((Application.StartupPath & "\schema\"), strSchemaName)

            'Instantiate Object with Local Authority schema
            m_objSAPApplication = New SAPApplication(Application.StartupPath, LocalAuthoritySchema, "Details", "Document")
            m_objSAPApplication.XML = strSchemaName
            m_strToAddress = ConfigurationManager.AppSettings("Capture.sendToEmail.BuildingNotice")

            addDetails("App_title", r_objdatareader)
            addDetails("APP_FORENAME", r_objdatareader)
            addDetails("APP_SURNAME", r_objdatareader)
            addDetails("APP_add1", r_objdatareader)
            addDetails("APP_add2", r_objdatareader)
            addDetails("APP_add3", r_objdatareader)
            addDetails("APP_add4", r_objdatareader)
            addDetails("APP_postcode", r_objdatareader)
            addDetails("APP_tel", r_objdatareader)
            addDetails("APP_fax", r_objdatareader)
            addDetails("APP_email", r_objdatareader)



            addDetails("Age_title", r_objdatareader)
            addDetails("Age_foreNAME", r_objdatareader)
            addDetails("Age_SURNAME", r_objdatareader)
            addDetails("age_add1", r_objdatareader)
            addDetails("age_add2", r_objdatareader)
            addDetails("age_add3", r_objdatareader)
            addDetails("age_add4", r_objdatareader)
            addDetails("age_postcode", r_objdatareader)
            addDetails("age_tel", r_objdatareader)
            addDetails("age_fax", r_objdatareader)
            addDetails("age_email", r_objdatareader)

            addDetails("loc_add1", r_objdatareader)
            addDetails("loc_add2", r_objdatareader)
            addDetails("loc_add3", r_objdatareader)
            addDetails("loc_add4", r_objdatareader)
            addDetails("loc_postcode", r_objdatareader)
            addDetails("loc_tel", r_objdatareader)
            addDetails("loc_fax", r_objdatareader)
            addDetails("loc_email", r_objdatareader)


            addDetails("work_desc", r_objdatareader)


            addDetails("lantac", r_objdatareader)
            ' Column proposeduse goes to XML field use, and numberofstoreys goes to
            ' number_storeys.
            addDetails("proposeduse", r_objdatareader, "use")
            addDetails("numberofstoreys", r_objdatareader, "number_storeys")
            addDetails("commencement_date", r_objdatareader)
            addDetails("est_cost", r_objdatareader)
            addDetails("add_info", r_objdatareader)
            Return m_objSAPApplication
        Catch ex As Exception
            Tracer.Trace("Adding details to Building Notice XML object : " & ex.Message, True)
        End Try
    End Function

    ''' <summary>
    ''' Same construction with the full plans schema. It adds use, fire act, consent, cost, extra
    ''' information and new building fields.
    ''' </summary>
    Public Function FullPlansSubmission(ByRef r_objDataReader As OleDb.OleDbDataReader) As SAPApplication
        Try

            Dim strSchemaName As String = "SAPFullPlansSubmission1_0.xsd"
            'Return the Local Authority schema
            Dim LocalAuthoritySchema As String = IO.Path.Combine((Application.StartupPath & "\schema\"), strSchemaName)

            'Instantiate Object with Local Authority schema
            m_objSAPApplication = New SAPApplication(Application.StartupPath, LocalAuthoritySchema, "Details", "Document")
            m_objSAPApplication.XML = strSchemaName
            m_strToAddress = ConfigurationManager.AppSettings("Capture.sendToEmail.FullPlans")

            addDetails("App_title", r_objDataReader)
            addDetails("APP_FORENAME", r_objDataReader)
            addDetails("APP_SURNAME", r_objDataReader)
            addDetails("APP_add1", r_objDataReader)
            addDetails("APP_add2", r_objDataReader)
            addDetails("APP_add3", r_objDataReader)
            addDetails("APP_add4", r_objDataReader)
            addDetails("APP_postcode", r_objDataReader)
            addDetails("APP_tel", r_objDataReader)
            addDetails("APP_fax", r_objDataReader)
            addDetails("APP_email", r_objDataReader)



            addDetails("Age_title", r_objDataReader)
            addDetails("Age_foreNAME", r_objDataReader)
            addDetails("Age_SURNAME", r_objDataReader)
            addDetails("age_add1", r_objDataReader)
            addDetails("age_add2", r_objDataReader)
            addDetails("age_add3", r_objDataReader)
            addDetails("age_add4", r_objDataReader)
            addDetails("age_postcode", r_objDataReader)
            addDetails("age_tel", r_objDataReader)
            addDetails("age_fax", r_objDataReader)
            addDetails("age_email", r_objDataReader)

            addDetails("loc_add1", r_objDataReader)
            addDetails("loc_add2", r_objDataReader)
            addDetails("loc_add3", r_objDataReader)
            addDetails("loc_add4", r_objDataReader)
            addDetails("loc_postcode", r_objDataReader)
            addDetails("loc_tel", r_objDataReader)
            addDetails("loc_fax", r_objDataReader)
            addDetails("loc_email", r_objDataReader)

            addDetails("work_desc", r_objDataReader)

            addDetails("lantac", r_objDataReader)
            addDetails("proposeduse", r_objDataReader, "use")
            addDetails("FIREACT", r_objDataReader)
            addDetails("CONSENT", r_objDataReader)
            addDetails("est_cost", r_objDataReader)
            addDetails("add_info", r_objDataReader)
            addDetails("NEW_BUILDING", r_objDataReader)

            Return m_objSAPApplication
        Catch ex As Exception
            Tracer.Trace("Adding details to Full Plans XML object" & ex.Message, True)
        End Try
    End Function

    ''' <summary>
    ''' Copies one column into the field of the same name on m_objSAPApplication. DBNull.ToString
    ''' gives "", so nulls are skipped. A missing column makes Item throw; that is traced, and the
    ''' caller continues with the next field.
    ''' </summary>
    Private Function addDetails(ByVal v_field As String, ByRef r_objDataReader As OleDb.OleDbDataReader)
        Try
            If r_objDataReader.Item(v_field).ToString <> "" Then
                m_objSAPApplication.ApplicationDetails(v_field) = r_objDataReader.Item(v_field).ToString
            End If
        Catch ex As Exception
            Tracer.Trace("Adding " & v_field & ". Field name does not match XML field. " & ex.Message, True)
        End Try

    End Function

    ''' <summary>
    ''' Reads column v_DBfield but writes XML field r_xmlfield; otherwise it behaves like the
    ''' two-argument overload, including skipping empty values and tracing a missing column.
    ''' </summary>
    Private Function addDetails(ByVal v_DBfield As String, ByRef r_objDataReader As OleDb.OleDbDataReader, ByRef r_xmlfield As String)
        Try
            If r_objDataReader.Item(v_DBfield).ToString <> "" Then
                m_objSAPApplication.ApplicationDetails(r_xmlfield) = r_objDataReader.Item(v_DBfield).ToString
            End If
        Catch ex As Exception
            Tracer.Trace("Trying to add database field: " & v_DBfield & " to XML field: " & r_xmlfield & " " & ex.Message, True)
        End Try


    End Function

End Class
End Namespace
