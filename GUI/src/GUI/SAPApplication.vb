' Keeps one application's details and its list of documents in a DataSet whose tables come from an
' XSD file. It writes that DataSet out as an XML file, with two date fields rewritten as plain
' text. SAPApplication loads the schema in its constructor and adds the single details row that
' every detail read and write goes through. It exposes documents by file name, through the table's
' key, or by row position. SMTPEMail turns a document name into an adjusted CAB file name and runs
' the cabarc tool to build the CAB, and SAPPackage mails the written XML together with each
' document's CAB from a working folder. The constructor's schema load must succeed before the
' other members are of use, since the detail and document members read the DataSet it builds; when
' it has failed, those members catch the errors and return "", False, Nothing or -1.
Imports System.Xml

Namespace GUI
    Public Class SAPApplication
        Inherits RSObject
        ''Private members

        Private m_strProcessXMLSchema As String
        ''' <summary>
        ''' Names of the DataSet tables for the single details row and for the document rows. The
        ''' constructor sets both before LoadProcessSchema runs, as that method looks the details
        ''' table up by name.
        ''' </summary>
        Private m_strSchemaApplicationElement As String
        Private m_strSchemaDocumentElement As String
        ''' <summary>
        ''' Built from the schema by LoadProcessSchema, it holds the details row and all document
        ''' rows, and WriteXML serializes it whole.
        ''' </summary>
        Private m_objProcessXMLDataSet As DataSet
        Private m_intDocumentCountMax As Integer
        Private m_intDocumentCountMin As Integer
        ''' <summary>
        ''' Base name of the XML file, without extension. It stays Nothing when the constructor's
        ''' schema load fails, and XMLFileName then gives just ".XML".
        ''' </summary>
        Private m_strXMLName As String

        'Constants:
        Private Const m_strPROCESS_XML_FILE_NAME = "Process"
        Private Const m_strPROCESS_XML_EXTENSION = ".XML"
        Private Const m_strFILENAME_XML_TAG = "FileName"
        Private Const m_strCAB_FILENAME_XML_TAG = "CABFilename"
        ''' <summary>
        ''' A public field rather than a constant, so callers may change it. IsProcessEmptyDate
        ''' parses it with CDate on every call, so it must stay text that CDate accepts.
        ''' </summary>
        Public PROCESS_EMPTY_DATE As String = "1111-11-11"

#Region "Constructors / Initializers"

        Public Sub New(v_strErrorLogDirectory As String, v_strSAPApplicationSchemaFullPath As String, v_strSchemaApplicationElement As String, v_strSchemaDocumentElement As String)
            MyBase.New(v_strErrorLogDirectory, "Resolution.SAP.Packager")


            Try

                m_strSchemaApplicationElement = v_strSchemaApplicationElement
                m_strSchemaDocumentElement = v_strSchemaDocumentElement
                m_strProcessXMLSchema = v_strSAPApplicationSchemaFullPath

                ' LoadProcessSchema returns "" on success or the error text, which is kept in
                ' ErrorMessage. The XML base name is set only on success.
                ErrorMessage = LoadProcessSchema()
                If ErrorMessage = "" Then
                    XML = m_strPROCESS_XML_FILE_NAME
                End If

            Catch ex As Exception
                ErrorMessage = ex.ToString
            End Try

        End Sub

#End Region

#Region "Application Details"

        ''' <summary>
        ''' Reading a column that the details table lacks throws, which ends as False. A column that
        ''' exists but holds no value yields DBNull, not Nothing, so the result is True. This
        ''' therefore tells whether the schema has the column, not whether it is filled.
        ''' </summary>
        Public Function ApplicationDetailExists(v_strXMLTag As String) As Boolean
            Try
                Dim var = Me.ApplicationDetailsDataRow()(v_strXMLTag)

                If var Is Nothing Then
                    Return False
                Else
                    Return True
                End If

            Catch ex As Exception
                Return False

            End Try
        End Function

#End Region

