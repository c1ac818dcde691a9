' Pairs a company CNPJ with its list of Ws_Cobranca charges and a RetornoSQL text. The list is
' Nothing until assigned and is returned by reference, so edits made through the getter change
' this object's charges.
Imports System.Collections.Generic
Imports Newtonsoft.Json
Public Class Ws_Inadimplente

    Private _cnpj As String
    Public Property CNPJ() As String
        Get
            Return Me._cnpj
        End Get
        Set(ByVal value As String)
            Me._cnpj = value
        End Set
    End Property

    Private _cobranca As List(Of Ws_Cobranca)
    Public Property cobranca() As List(Of Ws_Cobranca)
        Get
            Return Me._cobranca
        End Get
        Set(ByVal value As List(Of Ws_Cobranca))
            Me._cobranca = value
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
