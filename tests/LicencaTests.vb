''' <summary>
''' Covers licences in three ways. ControleLicenca takes action strings: authentication, adding,
''' inactivating, clearing, deleting, the catalogue and requests. ControleLicencaListar lists free
''' licences. ControleLicencas is driven by FuncaoLicenca and keeps a history. CriarLicencas seeds a
''' company with five licences so that each refusal branch of AUTENTICAR has a row to hit, and
''' Codigo finds a licence by CNPJ and PC.
''' </summary>
<Collection("Site")>
Public Class LicencaTests

    Private ReadOnly monitor As New WebServiceMonitor()

    Private Function Licenca(ByVal funcao As String, ByVal cnpj As String, ByVal loja As String, ByVal pc As String, ByVal serial As String) As Ws_Licenca
        ' Every call sends the same IdTeamViewer so that authentication can be checked to store
        ' it.
        Return monitor.ControleLicenca(funcao, New Ws_Licenca With {.CNPJ = cnpj, .Loja = loja, .PC = pc, .Serial = serial, .IdTeamViewer = "123456"})
    End Function

    Private Shared Function Codigo(ByVal cnpj As String, ByVal pc As Integer) As String
        ' PC numbers are unique per CNPJ in the seeds, so Rows(0) is the single match.
        Return Consultar("SELECT Codigo FROM Empresas_Licencas WHERE CNPJ = '" & cnpj & "' AND PC = " & pc).Rows(0)(0).ToString()
    End Function

    Private Shared Sub CriarLicencas(ByVal cnpj As String)
        Consultar("INSERT INTO Empresas (CNPJ, CodigoLiberacao, DataBloqueio, Inativo) VALUES ('" & cnpj & "', '7777777777', '2027-05-01', 0)")
        ' PC 1 is free and PC 2 already holds SERIAL-PC2. PC 3 is inactive, and PC 4 is temporary
        ' with a past validity. PC 5 sits in store 9 and is the licence that acts as a module.
        Consultar("INSERT INTO Empresas_Licencas (CNPJ, Loja, PC, Serial, Descricao, Valor, Inativa, Temporaria, Validade) VALUES " &
                  "('" & cnpj & "', 1, 1, '', 'PDV', 10, 0, 0, NULL), ('" & cnpj & "', 1, 2, 'SERIAL-PC2', 'PDV', 10, 0, 0, NULL), " &
                  "('" & cnpj & "', 1, 3, '', 'PDV', 10, 1, 0, NULL), ('" & cnpj & "', 1, 4, '', 'PDV', 10, 0, 1, '2020-01-01'), " &
                  "('" & cnpj & "', 9, 5, '', 'MODULO FISCAL', 5, 0, 0, NULL)")
        ' The link makes PC 5's licence a module of PC 1's, which is why AUTENTICAR on PC 1 lists
        ' MODULO FISCAL.
        Consultar("INSERT INTO Empresas_Licencas_Modulos (Codigo, CodigoLicenca, CodigoModulo) VALUES (1, " & Codigo(cnpj, 1) & ", " & Codigo(cnpj, 5) & ")")
    End Sub

    <Fact>
    Public Sub AutenticarStoresTheSerialAndReturnsTheCompanyReleaseAndModules()
        CriarLicencas("70000000000170")
        ' Authenticating PC 1 returns its Codigo, the company's release code and date, and its
        ' module. It also stores the serial, the id and a timestamp on the row.
        Dim resposta As Ws_Licenca = Licenca("AUTENTICAR", "70000000000170", "1", "1", "SERIAL-PC1")
        Assert.Equal({"ok", Codigo("70000000000170", 1), "7777777777", "PDV", "1", "1"}, {resposta.RetornoSQL, resposta.Codigo, resposta.Liberacao, resposta.Descricao, resposta.Loja, resposta.PC})
        Assert.Equal(New Date(2027, 5, 1), CDate(resposta.DataLiberacao))
        Assert.Equal("MODULO FISCAL", resposta.ListaModulos.Single().Descricao)
        Dim gravada As DataRow = Consultar("SELECT Serial, IdTeamViewer, DataHoraAutenticao FROM Empresas_Licencas WHERE CNPJ = '70000000000170' AND PC = 1").Rows(0)
        Assert.Equal({"SERIAL-PC1", "123456"}, {gravada(0), gravada(1)})
        Assert.IsType(Of Date)(gravada(2))

        ' AUTENTICAREXISTENTE and CONSULTAR both accept a serial the PC already holds.
        Assert.Equal("ok", Licenca("AUTENTICAREXISTENTE", "70000000000170", "1", "1", "SERIAL-PC1").RetornoSQL)
        Assert.Equal("ok", Licenca("CONSULTAR", "70000000000170", "1", "2", "SERIAL-PC2").RetornoSQL)
    End Sub

    <Fact>
    Public Sub AutenticarRefusesEachCaseWithItsOwnMessage()
        CriarLicencas("71000000000171")
        Consultar("INSERT INTO Empresas (CNPJ, Inativo) VALUES ('71000000000271', 1)")
        ' Each case breaks exactly one rule: an empty CNPJ, Loja or PC, the serial ABC, an
        ' inactive company, a CNPJ with no licences, or store 2 with no licence. The rest are a
        ' serial owned by PC 2, a missing PC 8, the inactive PC 3, the expired PC 4, and PC 2 with
        ' a different serial.
        Dim casos As New Dictionary(Of String, String()) From {
            {"O CNPJ informado é inválido!", {"", "1", "1", "SERIAL-X"}},
            {"A Loja informada é inválida!", {"71000000000171", "", "1", "SERIAL-X"}},
            {"O PC informado é inválido!", {"71000000000171", "1", "", "SERIAL-X"}},
            {"O serial informado é inválido!", {"71000000000171", "1", "1", "ABC"}},
            {"O CNPJ informado está inativo!", {"71000000000271", "1", "1", "SERIAL-X"}},
            {"Não existe liberaçäo para esse CNPJ!", {"71000000000371", "1", "1", "SERIAL-X"}},
            {"Não existe liberaçäo para essa Loja!", {"71000000000171", "2", "1", "SERIAL-X"}},
            {"Esse serial já está sendo usado no PC [2] do CNPJ [71000000000171] Loja [1]!", {"71000000000171", "1", "1", "SERIAL-PC2"}},
            {"Não existe liberaçäo para esse PC!", {"71000000000171", "1", "8", "SERIAL-X"}},
            {"A licença desse PC encontra-se inativa!", {"71000000000171", "1", "3", "SERIAL-X"}},
            {"Licença temporária vencida!", {"71000000000171", "1", "4", "SERIAL-X"}},
            {"O PC [2] já está autenticado com outro serial!", {"71000000000171", "1", "2", "SERIAL-X"}}}
        For Each caso As KeyValuePair(Of String, String()) In casos
            Dim resposta As Ws_Licenca = Licenca("AUTENTICAR", caso.Value(0), caso.Value(1), caso.Value(2), caso.Value(3))
            ' Every refusal must carry its own message and the same fixed Liberacao value.
            Assert.Equal({caso.Key, "00000000000"}, {resposta.RetornoSQL, resposta.Liberacao})
        Next
        ' An empty serial hits the serial message. No refusal may write a serial, so PC 1's stays
        ' empty.
        Assert.Equal("O serial informado é inválido!", Licenca("AUTENTICAR", "71000000000171", "1", "1", "").RetornoSQL)
        Assert.Equal("", Consultar("SELECT Serial FROM Empresas_Licencas WHERE CNPJ = '71000000000171' AND PC = 1").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub ControleLicencaListarGivesTheLicencesWithNoSerialYet()
        CriarLicencas("72000000000172")
        ' Only licences with an empty serial are listed, so PC 2 is left out while the inactive
        ' and expired ones stay. Each carries the company's release code.
        Dim livres As List(Of Ws_Licenca) = monitor.ControleLicencaListar("72000000000172")
        Assert.Equal({"1", "3", "4", "5"}, livres.Select(Function(l) l.PC).OrderBy(Function(p) p))
        Assert.All(livres, Sub(l) Assert.Equal("7777777777", l.Liberacao))
    End Sub

    <Fact>
    Public Sub ControleLicencaAddsInactivatesClearsAndDeletesCompanyLicences()
        Dim nova As New Ws_Licenca With {.CNPJ = "73000000000173", .Loja = "1", .Descricao = "PDV", .Valor = 99, .PC = "1"}
        ' INACTIVE with Acao 1 sets Inativa, and CLEAR empties the serial set just before. Valor
        ' is stored with two decimals, so 99 reads back as 99.00.
        Assert.Equal("ok", monitor.ControleLicenca("ADD", nova).RetornoSQL)
        Dim codigoLicenca As String = Codigo("73000000000173", 1)
        Consultar("UPDATE Empresas_Licencas SET Serial = 'S1' WHERE Codigo = " & codigoLicenca)
        Assert.Equal("ok", monitor.ControleLicenca("INACTIVE", New Ws_Licenca With {.Codigo = codigoLicenca, .Acao = "1"}).RetornoSQL)
        Assert.Equal("ok", monitor.ControleLicenca("CLEAR", New Ws_Licenca With {.Codigo = codigoLicenca}).RetornoSQL)
        Assert.Equal({"PDV", "99.00", "True", ""}, Consultar("SELECT Descricao, Valor, Inativa, Serial FROM Empresas_Licencas WHERE Codigo = " & codigoLicenca).Rows(0).ItemArray.Select(Function(v) v.ToString()))
        Assert.Equal("ok", monitor.ControleLicenca("DELETE", New Ws_Licenca With {.Codigo = codigoLicenca}).RetornoSQL)
        Assert.Equal(0, Consultar("SELECT Codigo FROM Empresas_Licencas WHERE Codigo = " & codigoLicenca).Rows.Count)
    End Sub

    <Fact>
    Public Sub ControleLicencaInsertsAndUpdatesTheLicenceCatalogue()
        ' INSERT and UPDATE act on the Licencas catalogue, not on company licences. UPDATE also
        ' takes Inativa as the text True.
        Assert.Equal("ok", monitor.ControleLicenca("INSERT", New Ws_Licenca With {.Descricao = "RETAGUARDA", .Valor = 45, .IdSuperLogica = "31"}).RetornoSQL)
        Dim codigoLicenca As String = Consultar("SELECT Codigo FROM Licencas WHERE Descricao = 'RETAGUARDA'").Rows(0)(0).ToString()
        Assert.Equal("ok", monitor.ControleLicenca("UPDATE", New Ws_Licenca With {.Codigo = codigoLicenca, .Descricao = "RETAGUARDA WEB", .Valor = 50, .IdSuperLogica = "32", .Inativa = "True"}).RetornoSQL)
        Assert.Equal({"RETAGUARDA WEB", "50.00", "32", "True"}, Consultar("SELECT Descricao, Valor, IdSuperLogica, Inativa FROM Licencas WHERE Codigo = " & codigoLicenca).Rows(0).ItemArray.Select(Function(v) v.ToString()))
    End Sub

    <Fact>
    Public Sub ControleLicencaSolicitationRecordsTheLicencesOnceWhilePending()
        CriarLicencas("74000000000174")
        ' A request writes one Pendente history row per company licence, five here. All share the
        ' returned SequenciaSolicitacao, with Acao Manter and the requester.
        Dim pedido As Ws_Licenca = monitor.ControleLicenca("SOLICITATION", New Ws_Licenca With {.CNPJ = "74000000000174", .Solicitante = "joao"})
        Assert.Equal("ok", pedido.RetornoSQL)
        Dim historico As DataTable = Consultar("SELECT Sequencia, Acao, Solicitante FROM Empresas_Licencas_Historico WHERE CNPJ = '74000000000174' AND Situacao = 'Pendente'")
        Assert.Equal(5, historico.Rows.Count)
        Assert.All(historico.Rows.Cast(Of DataRow), Sub(r) Assert.Equal({pedido.SequenciaSolicitacao, "Manter", "joao"}, r.ItemArray.Select(Function(v) v.ToString())))
        ' While that request is pending, a second one is answered with Pendente instead of ok and
        ' adds no rows.
        Assert.Equal("Pendente", monitor.ControleLicenca("SOLICITATION", New Ws_Licenca With {.CNPJ = "74000000000174", .Solicitante = "joao"}).RetornoSQL)
    End Sub

    <Fact>
    Public Sub ControleLicencasWritesEachActionToTheHistory()
        Dim cnpj As String = "75000000000175"
        ' Each call gets the same CNPJ, user and computer. The caller's lambda fills only the
        ' fields that action needs.
        Dim acao = Function(funcao As FuncaoLicenca, preencher As Action(Of WsLicenca)) As List(Of WsLicenca)
                       Dim licenca As New WsLicenca With {.CNPJ = cnpj, .Funcao = funcao, .Usuario = "ana", .Computador = "PC-ANA"}
                       preencher(licenca)
                       Return monitor.ControleLicencas(licenca)
                   End Function
        acao(FuncaoLicenca.LojaInserir, Sub(l) l.NomeLoja = "MATRIZ")
        acao(FuncaoLicenca.LojaInserir, Sub(l) l.NomeLoja = "FILIAL")
        ' Stores are numbered per CNPJ in insertion order, 1 then 2.
        Assert.Equal({"1 MATRIZ", "2 FILIAL"}, Consultar("SELECT CodigoLoja, Nome FROM Empresas_Lojas WHERE CNPJ = '" & cnpj & "' ORDER BY CodigoLoja").Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString() & " " & r(1).ToString()))
        acao(FuncaoLicenca.Inserir, Sub(l)
                                        l.Loja = "1" : l.PC = "1" : l.Descricao = "PDV" : l.Valor = 50 : l.Observacao = "caixa"
                                    End Sub)

        ' An empty Loja lists all licences. NomeLoja comes from the store whose CodigoLoja
        ' matches, here MATRIZ.
        Dim listada As WsLicenca = acao(FuncaoLicenca.Listar, Sub(l) l.Loja = "").Single()
        Assert.Equal({"MATRIZ", "PDV", "1", "1", "caixa", "50"}, {listada.NomeLoja, listada.Descricao, listada.Loja, listada.PC, listada.Observacao, CStr(listada.Valor)})
        Dim codigoLicenca As String = listada.Codigo
        ' Consultar by Codigo is expected to return an empty list for this licence.
        Assert.Empty(acao(FuncaoLicenca.Consultar, Sub(l) l.Codigo = codigoLicenca))

        acao(FuncaoLicenca.Atualizar, Sub(l)
                                          l.Codigo = codigoLicenca : l.Descricao = "PDV 2" : l.Valor = 60 : l.Observacao = "balcao"
                                      End Sub)
        ' The serial is set directly so that Zerar has something to clear.
        Consultar("UPDATE Empresas_Licencas SET Serial = 'S9' WHERE Codigo = " & codigoLicenca)
        acao(FuncaoLicenca.Inativar, Sub(l) l.Codigo = codigoLicenca)
        Assert.Equal("True", Consultar("SELECT Inativa FROM Empresas_Licencas WHERE Codigo = " & codigoLicenca).Rows(0)(0).ToString())
        acao(FuncaoLicenca.Ativar, Sub(l) l.Codigo = codigoLicenca)
        acao(FuncaoLicenca.Zerar, Sub(l) l.Codigo = codigoLicenca)
        ' Ativar undoes Inativar and Zerar empties the serial, while the values from Atualizar
        ' stay.
        Assert.Equal({"PDV 2", "60.00", "balcao", "False", ""}, Consultar("SELECT Descricao, Valor, Observacao, Inativa, Serial FROM Empresas_Licencas WHERE Codigo = " & codigoLicenca).Rows(0).ItemArray.Select(Function(v) v.ToString()))
        Dim filial As String = Consultar("SELECT Codigo FROM Empresas_Lojas WHERE Nome = 'FILIAL'").Rows(0)(0).ToString()
        acao(FuncaoLicenca.LojaAtulizar, Sub(l)
                                             l.CodigoLoja = filial : l.NomeLoja = "FILIAL 2" : l.ObsLoja = "centro"
                                         End Sub)
        Assert.Equal({"FILIAL 2", "centro"}, Consultar("SELECT Nome, Observacao FROM Empresas_Lojas WHERE Codigo = " & filial).Rows(0).ItemArray)
        ' LojaExcluir removes FILIAL and Excluir removes the licence, so no licences and one store
        ' remain.
        acao(FuncaoLicenca.LojaExcluir, Sub(l) l.CodigoLoja = filial)
        acao(FuncaoLicenca.Excluir, Sub(l) l.Codigo = codigoLicenca)
        Assert.Equal(0, Consultar("SELECT Codigo FROM Empresas_Licencas WHERE CNPJ = '" & cnpj & "'").Rows.Count)
        Assert.Equal(1, Consultar("SELECT Codigo FROM Empresas_Lojas WHERE CNPJ = '" & cnpj & "'").Rows.Count)

        Dim historico As List(Of WsLicenca) = acao(FuncaoLicenca.Historico, Sub(l) l.Loja = "")
        ' Of the 11 history entries, exactly these five carry a licence action, and the remaining
        ' six read back as Listar. Every entry keeps the user and computer of its call.
        Assert.Equal(11, historico.Count)
        Assert.Equal({FuncaoLicenca.Inserir, FuncaoLicenca.Inativar, FuncaoLicenca.Ativar, FuncaoLicenca.Zerar, FuncaoLicenca.Excluir}.OrderBy(Function(f) f),
                     historico.Select(Function(h) h.Funcao).Where(Function(f) f <> FuncaoLicenca.Listar).OrderBy(Function(f) f))
        Assert.All(historico, Sub(h) Assert.Equal({"ana", "PC-ANA"}, {h.Usuario, h.Computador}))
    End Sub

End Class
