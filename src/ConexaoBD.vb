Option Strict On
Option Explicit On
Imports System.Data.SqlClient
Imports System.Text

Module ConexaoBD
    Enum FuncaoBD
        Inserir
        Atualizar
        Excluir
    End Enum


    ' The result table and status of RecebeSQL and EnviarSQL belong to the thread of the request
    ' that ran them, so requests served at the same time never read each other's rows or status.
    <ThreadStatic> Private _dt As DataTable
    <ThreadStatic> Public _retornoSQL As String

    ''' <summary>
    ''' Creates an empty table on first read in a thread, so callers never get Nothing, even before
    ''' any RecebeSQL call in that thread.
    ''' </summary>
    Public Property dt As DataTable
        Get
            If _dt Is Nothing Then _dt = New DataTable
            Return _dt
        End Get
        Set(ByVal value As DataTable)
            _dt = value
        End Set
    End Property

    ''' <summary>
    ''' Reads the "MonitorLiberacao" entry from the application configuration on every call; every
    ''' connection this module opens uses it.
    ''' </summary>
    Public Function StringConexao() As String
        Return ConfigurationManager.ConnectionStrings("MonitorLiberacao").ConnectionString
    End Function

#Region "Funções Complementares"

    ''' <summary>
    ''' Turns one column of the current reader row into text. A NULL gives "" by default or "False"
    ''' when CampoBoolean is set, so the callers that wrap the result in CBool get False instead of
    ''' a conversion error. Callers pass Nothing for plain fields, which Visual Basic reads as
    ''' False. A column name missing from the result set makes the reader's indexer throw, so each
    ''' mapping loop below relies on its query returning every column it names.
    ''' </summary>
    Private Function drCorrigir(ByVal dr As System.Data.SqlClient.SqlDataReader, ByVal NomeCampo As String, Optional ByVal CampoBoolean As Boolean = False) As String
        If dr(NomeCampo) IsNot DBNull.Value Then
            Return CStr(dr(NomeCampo))
        Else
            If CampoBoolean = False Then Return ""
            Return "False"
        End If
    End Function

    Private Sub AdicionarParametro(ByVal Comando As SqlCommand, ByVal Nome As String, ByVal Valor As Object)
        ' AddWithValue takes the SQL type from the runtime type of the value. Nothing is sent as
        ' "" rather than as a database NULL, so optional fields are stored as empty strings.
        Comando.Parameters.AddWithValue(Nome, If(Valor, CObj("")))
    End Sub

    ''' <summary>
    ''' A parameter for RecebeSQL and EnviarSQL. The value goes as the text that concatenating it
    ''' into the command gave, and Nothing as an empty string.
    ''' </summary>
    Public Function Parametro(ByVal Nome As String, ByVal Valor As Object) As SqlParameter
        Return New SqlParameter(Nome, If(CStr(Valor), ""))
    End Function

    ''' <summary>
    ''' Resolves a workstation code from the machine's network cards. It looks up which station
    ''' already owns any of the cards' MAC addresses. When none is found, it creates a new station
    ''' row and registers every card under it. When the computer name, CNPJ or card list is empty,
    ''' no query runs and the caller's own EstacaoCodigo is returned.
    ''' </summary>
    Public Function ConsultarAtualizarEstacao(ByVal empresaUp As WsEmpresa) As Integer
        If empresaUp.NomeComputador <> "" And empresaUp.CNPJ <> "" And empresaUp.lstPlacasRede.Count > 0 Then
            Dim _macs As String = "", _estacaoCodigo As String = "0"
            Dim _parametrosMac As New List(Of SqlParameter)

            If empresaUp.lstPlacasRede.Count > 0 Then
                For Each placaRede As WsPlacaRede In empresaUp.lstPlacasRede
                    ' Builds the IN list and its parameters together. The name is taken from the
                    ' count before each Add, so placeholders and parameters match. For example,
                    ' two cards give "@MAC0,@MAC1" with parameters @MAC0 and @MAC1.
                    If _macs <> "" Then _macs += ","
                    _macs += "@MAC" & _parametrosMac.Count
                    _parametrosMac.Add(New SqlParameter("@MAC" & _parametrosMac.Count, If(placaRede.MAC, "")))
                Next
            End If

            Dim Conexao As New SqlConnection(StringConexao)
            Dim Comando As New SqlCommand

            Comando.Connection = Conexao

            Conexao.Open()
            Try
                ' One row per station that owns at least one of the MACs. Only the first row is
                ' read, and there is no ORDER BY, so when the cards are spread over several
                ' stations the server's row order decides which code wins.
                Comando.CommandText = "Select CodigoEstacao, COUNT(CodigoEstacao) as Quantidade from EstacoesMACs where MAC in (" & _macs & ") group by CodigoEstacao"
                Comando.Parameters.AddRange(_parametrosMac.ToArray)
                Dim dr As System.Data.SqlClient.SqlDataReader = Comando.ExecuteReader
                ' HasRows reports whether the result had any row at all. It therefore confirms
                ' that Read landed on a row.
                dr.Read()

                If dr.HasRows Then
                    _estacaoCodigo = CStr(dr("CodigoEstacao"))
                End If

            Catch ex As Exception
                ' On any failure here, _estacaoCodigo stays "0". The code below then takes the
                ' registration path as if no station matched.
                Log.Salvar("Funcao ConsultarEstacao. Detalhes: " & ex.Message)
            Finally
                Conexao.Close()
            End Try

            ' "0" is the not-found marker set above. Any code read from the database takes the
            ' Else branch.
            If CDbl(_estacaoCodigo) = 0 Then

                Comando = New SqlCommand

                Conexao = New SqlConnection(StringConexao)
                Comando.Connection = Conexao

                Conexao.Open()
                Try
                    ' Both statements run in one batch. The insert uses MAX(Codigo)+1, or 1 when
                    ' the table is empty, and the trailing SELECT returns the MAX again, which is
                    ' read back as the new code. For example, with an existing maximum of 7, the
                    ' insert writes 8 and 8 is returned.
                    Comando.CommandText = "Insert INTO Estacoes(Codigo, CNPJ, NomeWindows) VALUES (COALESCE((Select MAX(Codigo) as Codigo from Estacoes), 0) + 1 ,@CNPJ,@NomeWindows); Select MAX(Codigo) as Codigo from Estacoes"
                    AdicionarParametro(Comando, "@CNPJ", empresaUp.CNPJ)
                    AdicionarParametro(Comando, "@NomeWindows", empresaUp.NomeComputador)
                    Dim dr As System.Data.SqlClient.SqlDataReader = Comando.ExecuteReader
                    dr.Read()

                    If dr.HasRows Then
                        _estacaoCodigo = CStr(dr("Codigo"))
                    End If

                Catch ex As Exception
                    Log.Salvar("Funcao ConsultarEstacao. Detalhes: " & ex.Message)
                Finally
                    Conexao.Close()
                End Try

                ' Each card is inserted on its own connection under the code obtained above. If
                ' that insert failed, the code is still "0", and the cards are registered under 0.
                For Each placaRede As WsPlacaRede In empresaUp.lstPlacasRede

                    Comando = New SqlCommand

                    Conexao = New SqlConnection(StringConexao)
                    Comando.Connection = Conexao

                    Conexao.Open()
                    Try
                        Comando.CommandText = "INSERT INTO [EstacoesMACs] (CodigoEstacao, MAC, NomePlaca) VALUES (@CodigoEstacao, @MAC, @NomePlaca)"
                        AdicionarParametro(Comando, "@CodigoEstacao", _estacaoCodigo)
                        AdicionarParametro(Comando, "@MAC", placaRede.MAC)
                        AdicionarParametro(Comando, "@NomePlaca", placaRede.Descricao)
                        ' ExecuteReader still runs the INSERT. The reader is never read, and
                        ' closing the connection in Finally releases it.
                        Comando.ExecuteReader()

                    Catch ex As Exception
                        Log.Salvar("Funcao ConsultarEstacao. Detalhes: " & ex.Message)
                    Finally
                        Conexao.Close()
                    End Try
                Next

                Return CInt(_estacaoCodigo)

            Else
                Return CInt(_estacaoCodigo)
            End If
        Else
            ' Fallback when the identifying data is incomplete. CInt requires the caller's
            ' EstacaoCodigo to hold numeric text.
            Return CInt(empresaUp.EstacaoCodigo)
        End If
    End Function

    ''' <summary>
    ''' Replaces the stored NFC-e list for one CNPJ and computer. It first deletes all of that
    ''' pair's rows, then inserts each entry of lstNFCe on its own connection. Each statement
    ''' commits on its own, so a failed insert leaves the earlier ones in place. Errors are only
    ''' logged, and the result is True in every path that returns.
    ''' </summary>
    Public Function AtualizarNFCE(ByVal EmpresaUp As WsEmpresa) As Boolean
        Dim Conexao As New SqlConnection(StringConexao)
        Dim Comando As New SqlCommand

        Comando.Connection = Conexao

        ' Open sits outside the Try, so a connection failure reaches the caller instead of being
        ' logged. The same holds for each Open in the insert loop.
        Conexao.Open()
        Try
            Comando.CommandText = "Delete from [ControleNFCEs] WHERE CNPJ = @CNPJ and NomeComputador = @NomeComputador"
            AdicionarParametro(Comando, "@CNPJ", EmpresaUp.CNPJ)
            AdicionarParametro(Comando, "@NomeComputador", EmpresaUp.NomeComputador)
            Comando.ExecuteReader()

        Catch ex As Exception
            Log.Salvar("Funcao AtualizarNFCeDelete. Detalhes: " & ex.Message)
        Finally
            Conexao.Close()
        End Try

        For Each NFCe As WsNFCe In EmpresaUp.lstNFCe

            Comando = New SqlCommand

            Conexao = New SqlConnection(StringConexao)
            Comando.Connection = Conexao

            Conexao.Open()
            Try
                ' Retorno is always written as an empty string. Every other value comes from the
                ' caller's object.
                Comando.CommandText = "INSERT INTO [ControleNFCEs] (CNPJ, Data, Orcamento, Numero, Serie, Chave, Valor, Situacao, Status, Retorno, NomeComputador) Values (@CNPJ, @Data, @Orcamento, @Numero, @Serie, @Chave, @Valor, @Situacao, @Status, '', @NomeComputador)"
                AdicionarParametro(Comando, "@CNPJ", EmpresaUp.CNPJ)
                AdicionarParametro(Comando, "@Data", NFCe.Data)
                AdicionarParametro(Comando, "@Orcamento", NFCe.Orcamento)
                AdicionarParametro(Comando, "@Numero", NFCe.Numero)
                AdicionarParametro(Comando, "@Serie", NFCe.Serie)
                AdicionarParametro(Comando, "@Chave", NFCe.Chave)
                ' CStr formats the Double using the current culture, and the server converts that
                ' text into the column's type.
                AdicionarParametro(Comando, "@Valor", CStr(NFCe.Valor))
                AdicionarParametro(Comando, "@Situacao", NFCe.Situacao)
                AdicionarParametro(Comando, "@Status", NFCe.Status)
                AdicionarParametro(Comando, "@NomeComputador", EmpresaUp.NomeComputador)
                Comando.ExecuteReader()

            Catch ex As Exception
                Log.Salvar("Funcao AtualizarNFCEInserir. Detalhes: " & ex.Message)
            Finally
                Conexao.Close()
            End Try

        Next NFCe


        Return True
    End Function

    ''' <summary>
    ''' Lists every NFC-e row stored for the company's CNPJ, across all computers. NomeComputador is
    ''' not read back. On an error, the rows mapped before the failure are returned.
    ''' </summary>
    Public Function ConsultarListaNFCe(ByVal empresa As WsEmpresa) As List(Of WsNFCe)
        Dim lst As New List(Of WsNFCe)
        Dim obj As New WsNFCe

        Dim Conexao As New SqlConnection(StringConexao)
        Dim Comando As New SqlCommand


        Comando.Connection = Conexao


        Comando.CommandText = "SELECT * FROM ControleNFCEs WHERE CNPJ = @CNPJ"
        AdicionarParametro(Comando, "@CNPJ", empresa.CNPJ)
        Try
            Conexao.Open()
            Dim dr As System.Data.SqlClient.SqlDataReader = Comando.ExecuteReader


            Do While dr.Read
                obj.CNPJ = drCorrigir(dr, "CNPJ", Nothing)
                obj.Data = drCorrigir(dr, "Data", Nothing)
                obj.Orcamento = drCorrigir(dr, "Orcamento", Nothing)
                obj.Numero = drCorrigir(dr, "Numero", Nothing)
                obj.Serie = drCorrigir(dr, "Serie", Nothing)
                obj.Chave = drCorrigir(dr, "Chave", Nothing)
                ' A NULL Valor reaches CDbl as "", which throws. The Catch then returns the list
                ' as filled so far.
                obj.Valor = CDbl(drCorrigir(dr, "Valor", Nothing))
                obj.Situacao = drCorrigir(dr, "Situacao", Nothing)
                obj.Status = drCorrigir(dr, "Status", Nothing)

                lst.Add(obj)
                ' A fresh object after each Add keeps every list element distinct. Reusing obj
                ' would make all entries point to the last row.
                obj = New WsNFCe
            Loop

            Return lst
        Catch ex As Exception
            Log.Salvar("Funcao ConsultarListaEmpresas. Detalhes: " & ex.Message)
            Return lst
        Finally
            Conexao.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns one WsPlacaRede per MAC, not per station. For example, a station with three cards
    ''' yields three entries that share the same EstacaoCodigo and NomeWindows.
    ''' </summary>
    Public Function ConsultarListaEstacoes(ByVal empresa As WsEmpresa) As List(Of WsPlacaRede)
        Dim lst As New List(Of WsPlacaRede)
        Dim obj As New WsPlacaRede

        Dim Conexao As New SqlConnection(StringConexao)
        Dim Comando As New SqlCommand


        Comando.Connection = Conexao


        ' The comma join with the WHERE condition acts as an inner join, so stations without any
        ' MAC rows are left out.
        Comando.CommandText = "Select Estacoes.Codigo as Codigo, Estacoes.CNPJ as CNPJ, Estacoes.NomeWindows as NomeWindows, EstacoesMACs.MAC as MAC, EstacoesMACs.NomePlaca as NomePlaca from Estacoes, EstacoesMACs where EstacoesMACs.CodigoEstacao = Estacoes.Codigo and Estacoes.CNPJ = @CNPJ"
        AdicionarParametro(Comando, "@CNPJ", empresa.CNPJ)
        Try
            Conexao.Open()
            Dim dr As System.Data.SqlClient.SqlDataReader = Comando.ExecuteReader


            Do While dr.Read
                obj.MAC = drCorrigir(dr, "MAC", Nothing)
                obj.NomeWindows = drCorrigir(dr, "NomeWindows", Nothing)
                obj.Descricao = drCorrigir(dr, "NomePlaca", Nothing)
                obj.EstacaoCodigo = drCorrigir(dr, "Codigo", Nothing)
                lst.Add(obj)
                obj = New WsPlacaRede
            Loop

            Return lst
        Catch ex As Exception
            Log.Salvar("Funcao ConsultarListaPlacas. Detalhes: " & ex.Message)
            Return lst
        Finally
            Conexao.Close()
        End Try
    End Function

    ''' <summary>
    ''' Runs one of four operations on the download links table, chosen by arquivo.Funcao. Only
    ''' Consultar returns rows. The write operations return an empty list, whether they succeed or
    ''' fail, so the result does not tell them apart.
    ''' </summary>
    Public Function CentralDownloads(ByVal arquivo As WsArquivo) As List(Of WsArquivo)
        Dim lst As New List(Of WsArquivo)
        Dim obj As New WsArquivo


        Dim Conexao As New SqlConnection(StringConexao)
        Dim Comando As New SqlCommand

        Comando.Connection = Conexao

        ' With any other Funcao, CommandText stays empty. ExecuteReader then throws, the error is
        ' logged, and an empty list is returned.
        If arquivo.Funcao = WSMonitor.FuncaoArquivo.Consultar Then
            Comando.CommandText = "SELECT [Codigo], [Nome], [Link], [Tipo], [LoginFTP], [SenhaFTP] FROM [Links_Arquivos]"

        ElseIf arquivo.Funcao = WSMonitor.FuncaoArquivo.Inserir Then
            Comando.CommandText = "INSERT INTO [Links_Arquivos] ([Nome], [Link], [Tipo], [LoginFTP], [SenhaFTP]) VALUES (@Nome, @Link, @Tipo, @LoginFTP, @SenhaFTP)"
            AdicionarParametro(Comando, "@Nome", arquivo.Nome)
            AdicionarParametro(Comando, "@Link", arquivo.Link)
            AdicionarParametro(Comando, "@Tipo", arquivo.Tipo)
            AdicionarParametro(Comando, "@LoginFTP", arquivo.Login)
            AdicionarParametro(Comando, "@SenhaFTP", arquivo.Senha)

        ElseIf arquivo.Funcao = WSMonitor.FuncaoArquivo.Atualizar Then
            Comando.CommandText = "UPDATE [Links_Arquivos] SET [Nome] = @Nome, [Link] = @Link, [Tipo] = @Tipo, [LoginFTP] = @LoginFTP, [SenhaFTP] = @SenhaFTP WHERE Codigo = @Codigo"
            AdicionarParametro(Comando, "@Nome", arquivo.Nome)
            AdicionarParametro(Comando, "@Link", arquivo.Link)
            AdicionarParametro(Comando, "@Tipo", arquivo.Tipo)
            AdicionarParametro(Comando, "@LoginFTP", arquivo.Login)
            AdicionarParametro(Comando, "@SenhaFTP", arquivo.Senha)
            AdicionarParametro(Comando, "@Codigo", arquivo.Codigo)

        ElseIf arquivo.Funcao = WSMonitor.FuncaoArquivo.Excluir Then
            Comando.CommandText = "DELETE FROM [Links_Arquivos] WHERE Codigo = @Codigo"
            AdicionarParametro(Comando, "@Codigo", arquivo.Codigo)
        End If

        Try
            Conexao.Open()
            Dim dr As System.Data.SqlClient.SqlDataReader = Comando.ExecuteReader

            Do While dr.Read
                obj.Codigo = drCorrigir(dr, "Codigo", Nothing)
                obj.Nome = drCorrigir(dr, "Nome", Nothing)
                obj.Link = drCorrigir(dr, "Link", Nothing)
                obj.Login = drCorrigir(dr, "LoginFTP", Nothing)
                obj.Senha = drCorrigir(dr, "SenhaFTP", Nothing)
                obj.Tipo = drCorrigir(dr, "Tipo", Nothing)
                lst.Add(obj)
                obj = New WsArquivo
            Loop

            Return lst
        Catch ex As Exception
            Log.Salvar("Funcao CentralDownloads. Detalhes: " & ex.Message)
            Return lst
        Finally
            Conexao.Close()
        End Try

    End Function

    ''' <summary>
    ''' Removes the dots, dash and slash of a formatted CNPJ. For example, "12.345.678/0001-90"
    ''' becomes "12345678000190". If Replace throws, the input comes back unchanged.
    ''' </summary>
    Public Function DesformatarCNPJ(ByVal CNPJ As String) As String
        Try
            Return Replace(Replace(Replace(CNPJ, ".", ""), "-", ""), "/", "")
        Catch ex As Exception
            Return CNPJ
        End Try
    End Function
