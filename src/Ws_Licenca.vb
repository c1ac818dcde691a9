' Carries license data as auto-implemented properties, mostly text, with a list of LicencaModulo
' entries that each pair an integer code with a description.
Imports System.Collections.Generic
Imports Newtonsoft.Json

Public Class Ws_Licenca

    Public Property Codigo As String

    Public Property Loja As String

    Public Property IdSuperLogica As String

    Public Property Descricao As String

    Public Property IdTeamViewer As String

    Public Property CNPJ As String

    Public Property PC As String

    Public Property Serial As String

    ''' <summary>
    ''' Valor is a Double, while ValorUnitario and ValorTotal stay as text and are not derived from
    ''' Quantidade.
    ''' </summary>
    Public Property Valor As Double

    Public Property Inativa As String

    Public Property Liberacao As String

    Public Property Solicitante As String

    Public Property SequenciaSolicitacao As String

    Public Property Responsavel As String

    Public Property Acao As String

    Public Property CodServico As String

    Public Property Situacao As String

    Public Property Quantidade As String

    Public Property ValorUnitario As String

    Public Property ValorTotal As String

    Public Property RetornoSQL As String

    ''' <summary>
    ''' ListaModulos is Nothing until the caller assigns a list.
    ''' </summary>
    Public Property ListaModulos As List(Of LicencaModulo)

  Public Property DataLiberacao As String
End Class

Public Class LicencaModulo
  Public Property Codigo As Integer

  Public Property Descricao As String
End Class