#Region "Documents"

        ''' <summary>
        ''' Returns DataRow of passed document name off of process documents table
        ''' </summary>
        ''' <param name="v_strFilename">strFilename to find</param>
        ''' <returns>DataRow</returns>
        ''' <remarks></remarks>
        Private Function Document(v_strFilename As String) As DataRow

            Try
                ' Rows.Find searches on the table's primary key, which the schema must define.
                ' Without one it throws, and Nothing is returned, just as when no row has that
                ' name.
                Document = DocumentsTable.Rows.Find(v_strFilename)
            Catch ex As Exception
                Document = Nothing
            End Try

        End Function

        ''' <summary>
        ''' Returns DataRow of passed document index off of process documents table
        ''' </summary>
        ''' <param name="v_intIndex">index of DataRow</param>
        ''' <returns>DataRow</returns>
        ''' <remarks></remarks>
        Private Function Document(v_intIndex As Integer) As DataRow

            Try
                ' Position follows Rows order. An index outside 0 to Count-1 throws and gives
                ' Nothing, which the index-based DocumentDetails members turn into "".
                Document = DocumentsTable.Rows(v_intIndex)
            Catch ex As Exception
                Document = Nothing
            End Try

        End Function

        ''' <summary>
        ''' add document
        ''' </summary>
        ''' <param name="v_strFileName">Name of new document for new process</param>
        ''' <returns>returns filename if added, else returns "" </returns>
        ''' <remarks></remarks>
        Public Function DocumentAdd(v_strFileName As String) As String

            Try

                Dim objFoundRow As DataRow = Document(v_strFileName)

                ' A name already found is refused with "" rather than overwritten, so this method
                ' does not add the same name twice.
                If objFoundRow Is Nothing Then
                    objFoundRow = DocumentsTable.NewRow

                    ' The key column is named before the row is added, as the key allows no empty name.
                    objFoundRow.Item(m_strFILENAME_XML_TAG) = v_strFileName
                    DocumentsTable.Rows.Add(objFoundRow)

                    Return v_strFileName
                Else
                    Return ""
                End If

            Catch ex As Exception
                Return ""
            End Try
        End Function

        Public Function DocumentDelete(v_strFilename As String) As Boolean
            Try
                Dim objDocumentRow As DataRow

                objDocumentRow = Document(v_strFilename)

                If objDocumentRow Is Nothing Then
                    ErrorMessage = "Can't find passed document"
                    Return False
                End If

                ' A row still in the Added state, as DocumentAdd leaves it, is taken out of Rows
                ' at once. Later rows then move down one index, and DocumentCount falls by one.
                objDocumentRow.Delete()
                Return True

            Catch
                Return False
            End Try
        End Function

        Public Function DocumentsClear() As Boolean
            Try
                ' Removes every document row. The details row lives in another table and is kept.
                DocumentsTable.Clear()
                Return True
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Example: "My File.v2.docx" gives extension ".docx" and name "My File.v2", which becomes
        ''' "My_File_v2", returned as "My_File_v2.docx". Nothing, or an extension longer than 50
        ''' characters, makes a call below throw, and "" is returned.
        ''' </summary>
        Public Shared Function CheckDocumentName(v_strDocumentName As String) As String
            ''Make sure that passed file name will work in SAP process stuff
            ''1) If too long, trim
            ''2) Replace invalid characters with _

            Try
                Dim strInvalidCharacters As String
                Dim strReplaceChar As String
                Dim strCharacter As String

                Dim intMaxFilenameLength As Integer
                Dim intPos As Integer

                ''Set max filename length
                ''This is the number of characters that can be used in the
                ''NAME of a windows file, excluding the drive, the path, and the extension.
                ''This number, on Windows 7 running SAP GUI 7.20 is 50.
                ''The maximum path length allowed by windows for a file executed off of a remote drive,
                ''as SAP GUI does, is 215 for the drive and the path combined.
                ''Thus, the maximum value of the characters be used for the filename should always be
                ''MAX_FILENAME_LENGTH <= ( 215 - LENGTH(drive) - LENGTH(path) - LENGTH(extension) )
                intMaxFilenameLength = 50

                ''Set strInvalidCharacters to your list of invalid characters to convert to _
                strInvalidCharacters = " '."
                strReplaceChar = "_"

                ''Extract filename and extension from the document name
                Dim strDocumentFileNameNoExt As String ''  filename (no extension)

                Dim strDocumentExtension As String
                ' Only the last dot starts the extension, so earlier dots stay in the name part
                ' and are replaced below. The extension itself is returned unchanged.
                strDocumentExtension = System.IO.Path.GetExtension(v_strDocumentName)
                strDocumentFileNameNoExt = System.IO.Path.GetFileNameWithoutExtension(v_strDocumentName)


                ''Replace all invalid characters with the strReplaceCharacter
                For intPos = 0 To strInvalidCharacters.Length - 1
                    strCharacter = strInvalidCharacters.Substring(intPos, 1)
                    strDocumentFileNameNoExt = strDocumentFileNameNoExt.Replace(strCharacter, strReplaceChar)
                Next

                ''Make sure the filename plus extension (no path) is less than the max length for an Window filename
                If strDocumentFileNameNoExt.Length + strDocumentExtension.Length > intMaxFilenameLength Then
                    ' Only the name is cut, keeping its first characters and the whole extension.
                    ' A 48-character name with ".docx" totals 53, so the name is cut to 45 and the
                    ' result is exactly 50 characters.
                    strDocumentFileNameNoExt = strDocumentFileNameNoExt.Substring(0, intMaxFilenameLength - strDocumentExtension.Length)
                End If

                Return strDocumentFileNameNoExt & strDocumentExtension

            Catch ex As Exception
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Splits a full path, passes only the file name through CheckDocumentName and joins the
        ''' two again, so "C:\Docs\a b.txt" becomes "C:\Docs\a_b.txt". The folder part is not
        ''' changed.
        ''' </summary>
        Private Function CheckDocumentPath(v_strFullDocumentPath As String) As String
            Try
                Dim strDocumentFilename As String
                Dim strDocumentPath As String

                strDocumentPath = System.IO.Path.GetDirectoryName(v_strFullDocumentPath)
                strDocumentFilename = System.IO.Path.GetFileName(v_strFullDocumentPath)
                strDocumentFilename = CheckDocumentName(strDocumentFilename)

                ' An empty name means CheckDocumentName failed, so "" is returned instead of the
                ' bare folder path.
                If strDocumentFilename = "" Then
                    Return ""
                End If

                Return System.IO.Path.Combine(strDocumentPath, strDocumentFilename)

            Catch ex As Exception
                Return ""
            End Try
        End Function

