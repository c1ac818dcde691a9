' Holds one charge record as plain text fields that pass through unchanged; only Juros is exposed
' as a Double, over a String field.
Imports Newtonsoft.Json
Public Class Ws_Cobranca

    ''' <summary>
    ''' Amounts here stay as String, so this class does no rounding or arithmetic on them.
    ''' </summary>
    Private _valorOriginal As String
    Public Property ValorOriginal() As String
        Get
            Return Me._valorOriginal
        End Get
        Set(ByVal value As String)
            Me._valorOriginal = value
        End Set
    End Property

    Private _valorCorrigido As String
    Public Property ValorCorrigido() As String
        Get
            Return Me._valorCorrigido
        End Get
        Set(ByVal value As String)
            Me._valorCorrigido = value
        End Set
    End Property

    Private _multa As String
    Public Property Multa() As String
        Get
            Return Me._multa
        End Get
        Set(ByVal value As String)
            Me._multa = value
        End Set
    End Property

    Private _juros As String
    ''' <summary>
    ''' Juros reads and writes its String field through Visual Basic's implicit conversions, which
    ''' follow the current culture. Reading before any assignment converts Nothing and gives 0.
    ''' </summary>
    Public Property Juros() As Double
        Get
            Return Me._juros
        End Get
        Set(ByVal value As Double)
            ' For example, assigning 1.5 stores its culture-specific text, and the getter parses
            ' that text back to 1.5 under the same culture.
            Me._juros = value
        End Set
    End Property

    Private _vencimento As String
    Public Property Vencimento() As String
        Get
            Return Me._vencimento
        End Get
        Set(ByVal value As String)
            Me._vencimento = value
        End Set
    End Property

    Private _diasAtraso As String
    ''' <summary>
    ''' DiasAtraso is text supplied by the caller; it is not computed from Vencimento.
    ''' </summary>
    Public Property DiasAtraso() As String
        Get
            Return Me._diasAtraso
        End Get
        Set(ByVal value As String)
            Me._diasAtraso = value
        End Set
    End Property

    Private _linkBoleto As String
    Public Property LinkBoleto() As String
        Get
            Return Me._linkBoleto
        End Get
        Set(ByVal value As String)
            Me._linkBoleto = value
        End Set
    End Property

    Private _documento As String
    Public Property Documento() As String
        Get
            Return Me._documento
        End Get
        Set(ByVal value As String)
            Me._documento = value
        End Set
    End Property

    Private _cnpj As String
    Public Property CNPJ() As String
        Get
            Return Me._cnpj
        End Get
        Set(ByVal value As String)
            Me._cnpj = value
        End Set
    End Property

    Private _idSuperLogica As String
    Public Property idSuperLogica() As String
        Get
            Return Me._idSuperLogica
        End Get
        Set(ByVal value As String)
            Me._idSuperLogica = value
        End Set
    End Property
End Class
