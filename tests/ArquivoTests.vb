''' <summary>
''' Drives the monitor's script, executor, file-list and XML operations against the test database,
''' then checks each result by reading the tables or files back. Roteiro writes a script file into
''' the data folder and registers it in Scripts, so each script test starts from a code that no
''' other test uses. The XML test creates its own month table first. It then checks the copy on
''' disk, the table rows, a SOAP call to the site and the failure log. The Site xUnit collection
''' keeps these tests from running in parallel with other classes in that collection.
''' </summary>
<Collection("Site")>
Public Class ArquivoTests

    Private ReadOnly monitor As New WebServiceMonitor()

    ''' <summary>
    ''' The GUID in N form gives each call its own file path. That path is then the key for reading
    ''' back the Codigo of the new row, which the insert does not supply. If no row matches, Rows(0)
    ''' throws, so a failed registration shows up here.
    ''' </summary>
    Private Shared Function Roteiro(ByVal ParamArray linhas As String()) As String
        Dim arquivo As String = Path.Combine(Servidores.Dados, Guid.NewGuid().ToString("N") & ".sql")
        File.WriteAllLines(arquivo, linhas)
        Consultar("INSERT INTO Scripts (Finalidade, Arquivo, Software, Autenticacao, Status, Inativo) VALUES ('Limpeza', '" & arquivo & "', 'SUPERLOJA', 'sim', 'Ativo', 0)")
        Return Consultar("SELECT Codigo FROM Scripts WHERE Arquivo = '" & arquivo & "'").Rows(0)(0).ToString()
    End Function

    <Fact>
    Public Sub ControleScriptConsultarBringsTheRowAndTheLinesOfItsFile()
        Dim codigo As String = Roteiro("DELETE FROM Caixa;", "VACUUM;")
        ' Consultar returns the Scripts row and the file's lines in their order. Inativo was
        ' inserted as 0 and is expected back as the text False.
        Dim script As WsScript = monitor.ControleScript(New WsScript With {.Codigo = codigo, .Funcao = FuncaoScript.Consultar})
        Assert.Equal({"Limpeza", "SUPERLOJA", "sim", "Ativo", "False"}, {script.Finalidade, script.Software, script.Autenticacao, script.Status, script.Inativo})
        Assert.Equal({"DELETE FROM Caixa;", "VACUUM;"}, script.Scripts)
        Dim atualizar As New WsScript With {.Codigo = codigo, .Funcao = FuncaoScript.Atualizar}
        ' Atualizar must return the same instance it was given; Assert.Same checks this by
        ' reference, not by value.
        Assert.Same(atualizar, monitor.ControleScript(atualizar))
    End Sub

    <Fact>
    Public Sub ControleExecutorRecordsTheStatusAndLoadsTheScriptLines()
        Dim codigo As String = Roteiro("UPDATE Produtos SET Ativo = 1;")
        ' INSERT writes a Scripts_Status row keyed by CNPJ. LOAD below needs only the Codigo to
        ' read that script file's lines.
        monitor.ControleExecutor("INSERT", New Ws_Executor With {.Codigo = codigo, .CNPJ = "81000000000181", .Status = "Executado", .Usuario = "ana"})
        Assert.Equal({codigo, "Executado", "ana"}, Consultar("SELECT Cod_Script, Status, Usuario FROM Scripts_Status WHERE CNPJ = '81000000000181'").Rows(0).ItemArray.Select(Function(v) v.ToString()))
        Assert.Equal({"UPDATE Produtos SET Ativo = 1;"}, monitor.ControleExecutor("LOAD", New Ws_Executor With {.Codigo = codigo}).Scripts)
    End Sub

    <Fact>
    Public Sub ControleCentralArquivosInsertsConsultsUpdatesAndDeletes()
        monitor.ControleCentralArquivos(New WsArquivo With {.Funcao = FuncaoArquivo.Inserir, .Nome = "Manual", .Link = "http://exemplo/manual.pdf", .Tipo = "PDF", .Login = "u", .Senha = "s"})
        ' Single by name needs exactly one listed entry called Manual, so the insert must add one
        ' row only.
        Dim arquivo As WsArquivo = monitor.ControleCentralArquivos(New WsArquivo With {.Funcao = FuncaoArquivo.Consultar}).Single(Function(a) a.Nome = "Manual")
        Assert.Equal({"http://exemplo/manual.pdf", "PDF", "u", "s"}, {arquivo.Link, arquivo.Tipo, arquivo.Login, arquivo.Senha})
        monitor.ControleCentralArquivos(New WsArquivo With {.Funcao = FuncaoArquivo.Atualizar, .Codigo = arquivo.Codigo, .Nome = "Manual 2", .Link = "http://exemplo/m2.pdf", .Tipo = "PDF", .Login = "u2", .Senha = "s2"})
        Assert.Equal("Manual 2", monitor.ControleCentralArquivos(New WsArquivo With {.Funcao = FuncaoArquivo.Consultar}).Single(Function(a) a.Codigo = arquivo.Codigo).Nome)
        monitor.ControleCentralArquivos(New WsArquivo With {.Funcao = FuncaoArquivo.Excluir, .Codigo = arquivo.Codigo})
        Assert.DoesNotContain(monitor.ControleCentralArquivos(New WsArquivo With {.Funcao = FuncaoArquivo.Consultar}), Function(a) a.Codigo = arquivo.Codigo)
    End Sub

    <Fact>
    Public Sub ControleXMLsSavesTheFileAndInsertsIntoTheTableOfItsMonth()
        Using conexao As New SqlClient.SqlConnection(Configuration.ConfigurationManager.ConnectionStrings("XMLs").ConnectionString)
            conexao.Open()
            ' The table is created before the call because the rows are expected in the table
            ' named from AnoMes: an AnoMes of 202612 lands in Mes202612.
            Call New SqlClient.SqlCommand("CREATE TABLE [dbo].[Mes202612] ([Codigo] INT IDENTITY(1,1) PRIMARY KEY, [CNPJ] NVARCHAR(30), [ConteudoArquivo] NVARCHAR(MAX), [NomeArquivo] NVARCHAR(100), [CaminhoArquivo] NVARCHAR(255))", conexao).ExecuteNonQuery()
        End Using
        ' Content of more than 6000 characters checks that the full text survives both on disk and
        ' in the NVARCHAR(MAX) column.
        Dim conteudo As String = "<NFe>" & New String("x"c, 6000) & "</NFe>"
        Dim xml As New Ws_XML With {.CNPJ = "82000000000182", .AnoMes = "202612", .Arquivo = conteudo, .Chave = "4126", .NomeArquivo = "4126-nfe.xml", .Caminho = "C:\XML"}
        Assert.True(monitor.ControleXMLs(xml))
        Assert.Equal(conteudo, File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "XMLs", "4126-nfe.xml")))
        ' ControleXMLs and Ws_FTP.Inserir each add a row, so the table must hold two identical
        ' rows. The NomeArquivo column is expected to hold the Chave, 4126, not the file name.
        Assert.True(Ws_FTP.Inserir(xml))
        Using conexao As New SqlClient.SqlConnection(Configuration.ConfigurationManager.ConnectionStrings("XMLs").ConnectionString)
            conexao.Open()
            Dim tabela As New DataTable
            tabela.Load(New SqlClient.SqlCommand("SELECT CNPJ, ConteudoArquivo, NomeArquivo, CaminhoArquivo FROM [XMLs].[dbo].[Mes202612]", conexao).ExecuteReader())
            Assert.Equal(2, tabela.Rows.Count)
            Assert.All(tabela.Rows.Cast(Of DataRow), Sub(linha) Assert.Equal({"82000000000182", conteudo, "4126", "C:\XML"}, linha.ItemArray))
        End Using

        ' Over SOAP, the file is expected under the site's src\XMLs folder. Fetching that path
        ' through the site is expected to give an empty body.
        Soap("Acionar.asmx", "ControleXMLs", "<ArquivoXML><AnoMes>202612</AnoMes><Arquivo>nota do site</Arquivo><NomeArquivo>site-nfe.xml</NomeArquivo></ArquivoXML>")
        Assert.Equal("nota do site", File.ReadAllText(Path.Combine(Servidores.Raiz, "src", "XMLs", "site-nfe.xml")))
        Assert.Equal("", Baixar("XMLs/site-nfe.xml"))

        ' The test creates no Mes190001 table. The call is expected to return False and to add an
        ' InserirXML line to Log.txt.
        xml.AnoMes = "190001"
        Assert.False(monitor.ControleXMLs(xml))
        Assert.Contains("Funcao InserirXML. Detalhes: ", File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Log", "Log.txt")))
    End Sub

End Class
