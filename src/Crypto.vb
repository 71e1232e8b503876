Option Strict On
Option Explicit On 

Imports System
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading

Public Class Crypto
    Private Const CodeVersion As String = "01.00.00"
    Private m_sPassPhrase As String
    Private mbytKey As Byte()
    Private mbytIV As Byte()
    ''' <summary>
    ''' Gates every public encrypt and decrypt method: until a passphrase has been assigned they
    ''' throw an exception carrying mksKeyNotSetException. GetHashString and ValidPassword do not
    ''' check it.
    ''' </summary>
    Private mbKeyIsSet As Boolean = False
    Private mksKeyNotSetException As String = "Crypto passphrase is not set."
    Private mksPassphraseTooSmall As String = "PassPhrase length must be at least {0} characters."

    ''' <summary>
    ''' Leaves the key unset, so PassPhrase must be assigned before any encrypt or decrypt call.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Sub New(ByVal CryptoPassPhrase As String)
        PassPhrase = CryptoPassPhrase
    End Sub

    Public Property PassPhrase() As String
        Get
            Return m_sPassPhrase
        End Get
        Set(ByVal Value As String)
            Const MIN_PASSPHRASE_LEN As Integer = 0
            Dim oSha As SHA256Managed
            ' The trimmed text is both stored and hashed, so " abc " and "abc" give the same key.
            ' A Nothing value raises NullReferenceException here.
            m_sPassPhrase = Value.Trim()
            If (Value.Length >= MIN_PASSPHRASE_LEN) Or 1 = 1 Then
                oSha = New SHA256Managed
                ' SHA-256 of the UTF-16 bytes of the passphrase gives a 32-byte key, which
                ' RijndaelManaged uses as a 256-bit key.
                mbytKey = oSha.ComputeHash(BytesFromString(m_sPassPhrase))
                Dim key_string As String = Convert.ToBase64String(mbytKey)
                ' Base64 of the 32 key bytes is 44 characters. Removing all but the last 16 leaves
                ' 16 ASCII bytes, the size of the default 128-bit Rijndael block. The IV therefore
                ' depends only on the passphrase, so the same passphrase always reproduces the
                ' same key and IV.
                mbytIV = System.Text.Encoding.ASCII.GetBytes(key_string.Remove(0, key_string.Length - 16))
                mbKeyIsSet = True
                oSha = Nothing
            Else
                mbKeyIsSet = False
                Throw New Exception(String.Format(mksPassphraseTooSmall, MIN_PASSPHRASE_LEN.ToString))
            End If
        End Set
    End Property

    Public Function DecryptFile(ByVal TargetFile As String) As Boolean
        If mbKeyIsSet Then
            Return _DecryptFile(TargetFile, TargetFile)
        Else
            Throw New Exception(mksKeyNotSetException)
        End If
    End Function

    Public Function DecryptFile(ByVal EncryptedFile As String, ByVal PlainFile As String) As Boolean
        If mbKeyIsSet Then
            Return _DecryptFile(EncryptedFile, PlainFile)
        Else
            Throw New Exception(mksKeyNotSetException)
        End If
    End Function

    Public Function DecryptStream(ByVal EncryptedStream As System.IO.MemoryStream) As System.IO.MemoryStream
        If mbKeyIsSet Then
            Try
                Dim mRDM As New RijndaelManaged
                mRDM.Key = mbytKey
                mRDM.IV = mbytIV
                Dim trans As ICryptoTransform = mRDM.CreateDecryptor()
                ' Closing this CryptoStream also closes EncryptedStream, because leaveOpen is not
                ' set, so the caller's stream cannot be reused afterwards.
                Dim csDecr As New CryptoStream(EncryptedStream, trans, CryptoStreamMode.Read)
                ' The buffer is sized to the ciphertext length. That is never smaller than the
                ' plaintext, since padding only adds bytes, so one buffer holds the whole result.
                Dim binBuff(CInt(EncryptedStream.Length - 1)) As Byte
                Dim intDec As Integer = csDecr.Read(binBuff, 0, CInt(EncryptedStream.Length))
                csDecr.Close()
                Dim msDecrypted As New System.IO.MemoryStream
                ' Only intDec bytes are copied, which drops the unused tail where the removed
                ' padding was. The returned stream's position is left at its end: rewind it before
                ' reading, or use ToArray as _DecryptString does.
                msDecrypted.Write(binBuff, 0, intDec)
                Return msDecrypted
            Catch ex As Exception
                Debug.WriteLine("DecryptStream Error: " & ex.ToString)
                ' Errors are rethrown here, whereas EncryptStream swallows them and returns an
                ' empty stream.
                Throw
            End Try
        Else
            Throw New Exception(mksKeyNotSetException)
        End If
    End Function

    Public Function DecryptString(ByVal EncryptedString As String) As String
        If mbKeyIsSet Then
            Return _DecryptString(EncryptedString, True)
        Else
            Throw New Exception(mksKeyNotSetException)
        End If
    End Function

    Public Function DecryptString(ByVal EncryptedString As String, ByVal Base64 As Boolean) As String
        If mbKeyIsSet Then
            Return _DecryptString(EncryptedString, Base64)
        Else
            Throw New Exception(mksKeyNotSetException)
        End If
    End Function

    Public Function EncryptFile(ByVal TargetFile As String) As Boolean
        If mbKeyIsSet Then
            Return _EncryptFile(TargetFile, TargetFile)
        Else
            Throw New Exception(mksKeyNotSetException)
        End If
    End Function

    Public Function EncryptFile(ByVal PlainFile As String, ByVal EncryptedFile As String) As Boolean
        If mbKeyIsSet Then
            Return _EncryptFile(PlainFile, EncryptedFile)
        Else
            Throw New Exception(mksKeyNotSetException)
        End If
    End Function

    Public Function EncryptStream(ByVal PlainStream As System.IO.MemoryStream) As System.IO.MemoryStream
        If mbKeyIsSet Then
            Try
                Dim msEncrypt As New MemoryStream
                Dim mRDM As New RijndaelManaged
                mRDM.Key = mbytKey
                mRDM.IV = mbytIV
                Dim trans As ICryptoTransform = mRDM.CreateEncryptor()
                ' The final True keeps msEncrypt open when csEncr is closed, so it can still be
                ' returned.
                Dim csEncr As New CryptoStream(msEncrypt, trans, CryptoStreamMode.Write, True)
                Dim binBuff() As Byte = PlainStream.ToArray()
                csEncr.Write(binBuff, 0, CInt(PlainStream.Length))
                ' FlushFinalBlock writes the padded last block. With the default padding, 5
                ' plaintext bytes become 16 cipher bytes and 16 become 32, so output is always a
                ' whole number of 16-byte blocks.
                csEncr.FlushFinalBlock()
                csEncr.Close()
                ' The position is at the end after writing, and callers here read it with ToArray.
                Return msEncrypt
            Catch ex As Exception
                Debug.WriteLine("EncryptStream Error: " & ex.ToString)
                Return New System.IO.MemoryStream
            End Try
        Else
            Throw New Exception(mksKeyNotSetException)
        End If
    End Function

    Public Function EncryptString(ByVal PlainText As String) As String
        If mbKeyIsSet Then
            Return _EncryptString(PlainText, True)
        Else
            Throw New Exception(mksKeyNotSetException)
        End If
    End Function

    Public Function EncryptString(ByVal PlainText As String, ByVal Base64 As Boolean) As String
        If mbKeyIsSet Then
            Return _EncryptString(PlainText, Base64)
        Else
            Throw New Exception(mksKeyNotSetException)
        End If
    End Function

    Public Function GetHashString(ByVal InputValue As String) As String
        Try
            Dim btInput() As Byte = BytesFromString(InputValue)
            ' SHA-1 yields 20 bytes, which BytesToHexString turns into 40 uppercase hex
            ' characters.
            Dim btOutput() As Byte = New SHA1Managed().ComputeHash(btInput)
            Return BytesToHexString(btOutput)
        Catch ex As Exception
            Debug.WriteLine("GetHashString Error: " & ex.ToString)
            Return String.Empty
        End Try
    End Function

    Public Function ValidPassword(ByVal Passphrase As String, ByVal HashValue As String) As Boolean
        ' Recomputes the hash of Passphrase and compares it with HashValue, so HashValue must be
        ' in the 40-character uppercase hex form that GetHashString produces.
        Return (GetHashString(Passphrase) = HashValue)
    End Function

    '' PRIVATE METHODS ==========================================================

    Private Function _DecryptFile(ByVal EncryptedFile As String, ByVal PlainFile As String) As Boolean
        Dim mRead As FileStream = Nothing
        Try
            ' Source and target count as the same file when they match ignoring case and
            ' surrounding spaces. In that case output goes to a temp file first, so the source is
            ' never truncated while it is being read.
            Dim blnReplace As Boolean = (EncryptedFile.ToLower.Trim = PlainFile.ToLower.Trim)
            mRead = File.OpenRead(EncryptedFile)
            Dim mRDM As New RijndaelManaged
            mRDM.Key = mbytKey
            mRDM.IV = mbytIV
            Dim trans As ICryptoTransform = mRDM.CreateDecryptor()
            Dim csDecr As New CryptoStream(mRead, trans, CryptoStreamMode.Read)
            ' The whole file is decrypted into memory in one buffer sized to the encrypted length.
            ' intDec then gives the real plaintext length.
            Dim mBuffer(CInt(mRead.Length - 1)) As Byte
            Dim intDec As Integer = csDecr.Read(mBuffer, 0, CInt(mRead.Length))
            csDecr.Close()
            mRead.Close()
            Dim strTarget As String
            If blnReplace Then
                strTarget = Path.GetTempFileName
            Else
                strTarget = PlainFile
            End If
            Dim mWrite As FileStream = File.Create(strTarget)
            mWrite.Write(mBuffer, 0, intDec)
            mWrite.Close()
            If blnReplace Then
                ' Succeeds only if ReplaceFile can get write access to the original. Otherwise the
                ' original stays encrypted and False is returned.
                Return ReplaceFile(strTarget, EncryptedFile)
            Else
                Return True
            End If
        Catch ex As Exception
            Debug.WriteLine("_DecryptFile Error: " & ex.ToString)
            Return False
        Finally
            ' This second Close covers the exception path. Closing an already-closed FileStream
            ' has no effect.
            If mRead IsNot Nothing Then mRead.Close()
        End Try
    End Function

    Private Function _DecryptString(ByVal EncryptedString As String, ByVal Base64 As Boolean) As String
        Try
            Dim btInput() As Byte
            If Base64 Then
                btInput = Convert.FromBase64String(EncryptedString)
            Else
                ' Reverses the non-Base64 form of _EncryptString: each character holds two cipher
                ' bytes, so 16 characters give 32 bytes.
                btInput = New Byte(EncryptedString.Length * 2 - 1) {}
                Buffer.BlockCopy(EncryptedString.ToCharArray(), 0, btInput, 0, btInput.Length)
            End If
            Dim msInput As New MemoryStream(btInput)
            Dim msDecrypt As System.IO.MemoryStream
            msDecrypt = DecryptStream(msInput)
            Return BytesToString(msDecrypt.ToArray())
        Catch ex As Exception
            Debug.WriteLine("_DecryptString Error: " & ex.ToString)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Mirrors _DecryptFile: any failure is caught and reported as False, not thrown.
    ''' </summary>
    Private Function _EncryptFile(ByVal PlainFile As String, ByVal EncryptedFile As String) As Boolean
        Dim mRead As FileStream = Nothing, mWrite As FileStream = Nothing
        Try
            Dim blnReplace As Boolean = (EncryptedFile.ToLower.Trim = PlainFile.ToLower.Trim)
            mRead = File.OpenRead(PlainFile)
            Dim strTarget As String
            If blnReplace Then
                strTarget = Path.GetTempFileName
            Else
                strTarget = EncryptedFile
            End If
            mWrite = File.Create(strTarget)
            Dim mRDM As New RijndaelManaged
            mRDM.Key = mbytKey
            mRDM.IV = mbytIV
            Dim trans As ICryptoTransform = mRDM.CreateEncryptor()
            ' Without leaveOpen, closing csEncr also closes mWrite. That is why the later
            ' mWrite.Close calls do no harm.
            Dim csEncr As New CryptoStream(mWrite, trans, CryptoStreamMode.Write)
            ' An empty plain file gives a zero-length buffer, and FlushFinalBlock still writes one
            ' 16-byte padding block.
            Dim mBuffer(CInt(mRead.Length - 1)) As Byte
            mRead.Read(mBuffer, 0, CInt(mRead.Length))
            csEncr.Write(mBuffer, 0, CInt(mRead.Length))
            csEncr.FlushFinalBlock()
            csEncr.Close()
            mRead.Close()
            mWrite.Close()
            If blnReplace Then
                Return ReplaceFile(strTarget, PlainFile)
            Else
                Return True
            End If
        Catch ex As Exception
            Debug.WriteLine("_EncryptFile Error: " & ex.ToString)
            Return False
        Finally
            If mRead IsNot Nothing Then mRead.Close()
            If mWrite IsNot Nothing Then mWrite.Close()
        End Try
    End Function

    Private Function _EncryptString(ByVal PlainText As String, ByVal Base64 As Boolean) As String
        Try
            Dim msPlain As New MemoryStream(BytesFromString(PlainText))
            Dim msCipher As MemoryStream = EncryptStream(msPlain)
            If Base64 Then
                Return Convert.ToBase64String(msCipher.ToArray)
            Else
                Dim btCipher As Byte() = msCipher.ToArray
                ' Cipher length is always a multiple of 16 and so even, which makes the halving
                ' exact. For example, 32 bytes pack into 16 characters, two bytes per character.
                Dim chCipher(btCipher.Length \ 2 - 1) As Char
                Buffer.BlockCopy(btCipher, 0, chCipher, 0, btCipher.Length)
                Return New String(chCipher)
            End If
        Catch ex As Exception
            Debug.WriteLine("_EncryptString Error: " & ex.ToString)
            ' Encryption failures return an empty string, while _DecryptString rethrows.
            Return String.Empty
        End Try
    End Function

    Private Function BytesFromString(ByVal StringValue As String) As Byte()
        ' UTF-16 little-endian without a byte order mark. The key, hashes and string round trips
        ' all depend on this same encoding.
        Return New UnicodeEncoding().GetBytes(StringValue)
    End Function

    Private Function BytesToHexString(ByVal byteArray As Byte()) As String

        Dim hexValue As Byte
        ' Capacity 40 matches the 40 hex characters of a 20-byte SHA-1 hash.
        Dim hexString As New StringBuilder(40)

        For Each hexValue In byteArray
            ' Each byte becomes two uppercase hex digits, for example 10 becomes "0A".
            hexString.AppendFormat(hexValue.ToString("x2").ToUpper)
        Next

        Return hexString.ToString
    End Function

    Private Function BytesToString(ByVal byteArray As Byte()) As String
        Return New UnicodeEncoding().GetString(byteArray)
    End Function

    ''' <summary>
    ''' Copies the temp file over the target only when the target can be opened for writing. The
    ''' temp file is deleted in both cases, so on False the target is left unchanged.
    ''' </summary>
    Private Function ReplaceFile(ByVal TempFile As String, ByVal TargetFile As String) As Boolean
        Dim blnStatus As Boolean = False

        If CheckWriteAccess(TargetFile) Then
            File.Copy(TempFile, TargetFile, True)
            blnStatus = True
        End If
        File.Delete(TempFile)
        Return blnStatus
    End Function

    Private Function CheckWriteAccess(ByVal FileName As String) As Boolean
        ' Ten attempts 200 ms apart give up to about two seconds of waiting for other handles on
        ' the file to close.
        For intAttempt As Integer = 0 To 9
            Try
                ' Append mode with FileShare.None tests for an exclusive write lock without
                ' truncating the existing content.
                Dim mFS As New FileStream(FileName, FileMode.Append, FileAccess.Write, FileShare.None)
                mFS.Close()
                Return True
            Catch ex As Exception
                Thread.Sleep(200) ' wait 1/5 of second before next try
            End Try
        Next

        Return False
    End Function

End Class
