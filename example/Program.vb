' Calls the Security library the way a caller does and prints what comes back.
Module Program

    Sub Main()
        Dim secret As String = SkSecurity.SecurityAngo.EncryptString("Hello, Security", "my key")
        Console.WriteLine("encrypted: " & secret)
        Console.WriteLine("decrypted: " & SkSecurity.SecurityAngo.DecryptString(secret, "my key"))

        Dim calc As New ObraNex.ObraNex
        Console.WriteLine("1.25 + 2.5 = " & calc.cal_足算("1.25", "2.5", 2))
    End Sub

End Module