#End Region

#Region "Coleções / Funções"

    ''' <summary>
    ''' Single entry point for company records, dispatched on empresaUp.Funcao. Listar, and any
    ''' Funcao not listed, return all companies; Consultar returns one by CNPJ. Inserir, Atualizar
    ''' and Excluir write and then append one marker element with RetornoSQL "ok". On failure, the
    ''' list ends with an element whose RetornoSQL holds the exception message, so callers check
    ''' RetornoSQL rather than the list length.
    ''' </summary>
    Public Function Empresas(ByVal empresaUp As WsEmpresa) As List(Of WsEmpresa)
        Dim lst As New List(Of WsEmpresa)
        Dim obj As New WsEmpresa

        Dim Conexao As New SqlConnection(StringConexao)
        Dim Comando As New SqlCommand

        Comando.Connection = Conexao

        If empresaUp.Funcao = WSMonitor.FuncaoEmpresa.Listar Then
            ' DiasBloquear is the number of days from now until DataBloqueio: positive when the
            ' date is ahead, negative once it has passed. COALESCE turns a NULL date into 0, which
            ' is what lets CInt below parse it.
            Comando.CommandText = "SELECT *, COALESCE((DateDiff (Day, GetDate(), [DataBloqueio])),0) as DiasBloquear FROM Empresas"

        ElseIf empresaUp.Funcao = WSMonitor.FuncaoEmpresa.Consultar Then
            Comando.CommandText = "SELECT *, COALESCE((DateDiff (Day, GetDate(), [DataBloqueio])),0) as DiasBloquear FROM Empresas WHERE [CNPJ] = @CNPJ"
            AdicionarParametro(Comando, "@CNPJ", empresaUp.CNPJ)

        ElseIf empresaUp.Funcao = WSMonitor.FuncaoEmpresa.Inserir Then
            ' Selecao and Inativo start at '0', and DataBloqueio starts at a fixed past date.
            ' Those values do not come from the caller.
            Comando.CommandText = "INSERT INTO [Empresas] ([CNPJ], [Razao], [Fantasia], [Selecao], [Cidade], [UF], [Telefone], [Email], [Endereco], [Numero],[CEP],[Bairro],[IdSuperLogica], [Inativo], [softSuperLoja], [softSysPDV], [softTOTVsChef], [softStore], [softTEF], [softOutros], [DataBloqueio], [DiaVencimento]) VALUES (@CNPJ, @Razao, @Fantasia,'0', @Cidade, @UF, @Telefone, @Email, @Endereco, @Numero, @CEP, @Bairro, @IdSuperLogica,'0', @softSuperLoja, @softSysPDV, @softTOTVsChef, @softStore, @softTEF, @softOutros, '01/01/2000', @DiaVencimento)"
            AdicionarParametro(Comando, "@CNPJ", empresaUp.CNPJ)
            AdicionarParametro(Comando, "@Razao", empresaUp.Razao)
            AdicionarParametro(Comando, "@Fantasia", empresaUp.Fantasia)
            AdicionarParametro(Comando, "@Cidade", empresaUp.EnderecoCidade)
            AdicionarParametro(Comando, "@UF", empresaUp.EnderecoUF)
            AdicionarParametro(Comando, "@Telefone", empresaUp.Telefone)
            AdicionarParametro(Comando, "@Email", empresaUp.Email)
            AdicionarParametro(Comando, "@Endereco", empresaUp.EnderecoLogradouro)
            AdicionarParametro(Comando, "@Numero", empresaUp.EnderecoNumero)
            AdicionarParametro(Comando, "@CEP", empresaUp.EnderecoCEP)
            AdicionarParametro(Comando, "@Bairro", empresaUp.EnderecoBairro)
            AdicionarParametro(Comando, "@IdSuperLogica", empresaUp.IdSuperLogica)
            AdicionarParametro(Comando, "@softSuperLoja", CStr(empresaUp.softSuperLoja))
            AdicionarParametro(Comando, "@softSysPDV", CStr(empresaUp.softSysPDV))
            AdicionarParametro(Comando, "@softTOTVsChef", CStr(empresaUp.softTOTVsChef))
            AdicionarParametro(Comando, "@softStore", CStr(empresaUp.softStore))
            AdicionarParametro(Comando, "@softTEF", CStr(empresaUp.softTEF))
            AdicionarParametro(Comando, "@softOutros", CStr(empresaUp.softOutros))
            AdicionarParametro(Comando, "@DiaVencimento", empresaUp.DiaVencimento)

        ElseIf empresaUp.Funcao = WSMonitor.FuncaoEmpresa.Atualizar Then
            Comando.CommandText = "UPDATE [Empresas] SET [Razao] = @Razao ,[Fantasia] = @Fantasia, [Cidade] = @Cidade,[UF] = @UF,[Telefone] = @Telefone,[Email] = @Email,[Endereco] = @Endereco,[Numero] = @Numero,[CEP] = @CEP,[Bairro] = @Bairro,[IdSuperLogica] = @IdSuperLogica, [SoftSuperLoja] = @softSuperLoja, [SoftSysPDV] = @softSysPDV, [SoftTOTVsChef] = @softTOTVsChef, [SoftStore] = @softStore, [SoftTEF] = @softTEF, [SoftOutros] = @softOutros, [DiaVencimento] = @DiaVencimento  WHERE CNPJ = @CNPJ"
            AdicionarParametro(Comando, "@Razao", empresaUp.Razao)
            AdicionarParametro(Comando, "@Fantasia", empresaUp.Fantasia)
            AdicionarParametro(Comando, "@Cidade", empresaUp.EnderecoCidade)
            AdicionarParametro(Comando, "@UF", empresaUp.EnderecoUF)
            AdicionarParametro(Comando, "@Telefone", empresaUp.Telefone)
            AdicionarParametro(Comando, "@Email", empresaUp.Email)
            AdicionarParametro(Comando, "@Endereco", empresaUp.EnderecoLogradouro)
            AdicionarParametro(Comando, "@Numero", empresaUp.EnderecoNumero)
            AdicionarParametro(Comando, "@CEP", empresaUp.EnderecoCEP)
            AdicionarParametro(Comando, "@Bairro", empresaUp.EnderecoBairro)
            AdicionarParametro(Comando, "@IdSuperLogica", empresaUp.IdSuperLogica)
            AdicionarParametro(Comando, "@softSuperLoja", CStr(empresaUp.softSuperLoja))
            AdicionarParametro(Comando, "@softSysPDV", CStr(empresaUp.softSysPDV))
            AdicionarParametro(Comando, "@softTOTVsChef", CStr(empresaUp.softTOTVsChef))
            AdicionarParametro(Comando, "@softStore", CStr(empresaUp.softStore))
            AdicionarParametro(Comando, "@softTEF", CStr(empresaUp.softTEF))
            AdicionarParametro(Comando, "@softOutros", CStr(empresaUp.softOutros))
            AdicionarParametro(Comando, "@DiaVencimento", empresaUp.DiaVencimento)
            AdicionarParametro(Comando, "@CNPJ", empresaUp.CNPJ)

        ElseIf empresaUp.Funcao = WSMonitor.FuncaoEmpresa.Excluir Then
            ' Excluir does not delete the row. It writes the caller's Inativo flag, so the same
            ' branch can deactivate and reactivate a company.
            Comando.CommandText = "UPDATE [Empresas] SET [Inativo] = @Inativo WHERE CNPJ = @CNPJ"
            AdicionarParametro(Comando, "@Inativo", CStr(empresaUp.Inativo))
            AdicionarParametro(Comando, "@CNPJ", empresaUp.CNPJ)
        Else
            Comando.CommandText = "SELECT *, COALESCE((DateDiff (Day, GetDate(), [DataBloqueio])),0) as DiasBloquear FROM Empresas"
        End If


        Try
            Conexao.Open()
            Dim dr As System.Data.SqlClient.SqlDataReader = Comando.ExecuteReader

            Do While dr.Read
                obj.CNPJ = drCorrigir(dr, "CNPJ", Nothing)
                ' Same CNPJ column, stripped of punctuation by DesformatarCNPJ.
                obj.CNPJDesformatado = DesformatarCNPJ(drCorrigir(dr, "CNPJ", Nothing))
                obj.Razao = drCorrigir(dr, "Razao", Nothing)
                obj.Fantasia = drCorrigir(dr, "Fantasia", Nothing)
                obj.Telefone = drCorrigir(dr, "Telefone", Nothing)
                obj.Email = drCorrigir(dr, "Email", Nothing)
                obj.EnderecoLogradouro = drCorrigir(dr, "Endereco", Nothing)
                obj.EnderecoNumero = drCorrigir(dr, "Numero", Nothing)
                obj.EnderecoCEP = drCorrigir(dr, "CEP", Nothing)
                obj.EnderecoBairro = drCorrigir(dr, "Bairro", Nothing)
                obj.EnderecoCidade = drCorrigir(dr, "Cidade", Nothing)
                obj.EnderecoUF = drCorrigir(dr, "UF", Nothing)
                obj.IdSuperLogica = drCorrigir(dr, "idSuperLogica", Nothing)
                obj.UltimoEnvio = drCorrigir(dr, "UltimoEnvio", Nothing)
                obj.MonitorVersao = drCorrigir(dr, "VersaoCliente", Nothing)

                obj.LiberacaoDataBloqueio = drCorrigir(dr, "DataBloqueio", Nothing)
                obj.LiberacaoDiasBloqueio = CInt(drCorrigir(dr, "DiasBloquear", Nothing))
                ' Passing True makes a NULL flag read as "False". CBool then accepts the
                ' "True"/"False" text that CStr produces for a bit value.
                obj.Inativo = CBool(drCorrigir(dr, "Inativo", True))
                obj.LiberacaoCodigo = drCorrigir(dr, "CodigoLiberacao", Nothing)
                obj.TefSite = drCorrigir(dr, "TefSite", Nothing)
                obj.TefUsuario = drCorrigir(dr, "TefUsuario", Nothing)
                obj.TefSenha = drCorrigir(dr, "TefSenha", Nothing)
                obj.DiaVencimento = CInt(drCorrigir(dr, "DiaVencimento", Nothing))

                obj.softSuperLoja = CBool(drCorrigir(dr, "SoftSuperLoja", True))
                obj.softSysPDV = CBool(drCorrigir(dr, "SoftSysPDV", True))
                obj.softTOTVsChef = CBool(drCorrigir(dr, "SoftTOTVsChef", True))
                obj.softStore = CBool(drCorrigir(dr, "SoftStore", True))
                obj.softTEF = CBool(drCorrigir(dr, "SoftTEF", True))
                obj.softOutros = CBool(drCorrigir(dr, "SoftOutros", True))

                ' Each company row opens two more connections, one for its NFC-e list and one for
                ' its stations. Both are keyed on the CNPJ just read, so a full list costs two
                ' extra queries per company.
                obj.lstNFCe = ConsultarListaNFCe(obj)
                obj.lstPlacasRede = ConsultarListaEstacoes(obj)

                obj.RetornoSQL = "ok"
                lst.Add(obj)
                obj = New WsEmpresa
            Loop

            ' A write returns no rows, so this marker is the only element a successful Inserir,
            ' Atualizar or Excluir returns.
            If empresaUp.Funcao = WSMonitor.FuncaoEmpresa.Inserir Then
                obj = New WsEmpresa
                obj.RetornoSQL = "ok"
                lst.Add(obj)
            End If

            If empresaUp.Funcao = WSMonitor.FuncaoEmpresa.Atualizar Then
                obj = New WsEmpresa
                obj.RetornoSQL = "ok"
                lst.Add(obj)
            End If

            If empresaUp.Funcao = WSMonitor.FuncaoEmpresa.Excluir Then
                obj = New WsEmpresa
                obj.RetornoSQL = "ok"
                lst.Add(obj)
            End If

            Return lst
        Catch ex As Exception
            ' The error element is appended after any rows already mapped, so it is always the
            ' last element of the list.
            Log.Salvar2("Funcao ConsultarListaEmpresas. Detalhes: " & ex.Message)
            obj = New WsEmpresa
            obj.RetornoSQL = ex.Message
            lst.Add(obj)
            Return lst
        Finally
            Conexao.Close()
        End Try
    End Function

    ''' <summary>
    ''' Reads or appends the license audit trail. Historico returns a CNPJ's entries, newest first.
    ''' Listar builds no command, so it ends in the Catch with an empty list. Every other Funcao
    ''' appends a history row recording that action.
    ''' </summary>
    Public Function LicencasHistorico(ByVal licencaUp As WsLicenca) As List(Of WsLicenca)
        Dim lst As New List(Of WsLicenca)
        Dim obj As New WsLicenca

        Dim Conexao As New SqlConnection(StringConexao)
        Dim Comando As New SqlCommand

        Comando.Connection = Conexao

        If licencaUp.Funcao = WSMonitor.FuncaoLicenca.Historico Then
            Comando.CommandText = "SELECT [CNPJ],[Acao],[Loja],[PC],[Descricao],[Valor],[Inativa],[Serial],[Observacao],[Computador],[Usuario],[DataHora],[Email] FROM  [Empresas_Licencas_Historico] WHERE CNPJ = @CNPJ order by DataHora Desc"
            AdicionarParametro(Comando, "@CNPJ", licencaUp.CNPJ)
        ElseIf licencaUp.Funcao <> WSMonitor.FuncaoLicenca.Listar Then
            Comando.CommandText = "INSERT INTO [Empresas_Licencas_Historico] ([CNPJ],[Acao],[Loja],[PC],[Descricao],[Valor],[Inativa],[Serial],[Observacao],[Computador],[Usuario],[DataHora],[Email]) VALUES (@CNPJ, @Acao, @Loja, @PC, @Descricao, @Valor, @Inativa, '', @Observacao, @Computador, @Usuario, @DataHora, 0)"
            AdicionarParametro(Comando, "@CNPJ", licencaUp.CNPJ)
            ' Acao stores the enum member's name, which is the text the mapping below turns back
            ' into a FuncaoLicenca.
            AdicionarParametro(Comando, "@Acao", licencaUp.Funcao.ToString)
            AdicionarParametro(Comando, "@Loja", licencaUp.Loja)
            AdicionarParametro(Comando, "@PC", licencaUp.PC)
            AdicionarParametro(Comando, "@Descricao", licencaUp.Descricao)
            AdicionarParametro(Comando, "@Valor", CStr(licencaUp.Valor))
            AdicionarParametro(Comando, "@Inativa", CStr(licencaUp.Inativa))
            AdicionarParametro(Comando, "@Observacao", licencaUp.Observacao)
            AdicionarParametro(Comando, "@Computador", licencaUp.Computador)
            AdicionarParametro(Comando, "@Usuario", licencaUp.Usuario)
            ' The timestamp is the web server's local time, sent as text in the current culture's
            ' format. Serial and Email are fixed by the statement.
            AdicionarParametro(Comando, "@DataHora", CStr(Date.Now))
        End If


        Try
            Conexao.Open()
            Dim dr As System.Data.SqlClient.SqlDataReader = Comando.ExecuteReader

            Do While dr.Read
                obj.CNPJ = drCorrigir(dr, "CNPJ", Nothing)
                obj.Descricao = drCorrigir(dr, "Descricao", Nothing)
                obj.Valor = CDbl(drCorrigir(dr, "Valor", Nothing))
                obj.Inativa = CBool(drCorrigir(dr, "Inativa", True))

                obj.Loja = drCorrigir(dr, "Loja", Nothing)
                obj.PC = drCorrigir(dr, "PC", Nothing)
                obj.Serial = drCorrigir(dr, "Serial", Nothing)
                obj.Observacao = drCorrigir(dr, "Observacao", Nothing)
                obj.Computador = drCorrigir(dr, "Computador", Nothing)
                obj.Usuario = drCorrigir(dr, "Usuario", Nothing)
                obj.DataHora = drCorrigir(dr, "DataHora", Nothing)

                ' Only these five action names are mapped back. Any other Acao text, such as a row
                ' written by another operation, leaves Funcao unset.
                If drCorrigir(dr, "Acao", Nothing) = "Inserir" Then
                    obj.Funcao = WSMonitor.FuncaoLicenca.Inserir
                ElseIf drCorrigir(dr, "Acao", Nothing) = "Excluir" Then
                    obj.Funcao = WSMonitor.FuncaoLicenca.Excluir
                ElseIf drCorrigir(dr, "Acao", Nothing) = "Zerar" Then
                    obj.Funcao = WSMonitor.FuncaoLicenca.Zerar
                ElseIf drCorrigir(dr, "Acao", Nothing) = "Ativar" Then
                    obj.Funcao = WSMonitor.FuncaoLicenca.Ativar
                ElseIf drCorrigir(dr, "Acao", Nothing) = "Inativar" Then
                    obj.Funcao = WSMonitor.FuncaoLicenca.Inativar
                End If

                lst.Add(obj)
                obj = New WsLicenca
            Loop

            Return lst
        Catch ex As Exception
            Log.Salvar2("Funcao ConsultarListaEmpresas. Detalhes: " & ex.Message)
            Return lst
        Finally
            Conexao.Close()
        End Try
    End Function

    ''' <summary>
    ''' Dispatches license and store operations on licencaUp.Funcao. Only Listar produces rows
    ''' matching the aliases mapped below, one per license joined to its store. The write operations
    ''' return an empty list. When no branch matches, CommandText stays empty and execution fails
    ''' inside the Try.
    ''' </summary>
    Public Function Licencas(ByVal licencaUp As WsLicenca) As List(Of WsLicenca)
        Dim lst As New List(Of WsLicenca)
        Dim obj As New WsLicenca

        Dim Conexao As New SqlConnection(StringConexao)
        Dim Comando As New SqlCommand

        Comando.Connection = Conexao

        If licencaUp.Funcao = WSMonitor.FuncaoLicenca.Listar Then
            ' The join matches a license to its store by both the store number and the CNPJ. Rows
            ' are ordered by store and then PC, which groups each store's licenses together.
            Comando.CommandText = "Select Empresas_Lojas.Codigo as CodigoLoja, Empresas_Lojas.CNPJ as CNPJLoja, Empresas_Lojas.CodigoLoja as Loja, Empresas_Lojas.Nome as NomeLoja, Empresas_Lojas.Observacao as ObsLoja, Empresas_Licencas.Codigo as CodigoLicenca, Empresas_Licencas.Descricao as DescricaoLicenca, Empresas_Licencas.Valor as ValorLicenca, Empresas_Licencas.Inativa as InativaLicenca, Empresas_Licencas.PC as PcLicenca, Empresas_Licencas.Serial as SerialLicenca, Empresas_Licencas.Observacao as ObsLicenca from Empresas_Lojas  INNER JOIN Empresas_Licencas ON Empresas_Lojas.CodigoLoja = Empresas_Licencas.Loja and Empresas_Lojas.CNPJ = Empresas_Licencas.CNPJ and Empresas_Licencas.CNPJ = @CNPJ order by Empresas_Lojas.Codigo, Empresas_Licencas.PC"
            AdicionarParametro(Comando, "@CNPJ", licencaUp.CNPJ)

        ElseIf licencaUp.Funcao = WSMonitor.FuncaoLicenca.Consultar Then
            Comando.CommandText = "SELECT * from Empresas_Licencas WHERE Codigo = @Codigo"
            AdicionarParametro(Comando, "@Codigo", licencaUp.Codigo)

        ElseIf licencaUp.Funcao = WSMonitor.FuncaoLicenca.Inserir Then
            Comando.CommandText = "INSERT INTO [MonitorLiberacao].[dbo].[Empresas_Licencas] ([CNPJ], [Loja], [Descricao], [Valor], [Inativa], [PC], [Serial], [Observacao]) VALUES (@CNPJ, @Loja, @Descricao, @Valor, 0, @PC, '', @Observacao)"
            AdicionarParametro(Comando, "@CNPJ", licencaUp.CNPJ)
            AdicionarParametro(Comando, "@Loja", licencaUp.Loja)
            AdicionarParametro(Comando, "@Descricao", licencaUp.Descricao)
            AdicionarParametro(Comando, "@Valor", CStr(licencaUp.Valor))
            AdicionarParametro(Comando, "@PC", licencaUp.PC)
            AdicionarParametro(Comando, "@Observacao", licencaUp.Observacao)

        ElseIf licencaUp.Funcao = WSMonitor.FuncaoLicenca.Atualizar Then
            Comando.CommandText = "UPDATE Empresas_Licencas SET [Descricao] = @Descricao, Valor = @Valor, Observacao = @Observacao Where Codigo = @Codigo"
            AdicionarParametro(Comando, "@Descricao", licencaUp.Descricao)
            AdicionarParametro(Comando, "@Valor", CStr(licencaUp.Valor))
            AdicionarParametro(Comando, "@Observacao", licencaUp.Observacao)
            AdicionarParametro(Comando, "@Codigo", licencaUp.Codigo)

        ElseIf licencaUp.Funcao = WSMonitor.FuncaoLicenca.Ativar Then
            ' Inativa uses 0 for active and -1 for inactive, and Inativar below writes -1.
            Comando.CommandText = "UPDATE Empresas_Licencas SET Inativa = 0 Where Codigo = @Codigo"
            AdicionarParametro(Comando, "@Codigo", licencaUp.Codigo)

        ElseIf licencaUp.Funcao = WSMonitor.FuncaoLicenca.Inativar Then
            Comando.CommandText = "UPDATE Empresas_Licencas SET Inativa = -1 Where Codigo = @Codigo"
            AdicionarParametro(Comando, "@Codigo", licencaUp.Codigo)

        ElseIf licencaUp.Funcao = WSMonitor.FuncaoLicenca.Zerar Then
            ' Zerar clears only the serial. The license row and its other fields stay.
            Comando.CommandText = "UPDATE Empresas_Licencas SET Serial = '' Where Codigo = @Codigo"
            AdicionarParametro(Comando, "@Codigo", licencaUp.Codigo)

        ElseIf licencaUp.Funcao = WSMonitor.FuncaoLicenca.Excluir Then
            Comando.CommandText = "DELETE FROM Empresas_Licencas WHERE Codigo = @Codigo"
            AdicionarParametro(Comando, "@Codigo", licencaUp.Codigo)

        ElseIf licencaUp.Funcao = WSMonitor.FuncaoLicenca.LojaInserir Then
            ' The store number is counted per CNPJ: one more than that company's highest
            ' CodigoLoja, or 1 for its first store. For example, with stores 1 and 2, the new
            ' store gets 3.
            Comando.CommandText = "Insert Into Empresas_Lojas (CodigoLoja, CNPJ, Nome, Observacao) VALUES ((Select COALESCE(MAX(CodigoLoja),0) +1 as CodigoLoja from Empresas_Lojas where CNPJ = @CNPJ) , @CNPJ, @NomeLoja, @ObsLoja)"
            AdicionarParametro(Comando, "@CNPJ", licencaUp.CNPJ)
            AdicionarParametro(Comando, "@NomeLoja", licencaUp.NomeLoja)
            AdicionarParametro(Comando, "@ObsLoja", licencaUp.ObsLoja)

        ElseIf licencaUp.Funcao = WSMonitor.FuncaoLicenca.LojaAtulizar Then
            ' These store statements match on the table's Codigo column. The parameter named
            ' @CodigoLoja carries that key, not the per-company store number.
            Comando.CommandText = "Update Empresas_lojas SET Nome = @NomeLoja, Observacao = @ObsLoja WHERE Codigo = @CodigoLoja"
            AdicionarParametro(Comando, "@NomeLoja", licencaUp.NomeLoja)
            AdicionarParametro(Comando, "@ObsLoja", licencaUp.ObsLoja)
            AdicionarParametro(Comando, "@CodigoLoja", licencaUp.CodigoLoja)

        ElseIf licencaUp.Funcao = WSMonitor.FuncaoLicenca.LojaExcluir Then
            Comando.CommandText = "DELETE FROM Empresas_Lojas WHERE Codigo = @CodigoLoja"
            AdicionarParametro(Comando, "@CodigoLoja", licencaUp.CodigoLoja)

        End If

        ' Only the SQL text is logged. Parameter values do not appear in the log.
        Log.Salvar2("Public Function Licencas. Detalhes: " & Comando.CommandText)

        Try
            Conexao.Open()
            Dim dr As System.Data.SqlClient.SqlDataReader = Comando.ExecuteReader

            Do While dr.Read
                obj.CodigoLoja = drCorrigir(dr, "CodigoLoja", Nothing)
                obj.NomeLoja = drCorrigir(dr, "NomeLoja", Nothing)
                obj.ObsLoja = drCorrigir(dr, "ObsLoja", Nothing)

                obj.Codigo = drCorrigir(dr, "CodigoLicenca", Nothing)
                obj.Serial = drCorrigir(dr, "SerialLicenca", Nothing)
                obj.CNPJ = drCorrigir(dr, "CNPJLoja", Nothing)
                obj.Descricao = drCorrigir(dr, "DescricaoLicenca", Nothing)
                obj.Valor = CDbl(drCorrigir(dr, "ValorLicenca", Nothing))
                obj.Inativa = CBool(drCorrigir(dr, "InativaLicenca", True))

                obj.Loja = drCorrigir(dr, "Loja", Nothing)
                obj.PC = drCorrigir(dr, "PcLicenca", Nothing)
                obj.Observacao = drCorrigir(dr, "ObsLicenca", Nothing)

                ' Each returned row carries "ok". An empty list therefore means either a write or
                ' a query that matched nothing.
                obj.RetornoSQL = "ok"
                lst.Add(obj)
                obj = New WsLicenca
            Loop

            Return lst
        Catch ex As Exception
            Log.Salvar2("Public Function Licencas. Detalhes: " & ex.Message)
            obj.RetornoSQL = ex.Message
            Return lst
        Finally
            Conexao.Close()
        End Try
    End Function

