''' <summary>
''' Exits with 1 when MYKidouChk refuses and 2 when no argument is given; otherwise prints the first
''' argument encrypted by EncryptString and restored by DecryptString, returning 0.
''' </summary>
Module Program

    Function Main(ByVal args() As String) As Integer
        Dim enc As New MYChk.Encoding()

        '起動チェック
        Dim ok As Boolean = enc.MYKidouChk()
        Console.WriteLine("May start: " & ok)
        ' Printed before the exit check, so the date shows even when starting is refused.
        Console.WriteLine("Expiry date: " & enc.MYKigen_Get())
        If Not ok Then Return 1

        If args.Length = 0 Then
            Console.WriteLine("Usage: dotnet run --project example -- ""text""")
            Return 2
        End If

        '暗号化して元に戻す
        Dim encStr As String = enc.EncryptString(args(0))
        Console.WriteLine("Encrypted: " & encStr)
        Console.WriteLine("Decrypted: " & enc.DecryptString(encStr))
        Return 0
    End Function

End Module
