''' <summary>
''' Carries four update-related text values that are each stored and returned exactly as assigned,
''' with no trimming, case change or validation.
''' </summary>
Public Class Ws_Atualizacao

    ''' <summary>
    ''' Versao is kept as a String rather than a numeric or Version type, so this class does no
    ''' version comparison itself.
    ''' </summary>
    Private _versao As String
    Public Property Versao() As String
        Get
            Return Me._versao
        End Get
        Set(ByVal value As String)
            Me._versao = value
        End Set
    End Property

    Private _link As String
    Public Property Link() As String
        Get
            Return Me._link
        End Get
        Set(ByVal value As String)
            Me._link = value
        End Set
    End Property

    Private _login As String
    Public Property Login() As String
        Get
            Return Me._login
        End Get
        Set(ByVal value As String)
            Me._login = value
        End Set
    End Property

    Private _senha As String
    Public Property Senha() As String
        Get
            Return Me._senha
        End Get
        Set(ByVal value As String)
            Me._senha = value
        End Set
    End Property

End Class
