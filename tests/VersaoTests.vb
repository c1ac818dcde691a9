''' <summary>
''' Checks WebServiceMonitor's version and FTP lookups against Links_Versoes rows that Publicar
''' seeds, including names with apostrophes and many requests served in parallel. It also checks
''' that the MonitorLiberacaoDb table classes' Insert, Update, Delete and UPDATE return the row they
''' touched. Publicar adds a row only when the software has none, so a later call for the same name
''' keeps the first version.
''' </summary>
<Collection("Site")>
Public Class VersaoTests

    Private ReadOnly monitor As New WebServiceMonitor()

    Private Shared Sub Publicar(ByVal software As String, ByVal versao As String)
        ' Inserts only when the software has no row yet. Apostrophes are doubled for the SQL
        ' literal.
        If Consultar("SELECT Codigo FROM Links_Versoes WHERE Software = '" & software.Replace("'", "''") & "'").Rows.Count = 0 Then
            software = software.Replace("'", "''")
            Consultar("INSERT INTO Links_Versoes (Codigo, LoginFTP, SenhaFTP, ServidorFTP, Link, Software, Versao) VALUES ((SELECT COALESCE(MAX(Codigo), 0) + 1 FROM Links_Versoes), 'login-" & software & "', 'senha', 'ftp.exemplo', 'http://exemplo/" & software & "', '" & software & "', '" & versao & "')")
        End If
    End Sub

    <Theory>
    <InlineData("MonitorChef_Cliente", True)>
    <InlineData("MonitorChef_Mensagem", True)>
    <InlineData("MonitorSys_Cliente", False)>
    <InlineData("MonitorSys_Mensagem", False)>
    <InlineData("LiberadorVELVILIN", False)>
    <InlineData("MonitorSL_Cliente", True)>
    <InlineData("VELVILIN_Boletos", False)>
    Public Sub VerificarVersaoAnswersTheNewerVersionOfEachKnownProgram(ByVal executavel As String, ByVal comLink As Boolean)
        Publicar(executavel, "5.0")
        ' MonitorChef and MonitorSL programs answer version|link; the others answer only the
        ' version, for example 5.0 for MonitorSys_Cliente.
        Dim esperada As String = If(comLink, "5.0|http://exemplo/" & executavel, "5.0")
        Assert.Equal(esperada, monitor.VerificarVersao("4.0", executavel))
        ' Sending the answer itself back, even with its |link part, still yields the same answer.
        Assert.Equal(esperada, monitor.VerificarVersao(esperada, executavel))
    End Sub

    <Fact>
    Public Sub VerificarVersaoOfAnUnknownProgramAnswersTheVersionSent()
        Publicar("Desconhecido", "9.9")
        ' The row says 9.9, yet a name outside the known programs gets back the version it sent.
        Assert.Equal("1.0", monitor.VerificarVersao("1.0", "Desconhecido"))
    End Sub

    <Fact>
    Public Sub ControleVersaoAtualizacaoAndFTPEncryptTheFtpFields()
        Publicar("PDV D'FTP", "3.3")
        Dim esperado As String() = {Cifrar("login-PDV D'FTP"), Cifrar("senha"), Cifrar("ftp.exemplo"), Cifrar("http://exemplo/PDV D'FTP"), "3.3"}
        ' Three entry points return objects with the same members, read late-bound through Object.
        ' Each must give the same encrypted login, password, server and link, with Versao left
        ' plain.
        For Each ftp As Object In {monitor.ControleVersao(New WsFTP With {.Software = "PDV D'FTP"}), monitor.ControleAtualizacao("PDV D'FTP"), monitor.ControleFTP("PDV D'FTP")}
            Assert.Equal(esperado, {ftp.Login, ftp.Senha, ftp.Servidor, ftp.Link, ftp.Versao})
        Next
        Dim desconhecido As New WsFTP With {.Software = "NaoExiste"}
        ' For an unknown software, ControleVersao hands back the very instance it was passed.
        Assert.Same(desconhecido, monitor.ControleVersao(desconhecido))
        ' ControleFTP returns an object whose Login is Nothing, not Nothing itself, or reading
        ' Login would throw.
        Assert.Null(monitor.ControleFTP("NaoExiste").Login)
    End Sub

    <Fact>
    Public Sub RequestsServedAtTheSameTimeEachReadTheirOwnRows()
        Publicar("PDV_PARALELO_A", "1.1")
        Publicar("PDV_PARALELO_B", "2.2")
        ' Each task makes 40 calls, each on a new WebServiceMonitor. Running both tasks at once
        ' means any state shared across instances would let one read the other's version.
        Dim ler = Function(software As String) Threading.Tasks.Task.Run(Function() Enumerable.Range(0, 40).Select(Function(i) New WebServiceMonitor().ControleFTP(software).Versao).ToList())
        Dim a = ler("PDV_PARALELO_A"), b = ler("PDV_PARALELO_B")
        Assert.All(a.Result, Sub(versao) Assert.Equal("1.1", versao))
        Assert.All(b.Result, Sub(versao) Assert.Equal("2.2", versao))
    End Sub

    <Fact>
    Public Sub TheTableClassesReturnTheRowTheyWrote()
        ' Insert takes Codigo, Software and Versao as arguments and returns a row with them plus
        ' fields already set on the object, such as LoginFTP.
        Dim link As MonitorLiberacaoDb.Links_Versoes = New MonitorLiberacaoDb.Links_Versoes With {.LoginFTP = "u", .Link = "http://exemplo/a"}.Insert(300, "TABELA", "1.0")
        Assert.Equal({"300", "TABELA", "1.0", "u"}, {CStr(link.Codigo), link.Software, link.Versao, link.LoginFTP})
        link.Link = "http://exemplo/b"
        ' Update keeps the Link changed on the instance and writes the new version.
        Dim atualizado As MonitorLiberacaoDb.Links_Versoes = link.Update(300, "TABELA", "1.1")
        Assert.Equal({"1.1", "http://exemplo/b"}, {atualizado.Versao, atualizado.Link})
        ' Delete still returns the row's values, although the next query finds the row gone.
        Assert.Equal("1.1", atualizado.Delete(300, "TABELA", "1.1").Versao)
        Assert.Equal(0, Consultar("SELECT Codigo FROM Links_Versoes WHERE Software = 'TABELA'").Rows.Count)

        Consultar("INSERT INTO Empresas_Licencas_Modulos (Codigo, CodigoLicenca, CodigoModulo) VALUES (305, 1, 2)")
        ' UPDATE's argument becomes the new Codigo: row 305 turns into 309, and CodigoModulo
        ' becomes 3 from the object.
        Dim modulo As MonitorLiberacaoDb.Empresas_Licencas_Modulos = New MonitorLiberacaoDb.Empresas_Licencas_Modulos With {.Codigo = 305, .CodigoLicenca = 1, .CodigoModulo = 3}.UPDATE(309)
        Assert.Equal({309, 3}, {modulo.Codigo, modulo.CodigoModulo.Value})
    End Sub

End Class
