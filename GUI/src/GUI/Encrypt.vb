Imports System.Security.Cryptography
Imports System.IO

Namespace GUI
''' <summary>
''' Encrypts and decrypts text with a symmetric cipher created from the Rijndael algorithm name, and
''' reports success or failure through a ClassResult value instead of throwing. The constructor
''' stores the key and initialisation vector strings and sets both key and block size to 256 bits.
''' Each Encrypt or Decrypt call applies those sizes to the shared algorithm object, then builds key
''' and IV byte arrays from the strings through KeyBytes, InitialisationVectorBytes and
''' StringToBytes. Decrypt recovers Encrypt's Base64 output only when both use the same key and IV
''' strings, and results come back through ByRef parameters.
''' </summary>
Friend Class Encrypt
    Inherits RSObject


    ' assigned by New
    Private m_strPrivateKey As String
    ''' <summary>
    ''' Created once in New and reused by every call, with its sizes assigned again before each use.
    ''' </summary>
    Private m_objAlgorithm As SymmetricAlgorithm
    ' controls the block size
    Private m_intBlockSize As Integer
    ' controls the key size (128 to 256 bits in 64-bit increments)
    Private m_intKeySize As Integer
    ' further random bits
    Private m_strInitialisationVector As String

    Private Const m_strDEFAULT_ALGORITHM As String = "Rijndael" ' standard symmetric key algorithm (basically same as the Advanced Encryption Standard)

    ' controls the block size
    Private Const m_intDEFAULT_BLOCK_SIZE As Integer = 256

    ' controls the key size (128 to 256 bits in 64-bit increments)
    Private Const m_intDEFAULT_KEY_SIZE As Integer = 256

    ''' <summary>
    ''' Callers should read the ByRef output only when the result is RESULT_SUCESSFUL.
    ''' </summary>
    Public Enum ClassResult
        RESULT_SUCESSFUL = 1
        RESULT_ERROR_GENERAL = -1
    End Enum

    Public Sub New(ByVal v_strErrorLogDirectory As String, ByVal v_strApplicationName As String, ByVal v_strPrivateKey As String, ByVal v_strInitialisationVector As String)
        MyBase.New(v_strErrorLogDirectory, v_strApplicationName)
        ' Any exception during setup is caught and ignored; if Create fails, m_objAlgorithm stays
        ' Nothing, and Encrypt and Decrypt then return RESULT_ERROR_GENERAL from their Catch
        ' blocks.
        Try
            PrivateKey = v_strPrivateKey
            InitialisationVector = v_strInitialisationVector
            KeySize = m_intDEFAULT_KEY_SIZE
            BlockSize = m_intDEFAULT_BLOCK_SIZE
            m_objAlgorithm = SymmetricAlgorithm.Create(m_strDEFAULT_ALGORITHM)
        Catch ex As Exception
        End Try
    End Sub

    Public Function Encrypt(ByVal v_strStringToEncrypt As String, ByRef r_strBase64EncryptedString As String) As ClassResult
        Dim objCryptoStream As CryptoStream
        Dim objStreamWriter As StreamWriter
        Dim objMemoryStream As New MemoryStream()
        Try
            ' The sizes are set before CreateEncryptor so that they match the 32-byte key and IV
            ' arrays built below.
            m_objAlgorithm.BlockSize = BlockSize
            m_objAlgorithm.KeySize = KeySize
            Dim objCryptoTransform As ICryptoTransform = m_objAlgorithm.CreateEncryptor(KeyBytes(), InitialisationVectorBytes())
            objCryptoStream = New CryptoStream(objMemoryStream, objCryptoTransform, CryptoStreamMode.Write)
            objStreamWriter = New StreamWriter(objCryptoStream)
            objStreamWriter.Write(v_strStringToEncrypt)
            ' Flush moves the writer's buffered text into the crypto stream, and FlushFinalBlock
            ' pads and writes the last block; without it the memory stream lacks the final block.
            objStreamWriter.Flush()
            objCryptoStream.FlushFinalBlock()
            ' An upper bound of Length - 1 gives exactly Length bytes. For example, "hello"
            ' becomes 5 UTF-8 bytes, is padded to one 32-byte block, and gives 44 Base64
            ' characters.
            Dim arrReturnBytes(CInt(objMemoryStream.Length - 1)) As Byte
            ' Writing left the position at the end, so it is rewound before reading back.
            objMemoryStream.Position = 0
            objMemoryStream.Read(arrReturnBytes, 0, CInt(objMemoryStream.Length))
            r_strBase64EncryptedString = Convert.ToBase64String(arrReturnBytes)
            Return ClassResult.RESULT_SUCESSFUL
        Catch ex As Exception
            Return ClassResult.RESULT_ERROR_GENERAL
        Finally
            ' Closing in Finally releases the streams whether or not encryption succeeded.
            If Not (objCryptoStream Is Nothing) Then objCryptoStream.Close()
            If Not (objStreamWriter Is Nothing) Then objStreamWriter.Close()
            objMemoryStream.Close()
        End Try
    End Function

    Public Function Decrypt(ByVal v_strBase64EncryptedString As String, ByRef r_strDecryptedString As String) As ClassResult
        Dim objCryptoStream As CryptoStream
        Dim objMemoryStream As MemoryStream
        Dim objStreamReader As StreamReader
        Try
            m_objAlgorithm.BlockSize = BlockSize
            m_objAlgorithm.KeySize = KeySize
            ' Malformed Base64 throws FormatException, which is returned as RESULT_ERROR_GENERAL.
            Dim arrBytes() As Byte = Convert.FromBase64String(v_strBase64EncryptedString)
            objMemoryStream = New MemoryStream(arrBytes)
            objMemoryStream.Position = 0
            Dim objCryptoTransform As ICryptoTransform = m_objAlgorithm.CreateDecryptor(KeyBytes(), InitialisationVectorBytes())
            objCryptoStream = New CryptoStream(objMemoryStream, objCryptoTransform, CryptoStreamMode.Read)
            objStreamReader = New StreamReader(objCryptoStream)
            ' ReadToEnd decrypts and removes padding; a mismatched key or IV, or altered data,
            ' typically raises a CryptographicException, which the Catch block turns into an error
            ' result.
            r_strDecryptedString = objStreamReader.ReadToEnd()
            Return ClassResult.RESULT_SUCESSFUL
        Catch ex As Exception
            Return ClassResult.RESULT_ERROR_GENERAL
        Finally
            If Not (objCryptoStream Is Nothing) Then objCryptoStream.Close()
            If Not (objStreamReader Is Nothing) Then objStreamReader.Close()
            If Not (objMemoryStream Is Nothing) Then objMemoryStream.Close()
        End Try
    End Function

    Private Function KeyBytes() As Byte()
        Try
            ' For 256 bits, 256 / 8 - 1 = 31, which StringToBytes uses as an array upper bound,
            ' giving 32 bytes.
            Dim intBytes As Integer = CInt((KeySize / 8) - 1D)
            Return StringToBytes(PrivateKey, intBytes)
        Catch ex As Exception
            Throw
        End Try
    End Function

    Private Function InitialisationVectorBytes() As Byte()
        Try
            ' Uses the block size, so the IV length matches the 32-byte block.
            Dim intBytes As Integer = CInt((BlockSize / 8) - 1D)
            Return StringToBytes(InitialisationVector, intBytes)
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Allocates v_intSize + 1 bytes and copies at most v_intSize characters, one byte each. With
    ''' v_intSize 31, a 10-character string fills bytes 0 to 9 and leaves 10 to 31 zero, while a
    ''' 40-character string fills bytes 0 to 30 and leaves byte 31 zero. Convert.ToByte throws
    ''' OverflowException for a character above code 255.
    ''' </summary>
    Private Function StringToBytes(ByVal v_strStringToConvert As String, ByVal v_intSize As Integer) As Byte()
        Try
            Dim arrBytes(v_intSize) As Byte
            ' A Nothing string raises NullReferenceException here, which reaches the caller's
            ' Catch.
            If (v_strStringToConvert.Length < 1) Then
                Return arrBytes
            End If
            Dim intTotalSize As Integer = v_strStringToConvert.Length
            If (intTotalSize > v_intSize) Then
                intTotalSize = v_intSize
            End If
            Dim intCount As Integer
            For intCount = 0 To intTotalSize - 1
                arrBytes(intCount) = Convert.ToByte(v_strStringToConvert.Chars(intCount))
            Next intCount
            Return arrBytes
        Catch ex As Exception
            Throw
        End Try
    End Function

    Private ReadOnly Property TextEncoding() As System.Text.UTF8Encoding
        Get
            Return New System.Text.UTF8Encoding()
        End Get
    End Property

    ''' <summary>
    ''' Measured in bits and set only by New.
    ''' </summary>
    Private Property KeySize() As Integer
        Get
            Return m_intKeySize
        End Get
        Set(ByVal Value As Integer)
            m_intKeySize = Value
        End Set
    End Property

    Private Property BlockSize() As Integer
        Get
            Return m_intBlockSize
        End Get
        Set(ByVal Value As Integer)
            m_intBlockSize = Value
        End Set
    End Property


    Private Property InitialisationVector() As String
        Get
            Return m_strInitialisationVector
        End Get
        Set(ByVal Value As String)
            m_strInitialisationVector = Value
        End Set
    End Property

    Private Property PrivateKey() As String
        Get
            Return m_strPrivateKey
        End Get
        Set(ByVal Value As String)
            m_strPrivateKey = Value
        End Set
    End Property

End Class
End Namespace
