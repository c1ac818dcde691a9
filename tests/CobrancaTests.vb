''' <summary>
''' Checks the billing sync. Cobrancas writes the JSON files that the billing HTTP listener serves
''' from its data folder, and Boleto and Sacado build the charge and payer records in them. The
''' monitor's UPDATE and LIST actions read that data and write the results into the database.
''' </summary>
<Collection("Site")>
Public Class CobrancaTests

    Private ReadOnly monitor As New WebServiceMonitor()

    Private Shared Sub Cobrancas(ByVal arquivo As String, ByVal json As String)
        File.WriteAllText(Path.Combine(Servidores.Dados, "superlogica", arquivo), json)
    End Sub

    Private Shared Function Boleto(ByVal documento As String, ByVal vencimento As String) As String
        ' Slashes are escaped as \/, which JSON allows. The due date is in month/day/year order
        ' and is expected back in the database as the matching date.
        Return "{""fl_status_recb"":""0"",""vl_emitido_recb"":""100.00"",""valorcorrigido"":""104.50"",""id_recebimento_recb"":""" & documento &
               """,""dt_vencimento_recb"":""" & vencimento & """,""diasatraso"":""12"",""link_2via"":""https:\/\/boletos.exemplo\/" & documento & """,""st_status"":""aberto""}"
    End Function

    Private Shared Function Sacado(ByVal cnpj As String, ByVal ParamArray boletos As String()) As String
        ' Every payer gets id_sacado_sac 1. The stored rows are keyed by the formatted st_cgc_sac
        ' instead.
        Return "{""st_nome_sac"":""CLIENTE"",""recebimento"":[" & String.Join(",", boletos) & "],""st_cgc_sac"":""" & cnpj & """,""id_sacado_sac"":""1""}"
    End Function

    <Fact>
    Public Sub ControleInadimplentesUpdateStoresTheChargesAndReleasesWhoPaid()
        Cobrancas("inadimplencia.json", "[" & Sacado("85000000000185", Boleto("501", "11\/20\/2026"), Boleto("502", "12\/01\/2026")) & "," & Sacado("86000000000186", Boleto("601", "11\/25\/2026")) & "]")
        ' The first sync stores one Empresas_Inadimplentes row per charge, three in all, under the
        ' formatted CNPJ.
        Assert.Equal("ok", monitor.ControleInadimplentes("UPDATE", New Ws_Inadimplente()).RetornoSQL)
        Dim linhas As DataTable = Consultar("SELECT CNPJ, Documento, Vencimento, DiasAtarso, ValorOriginal, ValorCorrigido, Link FROM Empresas_Inadimplentes ORDER BY Documento")
        Assert.Equal({"85.000.000/0001-85 501", "85.000.000/0001-85 502", "86.000.000/0001-86 601"}, linhas.Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString() & " " & r(1).ToString()))
        Assert.Equal({"2026-11-20", "12", "100.00", "104.50", "https://boletos.exemplo/501"},
                     {CDate(linhas.Rows(0)(2)).ToString("yyyy-MM-dd"), linhas.Rows(0)(3).ToString(), linhas.Rows(0)(4).ToString(), linhas.Rows(0)(5).ToString(), linhas.Rows(0)(6).ToString()})

        ' The second feed drops charge 501 and the whole payer 86000000000186. Rows missing from
        ' the feed are deleted. Only the payer that vanished gets a Pendente Liberacao_Auto row,
        ' dated from its charge, because 85000000000185 still owes 502.
        Cobrancas("inadimplencia.json", "[" & Sacado("85000000000185", Boleto("502", "12\/01\/2026")) & "]")
        Assert.Equal("ok", monitor.ControleInadimplentes("UPDATE", New Ws_Inadimplente()).RetornoSQL)
        Assert.Equal({"502"}, Consultar("SELECT Documento FROM Empresas_Inadimplentes").Rows.Cast(Of DataRow).Select(Function(r) r(0)))
        Dim liberada As DataRow = Consultar("SELECT CNPJ, Documento, DataBloqueio, Situacao FROM Liberacao_Auto").Rows.Cast(Of DataRow).Single()
        Assert.Equal({"86.000.000/0001-86", "601", "2026-11-25", "Pendente"}, {liberada(0).ToString(), liberada(1).ToString(), CDate(liberada(2)).ToString("yyyy-MM-dd"), liberada(3).ToString()})
    End Sub

    <Fact>
    Public Sub ControleLicencaListReadsTheSubscriptionsOfTheClient()
        ' The listener filters recorrencias.json by the client id 41 sent as CLIENTES. LIST
        ' answers ok and writes nothing to Empresas_Licencas.
        Cobrancas("recorrencias.json", "[{""id_sacado_sac"":""41"",""id_produto_prd"":""9"",""st_descricao_prd"":""PDV"",""total"":""100"",""st_qntd_mens"":""2"",""st_valor_mens"":""50""}]")
        Dim resposta As Ws_Licenca = monitor.ControleLicenca("LIST", New Ws_Licenca With {.CNPJ = "87000000000187", .IdSuperLogica = "41"})
        Assert.Equal("ok", resposta.RetornoSQL)
        Assert.Equal(0, Consultar("SELECT Codigo FROM Empresas_Licencas WHERE CNPJ = '87000000000187'").Rows.Count)
    End Sub

End Class
