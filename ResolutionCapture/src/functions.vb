' Turns scanned application rows in an Archive table into output packages and answers lookups
' about them. ProcessApplication hands each incoming row to ApplicationSubmission, which reads
' every archive row with the same serial number and fills a Resolution XML document from the rows
' carrying the master template ID. It then writes that document, a CAB file and a Planning.XML
' wrapper to disk and mails them to the form's address. PopulateTemplateIDs stamps template IDs
' onto rows still marked 'Unknown', with the Capture.Version setting choosing which flag columns
' it uses. The four Submission methods each create a fresh SAPApplication, which the addDetails
' overloads then fill one column at a time, so one of those methods must run before any addDetails
' call. m_objConnection, m_strToAddress and both XmlDocument fields are shared by these paths and
' overwritten on each use.
Imports Resolution.SAP.Packager
Imports System.Configuration
Imports System.IO
Imports System.Data.OleDb
Imports System.Xml
Imports Resolution.Common
Imports Resolution.[Error]
Imports System.Windows.Forms

''' <summary>
''' Holds no per-application state between calls except the shared fields below, each of which is
''' replaced by the next method that writes it.
''' </summary>
Public Class functions

#Region "member variables"

    ''' <summary>
    ''' Created anew by each Submission method and written by both addDetails overloads; whatever
    ''' object was set last is the one addDetails fills.
    ''' </summary>
    Private m_objSAPApplication As SAPApplication
    ''' <summary>
    ''' Helper for form-info lookups, field-name resolution and XML population, reused across every
    ''' call on this instance.
    ''' </summary>
    Private m_CaptureCommon As New Common
    ''' <summary>
    ''' Recipient address, set from the form's SendToEmailAddress in ApplicationSubmission and from
    ''' a config key in each Submission method; the last method to write it wins.
    ''' </summary>
    Private m_strToAddress As String
    ''' <summary>
    ''' Shared connection that PopulateTemplateIDs and GetAllArchiveRecords each replace with a new
    ''' instance rather than reuse; populateTemplateID opens it only when it is closed.
    ''' </summary>
    Private m_objConnection As OleDbConnection
    ''' <summary>
    ''' Page-1 template IDs for the four building-regulation forms, filled by the constructor and
    ''' used both by PopulateTemplateIDs under version 1.2 and by getTemplateType.
    ''' </summary>
    Private m_FullPlansIDPage1 As String
    Private m_BuildingNoticeIDPage1 As String
    Private m_RegularisationCertificateIDPage1 As String
    Private m_ReplacementDandWIDPage1 As String


    'Variables for Planning applications
    Private m_HouseholderApplicationID As String = ConfigurationSettings.AppSettings("Capture.Barcode.Planning.HouseholderApplication")
    ''' <summary>
    ''' These are field initialisers, so they are filled before the constructor body runs; a missing
    ''' key leaves Nothing, which populateTemplateID binds as an empty string.
    ''' </summary>
    Private m_ListedBuildingID As String = ConfigurationSettings.AppSettings("Capture.Barcode.Planning.ListedBuilding")
    Private m_planningapplicationID As String = ConfigurationSettings.AppSettings("Capture.Barcode.Planning.PlanningApplication")
    Private m_ldc191ID As String = ConfigurationSettings.AppSettings("Capture.Barcode.Planning.Ldc191")
    Private m_ldc192ID As String = ConfigurationSettings.AppSettings("Capture.Barcode.Planning.Ldc192")
    Private m_WoodlandApplicationID As String = ConfigurationSettings.AppSettings("Capture.Barcode.Planning.WoodlandApplication")
    ''' <summary>
    ''' Declared as Object, so its value is converted to String when it is passed to
    ''' populateTemplateID.
    ''' </summary>
    Private m_AdvertisementConsentID As Object = ConfigurationSettings.AppSettings("Capture.Barcode.Planning.AdvertisementConsent")
    ''' <summary>
    ''' Reloaded from a schema template on every ApplicationSubmission; XmlDocument.Load discards
    ''' the previous contents, so no data carries over between applications.
    ''' </summary>
    Private m_objResolutionXMLDoc As New XmlDocument
    ''' <summary>
    ''' Loaded with the DataSpace template only when a package is actually built, then saved as
    ''' Planning.XML.
    ''' </summary>
    Private m_datagateXMLDoc As New XmlDocument

#End Region

