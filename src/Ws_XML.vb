' Ws_XML holds the data of one XML document and offers two shared methods that store it. Inserir
' adds a row to a per-month table of the XMLs database, and SalvarArquivo writes the content to
' disk. Both catch every exception, log its message through Log.Salvar and return False, so
' callers must check the Boolean rather than expect an exception. A caller fills the properties
' first and may call either method, or both, in any order.
Imports Microsoft.VisualBasic
Imports System.Data.SqlClient

Public Class Ws_XML
    Public Shared Function Inserir(ByVal XML As Ws_XML) As Boolean
        ' Created before the Try so that the Close in Finally has an object even when reading the
        ' connection string on the next lines throws.
        Dim SQLServerCon As New SqlConnection
        Try


            Dim SQLServerCmd As New SqlCommand
            Dim SQLServerRdr As SqlDataReader
            SQLServerCon = New SqlConnection(ConfigurationManager.ConnectionStrings("XMLs").ConnectionString)
            ' A table name cannot be a parameter, so AnoMes is concatenated into it. Doubling "]"
            ' keeps it inside the bracketed name. For example, "202401" gives [Mes202401] and
            ' "2024]x" gives [Mes2024]]x].
            SQLServerCmd.CommandText = "INSERT INTO [XMLs].[dbo].[Mes" & Replace(XML.AnoMes, "]", "]]") & "] (CNPJ, ConteudoArquivo, NomeArquivo, CaminhoArquivo) VALUES (@CNPJ, @ConteudoArquivo, @NomeArquivo, @CaminhoArquivo)"
            ' If(value, "") turns Nothing into an empty string, so these columns receive ''
            ' instead of NULL.
            SQLServerCmd.Parameters.AddWithValue("@CNPJ", If(XML.CNPJ, ""))
            SQLServerCmd.Parameters.AddWithValue("@ConteudoArquivo", If(XML.Arquivo, ""))
            ' The NomeArquivo column takes the Chave property, not the NomeArquivo property.
            SQLServerCmd.Parameters.AddWithValue("@NomeArquivo", If(XML.Chave, ""))
            SQLServerCmd.Parameters.AddWithValue("@CaminhoArquivo", If(XML.Caminho, ""))

            SQLServerCmd.Connection = SQLServerCon
            SQLServerCon.Open()

            ' The INSERT returns no rows, so the Read result is ignored. Success means only that
            ' no exception was thrown.
            SQLServerRdr = SQLServerCmd.ExecuteReader()
            SQLServerRdr.Read()
            Inserir = True
        Catch ex As Exception
            Log.Salvar("Funcao InserirXML. Detalhes: " + ex.Message)

            Inserir = False
        Finally
            ' Runs on both success and failure, so the connection is closed either way.
            SQLServerCon.Close()
        End Try
    End Function

    ''' <summary>
    ''' Writes Arquivo as text to a file named NomeArquivo in the site's XMLs folder, created when
    ''' missing; a name that leads outside that folder is refused. A failure is logged and returned
    ''' as False, as in Inserir.
    ''' </summary>
    Public Shared Function SalvarArquivo(ByVal XML As Ws_XML) As Boolean
        Try
            ' The trailing separator makes the prefix check below reject sibling folders. For
            ' example, "...\XMLsOld\a.xml" does not start with "...\XMLs\".
            Dim pasta As String = IO.Path.GetFullPath(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "XMLs")) & IO.Path.DirectorySeparatorChar
            IO.Directory.CreateDirectory(pasta)
            ' GetFullPath resolves ".." segments, so "..\a.xml" lands outside pasta and fails the
            ' check. An absolute NomeArquivo replaces pasta in Combine and fails the check too.
            Dim caminho As String = IO.Path.GetFullPath(IO.Path.Combine(pasta, XML.NomeArquivo))
            If Not caminho.StartsWith(pasta, StringComparison.OrdinalIgnoreCase) Then Throw New ArgumentException("Nome de arquivo inválido.")
            ' Overwrites any existing file with the same name.
            IO.File.WriteAllText(caminho, XML.Arquivo)
            SalvarArquivo = True
        Catch ex As Exception
            Log.Salvar("Funcao SalvarArquivo. Detalhes: " + ex.Message)

            SalvarArquivo = False
        End Try
    End Function

    ''' <summary>
    ''' Backing fields. Modelo, Serie, Numero, Tipo and Retorno are not read by either method in
    ''' this class.
    ''' </summary>
    Dim _cnpj As String
    Dim _anoMes As String
    Dim _modelo As String
    Dim _serie As String
    Dim _numero As String
    Dim _tipo As String
    Dim _arquivo As String
    Dim _retorno As String
    Dim _chave As String
    Dim _nomeArquivo As String
    Dim _caminho As String
    Public Property CNPJ() As String
        Get
            Return _cnpj
        End Get
        Set(ByVal value As String)
            _cnpj = value
        End Set
    End Property
    ''' <summary>
    ''' Becomes the suffix of the table name in Inserir.
    ''' </summary>
    Public Property AnoMes() As String
        Get
            Return _anoMes
        End Get
        Set(ByVal value As String)
            _anoMes = value
        End Set
    End Property
    Public Property Modelo() As String
        Get
            Return _modelo
        End Get
        Set(ByVal value As String)
            _modelo = value
        End Set
    End Property
    Public Property Serie() As String
        Get
            Return _serie
        End Get
        Set(ByVal value As String)
            _serie = value
        End Set
    End Property
    Public Property Numero() As String
        Get
            Return _numero
        End Get
        Set(ByVal value As String)
            _numero = value
        End Set
    End Property
    Public Property Tipo() As String
        Get
            Return _tipo
        End Get
        Set(ByVal value As String)
            _tipo = value
        End Set
    End Property
    Public Property Arquivo() As String
        Get
            Return _arquivo
        End Get
        Set(ByVal value As String)
            _arquivo = value
        End Set
    End Property
    Public Property Retorno() As String
        Get
            Return _retorno
        End Get
        Set(ByVal value As String)
            _retorno = value
        End Set
    End Property
    Public Property Chave() As String
        Get
            Return _chave
        End Get
        Set(ByVal value As String)
            _chave = value
        End Set
    End Property
    ''' <summary>
    ''' A name relative to the XMLs folder, used only by SalvarArquivo.
    ''' </summary>
    Public Property NomeArquivo() As String
        Get
            Return _nomeArquivo
        End Get
        Set(ByVal value As String)
            _nomeArquivo = value
        End Set
    End Property
    Public Property Caminho() As String
        Get
            Return _caminho
        End Get
        Set(ByVal value As String)
            _caminho = value
        End Set
    End Property

End Class
