Imports System.Security.Cryptography
Imports System.Text

Namespace Security.Cryptography

    ''' <summary>
    ''' DES による文字列の暗号化・復号化を行います。暗号文は Base64 文字列です。
    ''' </summary>
    Public Class DESCrypt

        ''' <summary>
        ''' 文字列を暗号化します。
        ''' </summary>
        ''' <param name="str">暗号化する文字列</param>
        ''' <param name="key">暗号・復号用のキー(先頭8バイトを使用)</param>
        Public Shared Function EncryptString(ByVal str As String, ByVal key As String) As String
            ' Encryption uses UTF-8 here and decryption uses UTF-8 too, so the two methods must
            ' change together.
            Dim data As Byte() = Encoding.UTF8.GetBytes(str)
            Using des As DES = CreateDES(key), encryptor As ICryptoTransform = des.CreateEncryptor()
                ' TransformFinalBlock encrypts the whole input in one call, padding included. The
                ' Base64 text therefore encodes a multiple of 8 bytes.
                Return Convert.ToBase64String(encryptor.TransformFinalBlock(data, 0, data.Length))
            End Using
        End Function

        ''' <summary>
        ''' EncryptString で暗号化した文字列を復号化します。
        ''' </summary>
        ''' <param name="str">暗号化された文字列</param>
        ''' <param name="key">暗号・復号用のキー</param>
        Public Shared Function DecryptString(ByVal str As String, ByVal key As String) As String
            ' Text that is not Base64 throws FormatException here, before any decryption starts.
            Dim data As Byte() = Convert.FromBase64String(str)
            Using des As DES = CreateDES(key), decryptor As ICryptoTransform = des.CreateDecryptor()
                Return Encoding.UTF8.GetString(decryptor.TransformFinalBlock(data, 0, data.Length))
            End Using
        End Function

        Private Shared Function CreateDES(ByVal key As String) As DES
            Dim keyBytes(7) As Byte
            Dim src As Byte() = Encoding.UTF8.GetBytes(key)
            ' The key's UTF-8 bytes fill an 8-byte buffer. Longer keys are cut to their first 8
            ' bytes and shorter ones are padded with zeros, so "abc" uses 3 key bytes followed by
            ' 5 zeros.
            Array.Copy(src, keyBytes, Math.Min(src.Length, keyBytes.Length))
            Dim des As New DESCryptoServiceProvider()
            des.Key = keyBytes
            ' Key and IV both come from the key string alone, so EncryptString and DecryptString
            ' need only the same string.
            des.IV = keyBytes
            Return des
        End Function

    End Class

End Namespace
