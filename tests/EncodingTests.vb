''' <summary>
''' Tests MYChk.Encoding's round trip, byte resizing and date check. The date tests read and write
''' the HKLM key directly through ClearKey and StoreValue, so each starts by clearing it.
''' </summary>
Public Class EncodingTests

    Private Const KEY_NAME As String = "Software\TORVEREN\MY Better"

    Private ReadOnly enc As New MYChk.Encoding()

    '新規の環境にする
    Private Sub ClearKey()
        ' Passing False means no exception is thrown when the key is already gone.
        Registry.LocalMachine.DeleteSubKeyTree(KEY_NAME, False)
    End Sub

    '期限の日付を保存する
    Private Sub StoreValue(ByVal value As String)
        Dim reg As RegistryKey = Registry.LocalMachine.CreateSubKey(KEY_NAME)
        reg.SetValue("tmp", value)
        reg.Close()
    End Sub

    <Fact>
    Public Sub EncryptThenDecryptGivesTextBack()
        For Each str As String In {"Hello, World", "試用期間のテスト"}
            Dim encStr As String = enc.EncryptString(str)
            Assert.NotEqual(str, encStr)
            Assert.Equal(str, enc.DecryptString(encStr))
        Next
        Assert.Null(enc.DecryptString("not Base64 text!"))
    End Sub

    <Fact>
    Public Sub ResizeBytesArrayPadsAndFolds()
        Assert.Equal(New Byte() {1, 2, 0, 0}, enc.ResizeBytesArray(New Byte() {1, 2}, 4))
        ' Extra bytes are folded by XOR: 1, 3 and 5 into index 0 and 2 and 4 into index 1, giving
        ' {7, 6}.
        Assert.Equal(New Byte() {1 Xor 3 Xor 5, 2 Xor 4}, enc.ResizeBytesArray(New Byte() {1, 2, 3, 4, 5}, 2))
    End Sub

    <Fact>
    Public Sub FirstRunStoresLimitDate()
        ClearKey()
        Assert.True(enc.MYKidouChk())
        ' Slashes inserted at 4 and 7 turn yyyyMMdd into yyyy/MM/dd.
        Assert.Equal(Now.AddDays(MYChk.Encoding.Limit_Day).ToString("yyyyMMdd").Insert(4, "/").Insert(7, "/"), enc.MYKigen_Get())
        Assert.True(enc.MYKidouChk())
    End Sub

    <Fact>
    Public Sub CheckRefusesPastOrBrokenDate()
        ClearKey()
        Assert.Equal("", enc.MYKigen_Get())

        StoreValue(enc.EncryptString(Now.AddDays(-1).ToString("yyyyMMdd")))
        Assert.False(enc.MYKidouChk())

        ' Text that cannot be decrypted must be refused rather than thrown on.
        StoreValue("broken")
        Assert.False(enc.MYKidouChk())
    End Sub

End Class
