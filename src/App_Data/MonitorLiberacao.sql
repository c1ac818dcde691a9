-- Schema of the MonitorLiberacao database (SQL Server DDL): the tables and columns that WSMonitor reads and writes.

CREATE TABLE [dbo].[Empresas] (
    [CNPJ] NVARCHAR(30) NOT NULL,
    [Razao] NVARCHAR(150) NULL,
    [Fantasia] NVARCHAR(150) NULL,
    [Software] NVARCHAR(50) NULL,
    [DataBloqueio] DATETIME NULL,
    [CodigoLiberacao] NVARCHAR(30) NULL,
    [LinkBoleto] NVARCHAR(255) NULL,
    [Inclusao] NVARCHAR(50) NULL,
    [InclusaoUsuario] NVARCHAR(50) NULL,
    [Alteracao] NVARCHAR(50) NULL,
    [AlteracaoUsuario] NVARCHAR(50) NULL,
    [Selecao] BIT NULL,
    [Cidade] NVARCHAR(100) NULL,
    [UF] NVARCHAR(2) NULL,
    [Telefone] NVARCHAR(30) NULL,
    [Email] NVARCHAR(150) NULL,
    [Certificado] NVARCHAR(30) NULL,
    [UltimoEnvio] DATETIME NULL,
    [VersaoSoftware] NVARCHAR(30) NULL,
    [ForcarAtualizacao] BIT NULL,
    [CNPJ_Revenda] NVARCHAR(30) NULL,
    [TamanhoBanco] NVARCHAR(30) NULL,
    [CaminhoBanco] NVARCHAR(255) NULL,
    [Endereco] NVARCHAR(150) NULL,
    [Numero] NVARCHAR(20) NULL,
    [CEP] NVARCHAR(10) NULL,
    [Bairro] NVARCHAR(100) NULL,
    [IdSuperLogica] NVARCHAR(30) NULL,
    [TefSite] NVARCHAR(150) NULL,
    [TefUsuario] NVARCHAR(50) NULL,
    [TefSenha] NVARCHAR(50) NULL,
    [TefSolucao] INT NULL DEFAULT 0,
    [SoftSuperLoja] BIT NULL DEFAULT 0,
    [SoftSysPDV] BIT NULL DEFAULT 0,
    [SoftTOTVsChef] BIT NULL DEFAULT 0,
    [SoftStore] BIT NULL DEFAULT 0,
    [SoftTEF] BIT NULL DEFAULT 0,
    [Inativo] BIT NULL DEFAULT 0,
    [SoftOutros] BIT NULL DEFAULT 0,
    [VersaoCliente] NVARCHAR(30) NULL,
    [CodigoLiberacaoSL] NVARCHAR(30) NULL,
    [DiaVencimento] INT NULL DEFAULT 0
);

CREATE TABLE [dbo].[Certificados] (
    [CNPJ] NVARCHAR(30) NOT NULL,
    [Arquivo] NVARCHAR(MAX) NULL,
    [Validade] NVARCHAR(30) NULL
);

CREATE TABLE [dbo].[ControleNFCEs] (
    [CNPJ] NVARCHAR(30) NULL,
    [Data] NVARCHAR(30) NULL,
    [Orcamento] NVARCHAR(30) NULL,
    [Numero] NVARCHAR(30) NULL,
    [Serie] NVARCHAR(10) NULL,
    [Chave] NVARCHAR(60) NULL,
    [Valor] NVARCHAR(30) NULL,
    [Situacao] NVARCHAR(50) NULL,
    [Status] NVARCHAR(50) NULL,
    [Retorno] NVARCHAR(255) NULL,
    [NomeComputador] NVARCHAR(100) NULL
);

CREATE TABLE [dbo].[Controle_NFCEs] (
    [CNPJ] NVARCHAR(30) NULL,
    [VersaoSL] NVARCHAR(30) NULL,
    [Data] NVARCHAR(30) NULL,
    [Orcamento] NVARCHAR(30) NULL,
    [Situacao] NVARCHAR(50) NULL,
    [Status] NVARCHAR(50) NULL,
    [Serie_NFCe] NVARCHAR(10) NULL,
    [Numero_NFCe] NVARCHAR(30) NULL,
    [Retorno] NVARCHAR(255) NULL,
    [NomeComputador] NVARCHAR(100) NULL
);