#End Region


#Region "XML file information"

        ''' <summary>
        ''' Save ProcessXML
        ''' </summary>
        ''' <param name="r_objProcessXML">XMLDocument to save</param>
        ''' <param name="v_strXMLDirectoryRelativePath">Directory to save XML file in</param>
        ''' <returns>full filepath if file save, "" if not</returns>
        ''' <remarks></remarks>
        Private Function SaveProcessXML(ByRef r_objProcessXML As XmlDocument, v_strXMLDirectoryRelativePath As String) As String
            Try
                Dim strXMLFullPath As String

                ' Dates are rewritten in the in-memory XmlDocument just before saving, so the file
                ' gets the text forms from ApplicationDetails while the DataSet keeps its own
                ' values.
                FormatProcessXMLDates(r_objProcessXML)

                ' The file goes into the given folder under XMLFileName. XmlDocument.Save replaces
                ' any existing file of that name.
                strXMLFullPath = Me.XMLPath(v_strXMLDirectoryRelativePath)
                r_objProcessXML.Save(strXMLFullPath)

                Return strXMLFullPath

            Catch ex As Exception
                ErrorMessage = ex.ToString
                Return ""
            End Try
        End Function
        Private Function GetProcessXMLDocument() As Xml.XmlDocument
            Try
                Dim objProcessXML As New Xml.XmlDocument

                ' GetXml writes the whole DataSet, details and documents, as one XML string;
                ' loading it into an XmlDocument lets single nodes be edited. Any failure gives
                ' Nothing, and the later Save then throws inside SaveProcessXML, which returns "".
                objProcessXML.LoadXml(m_objProcessXMLDataSet.GetXml)

                Return objProcessXML

            Catch ex As Exception
                Return Nothing
            End Try
        End Function
        Private Function FormatProcessXMLDates(ByRef r_objProcessXML As Xml.XmlDocument) As Boolean
            Try
                ' Only these two detail fields are rewritten. Any other date columns keep the form
                ' GetXml gave them.
                FormatXMLDate(r_objProcessXML, "COMMENCEMENT_DATE")
                FormatXMLDate(r_objProcessXML, "WORK_DATE")

                Return True

            Catch
                Return False
            End Try
        End Function

        Private Function FormatXMLDate(ByRef r_objProcessXML As Xml.XmlDocument, v_strXMLTag As String) As Boolean
            Try

                Dim objApplicationDetailsNode As XmlNode

                objApplicationDetailsNode = GetApplicationDetailsNode(r_objProcessXML, v_strXMLTag)

                If objApplicationDetailsNode IsNot Nothing Then
                    ' Both the stored value and the placeholder pass through CStr in the current
                    ' culture. A Date column holding 1111-11-11 therefore matches whatever the
                    ' short date format is, and is written as empty text.
                    If IsProcessEmptyDate(Me.ApplicationDetails(v_strXMLTag)) Then
                        objApplicationDetailsNode.InnerText = ""
                    Else
                        ' The node's name equals the tag it was found by, so this writes the
                        ' trimmed string from the details row. A DBNull value makes that getter
                        ' return "", so such a node is emptied as well.
                        objApplicationDetailsNode.InnerText = Me.ApplicationDetails(objApplicationDetailsNode.Name)
                    End If
                End If

                Return True

            Catch
                Return False
            End Try
        End Function
        Private Function GetDetailsNode(v_objProcessXML As Xml.XmlDocument) As XmlNode

            Try
                ' Only a "Details" element that is a direct child of the root is found. If it is
                ' missing, GetApplicationDetailsNode gets Nothing and date formatting is skipped
                ' without error.
                Return v_objProcessXML.DocumentElement.SelectSingleNode("Details")
            Catch
                Return Nothing
            End Try
        End Function
        Private Function GetApplicationDetailsNode(v_objProcessXML As Xml.XmlDocument, v_strXMLTag As String) As XmlNode

            Try
                ' When GetDetailsNode gives Nothing, calling SelectSingleNode on it throws and is
                ' caught here, giving Nothing too. The tag is matched only as a direct child of
                ' the Details element.
                Return GetDetailsNode(v_objProcessXML).SelectSingleNode(v_strXMLTag)
            Catch
                Return Nothing
            End Try
        End Function

#End Region

#Region "Dataset Functions and Information"

        Private Function ApplicationDetailsDataRow() As DataRow
            Try
                Dim objXMLDataTable As DataTable
                Dim objXMLDataRow As DataRow

                objXMLDataTable = m_objProcessXMLDataSet.Tables(SchemaApplicationElement)
                ' Row 0 is the blank row LoadProcessSchema added, and every detail read and write
                ' goes to that one row. A details table of that name that is missing or empty
                ' makes this throw, and Nothing is returned.
                objXMLDataRow = objXMLDataTable.Rows(0)

                Return objXMLDataRow

            Catch ex As Exception
                ErrorMessage = ex.ToString
                Return Nothing
            End Try
        End Function
        Private Function DocumentsTable() As DataTable
            Try
                Dim objDocumentsDataTable As DataTable

                ' Tables(name) gives Nothing for an unknown name instead of throwing, so the
                ' callers fail later on that Nothing and catch it themselves.
                objDocumentsDataTable = m_objProcessXMLDataSet.Tables(SchemaDocumentElement)

                Return objDocumentsDataTable

            Catch ex As Exception
                ErrorMessage = ex.ToString
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Looks up the same table, by the same name, as DocumentsTable does.
        ''' </summary>
        Private Function ProcessTable() As DataTable
            Try
                Dim objDocumentsDataTable As DataTable

                objDocumentsDataTable = m_objProcessXMLDataSet.Tables(SchemaDocumentElement)

                Return objDocumentsDataTable

            Catch ex As Exception
                ErrorMessage = ex.ToString
                Return Nothing
            End Try

        End Function

        Private Function LoadProcessSchema() As String
            Try
                ' An empty schema path is reported as text instead of being passed to
                ' ReadXmlSchema.
                If m_strProcessXMLSchema = "" Then
                    Return "Error : No process schema set"
                End If

                ' A new DataSet is made on every call, so rows from any earlier load are dropped.
                m_objProcessXMLDataSet = New DataSet

                ' ReadXmlSchema creates the tables, columns and keys that the XSD defines, with no
                ' data. A missing file or folder ends in the matching Catch below.
                m_objProcessXMLDataSet.ReadXmlSchema(m_strProcessXMLSchema)
                ' The unprefixed XPath lookups in GetDetailsNode and GetApplicationDetailsNode
                ' match only elements in no namespace.
                m_objProcessXMLDataSet.Namespace = ""

                Dim objXMLDataTable As DataTable
                Dim objXMLDataRow As DataRow

                ''Add an values row to fill in values later
                objXMLDataTable = m_objProcessXMLDataSet.Tables(SchemaApplicationElement)
                ' The details table starts empty, so one blank row is added here;
                ' ApplicationDetailsDataRow reads Rows(0) and would otherwise fail. If the schema
                ' has no table of that name, NewRow is called on Nothing and the error text is
                ' returned.
                objXMLDataRow = objXMLDataTable.NewRow

                objXMLDataTable.Rows.Add(objXMLDataRow)

                Return ""

            Catch exIO_FileNotFound As System.IO.FileNotFoundException
                ' Each exception is returned as its full text, which the constructor stores in
                ' ErrorMessage.
                Return exIO_FileNotFound.ToString

            Catch exIO_DirectoryNotFound As System.IO.DirectoryNotFoundException
                Return exIO_DirectoryNotFound.ToString

            Catch ex As Exception
                Return ex.ToString

            End Try
        End Function

