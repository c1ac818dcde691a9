''' <summary>
''' Models a client company as registration text, software flags, a TEF configuration and a linked
''' Ws_Certificado. Most text setters normalize case as they store, uppercasing names and address
''' parts and lowercasing the e-mail. CNPJ is stored raw and formatted only when it is read. The
''' class does no loading or saving itself; RetornoSQL is a plain text slot kept alongside the data.
''' </summary>
Public Class Ws_Empresa

    Private _fantasia As String
    Private _razao As String
    Private _cnpj As String
    Private _endereco As String
    Private _telefone As String
    Private _email As String
    Private _numero As String
    Private _bairro As String
    Private _cidade As String
    Private _cep As String
    Private _uf As String
    Private _software As String
    Private _usuario As String

    Private _inclusao As String
    Private _alteracao As String

    Private _revenda As String


    Private _validadeCertificado As String

    Private _diavencimento As String
    Private _databloqueio As String

    Private _idSuperLogica As String
    Private _retornoSQL As String

    ''' <summary>
    ''' Holds a reference to a Ws_Certificado; it starts as Nothing and is not loaded by this class.
    ''' </summary>
    Private _certificadoDigital As Ws_Certificado

    ''' <summary>
    ''' Members take the default values 0 to 5 in declaration order, so Nenhuma is 0.
    ''' </summary>
    Enum SolucaoTEF
        Nenhuma
        SitefLocal
        SitefWeb
        DTef
        GetCard
        PayGoLocal
    End Enum

    ''' <summary>
    ''' An unset TefSolucao is therefore Nenhuma, the enum's zero value.
    ''' </summary>
    Private _tefSolucao As SolucaoTEF
    Private _tefSite As String
    Private _tefUsuario As String
    Private _tefSenha As String


    ''' <summary>
    ''' Software flags are independent Booleans that start False; nothing here stops several from
    ''' being True at once.
    ''' </summary>
    Private _softSuperLoja As Boolean
    Private _softSysPDV As Boolean
    Private _softTOTVsChef As Boolean
    Private _softStore As Boolean
    Private _softTEF As Boolean
    Private _softOutros As Boolean

#Region "Propriedades"

    ''' <summary>
    ''' The getter's output depends on the stored length. Exactly 14 characters are formatted,
    ''' longer text is returned unchanged, and anything shorter yields a fixed zero-filled mask. A
    ''' Nothing CNPJ makes the Length check throw.
    ''' </summary>
    Public Property CNPJ() As String
        Get
            If _cnpj.Length = 14 Then
                ' Converting to UInt64 drops leading zeros, and the custom format pads back to 14
                ' digits; for example, 01234567000189 becomes 01.234.567/0001-89. Fourteen
                ' characters that are not all digits make the conversion throw.
                Return Convert.ToUInt64(_cnpj).ToString("00\.000\.000\/0000\-00")
            ElseIf (_cnpj.Length > 14) Then
                ' An already punctuated value, such as the 18-character masked form, passes
                ' through without being formatted twice.
                Return _cnpj
            Else
                Return "00.000.000/0000-00"
            End If
        End Get
        Set(ByVal value As String)
            ' Stored exactly as given, so the mask is recomputed on every read, and a 14-character
            ' value is never returned as raw digits.
            Me._cnpj = value
        End Set
    End Property

    Public Property Fantasia() As String
        Get
            Return Me._fantasia
        End Get
        Set(ByVal value As String)
            ' Case normalization uses ToUpper with the current culture; assigning Nothing throws,
            ' as in each other uppercasing setter below.
            Me._fantasia = value.ToUpper
        End Set
    End Property

    Public Property Razao() As String
        Get
            Return Me._razao
        End Get
        Set(ByVal value As String)
            Me._razao = value.ToUpper
        End Set
    End Property

    Public Property Endereco() As String
        Get
            Return Me._endereco
        End Get
        Set(ByVal value As String)
            Me._endereco = value.ToUpper
        End Set
    End Property

    Public Property Numero() As String
        Get
            Return Me._numero
        End Get
        Set(ByVal value As String)
            Me._numero = value.ToUpper
        End Set
    End Property

    Public Property Bairro() As String
        Get
            Return Me._bairro
        End Get
        Set(ByVal value As String)
            Me._bairro = value.ToUpper
        End Set
    End Property

    Public Property Cidade() As String
        Get
            Return Me._cidade
        End Get
        Set(ByVal value As String)
            Me._cidade = value.ToUpper
        End Set
    End Property

    Public Property UF() As String
        Get
            Return Me._uf
        End Get
        Set(ByVal value As String)
            Me._uf = value.ToUpper
        End Set
    End Property

    Public Property CEP() As String
        Get
            Return Me._cep
        End Get
        Set(ByVal value As String)
            Me._cep = value.ToUpper
        End Set
    End Property

    Public Property Telefone() As String
        Get
            Return Me._telefone
        End Get
        Set(ByVal value As String)
            Me._telefone = value.ToUpper
        End Set
    End Property

    Public Property Email() As String
        Get
            Return Me._email
        End Get
        Set(ByVal value As String)
            ' Email is the only field lowercased rather than uppercased.
            Me._email = value.ToLower
        End Set
    End Property

    Public Property Software() As String
        Get
            Return Me._software
        End Get
        Set(ByVal value As String)
            Me._software = value.ToUpper
        End Set
    End Property

    Public Property Usuario() As String
        Get
            Return Me._usuario
        End Get
        Set(ByVal value As String)
            Me._usuario = value.ToUpper
        End Set
    End Property

    Public Property Revenda() As String
        Get
            Return Me._revenda
        End Get
        Set(ByVal value As String)
            Me._revenda = value.ToUpper
        End Set
    End Property

    Public Property DiaVencimento() As String
        Get
            Return Me._diavencimento
        End Get
        Set(ByVal value As String)
            ' DiaVencimento and DataBloqueio are kept as free text with no range or date check.
            Me._diavencimento = value
        End Set
    End Property

    Public Property DataBloqueio() As String
        Get
            Return Me._databloqueio
        End Get
        Set(ByVal value As String)
            Me._databloqueio = value
        End Set
    End Property

    Public Property Inclusao() As String
        Get
            Return Me._inclusao
        End Get
        Set(ByVal value As String)
            ' Unlike the matching properties in Ws_Certificado, Inclusao and Alteracao here are
            ' stored without changing case.
            Me._inclusao = value
        End Set
    End Property

    Public Property Alteracao() As String
        Get
            Return Me._alteracao
        End Get
        Set(ByVal value As String)
            Me._alteracao = value
        End Set
    End Property

    Public Property ValidadeCertificado() As String
        Get
            Return Me._validadeCertificado
        End Get
        Set(ByVal value As String)
            Me._validadeCertificado = value
        End Set
    End Property

    Public Property CertificadoDigital() As Ws_Certificado
        Get
            Return Me._certificadoDigital
        End Get
        Set(ByVal value As Ws_Certificado)
            ' The setter keeps the caller's instance, so later changes to that Ws_Certificado are
            ' seen through this property.
            Me._certificadoDigital = value
        End Set
    End Property

    Public Property RetornoSQL As String
        Get
            Return Me._retornoSQL
        End Get
        Set(ByVal value As String)
            Me._retornoSQL = value
        End Set
    End Property

    ''' <summary>
    ''' IdSuperLogica is text with no format check; the same name also appears on Ws_Cobranca and
    ''' Ws_Licenca.
    ''' </summary>
    Public Property IdSuperLogica As String
        Get
            Return Me._idSuperLogica
        End Get
        Set(ByVal value As String)
            Me._idSuperLogica = value
        End Set
    End Property

    Public Property softSuperLoja As Boolean
        Get
            Return Me._softSuperLoja
        End Get
        Set(ByVal value As Boolean)
            Me._softSuperLoja = value
        End Set
    End Property

    Public Property softSysPDV As Boolean
        Get
            Return Me._softSysPDV
        End Get
        Set(ByVal value As Boolean)
            Me._softSysPDV = value
        End Set
    End Property

    Public Property softTOTVsChef As Boolean
        Get
            Return Me._softTOTVsChef
        End Get
        Set(ByVal value As Boolean)
            Me._softTOTVsChef = value
        End Set
    End Property

    Public Property softStore As Boolean
        Get
            Return Me._softStore
        End Get
        Set(ByVal value As Boolean)
            Me._softStore = value
        End Set
    End Property

    Public Property softTEF As Boolean
        Get
            Return Me._softTEF
        End Get
        Set(ByVal value As Boolean)
            Me._softTEF = value
        End Set
    End Property

    Public Property softOutros As Boolean
        Get
            Return Me._softOutros
        End Get
        Set(ByVal value As Boolean)
            Me._softOutros = value
        End Set
    End Property

    Public Property TefSolucao As SolucaoTEF
        Get
            Return Me._tefSolucao
        End Get
        Set(ByVal value As SolucaoTEF)
            ' Any SolucaoTEF value is accepted unchanged, including an integer cast outside the
            ' declared members.
            Me._tefSolucao = value
        End Set
    End Property

    ''' <summary>
    ''' TefSite, TefUsuario and TefSenha are stored as given, with no case change, unlike the
    ''' registration fields above.
    ''' </summary>
    Public Property TefSite As String
        Get
            Return Me._tefSite
        End Get
        Set(ByVal value As String)
            Me._tefSite = value
        End Set
    End Property

    Public Property TefUsuario As String
        Get
            Return Me._tefUsuario
        End Get
        Set(ByVal value As String)
            Me._tefUsuario = value
        End Set
    End Property

    Public Property TefSenha As String
        Get
            Return Me._tefSenha
        End Get
        Set(ByVal value As String)
            Me._tefSenha = value
        End Set
    End Property
#End Region


End Class
