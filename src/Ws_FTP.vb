' Holds connection and version fields for a company CNPJ and provides a shared routine that stores
' one XML document in a monthly table of the XMLs database. Inserir takes a Ws_XML and runs a
' parameterized INSERT. It returns True on success; any exception is logged and returns False.
Imports System.Data.SqlClient
Public Class Ws_FTP

    Private _cnpj As String
    Public Property CNPJ() As String
        Get
            Return Me._cnpj
        End Get
        Set(ByVal value As String)
            Me._cnpj = value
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

    Private _servidor As String
    Public Property Servidor() As String
        Get
            Return Me._servidor
        End Get
        Set(ByVal value As String)
            Me._servidor = value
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

    Private _versao As String
    Public Property Versao() As String
        Get
            Return Me._versao
        End Get
        Set(ByVal value As String)
            Me._versao = value
        End Set
    End Property

    ''' <summary>
    ''' ForcarAtualizacao is text rather than Boolean, so callers interpret its content.
    ''' </summary>
    Private _forcarAtualizacao As String
    Public Property ForcarAtualizacao() As String
        Get
            Return Me._forcarAtualizacao
        End Get
        Set(ByVal value As String)
            Me._forcarAtualizacao = value
        End Set
    End Property

    Private _VersaoLocal As String
    Public Property VersaoLocal() As String
        Get
            Return Me._VersaoLocal
        End Get
        Set(ByVal value As String)
            Me._VersaoLocal = value
        End Set
    End Property

    Private _VersaoCNPJ As String
    Public Property VersaoCNPJ() As String
        Get
            Return Me._VersaoCNPJ
        End Get
        Set(ByVal value As String)
            Me._VersaoCNPJ = value
        End Set
    End Property

    Shared Function Inserir(ByVal XML As Ws_XML) As Boolean
        Dim cnBase As New SqlConnection()
        Try
            Dim cmBase As New SqlCommand()
            ' The connection string is looked up by the name XMLs in the application
            ' configuration; a missing entry throws and is reported as False.
            cnBase = New SqlConnection(ConfigurationManager.ConnectionStrings("XMLs").ConnectionString)
            ' The table name cannot be parameterized, so it is built from Mes plus AnoMes inside
            ' brackets. Each ] is doubled so the value cannot close the bracket early; for
            ' example, an AnoMes of 12]3 gives [Mes12]]3].
            cmBase.CommandText = "INSERT INTO [XMLs].[dbo].[Mes" & Replace(XML.AnoMes, "]", "]]") & "] (CNPJ, ConteudoArquivo, NomeArquivo, CaminhoArquivo) VALUES (@CNPJ, @ConteudoArquivo, @NomeArquivo, @CaminhoArquivo)"
            ' Nothing members of the Ws_XML are sent as empty strings; Chave goes to NomeArquivo
            ' and Caminho goes to CaminhoArquivo.
            cmBase.Parameters.AddWithValue("@CNPJ", If(XML.CNPJ, ""))
            cmBase.Parameters.AddWithValue("@ConteudoArquivo", If(XML.Arquivo, ""))
            cmBase.Parameters.AddWithValue("@NomeArquivo", If(XML.Chave, ""))
            cmBase.Parameters.AddWithValue("@CaminhoArquivo", If(XML.Caminho, ""))
            cmBase.Connection = cnBase
            cnBase.Open()
            ' ExecuteReader runs the INSERT, and the Read that follows is not used. Reaching
            ' Return True means only that the statement completed without an exception.
            Dim drBase As SqlDataReader = cmBase.ExecuteReader()

            drBase.Read()

            Return True

        Catch ex As Exception
            Log.Salvar("Funcao InserirXML. Detalhes: " + ex.Message)
            Return False
        Finally
            cnBase.Close()
        End Try
    End Function

End Class
