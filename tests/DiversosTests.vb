''' <summary>
''' Groups monitor operations that fit nowhere else: SQL query results, how an SQL error reaches the
''' caller, the release history and the vehicle log. Each test seeds or calls, then reads the result
''' back.
''' </summary>
<Collection("Site")>
Public Class DiversosTests

    Private ReadOnly monitor As New WebServiceMonitor()

    <Fact>
    Public Sub ControleConsultasReturnsOnlyTheRowsAndColumnsOfItsOwnQuery()
        Consultar("INSERT INTO Empresas (CNPJ, Razao, Cidade) VALUES ('83000000000183', 'CONSULTA', 'LAPA')")
        Assert.Equal({"CONSULTA"}, Consultar("SELECT Razao FROM Empresas WHERE CNPJ = '83000000000183'").Rows(0).ItemArray)
        Dim segunda As DataTable = Consultar("SELECT Cidade FROM Empresas WHERE CNPJ = '83000000000183'")
        Assert.Equal({"LAPA"}, segunda.Rows.Cast(Of DataRow).Single().ItemArray)
        Assert.NotEqual("", segunda.TableName)
        Assert.Contains("<Cidade>LAPA</Cidade>", Soap("Acionar.asmx", "ControleConsultas", "<ComandoSQL>SELECT Cidade FROM Empresas WHERE CNPJ = '83000000000183'</ComandoSQL>"))
    End Sub

    <Fact>
    Public Sub AnSqlErrorReachesTheCallerAsItsMessage()
        ' INACTIVE with an empty Acao produces SQL the database rejects. The database's message is
        ' returned in RetornoSQL instead of being thrown.
        Dim resposta As Ws_Licenca = monitor.ControleLicenca("INACTIVE", New Ws_Licenca With {.Codigo = "1", .Acao = ""})
        Assert.Contains("syntax error", resposta.RetornoSQL)
    End Sub

    <Fact>
    Public Sub ControleLiberacaoConsultsAndMarksThePendingReleasesAsExecuted()
        ' One release is already executed and one is pending, so Consultar must list both with
        ' their flags.
        Consultar("INSERT INTO Liberacao_Historico (CNPJ, DataBloqueio, CodigoLiberacao, Usuario, DataHora, Executada) VALUES " &
                  "('84000000000184', '2026-11-30', '111', 'ana', '2026-11-01 10:00:00', 1), ('84000000000184', '2026-12-30', '222', 'ana', '2026-12-01 10:00:00', 0)")
        Dim consulta As New WsLiberacao With {.CNPJ = "84000000000184", .Funcao = FuncaoLiberacao.Consultar}
        Dim antes As List(Of WsLiberacao) = monitor.ControleLiberacao(consulta)
        ' Rows are listed newest first: 222 before 111.
        Assert.Equal({"222 False", "111 True"}, antes.Select(Function(l) l.CodigoLiberacao & " " & l.Executada))
        ' Atualizar marks the pending release executed, recording the terminal and the current
        ' time.
        monitor.ControleLiberacao(New WsLiberacao With {.CNPJ = "84000000000184", .Funcao = FuncaoLiberacao.Atualizar, .ExecutadaTerminal = "CAIXA3"})
        Dim depois As WsLiberacao = monitor.ControleLiberacao(consulta).First()
        Assert.Equal({"222", "True", "CAIXA3"}, {depois.CodigoLiberacao, CStr(depois.Executada), depois.ExecutadaTerminal})
        Assert.Equal(Date.Today, CDate(depois.ExecutadaDataHora).Date)
    End Sub

    <Fact>
    Public Sub ControleVeiculoInsertsListsConsultsAndReturns()
        ' Inserir records a departure stamped with today and a KmSaida of 0 when none is sent.
        monitor.ControleVeiculo(New WsVeiculo With {.Funcao = FuncaoVeiculo.Inserir, .CodigoVeiculo = "7", .CodigoUsuario = "2", .Cidade = "ROLANDIA", .Valor = 35.5})
        Dim saida As WsVeiculo = monitor.ControleVeiculo(New WsVeiculo With {.Funcao = FuncaoVeiculo.Listar}).Single(Function(v) v.Cidade = "ROLANDIA")
        Assert.Equal({"7", "2", "0", "35.5"}, {saida.CodigoVeiculo, saida.CodigoUsuario, saida.KmSaida, CStr(saida.Valor)})
        Assert.Equal(Date.Today, CDate(saida.DataHoraSaida).Date)
        Assert.Equal("ROLANDIA", monitor.ControleVeiculo(New WsVeiculo With {.Funcao = FuncaoVeiculo.Consultar, .Codigo = saida.Codigo, .CodigoVeiculo = "7"}).Single().Cidade)
        ' Atualizar with only Codigo and Valor records the return: it replaces Valor, stamps
        ' DataHoraRetorno with today and leaves KmRetorno at 0.
        monitor.ControleVeiculo(New WsVeiculo With {.Funcao = FuncaoVeiculo.Atualizar, .Codigo = saida.Codigo, .Valor = 40})
        Dim retorno As WsVeiculo = monitor.ControleVeiculo(New WsVeiculo With {.Funcao = FuncaoVeiculo.Listar}).Single(Function(v) v.Codigo = saida.Codigo)
        Assert.Equal({"40", "0"}, {CStr(retorno.Valor), retorno.KmRetorno})
        Assert.Equal(Date.Today, CDate(retorno.DataHoraRetorno).Date)
    End Sub

End Class
