Option Explicit On 

Imports Microsoft.VisualBasic
Imports System.Configuration
Imports System
Imports GUI.ResolutionError
Imports System.Windows.Forms.Application
Imports System.Security.Cryptography
Imports System.Text

Namespace Resolution.Capture
Module CaptureGeneric
    Public g_CodeVersion As String = ""
    Public Const booIforms As Integer = 0
    Public LicensedUser As String = ""
    Public HashCode As String = ""

    Public arrLicenced(0) As Boolean

    <STAThread()> _
    Sub main()

        ' g_CodeVersion keeps only the Major and Minor parts, so assembly version 1.4.x.y becomes
        ' "1.4", which the Select Case below matches as text.
        g_CodeVersion = Reflection.Assembly.GetExecutingAssembly.GetName.Version.Major.ToString
        g_CodeVersion = g_CodeVersion & "." & Reflection.Assembly.GetExecutingAssembly.GetName.Version.Minor.ToString

        LicensedUser = System.Configuration.ConfigurationSettings.AppSettings.Item("Capture.RegisteredUser")
        ' HashCode is the expected 8-character digest for the registered user on this machine.
        HashCode = System.Configuration.ConfigurationSettings.AppSettings.Item("Capture.HashCode")

        ' checkLicence returns True when the digest does not match, so True here means unlicensed
        ' and the main form is never shown.
        If (checkLicence(HashCode, LicensedUser)) Then
            detailedError("This machine (" & GetLocalComputerName() & ") is not licensed for this application", "License Check", True)
            Exit Sub
        End If

        Dim frmMain As GUI.mainform

        Select Case g_CodeVersion
            Case "1.0", "1.3", "1.2", "1.4"
                frmMain = New GUI.mainform
                frmMain.ShowDialog()
                Application.Exit()

            Case "2.0"

            Case Else
                MsgBox("Version (" & g_CodeVersion & ") not implemented")
                Application.Exit()

        End Select

    End Sub

    ''' <summary>
    ''' Takes the stored hash first and the registered user name second. It returns False only when
    ''' the recomputed digest equals the stored one exactly, and case matters. Any exception, such
    ''' as a failed machine-name lookup, is reported and also yields True.
    ''' </summary>
    Function checkLicence(ByRef r_hashCode As String, _
            ByRef r_encryptedstring As String) As Boolean

        Dim resultString As String


        Try

            resultString = Encrypt(r_encryptedstring)
            If r_hashCode = resultString Then
                checkLicence = False
            Else
                checkLicence = True
            End If

        Catch ex As Exception
            detailedError(ex.Message, "Analysing licence", False)
            checkLicence = True
        End Try


    End Function

    Private Function Encrypt(ByVal input As String) As String

        Dim inputBytes() As Byte
        Dim hashedBytes() As Byte
        Dim myUE As New UnicodeEncoding()
        Dim SHA As SHA1CryptoServiceProvider

        ' Mixing in the machine name means a user name and hash pair passes only on the machine
        ' where the hash was produced.
        input = "Capture" & GetLocalComputerName() & input

        inputBytes = myUE.GetBytes(input)
        SHA = New SHA1CryptoServiceProvider()
        hashedBytes = SHA.ComputeHash(inputBytes)

        ' SHA-1 gives 20 bytes, Base64 turns them into 28 characters, and only the first 8 are
        ' compared.
        Return Left(Convert.ToBase64String(hashedBytes), 8)

    End Function

    Private Function GetLocalComputerName()

        Dim sMachineName As String
        Dim oMachine As Object
        ' The COM object is late-bound, and with no declared return type the function returns an
        ' Object.
        oMachine = CreateObject("Shell.LocalMachine")
        sMachineName = CStr(oMachine.MachineName)

        Return sMachineName

    End Function

End Module
End Namespace