#End Region

#Region "Process Utilities"
        Public Function IsProcessEmptyDate(v_strValue As String) As Boolean
            ' With "1111-11-11", CDate gives that date and CStr writes it in the current culture's
            ' short date form, which the trimmed input must equal. A Nothing input, or a
            ' placeholder CDate cannot parse, throws and gives False.
            Try

                ''Compare to PROCESS_EMPTY_DATE

                If v_strValue.Trim = CStr(CDate(PROCESS_EMPTY_DATE)).Trim Then
                    Return True
                Else
                    Return False
                End If

            Catch
                Return False
            End Try
        End Function

        Public Function WriteXML(v_strXMLDirectoryRelativePath As String) As String
            ''Returns FullPath of newly written XML File

            Try

                Dim objProcessXML As Xml.XmlDocument = GetProcessXMLDocument()
                ' Gives the full file path on success or "" when SaveProcessXML fails. Only an
                ' exception thrown outside SaveProcessXML returns the error text instead.
                Return SaveProcessXML(objProcessXML, v_strXMLDirectoryRelativePath)

            Catch ex As Exception
                ErrorMessage = ex.ToString
                Return ErrorMessage
            End Try
        End Function

        Private Function ReadProcessXML(v_strXMLDirectory As String) As String

            ''Populates process values with those in the process XML file in v_strXMLDirectory

            Try
                ' The file is located through XMLPath, so it must carry the name XMLFileName
                ' gives. Its data goes into the tables the schema already built, and the result is
                ' "" or the error text.
                m_objProcessXMLDataSet.ReadXml(XMLPath(v_strXMLDirectory))

                Return ""
            Catch ex As Exception
                ErrorMessage = ex.ToString
                Return ErrorMessage
            End Try
        End Function

