' Holds certificate fields keyed by a company CNPJ and offers a shared lookup against the
' Certificados table. Carregar opens its own connection and fills a Ws_Certificado rather than an
' instance of this class. It turns any failure into a result with Retorno False, so callers test
' that flag before using the other fields.
Imports System.Data.SqlClient
Public Class WsCertificado

    Private _cnpj As String
    Private _validade As String
    Private _arquivo As String
    Private _Serial As String
    Private _nome As String

    Shared Function Carregar(ByVal CNPJ As String) As Ws_Certificado
        Dim retorno As New Ws_Certificado
        ' Created first so the Finally block always has an object to close, even when building the
        ' real connection throws.
        Dim cnBase As New SqlConnection()
        Try
            Dim cmBase As New SqlCommand()
            cnBase = New SqlConnection(ConexaoBD.StringConexao)
            cmBase.CommandText = "SELECT [CNPJ], [Arquivo], [Validade] FROM [Certificados] WHERE CNPJ = @CNPJ"
            ' A Nothing CNPJ is sent as an empty string.
            cmBase.Parameters.AddWithValue("@CNPJ", If(CNPJ, String.Empty))
            cmBase.Connection = cnBase
            cnBase.Open()
            Dim drBase As SqlDataReader = cmBase.ExecuteReader()
            ' The result of Read is not checked; with no matching row the column reads below
            ' throw, and the catch path answers instead.
            drBase.Read()
            retorno.Retorno = True
            retorno.Validade = drBase("Validade")
            retorno.Arquivo = drBase("Arquivo")

            Log.Salvar("Funcao CertificadoBuscarUnico. Detalhes: " & drBase("Arquivo"))

            Return retorno

        Catch ex As Exception
            Log.Salvar("Funcao CertificadoBuscarUnico. Detalhes: " + ex.Message)
            retorno.Retorno = False
            ' These fallback values are returned on any error, including when no row is found.
            retorno.Validade = "01/01/2000"
            retorno.Arquivo = ""

            Return retorno
        Finally
            cnBase.Close()
        End Try
    End Function

    Public Property CNPJ() As String
        Get
            Return Me._cnpj
        End Get
        Set(ByVal value As String)
            Me._cnpj = value
        End Set
    End Property

    Public Property Validade() As String
        Get
            Return Me._validade
        End Get
        Set(ByVal value As String)
            Me._validade = value
        End Set
    End Property

    Public Property Arquivo() As String
        Get
            Return Me._arquivo
        End Get
        Set(ByVal value As String)
            Me._arquivo = value
        End Set
    End Property

    Public Property Serial() As String
        Get
            Return Me._Serial
        End Get
        Set(ByVal value As String)
            Me._Serial = value
        End Set
    End Property


    Public Property Nome() As String
        Get
            Return Me._nome
        End Get
        Set(ByVal value As String)
            Me._nome = value
        End Set
    End Property

End Class
