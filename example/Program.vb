Option Strict On
Option Explicit On

Module Program
    Function Main(ByVal args As String()) As Integer
        ' Both the pass phrase and the text must be given; the process returns exit code 1 when
        ' either is missing.
        If args.Length < 2 Then
            Console.WriteLine("Usage: mono Example.exe ""pass phrase"" ""text""")
            Return 1
        End If
        Dim oCrypto As New Crypto(args(0))
        Dim sEncrypted As String = oCrypto.EncryptString(args(1))
        Console.WriteLine("Encrypted: " & sEncrypted)
        ' The same instance decrypts the text it has just encrypted, so the printed result should
        ' match the input text.
        Console.WriteLine("Decrypted: " & oCrypto.DecryptString(sEncrypted))
        Console.WriteLine("Hash of pass phrase: " & oCrypto.GetHashString(args(0)))
        Return 0
    End Function
End Module
