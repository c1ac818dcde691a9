Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Net
Imports System.IO
Imports Newtonsoft.Json

''' <summary>
''' Exposes an ASMX SOAP web service that client programs call to register and read companies,
''' users, scripts, NFC-e status, certificates, version and download details, licences and overdue
''' charges held in a SQL Server database. Most operations either delegate to ConexaoBD helpers or
''' run SQL through ConexaoBD.EnviarSQL and ConexaoBD.RecebeSQL. Query results are read from the
''' shared table ConexaoBD.dt right after RecebeSQL and then cleared, so the next query starts from
''' an empty table. After writes, ConexaoBD._retornoSQL is copied into the reply's RetornoSQL. The
''' licence-authentication and per-company update paths use MonitorLiberacaoDb record classes with
''' Select and Update methods instead. Failures are mostly caught and reported inside the returned
''' object or written to logs, so a caller usually gets a normal reply rather than a SOAP fault and
''' has to inspect RetornoSQL or a similar status field.
''' </summary>
<WebService(Namespace:="http://tempuri.org/")>
<WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)>
<ToolboxItem(False)>
Public Class WebServiceMonitor
    Inherits System.Web.Services.WebService
    ''' <summary>
    ''' Hands the request to ConexaoBD.Veiculo and returns its list unchanged. On any exception the
    ''' message is logged through Log.Salvar2 and the caller gets the empty list created before the
    ''' call, never Nothing.
    ''' </summary>
    <WebMethod()>
    Public Function ControleVeiculo(ByVal veiculoUp As WsVeiculo) As List(Of WsVeiculo)
        ' Created up front because the Catch path returns this variable; if ConexaoBD.Veiculo
        ' throws, the assignment never happens and the reply is an empty list.
        Dim lista As New List(Of WsVeiculo)
        Try
            lista = ConexaoBD.Veiculo(veiculoUp)
            Return lista
        Catch ex As Exception
            Log.Salvar2("Funcao ControleVeiculo. Detalhes: " & ex.Message)
            Return lista
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Runs a fixed sequence for one client package. It writes the sent company data, refreshes the
    ''' NFC-e data when that flag is set, and reloads the company from the database. It then copies
    ''' back IndiceINI, which is not taken from the database, and asks for or assigns a station
    ''' code. The reply holds only the reloaded company; any other content of PacoteUp is not echoed
    ''' on success.
    ''' </summary>
    <WebMethod()>
    Public Function ControlePacote(ByVal PacoteUp As WsPacote) As WsPacote
        Dim pacote As New WsPacote
        Dim empresa As New WsEmpresa
        Try

            '## Atualizar dados
            ConexaoBD.AtualizarEmpresa(PacoteUp.Empresa)
            '## Atualizar NFC-e
            If PacoteUp.Empresa.softSuperLoja = True Then
                ' NFC-e data is updated only for companies whose softSuperLoja flag is True; for
                ' others this step is skipped and the rest of the sequence still runs.
                ConexaoBD.AtualizarNFCE(PacoteUp.Empresa)
            End If
            '##Carrega Dados Empresa
            empresa = ConexaoBD.ConsultarEmpresa(PacoteUp.Empresa)
            '## Indice Ini
            empresa.IndiceINI = PacoteUp.Empresa.IndiceINI
            pacote.Empresa = empresa
            '## Codigo da Estacao
            empresa.EstacaoCodigo = ConexaoBD.ConsultarAtualizarEstacao(PacoteUp.Empresa)

            ' Returned only when every database step above succeeded; EstacaoCodigo is written on
            ' empresa after it is attached to pacote.
            Return pacote
        Catch ex As Exception
            Log.Salvar2("Funcao ControlePacote. Detalhes: " & ex.Message)
            ' On failure the caller gets back the very package it sent, so the reply looks like an
            ' echo of the request; the exception text goes only to Log.Salvar2.
            Return PacoteUp
        End Try
    End Function

    ''' <summary>
    ''' Only FuncaoScript.Consultar produces a database result (via ConexaoBD.ConsultarScript). Any
    ''' other value, Atualizar included, and any exception end at the final Return with the caller's
    ''' own object unchanged.
    ''' </summary>
    <WebMethod()>
    Public Function ControleScript(ByVal ScriptUp As WsScript) As WsScript
        Try
            If ScriptUp.Funcao = FuncaoScript.Atualizar Then
            ElseIf ScriptUp.Funcao = FuncaoScript.Consultar Then
                ' The script code is logged before the lookup, so the log shows the request even
                ' when ConsultarScript then fails.
                Log.Salvar("Funcao ControleScript. Detalhes: " & ScriptUp.Codigo)
                Return ConexaoBD.ConsultarScript(ScriptUp)
            End If
        Catch ex As Exception
            Log.Salvar("Funcao ControleScript. Detalhes: " & ex.Message)
        End Try
        Return ScriptUp
    End Function

    ''' <summary>
    ''' Authenticates a login only when Funcao is FuncoesLogin.Carregar. The stored record is
    ''' fetched by name, and the result is the caller's own object with StatusLogin set. For any
    ''' other Funcao the reply is the fresh WsLogin created below, carrying whatever defaults that
    ''' type has.
    ''' </summary>
    <WebMethod()>
    Public Function ControleLogin(ByVal LoginUp As WsLogin) As WsLogin
        Dim login As New WsLogin
        Try
            If LoginUp.Funcao = FuncoesLogin.Carregar Then
                login = ConexaoBD.ConsultarLogin(LoginUp.Nome)
                ' Both name and password must equal the stored values exactly. And, not AndAlso,
                ' is used, so both comparisons are evaluated. Any exception raised while fetching
                ' or comparing is handled by the Catch, which also answers Bloqueado.
                If login.Nome = LoginUp.Nome And login.Senha = LoginUp.Senha Then
                    ' The reply is the request object itself with only StatusLogin changed, so
                    ' stored fields from ConsultarLogin never travel back to the client.
                    login = LoginUp
                    login.StatusLogin = StatusLogin.Autorizado
                Else
                    login = LoginUp
                    login.StatusLogin = StatusLogin.Bloqueado
                End If
            End If
            Return login
        Catch ex As Exception
            ' Failures are treated as a refusal rather than surfaced: the caller sees Bloqueado
            ' and the exception text only reaches Log.Salvar2.
            Log.Salvar2("Funcao ControleLogin. Detalhes: " & ex.Message)
            login = LoginUp
            login.StatusLogin = StatusLogin.Bloqueado
            Return login
        End Try
    End Function

    ''' <summary>
    ''' Looks up the download row for FtpUp.Software and returns login, password, server and link
    ''' passed through Crypto.Encrypt, with Versao in plain text. When no row exists, Rows(0) throws
    ''' and the Catch returns the request object unchanged. That lets a caller detect the miss by
    ''' getting its own values back.
    ''' </summary>
    <WebMethod()>
    Public Function ControleVersao(ByVal FtpUp As WsFTP) As WsFTP
        Dim itemRetorno As New WsFTP

        Try
            ' Software is sent as a parameter; the first matching row is the only one read.
            ConexaoBD.RecebeSQL("SELECT [LoginFTP], [SenhaFTP], [ServidorFTP], [Link], [Versao] FROM [Links_Versoes] WHERE Software = @Software", Parametro("@Software", FtpUp.Software))
            itemRetorno.Login = Crypto.Encrypt(ConexaoBD.dt.Rows(0).Item("LoginFTP").ToString)
            itemRetorno.Senha = Crypto.Encrypt(ConexaoBD.dt.Rows(0).Item("SenhaFTP").ToString)
            itemRetorno.Servidor = Crypto.Encrypt(ConexaoBD.dt.Rows(0).Item("ServidorFTP").ToString)
            itemRetorno.Link = Crypto.Encrypt(ConexaoBD.dt.Rows(0).Item("Link").ToString)
            itemRetorno.Versao = ConexaoBD.dt.Rows(0).Item("Versao").ToString
            Return itemRetorno
        Catch ex As Exception
            itemRetorno = FtpUp
            Return itemRetorno
        Finally
            ' Runs on both the success and the failure path, so stale rows of Links_Versoes are
            ' not left in the shared table for the next RecebeSQL user.
            ConexaoBD.dt.Clear()
        End Try
    End Function

    <WebMethod()>
    Public Function ControleEmpresa(ByVal empresaUp As WsEmpresa) As List(Of WsEmpresa)
        Dim lista As New List(Of WsEmpresa)
        Try
            lista = ConexaoBD.Empresas(empresaUp)
            Return lista
        Catch ex As Exception
            Log.Salvar2("Funcao ControlePacote. Detalhes: " & ex.Message)
            Return lista
        Finally

        End Try
    End Function

    ''' <summary>
    ''' All four recognised Funcao values pass the whole request to ConexaoBD.CentralDownloads, so
    ''' that call receives Funcao along with the data. Any other value skips the Select and returns
    ''' the empty list. Exceptions also return the empty list, with nothing logged.
    ''' </summary>
    <WebMethod()>
    Public Function ControleCentralArquivos(ByVal arquivoUP As WsArquivo) As List(Of WsArquivo)
        Dim lista As New List(Of WsArquivo)
        Try
            Select Case arquivoUP.Funcao
                Case FuncaoArquivo.Consultar
                    lista = ConexaoBD.CentralDownloads(arquivoUP)
                Case FuncaoArquivo.Inserir
                    lista = ConexaoBD.CentralDownloads(arquivoUP)
                Case FuncaoArquivo.Atualizar
                    lista = ConexaoBD.CentralDownloads(arquivoUP)
                Case FuncaoArquivo.Excluir
                    lista = ConexaoBD.CentralDownloads(arquivoUP)
            End Select
            Return lista
        Catch ex As Exception
            Return lista
        End Try
    End Function
    ''' <summary>
    ''' Delegates to ConexaoBD.Liberacao; on exception the message is logged and the empty list is
    ''' returned.
    ''' </summary>
    <WebMethod()>
    Public Function ControleLiberacao(ByVal LiberacaoUp As WsLiberacao) As List(Of WsLiberacao)
        Dim lista As New List(Of WsLiberacao)
        Try
            lista = ConexaoBD.Liberacao(LiberacaoUp)
            Return lista
        Catch ex As Exception
            Log.Salvar2("Funcao ControleLiberacao. Detalhes: " & ex.Message)
            Return lista
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Stores an XML document in two ordered steps: the file is saved first, and the database
    ''' insert runs only when that save reports True. The reply is the insert's own result. When an
    ''' exception is caught, execution reaches the end of the Function without a Return, so the
    ''' Boolean default, False, is sent back.
    ''' </summary>
    <WebMethod()>
    Public Function ControleXMLs(ByVal ArquivoXML As Ws_XML) As Boolean
        Try

            ' SalvarArquivo and Inserir are called on the type Ws_XML itself, with the received
            ' object as argument.
            If Ws_XML.SalvarArquivo(ArquivoXML) = True Then
                Return Ws_XML.Inserir(ArquivoXML)
            Else
                Return False
            End If

        Catch ex As Exception
            Log.Salvar2("Funcao ControleXMLs. Detalhes: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' FuncaoLicenca.Historico returns only the history list. Every other Funcao returns the result
    ''' of ConexaoBD.Licencas and then also calls ConexaoBD.LicencasHistorico with the same request,
    ''' whose return value is discarded.
    ''' </summary>
    <WebMethod()>
    Public Function ControleLicencas(ByVal licencaUP As WsLicenca) As List(Of WsLicenca)
        Dim lista As New List(Of WsLicenca)
        Try
            If licencaUP.Funcao = FuncaoLicenca.Historico Then
                lista = ConexaoBD.LicencasHistorico(licencaUP)
            Else
                lista = ConexaoBD.Licencas(licencaUP)
                ConexaoBD.LicencasHistorico(licencaUP)
            End If

            Return lista
        Catch ex As Exception
            Log.Salvar2("Funcao ControleLicencas. Detalhes: " & ex.Message)
            Return lista
        End Try
    End Function

    ''' <summary>
    ''' Manages one row of the Empresas table keyed by CNPJ, choosing the action from the Funcao
    ''' text: INSERT, UPDATE, LOAD, DELETE or CERTIFICADO. Write actions copy ConexaoBD._retornoSQL
    ''' into RetornoSQL. Outer exceptions put ex.Message there instead. CERTIFICADO and unrecognised
    ''' texts end without a Return, so the caller receives Nothing.
    ''' </summary>
    <WebMethod()>
    Public Function ControleCliente(Funcao As String, Inf_Cliente As Ws_Empresa) As Ws_Empresa
        Try
            If Funcao = "INSERT" Then
                ' New companies get the current server time as Inclusao and the request's Usuario
                ' as InclusaoUsuario. Revenda is stored in CNPJ_Revenda, and Selecao and Inativo
                ' are written as the literal '0'. Certificado is not set here; only UPDATE writes
                ' it.
                ConexaoBD.EnviarSQL("INSERT INTO [Empresas] ([CNPJ],[Razao],[Fantasia],[Software],[Inclusao],[InclusaoUsuario],[Selecao],[Cidade],[UF],[Telefone],[Email],[CNPJ_Revenda],[Endereco],[Numero],[CEP],[Bairro],[IdSuperLogica], [Inativo], [TefSite], [TefUsuario], [TefSenha], [TefSolucao], [softSuperLoja], [softSysPDV], [softTOTVsChef], [softStore], [softTEF], [softOutros]) VALUES (@CNPJ, @Razao, @Fantasia, @Software, @Inclusao, @InclusaoUsuario, '0', @Cidade, @UF, @Telefone, @Email, @CNPJ_Revenda, @Endereco, @Numero, @CEP, @Bairro, @IdSuperLogica, '0', @TefSite, @TefUsuario, @TefSenha, @TefSolucao, @softSuperLoja, @softSysPDV, @softTOTVsChef, @softStore, @softTEF, @softOutros)", Parametro("@CNPJ", Inf_Cliente.CNPJ), Parametro("@Razao", Inf_Cliente.Razao), Parametro("@Fantasia", Inf_Cliente.Fantasia), Parametro("@Software", Inf_Cliente.Software), Parametro("@Inclusao", Date.Now), Parametro("@InclusaoUsuario", Inf_Cliente.Usuario), Parametro("@Cidade", Inf_Cliente.Cidade), Parametro("@UF", Inf_Cliente.UF), Parametro("@Telefone", Inf_Cliente.Telefone), Parametro("@Email", Inf_Cliente.Email), Parametro("@CNPJ_Revenda", Inf_Cliente.Revenda), Parametro("@Endereco", Inf_Cliente.Endereco), Parametro("@Numero", Inf_Cliente.Numero), Parametro("@CEP", Inf_Cliente.CEP), Parametro("@Bairro", Inf_Cliente.Bairro), Parametro("@IdSuperLogica", Inf_Cliente.IdSuperLogica), Parametro("@TefSite", Inf_Cliente.TefSite), Parametro("@TefUsuario", Inf_Cliente.TefUsuario), Parametro("@TefSenha", Inf_Cliente.TefSenha), Parametro("@TefSolucao", Inf_Cliente.TefSolucao), Parametro("@softSuperLoja", Inf_Cliente.softSuperLoja), Parametro("@softSysPDV", Inf_Cliente.softSysPDV), Parametro("@softTOTVsChef", Inf_Cliente.softTOTVsChef), Parametro("@softStore", Inf_Cliente.softStore), Parametro("@softTEF", Inf_Cliente.softTEF), Parametro("@softOutros", Inf_Cliente.softOutros))
                Inf_Cliente.RetornoSQL = ConexaoBD._retornoSQL
                Return Inf_Cliente
            ElseIf Funcao = "UPDATE" Then
                ' Every listed column is overwritten from the request, so fields left empty by the
                ' client blank the stored values. Certificado receives ValidadeCertificado, and
                ' UltimoEnvio is stamped with the server's current time.
                ConexaoBD.EnviarSQL("UPDATE [Empresas] SET [Razao] = @Razao ,[Fantasia] = @Fantasia,[Software] = @Software, [Cidade] = @Cidade,[UF] = @UF,[Telefone] = @Telefone,[Email] = @Email,[Certificado] = @Certificado,[CNPJ_Revenda] = @CNPJ_Revenda,[Endereco] = @Endereco,[Numero] = @Numero,[CEP] = @CEP,[Bairro] = @Bairro,[IdSuperLogica] = @IdSuperLogica, [TefSite] = @TefSite, [TefUsuario] = @TefUsuario, [TefSenha] = @TefSenha, [TefSolucao] = @TefSolucao, [SoftSuperLoja] = @softSuperLoja, [SoftSysPDV] = @softSysPDV, [SoftTOTVsChef] = @softTOTVsChef, [SoftStore] = @softStore, [SoftTEF] = @softTEF, [SoftOutros] = @softOutros, [UltimoEnvio] = @UltimoEnvio  WHERE CNPJ = @CNPJ", Parametro("@Razao", Inf_Cliente.Razao), Parametro("@Fantasia", Inf_Cliente.Fantasia), Parametro("@Software", Inf_Cliente.Software), Parametro("@Cidade", Inf_Cliente.Cidade), Parametro("@UF", Inf_Cliente.UF), Parametro("@Telefone", Inf_Cliente.Telefone), Parametro("@Email", Inf_Cliente.Email), Parametro("@Certificado", Inf_Cliente.ValidadeCertificado), Parametro("@CNPJ_Revenda", Inf_Cliente.Revenda), Parametro("@Endereco", Inf_Cliente.Endereco), Parametro("@Numero", Inf_Cliente.Numero), Parametro("@CEP", Inf_Cliente.CEP), Parametro("@Bairro", Inf_Cliente.Bairro), Parametro("@IdSuperLogica", Inf_Cliente.IdSuperLogica), Parametro("@TefSite", Inf_Cliente.TefSite), Parametro("@TefUsuario", Inf_Cliente.TefUsuario), Parametro("@TefSenha", Inf_Cliente.TefSenha), Parametro("@TefSolucao", Inf_Cliente.TefSolucao), Parametro("@softSuperLoja", Inf_Cliente.softSuperLoja), Parametro("@softSysPDV", Inf_Cliente.softSysPDV), Parametro("@softTOTVsChef", Inf_Cliente.softTOTVsChef), Parametro("@softStore", Inf_Cliente.softStore), Parametro("@softTEF", Inf_Cliente.softTEF), Parametro("@softOutros", Inf_Cliente.softOutros), Parametro("@UltimoEnvio", Date.Now), Parametro("@CNPJ", Inf_Cliente.CNPJ))
                Inf_Cliente.RetornoSQL = ConexaoBD._retornoSQL
                Return Inf_Cliente
            ElseIf Funcao = "LOAD" Then
                Try

                    ' Only the first row is read. If the CNPJ is unknown, Rows(0) throws and the
                    ' inner Catch returns the request unchanged apart from RetornoSQL.
                    ConexaoBD.RecebeSQL("SELECT * FROM Empresas WHERE [CNPJ] = @CNPJ", Parametro("@CNPJ", Inf_Cliente.CNPJ))
                    Inf_Cliente.CNPJ = ConexaoBD.dt.Rows(0).Item("CNPJ").ToString
                    Inf_Cliente.Razao = ConexaoBD.dt.Rows(0).Item("Razao").ToString
                    Inf_Cliente.Software = ConexaoBD.dt.Rows(0).Item("Software").ToString
                    Inf_Cliente.Fantasia = ConexaoBD.dt.Rows(0).Item("Fantasia").ToString
                    Inf_Cliente.Telefone = ConexaoBD.dt.Rows(0).Item("Telefone").ToString
                    Inf_Cliente.Email = ConexaoBD.dt.Rows(0).Item("Email").ToString
                    Inf_Cliente.Endereco = ConexaoBD.dt.Rows(0).Item("Endereco").ToString
                    Inf_Cliente.Numero = ConexaoBD.dt.Rows(0).Item("Numero").ToString
                    Inf_Cliente.CEP = ConexaoBD.dt.Rows(0).Item("CEP").ToString
                    Inf_Cliente.Bairro = ConexaoBD.dt.Rows(0).Item("Bairro").ToString
                    Inf_Cliente.Cidade = ConexaoBD.dt.Rows(0).Item("Cidade").ToString
                    Inf_Cliente.UF = ConexaoBD.dt.Rows(0).Item("UF").ToString

                    Inf_Cliente.IdSuperLogica = ConexaoBD.dt.Rows(0).Item("idSuperLogica").ToString
                    Inf_Cliente.Revenda = ConexaoBD.dt.Rows(0).Item("CNPJ_Revenda").ToString
                    ' Inclusao and Alteracao are display strings joining timestamp and user with "
                    ' - ". For example, an Inclusao value T and an InclusaoUsuario value U become
                    ' "T - U", so the client gets one text field instead of two values.
                    Inf_Cliente.Inclusao = (ConexaoBD.dt.Rows(0).Item("Inclusao").ToString & " - " & ConexaoBD.dt.Rows(0).Item("InclusaoUsuario").ToString)
                    Inf_Cliente.Alteracao = (ConexaoBD.dt.Rows(0).Item("Alteracao").ToString & " - " & ConexaoBD.dt.Rows(0).Item("AlteracaoUsuario").ToString)

                    Inf_Cliente.TefSite = ConexaoBD.dt.Rows(0).Item("TefSite").ToString
                    Inf_Cliente.TefUsuario = ConexaoBD.dt.Rows(0).Item("TefUsuario").ToString
                    Inf_Cliente.TefSenha = ConexaoBD.dt.Rows(0).Item("TefSenha").ToString
                    ' The column is turned into a string before CInt, so a NULL becomes "" and
                    ' CInt throws. The inner Catch then returns an object whose earlier fields are
                    ' already overwritten while the later ones still hold the request's values.
                    Inf_Cliente.TefSolucao = CInt(ConexaoBD.dt.Rows(0).Item("TefSolucao").ToString)

                    ' CBool is applied to the raw column value; a NULL (DBNull) would raise an
                    ' invalid-cast exception and end in the inner Catch like the TefSolucao case.
                    Inf_Cliente.softSuperLoja = CBool(ConexaoBD.dt.Rows(0).Item("SoftSuperLoja"))
                    Inf_Cliente.softSysPDV = CBool(ConexaoBD.dt.Rows(0).Item("SoftSysPDV"))
                    Inf_Cliente.softTOTVsChef = CBool(ConexaoBD.dt.Rows(0).Item("SoftTOTVsChef"))
                    Inf_Cliente.softStore = CBool(ConexaoBD.dt.Rows(0).Item("SoftStore"))
                    Inf_Cliente.softTEF = CBool(ConexaoBD.dt.Rows(0).Item("SoftTEF"))
                    Inf_Cliente.softOutros = CBool(ConexaoBD.dt.Rows(0).Item("SoftOutros"))

                    ' The certificate is loaded by the CNPJ stored in the row, not the one sent,
                    ' through Ws_Certificado.Carregar.
                    Inf_Cliente.CertificadoDigital = Ws_Certificado.Carregar(ConexaoBD.dt.Rows(0).Item("CNPJ").ToString)
                    Inf_Cliente.RetornoSQL = ConexaoBD._retornoSQL
                    Return Inf_Cliente
                Catch ex As Exception
                    ' Unlike the outer Catch, this path reports ConexaoBD._retornoSQL from the
                    ' last database call rather than the exception message.
                    Inf_Cliente.RetornoSQL = ConexaoBD._retornoSQL
                    Return Inf_Cliente
                End Try
            ElseIf Funcao = "DELETE" Then
                ' DELETE is a soft delete: the row stays and only Inativo is set, which is the
                ' flag the licence authentication path in ControleLicenca checks through
                ' empresa.Inativo before allowing any licence.
                ConexaoBD.EnviarSQL("UPDATE [Empresas] SET [Inativo] = 1 WHERE CNPJ = @CNPJ", Parametro("@CNPJ", Inf_Cliente.CNPJ))
                Inf_Cliente.RetornoSQL = ConexaoBD._retornoSQL
                Return Inf_Cliente
            ElseIf Funcao = "CERTIFICADO" Then

            End If
        Catch ex As Exception
            Inf_Cliente.RetornoSQL = ex.Message
            Return Inf_Cliente
        End Try
    End Function

    ''' <summary>
    ''' Maintains the Usuarios table and performs user login, choosing by the Funcao text: INSERT,
    ''' UPDATE, DELETE, LOGIN or ACCESS. Permission entries travel as pipe-delimited strings that
    ''' LOGIN builds and ACCESS parses back. Unrecognised texts fall through without a Return and
    ''' yield Nothing.
    ''' </summary>
    <WebMethod()>
    Public Function ControleUsuario(Funcao As String, Inf_Usuario As Ws_Usuario) As Ws_Usuario
        Try
            If Funcao = "INSERT" Then
                ' Revenda is stored in the CNPJ column, the same mapping UPDATE uses and LOGIN
                ' reads back into LoginRevenda.
                ConexaoBD.EnviarSQL("INSERT INTO Usuarios (Nome, Senha, CNPJ) VALUES (@Nome, @Senha, @CNPJ)", Parametro("@Nome", Inf_Usuario.Nome), Parametro("@Senha", Inf_Usuario.Senha), Parametro("@CNPJ", Inf_Usuario.Revenda))
                Inf_Usuario.RetornoSQL = ConexaoBD._retornoSQL
                Return Inf_Usuario
            ElseIf Funcao = "UPDATE" Then
                ' The literal "VAZIO" in Senha means "keep the current password": that branch
                ' omits Senha from the UPDATE. Any other value, including an empty string,
                ' replaces the stored password.
                If Inf_Usuario.Senha <> "VAZIO" Then
                    ' Before the update runs, a readable copy of the statement, with the password
                    ' masked as ***, is appended to a text file. The file gets a line even if the
                    ' database update then fails.
                    My.Computer.FileSystem.WriteAllText("D:\WSMonitor\Log_Acessos.txt", "UPDATE Usuarios SET Senha = '***', CNPJ = '" & Inf_Usuario.Revenda & "', Nome = '" & Inf_Usuario.Nome & "' WHERE Codigo = '" & Inf_Usuario.Codigo & "'", True)
                    ConexaoBD.EnviarSQL("UPDATE Usuarios SET Senha = @Senha, CNPJ = @CNPJ, Nome = @Nome WHERE Codigo = @Codigo", Parametro("@Senha", Inf_Usuario.Senha), Parametro("@CNPJ", Inf_Usuario.Revenda), Parametro("@Nome", Inf_Usuario.Nome), Parametro("@Codigo", Inf_Usuario.Codigo))
                Else
                    My.Computer.FileSystem.WriteAllText("D:\WSMonitor\Log_Acessos.txt", "UPDATE Usuarios SET CNPJ = '" & Inf_Usuario.Revenda & "', Nome = '" & Inf_Usuario.Nome & "' WHERE Codigo = '" & Inf_Usuario.Codigo & "'", True)
                    ConexaoBD.EnviarSQL("UPDATE Usuarios SET CNPJ = @CNPJ, Nome = @Nome WHERE Codigo = @Codigo", Parametro("@CNPJ", Inf_Usuario.Revenda), Parametro("@Nome", Inf_Usuario.Nome), Parametro("@Codigo", Inf_Usuario.Codigo))
                End If
                Inf_Usuario.RetornoSQL = ConexaoBD._retornoSQL
                Return Inf_Usuario
            ElseIf Funcao = "DELETE" Then
                ' Removes the user row outright by Codigo, unlike ControleCliente's DELETE, which
                ' only flags the company as inactive.
                ConexaoBD.EnviarSQL("Delete from Usuarios Where Codigo = '" & Inf_Usuario.Codigo & "'")
                Inf_Usuario.RetornoSQL = ConexaoBD._retornoSQL
                Return Inf_Usuario
            ElseIf Funcao = "LOGIN" Then
                ' The user is fetched by LoginNome; RetornoSQL is taken right after this query,
                ' before any permission query runs.
                ConexaoBD.RecebeSQL("Select * From Usuarios WHERE Nome = @Nome", Parametro("@Nome", Inf_Usuario.LoginNome))
                Inf_Usuario.RetornoSQL = ConexaoBD._retornoSQL
                Try
                    ' Both the supplied and the stored passwords go through
                    ' Funcoes.Crypto.Decrypt, so they are compared as decrypted text. An unknown
                    ' name makes Rows(0) throw, and the inner Catch places the exception text in
                    ' LoginRetorno without writing a Usuarios_Log row.
                    If Inf_Usuario.LoginNome = ConexaoBD.dt.Rows(0).Item("Nome").ToString And Funcoes.Crypto.Decrypt(Inf_Usuario.LoginSenha) = Funcoes.Crypto.Decrypt(ConexaoBD.dt.Rows(0).Item("Senha").ToString) Then
                        Inf_Usuario.LoginCodigo = ConexaoBD.dt.Rows(0).Item("Codigo").ToString
                        Inf_Usuario.LoginNome = ConexaoBD.dt.Rows(0).Item("Nome").ToString
                        ' LoginSenha is replaced by the value stored in the database (still in its
                        ' encrypted form), not the one the client sent.
                        Inf_Usuario.LoginSenha = ConexaoBD.dt.Rows(0).Item("Senha").ToString
                        Inf_Usuario.LoginRevenda = ConexaoBD.dt.Rows(0).Item("CNPJ").ToString
                        Inf_Usuario.Administrador = ConexaoBD.dt.Rows(0).Item("Administrador").ToString
                        ' The user row is cleared before the permission query reuses the shared
                        ' table, so row 0 of the next result is a permission row and not the user.
                        ConexaoBD.dt.Clear()
                        Dim acessos As New List(Of String)

                        ConexaoBD.RecebeSQL("SELECT * FROM [Usuarios_Acesso] WHERE CodigoUsuario = '" & Inf_Usuario.LoginCodigo & "'")

                        For i As Integer = 0 To ConexaoBD.dt.Rows.Count - 1
                            ' Each permission becomes "|CodigoUsuario|Tela|Funcao|Permissao|"; for
                            ' example user 7, screen Clientes, function Excluir, permission 1
                            ' gives "|7|Clientes|Excluir|1|". Split("|") on that yields "", "7",
                            ' "Clientes", "Excluir", "1", "", which is why ACCESS reads indexes 1
                            ' to 4.
                            acessos.Add("|" & ConexaoBD.dt.Rows(i).Item("CodigoUsuario").ToString & "|" & ConexaoBD.dt.Rows(i).Item("Tela").ToString & "|" & ConexaoBD.dt.Rows(i).Item("Funcao").ToString & "|" & ConexaoBD.dt.Rows(i).Item("Permissao").ToString & "|")

                        Next
                        Inf_Usuario.UsuarioAcesso = acessos.ToArray
                        Inf_Usuario.LoginRetorno = "ok"

                        ' A successful login is recorded with Status "ok". The CNPJ column takes
                        ' LoginMonitor from the request, not the user's stored CNPJ.
                        ConexaoBD.EnviarSQL("INSERT INTO [Usuarios_Log] ([Codigo],[Nome],[Status],[CNPJ],[DataHora]) VALUES (@Codigo, @Nome, @Status, @CNPJ, @DataHora)", Parametro("@Codigo", Inf_Usuario.LoginCodigo), Parametro("@Nome", Inf_Usuario.LoginNome), Parametro("@Status", Inf_Usuario.LoginRetorno), Parametro("@CNPJ", Inf_Usuario.LoginMonitor), Parametro("@DataHora", Date.Now))
                    Else
                        Inf_Usuario.LoginRetorno = "falha"
                        ' A failed login is recorded with Status "falha", using whatever
                        ' LoginCodigo and LoginNome the request carried.
                        ConexaoBD.EnviarSQL("INSERT INTO [Usuarios_Log] ([Codigo],[Nome],[Status],[CNPJ],[DataHora]) VALUES (@Codigo, @Nome, @Status, @CNPJ, @DataHora)", Parametro("@Codigo", Inf_Usuario.LoginCodigo), Parametro("@Nome", Inf_Usuario.LoginNome), Parametro("@Status", Inf_Usuario.LoginRetorno), Parametro("@CNPJ", Inf_Usuario.LoginMonitor), Parametro("@DataHora", Date.Now))
                    End If

                Catch ex As Exception
                    Inf_Usuario.LoginRetorno = ex.Message
                End Try
                Return Inf_Usuario
            ElseIf Funcao = "ACCESS" Then
                ' Each entry must have the pipe layout LOGIN produces; only the Permissao column
                ' of the row matching user, screen and function changes. An entry with fewer than
                ' five pipe-separated fields raises an index error, which the outer Catch reports
                ' in RetornoSQL after earlier entries were already applied.
                For Each line As String In Inf_Usuario.UsuarioAcesso
                    ConexaoBD.EnviarSQL("UPDATE [Usuarios_Acesso] SET [Permissao] =  '" & line.Split("|")(4) & "' WHERE [CodigoUsuario] =  '" & line.Split("|")(1) & "' and [Tela] =  '" & line.Split("|")(2) & "' and [Funcao] =  '" & line.Split("|")(3) & "'")
                    ' A readable copy of each update is appended to the same access log file that
                    ' UPDATE writes to.
                    My.Computer.FileSystem.WriteAllText("D:\WSMonitor\Log_Acessos.txt", "UPDATE [Usuarios_Acesso] SET [Permissao] =  '" & line.Split("|")(4) & "' WHERE [CodigoUsuario] =  '" & line.Split("|")(1) & "' and [Tela] =  '" & line.Split("|")(2) & "' and [Funcao] =  '" & line.Split("|")(3) & "'", True)
                    ConexaoBD.dt.Clear()
                Next
                Inf_Usuario.RetornoSQL = ConexaoBD._retornoSQL
                Return Inf_Usuario
            End If
        Catch ex As Exception
            Inf_Usuario.RetornoSQL = ex.Message
            Return Inf_Usuario
        End Try
    End Function

    ''' <summary>
    ''' Handles licence actions selected by the Funcao text. LIST imports recurring charges from a
    ''' remote API. SOLICITATION snapshots current licences into the history table. INSERT, UPDATE,
    ''' DELETE, ADD, INACTIVE and CLEAR edit single rows. AUTENTICAR, AUTENTICAREXISTENTE and
    ''' CONSULTAR all run the same serial-binding check. Whatever path is taken, the Finally writes
    ''' the reply as indented JSON to a per-CNPJ log.
    ''' </summary>
    <WebMethod()>
    Public Function ControleLicenca(Funcao As String, Inf_Licenca As Ws_Licenca) As Ws_Licenca
        ' Computed before the Try so the Finally can always log to it; the CNPJ is stripped of its
        ' formatting first, so differently punctuated CNPJs share one log name.
        Dim log_Path As String = "ControleLicenca_" & Funcoes.DesformatarCNPJ(Inf_Licenca.CNPJ)
        Try
            If Funcao = "LIST" Then
                Try
                    ''READ
                    Dim request As HttpWebRequest = TryCast(WebRequest.Create(ConfigurationManager.AppSettings("SuperLogicaApi") & "v2/financeiro/recorrencias?CLIENTES=" & Inf_Licenca.IdSuperLogica), HttpWebRequest)
                    ' A GET with JSON content type, two token headers and no body. The base URL
                    ' comes from the application settings, and IdSuperLogica selects the client
                    ' whose recurrences are listed.
                    request.Method = "GET"
                    request.ContentType = "application/json"
                    request.Headers.Add("app_token", "YOUR_APP_TOKEN")
                    request.Headers.Add("access_token", "YOUR_ACCESS_TOKEN")
                    request.ContentLength = 0

                    Dim responseText As String
                    Using response As HttpWebResponse = TryCast(request.GetResponse, HttpWebResponse)
                        Using reader As New StreamReader(response.GetResponseStream, System.Text.Encoding.UTF8, True)
                            ' The body is not parsed as JSON. Its opening "[{" is removed, and the
                            ' text is later handled as comma-separated "key:value" pieces with all
                            ' quotes stripped.
                            responseText = Replace(reader.ReadToEnd(), "[{", "")
                        End Using
                    End Using
                    ' The count of commas in the quote-free text fixes the loop bound: with c
                    ' commas, Split(",") yields c + 1 pieces, indexed 0 to c. For example,
                    ' "a:1,b:2" has one comma and two pieces. A value that itself contains a comma
                    ' or colon is cut at that character.
                    Dim c As Integer = ContarCaracteres(",", Replace(responseText, """", ""))

                    Dim licenca As New Ws_Licenca
                    ' Each piece is split once more on ":" into key and value, and recognised keys
                    ' fill the matching property of licenca.
                    For i As Integer = 0 To c
                        If Replace(responseText, """", "").Split(",")(i).Split(":")(0) = "id_sacado_sac" Then
                            licenca.IdSuperLogica = Replace(responseText, """", "").Split(",")(i).Split(":")(1)
                        ElseIf Replace(responseText, """", "").Split(",")(i).Split(":")(0) = "id_produto_prd" Then
                            licenca.Codigo = Replace(responseText, """", "").Split(",")(i).Split(":")(1)
                        ElseIf Replace(responseText, """", "").Split(",")(i).Split(":")(0) = "st_descricao_prd" Then
                            licenca.Descricao = Replace(responseText, """", "").Split(",")(i).Split(":")(1)
                        ElseIf Replace(responseText, """", "").Split(",")(i).Split(":")(0) = "total" Then
                            licenca.ValorTotal = Replace(responseText, """", "").Split(",")(i).Split(":")(1)
                        ElseIf Replace(responseText, """", "").Split(",")(i).Split(":")(0) = "st_qntd_mens" Then
                            licenca.Quantidade = Replace(responseText, """", "").Split(",")(i).Split(":")(1)
                        ElseIf Replace(responseText, """", "").Split(",")(i).Split(":")(0) = "st_valor_mens" Then
                            ' "\/" is the JSON escape for a slash; replacing it turns an escaped
                            ' value back into text with plain "/".
                            licenca.ValorUnitario = Replace(Replace(responseText, """", "").Split(",")(i).Split(":")(1), "\/", "/")
                        End If


                        Dim Cont As Integer = 0
                        Try
                            ' One Empresas_Licencas row is sent per unit of licenca.Quantidade,
                            ' with Cont numbering the PC column from 1; a Quantidade of 3 sends
                            ' three inserts with PC 1, 2 and 3, and 0 sends none.
                            For x As Integer = 1 To licenca.Quantidade
                                Cont += 1
                                ConexaoBD.EnviarSQL("INSERT INTO [Empresas_Licencas] ([CNPJ], [Loja], [Cod_Servico], [Descricao], [Valor], [Inativa], [PC], [Serial]) VALUES ('" & Inf_Licenca.CNPJ & "', '" & "1" & "', '" & licenca.Descricao & "', '" & Replace(licenca.Valor, ",", ".") & "', '0', '" & Cont & "', '" & "" & "')")
                            Next
                        Catch ex As Exception
                            ' The first failing insert ends the whole LIST call with its message;
                            ' rows inserted before it remain.
                            Inf_Licenca.RetornoSQL = ex.Message
                            Return Inf_Licenca
                        End Try
                        licenca = New Ws_Licenca

                    Next

                    Inf_Licenca.RetornoSQL = "ok"
                    Return Inf_Licenca
                Catch ex As Exception
                    Inf_Licenca.RetornoSQL = ex.Message
                    Return Inf_Licenca
                End Try

            ElseIf Funcao = "SOLICITATION" Then
                ' Creates a licence-change request for a CNPJ, unless one is already pending. All
                ' current licences of the company are copied into the history table under a new
                ' sequence number, which the caller receives in SequenciaSolicitacao.
                Dim Sequencia As Integer = 0
                Dim Situacao As String = ""

                Try

                    ' Checks for an existing Pendente request. If none exists, Rows(0) throws, and
                    ' the Catch only clears the table and continues, so the exception is the
                    ' normal "no pending request" path.
                    ConexaoBD.RecebeSQL("SELECT TOP(1) Situacao from [Empresas_Licencas_Historico] WHERE Situacao = 'Pendente' and CNPJ = '" & Inf_Licenca.CNPJ & "'")
                    Situacao = ConexaoBD.dt.Rows(0).Item("Situacao").ToString
                    If Situacao = "Pendente" Then
                        Inf_Licenca.RetornoSQL = "Pendente"
                        Return Inf_Licenca
                    Else
                        ConexaoBD.dt.Clear()
                        ' Columns are cleared as well as rows, so the next query's result does not
                        ' inherit this query's Situacao column in the shared table.
                        ConexaoBD.dt.Columns.Clear()
                    End If
                Catch ex As Exception
                    ConexaoBD.dt.Clear()
                    ConexaoBD.dt.Columns.Clear()
                End Try

                Try

                    ' The next number is the largest Sequencia in the whole history table plus
                    ' one, shared across all CNPJs. A maximum of 41 gives 42. On an empty table,
                    ' MAX returns NULL, CInt("") throws, and the Catch turns the starting 0 into
                    ' 1.
                    ConexaoBD.RecebeSQL("SELECT TOP (1) Max([Sequencia]) as Sequencia  FROM [MonitorLiberacao].[dbo].[Empresas_Licencas_Historico]")
                    Sequencia = CInt(ConexaoBD.dt.Rows(0).Item("Sequencia").ToString) + 1
                    ConexaoBD.dt.Clear()
                    ConexaoBD.dt.Columns.Clear()
                Catch ex As Exception
                    Sequencia += 1

                    ConexaoBD.dt.Clear()
                    ConexaoBD.dt.Columns.Clear()
                End Try

                ' Copies every Empresas_Licencas row of the CNPJ into the history table under the
                ' same Sequencia, with Acao 'Manter', Situacao 'Pendente' and empty Responsavel
                ' and Motivo. A company with no licences produces no rows, but still gets a
                ' sequence number back.
                ConexaoBD.EnviarSQL("INSERT INTO [Empresas_Licencas_Historico] ([Sequencia], [Codigo], [Cod_Servico], [CNPJ], [Loja], [Descricao], [Valor], [PC], [Serial], [Inativa], [Acao], [Solicitante], [Responsavel], [Motivo], [Situacao]) " _
                + "SELECT '" & Sequencia & "', Codigo, Cod_Servico, '" & Inf_Licenca.CNPJ & "', Loja, Descricao, Valor, PC, Serial, Inativa, 'Manter', '" & Inf_Licenca.Solicitante & "', '', '', 'Pendente' FROM [Empresas_Licencas] WHERE CNPJ = '" & Inf_Licenca.CNPJ & "'")
                Inf_Licenca.SequenciaSolicitacao = Sequencia
                Inf_Licenca.RetornoSQL = ConexaoBD._retornoSQL
                Return Inf_Licenca
            ElseIf Funcao = "INSERT" Then
                ' INSERT and UPDATE edit the Licencas table; the Inativa flag starts as '0' and
                ' only UPDATE changes it.
                ConexaoBD.EnviarSQL("INSERT INTO Licencas ([Descricao], [Valor], [IdSuperLogica], [Inativa]) VALUES ('" & (Inf_Licenca.Descricao) & "','" & (Inf_Licenca.Valor) & "','" & (Inf_Licenca.IdSuperLogica) & "', '0')")
                ' A readable copy of the statement is appended to a licence log file after it
                ' runs.
                My.Computer.FileSystem.WriteAllText("D:\WSMonitor\Log_ControleLicencas.txt", "INSERT INTO Licencas ([Descricao], [Valor], [IdSuperLogica], [Inativa]) VALUES ('" & Inf_Licenca.Descricao & "','" & Inf_Licenca.Valor & "','" & Inf_Licenca.IdSuperLogica & "', '0')", True)
                Inf_Licenca.RetornoSQL = ConexaoBD._retornoSQL
                Return Inf_Licenca

            ElseIf Funcao = "UPDATE" Then
                ConexaoBD.EnviarSQL("UPDATE Licencas SET [Descricao] = '" & Inf_Licenca.Descricao & "', [Valor] = '" & Inf_Licenca.Valor & "', [IdSuperLogica] = '" & Inf_Licenca.IdSuperLogica & "', [Inativa] = '" & Inf_Licenca.Inativa & "' WHERE Codigo = '" & Inf_Licenca.Codigo & "'")
                My.Computer.FileSystem.WriteAllText("D:\WSMonitor\Log_ControleLicencas.txt", "UPDATE Licencas SET [Descricao] = '" & Inf_Licenca.Descricao & "', [Valor] = '" & Inf_Licenca.Valor & "', [IdSuperLogica] = '" & Inf_Licenca.IdSuperLogica & "', [Inativa] = '" & Inf_Licenca.Inativa & "' WHERE Codigo = '" & Inf_Licenca.Codigo & "'", True)
                Inf_Licenca.RetornoSQL = ConexaoBD._retornoSQL
                Return Inf_Licenca
            ElseIf Funcao = "DELETE" Then
                ' Removes a row of Empresas_Licencas, a company's assigned licence, by Codigo; it
                ' does not touch the Licencas table that INSERT and UPDATE edit.
                ConexaoBD.EnviarSQL("DELETE FROM Empresas_Licencas WHERE Codigo = '" & Inf_Licenca.Codigo & "'")
                Inf_Licenca.RetornoSQL = ConexaoBD._retornoSQL
                Return Inf_Licenca
            ElseIf Funcao = "ADD" Then
                ' Assigns a licence to a CNPJ, Loja and PC with an empty Serial. An empty Serial
                ' is what ControleLicencaListar treats as not yet bound, and what the
                ' authentication path fills in.
                ConexaoBD.EnviarSQL("INSERT INTO [MonitorLiberacao].[dbo].[Empresas_Licencas] ([CNPJ], [Loja], [Descricao], [Valor], [Inativa], [PC], [Serial]) VALUES ('" & Inf_Licenca.CNPJ & "', '" & Inf_Licenca.Loja & "', '" & Inf_Licenca.Descricao & "', '" & Inf_Licenca.Valor & "', 0, '" & Inf_Licenca.PC & "', '')")
                Inf_Licenca.RetornoSQL = ConexaoBD._retornoSQL
                Return Inf_Licenca
            ElseIf Funcao = "INACTIVE" Then
                ' Acao is placed unquoted as the new Inativa value, so it must be text SQL accepts
                ' as a bit or number.
                ConexaoBD.EnviarSQL("UPDATE Empresas_Licencas SET Inativa = " & Inf_Licenca.Acao & " Where Codigo = '" & Inf_Licenca.Codigo & "'")
                Inf_Licenca.RetornoSQL = ConexaoBD._retornoSQL
                Return Inf_Licenca
            ElseIf Funcao = "CLEAR" Then
                ' Clears the bound serial so that the next authentication for this PC can bind a
                ' different one; the serial check in the authentication path only blocks PCs whose
                ' Serial is non-empty.
                ConexaoBD.EnviarSQL("UPDATE Empresas_Licencas SET Serial = '' Where Codigo = '" & Inf_Licenca.Codigo & "'")
                Inf_Licenca.RetornoSQL = ConexaoBD._retornoSQL
                Return Inf_Licenca
            ElseIf Funcao = "AUTENTICAR" Or Funcao = "AUTENTICAREXISTENTE" Or Funcao = "CONSULTAR" Then
                Log.Salvar(log_Path, "Parâmertros -> Funcao: " & Funcao & " | Inf_Licenca: " & JsonConvert.SerializeObject(Inf_Licenca, Formatting.Indented), 2)

                If String.IsNullOrEmpty(Inf_Licenca.CNPJ) Then
                    Inf_Licenca.Descricao = "Descricao"
                    Inf_Licenca.Liberacao = "00000000000"
                    Inf_Licenca.DataLiberacao = Convert.ToDateTime("01/01/2022")
                    Inf_Licenca.RetornoSQL = "O CNPJ informado é inválido!"
                    Return Inf_Licenca
                End If

                If String.IsNullOrEmpty(Inf_Licenca.Loja) Then
                    Inf_Licenca.Descricao = "Descricao"
                    Inf_Licenca.Liberacao = "00000000000"
                    Inf_Licenca.DataLiberacao = Convert.ToDateTime("01/01/2022")
                    Inf_Licenca.RetornoSQL = "A Loja informada é inválida!"
                    Return Inf_Licenca
                End If

                If String.IsNullOrEmpty(Inf_Licenca.PC) Then
                    Inf_Licenca.Descricao = "Descricao"
                    Inf_Licenca.Liberacao = "00000000000"
                    Inf_Licenca.DataLiberacao = Convert.ToDateTime("01/01/2022")
                    Inf_Licenca.RetornoSQL = "O PC informado é inválido!"
                    Return Inf_Licenca
                End If

                If String.IsNullOrEmpty(Inf_Licenca.Serial) Then
                    Inf_Licenca.Descricao = "Descricao"
                    Inf_Licenca.Liberacao = "00000000000"
                    Inf_Licenca.DataLiberacao = Convert.ToDateTime("01/01/2022")
                    Inf_Licenca.RetornoSQL = "O serial informado é inválido!"
                    Return Inf_Licenca
                End If

                ' Serials of three characters or fewer are rejected: "abc" fails, "abcd" passes.
                If Inf_Licenca.Serial.Length <= 3 Then
                    Inf_Licenca.Descricao = "Descricao"
                    Inf_Licenca.Liberacao = "00000000000"
                    Inf_Licenca.DataLiberacao = Convert.ToDateTime("01/01/2022")
                    Inf_Licenca.RetornoSQL = "O serial informado é inválido!"
                    Return Inf_Licenca
                End If

                ' Companies flagged Inativo, for example by ControleCliente's DELETE, cannot
                ' authenticate any licence.
                Dim empresa = MonitorLiberacaoDb.Empresas.SelectCNPJ(Inf_Licenca.CNPJ)

                If empresa.Inativo = True Then
                    Inf_Licenca.Descricao = "Descricao"
                    Inf_Licenca.Liberacao = "00000000000"
                    Inf_Licenca.DataLiberacao = Convert.ToDateTime("01/01/2022")
                    Inf_Licenca.RetornoSQL = "O CNPJ informado está inativo!"
                    Return Inf_Licenca
                End If

                ' Licences are checked first for the CNPJ and then for CNPJ plus Loja, so the
                ' caller learns which of the two has nothing assigned.
                Dim listLicencas = MonitorLiberacaoDb.Empresas_Licencas.SelectAllCNPJ(Inf_Licenca.CNPJ)
                If listLicencas.Count = 0 Then
                    Inf_Licenca.Descricao = "Descricao"
                    Inf_Licenca.Liberacao = "00000000000"
                    Inf_Licenca.DataLiberacao = Convert.ToDateTime("01/01/2022")
                    Inf_Licenca.RetornoSQL = "Não existe liberaçäo para esse CNPJ!"
                    Return Inf_Licenca
                End If

                listLicencas = MonitorLiberacaoDb.Empresas_Licencas.SelectAllCNPJLoja(Inf_Licenca.CNPJ, Inf_Licenca.Loja)
                If listLicencas.Count = 0 Then
                    Inf_Licenca.Descricao = "Descricao"
                    Inf_Licenca.Liberacao = "00000000000"
                    Inf_Licenca.DataLiberacao = Convert.ToDateTime("01/01/2022")
                    Inf_Licenca.RetornoSQL = "Não existe liberaçäo para essa Loja!"
                    Return Inf_Licenca
                End If

                ' Looks for a licence already holding this serial. If one exists on another PC and
                ' its Serial is non-empty, the serial is in use elsewhere. A result with an empty
                ' Serial lets the check pass.
                Dim licenca = MonitorLiberacaoDb.Empresas_Licencas.SelectCNPJLojaSerial(Inf_Licenca.CNPJ, Inf_Licenca.Loja, Inf_Licenca.Serial)
                If licenca.PC <> Inf_Licenca.PC And Not String.IsNullOrEmpty(licenca.Serial) Then
                    Inf_Licenca.Descricao = "Descricao"
                    Inf_Licenca.Liberacao = "00000000000"
                    Inf_Licenca.DataLiberacao = Convert.ToDateTime("01/01/2022")
                    Inf_Licenca.RetornoSQL = "Esse serial já está sendo usado no PC [" & licenca.PC & "] do CNPJ [" & licenca.CNPJ & "] Loja [" & licenca.Loja & "]!"
                    Return Inf_Licenca
                End If

                ' The licence for this exact CNPJ, Loja and PC; a Codigo of 0 is taken to mean no
                ' row was found.
                licenca = MonitorLiberacaoDb.Empresas_Licencas.SelectCNPJLojaPC(Inf_Licenca.CNPJ, Inf_Licenca.Loja, Inf_Licenca.PC)
                If licenca.Codigo = 0 Then
                    Inf_Licenca.Descricao = "Descricao"
                    Inf_Licenca.Liberacao = "00000000000"
                    Inf_Licenca.DataLiberacao = Convert.ToDateTime("01/01/2022")
                    Inf_Licenca.RetornoSQL = "Não existe liberaçäo para esse PC!"
                    Return Inf_Licenca
                End If

                If licenca.Inativa = True Then
                    Inf_Licenca.Descricao = "Descricao"
                    Inf_Licenca.Liberacao = "00000000000"
                    Inf_Licenca.DataLiberacao = Convert.ToDateTime("01/01/2022")
                    Inf_Licenca.RetornoSQL = "A licença desse PC encontra-se inativa!"
                    Return Inf_Licenca

                ElseIf licenca.Temporaria = True Then
                    ' A temporary licence is expired when Validade is on or before the value from
                    ' DateTimeNowddMMyyyy000000(), so a Validade equal to it already fails.
                    ' Because this is an ElseIf, a valid temporary licence skips the
                    ' serial-mismatch check below and may be rebound to a new serial.
                    If licenca.Validade <= DateTimeNowddMMyyyy000000() Then
                        Inf_Licenca.Descricao = "Descricao"
                        Inf_Licenca.Liberacao = "00000000000"
                        Inf_Licenca.DataLiberacao = Convert.ToDateTime("01/01/2022")
                        Inf_Licenca.RetornoSQL = "Licença temporária vencida!"
                        Return Inf_Licenca
                    End If
                ElseIf licenca.Codigo > 0 And Not String.IsNullOrEmpty(licenca.Serial) And licenca.Serial <> Inf_Licenca.Serial Then
                    Inf_Licenca.Descricao = "Descricao"
                    Inf_Licenca.Liberacao = "00000000000"
                    Inf_Licenca.DataLiberacao = Convert.ToDateTime("01/01/2022")
                    Inf_Licenca.RetornoSQL = "O PC [" & licenca.PC & "] já está autenticado com outro serial!"
                    Return Inf_Licenca
                End If

                ' The row is read again, bound to the requested serial and stamped with the server
                ' time. IdTeamViewer is overwritten only when the request carries a value, so an
                ' empty value keeps the stored one. Update returns the saved record used below.
                Dim _licenca = MonitorLiberacaoDb.Empresas_Licencas.SelectCNPJLojaPC(Inf_Licenca.CNPJ, Inf_Licenca.Loja, Inf_Licenca.PC)
                _licenca.Serial = Inf_Licenca.Serial
                _licenca.DataHoraAutenticao = DateTime.Now
                If Not String.IsNullOrEmpty(Inf_Licenca.IdTeamViewer) Then _licenca.IdTeamViewer = Inf_Licenca.IdTeamViewer
                _licenca = _licenca.Update()

                ' The company is reloaded so that the reply carries its current CodigoLiberacao as
                ' Liberacao and its DataBloqueio as DataLiberacao.
                empresa = MonitorLiberacaoDb.Empresas.SelectCNPJ(Inf_Licenca.CNPJ)
                Inf_Licenca.Codigo = _licenca.Codigo
                Inf_Licenca.Liberacao = empresa.CodigoLiberacao
                Inf_Licenca.CNPJ = _licenca.CNPJ
                Inf_Licenca.CodServico = _licenca.Cod_Servico
                Inf_Licenca.Descricao = _licenca.Descricao
                Inf_Licenca.Inativa = _licenca.Inativa
                Inf_Licenca.Loja = _licenca.Loja
                Inf_Licenca.PC = _licenca.PC
                Inf_Licenca.DataLiberacao = empresa.DataBloqueio
                Inf_Licenca.ListaModulos = New List(Of LicencaModulo)
                ' Each linked module code is resolved through Empresas_Licencas.SelectCodigo to
                ' get a description; when that description is empty, the module is still listed
                ' with its code and default Descricao.
                Dim listModulos = MonitorLiberacaoDb.Empresas_Licencas_Modulos.SelectAllCodigoLicenca(_licenca.Codigo)
                If listModulos.Count > 0 Then
                    For Each modulo In listModulos
                        Dim licencaModulo As New LicencaModulo()
                        licencaModulo.Codigo = modulo.CodigoModulo
                        Dim _modulo = MonitorLiberacaoDb.Empresas_Licencas.SelectCodigo(modulo.CodigoModulo)
                        If Not String.IsNullOrEmpty(_modulo.Descricao) Then licencaModulo.Descricao = _modulo.Descricao
                        Inf_Licenca.ListaModulos.Add(licencaModulo)
                    Next
                End If
                Inf_Licenca.RetornoSQL = "ok"
                Return Inf_Licenca
            End If
        Catch ex As Exception
            ' Unexpected exceptions are reported with a fixed prefix so callers can tell them from
            ' the validation messages above.
            Inf_Licenca.RetornoSQL = "Falha Geral! Detalhes: " & ex.Message
            Return Inf_Licenca
        Finally
            ' Runs after every path, including the early Return statements, so the log shows
            ' exactly what was sent back. For an unrecognised Funcao, it logs the untouched
            ' request while the caller receives Nothing.
            Log.Salvar(log_Path, "Resposta: " & JsonConvert.SerializeObject(Inf_Licenca, Formatting.Indented), 1)
        End Try
    End Function

    ''' <summary>
    ''' Lists the company's licences whose Serial is empty, meaning not yet bound by authentication,
    ''' each tagged with the company's CodigoLiberacao. No Try is present, so a failing lookup
    ''' reaches the caller as a SOAP fault.
    ''' </summary>
    <WebMethod()>
    Public Function ControleLicencaListar(ByVal CNPJ As String) As List(Of Ws_Licenca)
        Dim lista As List(Of Ws_Licenca) = New List(Of Ws_Licenca)

        Dim licencas = MonitorLiberacaoDb.Empresas_Licencas.SelectAllCNPJ(CNPJ)
        Dim empresa = MonitorLiberacaoDb.Empresas.SelectCNPJ(CNPJ)

        For Each licenca In licencas.FindAll(Function(l) String.IsNullOrEmpty(l.Serial))
            Dim _licenca As Ws_Licenca = New Ws_Licenca()
            _licenca.CNPJ = licenca.CNPJ
            _licenca.Codigo = licenca.Codigo
            _licenca.Descricao = licenca.Descricao
            _licenca.Loja = licenca.Loja
            _licenca.PC = licenca.PC
            _licenca.Liberacao = empresa.CodigoLiberacao
            lista.Add(_licenca)
        Next
        Return lista
    End Function

    ''' <summary>
    ''' INSERT records a script execution status stamped with the server time. LOAD returns the
    ''' lines of the file whose path is stored in the Scripts row, read from the server's disk with
    ''' the system default encoding. Other texts return the request unchanged. No Try is present, so
    ''' errors become SOAP faults.
    ''' </summary>
    <WebMethod()>
    Public Function ControleExecutor(Funcao As String, Inf_Executor As Ws_Executor) As Ws_Executor
        If Funcao = "INSERT" Then
            ConexaoBD.EnviarSQL("INSERT INTO [Scripts_Status] ([Cod_Script],[CNPJ],[Status],[Usuario],[DataHora]) VALUES ('" & Inf_Executor.Codigo & "', '" & Inf_Executor.CNPJ & "','" & Inf_Executor.Status & "','" & Inf_Executor.Usuario & "','" & DateTime.Now & "')")
        ElseIf Funcao = "LOAD" Then
            ' Codigo is placed unquoted, so it must be numeric text; a missing row makes Rows(0)
            ' throw before any file is read.
            ConexaoBD.RecebeSQL("SELECT Arquivo FROM Scripts WHERE Codigo = " & Inf_Executor.Codigo)
            Dim linhas As New List(Of String)
            For Each line As String In System.IO.File.ReadAllLines(ConexaoBD.dt.Rows(0).Item("Arquivo").ToString, System.Text.Encoding.Default)
                linhas.Add(line)
            Next
            Inf_Executor.Scripts = linhas
            ConexaoBD.dt.Clear()
        End If
        Return Inf_Executor
    End Function

    ''' <summary>
    ''' Returns the CodigoLiberacao stored for the CNPJ when the row's CNPJ equals the one sent.
    ''' Otherwise, and on any error such as an unknown CNPJ, it returns the caller's own Licenca
    ''' value, so the previous code stays in effect.
    ''' </summary>
    <WebMethod()>
    Public Function VerificarLicenca(CNPJ As String, Licenca As String) As String
        Try
            ConexaoBD.RecebeSQL("Select CNPJ, CodigoLiberacao, LinkBoleto From EMPRESAS WHERE CNPJ = '" & CNPJ & "'")
            Dim codigo As String = ConexaoBD.dt.Rows(0).Item("CodigoLiberacao").ToString
            Dim banco As String = ConexaoBD.dt.Rows(0).Item("CNPJ").ToString
            ConexaoBD.dt.Clear()
            If CNPJ = banco Then
                Return codigo
            Else
                Return Licenca
            End If
        Catch ex As Exception
            My.Computer.FileSystem.WriteAllText("D:\WSMonitor\Log_Erros.txt", Environment.NewLine & Date.Now & " - " & ex.Message, True)
            ConexaoBD.dt.Clear()
            Return Licenca
        End Try
    End Function

    ''' <summary>
    ''' Each of the seven recognised executable names reads its row from Links_Versoes. Three of
    ''' them answer "Versao|Link", and the other four answer Versao alone. Both the different and
    ''' the equal branches end up returning the stored string, so the caller compares the reply with
    ''' its own value to decide whether to update. Lookup failures and unknown names return the
    ''' caller's Versao.
    ''' </summary>
    <WebMethod()>
    Public Function VerificarVersao(Versao As String, Executavel As String) As String
        If Executavel = "MonitorChef_Cliente" Then
            Try
                ConexaoBD.RecebeSQL("SELECT [Link], [Versao] FROM [Links_Versoes] WHERE Software = 'MonitorChef_Cliente'")
                ' For example, a stored version 1.2 with link L gives "1.2|L". A caller that sends
                ' "1.0", or even "1.2", gets "1.2|L" back, because only the full combined string
                ' counts as equal.
                Dim itemRetorno As String = ConexaoBD.dt.Rows(0).Item("Versao").ToString & "|" & ConexaoBD.dt.Rows(0).Item("Link").ToString
                ConexaoBD.dt.Clear()
                If itemRetorno <> Versao Then
                    Return itemRetorno
                Else
                    ConexaoBD.dt.Clear()
                    Return Versao
                End If
            Catch ex As Exception
                ConexaoBD.dt.Clear()
                Return Versao
            End Try
        ElseIf Executavel = "MonitorChef_Mensagem" Then
            Try
                ConexaoBD.RecebeSQL("SELECT [Link], [Versao] FROM [Links_Versoes] WHERE Software = 'MonitorChef_Mensagem'")
                Dim itemRetorno As String = ConexaoBD.dt.Rows(0).Item("Versao").ToString & "|" & ConexaoBD.dt.Rows(0).Item("Link").ToString
                ConexaoBD.dt.Clear()
                If itemRetorno <> Versao Then
                    Return itemRetorno
                Else
                    ConexaoBD.dt.Clear()
                    Return Versao
                End If
            Catch ex As Exception
                ConexaoBD.dt.Clear()
                Return Versao
            End Try
        ElseIf Executavel = "MonitorSys_Cliente" Then
            Try
                ConexaoBD.RecebeSQL("SELECT [Link], [Versao] FROM [Links_Versoes] WHERE Software = 'MonitorSys_Cliente'")
                Dim itemRetorno As String = ConexaoBD.dt.Rows(0).Item("Versao").ToString
                ConexaoBD.dt.Clear()
                If itemRetorno <> Versao Then
                    Return itemRetorno
                Else
                    ConexaoBD.dt.Clear()
                    Return Versao
                End If
            Catch ex As Exception
                ConexaoBD.dt.Clear()
                Return Versao
            End Try
        ElseIf Executavel = "MonitorSys_Mensagem" Then
            Try
                ConexaoBD.RecebeSQL("SELECT [Link], [Versao] FROM [Links_Versoes] WHERE Software = 'MonitorSys_Mensagem'")
                Dim itemRetorno As String = ConexaoBD.dt.Rows(0).Item("Versao").ToString
                ConexaoBD.dt.Clear()
                If itemRetorno <> Versao Then
                    Return itemRetorno
                Else
                    ConexaoBD.dt.Clear()
                    Return Versao
                End If
            Catch ex As Exception
                ConexaoBD.dt.Clear()
                Return Versao
            End Try
        ElseIf Executavel = "LiberadorVELVILIN" Then
            Try
                ConexaoBD.RecebeSQL("SELECT [Link], [Versao] FROM [Links_Versoes] WHERE Software = 'LiberadorVELVILIN'")
                Dim itemRetorno As String = ConexaoBD.dt.Rows(0).Item("Versao").ToString
                ConexaoBD.dt.Clear()
                If itemRetorno <> Versao Then
                    Return itemRetorno
                Else
                    ConexaoBD.dt.Clear()
                    Return Versao
                End If
            Catch ex As Exception
                ConexaoBD.dt.Clear()
                Return Versao
            End Try
        ElseIf Executavel = "MonitorSL_Cliente" Then
            Try
                ConexaoBD.RecebeSQL("SELECT [Link], [Versao] FROM [Links_Versoes] WHERE Software = 'MonitorSL_Cliente'")
                Dim itemRetorno As String = ConexaoBD.dt.Rows(0).Item("Versao").ToString & "|" & ConexaoBD.dt.Rows(0).Item("Link").ToString
                ConexaoBD.dt.Clear()
                If itemRetorno <> Versao Then
                    Return itemRetorno
                Else
                    ConexaoBD.dt.Clear()
                    Return Versao
                End If
            Catch ex As Exception
                ConexaoBD.dt.Clear()
                Return Versao
            End Try
        ElseIf Executavel = "VELVILIN_Boletos" Then
            Try
                ConexaoBD.RecebeSQL("SELECT [Link], [Versao] FROM [Links_Versoes] WHERE Software = 'VELVILIN_Boletos'")
                Dim itemRetorno As String = ConexaoBD.dt.Rows(0).Item("Versao").ToString
                ConexaoBD.dt.Clear()
                If itemRetorno <> Versao Then
                    Return itemRetorno
                Else
                    ConexaoBD.dt.Clear()
                    Return Versao
                End If
            Catch ex As Exception
                ConexaoBD.dt.Clear()
                Return Versao
            End Try

        Else
            Return Versao
        End If
    End Function

    <WebMethod()>
    Public Function VerificarDownload(CNPJ As String, Codigo As String) As String
        Return "link"
    End Function

    ''' <summary>
    ''' Same lookup and encryption as ControleVersao, keyed by the Software name. On failure,
    ''' though, it returns an empty Ws_FTP rather than echoing the input.
    ''' </summary>
    <WebMethod()>
    Public Function ControleAtualizacao(ByVal Software As String) As Ws_FTP
        Dim itemRetorno As New Ws_FTP

        Try
            ConexaoBD.RecebeSQL("SELECT [LoginFTP], [SenhaFTP], [ServidorFTP], [Link], [Versao] FROM [Links_Versoes] WHERE Software = @Software", Parametro("@Software", Software))
            itemRetorno.Login = Crypto.Encrypt(ConexaoBD.dt.Rows(0).Item("LoginFTP").ToString)
            itemRetorno.Senha = Crypto.Encrypt(ConexaoBD.dt.Rows(0).Item("SenhaFTP").ToString)
            itemRetorno.Servidor = Crypto.Encrypt(ConexaoBD.dt.Rows(0).Item("ServidorFTP").ToString)
            itemRetorno.Link = Crypto.Encrypt(ConexaoBD.dt.Rows(0).Item("Link").ToString)
            itemRetorno.Versao = ConexaoBD.dt.Rows(0).Item("Versao").ToString
            Return itemRetorno
        Catch ex As Exception
            Return itemRetorno
        Finally
            ConexaoBD.dt.Clear()
        End Try
    End Function

    ''' <summary>
    ''' Returns download details for Software and, when the CNPJ is known, the version recorded for
    ''' that company and the local version, both through ConverterVersao. Parameters, intermediate
    ''' data, any exception and the final reply are logged to a per-CNPJ log. The reply is returned
    ''' after the Try, so a failure still yields whatever was filled so far.
    ''' </summary>
    <WebMethod()>
    Public Function ControleAtualizacaoPorCNPJ(ByVal Software As String, ByVal CNPJ As String, ByVal VersaoLocal As String) As Ws_FTP
        Dim itemRetorno As New Ws_FTP

        Dim log_Path As String = "ControleAtualizacaoPorCNPJ_" & Funcoes.DesformatarCNPJ(CNPJ)
        Log.Salvar(log_Path, "Parâmertros -> Software: " & Software & " | CNPJ: " & CNPJ & " | VersaoLocal: " & VersaoLocal, 2)

        Try

            Dim link_versao = MonitorLiberacaoDb.Links_Versoes.SelectSoftware(Software)
            Log.Salvar(log_Path, "Versao: " & link_versao.Versao & " | Link: " & link_versao.Link, 0)
            ' FTP fields are filled only when a LoginFTP is stored; otherwise they keep their
            ' defaults and Versao stays unset as well.
            If Not String.IsNullOrEmpty(link_versao.LoginFTP) Then
                itemRetorno.Login = Crypto.Encrypt(link_versao.LoginFTP)
                itemRetorno.Senha = Crypto.Encrypt(link_versao.SenhaFTP)
                itemRetorno.Servidor = Crypto.Encrypt(link_versao.ServidorFTP)
                itemRetorno.Link = Crypto.Encrypt(link_versao.Link)
                itemRetorno.Versao = link_versao.Versao
            End If

            Dim empresa = MonitorLiberacaoDb.Empresas.SelectCNPJ(CNPJ)
            Log.Salvar(log_Path, JsonConvert.SerializeObject(empresa, Formatting.Indented), 0)
            If Not String.IsNullOrEmpty(empresa.CNPJ) Then
                itemRetorno.CNPJ = empresa.CNPJ
                itemRetorno.VersaoCNPJ = ConverterVersao(empresa.VersaoSoftware)
                itemRetorno.VersaoLocal = ConverterVersao(VersaoLocal)
                ' ForcarAtualizacao is read with .Value; a NULL there throws, which the Catch
                ' logs, and the reply then lacks the comparison below.
                itemRetorno.ForcarAtualizacao = empresa.ForcarAtualizacao.Value

                ' Once the client reports a version at least equal to the one recorded, that
                ' version becomes the company's VersaoSoftware and ForcarAtualizacao is cleared. A
                ' forced update therefore stays flagged until the client proves it reached the
                ' target.
                If itemRetorno.VersaoLocal >= itemRetorno.VersaoCNPJ Then
                    itemRetorno.VersaoCNPJ = itemRetorno.VersaoLocal
                    empresa.VersaoSoftware = itemRetorno.VersaoLocal
                    empresa.ForcarAtualizacao = False
                    empresa.Update()
                End If
            End If
        Catch ex As Exception
            Log.Salvar(log_Path, JsonConvert.SerializeObject(ex, Formatting.Indented), 0)
        Finally
            Log.Salvar(log_Path, JsonConvert.SerializeObject(itemRetorno, Formatting.Indented), 0)
        End Try

        Return itemRetorno
    End Function

    ''' <summary>
    ''' Identical lookup to ControleAtualizacao: encrypted credentials, server and link plus the
    ''' plain version, or an empty Ws_FTP when no row is found.
    ''' </summary>
    <WebMethod()>
    Public Function ControleFTP(ByVal Software As String) As Ws_FTP
        Dim itemRetorno As New Ws_FTP

        Try
            ConexaoBD.RecebeSQL("SELECT [LoginFTP], [SenhaFTP], [ServidorFTP], [Link], [Versao] FROM [Links_Versoes] WHERE Software = @Software", Parametro("@Software", Software))
            itemRetorno.Login = Crypto.Encrypt(ConexaoBD.dt.Rows(0).Item("LoginFTP").ToString)
            itemRetorno.Senha = Crypto.Encrypt(ConexaoBD.dt.Rows(0).Item("SenhaFTP").ToString)
            itemRetorno.Servidor = Crypto.Encrypt(ConexaoBD.dt.Rows(0).Item("ServidorFTP").ToString)
            itemRetorno.Link = Crypto.Encrypt(ConexaoBD.dt.Rows(0).Item("Link").ToString)
            itemRetorno.Versao = ConexaoBD.dt.Rows(0).Item("Versao").ToString
            Return itemRetorno
        Catch ex As Exception
            Return itemRetorno
        Finally
            ConexaoBD.dt.Clear()
        End Try
    End Function

    ''' <summary>
    ''' Receives pipe-delimited NFC-e lines from one computer. Old rows for that computer are
    ''' removed, then each line is stored and the company's contact, version and database details
    ''' are refreshed. Field 0 of every line is ignored. The reply is "Sucesso" or an exception
    ''' message, which callers tell apart by the text.
    ''' </summary>
    <WebMethod()>
    Public Function ControleNFCEs(ByVal CNPJ As String, ByVal NFCe_Pacote() As String) As String
        Try
            ' Only the first line is looked at (Exit For): its field 20 names the computer whose
            ' rows for the given CNPJ are deleted. Any error here, such as a line with fewer than
            ' 21 fields, is swallowed.
            For Each line As String In NFCe_Pacote
                Try
                    ConexaoBD.EnviarSQL("DELETE FROM [Controle_NFCEs] WHERE CNPJ = '" & CNPJ & "' and NomeComputador = '" & line.Split("|")(20) & "'")
                Catch ex As Exception
                End Try
                Exit For
            Next
            For Each line As String In NFCe_Pacote
                ' Lines whose field 1 is not "vazio" use the full layout. Fields 1 to 9 and 20
                ' form the NFC-e row, with field 1 as CNPJ instead of the parameter. Fields 10 to
                ' 14 and 2 refresh the company, and fields 17 to 19 go to AtualizarInfoBanco.
                If line.Split("|")(1) <> "vazio" Then
                    ConexaoBD.EnviarSQL("INSERT INTO [Controle_NFCEs] (CNPJ, VersaoSL, Data, Orcamento, Situacao, Status, [Serie_NFCe], [Numero_NFCe], Retorno, NomeComputador) Values ('" & line.Split("|")(1) & "', '" & line.Split("|")(2) & "', '" & line.Split("|")(3) & "', '" & line.Split("|")(4) & "', '" & line.Split("|")(5) & "', '" & line.Split("|")(6) & "', '" & line.Split("|")(7) & "', '" & line.Split("|")(8) & "', '" & line.Split("|")(9) & "', '" & line.Split("|")(20) & "')")
                    ConexaoBD.EnviarSQL("Update Empresas Set [Cidade] = '" & line.Split("|")(10) & "', [UF] = '" & line.Split("|")(11) & "', [Telefone] = '" & line.Split("|")(12) & "', [Email] = '" & line.Split("|")(13) & "', [VersaoSoftware] = '" & line.Split("|")(2) & "', [Certificado] = '" & line.Split("|")(14) & "', [UltimoEnvio] = '" & Date.Now & "' WHERE CNPJ =  '" & line.Split("|")(1) & "'")
                    ConexaoBD.dt.Clear()
                    AtualizarInfoBanco(line.Split("|")(1), line.Split("|")(17), line.Split("|")(18), line.Split("|")(19))
                Else
                    ' A "vazio" line has a shorter layout: CNPJ in field 2, company data in fields
                    ' 5 to 10 and database details in 11 to 13. It also ends processing, so later
                    ' lines are ignored.
                    ConexaoBD.EnviarSQL("Update Empresas Set [Cidade] = '" & line.Split("|")(5) & "', [UF] = '" & line.Split("|")(6) & "', [Telefone] = '" & line.Split("|")(7) & "', [Email] = '" & line.Split("|")(8) & "', [VersaoSoftware] = '" & line.Split("|")(9) & "', [Certificado] = '" & line.Split("|")(10) & "', [UltimoEnvio] = '" & Date.Now & "' WHERE CNPJ =  '" & line.Split("|")(2) & "'")
                    ConexaoBD.dt.Clear()
                    AtualizarInfoBanco(line.Split("|")(2), line.Split("|")(11), line.Split("|")(12), line.Split("|")(13))
                    Exit For
                End If
            Next
            Return "Sucesso"
        Catch ex As Exception
            My.Computer.FileSystem.WriteAllText("D:\WSMonitor\Log_Erros.txt", Environment.NewLine & Date.Now & " - " & ex.Message, True)
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Not a WebMethod, so it is not exposed to SOAP clients. It stores database size, path and
    ''' client version for a CNPJ, and its errors are written to a text file and swallowed so
    ''' ControleNFCEs continues with the next line.
    ''' </summary>
    Sub AtualizarInfoBanco(CNPJ As String, Tamanho As String, Caminho As String, VersaoCliente As String)
        Try
            ConexaoBD.EnviarSQL("Update Empresas Set [TamanhoBanco] = '" & Tamanho & "', [CaminhoBanco] = '" & Caminho & "', [VersaoCliente] = '" & VersaoCliente & "' WHERE CNPJ =  '" & CNPJ & "'")

        Catch ex As Exception
            My.Computer.FileSystem.WriteAllText("D:\WSMonitor\Log_Erros.txt", Environment.NewLine & Date.Now & " Tamanho Banco - " & ex.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' Stores a company certificate. CertificadoNovo decides between insert and update, and Arquivo
    ''' is passed through Crypto.Decrypt before storage. Errors are appended to a certificate log
    ''' file. The Function declares no return type and has no Return, so callers receive Nothing.
    ''' </summary>
    <WebMethod()>
    Public Function ControleCertificado(ByVal CNPJ As String, ByVal Arquivo As String, ByVal Validade As String)
        Try
            If CertificadoNovo(CNPJ) = True Then
                ConexaoBD.EnviarSQL("Insert Into Certificados (CNPJ, Arquivo, Validade) VALUES ('" & CNPJ & "','" & Crypto.Decrypt(Arquivo) & "','" & Validade & "')")
            Else
                ' The row changes only when the incoming Validade is not earlier than the stored
                ' one, so re-sending an older certificate leaves the newer one in place.
                ConexaoBD.EnviarSQL("Update Certificados Set Arquivo = '" & Crypto.Decrypt(Arquivo) & "', Validade = '" & Validade & "' WHERE CNPJ = '" & CNPJ & "' and '" & Validade & "' >= Validade")
            End If
        Catch ex As Exception
            My.Computer.FileSystem.WriteAllText("D:\WSMonitor\Log_Certificado.txt", Environment.NewLine & Date.Now & " CertificadoDigital - " & ex.Message, True)
        End Try
    End Function

    ''' <summary>
    ''' Runs the SQL text passed by the caller on the service's own connection string and returns
    ''' the rows. The table is named because ASMX serializes a DataTable only when it has a
    ''' TableName. On any exception the function falls through and returns Nothing.
    ''' </summary>
    <WebMethod()>
    Public Function ControleConsultas(ByVal ComandoSQL As String) As DataTable
        Try
            Using Conexao As New SqlClient.SqlConnection(ConexaoBD.StringConexao)
                Conexao.Open()
                Dim adaptador As New SqlClient.SqlDataAdapter(ComandoSQL, Conexao)
                Dim Tabela As New DataTable("Consulta")
                ' Fill completes before Return, so the table keeps its rows after the Using block
                ' closes the connection.
                adaptador.Fill(Tabela)
                Return Tabela
            End Using
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Rebuilds the overdue-charge table from the remote API and queues automatic releases for
    ''' companies that left it. The reply's RetornoSQL holds "ok" or the exception message.
    ''' </summary>
    <WebMethod()>
    Public Function ControleInadimplentes(ByVal Funcao As String, ByVal Inf_Inadimplentes As Ws_Inadimplente) As Ws_Inadimplente

        ' These three statements run before Funcao is checked. The current table is copied to the
        ' Temp table before being truncated, so for any Funcao other than UPDATE the main table
        ' simply ends empty.
        ConexaoBD.EnviarSQL("Truncate Table [Empresas_Inadimplentes_Temp]")
        ConexaoBD.EnviarSQL("INSERT INTO [Empresas_Inadimplentes_Temp] (CNPJ, Documento, Vencimento) Select CNPJ, Documento, Vencimento from Empresas_Inadimplentes")
        ConexaoBD.EnviarSQL("Truncate Table [Empresas_Inadimplentes]")

        If Funcao = "UPDATE" Then

            Try

                Dim lista As New List(Of Ws_Cobranca)
                Dim lista_txt As New List(Of String)

                ''READ
                Dim request As HttpWebRequest = TryCast(WebRequest.Create(ConfigurationManager.AppSettings("SuperLogicaApi") & "v2/financeiro/inadimplencia"), HttpWebRequest)
                ' Same request shape as LIST in ControleLicenca, aimed at the overdue-charges
                ' endpoint of the configured API base URL.
                request.Method = "GET"
                request.ContentType = "application/json"
                request.Headers.Add("app_token", "YOUR_APP_TOKEN")
                request.Headers.Add("access_token", "YOUR_ACCESS_TOKEN")
                request.ContentLength = 0

                Dim responseText As String
                Using response As HttpWebResponse = TryCast(request.GetResponse, HttpWebResponse)
                    Using reader As New StreamReader(response.GetResponseStream, System.Text.Encoding.UTF8, True)
                        responseText = Replace(reader.ReadToEnd(), "[{", "")
                    End Using
                End Using
                ' Uses the same comma count as ControleLicenca's LIST: c commas give pieces 0 to
                ' c, each later read as "key:value".
                Dim c As Integer = ContarCaracteres(",", Replace(responseText, """", ""))

                Dim item_inadimplencia As New Ws_Cobranca
                Dim Empresa_Inadimplentes As New Ws_Inadimplente

                For i As Integer = 0 To c
                    lista_txt.Add(Replace(responseText, """", "").Split(",")(i))
                Next

                ' Fields accumulate in item_inadimplencia until link_2via closes a charge and adds
                ' it to lista. A st_cgc_sac key then closes a client and writes all of its pending
                ' charges. Each charge's link must therefore come after its other fields, and each
                ' client's CNPJ after its charges.
                For Each line As String In lista_txt
                    If line.Split(":")(0) = "vl_emitido_recb" Then
                        item_inadimplencia.ValorOriginal = line.Split(":")(1)
                    ElseIf line.Split(":")(0) = "valorcorrigido" Then
                        item_inadimplencia.ValorCorrigido = line.Split(":")(1)
                    ElseIf line.Split(":")(0) = "id_recebimento_recb" Then
                        item_inadimplencia.Documento = line.Split(":")(1)
                    ElseIf line.Split(":")(0) = "dt_vencimento_recb" Then
                        ' "\/" is the JSON-escaped slash in dates; replacing it gives a date with
                        ' plain slashes.
                        item_inadimplencia.Vencimento = Replace(line.Split(":")(1), "\/", "/")
                    ElseIf line.Split(":")(0) = "diasatraso" Then
                        item_inadimplencia.DiasAtraso = line.Split(":")(1)
                    ElseIf line.Split(":")(0) = "link_2via" Then
                        ' The link is taken as the whole piece minus its "link_2via:" prefix
                        ' instead of Split(":")(1), because a URL's own colon would cut that field
                        ' short.
                        item_inadimplencia.LinkBoleto = Replace(Replace(line, "\/", "/"), "link_2via:", "")
                        lista.Add(item_inadimplencia)
                        item_inadimplencia = New Ws_Cobranca
                    ElseIf line.Split(":")(0) = "st_cgc_sac" Then
                        Empresa_Inadimplentes.CNPJ = line.Split(":")(1)
                        Empresa_Inadimplentes.cobranca = lista
                        For Each itm As Ws_Cobranca In lista
                            ' Only 14-character CNPJs are written. They are formatted with the
                            ' mask, so 12345678000195 becomes "12.345.678/0001-95", and
                            ' 01234567000189 becomes "01.234.567/0001-89" because the mask pads
                            ' the lost leading zero. Non-digit text makes Convert.ToUInt64 throw,
                            ' which ends the call in the Catch.
                            If Empresa_Inadimplentes.CNPJ.Length = 14 Then
                                ConexaoBD.EnviarSQL("INSERT INTO [Empresas_Inadimplentes] ([CNPJ], [Documento], [Vencimento], [DiasAtarso], [ValorOriginal], [ValorCorrigido], [Link]) VALUES ('" & Convert.ToUInt64(Empresa_Inadimplentes.CNPJ).ToString("00\.000\.000\/0000\-00") & "', '" & itm.Documento & "', '" & itm.Vencimento & "', '" & itm.DiasAtraso & "', '" & itm.ValorOriginal & "', '" & itm.ValorCorrigido & "', '" & itm.LinkBoleto & "')")
                            End If
                        Next
                        ' A new list is started for each client, so charges are never written
                        ' under the next client's CNPJ.
                        lista = New List(Of Ws_Cobranca)
                    End If
                Next

                ' CNPJs present in the snapshot but missing from the rebuilt table get a
                ' 'Pendente' row in Liberacao_Auto. The row holds their old Documento, and their
                ' old Vencimento becomes DataBloqueio.
                ConexaoBD.EnviarSQL("INSERT INTO [Liberacao_Auto] (CNPJ, Documento, DataBloqueio, Situacao) Select CNPJ, Documento, Vencimento, 'Pendente' from Empresas_Inadimplentes_Temp Where CNPJ not in (Select CNPJ from Empresas_Inadimplentes)")

                Inf_Inadimplentes.RetornoSQL = "ok"
            Catch ex As Exception
                ' On failure, the main table may be empty or partly rebuilt, since the truncate
                ' already ran and inserts are not undone.
                Inf_Inadimplentes.RetornoSQL = ex.Message
                Return Inf_Inadimplentes
            End Try

        End If
        Return Inf_Inadimplentes
    End Function

End Class