#End Region

#Region "Application Properties"

        Default Public Property ApplicationDetails(v_strXMLTag As String) As String
            Get
                Try
                    ' CStr of DBNull throws, so an unset or missing field reads as "". Date and
                    ' number columns come back in their current-culture string form.
                    Return CStr(ApplicationDetailsDataRow()(v_strXMLTag)).Trim
                Catch ex As Exception
                    Return ""
                End Try
            End Get
            Set(value As String)
                Try
                    ' The value is trimmed before storing, and the row converts it to the column's
                    ' type. A value it cannot convert, a missing column, or Nothing only sets
                    ' ErrorMessage.
                    ApplicationDetailsDataRow()(v_strXMLTag) = value.Trim
                Catch ex As Exception
                    ErrorMessage = ex.ToString
                End Try
            End Set
        End Property

        Public Function ApplicationDetailsValidate(v_strXMLTag As String, v_strValue As String) As Boolean
            Try
                ' Works like the ApplicationDetails setter but reports whether the row took the
                ' value. A text the column type cannot accept, a missing column, or Nothing gives
                ' False, while an accepted value stays stored.
                ApplicationDetailsDataRow()(v_strXMLTag) = v_strValue.Trim
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

#End Region

#Region "Document properties"

        Public Property DocumentFilename(v_intIndex As Integer) As String
            Get
                ' Position-based, so after DocumentDelete the same index can name a different
                ' document. An index out of range gives "" and sets ErrorMessage.
                Return DocumentDetails(v_intIndex, m_strFILENAME_XML_TAG)
            End Get
            Set(strValue As String)
                DocumentDetails(v_intIndex, m_strFILENAME_XML_TAG) = strValue
            End Set
        End Property

        Public Property DocumentCABFilename(v_intIndex As Integer) As String
            Get
                Return DocumentDetails(v_intIndex, m_strCAB_FILENAME_XML_TAG)
            End Get
            Set(Value As String)
                DocumentDetails(v_intIndex, m_strCAB_FILENAME_XML_TAG) = Value
            End Set
        End Property

        Public Property DocumentDetails(v_strFileName As String,
                                        v_strXMLTag As String) As String
            Get
                Try
                    Dim objFoundRow As DataRow = Document(v_strFileName)

                    If objFoundRow Is Nothing Then
                        ErrorMessage = "Can't find passed document"
                        Return ""
                    End If

                    ' The field is trimmed on reading. A DBNull field makes CStr throw, giving ""
                    ' with the exception text in ErrorMessage.
                    Return CStr(objFoundRow(v_strXMLTag)).Trim

                Catch ex As Exception
                    ErrorMessage = ex.ToString
                    Return ""
                End Try
            End Get
            Set(strValue As String)
                Try
                    Dim objFoundRow As DataRow = Document(v_strFileName)

                    If objFoundRow Is Nothing Then
                        ErrorMessage = "Can't find passed document"
                        Exit Property
                    End If

                    ' Unlike the ApplicationDetails setter, the value is stored without trimming.
                    ' A value the column cannot take throws, and the text goes to ErrorMessage.
                    objFoundRow(v_strXMLTag) = strValue
                Catch ex As Exception
                    ErrorMessage = ex.ToString
                End Try
            End Set
        End Property

        Public Property DocumentDetails(v_intIndex As Integer, v_strXMLTag As String) As String
            Get
                Try
                    Dim objFoundRow As DataRow = Document(v_intIndex)

                    If objFoundRow Is Nothing Then
                        ErrorMessage = "Can't find passed document"
                        Return ""
                    End If

                    Return CStr(objFoundRow(v_strXMLTag)).Trim

                Catch ex As Exception
                    ErrorMessage = ex.ToString
                    Return ""
                End Try
            End Get
            Set(strValue As String)
                Try
                    Dim objFoundRow As DataRow = Document(v_intIndex)

                    If objFoundRow Is Nothing Then
                        ErrorMessage = "Can't find passed document"
                        Exit Property
                    End If

                    objFoundRow(v_strXMLTag) = strValue
                Catch ex As Exception
                    ErrorMessage = ex.ToString
                End Try
            End Set
        End Property


