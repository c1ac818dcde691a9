Imports Microsoft.VisualBasic
Imports Newtonsoft.Json
Imports System.Data.SqlClient

#Region "Classe que Armazena o Nome do logado"

''' <summary>
''' Record for the logged-in user. Nome is always held upper-case. Acessos starts as Nothing,
''' not as an empty array, so check it before use.
''' </summary>
Public Class WsUsuario

    ''' <summary>
    ''' Kept as text, so a code such as "007" keeps its leading zeros, and the setter makes no check
    ''' that the value is numeric.
    ''' </summary>
    Public Property Codigo As String
        Get
            Return _codigo
        End Get
        Set(ByVal value As String)
            _codigo = value
        End Set
    End Property
    Private _codigo As String

    ''' <summary>
    ''' Reads Nothing until the setter first runs, since _nome has no initializer, so the upper-case
    ''' form holds only for values that went through the setter.
    ''' </summary>
    Public Property Nome As String
        Get
            Return _nome
        End Get
        Set(ByVal value As String)
            ' ToUpper follows the current culture; for example "admin" is stored as "ADMIN".
            ' Assigning Nothing throws NullReferenceException, so Nome can never be set to
            ' Nothing once the setter runs.
            _nome = value.ToUpper()
        End Set
    End Property
    Private _nome As String

    ''' <summary>
    ''' Unlike Nome, the setter keeps the exact text and case, so "Abc" and "ABC" stay two different
    ''' values.
    ''' </summary>
    Public Property Senha As String
        Get
            Return _senha
        End Get
        Set(ByVal value As String)
            _senha = value
        End Set
    End Property
    Private _senha As String

    ''' <summary>
    ''' The setter stores the array reference itself, not a copy, so later changes to the elements
    ''' of the array passed in show through this property, and changes made through the property
    ''' show in the caller's array.
    ''' </summary>
    Public Property Acessos As String()
        Get
            Return _Acessos
        End Get
        Set(ByVal value As String())
            _Acessos = value
        End Set
    End Property
    Private _Acessos As String()
End Class

''' <summary>
''' Release-request record. All dates and times are plain strings with no parsing on assignment,
''' so their format is whatever the sender used. Executada is the only Boolean and starts as
''' False.
''' </summary>
Public Class WsLiberacao

