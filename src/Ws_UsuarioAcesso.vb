''' <summary>
''' Holds CodigoUsuario, Tela, Funcao and Permissao as Booleans plus a RetornoSQL text. The first
''' three Booleans sit over String fields, so their values pass through Visual Basic's implicit
''' conversions on every read and write.
''' </summary>
Public Class Ws_UsuarioAcesso

    Private _codigoUsuario As String
    Public Property CodigoUsuario() As Boolean
        Get
            Return Me._codigoUsuario
        End Get
        Set(ByVal value As Boolean)
            ' Assigning True stores the text True, and reading converts that text back to a
            ' Boolean.
            Me._codigoUsuario = value
        End Set
    End Property

    Private _tela As String
    Public Property Tela() As Boolean
        Get
            Return Me._tela
        End Get
        Set(ByVal value As Boolean)
            Me._tela = value
        End Set
    End Property

    Private _funcao As String
    Public Property Funcao() As Boolean
        Get
            Return Me._funcao
        End Get
        Set(ByVal value As Boolean)
            Me._funcao = value
        End Set
    End Property

    Private _permissao As Boolean
    Public Property Permissao() As Boolean
        Get
            Return Me._permissao
        End Get
        Set(ByVal value As Boolean)
            Me._permissao = value
        End Set
    End Property

    Private _retornoSQL As String
    Public Property RetornoSQL() As String
        Get
            Return Me._retornoSQL
        End Get
        Set(ByVal value As String)
            Me._retornoSQL = value
        End Set
    End Property

End Class
