' Fills a proposal XML document from scanned-form data and records file attachments, using a Jet
' metadata database that maps scan field names to XML element names and parentage, and an archive
' database of captured rows. Archive readers are passed in already positioned on a row.
' PopulateGenericItems and populateWrapperFields look up mappings and hand each one to
' addDetailsPlanning, while the addDetailsdirect overloads write fixed values under a given chain
' of ancestor names. PopulateFileAttachmentLeaves packs each archived image into a CAB file,
' stores the CAB and file paths back on the archive row and appends a cloned FileAttachment
' element for it. consolidate merges field values from other-template rows that share a serial
' number into unconsolidated rows, and most methods log failures through ResolutionError rather
' than throwing.
Imports Resolution.Error
Public Class Common
    Inherits Resolution.Common.SMTPEMail

    ''' <summary>
    ''' Jet connection string built once in the constructor; every MakeMetaDataConnection call opens
    ''' a fresh connection from it, so the class keeps no open connection between calls.
    ''' </summary>
    Private m_strMetaDataConnString As String

#Region "Constructor and setup"
    Public Sub New()
        ' The base SMTPEMail gets an Errors folder under the start-up path, a name and an empty
        ' third argument. The data source comes from the Capture.MetaDataBase.Location app
        ' setting, so a missing setting leaves the data source empty and connections fail later in
        ' MakeMetaDataConnection.
        MyBase.New(System.Windows.Forms.Application.StartupPath & "\Errors\", "Capture1.3", "")
        m_strMetaDataConnString = "Provider=Microsoft.Jet.OLEDB.4.0; Ole DB Services=-4;Data Source=" & System.Configuration.ConfigurationSettings.AppSettings("Capture.MetaDataBase.Location")

    End Sub
#End Region

#Region "XML doc manipulation"

    ''' <summary>
    ''' Writes the serial number as given into RefNum and its DC- formatted form into
    ''' FormattedRefNum, each only under a parent named Proposal in any case, via the single-parent
    ''' addDetailsdirect overload. Example: serial 42 gives RefNum 42 and FormattedRefNum
    ''' DC-00000042.
    ''' </summary>
    Public Function PopulateNonTemplateInformation(ByRef m_objResolutionXMLDoc As System.Xml.XmlDocument, ByVal v_serialnumber As String)

        addDetailsdirect(m_objResolutionXMLDoc, v_serialnumber, "RefNum", "Proposal")
        addDetailsdirect(m_objResolutionXMLDoc, formatRefNo(v_serialnumber), "FormattedRefNum", "Proposal")

    End Function

    ''' <summary>
    ''' Maps one captured row onto the XML. r_objDataReader must already be positioned on a row; its
    ''' templateid selects every Fields row on that template's pages, and each usable mapping copies
    ''' the captured column named by scanimagefieldname into the element named by XMLelementName
    ''' whose ancestors match xmlparentage. Returns True when the loop completes and False after
    ''' logging an exception; failures inside addDetailsPlanning are logged there and do not stop
    ''' the loop.
    ''' </summary>
    Public Function PopulateGenericItems(ByRef m_objResolutionXMLDoc As System.Xml.XmlDocument, ByRef r_objDataReader As System.Data.OleDb.OleDbDataReader) As Boolean
        Dim dbconn As System.Data.OleDb.OleDbConnection
        Dim dblistdatareader As System.Data.OleDb.OleDbDataReader
        Try
            dbconn = MakeMetaDataConnection()
            Dim l_strsql As String
            Dim dbcmd As System.Data.OleDb.OleDbCommand


            l_strsql = "SELECT Fields.*, AppFormPages.TemplateID " & _
            " FROM AppFormPages INNER JOIN Fields ON AppFormPages.ID_AppFormPage = Fields.ID_AppFormPage " & _
            "WHERE (((AppFormPages.TemplateID)=?));"
            dbcmd = New System.Data.OleDb.OleDbCommand(l_strsql, dbconn)
            dbcmd.CommandType = CommandType.Text
            ' OLE DB binds ? placeholders by position, so the parameter name is only a label.
            dbcmd.Parameters.Add(New System.Data.OleDb.OleDbParameter("@templateid", r_objDataReader("templateid").ToString))
            dblistdatareader = dbcmd.ExecuteReader
            While dblistdatareader.Read
                ' A mapping is used only when the scan field name is non-null and both the element
                ' name and the parentage are non-null and non-empty.
                Dim l_blnProceed As Boolean = True
                If IsDBNull(dblistdatareader("scanimagefieldname")) Then
                    l_blnProceed = False
                End If
                If IsDBNull(dblistdatareader("XMLelementName")) Then
                    l_blnProceed = False
                ElseIf Len(dblistdatareader("XMLelementName")) = 0 Then
                    l_blnProceed = False
                End If
                If IsDBNull(dblistdatareader("xmlparentage")) Then
                    l_blnProceed = False
                ElseIf Len(dblistdatareader("xmlparentage")) = 0 Then
                    l_blnProceed = False
                End If
                If l_blnProceed Then
                    addDetailsPlanning(m_objResolutionXMLDoc, dblistdatareader("scanimagefieldname"), r_objDataReader, dblistdatareader("XMLelementName"), dblistdatareader("xmlparentage"))
                End If

            End While
            dblistdatareader.Close()
            dbconn.Close()
            PopulateGenericItems = True
        Catch ex As Exception
            ResolutionError.detailedError(ex.Message, "Error in PopulateGenericItems", False)
            ' The reader and connection are closed here as well as in the Try because there is no
            ' Finally block.
            If Not dblistdatareader Is Nothing Then dblistdatareader.Close()
            If Not dbconn Is Nothing Then dbconn.Close()
            PopulateGenericItems = False
        End Try


    End Function

    ''' <summary>
    ''' Shadows the base send. Returns Err for an empty To or From, when no base message is
    ''' created or when the send fails, returns the AddAttachments result when that is not OK, and
    ''' returns OK once the message is sent.
    ''' </summary>
    Public Shadows Function send(ByVal v_strTo As String, ByVal v_strFrom As String, ByVal v_strSubject As String, ByVal v_strEMailBody As String, ByVal v_strSMTPServer As String, ByVal v_objAttachments As ArrayList) As Resolution.Common.SMTPEMail.ClassResult
        Try

            If v_strTo = "" Then
                ResolutionError.detailedError("Email to not set", "Sending Email", False)
                Return ClassResult.Err

            End If

            If v_strFrom = "" Then
                ResolutionError.detailedError("Email from not set", "Sending Email", False)
                Return ClassResult.Err
            End If

            Dim l_objEMailResult As ClassResult

            ' A Nothing message from CreateBaseMailMessage is treated as a setup failure and
            ' reported as Err before any field is set.
            Dim l_objMessage As System.Web.Mail.MailMessage = Me.CreateBaseMailMessage(v_strSMTPServer)
            If l_objMessage Is Nothing Then
                ResolutionError.detailedError("Email message not created", "Sending Email", False)
                Return ClassResult.Err

            End If


            l_objMessage.To = v_strTo
            l_objMessage.From = v_strFrom
            l_objMessage.Subject = v_strSubject
            l_objMessage.Body = v_strEMailBody

            ' A Nothing attachment list sends the message without attachments.
            If Not v_objAttachments Is Nothing Then
                l_objEMailResult = AddAttachments(l_objMessage, v_objAttachments)
                If l_objEMailResult <> ClassResult.OK Then
                    ResolutionError.detailedError("Error creating" & l_objEMailResult, "Sending Email - Adding attachment", False)
                    Return l_objEMailResult

                End If
            End If

            'Normal vb send fails so use Web.Mail instead

            Try


                System.Web.Mail.SmtpMail.Send(l_objMessage)
                Return ClassResult.OK
            Catch ex As Exception
                ' The full exception text, with stack trace, is kept in ErrorMessage for the
                ' caller, while only the message goes to the detailed log.
                Me.ErrorMessage = ex.ToString

                ResolutionError.detailedError(ex.Message, "Final Sending Email", False)
                ' Walks the inner-exception chain from outermost to innermost, logging each
                ' level's full text; reassigning ex to its inner exception moves one level down
                ' until none is left.
                Do While Not (ex.InnerException Is Nothing)

                    'logs the inner exception trace

                    ResolutionError.WriteErrorOnly(ex.InnerException.ToString(), "InnerException details")

                    ex = ex.InnerException

                Loop
                Return ClassResult.Err
            End Try
        Catch ex As Exception
            ' Reached for exceptions outside the inner send, such as from CreateBaseMailMessage or
            ' AddAttachments, and reported as Exception, a result distinct from Err.
            Me.ErrorMessage = ex.ToString
            Return ClassResult.Exception
        End Try
    End Function

    ''' <summary>
    ''' Writes one captured value, read from column v_field of r_objDataReader, into the first
    ''' element named v_XMLElementname whose ancestors match v_parentage. Names in v_parentage run
    ''' from the direct parent upward and are compared ignoring case; empty segments are skipped, so
    ''' Applicant||Proposal tests the same two levels as Applicant|Proposal. If no candidate passes,
    ''' nothing is written. Any exception, such as an unknown column, is logged with the field and
    ''' XML names and not rethrown.
    ''' </summary>
    Public Shared Function addDetailsPlanning(ByRef r_objResolutionXMLDoc As System.Xml.XmlDocument, ByVal v_field As String, ByRef r_objDataReader As System.Data.OleDb.OleDbDataReader, ByVal v_XMLElementname As String, ByVal v_parentage As String)
        Try

            ' l_ancestorNames is declared as Object, so .length and the indexing below are late-bound.
            ' Example: "Applicant|Proposal" means the direct parent must be Applicant and the
            ' grandparent Proposal.
            Dim l_ancestorNames As Object = v_parentage.Split("|")

            Dim intCount As Integer
            Dim xIndex As Integer
            Dim l_node As System.Xml.XmlNode
            Dim l_parentnode As System.Xml.XmlNode
            Dim l_listnodes As System.Xml.XmlNodeList
            Dim l_blnFound As Boolean

            l_listnodes = r_objResolutionXMLDoc.GetElementsByTagName(v_XMLElementname)
            l_blnFound = True
            ' Candidates are tried in document order; l_blnFound is reset for each one so only
            ' that node's ancestors decide.
            For intCount = 0 To l_listnodes.Count - 1
                l_node = l_listnodes.Item(intCount)
                l_blnFound = True

                'Test correct parentage on this node
                l_parentnode = l_node.ParentNode
                ' On a match the check climbs one level; on a mismatch it marks the node as failed
                ' and stays at the same ancestor for the remaining names.
                For xIndex = 0 To l_ancestorNames.length - 1
                    If l_ancestorNames(xIndex) <> "" Then
                        If UCase(l_parentnode.Name) = UCase(l_ancestorNames(xIndex)) Then
                            l_parentnode = l_parentnode.ParentNode
                        Else
                            l_blnFound = False

                        End If
                    End If
                Next

                If l_blnFound = True Then
                    Exit For
                End If
            Next

            If l_blnFound Then
                ' ToString turns the column value into text, so a DBNull column writes an empty
                ' string.
                l_node.InnerText = r_objDataReader(v_field).ToString
            End If
        Catch ex As Exception
            ResolutionError.detailedError(ex.Message, "Adding " & v_field & ". Field name (" & v_field & ") does not match XML field (" & v_XMLElementname & " - " & v_parentage & ")", False)
        End Try

    End Function

    ''' <summary>
    ''' Writes v_valuetoInsert into every element named r_elementname whose parent, grandparent,
    ''' great-grandparent and great-great-grandparent carry exactly the given names. Matching is
    ''' case-sensitive and, unlike addDetailsPlanning, does not stop at the first match. If the
    ''' names match but the chain reaches past the document node, reading Name throws; the exception
    ''' is logged and ends the loop, so later elements are not visited.
    ''' </summary>
    Public Shared Function addDetailsdirect(ByRef r_objResolutionXMLDoc As System.Xml.XmlDocument, ByVal v_valuetoInsert As String, ByRef r_elementname As String, ByRef r_parentName As String, ByRef r_grandParentName As String, ByRef r_GreatGrandParentName As String, ByRef r_GreatGreatGrandParentName As String)
        Try
            Dim l_node As System.Xml.XmlNode
            Dim intCount As Integer
            Dim l_listnodes As System.Xml.XmlNodeList
            l_listnodes = r_objResolutionXMLDoc.GetElementsByTagName(r_elementname)
            For intCount = 0 To l_listnodes.Count - 1
                If l_listnodes.Item(intCount).ParentNode.Name = r_parentName Then
                    If l_listnodes.Item(intCount).ParentNode.ParentNode.Name = r_grandParentName Then
                        If l_listnodes.Item(intCount).ParentNode.ParentNode.ParentNode.Name = r_GreatGrandParentName Then
                            If l_listnodes.Item(intCount).ParentNode.ParentNode.ParentNode.ParentNode.Name = r_GreatGreatGrandParentName Then


                                l_node = l_listnodes.Item(intCount)
                                l_node.InnerText = v_valuetoInsert.ToString

                            End If
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            ResolutionError.detailedError(ex.Message, "Trying to add database value: " & _
            v_valuetoInsert & " to XML field: " & r_elementname, False)
        End Try

    End Function
    ''' <summary>
    ''' Three-level form of the overload above: parent, grandparent and great-grandparent must match
    ''' exactly, and every matching element is overwritten.
    ''' </summary>
    Public Shared Function addDetailsdirect(ByRef r_objResolutionXMLDoc As System.Xml.XmlDocument, ByVal v_valuetoInsert As String, ByRef r_elementname As String, ByRef r_parentName As String, ByRef r_grandParentName As String, ByRef r_GreatGrandParentName As String)
        Try
            Dim l_node As System.Xml.XmlNode
            Dim intCount As Integer
            Dim l_listnodes As System.Xml.XmlNodeList
            l_listnodes = r_objResolutionXMLDoc.GetElementsByTagName(r_elementname)
            For intCount = 0 To l_listnodes.Count - 1
                If l_listnodes.Item(intCount).ParentNode.Name = r_parentName Then
                    If l_listnodes.Item(intCount).ParentNode.ParentNode.Name = r_grandParentName Then
                        If l_listnodes.Item(intCount).ParentNode.ParentNode.ParentNode.Name = r_GreatGrandParentName Then


                            l_node = l_listnodes.Item(intCount)
                            l_node.InnerText = v_valuetoInsert.ToString

                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            ResolutionError.detailedError(ex.Message, "Trying to add database value: " & _
            v_valuetoInsert & " to XML field: " & r_elementname, False)
        End Try

    End Function
    ''' <summary>
    ''' Two-level form: writes each element named r_elementname whose parent and grandparent carry
    ''' exactly the given names.
    ''' </summary>
    Public Shared Function addDetailsdirect(ByRef r_objResolutionXMLDoc As System.Xml.XmlDocument, ByVal v_valuetoInsert As String, ByRef r_elementname As String, ByRef r_parentName As String, ByRef r_grandParentName As String)
        Try
            Dim l_node As System.Xml.XmlNode
            Dim intCount As Integer
            Dim l_listnodes As System.Xml.XmlNodeList
            l_listnodes = r_objResolutionXMLDoc.GetElementsByTagName(r_elementname)
            For intCount = 0 To l_listnodes.Count - 1
                If l_listnodes.Item(intCount).ParentNode.Name = r_parentName Then
                    If l_listnodes.Item(intCount).ParentNode.ParentNode.Name = r_grandParentName Then
                        l_node = l_listnodes.Item(intCount)
                        l_node.InnerText = v_valuetoInsert.ToString

                    End If
                End If
            Next
        Catch ex As Exception
            ResolutionError.detailedError(ex.Message, "Trying to add database value: " & _
            v_valuetoInsert & " to XML field: " & r_elementname, False)
        End Try

    End Function
    ''' <summary>
    ''' Single-parent form used by the wrapper and non-template code. Unlike the deeper overloads it
    ''' compares the parent name ignoring case, so a parent Proposal also matches PROPOSAL; every
    ''' matching element is overwritten.
    ''' </summary>
    Public Shared Function addDetailsdirect(ByRef r_objResolutionXMLDoc As System.Xml.XmlDocument, ByVal v_valuetoInsert As String, ByRef r_elementname As String, ByRef r_parentName As String)
        Try
            Dim l_node As System.Xml.XmlNode
            Dim intCount As Integer
            Dim l_listnodes As System.Xml.XmlNodeList
            l_listnodes = r_objResolutionXMLDoc.GetElementsByTagName(r_elementname)
            For intCount = 0 To l_listnodes.Count - 1
                If UCase(l_listnodes.Item(intCount).ParentNode.Name) = UCase(r_parentName) Then
                    l_node = l_listnodes.Item(intCount)
                    l_node.InnerText = v_valuetoInsert.ToString
                End If
            Next
        Catch ex As Exception
            ResolutionError.detailedError(ex.Message, "Trying to add database value: " & _
            v_valuetoInsert & " to XML field: " & r_elementname, False)
        End Try

    End Function
#End Region

#Region "File Manipulation"


    ''' <summary>
    ''' Handles every archive row that shares the serial number of the current r_objDataReader row.
    ''' Each row's image is packed into a CAB file, the CAB and file paths are stored on that row,
    ''' and a FileAttachment element is appended to v_objXMLdocument. Afterwards the first FileName
    ''' element is set to r_XMLFilename. Returns False on the first CAB failure, an empty file path
    ''' or an exception, and True otherwise; exceptions are shown in message boxes rather than
    ''' logged.
    ''' </summary>
    Public Shared Function PopulateFileAttachmentLeaves(ByRef r_ConnString As String, ByRef r_objDataReader As System.Data.OleDb.OleDbDataReader, ByVal v_objXMLdocument As System.Xml.XmlDocument, ByRef r_XMLFilename As String, ByVal v_apptype As String) As Boolean

        Dim l_dbconn As New System.Data.OleDb.OleDbConnection
        ' Updates use a second connection because the first stays busy with the open archive
        ' reader for the whole loop, and an OleDbConnection cannot run another command while its
        ' reader is open.
        Dim l_dbUpdateconn As New System.Data.OleDb.OleDbConnection
        Try


            Dim l_dbcmd As System.Data.OleDb.OleDbCommand
            Dim l_dbdatareader As System.Data.OleDb.OleDbDataReader
            Dim l_blnresult As Boolean

            l_dbconn.ConnectionString = r_ConnString
            l_dbconn.Open()
            l_dbUpdateconn.ConnectionString = r_ConnString
            Dim l_strsql As String
            Dim l_strCheckDocName As String

            Dim l_strfiledescription As String
            Dim l_strcheckfilename As String
            Dim l_strCabfilename As String
            Dim l_lngresult As Long
            ' Held as Object, so GetCABFileFullPath and CreateCABFile on it are bound at run time.
            Dim l_objsmtpemail As System.Object
            Dim l_objcommon As Common
            Dim l_node As System.Xml.XmlNode

            l_strsql = "select * from archive where [serialnumber] = ?"
            l_dbcmd = New System.Data.OleDb.OleDbCommand(l_strsql, l_dbconn)
            l_dbcmd.CommandType = CommandType.Text
            l_dbcmd.Parameters.Add(New System.Data.OleDb.OleDbParameter("@serialnumber", r_objDataReader("serialnumber").ToString))



            l_dbdatareader = l_dbcmd.ExecuteReader()
            Dim l_emailerrorlocation As String = System.Configuration.ConfigurationSettings.AppSettings("Capture.EmailErrorLocation")
            Dim l_CAbdirectory As String = System.Configuration.ConfigurationSettings.AppSettings("Capture.CABARCDirectory")


            ' This separate SMTPEMail instance, configured from the Capture.EmailErrorLocation and
            ' Capture.CABARCDirectory settings, supplies the CAB helpers.
            l_objsmtpemail = New Resolution.Common.SMTPEMail(l_emailerrorlocation, "Capture", l_CAbdirectory)
            While l_dbdatareader.Read
                ' The path is the Capture.FileLocation setting joined directly to imagereference,
                ' so the setting must end with a separator unless the reference starts with one.
                l_strcheckfilename = System.Configuration.ConfigurationSettings.AppSettings("Capture.FileLocation") & l_dbdatareader("imagereference")
                ' mem01 becomes the attachment description.
                l_strfiledescription = l_dbdatareader("mem01").ToString

                ' The SAP packager checks the file-name part only, and this checked name, not the
                ' full path, is what the appended attachment element records.
                l_strCheckDocName = Resolution.SAP.Packager.SAPApplication.CheckDocumentName(System.IO.Path.GetFileName(l_strcheckfilename))
                l_strCabfilename = l_objsmtpemail.GetCABFileFullPath(l_strcheckfilename)

                If l_strcheckfilename <> "" Then
                    l_lngresult = l_objsmtpemail.CreateCABFile(l_strCabfilename, l_strcheckfilename)
                    ' Only a result of 1 counts as success; anything else shows a message and ends
                    ' the whole method with False, while rows already processed stay updated.
                    If l_lngresult <> 1 Then
                        MsgBox("Error creating CAB file")
                        l_blnresult = False
                        PopulateFileAttachmentLeaves = False
                        Exit Function
                    Else

                        l_blnresult = True
                    End If

                Else
                    ' An empty path also ends the run with False, without any message.
                    l_blnresult = False
                    PopulateFileAttachmentLeaves = False
                    Exit Function

                End If


                If l_blnresult Then
                    ' The update connection is closed after each row, so it is reopened here for
                    ' the next one.
                    If l_dbUpdateconn.State <> ConnectionState.Open Then
                        l_dbUpdateconn.Open()
                    End If
                    l_strsql = "update archive set cabfilename=?, filename = ? where recordid = ?"
                    Dim l_tran As System.Data.OleDb.OleDbTransaction
                    ' Each row's update gets its own transaction so it can be undone when the
                    ' count check below fails.
                    l_tran = l_dbUpdateconn.BeginTransaction(IsolationLevel.ReadCommitted)

                    l_dbcmd = New System.Data.OleDb.OleDbCommand(l_strsql, l_dbUpdateconn, l_tran)

                    l_dbcmd.CommandType = CommandType.Text
                    ' Appending an empty string turns a Nothing CAB path into an empty parameter
                    ' value.
                    l_dbcmd.Parameters.Add(New System.Data.OleDb.OleDbParameter("@cabfilename", l_strCabfilename & ""))
                    l_dbcmd.Parameters.Add(New System.Data.OleDb.OleDbParameter("@filename", l_strcheckfilename))
                    l_dbcmd.Parameters.Add(New System.Data.OleDb.OleDbParameter("@recordid", l_dbdatareader("recordid")))


                    Dim l_recordsaffected As Integer = l_dbcmd.ExecuteNonQuery()
                    ' recordid is expected to pick one row: when more than one changes the update
                    ' is rolled back and the loop goes on, while zero changed rows is still
                    ' committed.
                    If l_recordsaffected > 1 Then
                        l_tran.Rollback()
                        MsgBox("too many records affected - cancelling process")
                    Else

                        l_tran.Commit()
                    End If

                    l_dbcmd.Dispose()

                    l_dbUpdateconn.Close()
                    ' A new Common instance is needed because this method is Shared and
                    ' addfileAttachmentLeavesPP is an instance method; its constructor also
                    ' rebuilds the metadata connection string.
                    l_objcommon = New Common

                    l_objcommon.addfileAttachmentLeavesPP(v_objXMLdocument, l_strCheckDocName, l_strfiledescription, l_strCabfilename, v_apptype)

                End If

            End While

            l_dbdatareader.Close()
            ' Item(0) is the first FileName element in document order; if the document has none,
            ' l_node is Nothing, the assignment throws and the method returns False.
            l_node = v_objXMLdocument.GetElementsByTagName("FileName").Item(0)
            l_node.InnerText = r_XMLFilename
            l_dbconn.Close()
            PopulateFileAttachmentLeaves = True

        Catch ex As Exception
            MsgBox(ex.Message)
            MsgBox(ex.Source)
            PopulateFileAttachmentLeaves = False
        Finally
            ' Closing a connection also closes its open reader and rolls back an uncommitted
            ' transaction, so early exits and errors leave nothing open.
            l_dbconn.Close()
            l_dbUpdateconn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Fills the first child of the first element named v_apptype in place, without cloning a
    ''' template, setting each named child through addnodevalue. File and CAB paths are cut to their
    ''' file-name parts, and drawing, revision and sheet get the fixed values 1, a and 1. Errors
    ''' such as a missing v_apptype element are logged.
    ''' </summary>
    Public Function addapplicationformLeaves(ByVal v_objXMLdocument As System.Xml.XmlDocument, ByVal v_strCheckFileName As String, ByVal v_filedescription As String, ByVal v_apptype As String, ByVal v_CabFileName As String)
        Try

            Dim l_node As System.Xml.XmlNode
            Dim parentnode As System.Xml.XmlNode


            parentnode = v_objXMLdocument.GetElementsByTagName(v_apptype).Item(0)

            l_node = parentnode.FirstChild
            addnodevalue("FileName", l_node, System.IO.Path.GetFileName(v_strCheckFileName))
            addnodevalue("Description", l_node, v_filedescription)
            addnodevalue("CABFilename", l_node, System.IO.Path.GetFileName(v_CabFileName))
            addnodevalue("DrawingNumber", l_node, "1")
            addnodevalue("RevisionNumber", l_node, "a")
            addnodevalue("SheetNumber", l_node, "1")
            addnodevalue("AssociatedApplication", l_node, v_apptype)


        Catch ex As Exception
            ResolutionError.detailedError(ex.Message, "Populating Wrapper file attachment leaves", False)
        End Try

    End Function

    ''' <summary>
    ''' Sets the first child element of r_node named v_nodename, found through SelectNodes with a
    ''' relative XPath name, so matching is case-sensitive and only direct children are searched. A
    ''' missing child makes Item(0) Nothing, and the resulting exception is swallowed without
    ''' logging, leaving the document unchanged.
    ''' </summary>
    Private Function addnodevalue(ByVal v_nodename As String, ByRef r_node As System.Xml.XmlNode, ByVal v_nodevalue As String)
        Try

            Dim l_nodelist As System.Xml.XmlNodeList
            l_nodelist = r_node.SelectNodes(v_nodename)
            l_nodelist.Item(0).InnerText = v_nodevalue
        Catch ex As Exception


        End Try

    End Function

    ''' <summary>
    ''' Case-insensitive counterpart of addnodevalue: walks r_node's child nodes in order, writes
    ''' the first whose name matches v_nodename ignoring case, then returns. When nothing matches,
    ''' no value is written and any exception is swallowed.
    ''' </summary>
    Private Function addnodevaluePP(ByVal v_nodename As String, ByRef r_node As System.Xml.XmlNode, ByVal v_nodevalue As String)
        Try

            Dim l_nodelist As System.Xml.XmlNodeList
            Dim l_int As Integer
            l_nodelist = r_node.ChildNodes
            For l_int = 0 To l_nodelist.Count

                If UCase(l_nodelist.Item(l_int).Name) = UCase(v_nodename) Then
                    l_nodelist.Item(l_int).InnerText = v_nodevalue
                    Exit Function

                End If
            Next

        Catch ex As Exception


        End Try

    End Function

    ''' <summary>
    ''' Removes the element at zero-based position r_index in document order among those named
    ''' v_nodename. RemoveAll first clears its children and attributes, then the node is detached
    ''' from its parent; an index with no element makes l_node Nothing and the exception reaches the
    ''' caller.
    ''' </summary>
    Public Function deletenode(ByVal v_objXMLdocument As System.Xml.XmlDocument, ByVal v_nodename As String, ByRef r_index As Integer)
        Dim l_node As System.Xml.XmlNode
        l_node = v_objXMLdocument.GetElementsByTagName(v_nodename).Item(r_index)
        l_node.RemoveAll()

        l_node.ParentNode.RemoveChild(l_node)

    End Function

    ''' <summary>
    ''' Adds one attachment entry by deep-cloning the first FileAttachment element, appending the
    ''' copy at the end of the first FileAttachments element and filling its children by
    ''' case-insensitive name. The first FileAttachment stays in the document as the template, so
    ''' each successful call adds one more entry; drawing, revision and sheet are fixed at 1, a and
    ''' 1.
    ''' </summary>
    Public Function addfileAttachmentLeavesPP(ByVal v_objXMLdocument As System.Xml.XmlDocument, ByVal v_strCheckFileName As String, ByVal v_filedescription As String, ByVal v_CABFileName As String, ByVal v_Applicationtype As String)
        Try

            Dim l_node As System.Xml.XmlNode
            Dim l_templatenode As System.Xml.XmlNode
            Dim parentnode As System.Xml.XmlNode

            parentnode = v_objXMLdocument.GetElementsByTagName("FileAttachments").Item(0)
            l_templatenode = v_objXMLdocument.GetElementsByTagName("FileAttachment").Item(0)
            ' CloneNode(True) copies the whole subtree, so any child not overwritten below keeps
            ' the template's text.
            l_node = l_templatenode.CloneNode(True)

            parentnode.AppendChild(l_node)

            addnodevaluePP("FileName", l_node, System.IO.Path.GetFileName(v_strCheckFileName))
            addnodevaluePP("Description", l_node, v_filedescription)
            addnodevaluePP("CABFilename", l_node, System.IO.Path.GetFileName(v_CABFileName))
            addnodevaluePP("DrawingNumber", l_node, "1")
            addnodevaluePP("RevisionNumber", l_node, "a")
            addnodevaluePP("SheetNumber", l_node, "1")
            addnodevaluePP("AssociatedApplication", l_node, v_Applicationtype)


        Catch ex As Exception
            ResolutionError.detailedError(ex.Message, "Populating Wrapper file attachment leaves", False)
        End Try

    End Function


    ''' <summary>
    ''' Same cloning as addfileAttachmentLeavesPP, but drawing, sheet and revision numbers come from
    ''' the caller, and children are filled through addnodevalue, so their names must match case
    ''' exactly.
    ''' </summary>
    Public Function addfileAttachmentLeaves(ByVal v_objXMLdocument As System.Xml.XmlDocument, ByVal v_strCheckFileName As String, ByVal v_filedescription As String, ByVal v_CABFileName As String, ByVal v_Applicationtype As String, ByVal v_DrawingNumber As String, ByVal v_SheetNumber As String, ByVal v_RevisionNumber As String)
        Try

            Dim l_node As System.Xml.XmlNode
            Dim l_templatenode As System.Xml.XmlNode
            Dim parentnode As System.Xml.XmlNode

            parentnode = v_objXMLdocument.GetElementsByTagName("FileAttachments").Item(0)
            l_templatenode = v_objXMLdocument.GetElementsByTagName("FileAttachment").Item(0)
            l_node = l_templatenode.CloneNode(True)
            parentnode.AppendChild(l_node)


            addnodevalue("FileName", l_node, System.IO.Path.GetFileName(v_strCheckFileName))
            addnodevalue("Description", l_node, v_filedescription)
            addnodevalue("CABFilename", l_node, System.IO.Path.GetFileName(v_CABFileName))
            addnodevalue("DrawingNumber", l_node, v_DrawingNumber)
            addnodevalue("RevisionNumber", l_node, v_RevisionNumber)
            addnodevalue("SheetNumber", l_node, v_SheetNumber)
            addnodevalue("AssociatedApplication", l_node, v_Applicationtype)


        Catch ex As Exception
            ResolutionError.detailedError(ex.Message, "Populating Wrapper file attachment leaves", False)
        End Try

    End Function


#End Region

#Region "Wrapper file generation"
    ''' <summary>
    ''' Prefixes DC- to the serial padded on the left with zeros to eight characters; longer serials
    ''' are kept whole. Example: 1234 gives DC-00001234 and 123456789 gives DC-123456789. The
    ''' parameter has no declared type, so PadLeft is bound at run time.
    ''' </summary>
    Private Function formatRefNo(ByVal v_serialnumber) As String
        formatRefNo = "DC-" & v_serialnumber.padLeft(8, "0")
    End Function
    ''' <summary>
    ''' Sets the fixed fields of the ProposalXML entry, with XMLFileName as its FileName, then the
    ''' reference numbers and form name under DSPlanningPortalProposal1_1, all via the single-parent
    ''' addDetailsdirect overload. It then applies every wrapper question mapping for form
    ''' r_appformid through addDetailsPlanning, reading values from the current row of
    ''' r_objDataReader, which must already have been read. Exceptions are logged and the method
    ''' returns Nothing.
    ''' </summary>
    Public Function populateWrapperFields(ByRef XMLDoc As System.Xml.XmlDocument, ByRef XMLFileName As String, ByRef r_objDataReader As System.Data.OleDb.OleDbDataReader, ByRef r_strUID As String, ByRef r_nameofform As String, ByRef r_appformid As String)
        Try
            addDetailsdirect(XMLDoc, XMLFileName, "FileName", "ProposalXML")
            addDetailsdirect(XMLDoc, "FullPlanningProposal.CAB", "CABFilename", "ProposalXML")
            addDetailsdirect(XMLDoc, "1", "DrawingNumber", "ProposalXML")
            addDetailsdirect(XMLDoc, "a", "RevisionNumber", "ProposalXML")
            addDetailsdirect(XMLDoc, "1", "SheetNumber", "ProposalXML")
            addDetailsdirect(XMLDoc, "Capture Proposal Complete XML", "Description", "ProposalXML")
            addDetailsdirect(XMLDoc, r_objDataReader("SerialNumber"), "RefNum", "DSPlanningPortalProposal1_1")
            Dim l_strformattedref As String = formatRefNo(r_objDataReader("SerialNumber"))
            addDetailsdirect(XMLDoc, l_strformattedref, "FormattedRefNum", "DSPlanningPortalProposal1_1")
            addDetailsdirect(XMLDoc, r_nameofform, "ContactsFrom", "DSPlanningPortalProposal1_1")
            ' The form name is written both as ContactsFrom and as Description under the same
            ' parent.
            addDetailsdirect(XMLDoc, r_nameofform, "Description", "DSPlanningPortalProposal1_1")

            ' r_appformid is converted from String to Integer on this call, so a non-numeric value
            ' throws and is logged by the Catch below.
            Dim dblistdatareader As System.Data.OleDb.OleDbDataReader = GetWrapperQuestions(r_appformid)

            While dblistdatareader.Read
                Common.addDetailsPlanning(XMLDoc, dblistdatareader("ScanImageFieldName"), r_objDataReader, dblistdatareader("XMLelementName"), dblistdatareader("XMLParentage"))
            End While
            ' Closing this reader also closes the metadata connection GetWrapperQuestions opened.
            dblistdatareader.Close()
        Catch ex As Exception
            ResolutionError.detailedError(ex.Message, "Populating Wrapper Fields", False)
        End Try


    End Function
    ''' <summary>
    ''' Obtains a specific field Value from the datareader if it IS a database null then
    ''' the defaultValue value is returned instead - ensures we never fail on a database null.
    ''' </summary>
    ''' <param name="v_objdatareader">The data reader object - must have been read from already</param>
    ''' <param name="v_field">String - the name of the feild to return</param>
    ''' <param name="v_DefaultValue">String - the value to return if the v_field's value is a database null</param>
    Public Function GetField(ByVal v_objdatareader As System.Data.OleDb.OleDbDataReader, ByVal v_field As String, ByVal v_DefaultValue As String) As String
        ' Any exception, such as a column name the reader does not have, also returns the default.
        Try
            If IsDBNull(v_objdatareader.Item(v_field)) Then
                Return v_DefaultValue
            End If
            ' A non-null value is converted to String on return.
            Return v_objdatareader.Item(v_field)
        Catch
            Return v_DefaultValue
        End Try
    End Function

    ''' <summary>
    ''' Obtains the file attachment descriptions - defaults to nothing (an empty string)
    ''' if the given field is null
    ''' </summary>
    ''' <param name="v_objdatareader">The data reader - must be read from in code calling this function</param>
    ''' <returns>String the value of the given field or an empty string if it is null</returns>
    Public Function GetFileDescription(ByVal v_objdatareader As System.Data.OleDb.OleDbDataReader, Optional ByVal v_fieldname As String = "description")
        ' templateID is read first and outside the inner Try, so a reader without that column is
        ' logged and the method returns Nothing. An error reading v_fieldname is swallowed and
        ' leaves l_description as Nothing rather than an empty string.
        Try
            Dim l_id As String = v_objdatareader.Item("templateID")
            Dim l_description As String

            Try
                If IsDBNull(v_objdatareader.Item(v_fieldname)) Then
                    l_description = ""
                Else
                    l_description = v_objdatareader.Item(v_fieldname)
                End If
            Catch
            End Try
            Return l_description
        Catch ex As Exception
            ResolutionError.detailedError(ex.Message, "Getting File attachment description", False)
        End Try
    End Function

    ''' <summary>
    ''' Returns one column of the application form that owns template r_templateID, found through
    ''' that template's page row. r_fieldname goes into the SQL text as the column name, so it must
    ''' name a column of applicationforms; only the template ID is bound. The subquery must yield a
    ''' single id_appform, and errors, including no matching row, are logged and return Nothing.
    ''' </summary>
    Public Function GetApplicationFormInfo(ByRef r_templateID As String, ByRef r_fieldname As String) As String
        Dim l_dbconn As System.Data.OleDb.OleDbConnection
        Try
            l_dbconn = MakeMetaDataConnection()
            Dim l_strsql As String
            Dim l_dbcmd As System.Data.OleDb.OleDbCommand
            Dim l_dbdatareader As System.Data.OleDb.OleDbDataReader
            Dim l_value As String
            l_strsql = "select " & r_fieldname & " from applicationforms where id_appform = (select id_appform from appformpages where templateid=?)"
            l_dbcmd = New System.Data.OleDb.OleDbCommand(l_strsql, l_dbconn)
            l_dbcmd.CommandType = CommandType.Text
            ' Appending an empty string turns a Nothing template ID into an empty parameter value.
            l_dbcmd.Parameters.Add(New System.Data.OleDb.OleDbParameter("@templateid", r_templateID & ""))
            l_dbdatareader = l_dbcmd.ExecuteReader
            l_dbdatareader.Read()
            l_value = l_dbdatareader(0)

            l_dbconn.Close()
            Return l_value

        Catch ex As Exception
            ResolutionError.detailedError(ex.Message, "Getting application form information", False)
            If Not l_dbconn Is Nothing Then l_dbconn.Close()
        End Try
    End Function
    Public Function GetmasterTemplateID(ByRef r_templateID As Object) As String
        Dim l_dbconn As System.Data.OleDb.OleDbConnection
        Try
            l_dbconn = MakeMetaDataConnection()
            Dim l_strsql As String
            Dim l_dbcmd As System.Data.OleDb.OleDbCommand
            Dim l_dbdatareader As System.Data.OleDb.OleDbDataReader


            ' Finds the template of page 1 of the same application form as r_templateID;
            ' pagenumber is compared with the text '1'.
            l_strsql = "select templateid from appformpages where id_appform = (select id_appform from appformpages where templateid=?) and pagenumber='1'"
            l_dbcmd = New System.Data.OleDb.OleDbCommand(l_strsql, l_dbconn)
            l_dbcmd.CommandType = CommandType.Text
            l_dbcmd.Parameters.Add(New System.Data.OleDb.OleDbParameter("@templateid", "" & r_templateID))
            l_dbdatareader = l_dbcmd.ExecuteReader
            l_dbdatareader.Read()
            ' Read has already moved onto the first row if one exists, so column 0 is that row's
            ' template ID; HasRows tells whether any row was found.
            If l_dbdatareader.HasRows Then
                Return l_dbdatareader(0)
            End If

            ' When no row matches, the fixed template ID 10001 is returned; after an exception the
            ' result is Nothing.
            Return "10001"

        Catch ex As Exception
            ResolutionError.detailedError(ex.Message, "Getting master Template ID", False)
        Finally
            ' Closing the connection also closes the reader.
            If Not l_dbconn Is Nothing Then l_dbconn.Close()
        End Try

    End Function
#End Region

#Region "consolidation"
    ''' <summary>
    ''' For each template ID in the Capture.templateIDs setting, finds archive rows of that template
    ''' with consolidated = 0 and copies into each one the field values from every other-template
    ''' row with the same serial number. Only columns prefixed FLD, NUM, MEM or YN are copied, only
    ''' non-null values, and NUM values of zero are skipped; later source rows overwrite earlier
    ''' ones column by column. Each query and update opens its own connection through
    ''' getArchiveDataSet, and any exception is logged and ends the whole run.
    ''' </summary>
    Public Function consolidate(ByVal m_strconnection As String)
        ' Split uses the two-character delimiter, so A||B||C gives three template IDs; a missing
        ' setting gives one empty ID.
        Dim l_strtemplates As Object = Split(System.Configuration.ConfigurationSettings.AppSettings("Capture.templateIDs"), "||")

        Try

            Dim intCount As Integer


            Dim l_strTemplate As String
            Dim l_strsql As String
            Dim l_datareader As System.Data.OleDb.OleDbDataReader
            Dim l_detailsdatareader As System.Data.OleDb.OleDbDataReader
            Dim l_serialDataReader As System.Data.OleDb.OleDbDataReader

            For intCount = 0 To l_strtemplates.length - 1
                l_strTemplate = l_strtemplates(intCount)
                l_strsql = "select serialnumber,recordid from archive where consolidated = 0 and templateid = ?"
                l_datareader = getArchiveDataSet(l_strsql, m_strconnection, l_strTemplate)
                Do While l_datareader.Read
                    l_strsql = "select * from archive where serialnumber = ? and templateid <> ?"
                    l_detailsdatareader = getArchiveDataSet(l_strsql, m_strconnection, l_datareader("serialnumber").ToString, l_strTemplate)
                    Do While l_detailsdatareader.Read
                        l_strsql = "select * from archive where recordid = ?"
                        ' Each source row is fetched on its own reader by recordid, and its first
                        ' row is then walked column by column.
                        l_serialDataReader = getArchiveDataSet(l_strsql, m_strconnection, l_detailsdatareader("recordid"))
                        l_serialDataReader.Read()
                        Dim intFieldIndex As Integer
                        Dim l_strFieldname As String
                        For intFieldIndex = 0 To l_serialDataReader.FieldCount - 1
                            l_strFieldname = l_serialDataReader.GetName(intFieldIndex)
                            Dim l_blncheck As Boolean
                            If checkfieldname(l_strFieldname) Then

                                If Not IsDBNull(l_serialDataReader(intFieldIndex)) Then
                                    l_blncheck = True
                                    ' Example: a source row with NUM3 = 0 is skipped for that
                                    ' column, NUM4 = 5 is copied, and an empty MEM1 string is
                                    ' still copied because only DBNull is filtered.
                                    If (UCase(Left(l_strFieldname, 3)) = "NUM") AndAlso (l_serialDataReader(intFieldIndex) = 0) Then
                                        l_blncheck = False
                                    End If
                                    If l_blncheck = True Then
                                        ' The column name comes from the source reader and goes
                                        ' into the SQL text; the value and the target recordid are
                                        ' bound as parameters.
                                        l_strsql = "update archive set " & l_strFieldname & " = ? where recordid = ?"
                                        ' getArchiveDataSet returns an open reader even for an
                                        ' UPDATE, and closing it at once also closes the
                                        ' connection it opened.
                                        getArchiveDataSet(l_strsql, m_strconnection, l_serialDataReader(intFieldIndex), l_datareader("recordid")).Close()
                                    End If

                                End If
                            End If
                        Next
                        l_serialDataReader.Close()
                    Loop

                    l_detailsdatareader.Close()
                Loop

                l_datareader.Close()

            Next
        Catch ex As Exception
            ResolutionError.detailedError(ex.Message, "consolidating fields", False)
        End Try

    End Function

    ''' <summary>
    ''' Returns False for a DBNull type and for a Double equal to zero, and True for a non-zero
    ''' Double; any other type leaves the Select Case and returns the Boolean default False.
    ''' </summary>
    Private Function checkfieldvalue(ByRef r_type As System.Type, ByRef r_value As String) As Boolean
        Select Case UCase(r_type.FullName)
            Case "SYSTEM.DBNULL"
                Return False
            Case "SYSTEM.DOUBLE"
                If CDbl(r_value) = 0 Then
                    Return False
                Else
                    Return True
                End If

        End Select

    End Function

    ''' <summary>
    ''' Accepts column names whose first three letters are FLD, NUM or MEM, or whose first two are
    ''' YN, ignoring case. Example: fld12 and ynPaid pass, recordid and serialnumber do not; Left
    ''' returns the whole string when it is shorter, so a name such as Y fails. On an exception it
    ''' logs and returns False.
    ''' </summary>
    Private Function checkfieldname(ByRef r_fldname As String) As Boolean
        Try


            Dim l_strPrefix3 As String
            Dim l_strPrefix2 As String

            l_strPrefix3 = UCase(Left(r_fldname, 3))
            l_strPrefix2 = UCase(Left(r_fldname, 2))
            If l_strPrefix3 = "FLD" Or l_strPrefix3 = "NUM" Or l_strPrefix3 = "MEM" Or l_strPrefix2 = "YN" Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            ResolutionError.detailedError(ex.Message, "Performing field name check", False)
        End Try
    End Function
#End Region

#Region "database preparation - database functions"

    ''' <summary>
    ''' Runs r_strsql on the caller's open connection with v_params bound in order to its ?
    ''' placeholders and returns the reader. The connection stays open when the reader closes, so
    ''' the caller keeps ownership of it; an exception is logged and Nothing is returned.
    ''' </summary>
    Private Function getMetaDataSet(ByRef r_strsql As String, ByRef r_dbconn As System.Data.OleDb.OleDbConnection, ByVal ParamArray v_params() As Object) As System.Data.OleDb.OleDbDataReader
        Try

            Dim dbcmd As System.Data.OleDb.OleDbCommand
            dbcmd = New System.Data.OleDb.OleDbCommand(r_strsql, r_dbconn)
            dbcmd.CommandType = CommandType.Text
            Dim l_index As Integer
            For l_index = 0 To v_params.Length - 1
                dbcmd.Parameters.Add(New System.Data.OleDb.OleDbParameter("@p" & l_index, v_params(l_index)))
            Next
            Return dbcmd.ExecuteReader
        Catch ex As Exception
            ResolutionError.detailedError(ex.Message, "Carrying out SQL action against metadata", False)
        End Try

    End Function
    ''' <summary>
    ''' Opens a new connection for every call and returns the open reader, so the caller owns
    ''' closing it. Closing the reader also closes that connection.
    ''' </summary>
    Private Function getArchiveDataSet(ByRef r_strsql As String, ByRef r_connstring As String, ByVal ParamArray v_params() As Object) As System.Data.OleDb.OleDbDataReader
        Try


            ' A failure inside MakeArchiveDataConnection is logged there and returns Nothing,
            ' after which running the command here fails and is logged again.
            Dim r_dbconn As System.Data.OleDb.OleDbConnection = MakeArchiveDataConnection(r_connstring)
            Dim dbcmd As System.Data.OleDb.OleDbCommand
            dbcmd = New System.Data.OleDb.OleDbCommand(r_strsql, r_dbconn)
            dbcmd.CommandType = CommandType.Text
            Dim l_index As Integer
            For l_index = 0 To v_params.Length - 1
                dbcmd.Parameters.Add(New System.Data.OleDb.OleDbParameter("@p" & l_index, v_params(l_index)))
            Next
            Return dbcmd.ExecuteReader(CommandBehavior.CloseConnection)
        Catch ex As Exception
            ResolutionError.detailedError(ex.Message, "Carrying out SQL action against archive database", False)
        End Try
    End Function
    ''' <summary>
    ''' Returns every wrapper question mapping for one application form: scan field name, question
    ''' text, and the XML element name and parentage from XMLdocFields. The form ID is written into
    ''' the SQL text, and being an Integer it can only add a number there. On error it logs and
    ''' returns Nothing.
    ''' </summary>
    Private Function GetWrapperQuestions(ByVal v_appformID As Integer) As System.Data.OleDb.OleDbDataReader

        Try


            Dim l_dbconn As System.Data.OleDb.OleDbConnection = MakeMetaDataConnection()
            Dim l_strsql As String

            l_strsql = "SELECT Fields.ScanImageFieldName, AppFormPages.ID_AppForm, Fields.QuestionText, XMLdocFields.XMLElementName, XMLdocFields.XMLParentage " & _
            " FROM (AppFormPages INNER JOIN Fields ON AppFormPages.ID_AppFormPage = Fields.ID_AppFormPage) INNER JOIN XMLdocFields ON Fields.ID_XMLDocField = XMLdocFields.ID_XMLDocField " & _
            "WHERE (((AppFormPages.ID_AppForm)=" & v_appformID & "));"

            ' Closing the returned reader also closes l_dbconn.
            Return New System.Data.OleDb.OleDbCommand(l_strsql, l_dbconn).ExecuteReader(CommandBehavior.CloseConnection)
        Catch ex As Exception
            ResolutionError.detailedError(ex.Message, "Getting Wrapper Questions", False)
        End Try
    End Function
    ''' <summary>
    ''' Opens and returns a new connection from m_strMetaDataConnString, which the caller must
    ''' close. On failure the message and stack trace are logged and Nothing is returned, so callers
    ''' such as PopulateGenericItems then fail on their first command.
    ''' </summary>
    Public Function MakeMetaDataConnection() As System.Data.OleDb.OleDbConnection
        Try

            Dim dbconn As System.Data.OleDb.OleDbConnection
            dbconn = New System.Data.OleDb.OleDbConnection(m_strMetaDataConnString)
            dbconn.Open()
            Return dbconn
        Catch ex As Exception
            ResolutionError.detailedError(ex.Message & ex.StackTrace, "Error Connecting to MetaData Database (no connection string specified - general " & m_strMetaDataConnString & ")", False)

        End Try

    End Function
    ''' <summary>
    ''' Archive counterpart of MakeMetaDataConnection using the connection string passed in; it too
    ''' logs and returns Nothing on failure.
    ''' </summary>
    Private Function MakeArchiveDataConnection(ByRef r_connstring As String) As System.Data.OleDb.OleDbConnection
        Try
            Dim r_dbconn As System.Data.OleDb.OleDbConnection
            r_dbconn = New System.Data.OleDb.OleDbConnection(r_connstring)
            r_dbconn.Open()
            Return r_dbconn
        Catch ex As Exception
            ResolutionError.detailedError(ex.Message, "Error Connecting to MetaData Database (with " & r_connstring & " connection string ", False)

        End Try


    End Function
    ''' <summary>
    ''' Looks up the scan field name mapped to an XML element and parentage for one template, with
    ''' v_idappform bound as the templateid and the names bound exactly as given. Returns that name,
    ''' description when no mapping exists, and fld1 when the lookup throws, including when
    ''' getMetaDataSet has returned Nothing. r_dbconn must already be open and stays open.
    ''' </summary>
    Public Function GetFldnameGivenXMLInfo(ByVal v_XMLelementName As String, ByVal v_XMLParentage As String, ByVal v_idappform As Integer, ByRef r_dbconn As System.Data.OleDb.OleDbConnection) As String
        Try
            Dim l_dbdataReader As System.Data.OleDb.OleDbDataReader
            Dim l_fldname As String
            Try

                l_dbdataReader = getMetaDataSet("select scanimagefieldname from fields " & _
                " inner join appformpages on appformpages.id_appformpage = fields.id_appformpage " & _
                " where templateid = ? and  xmlelementname = ? and xmlparentage = ?", r_dbconn, CStr(v_idappform), v_XMLelementName & "", v_XMLParentage & "")
                l_dbdataReader.Read()

                If l_dbdataReader.HasRows Then


                    l_fldname = l_dbdataReader(0)

                    l_dbdataReader.Close()

                    Return l_fldname

                Else

                    l_dbdataReader.Close()
                    Return "description"

                End If
            Catch ex As Exception

                Return "fld1"
            End Try

        Finally


        End Try

    End Function
#End Region

End Class
