Imports Microsoft.Win32
Imports System.IO
Imports System.Text
Imports System.Security.Cryptography

''' <summary>
''' Stores and checks a trial expiry date in the registry, encrypted with DES. EncryptString and
''' DecryptString both build the DES key and IV from the same constant by passing its UTF-8 bytes
''' through ResizeBytesArray, so a string encrypted by one instance decrypts in any other.
''' MYKidouChk writes the encrypted date on first run and compares it with today on later runs.
''' MYKigen_Get reads the same registry value back for display. Every public method catches all
''' exceptions and returns Nothing, False or an empty string instead of throwing.
''' </summary>
Public Class Encoding

    Public Const SECRET_PASSWORD As String = "YOUR_SECRET_PASSWORD"
    ''' <summary>
    ''' Number of days added to the current date when the expiry value is first written.
    ''' </summary>
    Public Const Limit_Day As Integer = 20

    ''' <summary>
    ''' DES暗号化
    ''' </summary>
    ''' <param name="str">暗号化する文字列</param>
    ''' <returns>Base64表現の暗号化された文字列</returns>
    Function EncryptString(ByVal str As String) As String
        Try
            '文字列をByte型配列に変換
            Dim bytesStr As Byte() = System.Text.Encoding.UTF8.GetBytes(str)

            ' The key and IV come from these same bytes, cut or padded to 8 bytes each by
            ' ResizeBytesArray.
            Dim bytesSalt As Byte() = System.Text.Encoding.UTF8.GetBytes(SECRET_PASSWORD)

            'DESCryptoServiceProviderオブジェクトの作成
            Dim des As New DESCryptoServiceProvider()

            'キーをSaltに変更
            des.Key = ResizeBytesArray(bytesSalt, des.Key.Length)

            'IVをSaltに変更
            des.IV = ResizeBytesArray(bytesSalt, des.IV.Length)

            '暗号化する
            Dim encStream As New MemoryStream()
            Dim encryptor As ICryptoTransform = des.CreateEncryptor()
            Dim cryptStream As New CryptoStream( _
                encStream, encryptor, CryptoStreamMode.Write)
            cryptStream.Write(bytesStr, 0, bytesStr.Length)
            ' Writes the padded final block; without it, ToArray would miss the last block of
            ' ciphertext.
            cryptStream.FlushFinalBlock()
            Dim bytesEncStr As Byte() = encStream.ToArray()
            cryptStream.Close()
            encStream.Close()

            '暗号化された文字列を返す
            Return Convert.ToBase64String(bytesEncStr)
        Catch
            '例外が発生した時はNothingを返す
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' DES復号化
    ''' </summary>
    ''' <param name="str">復号化する文字列</param>
    ''' <returns>復号化された文字列</returns>
    ''' <remarks>
    ''' 復号化に失敗した時は、例外を発生せずにNothingを返す。
    ''' </remarks>
    Function DecryptString(ByVal str As String) As String
        Try
            ' This must match EncryptString's key and IV derivation, or decryption fails and
            ' Nothing is returned.
            Dim bytesSalt As Byte() = System.Text.Encoding.UTF8.GetBytes(SECRET_PASSWORD)

            'DESCryptoServiceProviderオブジェクトの作成
            Dim des As New DESCryptoServiceProvider()

            'キーをSaltに変更
            des.Key = ResizeBytesArray(bytesSalt, des.Key.Length)

            'IVをSaltに変更
            des.IV = ResizeBytesArray(bytesSalt, des.IV.Length)


            '復号化する
            Dim bytesStr As Byte() = Convert.FromBase64String(str)
            Dim decStream As New MemoryStream(bytesStr)
            Dim decryptor As ICryptoTransform = des.CreateDecryptor()
            Dim cryptStream As New CryptoStream( _
                decStream, decryptor, CryptoStreamMode.Read)
            Dim sr As New StreamReader(cryptStream, System.Text.Encoding.UTF8)
            ' A Base64 format error, wrong padding or bad key throws here or at FromBase64String,
            ' and the Catch then returns Nothing.
            Dim decryptedStr As String = sr.ReadToEnd()
            sr.Close()
            cryptStream.Close()
            decStream.Close()

            '復号化した文字列を返す
            Return decryptedStr
        Catch
            '例外が発生した時はNothingを返す
            Return Nothing
        End Try
    End Function

    '''<summary>
    ''' 元のバイト配列より大きいか小さい配列を返す。
    ''' 大きい場合には、後ろに0x00が追加される。
    ''' 小さい場合には、はみ出した部分は捨てられる。
    ''' </summary>
    ''' <param name="bytes">元のバイト配列。</param>
    ''' <param name="newSize">新しい配列の大きさ。</param>
    ''' <returns>サイズが調整されたバイト配列。</returns>
    Public Function ResizeBytesArray( _
        ByVal bytes() As Byte, ByVal newSize As Integer) As Byte()
        Try

            ' Always newSize bytes, zero-filled, so a shorter input ends with trailing 0x00 bytes.
            Dim newBytes(newSize - 1) As Byte
            If bytes.Length <= newSize Then
                '元の配列の方が小さいか同じ場合
                Dim i As Integer
                For i = 0 To bytes.Length - 1
                    newBytes(i) = bytes(i)
                Next i
            Else
                '元の配列の方が大きい場合
                Dim i, j As Integer
                j = 0
                ' A longer input is folded, not cut: byte i is XORed into slot i Mod newSize. With
                ' 20 input bytes and newSize 8, slot 0 gets bytes 0, 8 and 16, and slot 4 gets
                ' bytes 4 and 12.
                For i = 0 To bytes.Length - 1
                    newBytes(j) = newBytes(j) Xor bytes(i)
                    j += 1
                    If j >= newBytes.Length Then j = 0
                Next i
            End If
            Return newBytes

        Catch
            '例外が発生した時はNothingを返す
            Return Nothing
        End Try
    End Function


    Public Function MYKidouChk() As Boolean


        Try
            MYKidouChk = False

            ' The expiry date is fixed at the first run as today plus Limit_Day, and is stored
            ' only in encrypted form.
            Dim enc_day As String = Me.EncryptString(Now.AddDays(Limit_Day).ToString("yyyyMMdd"))

            Dim reg As Microsoft.Win32.RegistryKey = Registry.LocalMachine.OpenSubKey("Software\TORVEREN\MY Better", False)
            ' A missing key counts as a first run, so the method writes the expiry value and
            ' allows startup.
            If reg Is Nothing Then

                '新バージョンの新規感染
                reg = Registry.LocalMachine.CreateSubKey("Software\TORVEREN\MY Better")
                reg.SetValue("tmp", enc_day)

                MYKidouChk = True
            Else

                '起動チェック
                Dim str As String = DecryptString(reg.GetValue("tmp"))
                If IsNumeric(str.Trim) And str.Trim.Length = 8 Then
                    ' A yyyyMMdd value read as an integer sorts in calendar order, so startup is
                    ' allowed up to and including the stored day.
                    If CInt(str) >= CInt(Now.ToString("yyyyMMdd")) Then
                        MYKidouChk = True
                    End If
                End If
            End If
            reg.Close()
            Return MYKidouChk


        Catch
            Return False
        End Try

    End Function

    Public Function MYKigen_Get() As String


        Try
            MYKigen_Get = ""

            Dim reg As Microsoft.Win32.RegistryKey = Registry.LocalMachine.OpenSubKey("Software\TORVEREN\MY Better", False)
            If reg Is Nothing Then
            Else

                Dim str As String = DecryptString(reg.GetValue("tmp"))
                If IsNumeric(str.Trim) And str.Trim.Length = 8 Then
                    ' After the first Insert the string has 9 characters, so index 7 falls after
                    ' the month and the result is yyyy/MM/dd.
                    MYKigen_Get = str.Insert(4, "/").Insert(7, "/")

                End If
            End If
            reg.Close()
            Return MYKigen_Get


        Catch
            Return ""
        End Try

    End Function

End Class