#End Region

#Region "Dataset properties"

        Public ReadOnly Property DocumentCount() As Integer
            Get
                Try
                    ' Any failure, such as the table being Nothing, gives -1. A loop from 0 To
                    ' DocumentCount - 1, as in SAPPackage.Send, then makes no passes.
                    Return DocumentsTable.Rows.Count
                Catch ex As Exception
                    ErrorMessage = ex.ToString
                    Return -1
                End Try

            End Get
        End Property
        Public ReadOnly Property SchemaApplicationElement() As String
            Get
                Try

                    Return m_strSchemaApplicationElement
                Catch
                    Return ""
                End Try
            End Get
        End Property
        Public ReadOnly Property SchemaDocumentElement() As String
            Get
                Try
                    Return m_strSchemaDocumentElement
                Catch
                    Return ""
                End Try
            End Get
        End Property

        Public Property XML() As String
            Get
                Try
                    Return m_strXMLName
                Catch
                    Return m_strPROCESS_XML_FILE_NAME
                End Try
            End Get
            Set(value As String)
                m_strXMLName = value
            End Set
        End Property

        Public Property XMLFileName() As String
            Get
                Try
                    ' With XML set to "Process", as the constructor does, this gives
                    ' "Process.XML".
                    Return XML & m_strPROCESS_XML_EXTENSION
                Catch
                    Return ""
                End Try
            End Get
            Set(value As String)
                m_strXMLName = value
            End Set
        End Property

        Public ReadOnly Property XMLPath(v_strXMLDirectory As String) As String
            Get
                Try
                    ' Path.Combine gives the file name alone for an empty folder and throws for
                    ' Nothing, which here gives "".
                    Return System.IO.Path.Combine(v_strXMLDirectory, XMLFileName)
                Catch ex As Exception
                    Return ""
                End Try
            End Get
        End Property

        Public ReadOnly Property XMLSchema() As String
            Get
                Try
                    Return m_strProcessXMLSchema

                Catch
                    Return ""
                End Try

            End Get
        End Property