#Region "constructor"
    ''' <summary>
    ''' A missing config key leaves the matching field as Nothing; nothing is validated here.
    ''' </summary>
    Public Sub New()
        m_FullPlansIDPage1 = ConfigurationSettings.AppSettings("Capture.Barcode.Fullplans.Page1")
        m_BuildingNoticeIDPage1 = ConfigurationSettings.AppSettings("Capture.Barcode.BuildingNotice.Page1")
        m_RegularisationCertificateIDPage1 = ConfigurationSettings.AppSettings("Capture.Barcode.RegularisationCertificate.Page1")
        m_ReplacementDandWIDPage1 = ConfigurationSettings.AppSettings("Capture.Barcode.ReplacementDandW.Page1")

    End Sub

#End Region

#Region "public functions"
    ''' <returns>A boolean value indicating if the form recognition was successful</returns>
    Public Function ProcessApplication(ByVal r_templateID As String, ByVal r_objdatareader As OleDbDataReader, ByRef r_connstring As String, ByRef r_strUID As String) As Boolean
        'if successful then return true else return false
        If ApplicationSubmission(r_objdatareader, r_connstring, r_strUID) = True Then
            Return True
        Else
            ' Every failure inside ApplicationSubmission ends up here as a plain False, so the UID
            ' is logged to show which application was left unprocessed.
            ResolutionError.detailedError("Failed to Process application for UID = " & r_strUID, "Application submission", False)
            Return False
        End If
    End Function

    ''' <summary>
    ''' Populates the template ID's in the archive table 
    ''' At the moment this fuctiona just serves as a default value in the archive process
    ''' idealy it would be better to check for barcode id on a page by page basis
    ''' </summary>
    ''' <param name="m_strconnection">Connection string to Database</param>
    ''' <returns>Bollean value of the progress</returns>
    Public Function PopulateTemplateIDs(ByVal m_strconnection As String) As Boolean
        ' A fresh, still-closed connection goes into the shared field; populateTemplateID opens it
        ' on first use and the Finally closes it whatever happens.
        m_objConnection = New OleDbConnection(m_strconnection)
        Try
            ' If the Capture.Version key is absent, ToString on Nothing throws, and the Catch logs
            ' the exception and returns False; any value other than 1.2 or 1.3 stamps nothing but
            ' still returns True.
            If ConfigurationSettings.AppSettings("Capture.Version").ToString = "1.2" Then
                ' Each update changes only rows whose flag is true and whose templateid is still
                ' 'Unknown', so the order decides ties: a row with both IS_fullPlans and
                ' is_buildingnotice set gets the Full Plans ID, because after the first update it
                ' is no longer 'Unknown'.
                populateTemplateID("IS_fullPlans", m_FullPlansIDPage1)
                populateTemplateID("is_buildingnotice", m_BuildingNoticeIDPage1)
                populateTemplateID("is_regularisationCert", m_RegularisationCertificateIDPage1)
                populateTemplateID("is_replacementDandW", m_ReplacementDandWIDPage1)
            ElseIf ConfigurationSettings.AppSettings("Capture.Version").ToString = "1.3" Then
                ' Under 1.3 the same first-match rule follows this order, and populateTemplateID
                ' does not log failures, so a missing flag column is skipped silently.
                populateTemplateID("is_PlanningApplication", m_planningapplicationID)
                populateTemplateID("is_HouseholderApplication", m_HouseholderApplicationID)
                populateTemplateID("is_ListedBuildingApplication", m_ListedBuildingID)
                populateTemplateID("is_ldc191Application", m_ldc191ID)
                populateTemplateID("is_ldc192Application", m_ldc192ID)
                populateTemplateID("is_WoodlandApplication", m_WoodlandApplicationID)
                populateTemplateID("is_AdvertisementConsentApplication", m_AdvertisementConsentID)
            End If



            ' True is returned even when single updates failed, because populateTemplateID catches
            ' its own exceptions and never rethrows.
            Return True
        Catch ex As Exception
            ResolutionError.detailedError(ex.Message, "popoulating templateID's", False)
            Return False
        Finally
            m_objConnection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Looks up the name of the form given its templateID
    ''' </summary>
    Public Function getTemplateType(ByVal v_templateID As String) As String
        ' The configured IDs are tested in order, then the literal ID, and only if none matches is
        ' the name read from the form info under "nameofform"; if two configured IDs were equal,
        ' the earlier Case would win.
        Select Case v_templateID
            Case m_FullPlansIDPage1
                Return "Full Plans Submission"
            Case m_BuildingNoticeIDPage1
                Return "Building Notice"
            Case m_RegularisationCertificateIDPage1
                Return "Regularisation Certificate"
            Case m_ReplacementDandWIDPage1
                Return "Replacement Doors and Windows"
            Case "10001"
                Return "Planning Application"
            Case Else
                Return Me.m_CaptureCommon.GetApplicationFormInfo(v_templateID, "nameofform")
        End Select

    End Function

    ''' <summary>
    '''   Subroutine to get the location (street, town and postcode) for the given application
    ''' </summary>
    Public Function getLocationInfo(ByRef r_templateID As String, ByRef r_serialnumber As String, ByRef r_connstring As String, ByRef r_dbconn As System.Data.OleDb.OleDbConnection)
        ' No return type is declared, so the result comes back as Object holding either the
        ' location string or "".
        Dim l_dbstreet As String
        Dim l_dbtown As String
        Dim l_dbpostcode As String
        Dim m_sqlconn As Object = New System.Data.OleDb.OleDbConnection(r_connstring)
        Try

            ' The three column names are resolved for this template from configured element names
            ' and parentage, then spliced into the SQL text, while templateid and serialnumber are
            ' bound as parameters.
            l_dbstreet = m_CaptureCommon.GetFldnameGivenXMLInfo(ConfigurationSettings.AppSettings("Capture.XMLData.Location1.ElementName"), ConfigurationSettings.AppSettings("Capture.XMLData.Location1.ElementParentage"), r_templateID, r_dbconn)
            l_dbtown = m_CaptureCommon.GetFldnameGivenXMLInfo(ConfigurationSettings.AppSettings("Capture.XMLData.Location2.ElementName"), ConfigurationSettings.AppSettings("Capture.XMLData.Location2.ElementParentage"), r_templateID, r_dbconn)
            l_dbpostcode = m_CaptureCommon.GetFldnameGivenXMLInfo(ConfigurationSettings.AppSettings("Capture.XMLData.Location3.ElementName"), ConfigurationSettings.AppSettings("Capture.XMLData.Location3.ElementParentage"), r_templateID, r_dbconn)
            ' With street, town and postcode columns A, B and C this gives SELECT A + ' ' + B + '
            ' ' + C as Location FROM Archive where ((templateid = ?)) and (serialnumber = ?).
            Dim strQuery As String = "SELECT " & l_dbstreet & "  + ' ' + " & l_dbtown & " + ' ' + " & l_dbpostcode & " as Location " & " FROM Archive " & " where (" & "  ([templateid] = ?)" & " ) and (serialnumber = ?)"

            Dim sqlcmd As New OleDbCommand(strQuery, m_sqlconn)
            sqlcmd.CommandType = CommandType.Text
            ' OleDb binds ? placeholders by position, so these two Adds must stay in the same
            ' order as the placeholders; a Nothing argument is bound as an empty string.
            sqlcmd.Parameters.AddWithValue("?", If(r_templateID, ""))
            sqlcmd.Parameters.AddWithValue("?", If(r_serialnumber, ""))

            m_sqlconn.Open()

            Dim dr As OleDbDataReader = sqlcmd.ExecuteReader()
            ' Only the first matching row is used; with no row, Read returns False, Item then
            ' throws, and the Catch returns "".
            dr.Read()
            ' If the joined expression comes back as DBNull, CStr throws and the caller again gets
            ' "".
            Dim location As String = CStr(dr.Item(0))

            dr.Close()
            m_sqlconn.close()
            m_sqlconn.dispose()
            Return location

        Catch
            ' Any failure ends here, so an empty result does not tell a caller whether the row was
            ' missing or the query failed.
            m_sqlconn.close()
            Return ""

        End Try

    End Function

    ''' <summary>
    '''   Subroutine to get the applicant name for the given application
    ''' </summary>
    Public Function getapplicantInfo(ByRef r_templateID As String, ByRef r_serialnumber As String, ByRef r_connstring As String, ByRef r_dbconn As System.Data.OleDb.OleDbConnection) As String

        ' Follows the same steps as getLocationInfo, joining the title and surname columns; for
        ' title "Mr" and surname "Smith" the result is "Mr Smith".
        Dim l_dbTitle As String
        Dim l_dbApplicantName As String
        Dim m_dataconnection As Object = New System.Data.OleDb.OleDbConnection(r_connstring)
        Try
            l_dbTitle = m_CaptureCommon.GetFldnameGivenXMLInfo(ConfigurationSettings.AppSettings("Capture.XMLData.ApplicantTitle.ElementName"), ConfigurationSettings.AppSettings("Capture.XMLData.ApplicantTitle.ElementParentage"), r_templateID, r_dbconn)
            l_dbApplicantName = m_CaptureCommon.GetFldnameGivenXMLInfo(ConfigurationSettings.AppSettings("Capture.XMLData.ApplicantSurname.ElementName"), ConfigurationSettings.AppSettings("Capture.XMLData.ApplicantSurname.ElementParentage"), r_templateID, r_dbconn)

            ' Column names are spliced into the text and the two values are bound by position, so
            ' the order of the Adds below must match the placeholders.
            Dim strQuery As String = "SELECT " & l_dbTitle & " + ' ' + " & l_dbApplicantName & " as Applicant " & " FROM Archive " & " where (" & "  ([templateid] = ?)" & " ) and (serialnumber = ?)"

            Dim sqlcmd As New OleDbCommand(strQuery, m_dataconnection)
            sqlcmd.CommandType = CommandType.Text
            sqlcmd.Parameters.AddWithValue("?", If(r_templateID, ""))
            sqlcmd.Parameters.AddWithValue("?", If(r_serialnumber, ""))

            m_dataconnection.Open()

            Dim dr As OleDbDataReader = sqlcmd.ExecuteReader()
            dr.Read()
            Dim applicant As String = CStr(dr.Item(0))

            dr.Close()
            m_dataconnection.close()

            Return applicant
        Catch
            ' Returns "" on any failure, including no matching row or a DBNull result reaching
            ' CStr.
            m_dataconnection.close()
            Return ""

        End Try
        'return name of applicant
    End Function