#Region "Propriedades da classe"

    ''' <summary>
    ''' Stored as given, with no upper-casing, unlike WsLicenca.CNPJ.
    ''' </summary>
    Public Property CNPJ As String
        Get
            Return _CNPJ
        End Get
        Set(value As String)
            _CNPJ = value
        End Set
    End Property
    Private _CNPJ As String

    ''' <summary>
    ''' Like the other dates here it is text, so comparing two values as strings orders them by
    ''' characters, which matches date order only when the format puts year before month before day.
    ''' </summary>
    Public Property DataBloqueio As String
        Get
            Return _DataBloqueio
        End Get
        Set(value As String)
            _DataBloqueio = value
        End Set
    End Property
    Private _DataBloqueio As String

    Public Property CodigoLiberacao As String
        Get
            Return _CodigoLiberacao
        End Get
        Set(value As String)
            _CodigoLiberacao = value
        End Set
    End Property
    Private _CodigoLiberacao As String

    ''' <summary>
    ''' Computador and Usuario are free text with no trimming or case change, so the same machine
    ''' name typed in two cases gives two different values.
    ''' </summary>
    Public Property Computador As String
        Get
            Return _Computador
        End Get
        Set(ByVal value As String)
            _Computador = value
        End Set
    End Property
    Private _Computador As String

    Public Property Usuario As String
        Get
            Return _usuario
        End Get
        Set(ByVal value As String)
            _usuario = value
        End Set
    End Property
    Private _usuario As String

    Public Property DataHora As String
        Get
            Return _DataHora
        End Get
        Set(value As String)
            _DataHora = value
        End Set
    End Property
    Private _DataHora As String

    ''' <summary>
    ''' Nothing ties this flag to ExecutadaTerminal or ExecutadaDataHora: setting it to True leaves
    ''' those two unchanged, and they can hold text while it is False.
    ''' </summary>
    Public Property Executada As Boolean
        Get
            Return _executada
        End Get
        Set(ByVal value As Boolean)
            _executada = value
        End Set
    End Property
    Private _executada As Boolean

    Public Property ExecutadaTerminal As String
        Get
            Return _ExecutadaTerminal
        End Get
        Set(ByVal value As String)
            _ExecutadaTerminal = value
        End Set
    End Property
    Private _ExecutadaTerminal As String

    Public Property ExecutadaDataHora As String
        Get
            Return _ExecutadaDataHora
        End Get
        Set(ByVal value As String)
            _ExecutadaDataHora = value
        End Set
    End Property
    Private _ExecutadaDataHora As String

    Public Property RetornoConsultaWsSL As String
        Get
            Return _RetornoConsultaWsSL
        End Get
        Set(value As String)
            _RetornoConsultaWsSL = value
        End Set
    End Property
    Private _RetornoConsultaWsSL As String

    Public Property Funcao As FuncaoLiberacao
        Get
            Return _Funcao
        End Get
        Set(value As FuncaoLiberacao)
            _Funcao = value
        End Set
    End Property
    Private _Funcao As FuncaoLiberacao

#End Region

End Class

''' <summary>
''' Vehicle trip record. Km and date fields are strings, so any arithmetic or ordering between
''' departure and return needs parsing first. Valor is the only numeric field and starts at 0.
''' </summary>
Public Class WsVeiculo

#Region "Propriedades da classe"

    ''' <summary>
    ''' Codigo, CodigoVeiculo and CodigoUsuario are three separate strings, and setting one never
    ''' changes the others.
    ''' </summary>
    Public Property Codigo As String
        Get
            Return _codigo
        End Get
        Set(ByVal value As String)
            _codigo = value
        End Set
    End Property
    Private _codigo As String

    Public Property CodigoVeiculo As String
        Get
            Return _codigoVeiculo
        End Get
        Set(value As String)
            _codigoVeiculo = value
        End Set
    End Property
    Private _codigoVeiculo As String

    Public Property CodigoUsuario As String
        Get
            Return _codigoUsuario
        End Get
        Set(value As String)
            _codigoUsuario = value
        End Set
    End Property
    Private _codigoUsuario As String

    Public Property DataHoraSaida As String
        Get
            Return _dataHoraSaida
        End Get
        Set(value As String)
            _dataHoraSaida = value
        End Set
    End Property
    Private _dataHoraSaida As String

    Public Property DataHoraRetorno As String
        Get
            Return _dataHoraRetorno
        End Get
        Set(value As String)
            _dataHoraRetorno = value
        End Set
    End Property
    Private _dataHoraRetorno As String

    ''' <summary>
    ''' Parse before subtracting or ordering: as strings, "980" compares greater than "1200",
    ''' because the first characters "9" and "1" decide.
    ''' </summary>
    Public Property KmSaida As String
        Get
            Return _kmSaida
        End Get
        Set(value As String)
            _kmSaida = value
        End Set
    End Property
    Private _kmSaida As String

    Public Property KmRetorno As String
        Get
            Return _kmRetorno
        End Get
        Set(value As String)
            _kmRetorno = value
        End Set
    End Property
    Private _kmRetorno As String

    Public Property Cidade As String
        Get
            Return _cidade
        End Get
        Set(value As String)
            _cidade = value
        End Set
    End Property
    Private _cidade As String

    ''' <summary>
    ''' Double is binary floating point, so 0.1 + 0.2 gives 0.30000000000000004 rather than 0.3;
    ''' round before showing or comparing amounts.
    ''' </summary>
    Public Property Valor As Double
        Get
            Return _valor
        End Get
        Set(ByVal value As Double)
            _valor = value
        End Set
    End Property
    Private _valor As Double

    Public Property Funcao As FuncaoVeiculo
        Get
            Return _Funcao
        End Get
        Set(value As FuncaoVeiculo)
            _Funcao = value
        End Set
    End Property
    Private _Funcao As FuncaoVeiculo

#End Region

End Class

''' <summary>
''' Licence record. CNPJ is the only field changed on assignment. Inativa and Email are Booleans
''' that start as False, and Valor starts at 0.
''' </summary>
Public Class WsLicenca

#Region "Propriedades da classe"

    ''' <summary>
    ''' CodigoLoja, NomeLoja and Loja are stored independently, and nothing in this class keeps them
    ''' describing the same store.
    ''' </summary>
    Public Property CodigoLoja As String
        Get
            Return _codigoLoja
        End Get
        Set(ByVal value As String)
            _codigoLoja = value
        End Set
    End Property
    Private _codigoLoja As String

    Public Property NomeLoja As String
        Get
            Return _NomeLoja
        End Get
        Set(value As String)
            _NomeLoja = value
        End Set
    End Property
    Private _NomeLoja As String

    ''' <summary>
    ''' ObsLoja and Observacao are two separate notes; neither setter fills the other.
    ''' </summary>
    Public Property ObsLoja As String
        Get
            Return _ObsLoja
        End Get
        Set(value As String)
            _ObsLoja = value
        End Set
    End Property
    Private _ObsLoja As String

    Public Property Codigo As String
        Get
            Return _codigo
        End Get
        Set(ByVal value As String)
            _codigo = value
        End Set
    End Property
    Private _codigo As String

    Public Property Descricao As String
        Get
            Return _descricao
        End Get
        Set(value As String)
            _descricao = value
        End Set
    End Property
    Private _descricao As String

    Public Property Loja As String
        Get
            Return _loja
        End Get
        Set(value As String)
            _loja = value
        End Set
    End Property
    Private _loja As String

    Public Property CNPJ As String
        Get
            Return _cnpj
        End Get
        Set(ByVal value As String)
            ' Upper-cases on every assignment, so the value read back can differ from the one
            ' set; for example "ab12" reads back as "AB12". Assigning Nothing throws
            ' NullReferenceException.
            _cnpj = value.ToUpper()
        End Set
    End Property
    ''' <summary>
    ''' The field has no initializer, so CNPJ reads Nothing until its setter first runs, whatever
    ''' the upper-casing does on assignment.
    ''' </summary>
    Private _cnpj As String

    ''' <summary>
    ''' PC and Computador are two separate fields; neither setter copies into the other.
    ''' </summary>
    Public Property PC As String
        Get
            Return _pc
        End Get
        Set(value As String)
            _pc = value
        End Set
    End Property
    Private _pc As String

    Public Property Serial As String
        Get
            Return _serial
        End Get
        Set(value As String)
            _serial = value
        End Set
    End Property
    Private _serial As String

    Public Property Observacao As String
        Get
            Return _observacao
        End Get
        Set(value As String)
            _observacao = value
        End Set
    End Property
    Private _observacao As String

    Public Property Computador As String
        Get
            Return _computador
        End Get
        Set(ByVal value As String)
            _computador = value
        End Set
    End Property
    Private _computador As String

    Public Property Usuario As String
        Get
            Return _usuario
        End Get
        Set(ByVal value As String)
            _usuario = value
        End Set
    End Property
    Private _usuario As String

    Public Property DataHora As String
        Get
            Return _DataHora
        End Get
        Set(value As String)
            _DataHora = value
        End Set
    End Property
    Private _DataHora As String

    ''' <summary>
    ''' Starts at 0, so a licence whose value was never set can't be told apart from one set to 0.
    ''' </summary>
    Public Property Valor As Double
        Get
            Return _valor
        End Get
        Set(ByVal value As Double)
            _valor = value
        End Set
    End Property
    Private _valor As Double

    ''' <summary>
    ''' False by default, so a newly built record reads as not inactive until the property is set.
    ''' </summary>
    Public Property Inativa As Boolean
        Get
            Return _inativa
        End Get
        Set(ByVal value As Boolean)
            _inativa = value
        End Set
    End Property
    Private _inativa As Boolean

    ''' <summary>
    ''' A Boolean, not an address, unlike WsEmpresa.Email, which is a String.
    ''' </summary>
    Public Property Email As Boolean
        Get
            Return _email
        End Get
        Set(ByVal value As Boolean)
            _email = value
        End Set
    End Property
    Private _email As Boolean

    Public Property RetornoSQL As String
        Get
            Return _retornoSQL
        End Get
        Set(ByVal value As String)
            _retornoSQL = value
        End Set
    End Property
    Private _retornoSQL As String

    Public Property Funcao As FuncaoLicenca
        Get
            Return _Funcao
        End Get
        Set(value As FuncaoLicenca)
            _Funcao = value
        End Set
    End Property
    ''' <summary>
    ''' Assigning Nothing gives the field its type's default value. That is the same starting
    ''' value the other Funcao fields get without an initializer.
    ''' </summary>
    Private _Funcao As FuncaoLicenca = Nothing

