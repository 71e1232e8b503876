Option Strict On
Option Explicit On

Imports System.IO
Imports System.Security.Cryptography

''' <summary>
''' Each Fact builds its own Crypto objects and temporary files. Together they check encryption
''' round trips for strings, streams and files, the hashing and password checks, and how each
''' operation fails without a key, with the wrong key, or with malformed input.
''' </summary>
Public Class CryptoTests

    <Fact>
    Public Sub ConstructorAndPassPhrasePropertyGiveTheSameKey()
        Dim oProperty As New Crypto()
        oProperty.PassPhrase = "secret"
        ' The constructor gets "  secret " with spaces around it, but the property gets "secret".
        ' Decryption succeeds only if those spaces do not change the key.
        Assert.Equal("text", oProperty.DecryptString(New Crypto("  secret ").EncryptString("text")))
    End Sub

    <Fact>
    Public Sub StringRoundTripIsBase64ByDefault()
        Dim oCrypto As New Crypto("secret")
        Dim sCipher As String = oCrypto.EncryptString("Hello world")
        Assert.NotEqual("Hello world", sCipher)
        ' Convert.FromBase64String throws FormatException on text that is not Base64, so this line
        ' also checks the default output format.
        Assert.NotEmpty(Convert.FromBase64String(sCipher))
        Assert.Equal("Hello world", oCrypto.DecryptString(sCipher))
    End Sub

    <Fact>
    Public Sub StringRoundTripWithoutBase64KeepsEveryCipherChar()
        Dim oCrypto As New Crypto("Tiger Lily 42")
        ' Both calls pass False. The test checks that the raw cipher string, with no Base64 step,
        ' decrypts back to the exact text.
        Assert.Equal("note 0 for ", oCrypto.DecryptString(oCrypto.EncryptString("note 0 for ", False), False))
    End Sub

    <Fact>
    Public Sub StreamRoundTripOfManyBlocks()
        Dim oCrypto As New Crypto("secret")
        ' This is 1000 bytes from a fixed seed, so the data is the same on every run and spans
        ' many cipher blocks.
        Dim btPlain(999) As Byte
        Call New Random(1).NextBytes(btPlain)
        ' MemoryStream.ToArray copies the whole buffer whatever the Position is, so this pass
        ' needs no rewind.
        Dim btCipher As Byte() = oCrypto.EncryptStream(New MemoryStream(btPlain)).ToArray()
        Assert.NotEqual(btPlain, btCipher)
        Assert.Equal(btPlain, oCrypto.DecryptStream(New MemoryStream(btCipher)).ToArray())
        Dim msCipher As MemoryStream = oCrypto.EncryptStream(New MemoryStream(btPlain))
        ' Reading from the returned stream starts at its current position, so it is rewound to 0
        ' before being handed to DecryptStream.
        msCipher.Position = 0
        Assert.Equal(btPlain, oCrypto.DecryptStream(msCipher).ToArray())
    End Sub

    <Fact>
    Public Sub FileToAnotherFileRoundTrip()
        Dim oCrypto As New Crypto("secret")
        ' Three separate temporary files keep the source, the cipher file and the output file
        ' apart.
        Dim sPlain As String = Path.GetTempFileName(), sEncrypted As String = Path.GetTempFileName(), sOut As String = Path.GetTempFileName()
        File.WriteAllText(sPlain, New String("x"c, 100))
        Assert.True(oCrypto.EncryptFile(sPlain, sEncrypted))
        Assert.NotEqual(File.ReadAllBytes(sPlain), File.ReadAllBytes(sEncrypted))
        Assert.True(oCrypto.DecryptFile(sEncrypted, sOut))
        Assert.Equal(File.ReadAllBytes(sPlain), File.ReadAllBytes(sOut))
    End Sub

    <Fact>
    Public Sub FileOntoLongerExistingFilesHoldsExactlyTheText()
        Dim oCrypto As New Crypto("secret")
        Dim sPlain As String = Path.GetTempFileName(), sEncrypted As String = Path.GetTempFileName(), sOut As String = Path.GetTempFileName()
        File.WriteAllText(sPlain, "short text")
        ' Both targets start at 5000 bytes, far longer than the result. The exact-text check
        ' passes only if the old bytes past the new end are gone.
        File.WriteAllText(sEncrypted, New String("e"c, 5000))
        File.WriteAllText(sOut, New String("o"c, 5000))
        Assert.True(oCrypto.EncryptFile(sPlain, sEncrypted))
        Assert.True(oCrypto.DecryptFile(sEncrypted, sOut))
        Assert.Equal("short text", File.ReadAllText(sOut))
    End Sub

    <Fact>
    Public Sub FileInPlaceRoundTrip()
        Dim oCrypto As New Crypto("secret")
        Dim sFile As String = Path.GetTempFileName()
        File.WriteAllText(sFile, "in place text")
        ' The one-argument overloads overwrite the file they read.
        Assert.True(oCrypto.EncryptFile(sFile))
        Assert.NotEqual("in place text", File.ReadAllText(sFile))
        Assert.True(oCrypto.DecryptFile(sFile))
        Assert.Equal("in place text", File.ReadAllText(sFile))
    End Sub

    <Fact>
    Public Sub HashIsUpperHexSha1OfUtf16Text()
        ' The Crypto has no pass phrase here, so hashing works without a key.
        Assert.Equal("9F04F41A848514162050E3D68C1A7ABB441DC2B5", New Crypto().GetHashString("abc"))
    End Sub

    <Fact>
    Public Sub ValidPasswordComparesWithTheHash()
        Dim oCrypto As New Crypto()
        Dim sHash As String = oCrypto.GetHashString("password")
        Assert.True(oCrypto.ValidPassword("password", sHash))
        ' The two strings differ only in one letter's case, so the check is case-sensitive.
        Assert.False(oCrypto.ValidPassword("Password", sHash))
    End Sub

    <Fact>
    Public Sub ErrorPaths()
        Dim oNoKey As New Crypto()
        Dim sFile As String = Path.GetTempFileName()
        ' Every encrypt and decrypt overload must throw with this exact message. Assert.Throws(Of
        ' Exception) accepts only the exact Exception type, not a subclass.
        Dim calls As Action() = {
            Sub() oNoKey.EncryptString("a"), Sub() oNoKey.EncryptString("a", False),
            Sub() oNoKey.DecryptString("a"), Sub() oNoKey.DecryptString("a", False),
            Sub() oNoKey.EncryptStream(New MemoryStream()), Sub() oNoKey.DecryptStream(New MemoryStream()),
            Sub() oNoKey.EncryptFile(sFile), Sub() oNoKey.EncryptFile(sFile, sFile),
            Sub() oNoKey.DecryptFile(sFile), Sub() oNoKey.DecryptFile(sFile, sFile)}
        For Each oCall As Action In calls
            Assert.Equal("Crypto passphrase is not set.", Assert.Throws(Of Exception)(oCall).Message)
        Next

        Dim oRight As New Crypto("right"), oWrong As New Crypto("wrong")
        ' With the wrong key, string and stream decryption throw CryptographicException, while
        ' DecryptFile below reports the failure by returning False.
        Assert.Throws(Of CryptographicException)(Function() oWrong.DecryptString(oRight.EncryptString("text")))
        Assert.Throws(Of CryptographicException)(Function() oWrong.DecryptStream(New MemoryStream(oRight.EncryptStream(New MemoryStream(New Byte(9) {})).ToArray())))
        File.WriteAllText(sFile, "file text")
        Assert.True(oRight.EncryptFile(sFile))
        Assert.False(oWrong.DecryptFile(sFile, Path.GetTempFileName()))
        ' Malformed Base64 input fails with FormatException even under the right key.
        Assert.Throws(Of FormatException)(Function() oRight.DecryptString("not base64!"))
    End Sub

End Class
