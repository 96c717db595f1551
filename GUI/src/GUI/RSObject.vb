' Keeps an XML log file of Error entries, each holding a CDATA message with the long date and
' time, and tracks a status and the last error message. The constructors hand a log name,
' directory and application name to Initialise, which stores the first two, loads or creates the
' document through GetErrorLog and saves it straight away. WriteError reloads the file, builds an
' entry through GetErrorNode, SetDetailsNode and GetSetNode, appends it under the root element and
' saves the whole document. Assigning ErrorMessage, including through SetError, calls WriteError,
' so recorded errors reach the file whenever a log is loaded.
Imports System.Xml
Namespace GUI
Public Class RSObject

    Public Enum ClassResult

        RESULT_SUCESSFUL = 1

        RESULT_ERROR_GENERAL = -1

    End Enum

    Public Enum ClassStatus

        STATUS_VALID = 1

        STATUS_INVALID = -1


    End Enum

    ' local variable(s) to hold property value(s)
    Private m_strErrorMessage As String
    Private m_strErrorLogDirectory As String
    Private m_lngStatus As ClassStatus
    ''' <summary>
    ''' In-memory copy of the log; Nothing when loading or creating it failed, which makes the write
    ''' functions return False.
    ''' </summary>
    Private m_objErrorLog As XmlDocument
    Private m_strErrorLogName As String

    Private Const m_strERROR_LOG_FILE_NAME_EXTENSION As String = ".Log"

    ''' <summary>
    ''' Log name used by the two-argument constructor, giving a file called Error.Log.
    ''' </summary>
    Private Const m_strERROR_LOG_FILE_NAME As String = "Error"
    Private Const m_strNODE_ERROR As String = "Error"
    Private Const m_strNODE_INFO As String = "Info"
    Private Const m_strNODE_WARNING As String = "Warning"
    Private Const m_strNODE_MESSAGE As String = "Message"
    Private Const m_strNODE_DATE As String = "Date"
    Private Const m_strNODE_TIME As String = "Time"

    Public Sub New(ByVal v_strErrorLogName As String, ByVal v_strErrorLogDirectory As String, ByVal v_strApplicationName As String)


        Try
            Initialise(v_strErrorLogName, v_strErrorLogDirectory, v_strApplicationName)
        Catch ex As Exception
            SetError(ex.ToString)
        End Try


    End Sub

    Public Sub New(ByVal v_strErrorLogDirectory As String, ByVal v_strApplicationName As String)


        Try
            Initialise(m_strERROR_LOG_FILE_NAME, v_strErrorLogDirectory, v_strApplicationName)
        Catch ex As Exception
            SetError(ex.ToString)
        End Try


    End Sub

    ''' <summary>
    ''' Sets the status before the message, because the ErrorMessage setter immediately calls
    ''' WriteError to append the text to the log.
    ''' </summary>
    Protected Sub SetError(ByVal v_strErrorMessage As String)

        Status = ClassStatus.STATUS_INVALID
        ErrorMessage = v_strErrorMessage

    End Sub


    Public Function WriteError(ByVal v_strErrorMessage As String) As Boolean

        Dim l_objErrorNode As XmlNode

        Try

            ' Initialise never loaded a log, so there is nothing to append to.
            If m_objErrorLog Is Nothing Then Return False
            With Me

                ' The file is read again, so entries that another object wrote to it are kept.
                m_objErrorLog = .GetErrorLog(.ApplicationName)

                ' Passing the current root name means a file deleted since loading is recreated
                ' with the same root. If the reload returned Nothing, DocumentElement throws here,
                ' the catch returns False and later calls stop at the check above.
                l_objErrorNode = .GetErrorNode(m_objErrorLog.DocumentElement, v_strErrorMessage, System.DateTime.Now.ToLongDateString(), System.DateTime.Now.ToLongTimeString())

                If l_objErrorNode Is Nothing Then Return False

                m_objErrorLog.DocumentElement.AppendChild(l_objErrorNode)
                ' Save's Boolean is not checked, so True comes back even when the file could not
                ' be written.
                .Save()

                Return True

            End With

        Catch ex As Exception

            Return False

        End Try


    End Function

    Public Function WriteInfo(ByVal v_strInfoMessage As String) As Boolean

        Try

            If m_objErrorLog Is Nothing Then Return False


        Catch ex As Exception
            Return False
        End Try

    End Function

    Public Function WriteWarning(ByVal v_strWarningMessage As String) As Boolean

        Try

            If m_objErrorLog Is Nothing Then Return False


        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Name and directory are stored before GetErrorLog because ErrorLogPath reads them through the
    ''' properties. A document that loads or is created is saved at once, so a new file holding only
    ''' the root element appears; the status becomes valid without checking Save's result, while a
    ''' failed load leaves it invalid.
    ''' </summary>
    Private Function Initialise(ByVal v_strErrorLogName As String, ByVal v_strErrorLogDirectory As String, ByVal v_strApplicationName As String) As Boolean


        Try

            m_strErrorLogName = v_strErrorLogName
            m_strErrorLogDirectory = v_strErrorLogDirectory

            m_objErrorLog = GetErrorLog(v_strApplicationName)

            If m_objErrorLog Is Nothing Then

                Status = ClassStatus.STATUS_INVALID

                Return False

            End If

            Save()
            Status = ClassStatus.STATUS_VALID

            Return True

        Catch ex As Exception
            SetError(ex.ToString)
            Return False
        End Try


    End Function

    ''' <summary>
    ''' For example, C:\Logs with Error.Log gives C:\Logs\Error.Log; an exception from Path.Combine,
    ''' such as on a Nothing directory, gives an empty path.
    ''' </summary>
    Private Function ErrorLogPath() As String

        Try
            Return System.IO.Path.Combine(ErrorLogDirectory, ErrorLogFileName)
        Catch ex As Exception
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Reads the file only if it exists, and then the file's own root element wins over
    ''' v_strApplicationName. Any failure, such as malformed XML or an application name that is not
    ''' a valid XML element name, yields Nothing instead of an exception.
    ''' </summary>
    Private Function GetErrorLog(ByVal v_strApplicationName As String) As System.Xml.XmlDocument

        Try

            Dim l_objErrorLog As New XmlDocument
            Dim l_objAppNode As XmlNode

            ' Keeps Load from resolving external resources, such as a DTD, referenced by the file.
            l_objErrorLog.XmlResolver = Nothing

            If IO.File.Exists(ErrorLogPath) Then
                l_objErrorLog.Load(ErrorLogPath)
            Else

                l_objAppNode = l_objErrorLog.CreateElement(v_strApplicationName)

                ' With Nothing as the reference node the element goes at the start of the empty
                ' document and becomes its root.
                l_objErrorLog.InsertAfter(l_objAppNode, Nothing)

            End If

            Return l_objErrorLog


        Catch ex As Exception

            Return Nothing

        End Try


    End Function

    ''' <summary>
    ''' The Error element is created from the parent's owner document but left unattached, so the
    ''' caller can append it; Nothing if creating or filling it fails.
    ''' </summary>
    Private Function GetErrorNode(ByVal v_objParentNode As System.Xml.XmlNode, ByVal v_strMessage As String, ByVal v_strDate As String, ByVal v_strTime As String) As System.Xml.XmlNode

        Try

            Dim l_objErrorNode As XmlNode

            l_objErrorNode = GetSetNode(v_objParentNode.OwnerDocument, m_strNODE_ERROR, "", False)

            If l_objErrorNode Is Nothing Then Return Nothing

            If SetDetailsNode(l_objErrorNode, v_strMessage, v_strDate, v_strTime) = True Then
                Return l_objErrorNode
            Else
                Return Nothing
            End If


        Catch ex As Exception
            Return Nothing
        End Try


    End Function

    ''' <summary>
    ''' Appends Message, Date and Time in that order; a Nothing child from GetSetNode makes
    ''' AppendChild throw, which the catch turns into False.
    ''' </summary>
    Private Function SetDetailsNode(ByVal v_objParent As System.Xml.XmlNode, ByVal v_strMessage As String, ByVal v_strDate As String, ByVal v_strTime As String) As Boolean

        Try


            Dim l_objMessageNode As XmlNode
            Dim l_objDateNode As XmlNode
            Dim l_objTimeNode As XmlNode

            ' CDATA keeps characters such as < and & in the message as literal text.
            l_objMessageNode = GetSetNode(v_objParent.OwnerDocument, m_strNODE_MESSAGE, v_strMessage, True)

            l_objDateNode = GetSetNode(v_objParent.OwnerDocument, m_strNODE_DATE, v_strDate, False)

            l_objTimeNode = GetSetNode(v_objParent.OwnerDocument, m_strNODE_TIME, v_strTime, False)

            v_objParent.AppendChild(l_objMessageNode)
            v_objParent.AppendChild(l_objDateNode)
            v_objParent.AppendChild(l_objTimeNode)

            Return True

        Catch ex As Exception

            Return False

        End Try

    End Function

    ''' <summary>
    ''' The element stays empty when the value is empty or Nothing, since VB compares Nothing equal
    ''' to an empty string.
    ''' </summary>
    Private Function GetSetNode(ByVal v_objErrorLog As System.Xml.XmlDocument, ByVal v_strNodeName As String, ByVal v_NodeValue As String, ByVal v_blnCDATA As Boolean) As System.Xml.XmlNode

        Try

            Dim l_objXMLNode As XmlNode
            Dim l_objCDATA As XmlNode

            l_objXMLNode = v_objErrorLog.CreateElement(v_strNodeName)

            If l_objXMLNode Is Nothing Then Return Nothing

            If v_NodeValue <> "" Then

                If v_blnCDATA = True Then

                    l_objCDATA = v_objErrorLog.CreateCDataSection(v_NodeValue)

                    l_objXMLNode.AppendChild(l_objCDATA)

                Else

                    ' InnerXml parses the value as markup, so a value like a<b throws and the
                    ' function returns Nothing; the date and time strings take this path.
                    l_objXMLNode.InnerXml = v_NodeValue

                End If

            End If

            Return l_objXMLNode

        Catch ex As Exception

            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Overwrites the file at ErrorLogPath with the whole in-memory document; False on any
    ''' exception.
    ''' </summary>
    Private Function Save() As Boolean

        Try

            m_objErrorLog.Save(ErrorLogPath)

            Return True

        Catch ex As Exception
            Return False
        End Try

    End Function

    Public ReadOnly Property ErrorLogName() As String

        Get

            Return m_strErrorLogName

        End Get

    End Property

    Public ReadOnly Property ErrorLogDirectory() As String

        Get

            Return m_strErrorLogDirectory

        End Get

    End Property

    Public ReadOnly Property ErrorLogFileName() As String

        Get

            Return ErrorLogName & m_strERROR_LOG_FILE_NAME_EXTENSION

        End Get

    End Property

    Public Property ErrorMessage() As String

        Get
            Try
                Return m_strErrorMessage
            Catch ex As Exception
                Return "Error getting error message"
            End Try
        End Get

        Set(ByVal Value As String)

            m_strErrorMessage = Value
            ' Each assignment also appends the value as an Error entry; WriteError just returns
            ' False when no log is loaded.
            WriteError(Value)

        End Set

    End Property

    Public Property Status() As ClassStatus

        Get

            Try
                Return m_lngStatus
            Catch ex As Exception
                Return ClassStatus.STATUS_INVALID
            End Try

        End Get

        Set(ByVal Value As ClassStatus)

            Try

                m_lngStatus = Value

            Catch ex As Exception

                ErrorMessage = ex.ToString

                m_lngStatus = ClassStatus.STATUS_INVALID

            End Try

        End Set

    End Property

    Public ReadOnly Property ApplicationName() As String

        Get

            Try
                ' Name of the root element; empty when no log is loaded.
                Return m_objErrorLog.DocumentElement.Name
            Catch ex As Exception
                Return ""
            End Try

        End Get

    End Property
End Class
End Namespace