#End Region

End Class

''' <summary>
''' Network card record. All five fields, MAC and IP included, are free strings with no format
''' check on assignment.
''' </summary>
Public Class WsPlacaRede

    ''' <summary>
    ''' The empty parentheses declare no parameters; the property works the same as one written
    ''' without them, as in the other classes here.
    ''' </summary>
    Public Property Descricao() As String
        Get
            Return _descricao
        End Get
        Set(ByVal value As String)
            _descricao = value
        End Set
    End Property
    Private _descricao As String

    ''' <summary>
    ''' Since the text is stored as given, one address written with dashes and written with colons
    ''' gives two different strings.
    ''' </summary>
    Public Property MAC() As String
        Get
            Return _mac
        End Get
        Set(ByVal value As String)
            _mac = value
        End Set
    End Property
    Private _mac As String

    Public Property IP() As String
        Get
            Return _ip
        End Get
        Set(ByVal value As String)
            _ip = value
        End Set
    End Property
    Private _ip As String

    ''' <summary>
    ''' A String here but an Integer in WsEmpresa.EstacaoCodigo, so matching a card to a company's
    ''' station needs a conversion on one side.
    ''' </summary>
    Public Property EstacaoCodigo() As String
        Get
            Return _estacaoCodigo
        End Get
        Set(ByVal value As String)
            _estacaoCodigo = value
        End Set
    End Property
    Private _estacaoCodigo As String

    Public Property NomeWindows() As String
        Get
            Return _nomeWindows
        End Get
        Set(ByVal value As String)
            _nomeWindows = value
        End Set
    End Property
    Private _nomeWindows As String
