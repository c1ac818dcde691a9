' Describes a company's certificate record and loads its file and validity text from the
' Certificados table by CNPJ. Carregar is shared and returns a new instance. Its Retorno holds the
' text of True on success or False on any error. On error Validade is a fixed placeholder and
' Arquivo is empty.
Imports System.Data.SqlClient
Public Class Ws_Certificado

  ''' <summary>
  ''' Explicit parameterless constructor; every field starts as Nothing until assigned.
  ''' </summary>
  Public Sub New()

  End Sub

  Shared Function Carregar(ByVal CNPJ As String) As Ws_Certificado
    Dim retorno As New Ws_Certificado
    Dim cnBase As New SqlConnection()
    Try
      Dim cmBase As New SqlCommand()
      cnBase = New SqlConnection(ConexaoBD.StringConexao)
      cmBase.CommandText = "SELECT [CNPJ], [Arquivo], [Validade] FROM [Certificados] WHERE CNPJ = @CNPJ"
      cmBase.Parameters.AddWithValue("@CNPJ", If(CNPJ, String.Empty))
      cmBase.Connection = cnBase
      cnBase.Open()
      Dim drBase As SqlDataReader = cmBase.ExecuteReader()
      ' Only the first row is read. If the CNPJ has several rows the others are ignored, and if it
      ' has none the column reads throw into the catch.
      drBase.Read()
      retorno.Retorno = True
      ' The column values are converted to String implicitly; a NULL column fails that conversion
      ' and is handled by the catch.
      retorno.Validade = drBase("Validade")
      retorno.Arquivo = drBase("Arquivo")

      Log.Salvar("Funcao CertificadoBuscarUnico. Detalhes: " & drBase("Arquivo"))

      Return retorno

    Catch ex As Exception
      Log.Salvar("Funcao CertificadoBuscarUnico. Detalhes: " + ex.Message)
      retorno.Retorno = False
      retorno.Validade = "01/01/2000"
      retorno.Arquivo = ""

      Return retorno
    Finally
      ' Closes the connection on every path, including the Return inside the Try block.
      cnBase.Close()
    End Try
  End Function

#Region "Propriedades"

  Private _codigoEmpresa As String
  Public Property CodigoEmpresa() As String
    Get
      Return Me._codigoEmpresa
    End Get
    Set(ByVal value As String)
      Me._codigoEmpresa = value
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

  Private _validade As String
  Public Property Validade() As String
    Get
      Return Me._validade
    End Get
    Set(ByVal value As String)
      Me._validade = value
    End Set
  End Property

  Private _arquivo As String
  Public Property Arquivo() As String
    Get
      Return Me._arquivo
    End Get
    Set(ByVal value As String)
      Me._arquivo = value
    End Set
  End Property

    Private _retorno As String
    Public Property Retorno() As String
        Get
            Return Me._retorno
        End Get
        Set(ByVal value As String)
            Me._retorno = value
        End Set
    End Property

  Private _inclusao As String
  Public Property Inclusao() As String
    Get
      Return Me._inclusao
    End Get
    Set(ByVal value As String)
      ' Inclusao and Alteracao are uppercased on assignment using the current culture, so
      ' assigning Nothing throws here.
      Me._inclusao = value.ToUpper
    End Set
  End Property

  Private _alteracao As String
  Public Property Alteracao() As String
    Get
      Return Me._alteracao
    End Get
    Set(ByVal value As String)
      Me._alteracao = value.ToUpper
    End Set
  End Property

#End Region

End Class
