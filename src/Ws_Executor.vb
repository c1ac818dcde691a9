' Groups identifying, status and file fields, all as text, with a list of script strings. Every
' property stores and returns its value unchanged, and none is validated, parsed or derived from
' another.
Imports System.Collections.Generic

Public Class Ws_Executor

    Private _codigo As String
    Public Property Codigo() As String
        Get
            Return Me._codigo
        End Get
        Set(ByVal value As String)
            Me._codigo = value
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

    ''' <summary>
    ''' Status is free text; no set of allowed values is enforced here.
    ''' </summary>
    Private _status As String
    Public Property Status() As String
        Get
            Return Me._status
        End Get
        Set(ByVal value As String)
            Me._status = value
        End Set
    End Property

    Private _usuario As String
    Public Property Usuario() As String
        Get
            Return Me._usuario
        End Get
        Set(ByVal value As String)
            Me._usuario = value
        End Set
    End Property

    ''' <summary>
    ''' DataHora is a String, so its format is whatever the caller supplies, and no date parsing
    ''' happens here.
    ''' </summary>
    Private _datahora As String
    Public Property DataHora() As String
        Get
            Return Me._datahora
        End Get
        Set(ByVal value As String)
            Me._datahora = value
        End Set
    End Property

    Private _finalidade As String
    Public Property Finalidade() As String
        Get
            Return Me._finalidade
        End Get
        Set(ByVal value As String)
            Me._finalidade = value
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

    Private _software As String
    Public Property Software() As String
        Get
            Return Me._software
        End Get
        Set(ByVal value As String)
            Me._software = value
        End Set
    End Property

    Private _autenticacao As String
    Public Property Autenticacao() As String
        Get
            Return Me._autenticacao
        End Get
        Set(ByVal value As String)
            Me._autenticacao = value
        End Set
    End Property

    ''' <summary>
    ''' Inativo is text rather than Boolean, so callers decide which strings count as inactive.
    ''' </summary>
    Private _inativo As String
    Public Property Inativo() As String
        Get
            Return Me._inativo
        End Get
        Set(ByVal value As String)
            Me._inativo = value
        End Set
    End Property

    ''' <summary>
    ''' The list starts as Nothing, so callers must assign one before adding scripts.
    ''' </summary>
    Private _scripts As List(Of String)
    Public Property Scripts() As List(Of String)
        Get
            ' The getter hands out the same list instance, so changes made through it alter this
            ' object's scripts, which keep their insertion order.
            Return Me._scripts
        End Get
        Set(ByVal value As List(Of String))
            Me._scripts = value
        End Set
    End Property

End Class
