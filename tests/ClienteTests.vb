''' <summary>
''' Covers company records through several entry points: the licence-code lookups, ControleCliente
''' of two services driven by action strings, NFC-e line upload, certificate storage and the version
''' check. Each test seeds rows directly, calls a service, then reads Empresas or related tables
''' back. Those reads show how values are normalised: names and cities upper-cased, e-mail
''' lower-cased, and CNPJ stored as 62.000.000/0002-62 for the digits 62000000000262. DELETE sets
''' Inativo instead of removing the row.
''' </summary>
<Collection("Site")>
Public Class ClienteTests

    Private ReadOnly monitor As New WebServiceMonitor()

    ''' <summary>
    ''' Razao doubles as Fantasia. UF is lower-case and Email upper-case so that LOAD shows the case
    ''' each one is stored in.
    ''' </summary>
    Private Shared Function Cliente(ByVal cnpj As String, ByVal razao As String) As Ws_Empresa
        Return New Ws_Empresa With {.CNPJ = cnpj, .Razao = razao, .Fantasia = razao, .Software = "SUPERLOJA", .Usuario = "ana", .Cidade = "Londrina", .UF = "pr",
            .Telefone = "4399", .Email = "LOJA@EXEMPLO.COM", .Revenda = "", .Endereco = "Rua A", .Numero = "1", .CEP = "86000", .Bairro = "Centro", .IdSuperLogica = "77"}
    End Function

    <Fact>
    Public Sub VerificarLicencaOfService1GivesEachCompanyItsOwnCode()
        ' Two companies with different codes prove that each lookup returns its own row and not
        ' just the first one.
        Consultar("INSERT INTO Empresas (CNPJ, CodigoLiberacao) VALUES ('60000000000160', '1111111111'), ('60000000000260', '2222222222')")
        Dim servico As New Service1()
        Assert.Equal("1111111111", servico.VerificarLicenca("60000000000160"))
        Assert.Equal("2222222222", servico.VerificarLicenca("60000000000260"))
        ' A CNPJ with no row still yields a fixed code rather than an error.
        Assert.Equal("0000000000", servico.VerificarLicenca("60000000000360"))
    End Sub

    <Fact>
    Public Sub VerificarLicencaOfAcionarGivesTheStoredCodeOrTheOneSent()
        Consultar("INSERT INTO Empresas (CNPJ, CodigoLiberacao) VALUES ('61000000000161', '3333333333'), ('61000000000261', '4444444444')")
        ' This version returns the stored code when the CNPJ exists. Otherwise it echoes the
        ' second argument, as in the 5555 case.
        Assert.Equal("3333333333", monitor.VerificarLicenca("61000000000161", "0"))
        Assert.Equal("4444444444", monitor.VerificarLicenca("61000000000261", "0"))
        Assert.Equal("5555", monitor.VerificarLicenca("61000000000361", "5555"))
    End Sub

    <Fact>
    Public Sub ControleClienteOfVelvilinInsertsUpdatesLoadsAndDeletes()
        Dim servico As New WebServiceVELVILIN()
        ' The certificate is seeded under the formatted CNPJ, yet LOAD below finds it from bare
        ' digits, so the lookup matches on the formatted form.
        Consultar("INSERT INTO Certificados (CNPJ, Arquivo, Validade) VALUES ('62.000.000/0001-62', 'certificado.pfx', '2027-01-31')")
        Assert.Equal("ok", servico.ControleCliente("INSERT", Cliente("62000000000162", "Velvilin Um")).RetornoSQL)
        Assert.Equal("ok", servico.ControleCliente("INSERT", Cliente("62000000000262", "Velvilin Dois")).RetornoSQL)
        Dim alterado As Ws_Empresa = Cliente("62000000000162", "Velvilin Alterada")
        alterado.Alteracao = "15/12/2026"
        Assert.Equal("ok", servico.ControleCliente("UPDATE", alterado).RetornoSQL)

        Dim carregado As Ws_Empresa = servico.ControleCliente("LOAD", New Ws_Empresa With {.CNPJ = "62000000000162"})
        Assert.Equal({"ok", "VELVILIN ALTERADA", "LONDRINA", "loja@exemplo.com", "77"}, {carregado.RetornoSQL, carregado.Razao, carregado.Cidade, carregado.Email, carregado.IdSuperLogica})
        ' The inclusion stamp ends with the upper-cased user who inserted the record.
        Assert.EndsWith(" - ANA", carregado.Inclusao)
        Assert.Equal({"True", "certificado.pfx", "2027-01-31"}, {carregado.CertificadoDigital.Retorno, carregado.CertificadoDigital.Arquivo, carregado.CertificadoDigital.Validade})
        Assert.Equal("VELVILIN DOIS", servico.ControleCliente("LOAD", New Ws_Empresa With {.CNPJ = "62000000000262"}).Razao)

        Assert.Equal("ok", servico.ControleCliente("DELETE", New Ws_Empresa With {.CNPJ = "62000000000262"}).RetornoSQL)
        Assert.Equal("True", Consultar("SELECT Inativo FROM Empresas WHERE CNPJ = '62.000.000/0002-62'").Rows(0)(0).ToString())
    End Sub

    <Fact>
    Public Sub ControleClienteOfAcionarInsertsUpdatesLoadsAndDeletes()
        Dim primeiro As Ws_Empresa = Cliente("63000000000163", "Acionar Um")
        primeiro.TefSolucao = Ws_Empresa.SolucaoTEF.SitefWeb : primeiro.softSysPDV = True : primeiro.TefSite = "tef.exemplo"
        Assert.Equal("ok", monitor.ControleCliente("INSERT", primeiro).RetornoSQL)
        ' The apostrophe in D'Dois must survive both the insert and LOAD, coming back upper-cased.
        Assert.Equal("ok", monitor.ControleCliente("INSERT", Cliente("63000000000263", "Acionar D'Dois")).RetornoSQL)
        Dim alterado As Ws_Empresa = Cliente("63000000000163", "Acionar D'Alterada")
        alterado.TefSolucao = Ws_Empresa.SolucaoTEF.PayGoLocal : alterado.softSysPDV = True : alterado.softTEF = True
        Assert.Equal("ok", monitor.ControleCliente("UPDATE", alterado).RetornoSQL)

        Dim carregado As Ws_Empresa = monitor.ControleCliente("LOAD", New Ws_Empresa With {.CNPJ = "63000000000163"})
        ' UPDATE replaces the TEF choice and the flags. CertificadoDigital.Retorno is False
        ' because no certificate row exists for this CNPJ.
        Assert.Equal({"ok", "ACIONAR D'ALTERADA", "PayGoLocal", "True", "True", "False"},
                     {carregado.RetornoSQL, carregado.Razao, carregado.TefSolucao.ToString(), CStr(carregado.softSysPDV), CStr(carregado.softTEF), carregado.CertificadoDigital.Retorno})
        Assert.Equal("ACIONAR D'DOIS", monitor.ControleCliente("LOAD", New Ws_Empresa With {.CNPJ = "63000000000263"}).Razao)

        Assert.Equal("ok", monitor.ControleCliente("DELETE", New Ws_Empresa With {.CNPJ = "63000000000263"}).RetornoSQL)
        Assert.Equal("True", Consultar("SELECT Inativo FROM Empresas WHERE CNPJ = '63.000.000/0002-63'").Rows(0)(0).ToString())
    End Sub

    <Fact>
    Public Sub ControleNFCEsStoresTheLinesAndUpdatesTheCompany()
        Consultar("INSERT INTO Empresas (CNPJ) VALUES ('64000000000164')")
        ' After splitting on pipes, field 0 is empty, 1 is the CNPJ, 2 the software version, 8 the
        ' NFC-e number filled by {0}, and 10 the city. Field 14 goes to Certificado, 17 to
        ' TamanhoBanco and 19 to VersaoCliente. One line is sent per NFC-e, and all lines carry
        ' the same company data.
        Dim linha As String = "|64000000000164|2.5|2026-12-01|900|Autorizada|100|1|{0}|ok|MARINGA|PR|4433|nf@exemplo.com|2027-06-30|x|y|512MB|C:\Dados|2.4|CAIXA2"
        Assert.Equal("Sucesso", monitor.ControleNFCEs("64000000000164", {String.Format(linha, "31"), String.Format(linha, "32")}))
        Assert.Equal({"31", "32"}, Consultar("SELECT Numero_NFCe FROM Controle_NFCEs WHERE CNPJ = '64000000000164' ORDER BY Numero_NFCe").Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString()))
        Dim empresa As DataRow = Consultar("SELECT Cidade, VersaoSoftware, Certificado, TamanhoBanco, VersaoCliente FROM Empresas WHERE CNPJ = '64000000000164'").Rows(0)
        Assert.Equal({"MARINGA", "2.5", "2027-06-30", "512MB", "2.4"}, empresa.ItemArray.Select(Function(v) v.ToString()))

        ' A line whose field 1 is vazio uses a shorter layout with no NFC-e. Its city comes from
        ' field 5, Certificado from 10 and TamanhoBanco from 11, and both versions are 2.6.
        Assert.Equal("Sucesso", monitor.ControleNFCEs("64000000000164", {"|vazio|64000000000164|a|b|CASCAVEL|PR|4500|vazio@exemplo.com|2.6|2028-01-01|1GB|D:\Dados|2.6"}))
        empresa = Consultar("SELECT Cidade, VersaoSoftware, Certificado, TamanhoBanco, VersaoCliente FROM Empresas WHERE CNPJ = '64000000000164'").Rows(0)
        Assert.Equal({"CASCAVEL", "2.6", "2028-01-01", "1GB", "2.6"}, empresa.ItemArray.Select(Function(v) v.ToString()))
    End Sub

    <Fact>
    Public Sub ControleCertificadoInsertsANewOneThenUpdatesWithALaterValidity()
        ' A certificate for a different CNPJ is seeded to prove that the insert-or-update only
        ' touches the CNPJ passed in.
        Consultar("INSERT INTO Certificados (CNPJ, Arquivo, Validade) VALUES ('65000000000165', 'outro.pfx', '2026-01-01')")
        ' The file name goes through Cifrar, and the table is expected to hold the name exactly as
        ' given to Cifrar.
        monitor.ControleCertificado("65000000000265", Cifrar("primeiro.pfx"), "2026-06-30")
        Assert.Equal({"primeiro.pfx", "2026-06-30"}, Consultar("SELECT Arquivo, Validade FROM Certificados WHERE CNPJ = '65000000000265'").Rows.Cast(Of DataRow).Single().ItemArray)
        ' An earlier validity is ignored. The later one replaces both file and date, and Single
        ' confirms there is still one row.
        monitor.ControleCertificado("65000000000265", Cifrar("antigo.pfx"), "2025-01-01")
        monitor.ControleCertificado("65000000000265", Cifrar("novo.pfx"), "2027-06-30")
        Assert.Equal({"novo.pfx", "2027-06-30"}, Consultar("SELECT Arquivo, Validade FROM Certificados WHERE CNPJ = '65000000000265'").Rows.Cast(Of DataRow).Single().ItemArray)
    End Sub

    <Fact>
    Public Sub ControleAtualizacaoPorCNPJEncryptsTheLinkAndUpdatesTheCompanyWhenTheLocalVersionIsNotOlder()
        Consultar("INSERT INTO Links_Versoes (Codigo, LoginFTP, SenhaFTP, ServidorFTP, Link, Software, Versao) VALUES (90, 'usuario', 'senha', 'ftp.exemplo', 'http://exemplo/pdv.zip', 'PDV_CNPJ', '1.2.0')")
        Consultar("INSERT INTO Empresas (CNPJ, VersaoSoftware, ForcarAtualizacao, DataBloqueio) VALUES ('66000000000166', '1.1.0', 1, '2027-03-01')")

        ' The local 1.0.9 is older than the stored 1.1.0. The reply carries both versions with the
        ' dots removed plus the forced flag, and Empresas stays as it was.
        Dim antiga As Ws_FTP = monitor.ControleAtualizacaoPorCNPJ("PDV_CNPJ", "66000000000166", "1.0.9")
        Assert.Equal({"110", "109", "True"}, {antiga.VersaoCNPJ, antiga.VersaoLocal, antiga.ForcarAtualizacao})
        Assert.Equal("1.1.0", Consultar("SELECT VersaoSoftware FROM Empresas WHERE CNPJ = '66000000000166'").Rows(0)(0))

        ' Once the local version is not older, the FTP login, password, server and link come back
        ' passed through Cifrar. Empresas then stores the version as 120, clears ForcarAtualizacao
        ' and keeps DataBloqueio.
        Dim nova As Ws_FTP = monitor.ControleAtualizacaoPorCNPJ("PDV_CNPJ", "66000000000166", "1.2.0")
        Assert.Equal({Cifrar("usuario"), Cifrar("senha"), Cifrar("ftp.exemplo"), Cifrar("http://exemplo/pdv.zip"), "1.2.0"}, {nova.Login, nova.Senha, nova.Servidor, nova.Link, nova.Versao})
        Assert.Equal({"120", "120", "True"}, {nova.VersaoCNPJ, nova.VersaoLocal, nova.ForcarAtualizacao})
        Dim empresa As DataRow = Consultar("SELECT VersaoSoftware, ForcarAtualizacao, DataBloqueio FROM Empresas WHERE CNPJ = '66000000000166'").Rows(0)
        Assert.Equal({"120", "False", "2027-03-01"}, {empresa(0).ToString(), empresa(1).ToString(), CDate(empresa(2)).ToString("yyyy-MM-dd")})
    End Sub

End Class
