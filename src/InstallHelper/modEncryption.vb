Imports System
Imports System.Text
Imports System.IO
Imports System.Security.Cryptography

Namespace InstallHelper
Module modEncryption

    ''' <summary>
    ''' The 24-byte key selects three-key Triple DES, and the 8-byte IV matches the cipher's block
    ''' size.
    ''' </summary>
    Friend key() As Byte = {1, 2, 3, 4, 5, 6, 7, 8, 9, 10, 11, 12, 13, 14, 15, 16, 17, 18, 19, 20, 21, 22, 23, 24}
    Friend iv() As Byte = {23, 50, 12, 105, 96, 210, 108, 119}

    ''' <summary>
    ''' Uses the provider's default CBC mode with PKCS7 padding. The output is the UTF-8 length
    ''' rounded up to a multiple of 8, plus a whole extra block when the length is already a
    ''' multiple.
    ''' </summary>
    Friend Function Encrypt(ByVal plainText As String, ByVal key As Byte(), ByVal iv As Byte()) As Byte()
        Dim encoding As UTF8Encoding = New UTF8Encoding()
        Dim plainBytes As Byte() = encoding.GetBytes(plainText)

        Dim cryptoProvider As TripleDESCryptoServiceProvider = New TripleDESCryptoServiceProvider()
        Dim encryptor As ICryptoTransform = cryptoProvider.CreateEncryptor(key, iv)
        Dim memStream As MemoryStream = New MemoryStream()
        Dim encStream As CryptoStream = New CryptoStream(memStream, encryptor, CryptoStreamMode.Write)
        encStream.Write(plainBytes, 0, plainBytes.Length)
        ' Writes the final padded block; without it the last block would never reach memStream.
        encStream.FlushFinalBlock()

        ' Rewinds so that Read starts from the first ciphertext byte instead of the end.
        memStream.Position = 0
        Dim encrypted(CInt(memStream.Length - 1)) As Byte
        memStream.Read(encrypted, 0, CInt(memStream.Length))
        encStream.Close()

        Return encrypted
    End Function

    'convert a byte array to a hex string
    Public Function ByteToHexStr(ByVal Input() As Byte) As String
        Dim intLoopCounter As Integer
        Dim HexStr As String = ""
        For intLoopCounter = 0 To Input.GetLength(0) - 1
            ' Hex drops leading zeros, so byte 10 gives "A" and is padded to "0A", which keeps
            ' exactly two characters per byte.
            If Hex(Input(intLoopCounter)).Length = 1 Then
                HexStr &= ("0" & Hex(Input(intLoopCounter)))
            Else
                HexStr &= Hex(Input(intLoopCounter))
            End If
        Next
        Return HexStr
    End Function

End Module
End Namespace
