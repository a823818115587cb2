' Uses DLLAzure as a calling program does.
' Arguments: a text, a password to encrypt it with, then key names from key_setting.
Module Program
    Sub Main(args As String())
        Dim azure As New DLL_Azure.clsAzure
        Console.WriteLine("bTestAzureConn: " & azure.bTestAzureConn())

        Dim encrypted = azure.AES_Encrypt(args(0), args(1))
        Console.WriteLine("AES_Encrypt: " & encrypted)
        Console.WriteLine("AES_Decrypt: " & azure.AES_Decrypt(encrypted, args(1)))

        For Each keyName In args.Skip(2)
            Console.WriteLine("sGetPrimaryKey(" & keyName & "): " & azure.sGetPrimaryKey(keyName))
            azure.bIncreasePrimaryKey(keyName)
        Next
    End Sub
End Module