#End Region

#Region "private functions"

    ''' <summary>
    ''' Function to Update the templateID for the specified field in the Archive table
    ''' </summary>
    ''' <param name="v_dbfield">field name</param>
    ''' <param name="v_templateID">templateID</param>
    Private Function populateTemplateID(ByVal v_dbfield As String, ByVal v_templateID As String)

        Try
            Dim l_query As String
            ' The flag column name is part of the SQL text and only the new ID is bound; the
            ' 'Unknown' test keeps rows that already carry an ID from being overwritten.
            l_query = "update archive set templateid = ? where " & v_dbfield & " = true and templateid = 'Unknown'"
            Dim cmd As New OleDbCommand(l_query)
            cmd.Parameters.AddWithValue("?", If(v_templateID, ""))
            cmd.Connection = Me.m_objConnection
            ' Opening only when closed lets successive calls from PopulateTemplateIDs share one
            ' open connection, which that method closes in its Finally.
            If Me.m_objConnection.State = ConnectionState.Closed Then Me.m_objConnection.Open()

            cmd.ExecuteNonQuery()

        Catch ex As Exception
            ' Errors are logged with the field name except under version 1.3, where they are
            ' swallowed without trace.
            If ConfigurationSettings.AppSettings("Capture.Version").ToString <> "1.3" Then
                ResolutionError.detailedError(ex.Message, "Updating " + v_dbfield, False)
            End If
        End Try
    End Function

    ''' <summary>
    ''' Returns an open reader on m_objConnection, replacing whatever connection that field held
    ''' before. The caller must close the reader; as CloseConnection behaviour is requested, that
    ''' also closes the connection.
    ''' </summary>
    Private Function GetAllArchiveRecords(ByRef r_serialnumber As String, ByRef r_connstring As String) As OleDbDataReader
        Dim strsql As String
        ' Every row for the serial comes back whatever its template; ApplicationSubmission filters
        ' for the master template while it reads.
        strsql = "select * from archive where serialnumber = ?"
        m_objConnection = New OleDbConnection(r_connstring)
        Dim cmd As New OleDbCommand(strsql, Me.m_objConnection)
        cmd.CommandType = CommandType.Text
        cmd.Parameters.AddWithValue("?", If(r_serialnumber, ""))
        m_objConnection.Open()
        Return cmd.ExecuteReader(CommandBehavior.CloseConnection)
    End Function

    ''' <summary>
    ''' Flags are tested in a fixed order and the first true one wins, so a row with is_householder
    ''' and is_listedbuilding both set gives "Householder"; with none set the result is "Unknown
    ''' type of application".
    ''' </summary>
    Private Function GetApplicationType(ByVal v_objdatareader As OleDbDataReader) As String

        Try
            ' A DBNull or missing flag column makes this test throw; the Catch logs it and the
            ' function then returns Nothing, because the Catch has no Return.
            If v_objdatareader.Item("is_householder") Then
                Return "Householder"
            End If
            If v_objdatareader.Item("is_advertisementconsent") Then
                Return "AdvertisementConsent"
            End If
            If v_objdatareader.Item("is_listedbuilding") Then
                Return "ListedBuilding"
            End If
            If v_objdatareader.Item("is_ldc191") Then
                Return "LDC191"
            End If
            If v_objdatareader.Item("is_ldc192") Then
                Return "LDC192"
            End If
            If v_objdatareader.Item("is_woodland") Then
                Return "WoodlandApplication"
            End If
            If v_objdatareader.Item("is_planningapplication") Then
                Return "PlanningApplication"
            End If
            Return "Unknown type of application"
        Catch ex As Exception
            ResolutionError.detailedError(ex.Message, "GetApplicationType Function", False)
        End Try
    End Function

    ''' <summary>
    ''' Builds the Resolution XML from the master-template rows of this serial number, saves it with
    ''' a CAB file and a Planning.XML wrapper under GeneratedOutput\&lt;serial&gt;\, then mails
    ''' every CAB file and the wrapper. When no master-template row yields data, nothing is written
    ''' or sent and the function returns False, as it does when the mail is not sent. Any exception
    ''' is logged and gives False.
    ''' </summary>
    Private Function ApplicationSubmission(ByRef r_objdatareader As OleDbDataReader, ByRef r_connstring As String, ByRef r_strUID As String) As Boolean
        ' Set only inside the loop, so it stays Nothing when no archive row carries the master
        ' template ID.
        Dim l_template As String
        Dim l_objconnection1 As New OleDbConnection
        Dim l_archiveObjDataReader As OleDbDataReader = Nothing
        Dim l_envelopeconnection As New OleDbConnection
        Try

            Dim bSomethingReadFromArchive As Boolean = False
            ' Declared as Object, so CreateCABFile is bound late, when it is called.
            Dim objSMTPMail As Object = New Resolution.Common.SMTPEMail(ConfigurationSettings.AppSettings("Capture.EmailErrorLocation"), "Capture", ConfigurationSettings.AppSettings("Capture.CABARCDirectory"))
            'variables for Reading from Resolutions Archive
            Dim l_serialnumber As String = CStr(r_objdatareader.Item("serialnumber"))


            'open connection for archive records
            l_objconnection1.ConnectionString = r_connstring
            ' Opened here and used later by both wrapper queries; the Finally closes it on every
            ' path.
            l_objconnection1.Open()

            'Retrieve all other linked archive records
            l_archiveObjDataReader = GetAllArchiveRecords(l_serialnumber, r_connstring)
            ' Only archive rows whose templateid equals this master ID feed the Resolution XML;
            ' the others become file attachments in the wrapper.
            Dim l_masterTemplateID As Object = m_CaptureCommon.GetmasterTemplateID(r_objdatareader.Item("templateid"))


            '
            ' Begin Resolution XML object creation 

            'get schema name from database for this particular template task
            Dim l_schemafilenameForResolutionXMLDocument As String = m_CaptureCommon.GetApplicationFormInfo(r_objdatareader.Item("templateid"), "XMLDocumentTemplate")
            'get schema name for the DataSpace XMLDocument schema file name
            Dim l_schemafilenameForDataSpace As String = m_CaptureCommon.GetApplicationFormInfo(r_objdatareader.Item("templateid"), "DataSpaceXMLDocument")


            'Datagate/DateSpace Schema name
            Dim l_resolutionSchema As String = Path.Combine(Application.StartupPath + "\schema\", l_schemafilenameForResolutionXMLDocument)
            ' Both schema files come from the schema folder under the startup path, named by the
            ' form-info lookups above, for example <startup>\schema\<name>.
            Dim l_dataSpaceSchema As String = Path.Combine(Application.StartupPath + "\schema\", l_schemafilenameForDataSpace)

            ' Loading replaces whatever the previous submission left in the shared document, so
            ' each application starts from a clean template.
            m_objResolutionXMLDoc.Load(l_resolutionSchema) 'get schema path

            'retrieve information by application type

            While l_archiveObjDataReader.Read
                ' AndAlso keeps the DBNull test ahead of the comparison, so a NULL templateid is
                ' skipped without being compared.
                If Not IsDBNull(l_archiveObjDataReader.Item("templateid")) AndAlso (l_archiveObjDataReader.Item("templateid") = l_masterTemplateID) Then
                    l_template = GetApplicationType(l_archiveObjDataReader)

                    If Not (IsDBNull(l_archiveObjDataReader.Item("templateid"))) Then
                        ' A package is built when any row with the master template ID yields
                        ' data; l_template is taken from the last such row.
                        bSomethingReadFromArchive = bSomethingReadFromArchive Or m_CaptureCommon.PopulateGenericItems(m_objResolutionXMLDoc, l_archiveObjDataReader)
                    End If
                End If
            End While

            'populate non template specific infomation with masterTemplate Information
            m_CaptureCommon.PopulateNonTemplateInformation(m_objResolutionXMLDoc, l_serialnumber)

            ' PopulateNonTemplateInformation has already changed the in-memory document, but
            ' nothing reaches disk or mail unless a master row produced data; otherwise the
            ' function falls through and returns False.
            If (bSomethingReadFromArchive) Then

                ' Set the filename for the generated XMLDoc and CAB file
                Dim l_xmlfilename As String = r_strUID + ".XML"
                ' The CAB name is fixed, so a later package for the same serial overwrites the
                ' earlier CAB in that folder.
                Dim l_CABfilename As String = "FullplanningProposal.CAB"


                ' Attachment leaves are filled before any directory or file is created, so this
                ' early False leaves nothing on disk; the Finally still closes the reader and
                ' connections.
                If (Common.PopulateFileAttachmentLeaves(r_connstring, r_objdatareader, m_objResolutionXMLDoc, l_xmlfilename, l_template) = False) Then
                    'Can not populate all the FileAttachment Leaves

                    Return False
                End If


                ' Output goes to <storage>\GeneratedOutput\<serial>\, with the XML named after the
                ' UID, so UID 42 gives 42.XML in that folder.
                Dim l_storageLocation As String = System.Configuration.ConfigurationSettings.AppSettings("Capture.Storage.Location")
                'Create Path for Resolution XML Doc
                Dim l_subpath As String = (l_storageLocation + "\GeneratedOutput\" + r_objdatareader.Item("serialnumber") + "\")
                Dim l_pathString As String = System.IO.Path.Combine(l_subpath, l_xmlfilename)
                'Path for Cab file
                Dim l_CABSubPath As String = Path.Combine(l_storageLocation + "\GeneratedOutput\" + r_objdatareader.Item("serialnumber") + "\", l_CABfilename)

                ' The folder must exist before Save, because XmlDocument.Save throws on a missing
                ' directory.
                If (Not System.IO.Directory.Exists(l_subpath)) Then System.IO.Directory.CreateDirectory(l_subpath)

                ' Saving has to come before CreateCABFile, which is given the path of this saved
                ' file.
                m_objResolutionXMLDoc.Save(l_pathString)


                'Create CAB File
                objSMTPMail.CreateCABFile(l_CABSubPath, l_pathString)

                'populate Datagate XML
                m_datagateXMLDoc.Load(l_dataSpaceSchema)
                ' Kept in the shared field so the send step below can use it as the recipient.
                m_strToAddress = m_CaptureCommon.GetApplicationFormInfo(r_objdatareader.Item("templateid"), "SendToEmailAddress")

                'Populate Datagate wrapper fields
                m_CaptureCommon.populateWrapperFields(m_datagateXMLDoc, l_xmlfilename, r_objdatareader, r_strUID, m_CaptureCommon.GetApplicationFormInfo(r_objdatareader.Item("templateid"), "NameOFForm"), m_CaptureCommon.GetApplicationFormInfo(r_objdatareader.Item("templateid"), "id_appform"))

                ' Master-template rows become application-form leaves, described with the
                ' application type plus " Development", for example "Householder Development".
                Dim l_strQuery As String = "select * from archive where [serialnumber] = ? and templateid=? "

                Dim sqlcmd As New OleDbCommand(l_strQuery, l_objconnection1)
                sqlcmd.CommandType = CommandType.Text
                sqlcmd.Parameters.AddWithValue("?", r_objdatareader.Item("serialnumber").ToString)
                ' Convert.ToString turns the Object master ID into a string before binding,
                ' matching the string serial parameter bound before it.
                sqlcmd.Parameters.AddWithValue("?", Convert.ToString(l_masterTemplateID))

                Dim dr As OleDbDataReader = sqlcmd.ExecuteReader()
                While dr.Read()
                    m_CaptureCommon.addapplicationformLeaves(Me.m_datagateXMLDoc, dr("filename").ToString, l_template & " Development", l_template, dr.Item("cabfilename"))
                End While
                dr.Close()

                ' By SQL three-valued logic a row with a NULL templateid matches neither this
                ' query nor the previous one, so it is left out of the wrapper.
                l_strQuery = "select * from archive where [serialnumber] = ? and templateid<>?"

                sqlcmd = New OleDbCommand(l_strQuery, l_objconnection1)
                sqlcmd.CommandType = CommandType.Text
                sqlcmd.Parameters.AddWithValue("?", r_objdatareader.Item("serialnumber").ToString)
                sqlcmd.Parameters.AddWithValue("?", Convert.ToString(l_masterTemplateID))

                dr = sqlcmd.ExecuteReader()
                While dr.Read()
                    ' For each drawing, the configured column names are read through
                    ' GetFileDescription and GetField, with a literal passed alongside each
                    ' drawing property.
                    Dim l_drawingDescription As String = m_CaptureCommon.GetFileDescription(dr, ConfigurationSettings.AppSettings("Capture.Drawing.Description"))
                    Dim l_drawingnumber As String = m_CaptureCommon.GetField(dr, ConfigurationSettings.AppSettings("Capture.Drawing.DrawingNumber"), "1")
                    Dim l_sheetNumber As String = m_CaptureCommon.GetField(dr, ConfigurationSettings.AppSettings("Capture.Drawing.SheetNumber"), "1")
                    Dim l_drawingrevision As String = m_CaptureCommon.GetField(dr, ConfigurationSettings.AppSettings("Capture.Drawing.Revisionnumber"), "a")

                    m_CaptureCommon.addfileAttachmentLeaves(Me.m_datagateXMLDoc, dr.Item("filename").ToString, l_drawingDescription, dr.Item("cabfilename").ToString, l_template, l_drawingnumber, l_sheetNumber, l_drawingrevision)
                End While
                dr.Close()

                'clean up empty drawing and file attachment records
                m_CaptureCommon.deletenode(Me.m_datagateXMLDoc, "FileAttachment", 0)

                'save xml file to the storage location to be ready for Datagate to pick up
                m_datagateXMLDoc.Save((Path.Combine(l_storageLocation + "\GeneratedOutput\" + r_objdatareader.Item("serialnumber").ToString + "\", "Planning.XML")))


                ' The attachment list holds every cabfilename for the serial, then the generated
                ' CAB, then the wrapper, in that order.
                Dim l_CABDetails As New ArrayList()
                Dim l_CABquery As String = "select * from archive where [serialnumber] = ? "
                l_envelopeconnection.ConnectionString = r_connstring
                ' A separate connection is used here, so the reader on l_objconnection1 and the
                ' archive reader are left untouched.
                l_envelopeconnection.Open()
                Dim l_CABcommand As New OleDbCommand(l_CABquery, l_envelopeconnection)
                l_CABcommand.CommandType = CommandType.Text
                l_CABcommand.Parameters.AddWithValue("?", r_objdatareader.Item("serialnumber").ToString)

                Dim l_archiveCABDR As OleDbDataReader = l_CABcommand.ExecuteReader()
                While l_archiveCABDR.Read()
                    ' Values go in as raw column objects, so a DBNull cabfilename is added as
                    ' DBNull rather than skipped.
                    l_CABDetails.Add(l_archiveCABDR.Item("cabfilename"))
                End While
                l_archiveCABDR.Close()
                l_CABDetails.Add(l_CABSubPath)
                l_CABDetails.Add(Path.Combine(l_storageLocation + "\GeneratedOutput\" + r_objdatareader.Item("serialnumber").ToString + "\", "Planning.XML"))

                Dim l_smtpserver, l_TobeSentTo, l_fromAddress, l_fileLocation As String

                l_smtpserver = System.Configuration.ConfigurationSettings.AppSettings("Capture.smtpserver")         'SMTP Server Name
                l_fromAddress = System.Configuration.ConfigurationSettings.AppSettings("Capture.FromEmail")         'Email address to send from
                l_TobeSentTo = m_strToAddress         'Email address of this form type to send to
                l_fileLocation = System.Configuration.ConfigurationSettings.AppSettings("Capture.FileLocation")
                ' The subject is the UID in braces, e.g. UID 42 gives "{42}", and the body is
                ' empty. The recipient is the form's SendToEmailAddress looked up above.
                ' A package that was not sent is not reported as processed.
                If m_CaptureCommon.send(l_TobeSentTo, l_fromAddress, "{" + r_strUID + "}", "", l_smtpserver, l_CABDetails) <> Resolution.Common.SMTPEMail.ClassResult.OK Then Return False


            End If

            ' Reaching this line with a built package means the mail returned OK, so True here
            ' means written and sent.
            Return bSomethingReadFromArchive
        Catch
            ' The Catch has no exception variable, so the message is taken from Err.Description.
            ResolutionError.detailedError(Err.Description, "Template Match function", False)
            Return False
        Finally
            ' Closing this reader also closes m_objConnection, because GetAllArchiveRecords asked
            ' for CloseConnection behaviour; closing a connection that was never opened does
            ' nothing.
            If Not l_archiveObjDataReader Is Nothing Then l_archiveObjDataReader.Close()
            l_objconnection1.Close()
            l_envelopeconnection.Close()
        End Try

    End Function

    ''' <summary>
    ''' Builds a new SAPApplication from a fixed schema name, points the recipient at a config
    ''' address and copies the form's columns into it; it returns Nothing when an exception reaches
    ''' its Catch.
    ''' </summary>
    Public Function ReplacementDoorsAndWindowsSubmission(ByRef r_objdatareader As OleDbDataReader) As SAPApplication
        Try


            'Set the schema
            Dim l_schema1 As String = "SAPReplacementDoorsAndWindows1_0.xsd"
            ' The schema is resolved under the startup path, while the XML property keeps only the
            ' bare file name.
            Dim l_schema As String = Path.Combine(Application.StartupPath + "\schema\", l_schema1)

            'name of the xml object to create from the schema
            m_objSAPApplication = New SAPApplication(Application.StartupPath, l_schema, "Details", "Document")
            'set the xml template name
            m_objSAPApplication.XML = l_schema1

            'set the to address
            Me.m_strToAddress = System.Configuration.ConfigurationSettings.AppSettings("Capture.sendToEmail.DoorsAndWindows")


            'Appliation details
            addDetails("App_title", r_objdatareader)
            ' Each column name is also the XML field name, so a name missing on either side is
            ' logged by addDetails and skipped, and the remaining fields still get copied.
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

            'Agent details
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

            'Location details
            addDetails("loc_add1", r_objdatareader)
            addDetails("loc_add2", r_objdatareader)
            addDetails("loc_add3", r_objdatareader)
            addDetails("loc_add4", r_objdatareader)
            addDetails("loc_postcode", r_objdatareader)
            addDetails("loc_tel", r_objdatareader)
            addDetails("loc_fax", r_objdatareader)
            addDetails("loc_email", r_objdatareader)

            'Work Description
            addDetails("work_desc", r_objdatareader)

            'est cost
            addDetails("EST_COST", r_objdatareader)

            ' These last columns apply only to this form type and go through the same
            ' one-name-for-both mapping.
            addDetails("PLANNING_PERMISSION", r_objdatareader)
            addDetails("PLANNING_PERMISSION_NUMBER", r_objdatareader)
            addDetails("GLAZING_TYPE", r_objdatareader)
            addDetails("GLAZING_GAP", r_objdatareader)
            addDetails("GLAZING_GAP_GAS", r_objdatareader)
            Return m_objSAPApplication
        Catch ex As Exception
            ResolutionError.detailedError(ex.Message, "Adding details to Regularisation certificate Notice XML object", False)
        End Try
    End Function

    ''' <summary>
    ''' Follows the same steps as the doors-and-windows method, with its own schema, recipient key
    ''' and final set of columns.
    ''' </summary>
    Public Function RegularisationCertificateSubmission(ByRef r_objdatareader As OleDbDataReader) As SAPApplication
        Try

            'Set the schema
            Dim l_schema1 As String = "SAPRegularisationCertificate1_0.xsd"
            Dim l_schema As String = Path.Combine(Application.StartupPath + "\schema\", l_schema1)

            'name of the xml object to create from the schema
            m_objSAPApplication = New SAPApplication(Application.StartupPath, l_schema, "Details", "Document")
            'set the xml template name
            m_objSAPApplication.XML = l_schema1

            'set the to address
            Me.m_strToAddress = System.Configuration.ConfigurationSettings.AppSettings("Capture.sendToEmail.RegularisationCerts")


            'Appliation details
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

            'Agent details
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

            'Location details
            addDetails("loc_add1", r_objdatareader)
            addDetails("loc_add2", r_objdatareader)
            addDetails("loc_add3", r_objdatareader)
            addDetails("loc_add4", r_objdatareader)
            addDetails("loc_postcode", r_objdatareader)
            addDetails("loc_tel", r_objdatareader)
            addDetails("loc_fax", r_objdatareader)
            addDetails("loc_email", r_objdatareader)

            'Work Description
            addDetails("work_desc", r_objdatareader)

            addDetails("WORK_DATE", r_objdatareader)
            ' The three-argument overload reads one column name and writes a differently named XML
            ' field, so the PRESENTUSE column fills present_use.
            addDetails("PRESENTUSE", r_objdatareader, "present_use")
            addDetails("PREVIOUSUSE", r_objdatareader, "previous_use")


            'est cost
            addDetails("EST_COST", r_objdatareader)
            addDetails("FIREACT", r_objdatareader)
            addDetails("SERVICES_WATER", r_objdatareader)
            addDetails("SERVICES_FOUL", r_objdatareader)
            addDetails("SERVICES_SURFACE_WATER", r_objdatareader)

            Return m_objSAPApplication
        Catch ex As Exception
            ResolutionError.detailedError(ex.Message, "Adding details to Regularisation certificate Notice XML object", False)
        End Try
    End Function

    ''' <summary>
    ''' Follows the same pattern for the building-notice schema; only the recipient key and the last
    ''' group of columns differ.
    ''' </summary>
    Public Function BuildingNoticeSubmission(ByRef r_objdatareader As OleDbDataReader) As SAPApplication
        Try
            'Set the schema
            Dim l_schema1 As String = "SAPBuildingNotice1_0.xsd"
            Dim l_schema As String = Path.Combine(Application.StartupPath + "\schema\", l_schema1)

            'name of the xml object to create from the schema
            m_objSAPApplication = New SAPApplication(Application.StartupPath, l_schema, "Details", "Document")
            'set the xml template name
            m_objSAPApplication.XML = l_schema1

            'set the to address
            Me.m_strToAddress = System.Configuration.ConfigurationSettings.AppSettings("Capture.sendToEmail.BuildingNotice")


            'Appliation details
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

            'Agent details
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

            'Location details
            addDetails("loc_add1", r_objdatareader)
            addDetails("loc_add2", r_objdatareader)
            addDetails("loc_add3", r_objdatareader)
            addDetails("loc_add4", r_objdatareader)
            addDetails("loc_postcode", r_objdatareader)
            addDetails("loc_tel", r_objdatareader)
            addDetails("loc_fax", r_objdatareader)
            addDetails("loc_email", r_objdatareader)

            'Work Description
            addDetails("work_desc", r_objdatareader)

            addDetails("lantac", r_objdatareader)
            ' Two columns are renamed on the way into XML: proposeduse goes to use,
            ' numberofstoreys to number_storeys.
            addDetails("proposeduse", r_objdatareader, "use")
            addDetails("numberofstoreys", r_objdatareader, "number_storeys")
            addDetails("commencement_date", r_objdatareader)

            'est cost
            addDetails("est_cost", r_objdatareader)
            addDetails("add_info", r_objdatareader)

            Return m_objSAPApplication

        Catch ex As Exception
            ResolutionError.detailedError(ex.Message, "Adding details to Building Notice XML object", False)
        End Try


    End Function

    ''' <summary>
    ''' Follows the same pattern for full-plans submissions, ending with the columns specific to
    ''' that form.
    ''' </summary>
    Public Function FullPlansSubmission(ByRef r_objDataReader As OleDbDataReader) As SAPApplication
        Try
            'Set the schema
            Dim l_schema1 As String = "SAPFullPlansSubmission1_0.xsd"
            Dim l_schema As String = Path.Combine(Application.StartupPath + "\schema\", l_schema1)

            'name of the xml object to create from the schema
            m_objSAPApplication = New SAPApplication(Application.StartupPath, l_schema, "Details", "Document")
            'set the xml template name
            m_objSAPApplication.XML = l_schema1

            'set the to address
            Me.m_strToAddress = System.Configuration.ConfigurationSettings.AppSettings("Capture.sendToEmail.FullPlans")


            'Appliation details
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

            'Agent details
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

            'Location details
            addDetails("loc_add1", r_objDataReader)
            addDetails("loc_add2", r_objDataReader)
            addDetails("loc_add3", r_objDataReader)
            addDetails("loc_add4", r_objDataReader)
            addDetails("loc_postcode", r_objDataReader)
            addDetails("loc_tel", r_objDataReader)
            addDetails("loc_fax", r_objDataReader)
            addDetails("loc_email", r_objDataReader)

            'Work Description
            addDetails("work_desc", r_objDataReader)


            addDetails("lantac", r_objDataReader)
            ' As in the building notice, the proposeduse column fills the XML field named use.
            addDetails("proposeduse", r_objDataReader, "use")


            addDetails("FIREACT", r_objDataReader)
            addDetails("CONSENT", r_objDataReader)
            'est cost
            addDetails("est_cost", r_objDataReader)
            addDetails("add_info", r_objDataReader)

            addDetails("NEW_BUILDING", r_objDataReader)

            Return m_objSAPApplication
        Catch ex As Exception
            ResolutionError.detailedError(ex.Message, "Adding details to Full Plans XML object", False)
        End Try

    End Function

    ''' <summary>
    ''' An empty value, including DBNull whose ToString is "", is skipped, so the field keeps what
    ''' the schema object already held; any error is logged with the name and swallowed.
    ''' </summary>
    Private Function addDetails(ByVal v_field As String, ByRef r_objDataReader As OleDbDataReader)
        Try
            If r_objDataReader.Item(v_field).ToString <> "" Then
                m_objSAPApplication.ApplicationDetails(v_field) = r_objDataReader.Item(v_field).ToString
            End If
        Catch ex As Exception
            ResolutionError.detailedError(ex.Message, "Adding " + v_field + ". Field name does not match XML field", False)
        End Try
    End Function

    ''' <summary>
    ''' Reads v_DBfield but writes r_xmlfield, for columns whose XML name differs; empty values are
    ''' skipped and errors logged as in the one-name overload.
    ''' </summary>
    Private Function addDetails(ByVal v_DBfield As String, ByRef r_objDataReader As OleDbDataReader, ByRef r_xmlfield As String)
        Try
            If r_objDataReader.Item(v_DBfield).ToString <> "" Then
                m_objSAPApplication.ApplicationDetails(r_xmlfield) = r_objDataReader.Item(v_DBfield).ToString
            End If
        Catch ex As Exception
            ResolutionError.detailedError(ex.Message, "Trying to add database field: " + v_DBfield + " to XML field: " + r_xmlfield, False)
        End Try
    End Function

#End Region


End Class
