' Part of the SQL Server stand-in (see Programa.vb): the SQLite databases, the T-SQL those get
' and the conversions that SQL Server makes when it stores a value in a typed column.

Public Class Coluna
    Public Nome As String
    ''' <summary>int, bigint, bit, float, datetime, decimal, nvarchar or nvarcharmax.</summary>
    Public Tipo As String
    Public Escala As Byte
End Class

Public Class Resultado
    ''' <summary>Nothing for a statement that returns no rows, only a count.</summary>
    Public Colunas As List(Of Coluna)
    Public Linhas As New List(Of Object())
    Public Contagem As Long
End Class

Module Bancos

    Private pastaDados As String
    Private pastaEsquemas As String
    Private ReadOnly abertos As New Dictionary(Of String, Banco)(StringComparer.OrdinalIgnoreCase)

    Public Sub Iniciar(ByVal dados As String, ByVal esquemas As String)
        pastaDados = dados
        pastaEsquemas = esquemas
        IO.Directory.CreateDirectory(dados)
        SqliteFunction.RegisterFunction(GetType(FuncaoGetDate))
        SqliteFunction.RegisterFunction(GetType(FuncaoDateDiff))
        SqliteFunction.RegisterFunction(GetType(FuncaoConverter))
    End Sub

    ''' <summary>
    ''' Opens a database, creating it the first time from its script &lt;name&gt;.sql when the
    ''' schema folder holds one; without a script it starts empty.
    ''' </summary>
    Public Function Abrir(ByVal nome As String) As Banco
        SyncLock abertos
            If Not abertos.ContainsKey(nome) Then
                Dim arquivo As String = IO.Path.Combine(pastaDados, nome & ".db")
                Dim novo As Boolean = Not IO.File.Exists(arquivo)
                Dim banco As New Banco(arquivo)
                Dim script As String = IO.Path.Combine(pastaEsquemas, nome & ".sql")
                If novo AndAlso pastaEsquemas <> "" AndAlso IO.File.Exists(script) Then
                    Dim erro As String = banco.Executar(IO.File.ReadAllText(script), New Dictionary(Of String, Object), New List(Of Resultado))
                    If erro IsNot Nothing Then Throw New InvalidOperationException(script & ": " & erro)
                End If
                abertos(nome) = banco
            End If
            Return abertos(nome)
        End SyncLock
    End Function

    Public Function TextoData(ByVal data As DateTime) As String
        Return data.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Reads a date the way SQL Server does with us_english (month first), then day first; an
    ''' empty text is 1900-01-01.
    ''' </summary>
    Public Function LerData(ByVal valor As Object) As Object
        If valor Is Nothing OrElse TypeOf valor Is DBNull Then Return DBNull.Value
        If TypeOf valor Is DateTime Then Return valor
        Dim texto As String = CStr(valor).Trim()
        If texto = "" Then Return New DateTime(1900, 1, 1)
        Dim data As DateTime
        ' Unlike SQL Server, which with us_english rejects text such as "13/01/2020", a failed
        ' month-first parse here falls back to pt-BR day first, so that text reads as 13 January
        ' 2020.
        If DateTime.TryParse(texto, CultureInfo.InvariantCulture, DateTimeStyles.None, data) OrElse
           DateTime.TryParse(texto, CultureInfo.GetCultureInfo("pt-BR"), DateTimeStyles.None, data) Then Return data
        ' Text that neither culture parses comes back unchanged here, where SQL Server would stop
        ' with a conversion error.
        Return valor
    End Function

    ''' <summary>
    ''' The value that a column of this type holds after SQL Server converts what was written
    ''' into it. A value that does not convert is kept as it came.
    ''' </summary>
    Public Function Converter(ByVal tipo As String, ByVal valor As Object) As Object
        If valor Is Nothing OrElse TypeOf valor Is DBNull Then Return DBNull.Value
        Dim texto As String = Convert.ToString(valor, CultureInfo.InvariantCulture).Trim()
        Dim numero As Double
        Select Case tipo
            Case "bit"
                If texto.Equals("true", StringComparison.OrdinalIgnoreCase) Then Return 1L
                If texto.Equals("false", StringComparison.OrdinalIgnoreCase) OrElse texto = "" Then Return 0L
                If Double.TryParse(texto, NumberStyles.Float, CultureInfo.InvariantCulture, numero) Then Return If(numero <> 0, 1L, 0L)
            Case "int"
                If texto = "" Then Return 0L
                ' SQL Server rejects "1.5" for an int column and raises an overflow above
                ' 2147483647; here "1.5" becomes 1 and 3000000000 is kept whole as a Long.
                If Double.TryParse(texto, NumberStyles.Float, CultureInfo.InvariantCulture, numero) Then Return CLng(Math.Truncate(numero))
            Case "datetime"
                Dim data As Object = LerData(valor)
                If TypeOf data Is DateTime Then Return TextoData(CDate(data))
        End Select
        Return valor
    End Function

