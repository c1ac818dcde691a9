' Carries a user's data as plain properties: an identity set (Codigo, Nome, Senha, Revenda), a
' parallel set of Login properties, a SQL return text, an access array and an administrator flag.
' Only Nome and Revenda change their input, storing it upper-cased; every other setter stores the
' value as given. The class has no methods, so filling and reading these sets is left to calling
' code.
Imports Microsoft.VisualBasic

Public Class Ws_Usuario
    Private _codigo As String
    Private _nome As String
    Private _senha As String
    Private _revenda As String
    Private _retornoSQL As String
    Private _loginCodigo As String
    Private _loginNome As String
    Private _loginSenha As String
    Private _loginRevenda As String
    Private _loginRetorno As String
    Private _loginMonitor As String
    ''' <summary>
    ''' Stays Nothing until UsuarioAcesso is assigned, so readers must check for Nothing before
    ''' indexing it.
    ''' </summary>
    Private _usuarioAcesso As String()
    ''' <summary>
    ''' Defaults to False, so a new instance is not an administrator until the flag is set.
    ''' </summary>
    Private _Administrador As Boolean

    Public Sub New()
    End Sub

    Public Property Administrador() As Boolean
        Get
            Return Me._Administrador
        End Get
        Set(ByVal value As Boolean)
            Me._Administrador = value
        End Set
    End Property
    Public Property Codigo() As String
        Get
            Return Me._codigo
        End Get
        Set(ByVal value As String)
            _codigo = value
        End Set
    End Property
    Public Property Nome() As String
        Get
            Return Me._nome
        End Get
        Set(ByVal value As String)
            ' Upper-cases on assignment, so later comparisons see only capitals; assigning Nothing
            ' throws because ToUpper is called on the value.
            Me._nome = value.ToUpper()
        End Set
    End Property
    Public Property Senha() As String
        Get
            Return Me._senha
        End Get
        Set(ByVal value As String)
            _senha = value
        End Set
    End Property
    Public Property Revenda() As String
        Get
            Return Me._revenda
        End Get
        Set(ByVal value As String)
            ' Same upper-casing as Nome. LoginRevenda stores its value unchanged, so the two
            ' revenda values can differ in case.
            Me._revenda = value.ToUpper()
        End Set
    End Property
    Public Property RetornoSQL() As String
        Get
            Return Me._retornoSQL
        End Get
        Set(ByVal value As String)
            Me._retornoSQL = value
        End Set
    End Property

    Public Property LoginCodigo() As String
        Get
            Return Me._loginCodigo
        End Get
        Set(ByVal value As String)
            Me._loginCodigo = value
        End Set
    End Property
    Public Property LoginNome() As String
        Get
            Return Me._loginNome
        End Get
        Set(ByVal value As String)
            Me._loginNome = value
        End Set
    End Property
    Public Property LoginSenha() As String
        Get
            Return Me._loginSenha
        End Get
        Set(ByVal value As String)
            Me._loginSenha = value
        End Set
    End Property
    Public Property LoginRevenda() As String
        Get
            Return Me._loginRevenda
        End Get
        Set(ByVal value As String)
            ' No case conversion here, unlike Revenda.
            Me._loginRevenda = value
        End Set
    End Property
    Public Property LoginRetorno() As String
        Get
            Return Me._loginRetorno
        End Get
        Set(ByVal value As String)
            Me._loginRetorno = value
        End Set
    End Property

    Public Property LoginMonitor() As String
        Get
            Return Me._loginMonitor
        End Get
        Set(ByVal value As String)
            Me._loginMonitor = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the stored array reference rather than a copy, so a caller that changes an element
    ''' also changes this object's array.
    ''' </summary>
    Public Property UsuarioAcesso() As String()
        Get
            Return Me._usuarioAcesso
        End Get
        Set(ByVal value As String())
            Me._usuarioAcesso = value
        End Set
    End Property
End Class
