' Fills an XML proposal document from OLE DB data. Values come from the current row of a caller's
' archive data reader, and the Jet metadata database maps each scanned field to an XML element
' name and a pipe-separated ancestor path. The addDetails methods write text into elements found
' by name and ancestry, and PopulateGenericItems and populateWrapperFields drive them from
' metadata queries. The attachment methods add a copy of the first FileAttachment element for an
' image file and fill its children, and consolidate copies non-null field values between archive
' rows that share a serial number. Most methods catch their own errors and return False, an empty
' string or a fallback value, so callers learn of a failure only from the result.
Imports System.Data.OleDb
Imports System.Xml
Imports System.Console
Imports System.IO
Namespace GUI
''' <summary>
''' The metadata connection string is an instance field, so metadata lookups need an instance.
''' Shared methods such as PopulateFileAttachmentLeaves create a Common whenever they must call an
''' instance method.
''' </summary>
Public Class Common
    Inherits SMTPEMail

    Dim errorMessage As String
    ''' <summary>
    ''' Built when an instance is created, with the Jet OLE DB provider and the Data Source taken
    ''' from the Capture.MetaDataBase.Location app setting. If that setting is missing, the Data
    ''' Source is empty and the problem only shows when MakeMetaDataConnection tries to open it.
    ''' </summary>
    Private m_strMetaDataConnString As String = "Provider=Microsoft.Jet.OLEDB.4.0; Ole DB Services=-4;Data Source=" + Configuration.ConfigurationSettings.AppSettings("Capture.MetaDataBase.Location")


    ''' <summary>
    ''' Writes the serial number into every RefNum element whose direct parent is Proposal,
    ''' comparing the parent name case-insensitively. It also writes the formatted form into
    ''' FormattedRefNum under the same parent; for serial 1234 that is DC-00001234.
    ''' </summary>
    Public Sub PopulateNonTemplateInformation(ByRef m_objResolutionXMLDoc As XmlDocument, ByVal v_serialnumber As String)

        'need to populate the metadata document with non-template information
        'form information - serial number(refnum), referencenumber(historicserialnumber)

        'RefNum
        addDetailsdirect(m_objResolutionXMLDoc, v_serialnumber, "RefNum", "Proposal")

        'Formatted RefNum
        addDetailsdirect(m_objResolutionXMLDoc, formatRefNo(v_serialnumber), "FormattedRefNum", "Proposal")


    End Sub

    ''' <summary>
    ''' r_objDataReader must already be positioned on a row. Its templateid column selects the
    ''' metadata fields, and addDetailsPlanning reads each field's value from that same row. Returns
    ''' False only when the metadata connection or query fails; an error in a single field is
    ''' handled inside addDetailsPlanning and does not stop the loop.
    ''' </summary>
    Public Function PopulateGenericItems(ByRef m_objResolutionXMLDoc As XmlDocument, ByRef r_objDataReader As OleDbDataReader) As Boolean

        Dim objMetaDataConn As OleDbConnection
        Try
            ' MakeMetaDataConnection returns Nothing when it cannot open. The command below then
            ' has no connection, ExecuteReader throws, and the Catch returns False.
            objMetaDataConn = MakeMetaDataConnection()
            Dim m_strSQLQuery As String
            Dim objMetaDataCommand As OleDbCommand
            Dim objMetaDataReader As OleDbDataReader
            Dim v_can_add As Boolean

            m_strSQLQuery = "SELECT Fields.*, AppFormPages.TemplateID " & _
                " FROM AppFormPages INNER JOIN Fields ON AppFormPages.ID_AppFormPage = Fields.ID_AppFormPage" & _
                " WHERE (((AppFormPages.TemplateID)=?));"

            objMetaDataCommand = New OleDbCommand(m_strSQLQuery, objMetaDataConn)
            objMetaDataCommand.CommandType = CommandType.Text
            ' OLE DB binds ? markers by position, so the name given here is ignored and only the
            ' order of AddWithValue calls matters.
            objMetaDataCommand.Parameters.AddWithValue("?", r_objDataReader.Item("templateid").ToString)
            objMetaDataReader = objMetaDataCommand.ExecuteReader

            While objMetaDataReader.Read

                'only add the fields if their XML as well as the imagefield name are present 
                v_can_add = True

                'if there is no imagefield name then skip
                If IsDBNull(objMetaDataReader.Item("scanimagefieldname")) Then

                    v_can_add = False
                End If
                'if there is no xml element name then skip
                If IsDBNull(objMetaDataReader.Item("XMLelementName")) Then
                    v_can_add = False

                ElseIf Len(objMetaDataReader.Item("XMLelementName")) = 0 Then
                    v_can_add = False
                End If

                'if there is no parentage then skip
                If IsDBNull(objMetaDataReader.Item("xmlparentage")) Then
                    v_can_add = False

                ElseIf Len(objMetaDataReader.Item("xmlparentage")) = 0 Then
                    v_can_add = False

                End If

                ' A row needs all three columns filled. For example, a row with scanimagefieldname
                ' fld7, XMLelementName Surname and an empty xmlparentage is skipped, because an
                ' empty parentage would let addDetailsPlanning match the first Surname element
                ' anywhere in the document.
                If v_can_add = True Then

                    'now using addDetailsPlanning because all xml element 'Parentage' are concatenated with name and grandparent
                    addDetailsPlanning(m_objResolutionXMLDoc, objMetaDataReader.Item("scanimagefieldname"), r_objDataReader, objMetaDataReader.Item("XMLelementName"), objMetaDataReader.Item("xmlparentage"))
                End If
            End While

            objMetaDataReader.Close()
            objMetaDataConn.Close()
            Return True
        Catch ex As Exception
            Tracer.Trace("Error in PopulateGenericItems" & ex.Message, True)
            If Not objMetaDataConn Is Nothing Then objMetaDataConn.Close()
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Copies column v_field from r_objDataReader's current row into the first element named
    ''' v_XMLElementname whose ancestors match v_parentage. The parentage is split on |, read
    ''' nearest ancestor first, and empty pieces are ignored. Example: AddressInfo|PreviousAddress|
    ''' gives AddressInfo, PreviousAddress and an empty piece, so the parent must be AddressInfo and
    ''' the grandparent PreviousAddress; higher ancestors are not checked. Returns True even when no
    ''' element matches, and False only after an exception.
    ''' </summary>
    Public Shared Function addDetailsPlanning(ByRef r_objResolutionXMLDoc As XmlDocument, _
                         ByVal v_field As String, _
                         ByRef r_objDataReader As OleDb.OleDbDataReader, _
                         ByVal v_XMLElementname As String, _
                         ByVal v_parentage As String) As Boolean


        Dim ancestorNames As String(), inner, outer As Integer
        Dim match As Boolean
        Dim nodeNeeded As XmlNode
        Dim m_objNodeInnerList As XmlNodeList
        Dim ancestor As XmlNode

        Try

            ancestorNames = v_parentage.Split("|")

            ' GetElementsByTagName searches the whole document in document order, so when several
            ' candidates pass, the earliest one wins.
            m_objNodeInnerList = r_objResolutionXMLDoc.GetElementsByTagName(v_XMLElementname)

            ' match starts True, so when no element has this name nodeNeeded stays Nothing. The
            ' write below then throws into the Catch, which returns False.
            match = True
            For outer = 0 To m_objNodeInnerList.Count - 1
                nodeNeeded = m_objNodeInnerList.Item(outer)

                ' Reset for each candidate. If the last candidate fails, match ends False and
                ' nothing is written.
                match = True
                ancestor = nodeNeeded.ParentNode
                ' If the parentage has more named pieces than the element has element ancestors,
                ' the extra pieces are compared against the document node and the candidate fails.
                For inner = 0 To ancestorNames.Length - 1

                    If ancestorNames(inner) <> "" Then


                        ' Ancestor names compare case-insensitively. After a mismatch, ancestor stops
                        ' moving up, so the later pieces are compared against the same node and
                        ' match stays False.
                        If UCase(ancestor.Name) = UCase(ancestorNames(inner)) Then
                            ancestor = ancestor.ParentNode
                        Else
                            match = False
                        End If
                    End If
                Next

                If match = True Then
                    Exit For
                End If
            Next

            If match = True Then
                ' Looking up v_field throws when the row has no such column, and the trace then
                ' reports the field and XML names. ToString turns DBNull into an empty string, so
                ' a null column clears the element's text.
                nodeNeeded.InnerText = r_objDataReader.Item(v_field).ToString()
            End If

            Return True

        Catch ex As Exception

            Tracer.Trace("Adding " & v_field & ". Field name (" & v_field & ") does not match XML field (" & v_XMLElementname & " - " & v_parentage & ")" & ex.Message, True)

            Return False
        End Try

    End Function


    ''' <summary>
    ''' Writes v_valuetoInsert into every element named r_elementname whose parent, grandparent,
    ''' great-grandparent and great-great-grandparent names equal the four given names exactly, case
    ''' included. AndAlso stops at the first mismatch, so deeper ancestors are read only for
    ''' elements that have matched so far.
    ''' </summary>
    Public Shared Sub addDetailsdirect(ByRef r_objResolutionXMLDoc As XmlDocument, _
                    ByVal v_valuetoInsert As String, _
                    ByRef r_elementname As String, _
                    ByRef r_parentName As String, _
                    ByRef r_grandParentName As String, _
                    ByRef r_GreatGrandParentName As String, _
                    ByRef r_GreatGreatGrandParentName As String)


        Dim m_objNode As XmlNode
        Dim m_objNodeList As XmlNodeList
        Dim m_intIndex As Integer


        Try
            m_objNodeList = r_objResolutionXMLDoc.GetElementsByTagName(r_elementname)

            ' Every matching element is written, not only the first one as in addDetailsPlanning.
            ' An exception partway through is traced and ends the loop, and the writes already
            ' made stay.
            For m_intIndex = 0 To m_objNodeList.Count - 1

                If m_objNodeList.Item(m_intIndex).ParentNode.Name = r_parentName _
                AndAlso m_objNodeList.Item(m_intIndex).ParentNode.ParentNode.Name = r_grandParentName _
                AndAlso m_objNodeList.Item(m_intIndex).ParentNode.ParentNode.ParentNode.Name = r_GreatGrandParentName _
                AndAlso m_objNodeList.Item(m_intIndex).ParentNode.ParentNode.ParentNode.ParentNode.Name = r_GreatGreatGrandParentName _
                Then
                    m_objNode = m_objNodeList.Item(m_intIndex)
                    m_objNode.InnerText = v_valuetoInsert.ToString
                End If
            Next

        Catch ex As Exception
            Tracer.Trace(ex.Message, True, "Trying to add database value: " & v_valuetoInsert & " to XML field: " & r_elementname)
        End Try

    End Sub

    ''' <summary>
    ''' Same search as the five-name overload with one level fewer: the parent, grandparent and
    ''' great-grandparent must equal the given names exactly.
    ''' </summary>
    Public Shared Sub addDetailsdirect(ByRef r_objResolutionXMLDoc As XmlDocument, _
                    ByVal v_valuetoInsert As String, _
                    ByRef r_elementname As String, _
                    ByRef r_parentName As String, _
                    ByRef r_grandParentName As String, _
                    ByRef r_GreatGrandParentName As String)


        Dim m_objNode As XmlNode
        Dim m_objNodeList As XmlNodeList
        Dim m_intIndex As Integer


        Try
            m_objNodeList = r_objResolutionXMLDoc.GetElementsByTagName(r_elementname)

            For m_intIndex = 0 To m_objNodeList.Count - 1

                If m_objNodeList.Item(m_intIndex).ParentNode.Name = r_parentName _
                AndAlso m_objNodeList.Item(m_intIndex).ParentNode.ParentNode.Name = r_grandParentName _
                AndAlso m_objNodeList.Item(m_intIndex).ParentNode.ParentNode.ParentNode.Name = r_GreatGrandParentName _
                Then
                    m_objNode = m_objNodeList.Item(m_intIndex)
                    m_objNode.InnerText = v_valuetoInsert.ToString
                End If
            Next

        Catch ex As Exception
            Tracer.Trace(ex.Message, True, "Trying to add database value: " & v_valuetoInsert & " to XML field: " & r_elementname)
        End Try

    End Sub

    ''' <summary>
    ''' Two-level form: the parent and grandparent names are compared exactly, case included, and
    ''' every matching element is written.
    ''' </summary>
    Public Shared Sub addDetailsdirect(ByRef r_objResolutionXMLDoc As XmlDocument, _
                    ByVal v_valuetoInsert As String, _
                    ByRef r_elementname As String, _
                    ByRef r_parentName As String, _
                    ByRef r_grandParentName As String)


        Dim m_objNode As XmlNode
        Dim m_objNodeList As XmlNodeList
        Dim m_intIndex As Integer


        Try
            m_objNodeList = r_objResolutionXMLDoc.GetElementsByTagName(r_elementname)

            For m_intIndex = 0 To m_objNodeList.Count - 1

                If m_objNodeList.Item(m_intIndex).ParentNode.Name = r_parentName _
                AndAlso m_objNodeList.Item(m_intIndex).ParentNode.ParentNode.Name = r_grandParentName _
                Then
                    m_objNode = m_objNodeList.Item(m_intIndex)
                    m_objNode.InnerText = v_valuetoInsert.ToString
                End If
            Next

        Catch ex As Exception
            Tracer.Trace(ex.Message, True, "Trying to add database value: " & v_valuetoInsert & " to XML field: " & r_elementname)
        End Try

    End Sub

    'Added to update XML with field values from database
    'the field's parent is passed in as well as the field's name
    Public Shared Sub addDetailsdirect(ByRef r_objResolutionXMLDoc As XmlDocument, _
                                       ByVal v_valuetoInsert As String, _
                                       ByRef r_elementname As String, _
                                       ByRef r_parentName As String)


        Dim m_objNode As XmlNode
        Dim m_objNodeList As XmlNodeList
        Dim m_intIndex As Integer

        Try
            m_objNodeList = r_objResolutionXMLDoc.GetElementsByTagName(r_elementname)

            For m_intIndex = 0 To m_objNodeList.Count - 1
                ' Only this overload compares case-insensitively, so proposalxml matches
                ' ProposalXML. No grandparent is checked, so each element of this name whose
                ' direct parent has that name is written, wherever it sits.
                If UCase(m_objNodeList.Item(m_intIndex).ParentNode.Name) = UCase(r_parentName) Then
                    m_objNode = m_objNodeList.Item(m_intIndex)
                    m_objNode.InnerText = v_valuetoInsert.ToString
                End If
            Next

        Catch ex As Exception
            Tracer.Trace(ex.Message, True, "Trying to add database value: " & v_valuetoInsert & " to XML field: " & r_elementname)
        End Try

    End Sub
    ''' <summary>
    ''' For the serial number on r_objDataReader's current row, visits each archive row. It stores
    ''' the full image path in that row's filename column and adds a FileAttachment element for it
    ''' to v_objXMLdocument. At the end it puts r_XMLFilename into the first FileName element of the
    ''' document. Errors are shown to the user in message boxes, and the result is then False.
    ''' </summary>
    Public Shared Function PopulateFileAttachmentLeaves(ByRef r_ConnString As String, _
                                                        ByRef r_objDataReader As OleDbDataReader, _
                                                        ByVal v_objXMLdocument As XmlDocument, _
                                                        ByRef r_XMLFilename As String, _
                                                        ByVal v_apptype As String) As Boolean




        Dim objConn As OleDbConnection = New OleDbConnection
        ' Updates use a second connection because objConn is held by the open reader below, and an
        ' OleDb connection runs no other command while a reader on it is open.
        Dim objConnectionForUpdates As OleDbConnection = New OleDbConnection
        Try
            'this function makes the file attachment leaves within the xml document
            'and selects the actual images from the archive and stores them in the archive database (path)

            objConn.ConnectionString = r_ConnString
            objConn.Open()

            objConnectionForUpdates.ConnectionString = r_ConnString

            Dim m_strSQLstmt, m_strFilename, m_strFileDescription, m_strCheckFileName As String
            Dim m_objCommand As OleDbCommand
            Dim m_objDatareader As OleDbDataReader

            m_strSQLstmt = "select * from archive where [serialnumber] = ?"

            m_objCommand = New OleDbCommand(m_strSQLstmt, objConn)
            m_objCommand.CommandType = CommandType.Text
            m_objCommand.Parameters.AddWithValue("?", r_objDataReader.Item("serialnumber").ToString)
            m_objDatareader = m_objCommand.ExecuteReader()



            Dim v_first As Boolean

            v_first = True

            While m_objDatareader.Read()

                ' Plain concatenation, so any path separator must already end the
                ' Capture.FileLocation setting or start imagereference. The full path goes into
                ' the database, and only the file name, passed through
                ' SAPApplication.CheckDocumentName, goes into the XML.
                m_strFilename = Configuration.ConfigurationSettings.AppSettings("Capture.FileLocation") & m_objDatareader.Item("imagereference")
                m_strFileDescription = m_objDatareader.Item("mem01").ToString
                'Return only the file name and extension
                'with No file paths in addition.
                m_strCheckFileName = SAPApplication.CheckDocumentName(Path.GetFileName(m_strFilename))

                ' v_first stays True through the loop, so each archive row is updated and gets its
                ' own attachment element.
                If v_first = True Then
                    ' The update connection is closed at the end of each pass, so it is reopened
                    ' here for the next row.
                    If objConnectionForUpdates.State <> ConnectionState.Open Then
                        objConnectionForUpdates.Open()
                    End If
                    m_strSQLstmt = "update archive set filename = ? " & _
                        "where recordid = ?"

                    'make behind the scenes copy by updating file name with CheckFileName
                    Dim m_objUpdateCommand As OleDbCommand

                    Dim m_objTrans As OleDbTransaction
                    ' Each row's update runs in its own ReadCommitted transaction, so it can be
                    ' undone when the recordid matches more than one row.
                    m_objTrans = objConnectionForUpdates.BeginTransaction(IsolationLevel.ReadCommitted)
                    m_objUpdateCommand = New OleDbCommand(m_strSQLstmt, objConnectionForUpdates, m_objTrans)
                    m_objUpdateCommand.CommandType = CommandType.Text
                    m_objUpdateCommand.Parameters.AddWithValue("?", m_strFilename)
                    m_objUpdateCommand.Parameters.AddWithValue("?", m_objDatareader.Item("recordid"))
                    Dim m_rowsAffected As Integer = m_objUpdateCommand.ExecuteNonQuery()

                    ' Commits when zero or one row changed. More than one means recordid did not
                    ' pick out a single row, so the change is rolled back and the user is told,
                    ' but the attachment element is still added below.
                    If m_rowsAffected > 1 Then
                        m_objTrans.Rollback()
                        MsgBox("too many records affected - cancelling process")
                    Else
                        m_objTrans.Commit()

                    End If

                    m_objUpdateCommand.Dispose()

                    objConnectionForUpdates.Close()

                    'Add FileAttachment
                    Dim m_comm As GUI.Common
                    ' addfileAttachmentLeavesPP is an instance method and this method is Shared,
                    ' so a new Common is created for each row.
                    m_comm = New GUI.Common
                    m_comm.addfileAttachmentLeavesPP(v_objXMLdocument, m_strCheckFileName, m_strFileDescription, m_objDatareader.Item("cabfilename").ToString, v_apptype)

                End If

            End While

            m_objDatareader.Close()

            'set xml leaves as per requirement

            Dim fileElement As XmlNode = v_objXMLdocument.GetElementsByTagName("FileName").Item(0)

            ' This is the first FileName in document order, which can be inside a FileAttachment
            ' element if one comes first. With no FileName element this line throws and the method
            ' returns False, even though the archive rows were already updated.
            fileElement.InnerText = r_XMLFilename

            objConn.Close()

            Return True

        Catch ex As Exception
            MsgBox(ex.Message)
            MsgBox(ex.Source)
            ' Closing the connections also closes the reader and rolls back an open transaction.
            objConn.Close()
            objConnectionForUpdates.Close()
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Fills the children of the first child of the first v_apptype element, using exact-case child
    ''' lookups through addnodevalue; no element is added. In this method v_apptype comes before
    ''' v_CabFileName in the parameter list, unlike in the addfileAttachmentLeaves methods. If no
    ''' v_apptype element exists, pNode is Nothing and the Catch traces the error.
    ''' </summary>
    Public Sub addapplicationformLeaves(ByVal v_objXMLdocument As XmlDocument, _
                                        ByVal v_strCheckFileName As String, _
                                        ByVal v_filedescription As String, _
                                        ByVal v_apptype As String, _
                                        ByVal v_CabFileName As String)

        Try

            Dim pNode As XmlNode = v_objXMLdocument.GetElementsByTagName(v_apptype).Item(0)
            Dim cNode As XmlNode = pNode.FirstChild

            'add(or modify) childnodes under FileAttachment (v_new)
            addnodevalue("FileName", cNode, Path.GetFileName(v_strCheckFileName))


            addnodevalue("Description", cNode, v_filedescription)

            'added so that proposal number can be seen in rep
            addnodevalue("CABFilename", cNode, Path.GetFileName(v_CabFileName))

            ' Drawing number 1, revision a and sheet 1 are fixed here, while
            ' addfileAttachmentLeaves takes them as arguments.
            addnodevalue("DrawingNumber", cNode, "1")
            addnodevalue("RevisionNumber", cNode, "a")
            addnodevalue("SheetNumber", cNode, "1")

            addnodevalue("AssociatedApplication", cNode, v_apptype)

        Catch ex As Exception
            Tracer.Trace(ex.Message, True, "Populating Wrapper file attachment leaves")

        End Try

    End Sub


    ''' <summary>
    ''' SelectNodes treats v_nodename as a relative XPath, so only direct children with exactly that
    ''' name match, and only the first one gets the value. When no child matches, Item(0) is
    ''' Nothing; the exception is swallowed and the caller goes on to its next child.
    ''' </summary>
    Private Sub addnodevalue(ByVal v_nodename As String, _
                             ByRef r_node As XmlNode, _
                             ByVal v_nodevalue As String)

        Try

            Dim nodelist As XmlNodeList = r_node.SelectNodes(v_nodename)
            nodelist.Item(0).InnerText = v_nodevalue

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Walks the direct children and sets the first one whose name matches case-insensitively, so
    ''' Filename and FILENAME both match FileName. If nothing matches, the document is left
    ''' unchanged.
    ''' </summary>
    Private Sub addnodevaluePP(ByVal v_nodename As String, _
                             ByRef r_node As XmlNode, _
                             ByVal v_nodevalue As String)

        Dim m_intcnt As Integer

        Try
            Dim nodelist As XmlNodeList = r_node.ChildNodes
            For m_intcnt = 0 To nodelist.Count - 1
                If UCase(nodelist.Item(m_intcnt).Name) = UCase(v_nodename) Then
                    nodelist.Item(m_intcnt).InnerText = v_nodevalue
                    Exit Sub
                End If
            Next
        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Removes the r_index-th element named v_nodename, counted from 0 in document order. RemoveAll
    ''' clears its children and attributes before it is detached. There is no Try here, so an index
    ''' past the end, where Item returns Nothing, raises a NullReferenceException to the caller.
    ''' </summary>
    Public Sub deletenode(ByVal v_objXMLdocument As XmlDocument, ByVal v_nodename As String, ByRef r_index As Integer)
        Dim pNode As XmlNode = v_objXMLdocument.GetElementsByTagName(v_nodename).Item(r_index)
        pNode.RemoveAll()
        pNode.ParentNode.RemoveChild(pNode)

    End Sub

    'fileattachment leaves - added for planning portal.
    Public Sub addfileAttachmentLeavesPP(ByVal v_objXMLdocument As XmlDocument, _
                                       ByVal v_strCheckFileName As String, _
                                       ByVal v_filedescription As String, _
                                       ByVal v_CABFileName As String, _
                                       ByVal v_Applicationtype As String)

        Try
            'make a new fileattachment node


            Dim pNode As XmlNode = v_objXMLdocument.GetElementsByTagName("FileAttachments").Item(0)
            ' The first FileAttachment in the document serves as the template. It is deep-cloned
            ' with its children and their current text, and the copy is appended as the last child
            ' of the first FileAttachments element. Copies go to the end, so later calls keep
            ' cloning this same element as long as it stays first in document order.
            Dim refNode As XmlNode = v_objXMLdocument.GetElementsByTagName("FileAttachment").Item(0)
            'append child
            Dim cNode As XmlNode = refNode.CloneNode(True)

            ' Any child that the calls below do not find keeps the template's text, because the
            ' clone carries it over.
            pNode.AppendChild(cNode)

            'add(or modify) childnodes under FileAttachment (v_new)
            addnodevaluePP("FileName", cNode, Path.GetFileName(v_strCheckFileName))

            addnodevaluePP("Description", cNode, v_filedescription)

            'added so that proposal number can be seen in rep
            addnodevaluePP("CABFilename", cNode, Path.GetFileName(v_CABFileName))

            ' Fixed values, as in addapplicationformLeaves. Child names here are matched
            ' case-insensitively through addnodevaluePP.
            addnodevaluePP("DrawingNumber", cNode, "1")
            addnodevaluePP("RevisionNumber", cNode, "a")
            addnodevaluePP("SheetNumber", cNode, "1")
            addnodevaluePP("AssociatedApplication", cNode, v_Applicationtype)

        Catch ex As Exception
            Tracer.Trace(ex.Message, True, "Populating Wrapper file attachment leaves")

        End Try

    End Sub

    ''' <summary>
    ''' Same cloning as addfileAttachmentLeavesPP, but the drawing, sheet and revision numbers come
    ''' from the caller, and children are found by exact-case XPath through addnodevalue. The
    ''' parameters list sheet before revision, so callers must pass them in that order.
    ''' </summary>
    Public Sub addfileAttachmentLeaves(ByVal v_objXMLdocument As XmlDocument, _
                                       ByVal v_strCheckFileName As String, _
                                       ByVal v_filedescription As String, _
                                       ByVal v_CABFileName As String, _
                                       ByVal v_Applicationtype As String, _
                                       ByVal v_DrawingNumber As String, _
                                       ByVal v_SheetNumber As String, _
                                       ByVal v_RevisionNumber As String)

        Try
            'make a new fileattachment node


            Dim pNode As XmlNode = v_objXMLdocument.GetElementsByTagName("FileAttachments").Item(0)
            Dim refNode As XmlNode = v_objXMLdocument.GetElementsByTagName("FileAttachment").Item(0)
            'append child
            Dim cNode As XmlNode = refNode.CloneNode(True)

            pNode.AppendChild(cNode)

            'add(or modify) childnodes under FileAttachment (v_new)
            addnodevalue("FileName", cNode, Path.GetFileName(v_strCheckFileName))

            addnodevalue("Description", cNode, v_filedescription)

            'added so that proposal number can be seen in rep
            addnodevalue("CABFilename", cNode, Path.GetFileName(v_CABFileName))
            addnodevalue("DrawingNumber", cNode, v_DrawingNumber)
            addnodevalue("RevisionNumber", cNode, v_RevisionNumber)
            addnodevalue("SheetNumber", cNode, v_SheetNumber)

            addnodevalue("AssociatedApplication", cNode, v_Applicationtype)

        Catch ex As Exception
            Tracer.Trace(ex.Message, True, "Populating Wrapper file attachment leaves")

        End Try

    End Sub
    Private Function formatRefNo(ByVal v_serialnumber As String) As String



        ' Pads the serial number with leading zeros to eight characters and prefixes DC-, so 1234
        ' gives DC-00001234. PadLeft never truncates, so 123456789 gives DC-123456789.
        Return "DC-" & v_serialnumber.PadLeft(8, "0"c)

    End Function

    ''' <summary>
    ''' Fills the wrapper's ProposalXML entry with fixed file details and the wrapper file name. It
    ''' then writes the reference numbers and form name under DSPlanningPortalProposal1_1, and
    ''' finally each question mapped for application form r_appformid. Any exception ends the method
    ''' with a trace, so later steps are skipped while earlier writes stay in XMLDoc.
    ''' </summary>
    Public Sub populateWrapperFields(ByRef XMLDoc As XmlDocument, ByRef XMLFileName As String, ByRef r_objDataReader As OleDbDataReader, ByRef r_strUID As String, ByRef r_nameofform As String, ByRef r_appformid As String)

        Dim m_strRefNumber As String
        Dim m_objMetaDataReader As OleDbDataReader
        Try
            'added so that the wrapper filename is inserted into the XML
            addDetailsdirect(XMLDoc, XMLFileName, "FileName", "ProposalXML")
            ' As with FileName above, only elements whose direct parent is ProposalXML are
            ' written, so FileAttachment children with the same names keep their values.
            addDetailsdirect(XMLDoc, "FullPlanningProposal.CAB", "CABFilename", "ProposalXML")
            addDetailsdirect(XMLDoc, "1", "DrawingNumber", "ProposalXML")
            addDetailsdirect(XMLDoc, "a", "RevisionNumber", "ProposalXML")
            addDetailsdirect(XMLDoc, "1", "SheetNumber", "ProposalXML")
            addDetailsdirect(XMLDoc, "Capture Proposal Complete XML", "Description", "ProposalXML")

            'RefNum
            addDetailsdirect(XMLDoc, r_objDataReader.Item("SerialNumber"), "RefNum", "DSPlanningPortalProposal1_1")


            ' SerialNumber arrives as an Object and is converted to String here and in the RefNum
            ' call above. A DBNull value fails that conversion, and the Catch then skips the
            ' remaining fields.
            m_strRefNumber = formatRefNo(r_objDataReader.Item("SerialNumber"))
            'FormattedRefNumber
            addDetailsdirect(XMLDoc, m_strRefNumber, "FormattedRefNum", "DSPlanningPortalProposal1_1")

            addDetailsdirect(XMLDoc, r_nameofform, "ContactsFrom", "DSPlanningPortalProposal1_1")
            'May need form name to be map to "Description".
            addDetailsdirect(XMLDoc, r_nameofform, "Description", "DSPlanningPortalProposal1_1")

            ' CInt throws for a non-numeric r_appformid. GetWrapperQuestions returns Nothing on
            ' failure, and Read on Nothing then throws into the Catch.
            m_objMetaDataReader = GetWrapperQuestions(CInt(r_appformid))

            While m_objMetaDataReader.Read()

                ' Unlike PopulateGenericItems, rows are not screened first. A DBNull in any of the
                ' three metadata columns fails the conversion to String at this call and ends the
                ' loop through the Catch. An empty XMLParentage matches the first element of that
                ' name anywhere.
                addDetailsPlanning(XMLDoc, m_objMetaDataReader.Item("ScanImageFieldName"), r_objDataReader, m_objMetaDataReader.Item("XMLelementName"), m_objMetaDataReader.Item("XMLParentage"))

            End While
            m_objMetaDataReader.Close()

        Catch ex As Exception
            Tracer.Trace(ex.Message, True, "Populating Wrapper Fields")

        End Try

    End Sub

    ''' <summary>
    ''' Returns the column as a string. It returns v_DefaultValue when the column is DBNull or when
    ''' the lookup fails, for example because the reader has no column named v_field.
    ''' </summary>
    Public Function GetField(ByVal v_objdatareader As OleDbDataReader, ByVal v_field As String, ByVal v_DefaultValue As String) As String

        Try

            If IsDBNull(v_objdatareader.Item(v_field)) = True Then

                GetField = v_DefaultValue

            Else
                GetField = v_objdatareader.Item(v_field)
            End If

        Catch
            GetField = v_DefaultValue

        End Try

    End Function

    ''' <summary>
    ''' Reads templateID first, so a reader without that column goes to the outer Catch, is traced
    ''' and yields an empty string. A missing or DBNull v_fieldname column yields an empty string
    ''' without a trace, because the inner Try swallows the error.
    ''' </summary>
    Public Function GetFileDescription(ByVal v_objdatareader As OleDbDataReader, Optional ByVal v_fieldname As String = "description") As String

        Try

            Dim m_strdescription As String = ""
            Dim m_templateID As String
            m_templateID = v_objdatareader.Item("templateID")

            Try
                If IsDBNull(v_objdatareader.Item(v_fieldname)) Then
                    m_strdescription = ""
                Else
                    m_strdescription = v_objdatareader.Item(v_fieldname)
                End If
            Catch
            End Try
            GetFileDescription = m_strdescription
        Catch ex As Exception
            Tracer.Trace(ex.Message, True, "Getting File attachment description")
            GetFileDescription = ""
        End Try

    End Function

    'has the specified field in the apllication form info table
    'the value to be returned
    'used to return any column of info for the given templateID.
    Public Function GetApplicationFormInfo(ByRef r_templateID As String, ByRef r_fieldname As String) As String
        Dim m_objMetaDataConn As OleDbConnection
        Dim m_objMetaDataReader As OleDbDataReader
        Dim m_objCommand As OleDbCommand
        Dim m_returnvalue As String
        Dim m_sqlstring As String
        Try
            m_objMetaDataConn = MakeMetaDataConnection()
            ' Column names cannot be passed as OLE DB parameters, so r_fieldname is placed into
            ' the select list as text while the template ID is bound. The subquery finds the form
            ' that owns the page with that template ID.
            m_sqlstring = "select " & r_fieldname & " from applicationforms where id_appform = (select id_appform from appformpages where templateid=?)"
            m_objCommand = New OleDbCommand(m_sqlstring, m_objMetaDataConn)
            m_objCommand.CommandType = CommandType.Text
            m_objCommand.Parameters.AddWithValue("?", If(r_templateID, ""))
            m_objMetaDataReader = m_objCommand.ExecuteReader()
            ' Only the first column of the first row is returned. With no row, Item(0) throws and
            ' the method returns an empty string, and a DBNull value fails the conversion to
            ' String and ends the same way.
            m_objMetaDataReader.Read()
            m_returnvalue = m_objMetaDataReader.Item(0)
            m_objMetaDataConn.Close()
            Return m_returnvalue
        Catch ex As Exception
            Tracer.Trace("Getting application form information. " & ex.Message, True)
            If Not m_objMetaDataConn Is Nothing Then m_objMetaDataConn.Close()
            Return ""
        End Try

    End Function


    'we need master form templateID to drive the description
    Public Function GetmasterTemplateID(ByRef r_templateID As Integer) As String
        Dim m_objMetaDataConn As OleDbConnection
        Dim m_objMetaDataReader As OleDbDataReader
        Dim m_objCommand As OleDbCommand
        Dim m_strSQLstring As String


        Try
            m_objMetaDataConn = MakeMetaDataConnection()
            ' Finds the form that owns the page with template r_templateID and returns the
            ' template ID of that form's page 1. The integer is written into the SQL inside
            ' quotes, and pagenumber is compared with the text 1.
            m_strSQLstring = "select templateid from appformpages where id_appform = (select id_appform from appformpages where templateid='" & r_templateID & "') and pagenumber='1'"
            m_objCommand = New OleDbCommand(m_strSQLstring, m_objMetaDataConn)
            m_objCommand.CommandType = CommandType.Text
            m_objMetaDataReader = m_objCommand.ExecuteReader()
            m_objMetaDataReader.Read()

            ' When rows exist, Item(0) reads the first one. The Return inside Try still runs the
            ' Finally, which closes the connection.
            If m_objMetaDataReader.HasRows = True Then
                Return m_objMetaDataReader.Item(0)
            Else
                'if no form then the wrapper page id is reported
                'This should be "standard" in the metadata
                Return "10001"
            End If

        Catch ex As Exception
            Tracer.Trace("Getting master Template ID. " & ex.Message, True)
            Return ""
        Finally
            ' Closing the connection also closes the reader.
            If Not m_objMetaDataConn Is Nothing Then m_objMetaDataConn.Close()
        End Try


    End Function
    ''' <summary>
    ''' For each template ID in the Capture.templateIDs setting, takes every archive row of that
    ''' template whose consolidated flag is 0. It copies into that row the field values from the
    ''' other archive rows that share its serial number. Only FLD, NUM, MEM and YN columns are
    ''' copied, null values never overwrite, and NUM values of 0 are skipped. Returns False after
    ''' the first failure, and updates already made stay in place.
    ''' </summary>
    Public Function consolidate(ByVal m_strconnection As String) As Boolean

        Dim m_templateIDs As Object
        Dim v_templateID As String
        Dim m_allrecords, m_otherrecords, v_archiverecord As OleDbDataReader
        Dim i, j As Integer
        Dim m_strsql As String
        Dim l_fldname As String
        ' Split with a string delimiter, so a setting of 101||205 gives the two template IDs 101
        ' and 205.
        m_templateIDs = Split(Configuration.ConfigurationSettings.AppSettings("Capture.templateIDs"), "||")

        Try
            For i = 0 To m_templateIDs.length - 1

                'Template ID needs to be answer format since 
                'string manipulation in below sql statement results in changes to Template ID.
                v_templateID = m_templateIDs(i)

                m_strsql = "select serialnumber,recordid from archive where consolidated = 0 and templateid = ?"

                'collect latest proposals for each serial number.
                m_allrecords = getArchiveDataSet(m_strsql, m_strconnection, v_templateID)

                ' Each getArchiveDataSet call has its own connection, so these nested readers and
                ' the updates can be open against the same database at the same time.
                While m_allrecords.Read()

                    m_strsql = "select * from archive where serialnumber = ?" & _
                      " and templateid <> ?"

                    'collectall other proposals for above serial numbers
                    m_otherrecords = getArchiveDataSet(m_strsql, m_strconnection, m_allrecords("serialnumber").ToString(), v_templateID)

                    ' Rows are visited in reader order and each one writes every qualifying
                    ' column. When two other rows both hold a value for a column, the value read
                    ' last is the one that stays.
                    While m_otherrecords.Read()
                        'collect the row for other templateID
                        m_strsql = "select * from archive where recordid = ?"
                        ' Reads that row again by its recordid. If no row comes back, Read returns
                        ' False, the column access below throws, and consolidation ends through
                        ' the Catch.
                        v_archiverecord = getArchiveDataSet(m_strsql, m_strconnection, m_otherrecords("recordid"))
                        v_archiverecord.Read()

                        'update all fields in latest record with the value of the 
                        'field in the older record
                        Dim v_canupdate As Boolean

                        For j = 0 To v_archiverecord.FieldCount - 1
                            l_fldname = v_archiverecord.GetName(j)
                            If checkfieldname(l_fldname) Then
                                'check that the value needs to replaced
                                'as a rule of thumb we replace it unless
                                'it is a numeric field
                                If Not IsDBNull(v_archiverecord(j)) Then
                                    v_canupdate = True

                                    ' Worked case: NUM05 = 0 in the other row is not copied, NUM05
                                    ' = 3 is copied, and FLD02 holding any non-null text is
                                    ' copied.
                                    If UCase(Left(l_fldname, 3)) = "NUM" AndAlso _
                                    v_archiverecord.Item(j) = 0 Then
                                        v_canupdate = False
                                    End If

                                    If v_canupdate = True Then
                                        ' The column name comes from the reader's own schema after
                                        ' passing checkfieldname, and only the value and the
                                        ' target recordid are bound. Closing the reader that
                                        ' getArchiveDataSet returns also closes that call's
                                        ' connection.
                                        m_strsql = "update archive set " & l_fldname & " = ? " & _
                                        "" & "where recordid = ?"
                                        getArchiveDataSet(m_strsql, m_strconnection, v_archiverecord.Item(j), m_allrecords("recordid")).Close()
                                    End If
                                End If
                            End If
                        Next
                        v_archiverecord.Close()
                    End While
                    m_otherrecords.Close()
                End While
                m_allrecords.Close()
            Next


            Return True
        Catch ex As Exception
            Tracer.Trace("consolidating fields." & ex.Message, True)
            Return False
        End Try

    End Function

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
        End Select

    End Function

    ''' <summary>
    ''' The prefix test is case-insensitive. fld12 and Mem3 pass on three-letter prefixes and yn7 on
    ''' the two-letter YN, while recordid and serialnumber fail. A name shorter than three
    ''' characters is compared whole, so NU fails.
    ''' </summary>
    Private Function checkfieldname(ByRef r_fldname As String) As Boolean

        Try

            'check bubble up rules on field
            'Field should only be updated if name starts with FLD, NUM, MEM or YN
            Dim l_strPrefix3, l_strPrefix2 As String

            l_strPrefix3 = UCase(Left(r_fldname, 3))
            l_strPrefix2 = UCase(Left(r_fldname, 2))

            If l_strPrefix3 = "FLD" Or l_strPrefix3 = "NUM" Or l_strPrefix3 = "MEM" Or l_strPrefix2 = "YN" Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Tracer.Trace("Performing field name check. " & ex.Message, True)
        End Try

    End Function

    ''' <summary>
    ''' Runs r_strsql on the caller's open connection and returns its reader. The caller must close
    ''' that reader before the connection can run another command, and the connection itself is
    ''' never closed here. Each value binds in order to the next ? marker, Nothing is sent as an
    ''' empty string, and Nothing is returned after a failure.
    ''' </summary>
    Private Function getMetaDataSet(ByRef r_strsql As String, ByRef r_dbconn As OleDbConnection, ByVal ParamArray v_values() As Object) As OleDbDataReader
        Try

            Dim m_objCommand As OleDbCommand
            m_objCommand = New OleDbCommand(r_strsql, r_dbconn)
            m_objCommand.CommandType = CommandType.Text
            For Each v_value As Object In v_values
                m_objCommand.Parameters.AddWithValue("?", If(v_value, CObj("")))
            Next
            getMetaDataSet = m_objCommand.ExecuteReader

        Catch ex As Exception
            Tracer.Trace("Carrying out SQL action against metadata" & ex.Message, True)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Values bind to the ? markers in order, with Nothing sent as an empty string. The same helper
    ''' also runs updates, and callers simply close the reader that comes back.
    ''' </summary>
    Private Function getArchiveDataSet(ByRef r_strsql As String, ByRef r_connstring As String, ByVal ParamArray v_values() As Object) As OleDbDataReader

        Try
            Dim m_objCommand As OleDbCommand
            Dim m_dbconn As OleDbConnection

            m_dbconn = MakeArchiveDataConnection(r_connstring)

            m_objCommand = New OleDbCommand(r_strsql, m_dbconn)
            m_objCommand.CommandType = CommandType.Text
            For Each v_value As Object In v_values
                m_objCommand.Parameters.AddWithValue("?", If(v_value, CObj("")))
            Next
            ' Each call opens its own connection for the returned reader, and closing the reader
            ' closes it. Nothing is returned if opening or executing fails.
            getArchiveDataSet = m_objCommand.ExecuteReader(CommandBehavior.CloseConnection)
        Catch ex As Exception
            Tracer.Trace("Carrying out SQL action against archive database." & ex.Message, True)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the scanned field name, question text, XML element name and parentage for each page
    ''' field of application form v_appformID that links to an XMLdocFields row. Fields without that
    ''' link drop out of the inner join. The caller reads and closes the reader.
    ''' </summary>
    Private Function GetWrapperQuestions(ByVal v_appformID As Integer) As OleDbDataReader

        Dim m_strSQLstring As String

        Try

            Dim r_objMetaDataconn As OleDbConnection = MakeMetaDataConnection()

            'now added xml element parentage column from table
            m_strSQLstring = "SELECT Fields.ScanImageFieldName, AppFormPages.ID_AppForm, Fields.QuestionText, XMLdocFields.XMLElementName, XMLdocFields.XMLParentage " & _
                " FROM (AppFormPages INNER JOIN Fields ON AppFormPages.ID_AppFormPage = Fields.ID_AppFormPage) INNER JOIN XMLdocFields ON Fields.ID_XMLDocField = XMLdocFields.ID_XMLDocField" & _
                " WHERE (((AppFormPages.ID_AppForm)=" & v_appformID & "));"

            ' The connection opened here stays with the returned reader, and closing the reader
            ' closes it. v_appformID is an Integer, so concatenating it cannot bring quotes into
            ' the SQL.
            GetWrapperQuestions = New OleDbCommand(m_strSQLstring, r_objMetaDataconn).ExecuteReader(CommandBehavior.CloseConnection)

        Catch ex As Exception
            Tracer.Trace("Getting Wrapper Questions. " & ex.Message, True)
            Return Nothing

        End Try
    End Function
    ''' <summary>
    ''' Opens a new connection from the instance connection string on each call, and the caller owns
    ''' it and must close it. On failure the error and the connection string are traced and Nothing
    ''' is returned, so callers only see the failure when they use the result.
    ''' </summary>
    Function MakeMetaDataConnection() As OleDbConnection

        Try
            Dim r_objMetaDataconn As New OleDbConnection(m_strMetaDataConnString)
            r_objMetaDataconn.Open()
            Return r_objMetaDataconn
        Catch ex As Exception
            Tracer.Trace("Error Connecting to MetaData Database (no connection string specified - general " & m_strMetaDataConnString & ")" & ex.Message & ex.StackTrace, True)

            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Same pattern for a caller-supplied connection string; getArchiveDataSet uses it for each
    ''' archive query.
    ''' </summary>
    Private Function MakeArchiveDataConnection(ByRef r_connstring As String) As OleDbConnection

        Try
            Dim objConn As OleDbConnection = New OleDbConnection(r_connstring)
            objConn.Open()
            Return objConn

        Catch ex As Exception
            Tracer.Trace("Error Connecting to MetaData Database (with " & r_connstring & " connection string " & ex.Message, True)
            Return Nothing
        End Try


    End Function
    'this function finds out the field name from metadatabase given xmlelementname and 
    'return the value only if there exists a mapping. Otherwise the function will return
    'the value of 'description'.
    'If there are more than one field names for given xmlelement name then the first one 
    '(under db resultset) will be picked up and returned.
    'no fld name for change of address form id_appform=8 qid=44 xmlelementname='YourAddressYN'xmlparentage='YourAddress|ChangeOfAddress|
    'includeprevaddress id_appform=8 qid=18 xmlelementname="IncludePreviousAddressYN" and xmlparentage='AddressInfo|PreviousAddress|ChangeOfAddress|ProcessInformation|'
    'SigningManuallyYN id_appform=8 qid=45 xmlelementname = "UsingManualSignatureYN" and xmlparentage = 'ChangeOfAddress|ProcessInformation'
    'ConfirmDisposalYN id_appform=8 qid=50 xmlelementname = "WasteDisposalConfirmDisposalYN"  and xmlparentage = 'WasteDisposal|ChangeOfAddress'
    Function GetFldnameGivenXMLInfo(ByVal v_XMLelementName As String, ByVal v_XMLParentage As String, ByVal v_idappform As Integer, ByRef r_dbconn As OleDbConnection) As String

        Dim r_objReader As OleDbDataReader
        Dim m_strSQLstr, l_flname As String
        Try

            m_strSQLstr = "select scanimagefieldname from fields " & _
            " inner join appformpages on appformpages.id_appformpage = fields.id_appformpage " & _
            " where templateid = ? and " & _
            " xmlelementname = ? and xmlparentage = ?"

            ' v_idappform is converted to text and bound to the templateid condition, and the
            ' three values fill the ? markers in the order written. The reader runs on r_dbconn,
            ' which stays open for the caller.
            r_objReader = getMetaDataSet(m_strSQLstr, r_dbconn, CStr(v_idappform), v_XMLelementName, v_XMLParentage)
            r_objReader.Read()

            ' When several rows match, the first one returned is used. Any error, including a
            ' Nothing reader or a DBNull field name, yields fld1 instead.
            If r_objReader.HasRows = True Then
                l_flname = r_objReader.Item(0)
                r_objReader.Close()
                Return l_flname
            Else
                r_objReader.Close()
                Return "description"
            End If

        Catch ex As Exception
            Tracer.Trace("Getting field name for " & v_XMLElementname & ". " & ex.Message, True)
            Return "fld1"
        Finally
        End Try

    End Function

End Class
End Namespace
