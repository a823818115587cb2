' Tests that change the Config file beside the DLL must not run beside tests that read it.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' The jobs that need no server: AES, and reading the Config file.
Public Class ConfigTests
    Private ReadOnly sConfig As String = Path.Combine(Path.GetDirectoryName(GetType(DLL_Azure.clsAzure).Assembly.Location), "Config")

    <Fact>
    Public Sub AesDecryptGivesBackTheEncryptedText()
        Dim azure As New DLL_Azure.clsAzure
        Dim encrypted = azure.AES_Encrypt("Grüße, 世界", "pass")
        Assert.NotEqual("", encrypted)
        Assert.DoesNotContain("Grüße", encrypted)
        Assert.Equal("Grüße, 世界", azure.AES_Decrypt(encrypted, "pass"))
    End Sub

    <Fact>
    Public Sub AesDecryptOfTextThatIsNotBase64GivesEmpty()
        Assert.Equal("", New DLL_Azure.clsAzure().AES_Decrypt("not base64!", "pass"))
    End Sub

    ' bTestAzureConn on a Config of this text (none for Nothing); the shipped Config is put back after.
    Private Function TestConnWith(text As String, ByRef after As String) As Boolean
        Dim shipped = File.ReadAllText(sConfig)
        Try
            If text Is Nothing Then File.Delete(sConfig) Else File.WriteAllText(sConfig, text)
            Return New DLL_Azure.clsAzure().bTestAzureConn()
        Finally
            If File.Exists(sConfig) Then after = File.ReadAllText(sConfig)
            File.WriteAllText(sConfig, shipped)
        End Try
    End Function

    <Fact>
    Public Sub TestConnIsFalseWithoutConfigFile()
        Assert.False(TestConnWith(Nothing, Nothing))
    End Sub

    <Fact>
    Public Sub ConfigWithoutTypeGetsTypeZeroAndWithoutLocationFails()
        Dim after As String = Nothing
        Assert.False(TestConnWith("<Config><setting><name>Other</name><value>1</value></setting></Config>", after))
        Dim written As New DataSet
        written.ReadXml(New StringReader(after))
        Assert.Equal("0", written.Tables("setting").Select("name = 'Type'")(0)("value").ToString())
    End Sub
End Class