#End Region
    End Class

    ''' <summary>
    ''' Sends an application as one mail: its XML, found under the storage folder by its file name,
    ''' and the CAB file of each of its documents from the working folder.
    ''' </summary>
    Public Class SAPPackage
        Inherits RSObject

        ''' <summary>
        ''' Folder where each document's CAB file is looked for, under the name DocumentCABFilename
        ''' returns.
        ''' </summary>
        Private m_strWorkingFolder As String

        Public Sub New(v_strErrorLogDirectory As String, v_strWorkingFolder As String)
            MyBase.New(v_strErrorLogDirectory, "Resolution.SAP.Packager")
            m_strWorkingFolder = v_strWorkingFolder
        End Sub

        ''' <summary>
        ''' The server is "host" or "host:port". Returns cr_Success only when the mail was accepted.
        ''' </summary>
        Public Function Send(v_objApplication As SAPApplication, v_strStorageFolder As String, v_strTo As String, v_strFrom As String, v_strUID As String, v_strSMTPServer As String) As SMTPEMail.ClassResult
            Try
                ' The subject is the UID in braces, and the body names it again. Disposing the
                ' message at the end of Using also closes the files opened for its attachments.
                Using objMessage As New System.Net.Mail.MailMessage(v_strFrom, v_strTo, "{" & v_strUID & "}", "Capture submission {" & v_strUID & "}")
                    ' Each file under the storage folder or its subfolders whose name matches
                    ' XMLFileName is attached, so several copies, or none, may be sent. A missing
                    ' storage folder throws, and nothing is sent.
                    For Each strXML As String In System.IO.Directory.GetFiles(v_strStorageFolder, v_objApplication.XMLFileName, System.IO.SearchOption.AllDirectories)
                        objMessage.Attachments.Add(New System.Net.Mail.Attachment(strXML))
                    Next
                    ' Each document's CAB name is joined to the working folder. A CAB file that
                    ' does not exist makes the Attachment constructor throw, so the whole mail is
                    ' not sent. An empty CAB name points at the folder itself, which fails the
                    ' same way.
                    For intIndex As Integer = 0 To v_objApplication.DocumentCount - 1
                        objMessage.Attachments.Add(New System.Net.Mail.Attachment(System.IO.Path.Combine(m_strWorkingFolder, v_objApplication.DocumentCABFilename(intIndex))))
                    Next
                    ' "host:2525" gives host "host" and port 2525; with no colon, SmtpClient keeps
                    ' its default port. A port that is not a number makes CInt throw, which ends
                    ' as cr_Error.
                    Dim strServer() As String = v_strSMTPServer.Split(":"c)
                    Dim objClient As New System.Net.Mail.SmtpClient(strServer(0))
                    If strServer.Length > 1 Then objClient.Port = CInt(strServer(1))
                    objClient.Send(objMessage)
                End Using
                Return SMTPEMail.ClassResult.cr_Success
            Catch ex As Exception
                ErrorMessage = ex.ToString
                Return SMTPEMail.ClassResult.cr_Error
            End Try
        End Function
    End Class

    Public Class SMTPEMail
        ''This is where we can store email destinations for
        ''different process types.  For example,
        ''the smtp servers, and to/from/cc/bcc addresses

        Public Enum ClassResult
            ''' <summary>
            ''' These values, 1 and -1, match the Long results that CreateCABFile returns.
            ''' </summary>
            cr_Success = 1
            cr_Error = -1
        End Enum

        Private m_strErrorLogDirectory As String
        Private m_strApplicationName As String
        Private m_strCABARCDirectory As String

        ''' <summary>
        ''' Leaves all three folders and names as Nothing, so GetCABFileFullPath then throws, as
        ''' Path.Combine does on a Nothing folder.
        ''' </summary>
        Public Sub New()
        End Sub

        Public Sub New(v_strErrorLogDirectory As String, v_strApplicationName As String, v_strCABARCDirectory As String)
            m_strErrorLogDirectory = v_strErrorLogDirectory
            m_strApplicationName = v_strApplicationName
            m_strCABARCDirectory = v_strCABARCDirectory
        End Sub

        Public Function GetCABFileName(v_strFileName As String) As String
            ' The folder part is dropped, and CheckDocumentName adjusts the name before the
            ' extension is swapped. Because inner dots become underscores, only the real extension
            ' is replaced: "C:\In\My Doc.v2.pdf" gives "My_Doc_v2.CAB". If CheckDocumentName
            ' returns "", this returns "" too.
            Return System.IO.Path.ChangeExtension(SAPApplication.CheckDocumentName(System.IO.Path.GetFileName(v_strFileName)), ".CAB")
        End Function

        ''' <summary>
        ''' CAB files are made in the CAB tool's folder, which the package is sent from.
        ''' </summary>
        Public Function GetCABFileFullPath(v_strFileName As String) As String
            ' Joins the CAB name from GetCABFileName to the CAB tool's folder, so the same
            ' document name always maps to the same CAB path.
            Return System.IO.Path.Combine(m_strCABARCDirectory, GetCABFileName(v_strFileName))
        End Function

        ''' <summary>
        ''' Runs "cabarc N cabfile file" in the CAB tool's folder. Returns 1 when the CAB file was
        ''' made, else -1; failures go to the error log.
        ''' </summary>
        Public Function CreateCABFile(v_strCABFullPath As String, v_strFileName As String) As Long
            Try
                ' Both paths are quoted, so names with spaces stay one argument each, and "N" asks
                ' for a new cabinet holding the given file. No working folder is set, so a
                ' relative file name is resolved from this process's current folder.
                Dim objProcess As Process = Process.Start(New ProcessStartInfo(System.IO.Path.Combine(m_strCABARCDirectory, "cabarc"), "N """ & v_strCABFullPath & """ """ & v_strFileName & """") With {.UseShellExecute = False})
                ' Waits with no time limit, so a CAB tool that never exits blocks this call.
                objProcess.WaitForExit()
                ' Success needs both a zero exit code and the CAB file being present afterwards.
                If objProcess.ExitCode = 0 AndAlso System.IO.File.Exists(v_strCABFullPath) Then Return 1
                ' A new RSObject is made here just to write the failure, with the exit code and
                ' the file name, to the error log.
                Call New RSObject(m_strErrorLogDirectory, m_strApplicationName).WriteError("cabarc exited " & objProcess.ExitCode & " for " & v_strFileName)
                Return -1
            Catch ex As Exception
                Call New RSObject(m_strErrorLogDirectory, m_strApplicationName).WriteError(ex.ToString)
                Return -1
            End Try
        End Function
    End Class

End Namespace