CREATE TABLE [dbo].[Controle_Veiculos] (
    [Codigo] INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [CodigoVeiculo] INT NULL,
    [CodigoUsuario] INT NULL,
    [DataHoraSaida] DATETIME NULL,
    [DataHoraRetorno] DATETIME NULL,
    [KmSaida] INT NULL,
    [KmRetorno] INT NULL,
    [Cidade] NVARCHAR(100) NULL,
    [Valor] DECIMAL(18, 2) NULL,
    [DataEvento] DATETIME NULL
);

CREATE TABLE [dbo].[Empresas_Inadimplentes] (
    [CNPJ] NVARCHAR(30) NULL,
    [Documento] NVARCHAR(30) NULL,
    [Vencimento] DATETIME NULL,
    [DiasAtarso] INT NULL,
    [ValorOriginal] DECIMAL(18, 2) NULL,
    [ValorCorrigido] DECIMAL(18, 2) NULL,
    [Link] NVARCHAR(255) NULL
);

CREATE TABLE [dbo].[Empresas_Inadimplentes_Temp] (
    [CNPJ] NVARCHAR(30) NULL,
    [Documento] NVARCHAR(30) NULL,
    [Vencimento] DATETIME NULL
);

CREATE TABLE [dbo].[Empresas_Licencas] (
    [Codigo] INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [CodigoEmpresaLicencaPai] INT NULL,
    [CNPJ] NVARCHAR(30) NULL,
    [Loja] INT NULL,
    [Cod_Servico] NVARCHAR(30) NULL,
    [Descricao] NVARCHAR(150) NULL,
    [Valor] DECIMAL(18, 2) NULL,
    [ValorRevenda] DECIMAL(18, 2) NULL,
    [Inativa] BIT NULL,
    [PC] INT NULL,
    [Serial] NVARCHAR(100) NULL,
    [Observacao] NVARCHAR(255) NULL,
    [Temporaria] BIT NULL,
    [Validade] DATETIME NULL,
    [DataHoraAutenticao] DATETIME NULL,
    [IdTeamViewer] NVARCHAR(30) NULL
);

CREATE TABLE [dbo].[Empresas_Licencas_Historico] (
    [Sequencia] INT NULL,
    [Codigo] INT NULL,
    [Cod_Servico] NVARCHAR(30) NULL,
    [CNPJ] NVARCHAR(30) NULL,
    [Acao] NVARCHAR(30) NULL,
    [Loja] INT NULL,
    [PC] INT NULL,
    [Descricao] NVARCHAR(150) NULL,
    [Valor] DECIMAL(18, 2) NULL,
    [Inativa] BIT NULL,
    [Serial] NVARCHAR(100) NULL,
    [Observacao] NVARCHAR(255) NULL,
    [Computador] NVARCHAR(100) NULL,
    [Usuario] NVARCHAR(50) NULL,
    [DataHora] DATETIME NULL,
    [Email] BIT NULL,
    [Solicitante] NVARCHAR(50) NULL,
    [Responsavel] NVARCHAR(50) NULL,
    [Motivo] NVARCHAR(255) NULL,
    [Situacao] NVARCHAR(30) NULL
);

CREATE TABLE [dbo].[Empresas_Licencas_Modulos] (
    [Codigo] INT NOT NULL,
    [CodigoLicenca] INT NULL,
    [CodigoModulo] INT NULL
);

CREATE TABLE [dbo].[Empresas_Lojas] (
    [Codigo] INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [CodigoLoja] INT NULL,
    [CNPJ] NVARCHAR(30) NULL,
    [Nome] NVARCHAR(100) NULL,
    [Observacao] NVARCHAR(255) NULL
);

