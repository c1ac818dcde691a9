' Part of the SQL Server stand-in (see Programa.vb): turns the T-SQL that WSMonitor sends into
' statements that SQLite runs with the same meaning.

Module TSql

    ''' <summary>
    ''' Splits the text into tokens: strings, [names], words, numbers, blanks, comments and single
    ''' characters.
    ''' </summary>
    Private Function Tokens(ByVal sql As String) As List(Of String)
        Dim lista As New List(Of String)
        Dim padrao As New Regex("'([^']|'')*'|\[[^\]]*\]|""[^""]*""|[\w@#$]+|\s+|--[^\n]*|/\*.*?\*/|.", RegexOptions.Singleline)
        For Each parte As Match In padrao.Matches(sql)
            lista.Add(parte.Value)
        Next
        Return lista
    End Function

    Private Function Significativo(ByVal token As String) As Boolean
        Return token.Trim() <> "" AndAlso Not token.StartsWith("--") AndAlso Not token.StartsWith("/*")
    End Function

    ''' <summary>
    ''' The word or [name] a token holds, upper case, for comparisons.
    ''' </summary>
    Private Function Palavra(ByVal token As String) As String
        Return token.Trim("["c, "]"c).ToUpperInvariant()
    End Function

    Private Function Seguinte(ByVal lista As List(Of String), ByVal i As Integer) As Integer
        i += 1
        While i < lista.Count AndAlso Not Significativo(lista(i))
            i += 1
        End While
        Return i
    End Function

    Private Function Em(ByVal lista As List(Of String), ByVal i As Integer) As String
        Return If(i < lista.Count, Palavra(lista(i)), "")
    End Function

    ''' <summary>
    ''' The text with its string literals emptied, to look for parameter names.
    ''' </summary>
    Public Function SemTextos(ByVal sql As String) As String
        Return String.Concat(Tokens(sql).Select(Function(t) If(t.StartsWith("'"), "''", t)))
    End Function

    ''' <summary>
    ''' The statements of a T-SQL text, each as SQLite runs it.
    ''' </summary>
    Public Function Traduzir(ByVal sql As String) As List(Of String)
        Dim instrucoes As New List(Of String)
        Dim atual As New List(Of String)
        For Each token As String In Tokens(sql).Concat({";"})
            If token <> ";" Then
                atual.Add(token)
            ElseIf atual.Any(AddressOf Significativo) Then
                instrucoes.AddRange(TraduzirInstrucao(atual))
                atual = New List(Of String)
            End If
        Next
        Return instrucoes
    End Function

    Private Function TraduzirInstrucao(ByVal t As List(Of String)) As List(Of String)
        Dim i As Integer = 0
        While i < t.Count
            Dim j As Integer = Seguinte(t, i)
            Dim palavraAtual As String = Palavra(t(i))
            ' The database and dbo names are dropped, so a table named in another database is
            ' looked up in the database this session opened.
            If Significativo(t(i)) AndAlso Em(t, j) = "." AndAlso Em(t, Seguinte(t, j)) = "DBO" AndAlso Em(t, Seguinte(t, Seguinte(t, j))) = "." Then
                ' [database].[dbo].[table] and [dbo].[table] name the table alone.
                t.RemoveRange(i, Seguinte(t, Seguinte(t, Seguinte(t, j))) - i)
                Continue While
            ElseIf palavraAtual = "DBO" AndAlso Em(t, j) = "." AndAlso (i = 0 OrElse t(i - 1) <> ".") Then
                t.RemoveRange(i, Seguinte(t, j) - i)
                Continue While
            End If
            Select Case palavraAtual
                Case "ISNULL" : t(i) = "IFNULL"
                Case "GETDATE" : t(i) = "tsql_getdate"
                Case "DATEDIFF"
                    ' DATEDIFF(Day, a, b): the unit becomes a text argument.
                    t(i) = "tsql_datediff"
                    Dim unidade As Integer = Seguinte(t, j)
                    t(unidade) = "'" & Palavra(t(unidade)) & "'"
                Case "TRUNCATE"
                    ' In SQLite, DELETE FROM does not reset an AUTOINCREMENT counter, whereas
                    ' TRUNCATE TABLE in SQL Server restarts the identity seed.
                    If Em(t, j) = "TABLE" Then t(i) = "DELETE" : t(j) = "FROM"
                Case "TOP"
                    TirarTop(t, i, j)
                    Continue While
                Case "OUTPUT"
                    TirarOutput(t, i)
                    Continue While
            End Select
            i += 1
        End While
        Dim primeira As Integer = Seguinte(t, -1)
        If Em(t, primeira) = "CREATE" AndAlso Em(t, Seguinte(t, primeira)) = "TABLE" Then Return CriarTabela(t)
        Return New List(Of String) From {String.Concat(t)}
    End Function

    ''' <summary>
    ''' SELECT TOP n, TOP (n): the limit moves to the end of that SELECT, inside its parentheses.
    ''' </summary>
    Private Sub TirarTop(ByVal t As List(Of String), ByVal i As Integer, ByVal j As Integer)
        Dim limite As String, fim As Integer
        If t(j) = "(" Then
            limite = t(Seguinte(t, j))
            fim = Seguinte(t, Seguinte(t, Seguinte(t, j)))
        Else
            limite = t(j)
            fim = Seguinte(t, j)
        End If
        t.RemoveRange(i, fim - i)
        Dim nivel As Integer = 0, k As Integer = i
        While k < t.Count
            If t(k) = "(" Then nivel += 1
            If t(k) = ")" Then
                If nivel = 0 Then Exit While
                nivel -= 1
            End If
            k += 1
        End While
        t.Insert(k, " LIMIT " & limite & " ")
    End Sub

    ''' <summary>
    ''' OUTPUT Inserted.a, Inserted.b becomes RETURNING a, b at the end of the statement.
    ''' </summary>
    Private Sub TirarOutput(ByVal t As List(Of String), ByVal i As Integer)
        Dim fim As Integer = i + 1
        Dim colunas As New List(Of String)
        While fim < t.Count AndAlso Not {"VALUES", "SELECT", "WHERE", "FROM", "DEFAULT"}.Contains(Palavra(t(fim)))
            If {"INSERTED", "DELETED"}.Contains(Palavra(t(fim))) AndAlso Em(t, Seguinte(t, fim)) = "." Then
                fim = Seguinte(t, Seguinte(t, fim))
                Continue While
            End If
            colunas.Add(t(fim))
            fim += 1
        End While
        t.RemoveRange(i, fim - i)
        t.Add(" RETURNING " & String.Concat(colunas))
    End Sub

    ''' <summary>
    ''' CREATE TABLE in SQL Server's DDL: IDENTITY, (MAX) and case-insensitive text become SQLite's,
    ''' and triggers make the bit, int and datetime columns hold what SQL Server would store.
    ''' </summary>
    Private Function CriarTabela(ByVal t As List(Of String)) As List(Of String)
        Dim abre As Integer = t.IndexOf("(")
        Dim nome As Integer = t.FindIndex(Function(p) Palavra(p) = "TABLE") + 1
        Dim tabela As String = String.Concat(t.Skip(nome).Take(abre - nome)).Trim()
        Dim itens As New List(Of List(Of String)) From {New List(Of String)}
        Dim nivel As Integer = 0, fecha As Integer = abre + 1
        While fecha < t.Count
            If t(fecha) = "(" Then nivel += 1
            If t(fecha) = ")" Then
                If nivel = 0 Then Exit While
                nivel -= 1
            End If
            If t(fecha) = "," AndAlso nivel = 0 Then
                itens.Add(New List(Of String))
            ElseIf Significativo(t(fecha)) AndAlso Not {"CLUSTERED", "NONCLUSTERED"}.Contains(Palavra(t(fecha))) Then
                itens.Last().Add(t(fecha))
            End If
            fecha += 1
        End While

        Dim convertidas As New List(Of String)
        Dim definicoes As New List(Of String)
        For Each item As List(Of String) In itens
            If item.Count > 1 AndAlso Not {"CONSTRAINT", "PRIMARY", "UNIQUE", "FOREIGN", "CHECK"}.Contains(Palavra(item(0))) Then
                Dim tipo As String = Palavra(item(1))
                Dim identidade As Integer = item.FindIndex(Function(p) Palavra(p) = "IDENTITY")
                If identidade > 0 Then
                    item.RemoveRange(identidade, If(item.Count > identidade + 1 AndAlso item(identidade + 1) = "(", item.IndexOf(")", identidade) - identidade + 1, 1))
                    Dim chave As Integer = item.FindIndex(Function(p) Palavra(p) = "PRIMARY")
                    If chave > 0 Then item.RemoveRange(chave, 2)
                    item(1) = "INTEGER PRIMARY KEY AUTOINCREMENT"
                ElseIf tipo.Contains("CHAR") OrElse tipo.Contains("TEXT") Then
                    Dim depois As Integer = If(item.Count > 2 AndAlso item(2) = "(", item.IndexOf(")", 2) + 1, 2)
                    item.Insert(depois, "COLLATE NOCASE")
                ElseIf tipo = "BIT" Then
                    convertidas.Add(item(0) & " = tsql_converter('bit', NEW." & item(0) & ")")
                ElseIf tipo.Contains("INT") Then
                    convertidas.Add(item(0) & " = tsql_converter('int', NEW." & item(0) & ")")
                ElseIf tipo.Contains("DATE") Then
                    convertidas.Add(item(0) & " = tsql_converter('datetime', NEW." & item(0) & ")")
                End If
                For k As Integer = 0 To item.Count - 1
                    ' (MAX) becomes a large fixed length, which SQLite ignores anyway, since it
                    ' does not enforce declared lengths.
                    If Palavra(item(k)) = "MAX" Then item(k) = "1000000000"
                Next
            End If
            definicoes.Add(String.Join(" ", item))
        Next

        Dim instrucoes As New List(Of String) From {"CREATE TABLE " & tabela & " (" & String.Join(", ", definicoes) & ")"}
        If convertidas.Count > 0 Then
            Dim corpo As String = " ON " & tabela & " BEGIN UPDATE " & tabela & " SET " & String.Join(", ", convertidas) & " WHERE rowid = NEW.rowid; END"
            instrucoes.Add("CREATE TRIGGER [" & Palavra(tabela) & "_inserir] AFTER INSERT" & corpo)
            instrucoes.Add("CREATE TRIGGER [" & Palavra(tabela) & "_atualizar] AFTER UPDATE" & corpo)
        End If
        Return instrucoes
    End Function

End Module