End Module

<SqliteFunction(Name:="tsql_getdate", Arguments:=0, FuncType:=FunctionType.Scalar)>
Public Class FuncaoGetDate
    Inherits SqliteFunction
    Public Overrides Function Invoke(ByVal args As Object()) As Object
        Return TextoData(DateTime.Now)
    End Function
End Class

''' <summary>
''' DATEDIFF(unit, start, end): the number of unit boundaries crossed from start to end.
''' </summary>
<SqliteFunction(Name:="tsql_datediff", Arguments:=3, FuncType:=FunctionType.Scalar)>
Public Class FuncaoDateDiff
    Inherits SqliteFunction
    Public Overrides Function Invoke(ByVal args As Object()) As Object
        Dim inicio As Object = LerData(args(1)), fim As Object = LerData(args(2))
        If Not TypeOf inicio Is DateTime OrElse Not TypeOf fim Is DateTime Then Return DBNull.Value
        Dim a As DateTime = CDate(inicio), b As DateTime = CDate(fim)
        Select Case CStr(args(0)).ToLowerInvariant()
            Case "day", "dd", "d" : Return CLng((b.Date - a.Date).TotalDays)
            Case "month", "mm", "m" : Return CLng((b.Year - a.Year) * 12 + b.Month - a.Month)
            Case "year", "yy", "yyyy" : Return CLng(b.Year - a.Year)
            Case "hour", "hh" : Return CLng((b.Date.AddHours(b.Hour) - a.Date.AddHours(a.Hour)).TotalHours)
            Case "minute", "mi", "n" : Return CLng((b.Date.AddHours(b.Hour).AddMinutes(b.Minute) - a.Date.AddHours(a.Hour).AddMinutes(a.Minute)).TotalMinutes)
            ' Any other unit, such as week, quarter or millisecond, which SQL Server counts in its
            ' own unit, lands here and gives whole elapsed seconds rounded down, not second
            ' boundaries crossed as SQL Server counts them.
            Case Else : Return CLng(Math.Floor((b - a).TotalSeconds))
        End Select
    End Function
End Class

<SqliteFunction(Name:="tsql_converter", Arguments:=2, FuncType:=FunctionType.Scalar)>
Public Class FuncaoConverter
    Inherits SqliteFunction
    Public Overrides Function Invoke(ByVal args As Object()) As Object
        Return Converter(CStr(args(0)), args(1))
    End Function
End Class

''' <summary>
''' One database: a SQLite file used by one request at a time.
''' </summary>
Public Class Banco

    Private ReadOnly conexao As SqliteConnection

    Public Sub New(ByVal arquivo As String)
        conexao = New SqliteConnection("Data Source=" & arquivo & ";Version=3")
        conexao.Open()
    End Sub

    ''' <summary>
    ''' Runs every statement of the T-SQL text; returns Nothing, or the message of the error that
    ''' stopped it.
    ''' </summary>
    Public Function Executar(ByVal sql As String, ByVal parametros As Dictionary(Of String, Object), ByVal resultados As List(Of Resultado)) As String
        SyncLock Me
            Try
                For Each instrucao As String In TSql.Traduzir(sql)
                    Using comando As New SqliteCommand(instrucao, conexao)
                        For Each nome As Match In Regex.Matches(TSql.SemTextos(instrucao), "@\w+")
                            If parametros.ContainsKey(nome.Value) AndAlso Not comando.Parameters.Contains(nome.Value) Then
                                comando.Parameters.Add(New SqliteParameter(nome.Value, parametros(nome.Value)))
                            End If
                        Next
                        resultados.Add(Ler(comando))
                    End Using
                Next
                Return Nothing
            Catch ex As Exception
                Return Regex.Replace(ex.Message, "^SQLite error\s+", "")
            End Try
        End SyncLock
    End Function

    Private Function Ler(ByVal comando As SqliteCommand) As Resultado
        Dim resultado As New Resultado
        Using leitor As SqliteDataReader = comando.ExecuteReader()
            If leitor.FieldCount = 0 Then
                leitor.Close()
                resultado.Contagem = CLng(New SqliteCommand("SELECT changes()", conexao).ExecuteScalar())
                Return resultado
            End If
            resultado.Colunas = New List(Of Coluna)
            While leitor.Read()
                Dim linha(leitor.FieldCount - 1) As Object
                For i As Integer = 0 To leitor.FieldCount - 1
                    Try
                        linha(i) = leitor.GetValue(i)
                    Catch ex As Exception
                        linha(i) = DBNull.Value
                    End Try
                Next
                resultado.Linhas.Add(linha)
            End While
            For i As Integer = 0 To leitor.FieldCount - 1
                resultado.Colunas.Add(TipoColuna(leitor.GetName(i), leitor.GetDataTypeName(i), resultado.Linhas, i))
            Next
            resultado.Contagem = resultado.Linhas.Count
        End Using
        Return resultado
    End Function

    ''' <summary>
    ''' The SQL Server type of a column: from its declared type, or, for an expression, from the
    ''' values it gave.
    ''' </summary>
    Private Shared Function TipoColuna(ByVal nome As String, ByVal declarado As String, ByVal linhas As List(Of Object()), ByVal i As Integer) As Coluna
        Dim coluna As New Coluna With {.Nome = nome, .Tipo = "nvarchar"}
        Dim tipo As String = If(declarado, "").ToUpperInvariant()
        Dim valores = linhas.Select(Function(l) l(i)).Where(Function(v) Not TypeOf v Is DBNull).ToList()
        If tipo.Contains("BIT") Then
            coluna.Tipo = "bit"
        ElseIf tipo.Contains("INT") OrElse (tipo = "" AndAlso valores.Count > 0 AndAlso valores.All(Function(v) TypeOf v Is Long OrElse TypeOf v Is Integer)) Then
            coluna.Tipo = If(valores.All(Function(v) CLng(v) >= Integer.MinValue AndAlso CLng(v) <= Integer.MaxValue) AndAlso Not tipo.Contains("BIGINT"), "int", "bigint")
        ElseIf tipo.Contains("DATE") OrElse tipo.Contains("TIME") Then
            coluna.Tipo = "datetime"
        ElseIf tipo.Contains("DEC") OrElse tipo.Contains("NUMERIC") OrElse tipo.Contains("MONEY") Then
            coluna.Tipo = "decimal"
            Dim escala As Match = Regex.Match(tipo, ",\s*(\d+)")
            coluna.Escala = CByte(If(escala.Success, escala.Groups(1).Value, "0"))
        ElseIf tipo.Contains("FLOAT") OrElse tipo.Contains("REAL") OrElse (tipo = "" AndAlso valores.Count > 0 AndAlso valores.All(Function(v) TypeOf v Is Double OrElse TypeOf v Is Long)) Then
            coluna.Tipo = "float"
        ElseIf Regex.IsMatch(tipo, "\((\d{5,})\)|TEXT") OrElse valores.Any(Function(v) Convert.ToString(v, CultureInfo.InvariantCulture).Length > 4000) Then
            coluna.Tipo = "nvarcharmax"
        End If
        For Each linha As Object() In linhas
            If TypeOf linha(i) Is DBNull Then Continue For
            Select Case coluna.Tipo
                Case "bit" : linha(i) = CLng(Converter("bit", linha(i))) <> 0
                Case "datetime" : linha(i) = LerData(linha(i))
                Case "nvarchar", "nvarcharmax" : linha(i) = Convert.ToString(linha(i), CultureInfo.InvariantCulture)
            End Select
            If coluna.Tipo = "datetime" AndAlso Not TypeOf linha(i) Is DateTime Then linha(i) = DBNull.Value
        Next
        Return coluna
    End Function

End Class
