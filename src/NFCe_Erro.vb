' Holds the data of one NFC-e record as nine strings: the issuer CNPJ, the quote date and number,
' the invoice situation, status, series, number and return text, plus a version value. The class
' also inherits ArrayList, so an instance can hold list items beside its own fields, though the
' code here adds none. All nine fields are set either by the parameterized constructor or by
' calling Nova_NFCe on an existing instance.
Imports Microsoft.VisualBasic
Imports System
Imports System.Data.SqlClient
Imports Newtonsoft.Json


Public Class NFCe_Erro
    Inherits System.Collections.ArrayList


    Public Property CNPJ As String

    Public Property Orcamento_Data As String

    Public Property Orcamento_Numero As String

    Public Property Situacao_NFCe As String

    Public Property Status_NFCe As String

    Public Property Serie_NFCe As String

    Public Property Numero_NFCe As String

    Public Property Retorno_NFCe As String

    Public Property VersaoSL As String

    ' Construtores
    Public Sub New()
    End Sub
    ''' <summary>
    ''' The version is the second argument, right after the CNPJ, although its property is declared
    ''' last, so positional callers must follow this parameter order.
    ''' </summary>
    Public Sub New(ByVal _cnpj As String, ByVal _versaoSL As String, ByVal _orcamento_Data As String, ByVal _orcamento_Numero As String, ByVal _situacao_NFCe As String, ByVal _status_NFCe As String, ByVal _serie_NFCe As String, ByVal _numero_NFCe As String, ByVal _retorno_NFCe As String)
        Me.CNPJ = _cnpj
        Me.Orcamento_Data = _orcamento_Data
        Me.Orcamento_Numero = _orcamento_Numero
        Me.Situacao_NFCe = _situacao_NFCe
        Me.Status_NFCe = _status_NFCe
        Me.Serie_NFCe = _serie_NFCe
        Me.Numero_NFCe = _numero_NFCe
        Me.Retorno_NFCe = _retorno_NFCe
        Me.VersaoSL = _versaoSL
    End Sub

    ''' <summary>
    ''' Reassigns every field in the same argument order as the constructor, so one instance can be
    ''' reused for another record; items in the inherited list are left as they are.
    ''' </summary>
    Public Sub Nova_NFCe(ByVal _cnpj As String, ByVal _versaoSL As String, ByVal _orcamento_Data As String, ByVal _orcamento_Numero As String, ByVal _situacao_NFCe As String, ByVal _status_NFCe As String, ByVal _serie_NFCe As String, ByVal _numero_NFCe As String, ByVal _retorno_NFCe As String)
        Me.CNPJ = _cnpj
        Me.Orcamento_Data = _orcamento_Data
        Me.Orcamento_Numero = _orcamento_Numero
        Me.Situacao_NFCe = _situacao_NFCe
        Me.Status_NFCe = _status_NFCe
        Me.Serie_NFCe = _serie_NFCe
        Me.Numero_NFCe = _numero_NFCe
        Me.Retorno_NFCe = _retorno_NFCe
        Me.VersaoSL = _versaoSL
    End Sub

End Class