CREATE TABLE [dbo].[Estacoes] (
    [Codigo] INT NOT NULL,
    [CNPJ] NVARCHAR(30) NULL,
    [NomeWindows] NVARCHAR(100) NULL
);

CREATE TABLE [dbo].[EstacoesMACs] (
    [CodigoEstacao] INT NULL,
    [MAC] NVARCHAR(30) NULL,
    [NomePlaca] NVARCHAR(150) NULL
);

CREATE TABLE [dbo].[Liberacao_Auto] (
    [CNPJ] NVARCHAR(30) NULL,
    [Documento] NVARCHAR(30) NULL,
    [DataBloqueio] DATETIME NULL,
    [Situacao] NVARCHAR(30) NULL
);

CREATE TABLE [dbo].[Liberacao_Historico] (
    [CNPJ] NVARCHAR(30) NULL,
    [DataBloqueio] DATETIME NULL,
    [CodigoLiberacao] NVARCHAR(30) NULL,
    [Computador] NVARCHAR(100) NULL,
    [Usuario] NVARCHAR(50) NULL,
    [DataHora] DATETIME NULL,
    [Executada] BIT NULL,
    [ExecutadaTerminal] NVARCHAR(100) NULL,
    [ExecutadaDataHora] DATETIME NULL,
    [RetornoConsultaWsSL] NVARCHAR(MAX) NULL
);

CREATE TABLE [dbo].[Licencas] (
    [Codigo] INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Descricao] NVARCHAR(150) NULL,
    [Valor] DECIMAL(18, 2) NULL,
    [IdSuperLogica] NVARCHAR(30) NULL,
    [Inativa] BIT NULL
);

CREATE TABLE [dbo].[Links_Arquivos] (
    [Codigo] INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Nome] NVARCHAR(100) NULL,
    [Link] NVARCHAR(255) NULL,
    [Tipo] NVARCHAR(30) NULL,
    [LoginFTP] NVARCHAR(100) NULL,
    [SenhaFTP] NVARCHAR(100) NULL
);

CREATE TABLE [dbo].[Links_Versoes] (
    [Codigo] INT NOT NULL,
    [LoginFTP] NVARCHAR(100) NULL,
    [SenhaFTP] NVARCHAR(100) NULL,
    [ServidorFTP] NVARCHAR(100) NULL,
    [Link] NVARCHAR(255) NULL,
    [Software] NVARCHAR(50) NULL,
    [Versao] NVARCHAR(30) NULL
);

CREATE TABLE [dbo].[Scripts] (
    [Codigo] INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Finalidade] NVARCHAR(150) NULL,
    [Arquivo] NVARCHAR(255) NULL,
    [Software] NVARCHAR(50) NULL,
    [Autenticacao] NVARCHAR(50) NULL,
    [Status] NVARCHAR(50) NULL,
    [Inativo] BIT NULL
);

CREATE TABLE [dbo].[Scripts_Status] (
    [Cod_Script] INT NULL,
    [CNPJ] NVARCHAR(30) NULL,
    [Status] NVARCHAR(50) NULL,
    [Usuario] NVARCHAR(50) NULL,
    [DataHora] DATETIME NULL
);

CREATE TABLE [dbo].[Usuarios] (
    [Codigo] INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Nome] NVARCHAR(50) NULL,
    [Senha] NVARCHAR(100) NULL,
    [CNPJ] NVARCHAR(30) NULL,
    [Administrador] BIT NULL DEFAULT 0
);

CREATE TABLE [dbo].[Usuarios_Acesso] (
    [CodigoUsuario] INT NULL,
    [Tela] NVARCHAR(50) NULL,
    [Funcao] NVARCHAR(50) NULL,
    [Permissao] BIT NULL
);

CREATE TABLE [dbo].[Usuarios_Log] (
    [Codigo] INT NULL,
    [Nome] NVARCHAR(50) NULL,
    [Status] NVARCHAR(30) NULL,
    [CNPJ] NVARCHAR(30) NULL,
    [DataHora] DATETIME NULL
);
