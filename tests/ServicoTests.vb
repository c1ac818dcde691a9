''' <summary>
''' Sends real SOAP requests to Service1.asmx on the site that the Site fixture starts. It checks
''' the HelloWorld reply, and that UploadFile stores decoded base64 under src/TransientStorage but
''' rejects a name that leads out of it.
''' </summary>
<Collection("Site")>
Public Class ServicoTests

    <Fact>
    Public Sub HelloWorldAnswersThroughTheSite()
        Assert.Contains("<HelloWorldResult>Hello World</HelloWorldResult>", Soap("Service1.asmx", "HelloWorld", ""))
    End Sub

    <Fact>
    Public Sub UploadFileWritesIntoTransientStorageAndRefusesNamesOutsideIt()
        Dim conteudo As String = Convert.ToBase64String(Text.Encoding.UTF8.GetBytes("conteudo"))
        Assert.Contains(">OK<", Soap("Service1.asmx", "UploadFile", "<bytes>" & conteudo & "</bytes><fileName>teste.txt</fileName>"))
        Assert.Equal("conteudo", File.ReadAllText(Path.Combine(Servidores.Raiz, "src", "TransientStorage", "teste.txt")))
        ' Baixar gives an empty string when the site refuses a download, so the stored file must
        ' not be served over HTTP.
        Assert.Equal("", Baixar("TransientStorage/teste.txt"))

        Assert.Contains("Nome de arquivo inválido.", Soap("Service1.asmx", "UploadFile", "<bytes>" & conteudo & "</bytes><fileName>../fora.txt</fileName>"))
        Assert.False(File.Exists(Path.Combine(Servidores.Raiz, "src", "fora.txt")))
    End Sub

End Class
