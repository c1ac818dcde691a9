' Maps rows of the Empresas_Licencas_Modulos table to objects and reads and writes them through
' ADO.NET. Each method opens its own SqlConnection from ConexaoBD.StringConexao and runs one
' parameterized command. It converts each returned row through the shared GetDr mapper and closes
' the connection in Finally, after the return value is already computed. The read methods are
' Shared. INSERT, UPDATE and DELETE are instance methods that send this object's values and return
' the row the server reports back. No method throws to its caller: on failure each returns a blank
' instance or the list built so far.
Imports System.Data.SqlClient

Namespace MonitorLiberacaoDb
Public Class Empresas_Licencas_Modulos

    Public Property Codigo As Integer
    Public Property CodigoLicenca As Integer?
    Public Property CodigoModulo As Integer?

    ''' <summary>
    ''' Builds a fresh object from the row the reader is currently on, so callers must have called
    ''' Read first. If the reader is not on a row, reading the columns throws, and the caller's
    ''' Catch turns that into its fallback result. A NULL column gives DBNull, whose ToString is
    ''' empty, so it is stored as 0. A NULL CodigoLicenca therefore comes back as 0, never Nothing.
    ''' </summary>
    Private Shared Function GetDr(dr As SqlDataReader) As Empresas_Licencas_Modulos

        Dim tab As New Empresas_Licencas_Modulos

        ' The If expression yields Object, so each assignment converts the column value at run
        ' time to the property's type.
        tab.Codigo = If(String.IsNullOrEmpty(dr("Codigo").ToString), 0, dr("Codigo"))
        tab.CodigoLicenca = If(String.IsNullOrEmpty(dr("CodigoLicenca").ToString), 0, dr("CodigoLicenca"))
        tab.CodigoModulo = If(String.IsNullOrEmpty(dr("CodigoModulo").ToString), 0, dr("CodigoModulo"))
        Return tab

    End Function

    ''' <summary>
    ''' Returns the row whose Codigo equals codigoParam. When no row matches, the caller gets a new
    ''' instance with Codigo 0 and both nullable properties Nothing. That differs from a stored row
    ''' with NULLs, whose properties read as 0.
    ''' </summary>
    Public Shared Function [SELECT](codigoParam As Integer) As Empresas_Licencas_Modulos

        Dim retTab As New Empresas_Licencas_Modulos()
        Dim cnxFCT As New SqlConnection(ConexaoBD.StringConexao)
        Dim cmdFCT As New SqlCommand
        cmdFCT.Connection = cnxFCT
        cmdFCT.CommandText = "SELECT [Codigo], [CodigoLicenca], [CodigoModulo] FROM [Empresas_Licencas_Modulos] WHERE [Codigo] = @Codigo;"
        cmdFCT.Parameters.AddWithValue("@Codigo", codigoParam)

        Try
            cnxFCT.Open()
            Dim dr As SqlDataReader = cmdFCT.ExecuteReader()
            ' The Boolean from Read is ignored; a missing row is only detected when GetDr throws
            ' on the empty reader.
            dr.Read()
            retTab = GetDr(dr)
            Return retTab
        Catch ex As Exception

            Return retTab
        Finally
            cnxFCT.Close()
        End Try

    End Function


    ''' <summary>
    ''' Reads every row without an ORDER BY, so the list order is whatever the server returns.
    ''' </summary>
    Public Shared Function SELECTALL() As List(Of Empresas_Licencas_Modulos)

        Dim retListaTab As New List(Of Empresas_Licencas_Modulos)
        Dim tab As New Empresas_Licencas_Modulos()
        Dim cnxFCT As New SqlConnection(ConexaoBD.StringConexao)
        Dim cmdFCT As New SqlCommand
        cmdFCT.Connection = cnxFCT
        cmdFCT.CommandText = "Select [Codigo], [CodigoLicenca], [CodigoModulo] FROM [Empresas_Licencas_Modulos] ;"

        Try
            cnxFCT.Open()
            Dim dr As SqlDataReader = cmdFCT.ExecuteReader()
            ' If a row fails partway through, the Catch logs the error and returns the rows already
            ' added. The list can be partial rather than empty.
            Do While dr.Read()
                ' GetDr creates a new object for each row, so each list entry is independent even
                ' though tab is reused as the variable.
                tab = GetDr(dr)
                retListaTab.Add(tab)
            Loop
            Return retListaTab
        Catch ex As Exception
            Log.Salvar("SQL", "Erro: " & Newtonsoft.Json.JsonConvert.SerializeObject(ex, Newtonsoft.Json.Formatting.Indented), 1)
            Return retListaTab
        Finally
            cnxFCT.Close()
        End Try

    End Function


    ''' <summary>
    ''' Returns every module row for one license code, or an empty list if none match.
    ''' </summary>
    Public Shared Function SelectAllCodigoLicenca(CodigoLicenca As Integer) As List(Of Empresas_Licencas_Modulos)

        Dim retListaTab As New List(Of Empresas_Licencas_Modulos)
        Dim tab As New Empresas_Licencas_Modulos()
        Dim cnxFCT As New SqlConnection(ConexaoBD.StringConexao)
        Dim cmdFCT As New SqlCommand
        cmdFCT.Connection = cnxFCT
        cmdFCT.CommandText = "Select [Codigo], [CodigoLicenca], [CodigoModulo] FROM [Empresas_Licencas_Modulos] WHERE [CodigoLicenca] = @CodigoLicenca;"
        cmdFCT.Parameters.AddWithValue("@CodigoLicenca", CodigoLicenca)

        Try
            cnxFCT.Open()
            Dim dr As SqlDataReader = cmdFCT.ExecuteReader()
            Do While dr.Read()
                tab = GetDr(dr)
                retListaTab.Add(tab)
            Loop
            Return retListaTab
        Catch ex As Exception
            ' Writes three separate entries: the server and database name, then the SQL text, then
            ' the whole exception serialized as JSON. SELECTALL, INSERT and UPDATE log the exception
            ' alone; SELECT and DELETE return silently.
            Log.Salvar("SQL", "Erro: " & Newtonsoft.Json.JsonConvert.SerializeObject(New With {cnxFCT.DataSource, cnxFCT.Database}, Newtonsoft.Json.Formatting.Indented), 1)
            Log.Salvar("SQL", "Erro: " & Newtonsoft.Json.JsonConvert.SerializeObject(New With {cmdFCT.CommandText}, Newtonsoft.Json.Formatting.Indented), 1)
            Log.Salvar("SQL", "Erro: " & Newtonsoft.Json.JsonConvert.SerializeObject(ex, Newtonsoft.Json.Formatting.Indented), 1)
            Return retListaTab
        Finally
            cnxFCT.Close()
        End Try

    End Function

    ''' <summary>
    ''' Inserts a row keyed by codigoParam, taking the license and module from this object. The
    ''' OUTPUT clause returns the stored values in the same round trip, and GetDr reads them. This
    ''' object is not changed; the caller gets a separate instance. After a failure, that instance
    ''' has Codigo 0.
    ''' </summary>
    Public Function INSERT(codigoParam As Integer) As Empresas_Licencas_Modulos

        Dim retTab As New Empresas_Licencas_Modulos()
        Dim cnxFCT As New SqlConnection(ConexaoBD.StringConexao)
        Dim cmdFCT As New SqlCommand
        cmdFCT.Connection = cnxFCT

        cmdFCT.CommandText = "INSERT INTO [Empresas_Licencas_Modulos] ([Codigo], [CodigoLicenca], [CodigoModulo]) OUTPUT Inserted.[Codigo], Inserted.[CodigoLicenca], Inserted.[CodigoModulo]  VALUES (@Codigo, @CodigoLicenca, @CodigoModulo);"
        cmdFCT.Parameters.AddWithValue("@Codigo", codigoParam)
        ' Nothing is sent as 0. Example: CodigoLicenca Nothing and CodigoModulo 3 with INSERT(10)
        ' store and return (10, 0, 3).
        cmdFCT.Parameters.AddWithValue("@CodigoLicenca", If(CodigoLicenca, 0))
        cmdFCT.Parameters.AddWithValue("@CodigoModulo", If(CodigoModulo, 0))

        Try
            cnxFCT.Open()
            Dim dr As SqlDataReader = cmdFCT.ExecuteReader()
            dr.Read()
            retTab = GetDr(dr)
            Return retTab
        Catch ex As Exception
            Log.Salvar("SQL", "Erro: " & Newtonsoft.Json.JsonConvert.SerializeObject(ex, Newtonsoft.Json.Formatting.Indented), 1)
            Return retTab
        Finally
            cnxFCT.Close()
        End Try

    End Function

    ''' <summary>
    ''' Sends the UPDATE and a follow-up SELECT as one batch. Passing codigoParam equal to Codigo
    ''' keeps the key unchanged. If no row has the current Codigo, nothing is updated, but the
    ''' SELECT still returns any row that already has codigoParam.
    ''' </summary>
    Public Function UPDATE(codigoParam As Integer) As Empresas_Licencas_Modulos

        Dim retTab As New Empresas_Licencas_Modulos()
        Dim cnxFCT As New SqlConnection(ConexaoBD.StringConexao)
        Dim cmdFCT As New SqlCommand
        cmdFCT.Connection = cnxFCT

        ' @Codigo, this object's current Codigo, picks the row, and @NovoCodigo is written as its
        ' key, under which the SELECT reads it back. Example: Codigo 5 with codigoParam 9 turns row
        ' 5 into row 9.
        cmdFCT.CommandText = "UPDATE [Empresas_Licencas_Modulos] SET [Codigo] = @NovoCodigo, [CodigoLicenca] = @CodigoLicenca, [CodigoModulo] = @CodigoModulo WHERE [Codigo] =  @Codigo; Select * From [Empresas_Licencas_Modulos] WHERE [Codigo] =  @NovoCodigo;"
        cmdFCT.Parameters.AddWithValue("@NovoCodigo", codigoParam)
        cmdFCT.Parameters.AddWithValue("@CodigoLicenca", If(CodigoLicenca, 0))
        cmdFCT.Parameters.AddWithValue("@CodigoModulo", If(CodigoModulo, 0))
        cmdFCT.Parameters.AddWithValue("@Codigo", Codigo)

        Try
            cnxFCT.Open()
            ' The UPDATE produces no result set, so the reader's first Read lands on the row from
            ' the SELECT.
            Dim dr As SqlDataReader = cmdFCT.ExecuteReader()
            dr.Read()
            retTab = GetDr(dr)
            Return retTab
        Catch ex As Exception
            Log.Salvar("SQL", "Erro: " & Newtonsoft.Json.JsonConvert.SerializeObject(ex, Newtonsoft.Json.Formatting.Indented), 1)
            Return retTab
        Finally
            cnxFCT.Close()
        End Try

    End Function


    Public Function DELETE(codigoParam As Integer) As Empresas_Licencas_Modulos

        Dim retTab As New Empresas_Licencas_Modulos()
        Dim cnxFCT As New SqlConnection(ConexaoBD.StringConexao)
        Dim cmdFCT As New SqlCommand
        cmdFCT.Connection = cnxFCT
        ' The row removed is picked by this object's Codigo property, and OUTPUT returns it.
        cmdFCT.CommandText = "DELETE FROM [Empresas_Licencas_Modulos] OUTPUT Deleted.[Codigo], Deleted.[CodigoLicenca], Deleted.[CodigoModulo] WHERE [Codigo] =  @Codigo;"
        cmdFCT.Parameters.AddWithValue("@Codigo", Codigo)

        Try
            cnxFCT.Open()
            Dim dr As SqlDataReader = cmdFCT.ExecuteReader()
            ' If no row had this Codigo, nothing is deleted, Read finds no row, and the result is
            ' a blank instance with Codigo 0.
            dr.Read()
            retTab = GetDr(dr)
            Return retTab
        Catch ex As Exception
            Return retTab
        Finally
            cnxFCT.Close()
        End Try

    End Function

End Class
End Namespace