#End Region

#Region "Telas Internas Da Loja"


    ''' <summary>
    ''' Returns the FTP details of one software entry. Login, password, server and link go through
    ''' Crypto.Encrypt before leaving, while Versao goes out as stored. With no matching row, an
    ''' empty WsFTP is returned. A NULL in any of these columns makes CStr throw, and the partly
    ''' filled object is returned after logging.
    ''' </summary>
    Public Function ConsultarFTP(ByVal Software As String) As WsFTP
        Dim obj As New WsFTP

        Dim Conexao As New SqlConnection(StringConexao)
        Dim Comando As New SqlCommand

        Comando.Connection = Conexao

        Comando.CommandText = "SELECT [LoginFTP], [SenhaFTP], [ServidorFTP], [Link], [Versao] FROM [Links_Versoes] WHERE Software = @Software"
        AdicionarParametro(Comando, "@Software", Software)

        Try
            Conexao.Open()
            Dim dr As System.Data.SqlClient.SqlDataReader = Comando.ExecuteReader
            dr.Read()

            If dr.HasRows Then
                obj.Login = Crypto.Encrypt(CStr(dr("LoginFTP")))
                obj.Senha = Crypto.Encrypt(CStr(dr("SenhaFTP")))
                obj.Servidor = Crypto.Encrypt(CStr(dr("ServidorFTP")))
                obj.Link = Crypto.Encrypt(CStr(dr("Link")))
                obj.Versao = CStr(dr("Versao"))
            End If

            Return obj
        Catch ex As Exception
            Log.Salvar("Funcao ConsultarFTP. Detalhes: " & ex.Message)
            Return obj
        Finally
            Conexao.Close()
        End Try
    End Function

    ''' <summary>
    ''' Looks up a user by exact name and returns Codigo, Nome and Senha as stored. Only the first
    ''' match is read, and with no match the object stays empty.
    ''' </summary>
    Public Function ConsultarLogin(ByVal LoginNome As String) As WsLogin
        Dim obj As New WsLogin

        Dim Conexao As New SqlConnection(StringConexao)
        Dim Comando As New SqlCommand

        Comando.Connection = Conexao

        Comando.CommandText = "Select * From Usuarios WHERE Nome = @Nome"
        AdicionarParametro(Comando, "@Nome", LoginNome)

        Try
            Conexao.Open()
            Dim dr As System.Data.SqlClient.SqlDataReader = Comando.ExecuteReader
            dr.Read()

            If dr.HasRows Then
                obj.Codigo = CStr(dr("Codigo"))
                obj.Nome = CStr(dr("Nome"))
                obj.Senha = CStr(dr("Senha"))
            End If

            Return obj
        Catch ex As Exception
            Log.Salvar("Funcao ConsultarLogin. Detalhes: " & ex.Message)
            Return obj
        Finally
            Conexao.Close()
        End Try
    End Function

    ''' <summary>
    ''' Loads one company by CNPJ without the nested lists or DiasBloquear that Empresas adds. It
    ''' does add CodigoLiberacaoSL. Fields keep their defaults when no row matches, and that empty
    ''' object is also the result on an error.
    ''' </summary>
    Public Function ConsultarEmpresa(ByVal empresaUp As WsEmpresa) As WsEmpresa
        Dim empresa As New WsEmpresa

        Dim Conexao As New SqlConnection(StringConexao)
        Dim Comando As New SqlCommand

        Comando.Connection = Conexao

        Comando.CommandText = "SELECT * FROM Empresas WHERE [CNPJ] = @CNPJ"
        AdicionarParametro(Comando, "@CNPJ", empresaUp.CNPJ)

        Try
            Conexao.Open()
            Dim dr As System.Data.SqlClient.SqlDataReader = Comando.ExecuteReader
            dr.Read()

            If dr.HasRows Then
                empresa.CNPJ = drCorrigir(dr, "CNPJ", Nothing)
                empresa.Razao = drCorrigir(dr, "Razao", Nothing)
                empresa.Fantasia = drCorrigir(dr, "Fantasia", Nothing)
                empresa.Telefone = drCorrigir(dr, "Telefone", Nothing)
                empresa.Email = drCorrigir(dr, "Email", Nothing)
                empresa.EnderecoLogradouro = drCorrigir(dr, "Endereco", Nothing)
                empresa.EnderecoNumero = drCorrigir(dr, "Numero", Nothing)
                empresa.EnderecoCEP = drCorrigir(dr, "CEP", Nothing)
                empresa.EnderecoBairro = drCorrigir(dr, "Bairro", Nothing)
                empresa.EnderecoCidade = drCorrigir(dr, "Cidade", Nothing)
                empresa.EnderecoUF = drCorrigir(dr, "UF", Nothing)
                empresa.IdSuperLogica = drCorrigir(dr, "idSuperLogica", Nothing)
                empresa.LiberacaoDataBloqueio = drCorrigir(dr, "DataBloqueio", Nothing)
                empresa.LiberacaoCodigo = drCorrigir(dr, "CodigoLiberacao", Nothing)
                empresa.LiberacaoCodigoSL = drCorrigir(dr, "CodigoLiberacaoSL", Nothing)
                empresa.TefSite = drCorrigir(dr, "TefSite", Nothing)
                empresa.TefUsuario = drCorrigir(dr, "TefUsuario", Nothing)
                empresa.TefSenha = drCorrigir(dr, "TefSenha", Nothing)

                empresa.softSuperLoja = CBool(drCorrigir(dr, "SoftSuperLoja", True))
                empresa.softSysPDV = CBool(drCorrigir(dr, "SoftSysPDV", True))
                empresa.softTOTVsChef = CBool(drCorrigir(dr, "SoftTOTVsChef", True))
                empresa.softStore = CBool(drCorrigir(dr, "SoftStore", True))
                empresa.softTEF = CBool(drCorrigir(dr, "SoftTEF", True))
                empresa.softOutros = CBool(drCorrigir(dr, "SoftOutros", True))
            End If

            Return empresa
        Catch ex As Exception
            Log.Salvar("Funcao ConsultarEmpresa. Detalhes: " & ex.Message)
            Return empresa
        Finally
            Conexao.Close()
        End Try
    End Function

    ''' <summary>
    ''' Stamps a company with the client version it reports and the current time as its last
    ''' contact.
    ''' </summary>
    Public Function AtualizarEmpresa(ByVal empresaUp As WsEmpresa) As Boolean
        Dim Conexao As New SqlConnection(StringConexao)
        Dim Comando As New SqlCommand

        Comando.Connection = Conexao

        Comando.CommandText = "UPDATE Empresas SET VersaoCliente = @VersaoCliente, UltimoEnvio = @UltimoEnvio WHERE [CNPJ] = @CNPJ"
        AdicionarParametro(Comando, "@VersaoCliente", empresaUp.MonitorVersao)
        ' UltimoEnvio is the web server's local time as culture-formatted text, not a value from
        ' the caller.
        AdicionarParametro(Comando, "@UltimoEnvio", CStr(Date.Now))
        AdicionarParametro(Comando, "@CNPJ", empresaUp.CNPJ)

        Try
            Conexao.Open()
            Dim dr As System.Data.SqlClient.SqlDataReader = Comando.ExecuteReader

            dr.Read()
            ' The result is True even when no company has this CNPJ; only an exception gives
            ' False.
            Return True
        Catch ex As Exception
            Log.Salvar("Funcao AtualizarEmpresa. Detalhes: " & ex.Message)
            Return False
        Finally
            Conexao.Close()
        End Try
    End Function


    ''' <summary>
    ''' Loads a script's metadata from the database, then loads its lines from the file path stored
    ''' in Arquivo. On any failure, such as a missing row, an empty or missing path, or an
    ''' unreadable file, the caller's own ScriptUp comes back unchanged.
    ''' </summary>
    Public Function ConsultarScript(ByVal ScriptUp As WsScript) As WsScript
        Dim script As New WsScript
        Dim linhas As New List(Of String)

        Dim Conexao As New SqlConnection(StringConexao)
        Dim Comando As New SqlCommand

        Comando.Connection = Conexao

        Comando.CommandText = "SELECT * FROM Scripts WHERE Codigo = @Codigo"
        AdicionarParametro(Comando, "@Codigo", ScriptUp.Codigo)

        Try
            Conexao.Open()
            Dim dr As System.Data.SqlClient.SqlDataReader = Comando.ExecuteReader
            dr.Read()

            If dr.HasRows Then
                script.Codigo = CStr(dr("Codigo"))
                script.Finalidade = CStr(dr("Finalidade"))
                script.Arquivo = CStr(dr("Arquivo"))
                script.Software = CStr(dr("Software"))
                script.Autenticacao = CStr(dr("Autenticacao"))
                script.Status = CStr(dr("Status"))
                ' CBool and then CStr turn the flag into the text "True" or "False".
                script.Inativo = CStr(CBool(dr("Inativo")))
            End If

            Dim LinhaObj As String()
            ' Encoding.Default is the system's default code page on .NET Framework, so the file is
            ' decoded with that encoding. The read happens while the connection is still open, and
            ' the connection is released in Finally.
            LinhaObj = System.IO.File.ReadAllLines(script.Arquivo, System.Text.Encoding.Default)

            For Each linha As String In LinhaObj
                linhas.Add(linha)
            Next

            script.Scripts = linhas

            Return script
        Catch ex As Exception
            Log.Salvar2("Funcao ConsultarScript. Detalhes: " & ex.Message)
            script = ScriptUp
            Return script
        Finally
            Conexao.Close()
        End Try
    End Function

