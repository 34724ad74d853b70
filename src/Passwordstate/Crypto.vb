' Converts between bytes and lowercase hex, joins byte arrays, and decrypts stored values that
' carry their IV after the cipher text. AES_Decrypt chooses Rijndael with 256-bit blocks or AES
' with 128-bit blocks based on GlobalSettings.FIPSMode. It always uses
' GlobalSettings.EncryptionKey, which QuerySystemSettings fills through ToHexBytes. The Rijndael
' branch passes its split pieces to decryptStringFromBytes_AES, and the AES branch decrypts in
' place. Both branches split bytes and text through Encoding.Default.
Imports System
Imports System.Data
Imports System.IO
Imports System.Text
Imports System.Web
Imports System.Security.Cryptography
Imports System.Data.SQLite

Namespace Passwordstate
Public Class Crypto

    ''' <summary>
    ''' A database NULL arrives as DBNull, and casting it would fail, so it becomes an empty array;
    ''' any other value must already be a Byte array.
    ''' </summary>
    Public Function CheckNullByte(myObject As Object) As Byte()

        Dim myByteArray As Byte() = New Byte(-1) {}

        If myObject IsNot Convert.DBNull Then
            myByteArray = CType(myObject, Byte())
        End If

        Return myByteArray

    End Function

    ''' <summary>
    ''' This writes two lowercase digits per byte, so {10, 255} gives "0aff". Nothing gives Nothing,
    ''' and an empty array gives an empty string.
    ''' </summary>
    Public Shared Function ToHexString(hex As Byte()) As String

        If hex Is Nothing Then Return Nothing

        If hex.Length = 0 Then
            Return String.Empty
        End If

        Dim sb As New StringBuilder()

        For Each b As Byte In hex
            sb.Append(b.ToString("x2"))
        Next

        Return sb.ToString()

    End Function

    ''' <summary>
    ''' This expects an even-length hex string. For example, "0a1b" has length 4, so the upper bound
    ''' is 4/2-1 = 1, and pairs at i = 0 and 2 fill indexes 0 and 1 with 10 and 27.
    ''' </summary>
    Public Shared Function ToHexBytes(HexString As String) As Byte()

        Dim lngLen As Integer = HexString.Length
        Dim arrNum(lngLen / 2 - 1) As Byte
        Dim i As Integer = 0

        While i < lngLen
            arrNum(i / 2) = Convert.ToByte(HexString.Substring(i, 2), 16)
            i = i + 2
        End While

        Return arrNum

    End Function

    ''' <summary>
    ''' The result is sized to the total length, and each array is copied after the ones before it.
    ''' For example, arrays of 3 and 2 bytes give 5 bytes, with the second array starting at offset
    ''' 3.
    ''' </summary>
    Public Shared Function Combine(ParamArray arrays As Byte()()) As Byte()

        Dim rv As Byte() = New Byte(arrays.Sum(Function(a) a.Length) - 1) {}
        Dim offset As Integer = 0

        For Each array As Byte() In arrays
            Buffer.BlockCopy(array, 0, rv, offset, array.Length)
            offset += array.Length
        Next

        Return rv

    End Function

    ''' <summary>
    ''' The input is the cipher text followed by the IV. An input that decodes to an empty string
    ''' returns "" without touching any cipher.
    ''' </summary>
    Public Shared Function AES_Decrypt(ByVal myByte As Byte()) As String

        Dim myDecryptedValue As String = ""
        Dim decryptedByte As Byte()
        Dim ivValue As String = ""
        Dim cypherText As String = ""
        Dim cypherByte As Byte()

        If System.Text.Encoding.Default.GetString(myByte) <> "" Then

            ' CBool accepts "True" or "False" in any case; other text throws InvalidCastException.
            If Not CBool(GlobalSettings.FIPSMode) Then

                Dim rm As New RijndaelManaged

                rm.KeySize = 256
                ' A 256-bit block means a 32-byte IV, which is why the last 32 characters are
                ' split off below.
                rm.BlockSize = 256

                'separate the combined IV and cipherText back out
                cypherText = Encoding.Default.GetString(myByte)

                'get the IV from the encrypted text
                ivValue = Right(cypherText, 32)

                ' Left and Right count characters, so this split matches the byte layout only when
                ' each byte decodes to one character. For example, 96 input bytes leave 64 cipher
                ' bytes and a 32-byte IV.
                cypherText = Left(cypherText, cypherText.Length - 32)

                cypherByte = Encoding.Default.GetBytes(cypherText)

                ' The key must be 32 bytes to match the 256-bit key size set above.
                rm.Key = GlobalSettings.EncryptionKey

                ' get the IV from the encrypted text
                rm.IV = Encoding.Default.GetBytes(ivValue)

                myDecryptedValue = decryptStringFromBytes_AES(cypherByte, rm.Key, rm.IV)

                rm.Dispose()
                rm = Nothing

                ivValue = Nothing

            Else

                ' The AES path uses a 16-byte block, so a 48-byte input splits into 32 cipher
                ' bytes and a 16-byte IV.
                Dim aesAlg As New AesCryptoServiceProvider()

                aesAlg.BlockSize = 128
                aesAlg.KeySize = 256
                aesAlg.Key = GlobalSettings.EncryptionKey
                aesAlg.Mode = CipherMode.CBC
                aesAlg.Padding = PaddingMode.PKCS7

                'get the IV from the encrypted text
                cypherText = Encoding.Default.GetString(myByte)
                ivValue = Right(cypherText, 16)
                aesAlg.IV = Encoding.Default.GetBytes(ivValue)

                cypherText = Left(cypherText, cypherText.Length - 16)
                myByte = Encoding.Default.GetBytes(cypherText)

                Using decryptor As ICryptoTransform = aesAlg.CreateDecryptor()

                    ' TransformFinalBlock decrypts the whole buffer in one call and removes the
                    ' PKCS7 padding, throwing if the padding is not valid.
                    decryptedByte = decryptor.TransformFinalBlock(myByte, 0, myByte.Length)
                    myDecryptedValue = System.Text.Encoding.Default.GetString(decryptedByte)

                End Using

                aesAlg.Dispose()
                aesAlg = Nothing

                myByte = Nothing
                ivValue = Nothing

            End If

        End If

        Return myDecryptedValue

    End Function

    ''' <summary>
    ''' Each argument must be non-empty, or ArgumentNullException is raised even when the array
    ''' exists but is empty. RijndaelManaged defaults to CBC mode with PKCS7 padding, which this
    ''' method relies on.
    ''' </summary>
    Public Shared Function decryptStringFromBytes_AES(cipherText As Byte(), Key As Byte(), IV As Byte()) As String

        If cipherText Is Nothing OrElse cipherText.Length <= 0 Then
            Throw New ArgumentNullException("cipherText")
        End If

        If Key Is Nothing OrElse Key.Length <= 0 Then
            Throw New ArgumentNullException("Key")
        End If

        If IV Is Nothing OrElse IV.Length <= 0 Then
            Throw New ArgumentNullException("IV")
        End If

        Dim decryptedText As String = Nothing
        Dim cmsDecrypt As CryptoStream = Nothing
        Dim msDecrypt As MemoryStream = Nothing
        Dim srDecrypt As StreamReader = Nothing
        Dim rm As RijndaelManaged = Nothing

        Try
            rm = New RijndaelManaged

            rm.KeySize = 256
            rm.BlockSize = 256

            rm.Key = Key
            rm.IV = IV

            Dim decryptor As ICryptoTransform = rm.CreateDecryptor(rm.Key, rm.IV)

            msDecrypt = New MemoryStream(cipherText)
            cmsDecrypt = New CryptoStream(msDecrypt, decryptor, CryptoStreamMode.Read)
            ' StreamReader decodes as UTF-8 unless it finds a byte order mark, while the FIPS
            ' branch decodes with Encoding.Default.
            srDecrypt = New StreamReader(cmsDecrypt)

            decryptedText = srDecrypt.ReadToEnd()
        Finally
            ' Resources are released from the outermost reader inward, and this runs whether or
            ' not decryption throws.
            If srDecrypt IsNot Nothing Then
                srDecrypt.Close()
                srDecrypt.Dispose()
            End If
            If cmsDecrypt IsNot Nothing Then
                cmsDecrypt.Close()
                cmsDecrypt.Dispose()
            End If
            If msDecrypt IsNot Nothing Then
                msDecrypt.Close()
                msDecrypt.Dispose()
            End If
            If rm IsNot Nothing Then
                ' Clear wipes the key and IV held by the algorithm object before it is disposed.
                rm.Clear()
                rm.Dispose()
            End If
        End Try

        Return decryptedText

    End Function

End Class
End Namespace
