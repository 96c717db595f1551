' Fills an XML proposal document from archived scanned-form records, using mapping rows kept in a
' separate OLE DB metadata database. Each mapping names an archive column, a target XML element
' and a pipe-separated ancestor chain. addDetailsPlanning finds the first element whose ancestors
' match that chain and writes the column value into it. The addDetailsdirect overloads write fixed
' values under elements picked by one to four ancestor names. The file attachment methods clone
' the first FileAttachment entry and fill the copy, and consolidate copies non-empty values
' between archive records that share a serial number. Most failures are passed to
' ResolutionError.detailedError and turned into False, "" or Nothing rather than rethrown.
Imports System.Data.OleDb
Imports ADODB
Imports System.Net.Mail
Imports System.Text.RegularExpressions
Imports System.IO
Imports System.IO.Path
Imports System.Windows.Forms

Namespace GUI
''' <summary>
''' Instance methods share the metadata connection string field below. The Shared methods use only
''' their arguments, so callers can use them without creating an instance.
''' </summary>
Public Class CaptureCommon
    Inherits SMTPEMail

    Private errorMessage As String
    ''' <summary>
    ''' Built once when the instance is created, so later changes to the setting are not seen by
    ''' this instance. Each MakeMetaDataConnection call opens a new connection with this string.
    ''' </summary>
    Private m_strMetaDataConnString As String = "Provider=Microsoft.Jet.OLEDB.4.0; Ole DB Services=-4;Data Source=" _
             & System.Configuration.ConfigurationManager.AppSettings("Capture.MetaDataBase.Location")

    ''' <summary>
    ''' Writes the raw serial into RefNum and the formatted serial into FormattedRefNum, in each
    ''' case only where the element's direct parent is named Proposal (the one-parent overload
    ''' compares case-insensitively). Serial "42" gives "42" and "DC-00000042". Always returns True,
    ''' because addDetailsdirect logs its own failures instead of raising them.
    ''' </summary>
    Public Function PopulateNonTemplateInformation(ByRef m_objResolutionXMLDoc As Xml.XmlDocument, ByVal v_serialnumber As String) As Boolean
        'This section popualtes information that is not stored in the archive database. In this case, constant values that describe the form.

        'Start with the reference number from the Archive database.
        addDetailsdirect(m_objResolutionXMLDoc, v_serialnumber, "RefNum", "Proposal")
        addDetailsdirect(m_objResolutionXMLDoc, formatRefNo(v_serialnumber), "FormattedRefNum", "Proposal")
        Return True
    End Function

    ''' <summary>
    ''' r_objDataReader must already be positioned on an archive row by a successful Read. That row
    ''' must hold templateid and every scan-image column the template's mappings name. Returns True
    ''' once all mapping rows are processed, or False after logging if the query fails.
    ''' </summary>
    Public Function PopulateGenericItems(ByRef m_objResolutionXMLDoc As Xml.XmlDocument, ByRef r_objDataReader As OleDb.OleDbDataReader) As Boolean
        Dim l_objMetaDataConnection As OleDbConnection
        Dim l_objCommand As OleDbCommand
        Dim l_objDataReader As OleDbDataReader
        Dim l_strSQL As String
        Try
            'This section populates items from the archive DB that do not require any lookup or derivation.
            'For each application type, we'll loop through the xmlDocsFields table, applying the specific values
            l_objMetaDataConnection = MakeMetaDataConnection()
            ' Returns one row per field mapping on any page of the template. OLE DB binds ?
            ' placeholders by position, so the name @templateid on the parameter is not used and
            ' only the order of added parameters matters.
            l_strSQL = "SELECT Fields.*, AppFormPages.TemplateID  FROM AppFormPages INNER JOIN Fields ON AppFormPages.ID_AppFormPage = Fields.ID_AppFormPage WHERE (((AppFormPages.TemplateID)=?));"
            l_objCommand = New OleDbCommand(l_strSQL, l_objMetaDataConnection)
            l_objCommand.CommandType = CommandType.Text
            l_objCommand.Parameters.AddWithValue("@templateid", r_objDataReader("templateid").ToString)
            l_objDataReader = l_objCommand.ExecuteReader

            While l_objDataReader.Read
                ' A mapping is applied only when the element name and parentage are both present
                ' and non-empty and the scan-image field name is not null. Rows that fail any
                ' check are skipped silently.
                Dim l_blnvalid As Boolean = True
                If IsDBNull(l_objDataReader("scanimagefieldname")) Then
                    l_blnvalid = False
                End If

                If IsDBNull(l_objDataReader("XMLelementName")) Then
                    l_blnvalid = False
                ElseIf Len(l_objDataReader("XMLelementName")) = 0 Then
                    l_blnvalid = False
                End If

                If IsDBNull(l_objDataReader("xmlparentage")) Then
                    l_blnvalid = False
                ElseIf Len(l_objDataReader("xmlparentage")) = 0 Then
                    l_blnvalid = False
                End If

                If l_blnvalid Then
                    ' Each valid mapping writes at most one element. addDetailsPlanning catches
                    ' and logs its own errors, so one bad mapping does not end the loop.
                    addDetailsPlanning(m_objResolutionXMLDoc, l_objDataReader("scanimagefieldname"), r_objDataReader, l_objDataReader("XMLelementName"), l_objDataReader("xmlparentage"))
                End If
            End While
            l_objDataReader.Close()
            l_objMetaDataConnection.Close()
            Return True
        Catch ex As Exception
            ' Closing the connection also ends the reader that was open on it.
            If l_objMetaDataConnection IsNot Nothing Then l_objMetaDataConnection.Close()
            ResolutionError.detailedError(ex.Message, "Error in PopulateGenericItems", False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Splits v_parentage on "|" and compares the entries in order against the candidate's parent,
    ''' grandparent and so on, ignoring case. Only the first element of that name whose whole chain
    ''' matches gets the value; later matches are left alone. Example: parentage
    ''' "Applicant|Proposal" accepts an element whose parent is Applicant and whose grandparent is
    ''' Proposal. If no candidate matches, nothing is written.
    ''' </summary>
    Public Shared Sub addDetailsPlanning(ByRef r_objResolutionXMLDoc As Xml.XmlDocument, ByVal v_field As String, ByRef r_objDataReader As OleDb.OleDbDataReader, ByVal v_XMLElementname As String, ByVal v_parentage As String)
        'This sub takes the field name required, the Database date reader and the XML elementname to add. It also takes values from the datareader so that it knows which element to add it to.
        'I.E. the "Recordnumber" appears in both the archive and output XML. It identifies the record from the archive DB to the output XML.
        Try
            Dim l_strArrayXMLAncestors = v_parentage.Split("|"c)
            Dim l_objXMLElementList As Xml.XmlNodeList
            l_objXMLElementList = r_objResolutionXMLDoc.GetElementsByTagName(v_XMLElementname)

            Dim l_objXMLElement As Xml.XmlNode
            Dim l_objXMLAncestor As Xml.XmlNode
            ' Starts True, so if no element has this name the loop never runs and the flag stays
            ' True. The write below then has no node to write to, and the exception is logged with
            ' the mismatch message.
            Dim l_blnMatch As Boolean = True

            For l_intLoop As Integer = 0 To l_objXMLElementList.Count - 1
                l_objXMLElement = l_objXMLElementList.Item(l_intLoop)
                ' Reset for each candidate so that one failed comparison does not carry over to
                ' the next element.
                l_blnMatch = True
                l_objXMLAncestor = l_objXMLElement.ParentNode

                'Check if the parent tree information matches.
                For l_intAncestorLoop As Integer = 0 To l_strArrayXMLAncestors.length - 1
                    ' Empty entries, such as the one after a trailing "|", are skipped without
                    ' moving up a level. The next non-empty entry is therefore compared against
                    ' the same ancestor.
                    If l_strArrayXMLAncestors(l_intAncestorLoop) <> "" Then
                        'if the value "" then there's nothing left to check.
                        If UCase(l_objXMLAncestor.Name) = UCase(l_strArrayXMLAncestors(l_intAncestorLoop)) Then
                            'If Matches parent then move up a parent
                            l_objXMLAncestor = l_objXMLAncestor.ParentNode
                        Else
                            'no match.
                            l_blnMatch = False
                        End If
                    End If
                Next
                ' Leaving here keeps l_objXMLElement pointing at the matched element. Without
                ' this, the loop would go on and the final check would only reflect the last
                ' candidate.
                If l_blnMatch Then
                    'leave the loop if it matches
                    Exit For
                End If
            Next

            ' After a full pass with no break, the flag holds the result for the last candidate
            ' only, and that result was False. So a write here happens only after a successful
            ' match.
            If l_blnMatch Then
                'Match, add the value
                l_objXMLElement.InnerText = r_objDataReader(v_field).ToString
            End If
        Catch ex As Exception
            ' The message gives both the archive field and the XML name and path, so a bad mapping
            ' row can be found from the log alone.
            ResolutionError.detailedError(ex.Message, "Adding " & v_field & ". Field name (" & v_field & ") does not match XML field (" & v_XMLElementname & " - " & v_parentage & ")", False)
        End Try
    End Sub

    ''' <summary>
    ''' Matches four named ancestors exactly and case-sensitively, and writes every matching
    ''' element, not just the first. AndAlso stops at the first mismatch, so deeper ancestors are
    ''' read only when the nearer ones match. A node that runs out of ancestors throws; the error is
    ''' logged and the remaining elements are not visited.
    ''' </summary>
    Public Shared Sub addDetailsdirect(ByRef r_objResolutionXMLDoc As Xml.XmlDocument, ByVal v_valuetoInsert As String, ByRef r_elementname As String, ByRef r_parentName As String, ByRef r_grandParentName As String, ByRef r_GreatGrandParentName As String, ByRef r_GreatGreatGrandParentName As String)
        Dim l_objXMLElementList As Xml.XmlNodeList
        Dim l_objXMLElement As Xml.XmlNode
        Try
            l_objXMLElementList = r_objResolutionXMLDoc.GetElementsByTagName(r_elementname)
            For l_intLoop As Integer = 0 To l_objXMLElementList.Count - 1
                If l_objXMLElementList.Item(l_intLoop).ParentNode.Name = r_parentName AndAlso _
                l_objXMLElementList.Item(l_intLoop).ParentNode.ParentNode.Name = r_grandParentName AndAlso _
                l_objXMLElementList.Item(l_intLoop).ParentNode.ParentNode.ParentNode.Name = r_GreatGrandParentName AndAlso _
                l_objXMLElementList.Item(l_intLoop).ParentNode.ParentNode.ParentNode.ParentNode.Name = r_GreatGreatGrandParentName Then
                l_objXMLElement = l_objXMLElementList.Item(l_intLoop)
                l_objXMLElement.InnerText = v_valuetoInsert.ToString
                End If
            Next
        Catch ex As Exception
            ResolutionError.detailedError(ex.Message, "Trying to add database value: " & v_valuetoInsert & " to XML field: " & r_elementname, False)
        End Try
    End Sub
    ''' <summary>
    ''' Same as the four-ancestor overload but checks parent, grandparent and great-grandparent.
    ''' Names are compared case-sensitively, and every matching element is written.
    ''' </summary>
    Public Shared Sub addDetailsdirect(ByRef r_objResolutionXMLDoc As Xml.XmlDocument, ByVal v_valuetoInsert As String, ByRef r_elementname As String, ByRef r_parentName As String, ByRef r_grandParentName As String, ByRef r_GreatGrandParentName As String)
        Dim l_objXMLElementList As Xml.XmlNodeList
        Dim l_objXMLElement As Xml.XmlNode
        Try
            l_objXMLElementList = r_objResolutionXMLDoc.GetElementsByTagName(r_elementname)
            For l_intLoop As Integer = 0 To l_objXMLElementList.Count - 1
                If l_objXMLElementList.Item(l_intLoop).ParentNode.Name = r_parentName AndAlso _
                l_objXMLElementList.Item(l_intLoop).ParentNode.ParentNode.Name = r_grandParentName AndAlso _
                l_objXMLElementList.Item(l_intLoop).ParentNode.ParentNode.ParentNode.Name = r_GreatGrandParentName Then
                l_objXMLElement = l_objXMLElementList.Item(l_intLoop)
                l_objXMLElement.InnerText = v_valuetoInsert.ToString
                End If
            Next
        Catch ex As Exception
            ResolutionError.detailedError(ex.Message, "Trying to add database value: " & v_valuetoInsert & " to XML field: " & r_elementname, False)
        End Try
    End Sub
    ''' <summary>
    ''' Two-level version: the parent and grandparent names must both match exactly, with case, and
    ''' every matching element is written.
    ''' </summary>
    Public Shared Sub addDetailsdirect(ByRef r_objResolutionXMLDoc As Xml.XmlDocument, ByVal v_valuetoInsert As String, ByRef r_elementname As String, ByRef r_parentName As String, ByRef r_grandParentName As String)
        Dim l_objXMLElementList As Xml.XmlNodeList
        Dim l_objXMLElement As Xml.XmlNode
        Try
            l_objXMLElementList = r_objResolutionXMLDoc.GetElementsByTagName(r_elementname)
            For l_intLoop As Integer = 0 To l_objXMLElementList.Count - 1
                If l_objXMLElementList.Item(l_intLoop).ParentNode.Name = r_parentName AndAlso _
                l_objXMLElementList.Item(l_intLoop).ParentNode.ParentNode.Name = r_grandParentName Then
                l_objXMLElement = l_objXMLElementList.Item(l_intLoop)
                l_objXMLElement.InnerText = v_valuetoInsert.ToString
                End If
            Next
        Catch ex As Exception
            ResolutionError.detailedError(ex.Message, "Trying to add database value: " & v_valuetoInsert & " to XML field: " & r_elementname, False)
        End Try
    End Sub
    ''' <summary>
    ''' Unlike the deeper overloads, the single parent name is compared ignoring case. Every element
    ''' of that name under such a parent gets the value, so repeated sections all receive it.
    ''' </summary>
    Public Shared Sub addDetailsdirect(ByRef r_objResolutionXMLDoc As Xml.XmlDocument, ByVal v_valuetoInsert As String, ByRef r_elementname As String, ByRef r_parentName As String)
        Dim l_objXMLElementList As Xml.XmlNodeList
        Dim l_objXMLElement As Xml.XmlNode
        Try
            l_objXMLElementList = r_objResolutionXMLDoc.GetElementsByTagName(r_elementname)
            For l_intLoop As Integer = 0 To l_objXMLElementList.Count - 1
                If UCase(l_objXMLElementList.Item(l_intLoop).ParentNode.Name) = UCase(r_parentName) Then
                    l_objXMLElement = l_objXMLElementList.Item(l_intLoop)
                    l_objXMLElement.InnerText = v_valuetoInsert.ToString
                End If
            Next
        Catch ex As Exception
            ResolutionError.detailedError(ex.Message, "Trying to add database value: " & v_valuetoInsert & " to XML field: " & r_elementname, False)
        End Try
    End Sub

    ''' <summary>
    ''' For each archive row with the caller's serial number, stores the image's full path in that
    ''' row's filename column. It then appends a FileAttachment entry for it through Common. Finally
    ''' it puts r_XMLFilename into the first FileName element. Failures are shown in message boxes
    ''' instead of being logged, and the function returns False.
    ''' </summary>
    Public Shared Function PopulateFileAttachmentLeaves(ByRef r_ConnString As String, ByRef r_objDataReader As System.Data.OleDb.OleDbDataReader, ByVal v_objXMLdocument As Xml.XmlDocument, ByRef r_XMLFilename As String, ByVal v_apptype As String) As Boolean
        Dim m_objCheckConnection As OleDbConnection
        Dim m_strCheckDocFilename, m_strFileDescription As String
        Dim m_objCheck As Boolean
        Dim m_objCommand, m_objCheck2Command As OleDbCommand
        Dim m_objcheckDataReader As OleDbDataReader
        Dim m_objCheckConnection2 As OleDbConnection
        Dim m_objupdateTransaction As OleDbTransaction
        Dim m_nodeAppFormleaves As Xml.XmlNode
        Dim l_strNewDocName As String
        Dim m_intNumOfRecordsAffected As Integer
        Try
            'Add leaves first.
            m_objCheckConnection = New OleDbConnection
            m_objCheckConnection.ConnectionString = r_ConnString
            ' This connection serves the reader over the archive rows. An open reader keeps its
            ' connection busy, so the updates go through the second connection below.
            m_objCheckConnection.Open()

            'Need a connection for the update.
            m_objCheckConnection2 = New OleDbConnection
            m_objCheckConnection2.ConnectionString = r_ConnString

            'Read in the archive records for this serial number.
            Dim m_strsql As String = "select * from archive where [serialnumber] = ?"
            m_objCheck2Command = New OleDbCommand(m_strsql, m_objCheckConnection)
            m_objCheck2Command.CommandType = CommandType.Text
            ' The serial comes from the caller's current row, so that reader must already be
            ' positioned by a Read.
            m_objCheck2Command.Parameters.AddWithValue("@serialnumber", r_objDataReader("serialnumber").ToString)
            m_objcheckDataReader = m_objCheck2Command.ExecuteReader

            ' Set to True and never changed in this method, so every archive row goes through the
            ' update branch.
            m_objCheck = True
            While m_objcheckDataReader.Read ' loop through all records and insert file attachment leaves for each record.
                'For each record add a file attachment leaf with filename and also XML inforation from the database 
                m_strCheckDocFilename = Configuration.ConfigurationManager.AppSettings("Capture.FileLocation") & m_objcheckDataReader("imagereference")
                m_strFileDescription = m_objcheckDataReader("mem01").ToString
                ' GetFileName strips the folder, so CheckDocumentName receives only the bare file
                ' name, such as "p1.tif".
                l_strNewDocName = SAPApplication.CheckDocumentName(Path.GetFileName(m_strCheckDocFilename))

                If m_objCheck Then
                    'Set the filename. This ensures the word doc is picked up if required.
                    If m_objCheckConnection2.State <> ConnectionState.Open Then
                        ' The update connection is closed at the end of each row, so it is
                        ' reopened here for each row.
                        m_objCheckConnection2.Open()
                    End If

                    m_strsql = "update archive set filename = ? where recordid = ?"

                    'Start a local transaction
                    m_objupdateTransaction = m_objCheckConnection2.BeginTransaction(IsolationLevel.ReadCommitted)
                    m_objCommand = New OleDbCommand(m_strsql, m_objCheckConnection2, m_objupdateTransaction)
                    m_objCommand.CommandType = CommandType.Text
                    m_objCommand.Parameters.AddWithValue("@filename", m_strCheckDocFilename)
                    m_objCommand.Parameters.AddWithValue("@recordid", m_objcheckDataReader("recordid"))
                    m_intNumOfRecordsAffected = m_objCommand.ExecuteNonQuery()
                    ' More than one affected row means recordid matched several rows. That update
                    ' is undone, but the loop goes on with the next row. Zero affected rows is
                    ' committed like one.
                    If m_intNumOfRecordsAffected > 1 Then
                        m_objupdateTransaction.Rollback()
                        MsgBox("too many records affected - cancelling process")
                    Else
                        m_objupdateTransaction.Commit()
                    End If
                    m_objCommand.Dispose()
                    m_objCheckConnection2.Close()
                    Dim l_commonObject As New Common
                    ' A new Common instance is used per row. The attachment entry is appended
                    ' whether the filename update was committed or rolled back.
                    l_commonObject.addfileAttachmentLeavesPP(v_objXMLdocument, l_strNewDocName, m_strFileDescription, m_objcheckDataReader("cabfilename").ToString, v_apptype)
                End If
            End While
            m_objcheckDataReader.Close()

            'Add the XML filename to the application form
            m_nodeAppFormleaves = v_objXMLdocument.GetElementsByTagName("FileName").Item(0)
            m_nodeAppFormleaves.InnerText = r_XMLFilename
            m_objCheckConnection.Close()
            Return True
        Catch ex As Exception
            ' Closing the connections also closes the reader and rolls back an open transaction.
            If m_objCheckConnection IsNot Nothing Then m_objCheckConnection.Close()
            If m_objCheckConnection2 IsNot Nothing Then m_objCheckConnection2.Close()
            ' The exception's message and source are shown in two separate message boxes.
            MsgBox(ex.Message)
            MsgBox(ex.Source)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fills the first child of the first element named after the application type. Drawing,
    ''' revision and sheet are fixed at "1", "a" and "1". Missing children are skipped silently by
    ''' addnodevalue. A missing application-type element makes the FirstChild access throw, which is
    ''' logged.
    ''' </summary>
    Public Sub addapplicationformLeaves(ByVal v_objXMLdocument As Xml.XmlDocument, ByVal v_strCheckFileName As String, ByVal v_filedescription As String, ByVal v_apptype As String, ByVal v_CabFileName As String)
        Try
            Dim l_appformnode, l_nodeAppFormleaves As Xml.XmlNode
            l_appformnode = v_objXMLdocument.GetElementsByTagName(v_apptype).Item(0)
            l_nodeAppFormleaves = l_appformnode.FirstChild
            addnodevalue("FileName", l_nodeAppFormleaves, System.IO.Path.GetFileName(v_strCheckFileName))
            addnodevalue("Description", l_nodeAppFormleaves, v_filedescription)
            addnodevalue("CABFilename", l_nodeAppFormleaves, System.IO.Path.GetFileName(v_CabFileName))
            addnodevalue("DrawingNumber", l_nodeAppFormleaves, "1")
            addnodevalue("RevisionNumber", l_nodeAppFormleaves, "a")
            addnodevalue("SheetNumber", l_nodeAppFormleaves, "1")
            addnodevalue("AssociatedApplication", l_nodeAppFormleaves, v_apptype)
        Catch ex As Exception
            ResolutionError.detailedError(ex.Message, "Populating Wrapper file attachment leaves", False)
        End Try
    End Sub

    ''' <summary>
    ''' The name is used as an XPath expression relative to r_node, so it matches direct children
    ''' with exactly that name, case-sensitively. Only the first match is written. If none exists,
    ''' Item(0) is Nothing and the resulting exception is swallowed, leaving the node unchanged.
    ''' </summary>
    Private Sub addnodevalue(ByVal v_nodename As String, ByRef r_node As Xml.XmlNode, ByVal v_nodevalue As String)
        Dim l_nodeList As Xml.XmlNodeList
        Try
            l_nodeList = r_node.SelectNodes(v_nodename)
            l_nodeList.Item(0).InnerText = v_nodevalue
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Checks the direct children in order, ignoring case, writes the first one whose name matches
    ''' and stops. If no child matches, nothing changes and no error is raised.
    ''' </summary>
    Private Sub addnodevaluePP(ByVal v_nodename As String, ByRef r_node As Xml.XmlNode, ByVal v_nodevalue As String)
        Dim l_nodeList As Xml.XmlNodeList
        Dim m_intcnt As Integer
        Try
            l_nodeList = r_node.ChildNodes
            For m_intcnt = 0 To l_nodeList.Count - 1
                If UCase(l_nodeList.Item(m_intcnt).Name) = UCase(v_nodename) Then
                    l_nodeList.Item(m_intcnt).InnerText = v_nodevalue
                    Exit Sub
                End If
            Next
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' r_index counts elements of that name in document order, starting at 0. RemoveAll clears the
    ''' node's children and attributes before it is detached from its parent. An index out of range
    ''' yields Nothing, and the resulting exception goes to the caller because there is no handler
    ''' here.
    ''' </summary>
    Public Sub deletenode(ByVal v_objXMLdocument As Xml.XmlDocument, ByVal v_nodename As String, ByRef r_index As Integer)
        Dim l_node As Xml.XmlNode
        l_node = v_objXMLdocument.GetElementsByTagName(v_nodename).Item(r_index)
        l_node.RemoveAll()
        l_node.ParentNode.RemoveChild(l_node)
    End Sub
    ''' <summary>
    ''' Deep-copies the first FileAttachment element and appends the copy under the first
    ''' FileAttachments element. The source entry is left in place, so each call adds exactly one
    ''' entry. Child names are matched ignoring case. Drawing, revision and sheet are fixed at "1",
    ''' "a" and "1".
    ''' </summary>
    Public Sub addfileAttachmentLeavesPP(ByVal v_objXMLdocument As Xml.XmlDocument, ByVal v_strCheckFileName As String, ByVal v_filedescription As String, ByVal v_CABFileName As String, ByVal v_Applicationtype As String)
        Try
            Dim l_nodeFileAttachments, l_nodeFileAttachmentleaves, l_newfileAttachmentleaves As Xml.XmlNode
            l_nodeFileAttachments = v_objXMLdocument.GetElementsByTagName("FileAttachments").Item(0)
            l_nodeFileAttachmentleaves = v_objXMLdocument.GetElementsByTagName("FileAttachment").Item(0)
            ' The copy carries the source entry's current text, so any child that none of the
            ' calls below finds keeps the first entry's value.
            l_newfileAttachmentleaves = l_nodeFileAttachmentleaves.CloneNode(True)
            l_nodeFileAttachments.AppendChild(l_newfileAttachmentleaves)
            addnodevaluePP("FileName", l_newfileAttachmentleaves, System.IO.Path.GetFileName(v_strCheckFileName))
            addnodevaluePP("Description", l_newfileAttachmentleaves, v_filedescription)
            addnodevaluePP("CABFilename", l_newfileAttachmentleaves, System.IO.Path.GetFileName(v_CABFileName))
            addnodevaluePP("DrawingNumber", l_newfileAttachmentleaves, "1")
            addnodevaluePP("RevisionNumber", l_newfileAttachmentleaves, "a")
            addnodevaluePP("SheetNumber", l_newfileAttachmentleaves, "1")
            addnodevaluePP("AssociatedApplication", l_newfileAttachmentleaves, v_Applicationtype)
        Catch ex As Exception
            ResolutionError.detailedError(ex.Message, "Populating Wrapper file attachment leaves", False)
        End Try
    End Sub
    ''' <summary>
    ''' Same cloning as addfileAttachmentLeavesPP, but child names are matched case-sensitively
    ''' through XPath, and drawing, sheet and revision come from the caller. Those three are
    ''' declared in the order drawing, sheet, revision, which callers must follow.
    ''' </summary>
    Public Sub addfileAttachmentLeaves(ByVal v_objXMLdocument As Xml.XmlDocument, ByVal v_strCheckFileName As String, ByVal v_filedescription As String, ByVal v_CABFileName As String, ByVal v_Applicationtype As String, ByVal v_DrawingNumber As String, ByVal v_SheetNumber As String, ByVal v_RevisionNumber As String)
        Try
            Dim l_nodeFileAttachments, l_nodeFileAttachmentleaves, l_newfileAttachmentleaves As Xml.XmlNode
            l_nodeFileAttachments = v_objXMLdocument.GetElementsByTagName("FileAttachments").Item(0)
            l_nodeFileAttachmentleaves = v_objXMLdocument.GetElementsByTagName("FileAttachment").Item(0)
            l_newfileAttachmentleaves = l_nodeFileAttachmentleaves.CloneNode(True)
            l_nodeFileAttachments.AppendChild(l_newfileAttachmentleaves)
            addnodevalue("FileName", l_newfileAttachmentleaves, System.IO.Path.GetFileName(v_strCheckFileName))
            addnodevalue("Description", l_newfileAttachmentleaves, v_filedescription)
            addnodevalue("CABFilename", l_newfileAttachmentleaves, System.IO.Path.GetFileName(v_CABFileName))
            addnodevalue("DrawingNumber", l_newfileAttachmentleaves, v_DrawingNumber)
            addnodevalue("RevisionNumber", l_newfileAttachmentleaves, v_RevisionNumber)
            addnodevalue("SheetNumber", l_newfileAttachmentleaves, v_SheetNumber)
            addnodevalue("AssociatedApplication", l_newfileAttachmentleaves, v_Applicationtype)
        Catch ex As Exception
            ResolutionError.detailedError(ex.Message, "Populating Wrapper file attachment leaves", False)
        End Try
    End Sub

    ''' <summary>
    ''' Pads the serial with leading zeros to eight characters after the prefix: "123" gives
    ''' "DC-00000123". A serial longer than eight characters is not cut, so "123456789" gives
    ''' "DC-123456789".
    ''' </summary>
    Private Function formatRefNo(ByVal v_serialnumber As String) As String
        'EPC Ref No format is DC-00000001
        Return "DC-" + v_serialnumber.PadLeft(8, "0"c)
    End Function

    ''' <summary>
    ''' Writes fixed wrapper values under ProposalXML, then writes the serial, formatted serial and
    ''' form name under DSPlanningPortalProposal1_1. Finally it applies the wrapper-question
    ''' mappings of application form r_appformid, using values from r_objDataReader's current row.
    ''' Any exception stops the remaining steps, and the error is logged.
    ''' </summary>
    Public Sub populateWrapperFields(ByRef XMLDoc As Xml.XmlDocument, ByRef XMLFileName As String, ByRef r_objDataReader As OleDb.OleDbDataReader, ByRef r_strUID As String, ByRef r_nameofform As String, ByRef r_appformid As String)
        Dim l_strformattedRef As String
        Dim l_objReader As OleDbDataReader
        Try
            addDetailsdirect(XMLDoc, XMLFileName, "FileName", "ProposalXML")
            addDetailsdirect(XMLDoc, "FullPlanningProposal.CAB", "CABFilename", "ProposalXML")

            addDetailsdirect(XMLDoc, "1", "DrawingNumber", "ProposalXML")
            addDetailsdirect(XMLDoc, "a", "RevisionNumber", "ProposalXML")
            addDetailsdirect(XMLDoc, "1", "SheetNumber", "ProposalXML")
            addDetailsdirect(XMLDoc, "Capture Proposal Complete XML", "Description", "ProposalXML")
            ' The reader value is converted to String implicitly. A null SerialNumber makes that
            ' conversion throw, which lands in the Catch and skips everything after it.
            addDetailsdirect(XMLDoc, r_objDataReader("SerialNumber"), "RefNum", "DSPlanningPortalProposal1_1")
            l_strformattedRef = formatRefNo(r_objDataReader("SerialNumber"))
            addDetailsdirect(XMLDoc, l_strformattedRef, "FormattedRefNum", "DSPlanningPortalProposal1_1")
            addDetailsdirect(XMLDoc, r_nameofform, "ContactsFrom", "DSPlanningPortalProposal1_1")
            ' The one-parent overload ignores case and writes every Description element directly
            ' under that parent.
            addDetailsdirect(XMLDoc, r_nameofform, "Description", "DSPlanningPortalProposal1_1")
            'otherwise need to loop through wrapper questions.
            l_objReader = GetWrapperQuestions(CInt(r_appformid))
            ' A non-numeric r_appformid makes CInt on the line above throw. A failed query returns
            ' Nothing, so Read throws here. Both cases end in the Catch below.
            While l_objReader.Read
                addDetailsPlanning(XMLDoc, l_objReader("ScanImageFieldName"), r_objDataReader, l_objReader("XMLelementName"), l_objReader("XMLParentage"))
            End While
        Catch ex As Exception
            ResolutionError.detailedError(ex.Message, "Populating Wrapper Fields", False)
        Finally
            ' The reader was opened with CloseConnection, so closing it also closes the metadata
            ' connection opened inside GetWrapperQuestions.
            If l_objReader IsNot Nothing Then l_objReader.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Returns the column value converted to String. v_DefaultValue is returned when the value is
    ''' DBNull or when the lookup throws, for example for a column name the reader does not have.
    ''' </summary>
    Public Function GetField(ByVal v_objdatareader As OleDb.OleDbDataReader, ByVal v_field As String, ByVal v_DefaultValue As String) As String
        Try
            If IsDBNull(v_objdatareader(v_field)) Then
                Return v_DefaultValue
            Else
                Return v_objdatareader(v_field)
            End If
        Catch
            Return v_DefaultValue
        End Try
    End Function

    ''' <summary>
    ''' Returns the named column as text, or "" when it is DBNull or cannot be read. Errors reading
    ''' that column are swallowed by the inner Try without being logged.
    ''' </summary>
    Public Function GetFileDescription(ByVal v_objdatareader As OleDb.OleDbDataReader, Optional ByVal v_fieldname As String = "description") As String
        Try
            Dim l_value As String = ""
            ' Read before the description column, so a reader with no templateID column ends in
            ' the outer Catch, where the error is logged and "" is returned.
            Dim l_templateID As String = v_objdatareader("templateID")
            Try
                If IsDBNull(v_objdatareader(v_fieldname)) Then
                    l_value = ""
                Else
                    l_value = v_objdatareader(v_fieldname)
                End If
            Catch
            End Try
            Return l_value
        Catch ex As Exception
            ResolutionError.detailedError(ex.Message, "Getting File attachment description", False)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Column names can't be bound as parameters, so r_fieldname becomes part of the SQL text and
    ''' must name a column of applicationforms. Only the first row is read. An empty result, a
    ''' DBNull value or more than one form for the template makes a step throw, and the function
    ''' then returns "" after logging.
    ''' </summary>
    Public Function GetApplicationFormInfo(ByRef r_templateID As String, ByRef r_fieldname As String) As String
        Dim l_strValue, l_strSQL As String
        Dim l_dbconn As OleDbConnection
        Dim l_objCommand As OleDbCommand
        Dim l_objDataReader As OleDbDataReader

        Try
            l_dbconn = MakeMetaDataConnection()
            l_strSQL = "select " & r_fieldname & " from applicationforms where id_appform = (select id_appform from appformpages where templateid=?)"
            l_objCommand = New OleDbCommand(l_strSQL, l_dbconn)
            l_objCommand.CommandType = CommandType.Text
            l_objCommand.Parameters.AddWithValue("@templateid", r_templateID)
            l_objDataReader = l_objCommand.ExecuteReader
            l_objDataReader.Read()
            l_strValue = l_objDataReader(0)

            l_dbconn.Close()
            Return l_strValue
        Catch ex As Exception
            If l_dbconn IsNot Nothing Then l_dbconn.Close()
            ResolutionError.detailedError(ex.Message, "Getting application form information", False)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Finds the template ID of page '1' of the same application form that r_templateID belongs to.
    ''' pagenumber is compared as text. With no such row it returns the fixed value "10001"; on
    ''' error it returns Nothing.
    ''' </summary>
    Public Function GetmasterTemplateID(ByRef r_templateID As Integer) As String
        Dim l_dbconn As OleDbConnection
        Try
            l_dbconn = MakeMetaDataConnection()
            Dim l_objCommand As OleDbCommand
            Dim l_objDataReader As OleDbDataReader

            Dim l_strSQL As String = "select templateid from appformpages where id_appform = (select id_appform from appformpages where templateid=?) and pagenumber='1'"
            l_objCommand = New OleDbCommand(l_strSQL, l_dbconn)
            l_objCommand.CommandType = CommandType.Text
            l_objCommand.Parameters.AddWithValue("@templateid", CStr(r_templateID))
            l_objDataReader = l_objCommand.ExecuteReader
            l_objDataReader.Read()
            ' Read has already been called, and HasRows still reports whether the query produced
            ' any row, so the branch works even after that Read.
            If l_objDataReader.HasRows Then
                Return l_objDataReader(0)
            Else
                Return "10001"
            End If
        Catch ex As Exception
            ResolutionError.detailedError(ex.Message, "Getting master Template ID", False)
            Return Nothing
        Finally
            ' Closing the connection also closes its reader.
            If l_dbconn IsNot Nothing Then l_dbconn.Close()
        End Try
    End Function

    ''' <summary>
    ''' For each template ID in the setting, takes archive records with consolidated = 0. For each,
    ''' it copies non-null FLD, NUM, MEM and YN values from every record with the same serial number
    ''' but a different template. When several records supply the same field, the one read last
    ''' wins. Any exception ends the whole run.
    ''' </summary>
    Public Sub consolidate(ByVal m_strconnection As String)
        ' Split with a two-character delimiter cuts on the whole "||" sequence, so "1001||1002"
        ' gives "1001" and "1002".
        Dim m_strTemplateidarray() As String = Split(System.Configuration.ConfigurationManager.AppSettings("Capture.templateIDs"), "||")
        Dim l_intTemplateLoop As Integer
        Dim v_singletemplateID, m_strArchiveSQL As String
        Dim m_objArchiveRS As OleDbDataReader
        Dim m_objTargetRS As OleDbDataReader
        Dim m_intFieldIndex As Integer
        Dim m_objtargetReadingRS As OleDbDataReader
        Dim m_blnupdateField As Boolean
        Dim m_strfieldname As String
        Dim m_objUpdateConnection As OleDbConnection

        Try
            ' The readers hold their own connections, so the updates run on one of their own.
            m_objUpdateConnection = MakeArchiveDataConnection(m_strconnection)
            For l_intTemplateLoop = 0 To m_strTemplateidarray.Length - 1
                v_singletemplateID = m_strTemplateidarray(l_intTemplateLoop)
                'For each form read in the unconsolidated Records.
                m_strArchiveSQL = "select serialnumber,recordid from archive where consolidated = 0 and templateid = '" & v_singletemplateID.Replace("'", "''") & "'"
                m_objArchiveRS = getArchiveDataSet(m_strArchiveSQL, m_strconnection)
                'Read a record in the tasks table
                While m_objArchiveRS.Read
                    ' Excluding the current template leaves out the record itself, and also any
                    ' other record of the same template.
                    m_strArchiveSQL = "select * from archive where serialnumber = '" & m_objArchiveRS("serialnumber").ToString.Replace("'", "''") & "' and templateid <> '" & v_singletemplateID.Replace("'", "''") & "'"
                    m_objTargetRS = getArchiveDataSet(m_strArchiveSQL, m_strconnection)
                    'Open the target database for all other records.
                    While m_objTargetRS.Read
                        'compare the 'to be consolidated serial numbers' with all other records (except the same record!)
                        m_strArchiveSQL = "select * from archive where recordid = " & m_objTargetRS("recordid")
                        ' Rereads the full row by recordid to get every column, and assumes the ID
                        ' gives exactly one row. The result of Read is not checked.
                        m_objtargetReadingRS = getArchiveDataSet(m_strArchiveSQL, m_strconnection)
                        m_objtargetReadingRS.Read()

                        'compare all the fields matching on a field per field basis
                        For m_intFieldIndex = 0 To m_objtargetReadingRS.FieldCount - 1 ' Loop through all other record fields
                            m_strfieldname = m_objtargetReadingRS.GetName(m_intFieldIndex)
                            If checkfieldname(m_strfieldname) Then
                                If Not IsDBNull(m_objtargetReadingRS(m_intFieldIndex)) Then  'skip NULL fields
                                    m_blnupdateField = True
                                    ' A NUM field holding 0 is not copied, so a zero never
                                    ' replaces the value already held by the record being
                                    ' consolidated.
                                    If UCase(Left(m_strfieldname, 3)) = "NUM" AndAlso m_objtargetReadingRS(m_intFieldIndex) = 0 Then
                                        m_blnupdateField = False
                                    End If
                                    If m_blnupdateField = True Then
                                        ' The column name comes from the reader's own field list
                                        ' and has passed checkfieldname, so it names a real
                                        ' archive column.
                                        m_strArchiveSQL = "update archive set " & m_strfieldname & " = ? where recordid = ?"
                                        Dim l_objUpdateCommand As New OleDbCommand(m_strArchiveSQL, m_objUpdateConnection)
                                        ' Parameters bind by position: the value fills the first
                                        ' ?, and the unconsolidated record's ID fills the second.
                                        l_objUpdateCommand.Parameters.AddWithValue("?", m_objtargetReadingRS(m_intFieldIndex))
                                        l_objUpdateCommand.Parameters.AddWithValue("?", m_objArchiveRS("recordid"))
                                        l_objUpdateCommand.ExecuteNonQuery()
                                    End If
                                End If
                            End If
                        Next
                        ' Each reader from getArchiveDataSet owns its connection, so closing it
                        ' here also releases that connection.
                        m_objtargetReadingRS.Close()
                    End While
                    m_objTargetRS.Close()
                End While
                m_objArchiveRS.Close()
            Next
        Catch ex As Exception
            ResolutionError.detailedError(ex.Message, "consolidating fields", False)
        Finally
            If m_objUpdateConnection IsNot Nothing Then m_objUpdateConnection.Close()
        End Try
    End Sub

    ''' <summary>
    ''' DBNull gives False, and a Double gives False only when it is zero. Any other type reaches
    ''' End Select with no Return, so the function returns False, the default for Boolean.
    ''' </summary>
    Private Function checkfieldvalue(ByRef r_type As Type, ByRef r_value As String) As Boolean
        Select Case UCase(r_type.FullName)
            Case "SYSTEM.DBNULL"
                Return False
            Case "SYSTEM.DOUBLE"
                If CDbl(r_value) = 0 Then
                    Return False
                Else
                    Return True
                End If
            Case Else
        End Select
    End Function
    ''' <summary>
    ''' Ignores case: "fld12", "Num3", "mem01" and "YN_ok" pass, while "recordid" fails. Left
    ''' returns the whole string when it is shorter than the count, so a name of just "YN" passes.
    ''' The Catch path has no Return and gives False.
    ''' </summary>
    Private Function checkfieldname(ByRef r_fldname As String) As Boolean
        Dim l_strPrefix2, l_strPrefix3 As String
        Try
            l_strPrefix3 = UCase(Left(r_fldname, 3))
            l_strPrefix2 = UCase(Left(r_fldname, 2))
            If l_strPrefix3 = "FLD" Or l_strPrefix3 = "NUM" Or l_strPrefix3 = "MEM" Or l_strPrefix2 = "YN" Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            ResolutionError.detailedError(ex.Message(), "Performing field name check", False)
        End Try
    End Function

    ''' <summary>
    ''' Runs the SQL on the caller's open connection. CommandBehavior.CloseConnection ties the
    ''' connection's life to the returned reader. On failure it logs and returns Nothing, so callers
    ''' that call Read straight away then throw.
    ''' </summary>
    Private Function getMetaDataSet(ByRef r_strsql As String, ByRef r_dbconn As OleDbConnection, Optional ByVal v_behaviour As CommandBehavior = CommandBehavior.Default) As OleDbDataReader
        'This function is used to return a specific dataset for review.
    
        Try
            Dim l_objCommand As OleDbCommand = New OleDbCommand(r_strsql, r_dbconn)
            l_objCommand.CommandType = CommandType.Text
            Return l_objCommand.ExecuteReader(v_behaviour)
        Catch ex As Exception
            ResolutionError.detailedError(ex.Message, "Carrying out SQL action against metadata", False)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a new connection on every call; closing the returned reader closes it. If the connection
    ''' fails, the command throws, the error is logged and Nothing is returned.
    ''' </summary>
    Private Function getArchiveDataSet(ByRef r_strsql As String, ByRef r_connstring As String) As OleDbDataReader
        'This function is used to return a specific dataset for review against a given connection string.
        Try
            Dim l_dbconn As OleDbConnection = MakeArchiveDataConnection(r_connstring)
            Dim l_objCommand As OleDbCommand = New OleDbCommand(r_strsql, l_dbconn)
            l_objCommand.CommandType = CommandType.Text
            Return l_objCommand.ExecuteReader(CommandBehavior.CloseConnection)
        Catch ex As Exception
            ResolutionError.detailedError(ex.Message, "Carrying out SQL action against archive database", False)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Wrapper mappings take element name and parentage from XMLdocFields via ID_XMLDocField,
    ''' whereas PopulateGenericItems reads them from Fields. v_appformID is an Integer, so it enters
    ''' the SQL as plain digits. The metadata connection stays open for the reader's lifetime and
    ''' closes with it.
    ''' </summary>
    Private Function GetWrapperQuestions(ByVal v_appformID As Integer) As OleDbDataReader
        Try
            'This module carries out the necessary SQL for a given template.
            'For each application type, we'll loop through the xmlDocsFields table, applying the specific values
            Dim l_dbconn As OleDbConnection = MakeMetaDataConnection()
            Dim l_strSQL As String = "SELECT Fields.ScanImageFieldName, AppFormPages.ID_AppForm, Fields.QuestionText, XMLdocFields.XMLElementName, XMLdocFields.XMLParentage  FROM (AppFormPages INNER JOIN Fields ON AppFormPages.ID_AppFormPage = Fields.ID_AppFormPage) INNER JOIN XMLdocFields ON Fields.ID_XMLDocField = XMLdocFields.ID_XMLDocField WHERE (((AppFormPages.ID_AppForm)=" & v_appformID & "));"
            Return getMetaDataSet(l_strSQL, l_dbconn, CommandBehavior.CloseConnection)
        Catch ex As Exception
            ResolutionError.detailedError(ex.Message(), "Getting Wrapper Questions", False)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a new connection on each call, and the caller owns it and must close it. On failure it
    ''' logs the error, stack trace and connection string and returns Nothing. Any command built on
    ''' that Nothing then fails when executed.
    ''' </summary>
    Public Function MakeMetaDataConnection() As OleDbConnection
        Try
            Dim l_objConnection As OleDbConnection = New OleDbConnection(m_strMetaDataConnString)
            l_objConnection.Open()
            Return l_objConnection
        Catch ex As Exception
            ResolutionError.detailedError(ex.Message & ex.StackTrace, "Error Connecting to MetaData Database (no connection string specified - general " & m_strMetaDataConnString & ")", False)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a new archive connection from the given string for the caller to close. On failure it
    ''' logs and returns Nothing.
    ''' </summary>
    Private Function MakeArchiveDataConnection(ByRef r_connstring As String) As OleDbConnection
        'This function is used to return a connection to the archive database.
        Dim l_objConnection As OleDbConnection
        Try
            l_objConnection = New OleDbConnection(r_connstring)
            l_objConnection.Open()
            Return l_objConnection
        Catch ex As Exception
            ResolutionError.detailedError(ex.Message, "Error Connecting to MetaData Database (with " & r_connstring & " connection string ", False)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the scan-image field mapped to the given element and parentage for template
    ''' v_idappform. The template ID is compared as quoted text. If no mapping exists it returns
    ''' "description", the default column GetFileDescription reads, and on any error it returns
    ''' "fld1". The caller's connection is used as is and left open.
    ''' </summary>
    Public Function GetFldnameGivenXMLInfo(ByVal v_XMLelementName As String, ByVal v_XMLParentage As String, ByVal v_idappform As Integer, ByRef r_dbconn As OleDb.OleDbConnection) As String
        Dim m_objrs As OleDbDataReader
        Dim l_strfldname, l_strSQL As String
        Try
            Try
                ' Single quotes in the element name and parentage are doubled so they stay inside
                ' their SQL string literals.
                l_strSQL = "select scanimagefieldname from fields " & _
                           " inner join appformpages on appformpages.id_appformpage = fields.id_appformpage " & _
                           " where templateid = '" & v_idappform & "' and " & _
                           " xmlelementname = '" & Replace(v_XMLelementName, "'", "''") & "' and xmlparentage = '" & Replace(v_XMLParentage, "'", "''") & "'"
                m_objrs = getMetaDataSet(l_strSQL, r_dbconn)
                m_objrs.Read()
                ' HasRows reflects the whole result, so only the first matching mapping is used
                ' even when several rows exist.
                If m_objrs.HasRows Then
                    l_strfldname = m_objrs(0)
                    m_objrs.Close()
                    Return l_strfldname
                Else
                    m_objrs.Close()
                    Return "description"
                End If
            Catch ex As Exception
                Return "fld1"
            End Try
        Finally
        End Try
    End Function

End Class
End Namespace