#End Region

#Region "Telas Internas Do Terminal"

    ''' <summary>
    ''' Fills the thread's dt with the result of a caller-written query. The text runs exactly as
    ''' given; values reach the server only through the SqlParameter arguments. Read dt and
    ''' _retornoSQL on the same thread right after the call, because the next RecebeSQL or EnviarSQL
    ''' there overwrites them.
    ''' </summary>
    Public Sub RecebeSQL(ByVal ComandoSQL As String, ByVal ParamArray Parametros As SqlParameter())
        ' Replacing the table first means a failed call leaves an empty table, never the previous
        ' call's rows.
        dt = New DataTable
        Try
            Using conexao As New SqlConnection(StringConexao)
                conexao.Open()
                Dim adaptador As New SqlDataAdapter(ComandoSQL, conexao)
                ' A SqlParameter can belong to only one command's collection at a time. Passing
                ' the same instance to a second call while it is still attached makes AddRange
                ' throw.
                adaptador.SelectCommand.Parameters.AddRange(Parametros)
                adaptador.Fill(dt)
                _retornoSQL = "ok"
            End Using
        Catch ex As Exception
            _retornoSQL = ex.Message
            ' Besides setting the status, the message is appended to a fixed log file.
            My.Computer.FileSystem.WriteAllText("C:\Monitor\WebService\WSMonitor\Log_SQL.txt", ex.Message & vbNewLine, True)
        End Try
    End Sub

    ''' <summary>
    ''' Runs a caller-written statement that returns no rows, with the same parameter rules as
    ''' RecebeSQL. The affected-row count is dropped, so "ok" also follows a statement that changed
    ''' nothing. dt is not touched.
    ''' </summary>
    Public Sub EnviarSQL(ByVal ComandoSQL As String, ByVal ParamArray Parametros As SqlParameter())
        Try
            Using conn As New SqlConnection
                conn.ConnectionString = StringConexao()
                conn.Open()

                Dim cmd As New SqlCommand
                cmd.Connection = conn
                cmd.CommandText = ComandoSQL
                cmd.Parameters.AddRange(Parametros)
                cmd.ExecuteNonQuery()
                conn.Close()
                _retornoSQL = "ok"
            End Using
        Catch ex As Exception
            _retornoSQL = ex.Message
            My.Computer.FileSystem.WriteAllText("C:\Monitor\WebService\WSMonitor\Log_SQL.txt", ex.Message & vbNewLine, True)
        End Try
    End Sub

    ''' <summary>
    ''' Reads or closes a CNPJ's release history. Consultar returns all entries, newest first.
    ''' Atualizar marks every still-pending entry as executed and returns an empty list. Any other
    ''' Funcao leaves the command empty, so an empty list comes back after logging.
    ''' </summary>
    Public Function Liberacao(ByVal LiberacaoUp As WsLiberacao) As List(Of WsLiberacao)
        Dim lst As New List(Of WsLiberacao)
        Dim obj As New WsLiberacao

        Dim Conexao As New SqlConnection(StringConexao)
        Dim Comando As New SqlCommand

        Comando.Connection = Conexao

        If LiberacaoUp.Funcao = WSMonitor.FuncaoLiberacao.Consultar Then
            Comando.CommandText = "SELECT  *  FROM [Liberacao_Historico] WHERE CNPJ = @CNPJ order by DataHora desc"
            AdicionarParametro(Comando, "@CNPJ", LiberacaoUp.CNPJ)
        ElseIf LiberacaoUp.Funcao = WSMonitor.FuncaoLiberacao.Atualizar Then
            ' Only rows with Executada = 0 change, so repeating the call does not overwrite the
            ' terminal and time already recorded. -1 marks an entry as executed.
            Comando.CommandText = "UPDATE [Liberacao_Historico] SET [Executada] = -1 , ExecutadaTerminal = @ExecutadaTerminal, ExecutadaDataHora = GETDATE() Where CNPJ = @CNPJ and Executada = 0"
            AdicionarParametro(Comando, "@ExecutadaTerminal", LiberacaoUp.ExecutadaTerminal)
            AdicionarParametro(Comando, "@CNPJ", LiberacaoUp.CNPJ)
        End If

        Try
            Conexao.Open()
            Dim dr As System.Data.SqlClient.SqlDataReader = Comando.ExecuteReader

            Do While dr.Read
                obj.CNPJ = drCorrigir(dr, "CNPJ", Nothing)
                obj.DataBloqueio = drCorrigir(dr, "DataBloqueio", Nothing)
                obj.CodigoLiberacao = drCorrigir(dr, "CodigoLiberacao", Nothing)
                obj.Computador = drCorrigir(dr, "Computador", Nothing)
                obj.Usuario = drCorrigir(dr, "Usuario", Nothing)
                obj.DataHora = drCorrigir(dr, "DataHora", Nothing)
                ' Passing True turns a NULL into "False" before CBool.
                obj.Executada = CBool(drCorrigir(dr, "Executada", True))
                obj.ExecutadaTerminal = drCorrigir(dr, "ExecutadaTerminal", Nothing)
                obj.ExecutadaDataHora = drCorrigir(dr, "ExecutadaDataHora", Nothing)
                obj.RetornoConsultaWsSL = drCorrigir(dr, "RetornoConsultaWsSL", Nothing)
                lst.Add(obj)
                obj = New WsLiberacao
            Loop

            Return lst
        Catch ex As Exception
            Log.Salvar2("Funcao Liberacao. Detalhes: " & ex.Message)
            Return lst
        Finally
            Conexao.Close()
        End Try
    End Function

    ''' <summary>
    ''' Vehicle trip log dispatched on veiculoUp.Funcao. Listar and Consultar return trips; Inserir
    ''' records a departure and Atualizar a return, and both return an empty list. Any other Funcao
    ''' runs no command and also returns an empty list after logging.
    ''' </summary>
    Public Function Veiculo(ByVal veiculoUp As WsVeiculo) As List(Of WsVeiculo)
        Dim lst As New List(Of WsVeiculo)
        Dim obj As New WsVeiculo

        Dim Conexao As New SqlConnection(StringConexao)
        Dim Comando As New SqlCommand

        Comando.Connection = Conexao

        If veiculoUp.Funcao = WSMonitor.FuncaoVeiculo.Listar Then
            Comando.CommandText = "SELECT *  FROM [Controle_Veiculos]"
        ElseIf veiculoUp.Funcao = WSMonitor.FuncaoVeiculo.Consultar Then
            Comando.CommandText = "SELECT *  FROM [Controle_Veiculos] WHERE Codigo = @Codigo"
            AdicionarParametro(Comando, "@Codigo", veiculoUp.Codigo)
        ElseIf veiculoUp.Funcao = WSMonitor.FuncaoVeiculo.Inserir Then
            ' Departure and event times are both the server's current local time as text. KmSaida
            ' is always written as '0'.
            Comando.CommandText = "INSERT INTO [Controle_Veiculos] ([CodigoVeiculo],[CodigoUsuario],[DataHoraSaida],[KmSaida],[Cidade],[Valor],[DataEvento]) VALUES (@CodigoVeiculo, @CodigoUsuario, @DataHoraSaida, '0', @Cidade, @Valor, @DataEvento)"
            AdicionarParametro(Comando, "@CodigoVeiculo", veiculoUp.CodigoVeiculo)
            AdicionarParametro(Comando, "@CodigoUsuario", veiculoUp.CodigoUsuario)
            AdicionarParametro(Comando, "@DataHoraSaida", CStr(Date.Now))
            AdicionarParametro(Comando, "@Cidade", veiculoUp.Cidade)
            AdicionarParametro(Comando, "@Valor", CStr(veiculoUp.Valor))
            AdicionarParametro(Comando, "@DataEvento", CStr(Date.Now))
        ElseIf veiculoUp.Funcao = WSMonitor.FuncaoVeiculo.Atualizar Then
            ' The return time is taken from the server clock. KmRetorno is fixed at '0', and Valor
            ' is overwritten with the caller's value.
            Comando.CommandText = "UPDATE [Controle_Veiculos] SET [DataHoraRetorno] = @DataHoraRetorno, KmRetorno = '0', Valor = @Valor Where Codigo = @Codigo"
            AdicionarParametro(Comando, "@DataHoraRetorno", CStr(Date.Now))
            AdicionarParametro(Comando, "@Valor", CStr(veiculoUp.Valor))
            AdicionarParametro(Comando, "@Codigo", veiculoUp.Codigo)
        End If

        Try
            Conexao.Open()
            Dim dr As System.Data.SqlClient.SqlDataReader = Comando.ExecuteReader

            Do While dr.Read
                obj.Codigo = drCorrigir(dr, "Codigo", Nothing)
                obj.CodigoVeiculo = drCorrigir(dr, "CodigoVeiculo", Nothing)
                obj.CodigoUsuario = drCorrigir(dr, "CodigoUsuario", Nothing)
                obj.DataHoraSaida = drCorrigir(dr, "DataHoraSaida", Nothing)
                obj.DataHoraRetorno = drCorrigir(dr, "DataHoraRetorno", Nothing)
                obj.KmSaida = drCorrigir(dr, "KmSaida", Nothing)
                obj.KmRetorno = drCorrigir(dr, "KmRetorno", Nothing)
                obj.Cidade = drCorrigir(dr, "Cidade", Nothing)
                ' A NULL Valor reaches CDbl as "", which throws. The Catch then returns only the
                ' trips mapped before that row.
                obj.Valor = CDbl(drCorrigir(dr, "Valor", Nothing))
                lst.Add(obj)
                obj = New WsVeiculo
            Loop

            Return lst
        Catch ex As Exception
            Log.Salvar2("Funcao Veiculo. Detalhes: " & ex.Message)
            Return lst
        Finally
            Conexao.Close()
        End Try
    End Function

#End Region

End Module
