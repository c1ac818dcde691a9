' Declares three property containers for configuration data: file descriptors with credentials and
' a link; scripts with their CNPJ, status, user and a list of script texts; and FTP link entries
' per CNPJ, software and version. Every property is backed by a private field, and its setter
' stores the value exactly as given, with no validation, trimming or null check. None of the types
' holds logic or calls another; they only carry values between the code that fills them and the
' code that reads them.
Imports Newtonsoft.Json
#Region "Classe de Estrutura de Arquivo"

''' <summary>
''' Describes a file. Funcao, typed as FuncaoArquivo, is the only member that is not a string, and
''' every member stays Nothing until it is set.
''' </summary>
Public Class WsArquivo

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
            Return _Nome
        End Get
        Set(ByVal value As String)
            _Nome = value
        End Set
    End Property
    Private _Nome As String

    Public Property Tipo As String
        Get
            Return _Tipo
        End Get
        Set(ByVal value As String)
            _Tipo = value
        End Set
    End Property
    Private _Tipo As String

    Public Property Login As String
        Get
            Return _login
        End Get
        Set(ByVal value As String)
            _login = value
        End Set
    End Property
    Private _login As String

    Public Property Senha As String
        Get
            Return _senha
        End Get
        Set(ByVal value As String)
            _senha = value
        End Set
    End Property
    Private _senha As String

    Public Property Link As String
        Get
            Return _Link
        End Get
        Set(ByVal value As String)
            _Link = value
        End Set
    End Property
    Private _Link As String

    Public Property Funcao As FuncaoArquivo
        Get
            Return _Funcao
        End Get
        Set(ByVal value As FuncaoArquivo)
            _Funcao = value
        End Set
    End Property
    Private _Funcao As FuncaoArquivo

End Class

#End Region

#Region "Classe de Scripts que serão executados"

''' <summary>
''' Describes a script job. Identifiers, timestamps and flags are all plain strings, so DataHora and
''' Inativo get no date or boolean format check here.
''' </summary>
Public Class WsScript

    Public Property Codigo As String
        Get
            Return _codigo
        End Get
        Set(value As String)
            _codigo = value
        End Set
    End Property
    Private _codigo As String

    Public Property CNPJ() As String
        Get
            Return _cnpj
        End Get
        Set(ByVal value As String)
            _cnpj = value
        End Set
    End Property
    Private _cnpj As String

    Public Property Status() As String
        Get
            Return _status
        End Get
        Set(ByVal value As String)
            _status = value
        End Set
    End Property
    Private _status As String

    Public Property Usuario() As String
        Get
            Return _usuario
        End Get
        Set(ByVal value As String)
            _usuario = value
        End Set
    End Property
    Private _usuario As String

    Public Property DataHora() As String
        Get
            Return _datahora
        End Get
        Set(ByVal value As String)
            _datahora = value
        End Set
    End Property
    Private _datahora As String

    Public Property Finalidade() As String
        Get
            Return _finalidade
        End Get
        Set(ByVal value As String)
            _finalidade = value
        End Set
    End Property
    Private _finalidade As String

    Public Property Arquivo() As String
        Get
            Return _arquivo
        End Get
        Set(ByVal value As String)
            _arquivo = value
        End Set
    End Property
    Private _arquivo As String

    Public Property Software As String
        Get
            Return _software
        End Get
        Set(value As String)
            _software = value
        End Set
    End Property
    Private _software As String

    Public Property Autenticacao As String
        Get
            Return _autenticacao
        End Get
        Set(value As String)
            _autenticacao = value
        End Set
    End Property
    Private _autenticacao As String

    Public Property Inativo As String
        Get
            Return _inativo
        End Get
        Set(value As String)
            _inativo = value
        End Set
    End Property
    Private _inativo As String

    ''' <summary>
    ''' The backing list has no initializer, so Scripts is Nothing on a new instance until a list is
    ''' assigned; adding items before that fails.
    ''' </summary>
    Public Property Scripts As List(Of String)
        Get
            Return _scripts
        End Get
        Set(value As List(Of String))
            _scripts = value
        End Set
    End Property
    Private _scripts As List(Of String)

    ''' <summary>
    ''' Typed as FuncaoScript, a different type from the FuncaoArquivo used by WsArquivo.
    ''' </summary>
    Public Property Funcao As FuncaoScript
        Get
            Return _Funcao
        End Get
        Set(value As FuncaoScript)
            _Funcao = value
        End Set
    End Property
    Private _Funcao As FuncaoScript

End Class

#End Region

#Region "Classe que Armazena os Links FTP"

''' <summary>
''' Carries the same FTP values as a Links_Versoes row (login, password, server, link, software,
''' version). It has CNPJ where that class has Codigo, and its names drop the FTP suffix.
''' </summary>
Public Class WsFTP
    Public Property CNPJ As String
        Get
            Return _cnpj
        End Get
        Set(ByVal value As String)
            _cnpj = value
        End Set
    End Property
    Private _cnpj As String

    Public Property Login As String
        Get
            Return _login
        End Get
        Set(ByVal value As String)
            _login = value
        End Set
    End Property
    Private _login As String

    Public Property Senha As String
        Get
            Return _senha
        End Get
        Set(ByVal value As String)
            _senha = value
        End Set
    End Property
    Private _senha As String

    Public Property Servidor As String
        Get
            Return _servidor
        End Get
        Set(ByVal value As String)
            _servidor = value
        End Set
    End Property
    Private _servidor As String

    Public Property Link As String
        Get
            Return _link
        End Get
        Set(ByVal value As String)
            _link = value
        End Set
    End Property
    Private _link As String

    Public Property Versao As String
        Get
            Return _versao
        End Get
        Set(ByVal value As String)
            _versao = value
        End Set
    End Property
    Private _versao As String
    ''' <summary>
    ''' Software and Versao are free text, so any matching against Links_Versoes depends on exact
    ''' string equality as stored.
    ''' </summary>
    Public Property Software As String
        Get
            Return _software
        End Get
        Set(ByVal value As String)
            _software = value
        End Set
    End Property
    Private _software As String
End Class

#End Region
