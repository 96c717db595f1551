' Gives user controls derived from it the same log-backed error state as RSForm, through one
' RSObject that receives calls and properties. The constructor builds the RSObject from this
' class's properties while the field is still empty, then copies a valid RSObject status back
' through Status. Afterwards the log-related properties read from RSObject. Status converts
' between the two enums. Assigning ErrorMessage, directly or via SetError, also records an Error
' entry in the log file.
Namespace GUI
Public Class RSUserControl
    Inherits System.Windows.Forms.UserControl

    Public Enum ClassResult

        RESULT_SUCESSFUL = 1

        RESULT_ERROR_GENERAL = -1

    End Enum
    Public Enum ClassStatus

        STATUS_VALID = 1

        STATUS_INVALID = -1

    End Enum

    ''' <summary>
    ''' Set once in the constructor; while Nothing, the getters below answer from their fallbacks.
    ''' </summary>
    Private m_objRSObject As RSObject

    Public Sub New()

        MyBase.New()

        Try
            ' The arguments are read while m_objRSObject is still Nothing, so they resolve to
            ' Application.ProductName, the folder of Application.ExecutablePath and ProductName
            ' again: product P run from C:\App logs to C:\App\P.Log under a root element P.
            m_objRSObject = New RSObject(ErrorLogName, ErrorLogDirectory, ApplicationName)
            ' Runs after RSObject's own Initialise, so valid is set only when Initialise left the
            ' log valid.
            If m_objRSObject.Status = RSObject.ClassStatus.STATUS_VALID Then Status = ClassStatus.STATUS_VALID
        Catch ex As Exception
            ' Reached only when creating RSObject or reading its status throws.
            Status = ClassStatus.STATUS_INVALID
        End Try

    End Sub

    ''' <summary>
    ''' Status goes invalid first, then the message is stored and, through RSObject, appended to the
    ''' log; exceptions are swallowed.
    ''' </summary>
    Protected Sub SetError(ByVal v_strErrorMessage As String)

        Try
            Status = ClassStatus.STATUS_INVALID
            ErrorMessage = v_strErrorMessage
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Returns True whenever no exception occurs, regardless of whether RSObject actually wrote an
    ''' entry.
    ''' </summary>
    Public Function WriteError(ByVal v_strErrorMessage As String) As Boolean

        Try
            m_objRSObject.WriteError(v_strErrorMessage)
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

    Public Function WriteInfo(ByVal v_strInfoMessage As String) As Boolean

        Try
            m_objRSObject.WriteInfo(v_strInfoMessage)
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

    Public Function WriteWarning(ByVal v_strWarningMessage As String) As Boolean

        Try
            m_objRSObject.WriteWarning(v_strWarningMessage)
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

    Public ReadOnly Property ErrorLogName() As String

        Get

            Try
                Return ApplicationName
            Catch ex As Exception
                Return "ErrorLog"
            End Try

        End Get

    End Property

    ''' <summary>
    ''' Supplies the executable's folder while RSObject does not yet exist, and RSObject's stored
    ''' folder afterwards.
    ''' </summary>
    Public ReadOnly Property ErrorLogDirectory() As String

        Get

            Try

                If m_objRSObject Is Nothing Then Return (IO.Path.GetDirectoryName(Application.ExecutablePath))

                Return m_objRSObject.ErrorLogDirectory
            Catch ex As Exception
                Return "C:\"
            End Try

        End Get

    End Property

    ''' <summary>
    ''' After construction this is the root element name of the loaded log, which comes from an
    ''' existing file and so may differ from ProductName; empty when no log loaded.
    ''' </summary>
    Public ReadOnly Property ApplicationName() As String

        Get

            Try
                If (m_objRSObject Is Nothing) Then Return Application.ProductName

                Return m_objRSObject.ApplicationName

            Catch ex As Exception

                Return "Resolution.Product"

            End Try

        End Get

    End Property

    ''' <summary>
    ''' Only the getter guards against a missing RSObject; the setter also writes the value to the
    ''' log.
    ''' </summary>
    Public Property ErrorMessage() As String

        Get

            Try
                Return m_objRSObject.ErrorMessage
            Catch ex As Exception
                Return "Error getting error message"
            End Try

        End Get

        Set(ByVal Value As String)

            m_objRSObject.ErrorMessage = Value

        End Set

    End Property

    ''' <summary>
    ''' Values 1 and -1 map across; any other stored value falls out of the Select and the getter
    ''' returns the enum default 0.
    ''' </summary>
    Public Property Status() As RSUserControl.ClassStatus

        Get

            Try
                Select Case m_objRSObject.Status

                    Case RSObject.ClassStatus.STATUS_INVALID

                        Return RSUserControl.ClassStatus.STATUS_INVALID

                    Case RSObject.ClassStatus.STATUS_VALID

                        Return RSUserControl.ClassStatus.STATUS_VALID

                End Select

            Catch ex As Exception
                Return RSUserControl.ClassStatus.STATUS_INVALID
            End Try

        End Get

        Set(ByVal Value As RSUserControl.ClassStatus)

            Try

                Select Case Value

                    Case RSUserControl.ClassStatus.STATUS_INVALID

                        m_objRSObject.Status = RSObject.ClassStatus.STATUS_INVALID

                    Case RSUserControl.ClassStatus.STATUS_VALID

                        m_objRSObject.Status = RSObject.ClassStatus.STATUS_VALID

                    ' Any other value, such as 0, leaves the stored status unchanged.
                    Case Else


                End Select

            Catch ex As Exception

                ' The exception text is stored and logged through ErrorMessage.
                ErrorMessage = ex.ToString

            End Try

        End Set

    End Property

    Public ReadOnly Property ErrorLogFileName() As String

        Get

            Try
                Return m_objRSObject.ErrorLogFileName
            Catch ex As Exception
                Return ""
            End Try

        End Get

    End Property


End Class
End Namespace
