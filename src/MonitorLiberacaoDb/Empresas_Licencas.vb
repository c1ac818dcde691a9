' Maps rows of the Empresas_Licencas table to objects and writes them back. Each Select method
' opens its own SqlConnection from ConexaoBD.StringConexao, runs a parameterized SELECT over the
' same sixteen columns, turns rows into objects through GetDr (SelectAll repeats that mapping
' inline), and closes the connection in Finally. Single-row lookups return one object and list
' lookups return a List. On any exception a method returns whatever it had built so far instead of
' throwing, and some of them first log the connection target and the exception as JSON through
' Log.Salvar. Update saves the instance by Codigo and re-reads the stored row in the same batch.
Imports System.Data.SqlClient
Imports Newtonsoft.Json

Namespace MonitorLiberacaoDb

    ''' <summary>
    ''' Each instance holds one row; the Shared methods build instances from queries, and Update is
    ''' the only member that writes to the table.
    ''' </summary>
    Public Class Empresas_Licencas

        ''' <summary>
        ''' Key used by Update's WHERE clause; a value of 0 also marks the blank object that
        ''' single-row lookups return when no row was read.
        ''' </summary>
        Public Property Codigo As Integer
        Public Property CodigoEmpresaLicencaPai As Integer
        Public Property CNPJ As String
        ''' <summary>
        ''' Declared nullable, but reading maps a NULL Loja to 0, so only objects built in code
        ''' carry Nothing here.
        ''' </summary>
        Public Property Loja As Integer?
        Public Property Cod_Servico As String
        Public Property Descricao As String
        ''' <summary>
        ''' Read from the table but never written: Update's SET list leaves out Valor and
        ''' ValorRevenda.
        ''' </summary>
        Public Property Valor As Decimal?
        Public Property ValorRevenda As Decimal?
        Public Property Inativa As Boolean?
        Public Property PC As Integer?
        Public Property Serial As String
        Public Property Observacao As String
        Public Property Temporaria As Boolean?
        Public Property Validade As Date?
        Public Property DataHoraAutenticao As Date?
        Public Property IdTeamViewer As String

        ''' <summary>
        ''' The reader must already be positioned on a row by a successful Read; reading a column
        ''' with no current row throws, which the callers rely on to fall into their Catch. A NULL
        ''' column gives DBNull, whose ToString is "", so the test catches NULL (and empty strings).
        ''' Integers then become 0, strings "", booleans False, while decimals and dates stay
        ''' Nothing. Example: NULL Loja gives 0, NULL Validade gives Nothing.
        ''' </summary>
        Private Shared Function GetDr(ByVal dr As SqlDataReader) As Empresas_Licencas
            Dim licenca As New Empresas_Licencas
            licenca.Codigo = If(Not String.IsNullOrEmpty(dr("Codigo").ToString), dr("Codigo"), 0)
            licenca.CodigoEmpresaLicencaPai = If(Not String.IsNullOrEmpty(dr("CodigoEmpresaLicencaPai").ToString), dr("CodigoEmpresaLicencaPai"), 0)
            licenca.CNPJ = If(Not String.IsNullOrEmpty(dr("CNPJ").ToString), dr("CNPJ"), "")
            licenca.Loja = If(Not String.IsNullOrEmpty(dr("Loja").ToString), dr("Loja"), 0)
            licenca.Cod_Servico = If(Not String.IsNullOrEmpty(dr("Cod_Servico").ToString), dr("Cod_Servico"), "")
            licenca.Descricao = If(Not String.IsNullOrEmpty(dr("Descricao").ToString), dr("Descricao"), "")
            ' The If yields Object here, so Nothing converts to an empty Decimal? rather than 0,
            ' unlike the integer columns above.
            licenca.Valor = If(Not String.IsNullOrEmpty(dr("Valor").ToString), dr("Valor"), Nothing)
            licenca.ValorRevenda = If(Not String.IsNullOrEmpty(dr("ValorRevenda").ToString), dr("ValorRevenda"), Nothing)
            licenca.Inativa = If(Not String.IsNullOrEmpty(dr("Inativa").ToString), dr("Inativa"), False)
            licenca.PC = If(Not String.IsNullOrEmpty(dr("PC").ToString), dr("PC"), 0)
            licenca.Serial = If(Not String.IsNullOrEmpty(dr("Serial").ToString), dr("Serial"), "")
            licenca.Observacao = If(Not String.IsNullOrEmpty(dr("Observacao").ToString), dr("Observacao"), "")
            licenca.Temporaria = If(Not String.IsNullOrEmpty(dr("Temporaria").ToString), dr("Temporaria"), False)
            licenca.Validade = If(Not String.IsNullOrEmpty(dr("Validade").ToString), dr("Validade"), Nothing)
            licenca.DataHoraAutenticao = If(Not String.IsNullOrEmpty(dr("DataHoraAutenticao").ToString), dr("DataHoraAutenticao"), Nothing)
            licenca.IdTeamViewer = If(Not String.IsNullOrEmpty(dr("IdTeamViewer").ToString), dr("IdTeamViewer"), "")
            Return licenca
        End Function

        ''' <summary>
        ''' Returns the first matching row only. With no match Read returns False, GetDr throws, and
        ''' the Catch returns the freshly created object, whose Codigo is 0 and whose strings are
        ''' Nothing rather than "".
        ''' </summary>
        Public Overloads Shared Function SelectCodigo(ByVal Codigo As Integer) As Empresas_Licencas
            Dim item As New Empresas_Licencas
            Dim cn As New SqlConnection(ConexaoBD.StringConexao)
            Dim cmd As New SqlCommand
            cmd.Connection = cn
            cmd.CommandText = "SELECT [Codigo], [CodigoEmpresaLicencaPai], [CNPJ], [Loja], [Cod_Servico], [Descricao], [Valor], [ValorRevenda], [Inativa], [PC], [Serial], [Observacao], [Temporaria], [Validade], [DataHoraAutenticao], [IdTeamViewer] " & _
                "FROM [Empresas_Licencas] " & _
                "WHERE Codigo = @Codigo;"
            ' The Integer is sent as is, so there is no Nothing case for this key.
            cmd.Parameters.AddWithValue("@Codigo", Codigo)
            Try
                cn.Open()
                Dim dr As SqlDataReader = cmd.ExecuteReader
                ' The result of Read is ignored; the not-found case is handled by the exception
                ' GetDr raises.
                dr.Read()
                item = GetDr(dr)
                Return item
            Catch ex As Exception
                ' Logs the server and database the failed call pointed at, then the full exception
                ' on the next line, both under the "SQL" category.
                Log.Salvar("SQL", "Erro: " & JsonConvert.SerializeObject(New With {cn.DataSource, cn.Database}, Formatting.Indented), 1)
                Log.Salvar("SQL", "Erro: " & JsonConvert.SerializeObject(ex, Formatting.Indented), 1)
                Return item
            Finally
                ' Runs after the Return value is computed, so the connection closes on success, on
                ' not-found and on error alike.
                cn.Close()
            End Try
        End Function

        ''' <summary>
        ''' Loja and PC come in as strings and are sent as string parameters, leaving any conversion
        ''' to the server. Only the first of several matches is returned; not-found and errors give
        ''' the blank object after logging.
        ''' </summary>
        Public Overloads Shared Function SelectCNPJLojaPC(ByVal CNPJ As String, ByVal Loja As String, ByVal PC As String) As Empresas_Licencas
            Dim item As New Empresas_Licencas
            Dim cn As New SqlConnection(ConexaoBD.StringConexao)
            Dim cmd As New SqlCommand
            cmd.Connection = cn
            cmd.CommandText = "SELECT [Codigo], [CodigoEmpresaLicencaPai], [CNPJ], [Loja], [Cod_Servico], [Descricao], [Valor], [ValorRevenda], [Inativa], [PC], [Serial], [Observacao], [Temporaria], [Validade], [DataHoraAutenticao], [IdTeamViewer] " & _
                "FROM [Empresas_Licencas] " & _
                "WHERE CNPJ = @CNPJ AND Loja = @Loja AND PC = @PC;"
            ' A Nothing argument becomes an empty string, so it matches rows holding '' and never
            ' rows holding NULL, since = does not match NULL.
            cmd.Parameters.AddWithValue("@CNPJ", If(CNPJ, ""))
            cmd.Parameters.AddWithValue("@Loja", If(Loja, ""))
            cmd.Parameters.AddWithValue("@PC", If(PC, ""))
            Try
                cn.Open()
                Dim dr As SqlDataReader = cmd.ExecuteReader
                dr.Read()
                item = GetDr(dr)
                Return item
            Catch ex As Exception
                Log.Salvar("SQL", "Erro: " & JsonConvert.SerializeObject(New With {cn.DataSource, cn.Database}, Formatting.Indented), 1)
                Log.Salvar("SQL", "Erro: " & JsonConvert.SerializeObject(ex, Formatting.Indented), 1)
                Return item
            Finally
                cn.Close()
            End Try
        End Function

        ''' <summary>
        ''' Same lookup as SelectCNPJLojaPC with Serial in place of PC; it returns only the first
        ''' match and logs on failure.
        ''' </summary>
        Public Overloads Shared Function SelectCNPJLojaSerial(ByVal CNPJ As String, ByVal Loja As String, ByVal Serial As String) As Empresas_Licencas
            Dim item As New Empresas_Licencas
            Dim cn As New SqlConnection(ConexaoBD.StringConexao)
            Dim cmd As New SqlCommand
            cmd.Connection = cn
            cmd.CommandText = "SELECT [Codigo], [CodigoEmpresaLicencaPai], [CNPJ], [Loja], [Cod_Servico], [Descricao], [Valor], [ValorRevenda], [Inativa], [PC], [Serial], [Observacao], [Temporaria], [Validade], [DataHoraAutenticao], [IdTeamViewer] " & _
                "FROM [Empresas_Licencas] " & _
                "WHERE CNPJ = @CNPJ AND Loja = @Loja AND Serial = @Serial;"
            cmd.Parameters.AddWithValue("@CNPJ", If(CNPJ, ""))
            cmd.Parameters.AddWithValue("@Loja", If(Loja, ""))
            cmd.Parameters.AddWithValue("@Serial", If(Serial, ""))
            Try
                cn.Open()
                Dim dr As SqlDataReader = cmd.ExecuteReader
                dr.Read()
                item = GetDr(dr)
                Return item
            Catch ex As Exception
                Log.Salvar("SQL", "Erro: " & JsonConvert.SerializeObject(New With {cn.DataSource, cn.Database}, Formatting.Indented), 1)
                Log.Salvar("SQL", "Erro: " & JsonConvert.SerializeObject(ex, Formatting.Indented), 1)
                Return item
            Finally
                cn.Close()
            End Try
        End Function

        ''' <summary>
        ''' Unlike the lookups above, failures here are not logged; a missing serial and a database
        ''' error both return the same blank object.
        ''' </summary>
        Public Overloads Shared Function SelectSerial(ByVal Serial As String) As Empresas_Licencas
            Dim item As New Empresas_Licencas
            Dim cn As New SqlConnection(ConexaoBD.StringConexao)
            Dim cmd As New SqlCommand
            cmd.Connection = cn
            cmd.CommandText = "SELECT [Codigo], [CodigoEmpresaLicencaPai], [CNPJ], [Loja], [Cod_Servico], [Descricao], [Valor], [ValorRevenda], [Inativa], [PC], [Serial], [Observacao], [Temporaria], [Validade], [DataHoraAutenticao], [IdTeamViewer] " & _
                "FROM [Empresas_Licencas] " & _
                "WHERE Serial = @Serial;"
            cmd.Parameters.AddWithValue("@Serial", If(Serial, ""))
            Try
                cn.Open()
                Dim dr As SqlDataReader = cmd.ExecuteReader
                dr.Read()
                item = GetDr(dr)
                Return item
            Catch ex As Exception
                Return item
            Finally
                cn.Close()
            End Try
        End Function

        ''' <summary>
        ''' Reads every row with no filter and copies GetDr's mapping inline, so a column change
        ''' must be made both here and in GetDr.
        ''' </summary>
        Public Shared Function SelectAll() As List(Of Empresas_Licencas)
            Dim lista As New List(Of Empresas_Licencas)
            Dim item As New Empresas_Licencas
            Dim cn As New SqlConnection(ConexaoBD.StringConexao)
            Dim cmd As New SqlCommand
            cmd.Connection = cn
            cmd.CommandText = "SELECT [Codigo], [CodigoEmpresaLicencaPai], [CNPJ], [Loja], [Cod_Servico], [Descricao], [Valor], [ValorRevenda], [Inativa], [PC], [Serial], [Observacao], [Temporaria], [Validade], [DataHoraAutenticao], [IdTeamViewer] " & _
                 "FROM [Empresas_Licencas] ;"
            Try
                cn.Open()
                Dim dr As SqlDataReader = cmd.ExecuteReader
                While (dr.Read())
                    ' A new object per row is required; reusing one instance would fill the list
                    ' with the same reference, all showing the last row.
                    item = New Empresas_Licencas
                    item.Codigo = If(Not String.IsNullOrEmpty(dr("Codigo").ToString), dr("Codigo"), 0)
                    item.CodigoEmpresaLicencaPai = If(Not String.IsNullOrEmpty(dr("CodigoEmpresaLicencaPai").ToString), dr("CodigoEmpresaLicencaPai"), 0)
                    item.CNPJ = If(Not String.IsNullOrEmpty(dr("CNPJ").ToString), dr("CNPJ"), "")
                    item.Loja = If(Not String.IsNullOrEmpty(dr("Loja").ToString), dr("Loja"), 0)
                    item.Cod_Servico = If(Not String.IsNullOrEmpty(dr("Cod_Servico").ToString), dr("Cod_Servico"), "")
                    item.Descricao = If(Not String.IsNullOrEmpty(dr("Descricao").ToString), dr("Descricao"), "")
                    item.Valor = If(Not String.IsNullOrEmpty(dr("Valor").ToString), dr("Valor"), Nothing)
                    item.ValorRevenda = If(Not String.IsNullOrEmpty(dr("ValorRevenda").ToString), dr("ValorRevenda"), Nothing)
                    item.Inativa = If(Not String.IsNullOrEmpty(dr("Inativa").ToString), dr("Inativa"), False)
                    item.PC = If(Not String.IsNullOrEmpty(dr("PC").ToString), dr("PC"), 0)
                    item.Serial = If(Not String.IsNullOrEmpty(dr("Serial").ToString), dr("Serial"), "")
                    item.Observacao = If(Not String.IsNullOrEmpty(dr("Observacao").ToString), dr("Observacao"), "")
                    item.Temporaria = If(Not String.IsNullOrEmpty(dr("Temporaria").ToString), dr("Temporaria"), False)
                    item.Validade = If(Not String.IsNullOrEmpty(dr("Validade").ToString), dr("Validade"), Nothing)
                    item.DataHoraAutenticao = If(Not String.IsNullOrEmpty(dr("DataHoraAutenticao").ToString), dr("DataHoraAutenticao"), Nothing)
                    item.IdTeamViewer = If(Not String.IsNullOrEmpty(dr("IdTeamViewer").ToString), dr("IdTeamViewer"), "")
                    lista.Add(item)
                End While
                Return lista
            Catch ex As Exception
                ' If reading fails partway, the rows already added are returned with no log, so a
                ' short list does not by itself mean the table is short.
                Return lista
            Finally
                cn.Close()
            End Try
        End Function

        ''' <summary>
        ''' An empty result gives an empty list without any exception, because GetDr is only called
        ''' after Read returns True.
        ''' </summary>
        Public Overloads Shared Function SelectAllCNPJ(ByVal CNPJ As String) As List(Of Empresas_Licencas)
            Dim lista As New List(Of Empresas_Licencas)
            Dim item As New Empresas_Licencas
            Dim cn As New SqlConnection(ConexaoBD.StringConexao)
            Dim cmd As New SqlCommand
            cmd.Connection = cn
            cmd.CommandText = "SELECT [Codigo], [CodigoEmpresaLicencaPai], [CNPJ], [Loja], [Cod_Servico], [Descricao], [Valor], [ValorRevenda], [Inativa], [PC], [Serial], [Observacao], [Temporaria], [Validade], [DataHoraAutenticao], [IdTeamViewer] " & _
                "FROM [Empresas_Licencas] " & _
                "WHERE CNPJ = @CNPJ;"
            cmd.Parameters.AddWithValue("@CNPJ", If(CNPJ, ""))
            Try
                cn.Open()
                Dim dr As SqlDataReader = cmd.ExecuteReader
                While (dr.Read())
                    item = GetDr(dr)
                    lista.Add(item)
                End While
                Return lista
            Catch ex As Exception
                Log.Salvar("SQL", "Erro: " & JsonConvert.SerializeObject(New With {cn.DataSource, cn.Database}, Formatting.Indented), 1)
                Log.Salvar("SQL", "Erro: " & JsonConvert.SerializeObject(ex, Formatting.Indented), 1)
                ' As in SelectAll, a failure returns the rows read before it, but this method logs
                ' it first.
                Return lista
            Finally
                cn.Close()
            End Try
        End Function

        ''' <summary>
        ''' Rows whose CodigoEmpresaLicencaPai is NULL come back from the other queries as 0, yet
        ''' passing 0 here does not match them, because the comparison runs in SQL. Errors return a
        ''' partial list without logging.
        ''' </summary>
        Public Overloads Shared Function SelectAllCNPJCodigoEmpresaLicencaPai(ByVal CNPJ As String, ByVal CodigoEmpresaLicencaPai As Integer) As List(Of Empresas_Licencas)
            Dim lista As New List(Of Empresas_Licencas)
            Dim item As New Empresas_Licencas
            Dim cn As New SqlConnection(ConexaoBD.StringConexao)
            Dim cmd As New SqlCommand
            cmd.Connection = cn
            cmd.CommandText = "SELECT [Codigo], [CodigoEmpresaLicencaPai], [CNPJ], [Loja], [Cod_Servico], [Descricao], [Valor], [ValorRevenda], [Inativa], [PC], [Serial], [Observacao], [Temporaria], [Validade], [DataHoraAutenticao], [IdTeamViewer] " & _
                "FROM [Empresas_Licencas] " & _
                "WHERE CNPJ = @CNPJ AND [CodigoEmpresaLicencaPai] = @CodigoEmpresaLicencaPai;"
            cmd.Parameters.AddWithValue("@CNPJ", If(CNPJ, ""))
            cmd.Parameters.AddWithValue("@CodigoEmpresaLicencaPai", CodigoEmpresaLicencaPai)
            Try
                cn.Open()
                Dim dr As SqlDataReader = cmd.ExecuteReader
                While (dr.Read())
                    item = GetDr(dr)
                    lista.Add(item)
                End While
                Return lista
            Catch ex As Exception
                Return lista
            Finally
                cn.Close()
            End Try
        End Function

        ''' <summary>
        ''' Loja is an Integer here, unlike the string Loja in the single-row lookups, so it is sent
        ''' as a numeric parameter.
        ''' </summary>
        Public Overloads Shared Function SelectAllCNPJLoja(ByVal CNPJ As String, ByVal Loja As Integer) As List(Of Empresas_Licencas)
            Dim lista As New List(Of Empresas_Licencas)
            Dim item As New Empresas_Licencas
            Dim cn As New SqlConnection(ConexaoBD.StringConexao)
            Dim cmd As New SqlCommand
            cmd.Connection = cn
            cmd.CommandText = "SELECT [Codigo], [CodigoEmpresaLicencaPai], [CNPJ], [Loja], [Cod_Servico], [Descricao], [Valor], [ValorRevenda], [Inativa], [PC], [Serial], [Observacao], [Temporaria], [Validade], [DataHoraAutenticao], [IdTeamViewer] " & _
                "FROM [Empresas_Licencas] " & _
                "WHERE CNPJ = @CNPJ AND Loja = @Loja;"
            cmd.Parameters.AddWithValue("@CNPJ", If(CNPJ, ""))
            cmd.Parameters.AddWithValue("@Loja", Loja)
            Try
                cn.Open()
                Dim dr As SqlDataReader = cmd.ExecuteReader
                While (dr.Read())
                    item = GetDr(dr)
                    lista.Add(item)
                End While
                Return lista
            Catch ex As Exception
                Log.Salvar("SQL", "Erro: " & JsonConvert.SerializeObject(New With {cn.DataSource, cn.Database}, Formatting.Indented), 1)
                Log.Salvar("SQL", "Erro: " & JsonConvert.SerializeObject(ex, Formatting.Indented), 1)
                Return lista
            Finally
                cn.Close()
            End Try
        End Function

        ''' <summary>
        ''' Saves this instance to the row with the same Codigo, then returns a new object read back
        ''' from the table; the instance itself is not refreshed. If no row has that Codigo, nothing
        ''' is updated, the SELECT returns nothing, and the blank object is returned.
        ''' </summary>
        Public Function Update() As Empresas_Licencas
            Dim item As New Empresas_Licencas
            Dim cn As New SqlConnection(ConexaoBD.StringConexao)
            Dim cmd As New SqlCommand
            cmd.Connection = cn
            ' The batch's second statement makes the stored row the reader's first result set,
            ' since the UPDATE yields only a row count, so one round trip both writes and reloads.
            cmd.CommandText = "UPDATE [Empresas_Licencas] SET " & _
                    "[CNPJ] = @CNPJ " & _
                ",  [CodigoEmpresaLicencaPai] = @CodigoEmpresaLicencaPai" & _
                ", [Loja] = @Loja" & _
                ", [Cod_Servico] = @Cod_Servico" & _
                ", [Descricao] = @Descricao" & _
                ", [Inativa] = @Inativa" & _
                ", [PC] = @PC" & _
                ", [Serial] = @Serial" & _
                ", [Observacao] = @Observacao" & _
                ", [Temporaria] = @Temporaria" & _
                ", [Validade] = @Validade" & _
                ", [DataHoraAutenticao] = @DataHoraAutenticao" & _
                ", [IdTeamViewer] = @IdTeamViewer" & _
                " WHERE [Codigo] = @Codigo; " & _
                "SELECT * FROM [Empresas_Licencas] WHERE [Codigo] = @Codigo"
            ' Nothing strings are written as '' rather than NULL, so after a save such columns
            ' read back as "" either way.
            cmd.Parameters.AddWithValue("@CNPJ", If(CNPJ, ""))
            cmd.Parameters.AddWithValue("@CodigoEmpresaLicencaPai", CodigoEmpresaLicencaPai)
            ' CObj boxes an empty Integer? as Nothing, so If picks DBNull.Value and the column is
            ' set to NULL. Example: Loja = Nothing writes NULL, and the read-back then shows Loja
            ' = 0.
            cmd.Parameters.AddWithValue("@Loja", If(CObj(Loja), DBNull.Value))
            cmd.Parameters.AddWithValue("@Cod_Servico", If(Cod_Servico, ""))
            cmd.Parameters.AddWithValue("@Descricao", If(Descricao, ""))
            cmd.Parameters.AddWithValue("@Inativa", If(CObj(Inativa), DBNull.Value))
            cmd.Parameters.AddWithValue("@PC", If(CObj(PC), DBNull.Value))
            cmd.Parameters.AddWithValue("@Serial", If(Serial, ""))
            cmd.Parameters.AddWithValue("@Observacao", If(Observacao, ""))
            cmd.Parameters.AddWithValue("@Temporaria", If(CObj(Temporaria), DBNull.Value))
            cmd.Parameters.AddWithValue("@Validade", If(CObj(Validade), DBNull.Value))
            cmd.Parameters.AddWithValue("@DataHoraAutenticao", If(CObj(DataHoraAutenticao), DBNull.Value))
            cmd.Parameters.AddWithValue("@IdTeamViewer", If(IdTeamViewer, ""))
            ' Codigo only selects the row; it is never changed by this statement.
            cmd.Parameters.AddWithValue("@Codigo", Codigo)
            Try
                cn.Open()
                Dim dr As SqlDataReader = cmd.ExecuteReader
                ' SELECT * is read by column name in GetDr, so extra table columns are ignored,
                ' but every column GetDr reads must exist in the table.
                dr.Read()
                item = GetDr(dr)
                Return item
            Catch ex As Exception
                ' Errors are swallowed without logging and yield the blank object, so a returned
                ' Codigo of 0 is the only sign the save or reload failed.
                Return item
            Finally
                cn.Close()
            End Try
        End Function

    End Class
End Namespace