End Class

''' <summary>
''' Nome is upper-cased the same way as WsUsuario.Nome, so both hold one form of a name whatever
''' case was typed. Senha is kept exactly as given. UsuarioAcesso starts as Nothing, not as an
''' empty array.
''' </summary>
Public Class WsLogin

    Public Property Codigo As String
        Get
            Return _codigo
        End Get
        Set(ByVal value As String)
            _codigo = value
        End Set
    End Property
    Private _codigo As String

    Public Property Nome As String
        Get
            Return _nome
        End Get
        Set(ByVal value As String)
            ' As in WsUsuario, ToUpper follows the current culture, and assigning Nothing
            ' throws NullReferenceException.
            _nome = value.ToUpper()
        End Set
    End Property
    Private _nome As String

    ''' <summary>
    ''' Kept with its exact case while Nome is upper-cased, so the names "Ana" and "ANA" store the
    ''' same, but the passwords "abc" and "ABC" stay different.
    ''' </summary>
    Public Property Senha As String
        Get
            Return _senha
        End Get
        Set(ByVal value As String)
            _senha = value
        End Set
    End Property
    Private _senha As String

    Public Property Funcao As FuncoesLogin
        Get
            Return _funcao
        End Get
        Set(ByVal value As FuncoesLogin)
            _funcao = value
        End Set
    End Property
    Private _funcao As FuncoesLogin

    Public Property StatusLogin As StatusLogin
        Get
            Return _statusLogin
        End Get
        Set(ByVal value As StatusLogin)
            _statusLogin = value
        End Set
    End Property
    Private _statusLogin As StatusLogin

    ''' <summary>
    ''' Same type as WsUsuario.Acessos and handled the same way: the setter stores the array
    ''' reference passed in, not a copy.
    ''' </summary>
    Public Property UsuarioAcesso As String()
        Get
            Return _usuarioAcesso
        End Get
        Set(ByVal value As String())
            _usuarioAcesso = value
        End Set
    End Property
    Private _usuarioAcesso As String()
End Class

''' <summary>
''' Company record exchanged by ControleEmpresa and ControlePacote. lstNFCe and lstPlacasRede start
''' as empty lists, so a client that sends none can still be read.
''' </summary>
Public Class WsEmpresa

    ''' <summary>
    ''' CNPJ and CNPJDesformatado are filled separately; setting one leaves the other unchanged, so
    ''' both must be assigned for them to agree. Unlike WsLicenca.CNPJ, neither setter upper-cases
    ''' its value.
    ''' </summary>
    Public Property CNPJ As String
        Get
            Return _cnpj
        End Get
        Set(ByVal value As String)
            _cnpj = value
        End Set
    End Property
    Private _cnpj As String

    Public Property CNPJDesformatado As String
        Get
            Return _cnpjDesformatado
        End Get
        Set(ByVal value As String)
            _cnpjDesformatado = value
        End Set
    End Property
    Private _cnpjDesformatado As String

    Public Property Razao As String
        Get
            Return _razao
        End Get
        Set(ByVal value As String)
            _razao = value
        End Set
    End Property
    Private _razao As String

    Public Property Fantasia As String
        Get
            Return _fantasia
        End Get
        Set(ByVal value As String)
            _fantasia = value
        End Set
    End Property
    Private _fantasia As String

    Public Property Telefone As String
        Get
            Return _telefone
        End Get
        Set(ByVal value As String)
            _telefone = value
        End Set
    End Property
    Private _telefone As String

    ''' <summary>
    ''' A String holding an address, unlike WsLicenca.Email, which is a Boolean.
    ''' </summary>
    Public Property Email As String
        Get
            Return _email
        End Get
        Set(ByVal value As String)
            _email = value
        End Set
    End Property
    Private _email As String

    ''' <summary>
    ''' Each address part is free text; EnderecoCEP and EnderecoUF, for example, get no format or
    ''' length check on assignment.
    ''' </summary>
    Public Property EnderecoLogradouro As String
        Get
            Return _enderecoLogradouro
        End Get
        Set(ByVal value As String)
            _enderecoLogradouro = value
        End Set
    End Property
    Private _enderecoLogradouro As String

    Public Property EnderecoNumero As String
        Get
            Return _enderecoNumero
        End Get
        Set(ByVal value As String)
            _enderecoNumero = value
        End Set
    End Property
    Private _enderecoNumero As String

    Public Property EnderecoCEP As String
        Get
            Return _enderecoCEP
        End Get
        Set(ByVal value As String)
            _enderecoCEP = value
        End Set
    End Property
    Private _enderecoCEP As String

    Public Property EnderecoBairro As String
        Get
            Return _enderecoBairro
        End Get
        Set(ByVal value As String)
            _enderecoBairro = value
        End Set
    End Property
    Private _enderecoBairro As String

    Public Property EnderecoCidade As String
        Get
            Return _enderecoCidade
        End Get
        Set(ByVal value As String)
            _enderecoCidade = value
        End Set
    End Property
    Private _enderecoCidade As String

    Public Property EnderecoUF As String
        Get
            Return _enderecoUF
        End Get
        Set(ByVal value As String)
            _enderecoUF = value
        End Set
    End Property
    Private _enderecoUF As String

    Public Property IdSuperLogica As String
        Get
            Return _idSuperLogica
        End Get
        Set(ByVal value As String)
            _idSuperLogica = value
        End Set
    End Property
    Private _idSuperLogica As String

    ''' <summary>
    ''' Held as text, so working out how long ago the last send was needs the value parsed into a
    ''' date first.
    ''' </summary>
    Public Property UltimoEnvio As String
        Get
            Return _ultimoEnvio
        End Get
        Set(ByVal value As String)
            _ultimoEnvio = value
        End Set
    End Property
    Private _ultimoEnvio As String

    ''' <summary>
    ''' Kept as text, so comparing versions as strings puts "10.0" before "9.0"; compare parsed
    ''' parts instead.
    ''' </summary>
    Public Property MonitorVersao As String
        Get
            Return _monitorVersao
        End Get
        Set(ByVal value As String)
            _monitorVersao = value
        End Set
    End Property
    Private _monitorVersao As String

    Public Property LiberacaoDataBloqueio As String
        Get
            Return _liberacaoDataBloqueio
        End Get
        Set(ByVal value As String)
            _liberacaoDataBloqueio = value
        End Set
    End Property
    Private _liberacaoDataBloqueio As String

    ''' <summary>
    ''' An Integer kept apart from LiberacaoDataBloqueio; nothing here derives one from the other,
    ''' and it starts at 0.
    ''' </summary>
    Public Property LiberacaoDiasBloqueio As Integer
        Get
            Return _liberacaoDiasBloqueio
        End Get
        Set(ByVal value As Integer)
            _liberacaoDiasBloqueio = value
        End Set
    End Property
    Private _liberacaoDiasBloqueio As Integer

    ''' <summary>
    ''' LiberacaoCodigo and LiberacaoCodigoSL are two independent strings; setting one leaves the
    ''' other as it was.
    ''' </summary>
    Public Property LiberacaoCodigo As String
        Get
            Return _liberacaoCodigo
        End Get
        Set(ByVal value As String)
            _liberacaoCodigo = value
        End Set
    End Property
    Private _liberacaoCodigo As String

    Public Property LiberacaoCodigoSL As String
        Get
            Return _liberacaoCodigoSL
        End Get
        Set(ByVal value As String)
            _liberacaoCodigoSL = value
        End Set
    End Property
    Private _liberacaoCodigoSL As String

    ''' <summary>
    ''' False unless set; the same idea is named Inativa in WsLicenca, so the two names differ by
    ''' one letter.
    ''' </summary>
    Public Property Inativo As Boolean
        Get
            Return _inativo
        End Get
        Set(ByVal value As Boolean)
            _inativo = value
        End Set
    End Property
    Private _inativo As Boolean

    Public Property TefSite As String
        Get
            Return _tefSite
        End Get
        Set(ByVal value As String)
            _tefSite = value
        End Set
    End Property
    Private _tefSite As String

    Public Property TefUsuario As String
        Get
            Return _tefUsuario
        End Get
        Set(ByVal value As String)
            _tefUsuario = value
        End Set
    End Property
    Private _tefUsuario As String

    ''' <summary>
    ''' Stored exactly as given, with no change on assignment, like the Senha fields of WsUsuario
    ''' and WsLogin.
    ''' </summary>
    Public Property TefSenha As String
        Get
            Return _tefSenha
        End Get
        Set(ByVal value As String)
            _tefSenha = value
        End Set
    End Property
    Private _tefSenha As String

    ''' <summary>
    ''' No range check: 0, which is also the starting value, and 31 are accepted alike, so code that
    ''' turns it into a date must handle days a month lacks, such as 31 in April.
    ''' </summary>
    Public Property DiaVencimento As Integer
        Get
            Return _diaVencimento
        End Get
        Set(ByVal value As Integer)
            _diaVencimento = value
        End Set
    End Property
    Private _diaVencimento As Integer

    ''' <summary>
    ''' The six soft flags are independent Booleans, all False at first, and any number of them may
    ''' be True at once.
    ''' </summary>
    Public Property softSuperLoja As Boolean
        Get
            Return _softSuperLoja
        End Get
        Set(ByVal value As Boolean)
            _softSuperLoja = value
        End Set
    End Property
    Private _softSuperLoja As Boolean

    Public Property softSysPDV As Boolean
        Get
            Return _softSysPDV
        End Get
        Set(ByVal value As Boolean)
            _softSysPDV = value
        End Set
    End Property
    Private _softSysPDV As Boolean

    Public Property softTOTVsChef As Boolean
        Get
            Return _softTOTVsChef
        End Get
        Set(ByVal value As Boolean)
            _softTOTVsChef = value
        End Set
    End Property
    Private _softTOTVsChef As Boolean

    Public Property softStore As Boolean
        Get
            Return _softStore
        End Get
        Set(ByVal value As Boolean)
            _softStore = value
        End Set
    End Property
    Private _softStore As Boolean

    Public Property softTEF As Boolean
        Get
            Return _softTEF
        End Get
        Set(ByVal value As Boolean)
            _softTEF = value
        End Set
    End Property
    Private _softTEF As Boolean

    Public Property softOutros As Boolean
        Get
            Return _softOutros
        End Get
        Set(ByVal value As Boolean)
            _softOutros = value
        End Set
    End Property
    Private _softOutros As Boolean

    ''' <summary>
    ''' The setter takes any list, Nothing included, so after an assignment the property can be
    ''' Nothing even though the field starts as an empty list; the list is held by reference, not
    ''' copied.
    ''' </summary>
    Public Property lstNFCe As List(Of WsNFCe)
        Get
            Return _lstNFCe
        End Get
        Set(ByVal value As List(Of WsNFCe))
            _lstNFCe = value
        End Set
    End Property
    ''' <summary>
    ''' The initializer runs at construction, so a new instance reads back a list with Count 0
    ''' rather than Nothing.
    ''' </summary>
    Private _lstNFCe As List(Of WsNFCe) = New List(Of WsNFCe)

    ''' <summary>
    ''' Same rules as lstNFCe: an empty list at construction, which the setter can replace with any
    ''' list or with Nothing.
    ''' </summary>
    Public Property lstPlacasRede As List(Of WsPlacaRede)
        Get
            Return _lstPlacasRede
        End Get
        Set(ByVal value As List(Of WsPlacaRede))
            _lstPlacasRede = value
        End Set
    End Property
    Private _lstPlacasRede As List(Of WsPlacaRede) = New List(Of WsPlacaRede)

    Public Property NomeComputador As String
        Get
            Return _nomeComputador
        End Get
        Set(ByVal value As String)
            _nomeComputador = value
        End Set
    End Property
    Private _nomeComputador As String

    ''' <summary>
    ''' Starts at 0, so a station code of 0 can't be told apart from one that was never set.
    ''' </summary>
    Public Property EstacaoCodigo As Integer
        Get
            Return _estacaoCodigo
        End Get
        Set(ByVal value As Integer)
            _estacaoCodigo = value
        End Set
    End Property
    Private _estacaoCodigo As Integer

    Public Property IndiceINI As String
        Get
            Return _indiceINI
        End Get
        Set(ByVal value As String)
            _indiceINI = value
        End Set
    End Property
    Private _indiceINI As String

    Public Property RetornoSQL As String
        Get
            Return _retornoSQL
        End Get
        Set(ByVal value As String)
            _retornoSQL = value
        End Set
    End Property
    Private _retornoSQL As String

    Public Property Funcao As FuncaoEmpresa
        Get
            Return _funcao
        End Get
        Set(ByVal value As FuncaoEmpresa)
            _funcao = value
        End Set
    End Property
    Private _funcao As FuncaoEmpresa

End Class

''' <summary>
''' One NFC-e line of a company, as stored in ControleNFCEs.
''' </summary>
Public Class WsNFCe

    ''' <summary>
    ''' Repeats the company's CNPJ on each line; nothing here checks it against WsEmpresa.CNPJ.
    ''' </summary>
    Public Property CNPJ As String
        Get
            Return _cnpj
        End Get
        Set(ByVal value As String)
            _cnpj = value
        End Set
    End Property
    Private _cnpj As String

    Public Property Data As String
        Get
            Return _data
        End Get
        Set(ByVal value As String)
            _data = value
        End Set
    End Property
    Private _data As String

    Public Property Orcamento As String
        Get
            Return _orcamento
        End Get
        Set(ByVal value As String)
            _orcamento = value
        End Set
    End Property
    Private _orcamento As String

    ''' <summary>
    ''' Numero and Serie are strings, so as text "10" sorts before "9"; sorting by number needs
    ''' parsing first.
    ''' </summary>
    Public Property Numero As String
        Get
            Return _numero
        End Get
        Set(ByVal value As String)
            _numero = value
        End Set
    End Property
    Private _numero As String

    Public Property Serie As String
        Get
            Return _serie
        End Get
        Set(ByVal value As String)
            _serie = value
        End Set
    End Property
    Private _serie As String

    Public Property Chave As String
        Get
            Return _chave
        End Get
        Set(ByVal value As String)
            _chave = value
        End Set
    End Property
    Private _chave As String

    ''' <summary>
    ''' A Double like the other Valor fields, so sums of many lines can pick up small binary
    ''' rounding errors; round before comparing totals.
    ''' </summary>
    Public Property Valor As Double
        Get
            Return _valor
        End Get
        Set(ByVal value As Double)
            _valor = value
        End Set
    End Property
    Private _valor As Double

    ''' <summary>
    ''' Situacao and Status are two separate strings, with no link between them kept by this class.
    ''' </summary>
    Public Property Situacao As String
        Get
            Return _situacao
        End Get
        Set(ByVal value As String)
            _situacao = value
        End Set
    End Property
    Private _situacao As String

    Public Property Status As String
        Get
            Return _status
        End Get
        Set(ByVal value As String)
            _status = value
        End Set
    End Property
    Private _status As String

End Class

''' <summary>
''' Package sent by the monitor client: the company with its version, NFC-e list and network cards.
''' </summary>
Public Class WsPacote

    ''' <summary>
    ''' Starts as Nothing, so a package built without a company has no lists to read; the WsEmpresa
    ''' reference is stored, not copied, so later changes to that object show through the package.
    ''' </summary>
    Public Property Empresa As WsEmpresa
        Get
            Return _empresa
        End Get
        Set(ByVal value As WsEmpresa)
            _empresa = value
        End Set
    End Property
    Private _empresa As WsEmpresa

End Class

#End Region
