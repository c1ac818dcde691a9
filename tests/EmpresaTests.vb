''' <summary>
''' Exercises the company registry through ControleEmpresa, whose Funcao picks insert, update,
''' inactivate, consult or list, and through ControlePacote. ControleEmpresa always answers with a
''' list. Writes return a single element carrying RetornoSQL, and Consultar for an unknown CNPJ
''' returns an empty list. ControlePacote stores what a station sends and answers with the stored
''' company and a station code.
''' </summary>
<Collection("Site")>
Public Class EmpresaTests

    Private ReadOnly ws As New WebServiceMonitor()

    Private Function Empresa(ByVal cnpj As String, ByVal funcao As FuncaoEmpresa) As WsEmpresa
        Return New WsEmpresa With {.CNPJ = cnpj, .Funcao = funcao}
    End Function

    <Fact>
    Public Sub ControleEmpresaInsertsThenConsultsAndListsWithDaysToBlock()
        Dim primeira As WsEmpresa = Empresa("11111111000111", FuncaoEmpresa.Inserir)
        primeira.Razao = "PRIMEIRA" : primeira.DiaVencimento = 15 : primeira.softTEF = True
        Assert.Equal("ok", ws.ControleEmpresa(primeira).Single().RetornoSQL)
        Dim segunda As WsEmpresa = Empresa("22222222000122", FuncaoEmpresa.Inserir)
        segunda.Razao = "SEGUNDA"
        Assert.Equal("ok", ws.ControleEmpresa(segunda).Single().RetornoSQL)
        ' With DataBloqueio five days ahead, LiberacaoDiasBloqueio is 5. A company with no
        ' DataBloqueio counts the days to the default date built in the assertion, which gives a
        ' negative number.
        Consultar("UPDATE Empresas SET DataBloqueio = '" & Date.Today.AddDays(5).ToString("yyyy-MM-dd") & "' WHERE CNPJ = '11111111000111'")

        Dim lista As List(Of WsEmpresa) = ws.ControleEmpresa(Empresa(Nothing, FuncaoEmpresa.Listar))
        Dim lida As WsEmpresa = lista.Single(Function(e) e.CNPJ = "11111111000111")
        Assert.Equal({"PRIMEIRA", "15", "True", "5"}, {lida.Razao, CStr(lida.DiaVencimento), CStr(lida.softTEF), CStr(lida.LiberacaoDiasBloqueio)})
        Assert.Equal((New Date(2000, 1, 1) - Date.Today).Days, lista.Single(Function(e) e.CNPJ = "22222222000122").LiberacaoDiasBloqueio)

        Assert.Equal("SEGUNDA", ws.ControleEmpresa(Empresa("22222222000122", FuncaoEmpresa.Consultar)).Single().Razao)
        ' An unknown CNPJ gives an empty list, not an error.
        Assert.Empty(ws.ControleEmpresa(Empresa("99999999000199", FuncaoEmpresa.Consultar)))
    End Sub

    <Fact>
    Public Sub ControleEmpresaUpdatesAndInactivates()
        ws.ControleEmpresa(Empresa("33333333000133", FuncaoEmpresa.Inserir))
        Dim alterada As WsEmpresa = Empresa("33333333000133", FuncaoEmpresa.Atualizar)
        alterada.Razao = "NOVA RAZAO" : alterada.EnderecoCidade = "CURITIBA" : alterada.DiaVencimento = 20 : alterada.softStore = True
        Assert.Equal("ok", ws.ControleEmpresa(alterada).Single().RetornoSQL)
        Dim excluida As WsEmpresa = Empresa("33333333000133", FuncaoEmpresa.Excluir)
        ' Excluir with Inativo set only inactivates: Consultar still finds the row, now with
        ' Inativo True.
        excluida.Inativo = True
        Assert.Equal("ok", ws.ControleEmpresa(excluida).Single().RetornoSQL)

        Dim lida As WsEmpresa = ws.ControleEmpresa(Empresa("33333333000133", FuncaoEmpresa.Consultar)).Single()
        Assert.Equal({"NOVA RAZAO", "CURITIBA", "20", "True", "True"}, {lida.Razao, lida.EnderecoCidade, CStr(lida.DiaVencimento), CStr(lida.softStore), CStr(lida.Inativo)})
    End Sub

    <Fact>
    Public Sub ControlePacoteStoresVersionAndNFCeAndFindsTheStationByItsMac()
        Dim cadastro As WsEmpresa = Empresa("44444444000144", FuncaoEmpresa.Inserir)
        cadastro.Razao = "LOJA PACOTE"
        ws.ControleEmpresa(cadastro)
        Dim enviada As WsEmpresa = Empresa("44444444000144", FuncaoEmpresa.Consultar)
        enviada.MonitorVersao = "3.1.0" : enviada.softSuperLoja = True : enviada.NomeComputador = "CAIXA1" : enviada.IndiceINI = "7"
        enviada.lstNFCe.Add(New WsNFCe With {.Numero = "15", .Serie = "1", .Valor = 12.5, .Situacao = "Autorizada"})
        enviada.lstPlacasRede.Add(New WsPlacaRede With {.MAC = "00-11-22-33-44-55", .Descricao = "Ethernet"})
        enviada.lstPlacasRede.Add(New WsPlacaRede With {.MAC = "66-77-88-99-AA-BB", .Descricao = "Wi-Fi"})

        ' The reply carries the stored Razao, echoes IndiceINI and assigns a positive station
        ' code.
        Dim pacote As WsPacote = ws.ControlePacote(New WsPacote With {.Empresa = enviada})
        Assert.Equal({"LOJA PACOTE", "7"}, {pacote.Empresa.Razao, pacote.Empresa.IndiceINI})
        Dim estacao As Integer = pacote.Empresa.EstacaoCodigo
        Assert.True(estacao > 0)

        ' The second package shares only one MAC with the first, and that is enough for it to
        ' resolve to the same station.
        Dim outra As WsEmpresa = Empresa("44444444000144", FuncaoEmpresa.Consultar)
        outra.NomeComputador = "CAIXA1" : outra.MonitorVersao = "3.1.0"
        outra.lstPlacasRede.Add(New WsPlacaRede With {.MAC = "66-77-88-99-AA-BB"})
        Assert.Equal(estacao, ws.ControlePacote(New WsPacote With {.Empresa = outra}).Empresa.EstacaoCodigo)

        Dim lida As WsEmpresa = ws.ControleEmpresa(Empresa("44444444000144", FuncaoEmpresa.Consultar)).Single()
        Assert.Equal("3.1.0", lida.MonitorVersao)
        Assert.NotEqual("", lida.UltimoEnvio)
        Dim nfce As WsNFCe = lida.lstNFCe.Single()
        Assert.Equal({"44444444000144", "15", "1", "12.5", "Autorizada"}, {nfce.CNPJ, nfce.Numero, nfce.Serie, CStr(nfce.Valor), nfce.Situacao})
        ' Both network cards are stored, each tagged with the computer name sent as NomeWindows.
        Assert.Equal({"00-11-22-33-44-55", "66-77-88-99-AA-BB"}, lida.lstPlacasRede.Select(Function(p) p.MAC).OrderBy(Function(m) m).ToArray())
        Assert.Equal("CAIXA1", lida.lstPlacasRede.First().NomeWindows)
    End Sub

    <Fact>
    Public Sub ControleEmpresaOverSoapListsTheCompaniesItInserted()
        ' Over SOAP, Funcao is sent as the enum member's name.
        Soap("Acionar.asmx", "ControleEmpresa", "<empresaUp><CNPJ>55555555000155</CNPJ><Razao>PELO SITE</Razao><Funcao>Inserir</Funcao></empresaUp>")
        Dim resposta As String = Soap("Acionar.asmx", "ControleEmpresa", "<empresaUp><Funcao>Listar</Funcao></empresaUp>")
        Assert.Contains("<CNPJ>55555555000155</CNPJ>", resposta)
        Assert.Contains("<Razao>PELO SITE</Razao>", resposta)
    End Sub

End Class
