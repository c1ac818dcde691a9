' Maps rows of the Links_Versoes table to instances of this class and back, opening a new
' SqlConnection from ConexaoBD.StringConexao for each call and closing it in a Finally block. The
' shared methods read rows: one by the full key of Codigo, Software and Versao, one by Software
' alone, and one returning every row. The instance methods Insert, Update and Delete write, taking
' the four FTP values from the instance itself. Update and Delete also use the instance's own
' Codigo, Software and Versao as the key of the row to change, so the object should come from a
' Select first. Every method catches any exception and returns a blank object, or the list built
' so far.
Imports System.Data.SqlClient

Namespace MonitorLiberacaoDb
Public Class Links_Versoes

    ''' <summary>
    ''' Codigo, Software and Versao together identify a row in the WHERE clauses below; LoginFTP,
    ''' SenhaFTP, ServidorFTP and Link are plain payload.
    ''' </summary>
    Public Property Codigo As Integer
    Public Property LoginFTP As String
    Public Property SenhaFTP As String
    Public Property ServidorFTP As String
    Public Property Link As String
    Public Property Software As String
    Public Property Versao As String

    ''' <summary>
    ''' Only the first row returned is read. If none matches, Read returns False and the first
    ''' column access throws, so the catch hands back a blank instance with Codigo 0 and empty
    ''' strings. A miss is recognisable only by those defaults.
    ''' </summary>
    Public Shared Function [Select](ByVal codigo As Integer, ByVal software As String, ByVal versao As String) As Links_Versoes

        Dim linkVersao As New Links_Versoes()
        Dim conn As New SqlConnection(ConexaoBD.StringConexao())
        Dim cmd As New SqlCommand()

        cmd.Connection = conn

        cmd.CommandText = "SELECT [Codigo], [LoginFTP], [SenhaFTP], [ServidorFTP], [Link], [Software], [Versao] FROM [Links_Versoes] WHERE [Codigo] = @codigo AND [Software] = @software AND [Versao] = @versao;"
        cmd.Parameters.AddWithValue("@codigo", codigo)
        ' A Nothing argument becomes an empty string, so it matches rows whose Software or Versao
        ' is '' and never rows where it is NULL, since SQL equality with NULL is never true.
        cmd.Parameters.AddWithValue("@software", If(software, ""))
        cmd.Parameters.AddWithValue("@versao", If(versao, ""))

        Try
            conn.Open()
            Dim dr As SqlDataReader

            dr = cmd.ExecuteReader()
            dr.Read()

            ' DBNull.ToString() yields an empty string, so a NULL column falls back to 0 or '';
            ' for example, a row with Link NULL gives Link = ''. A real empty string also stays
            ' ''.
            linkVersao.Codigo = If(Not String.IsNullOrEmpty(dr("Codigo").ToString()), CInt(dr("Codigo")), 0)
            linkVersao.LoginFTP = If(Not String.IsNullOrEmpty(dr("LoginFTP").ToString()), CStr(dr("LoginFTP")), "")
            linkVersao.SenhaFTP = If(Not String.IsNullOrEmpty(dr("SenhaFTP").ToString()), CStr(dr("SenhaFTP")), "")
            linkVersao.ServidorFTP = If(Not String.IsNullOrEmpty(dr("ServidorFTP").ToString()), CStr(dr("ServidorFTP")), "")
            linkVersao.Link = If(Not String.IsNullOrEmpty(dr("Link").ToString()), CStr(dr("Link")), "")
            linkVersao.Software = If(Not String.IsNullOrEmpty(dr("Software").ToString()), CStr(dr("Software")), "")
            linkVersao.Versao = If(Not String.IsNullOrEmpty(dr("Versao").ToString()), CStr(dr("Versao")), "")

            Return linkVersao

        Catch ex As Exception
            Return linkVersao
        Finally
            ' This runs after either Return, so the connection is closed on success and on failure
            ' alike.
            conn.Close()
        End Try

    End Function

    ''' <summary>
    ''' Filters by Software only and keeps just the first row the reader yields. If two versions of
    ''' the same software are stored, the server decides which one comes back, because the query has
    ''' no ORDER BY.
    ''' </summary>
    Public Shared Function SelectSoftware(ByVal software As String) As Links_Versoes

        Dim linkVersao As New Links_Versoes()
        Dim conn As New SqlConnection(ConexaoBD.StringConexao())
        Dim cmd As New SqlCommand()

        cmd.Connection = conn

        cmd.CommandText = "SELECT [Codigo], [LoginFTP], [SenhaFTP], [ServidorFTP], [Link], [Software], [Versao] FROM [Links_Versoes] WHERE [Software] = @software;"
        cmd.Parameters.AddWithValue("@software", If(software, ""))

        Try
            conn.Open()
            Dim dr As SqlDataReader

            dr = cmd.ExecuteReader()
            dr.Read()

            linkVersao.Codigo = If(Not String.IsNullOrEmpty(dr("Codigo").ToString()), CInt(dr("Codigo")), 0)
            linkVersao.LoginFTP = If(Not String.IsNullOrEmpty(dr("LoginFTP").ToString()), CStr(dr("LoginFTP")), "")
            linkVersao.SenhaFTP = If(Not String.IsNullOrEmpty(dr("SenhaFTP").ToString()), CStr(dr("SenhaFTP")), "")
            linkVersao.ServidorFTP = If(Not String.IsNullOrEmpty(dr("ServidorFTP").ToString()), CStr(dr("ServidorFTP")), "")
            linkVersao.Link = If(Not String.IsNullOrEmpty(dr("Link").ToString()), CStr(dr("Link")), "")
            linkVersao.Software = If(Not String.IsNullOrEmpty(dr("Software").ToString()), CStr(dr("Software")), "")
            linkVersao.Versao = If(Not String.IsNullOrEmpty(dr("Versao").ToString()), CStr(dr("Versao")), "")

            Return linkVersao

        Catch ex As Exception
            Return linkVersao
        Finally
            conn.Close()
        End Try

    End Function

    ''' <summary>
    ''' Returns an empty list for an empty table. If an error occurs partway through reading, the
    ''' rows already added are still returned.
    ''' </summary>
    Public Shared Function SelectAll() As List(Of Links_Versoes)

        Dim listLinks_Versoes As New List(Of Links_Versoes)
        Dim linkVersao As New Links_Versoes()
        Dim conn As New SqlConnection(ConexaoBD.StringConexao())
        Dim cmd As New SqlCommand()

        cmd.Connection = conn

        cmd.CommandText = "SELECT [Codigo], [LoginFTP], [SenhaFTP], [ServidorFTP], [Link], [Software], [Versao] FROM [Links_Versoes] ;"


        Try
            conn.Open()
            Dim dr As SqlDataReader
            dr = cmd.ExecuteReader()

            While dr.Read()

                ' A new instance per row is needed. Reusing one object would add the same
                ' reference repeatedly, and every list entry would end up holding the last row's
                ' values.
                linkVersao = New Links_Versoes()

                linkVersao.Codigo = If(Not String.IsNullOrEmpty(dr("Codigo").ToString()), CInt(dr("Codigo")), 0)
                linkVersao.LoginFTP = If(Not String.IsNullOrEmpty(dr("LoginFTP").ToString()), CStr(dr("LoginFTP")), "")
                linkVersao.SenhaFTP = If(Not String.IsNullOrEmpty(dr("SenhaFTP").ToString()), CStr(dr("SenhaFTP")), "")
                linkVersao.ServidorFTP = If(Not String.IsNullOrEmpty(dr("ServidorFTP").ToString()), CStr(dr("ServidorFTP")), "")
                linkVersao.Link = If(Not String.IsNullOrEmpty(dr("Link").ToString()), CStr(dr("Link")), "")
                linkVersao.Software = If(Not String.IsNullOrEmpty(dr("Software").ToString()), CStr(dr("Software")), "")
                linkVersao.Versao = If(Not String.IsNullOrEmpty(dr("Versao").ToString()), CStr(dr("Versao")), "")

                listLinks_Versoes.Add(linkVersao)

            End While

            Return listLinks_Versoes

        Catch ex As Exception
            Return listLinks_Versoes
        Finally
            conn.Close()
        End Try

    End Function

    ''' <summary>
    ''' Takes the key columns from the arguments and the four FTP values from this instance,
    ''' coalescing Nothing to ''. The OUTPUT clause echoes the stored row, so the returned object
    ''' reflects what the table actually holds. If the database rejects the row, the blank instance
    ''' is returned instead.
    ''' </summary>
    Public Function Insert(ByVal codigo As Integer, ByVal software As String, ByVal versao As String) As Links_Versoes

        Dim linkVersao As New Links_Versoes()
        Dim conn As New SqlConnection(ConexaoBD.StringConexao())
        Dim cmd As New SqlCommand()

        cmd.Connection = conn

        cmd.CommandText = "INSERT INTO [Links_Versoes] ([Codigo], [LoginFTP], [SenhaFTP], [ServidorFTP], [Link], [Software], [Versao]) OUTPUT Inserted.[Codigo], Inserted.[LoginFTP], Inserted.[SenhaFTP], Inserted.[ServidorFTP], Inserted.[Link], Inserted.[Software], Inserted.[Versao]  VALUES (@codigo, @loginFTP, @senhaFTP, @servidorFTP, @link, @software, @versao);"
        cmd.Parameters.AddWithValue("@codigo", codigo)
        cmd.Parameters.AddWithValue("@loginFTP", If(Me.LoginFTP, ""))
        cmd.Parameters.AddWithValue("@senhaFTP", If(Me.SenhaFTP, ""))
        cmd.Parameters.AddWithValue("@servidorFTP", If(Me.ServidorFTP, ""))
        cmd.Parameters.AddWithValue("@link", If(Me.Link, ""))
        cmd.Parameters.AddWithValue("@software", If(software, ""))
        cmd.Parameters.AddWithValue("@versao", If(versao, ""))

        Try
            conn.Open()
            Dim dr As SqlDataReader

            dr = cmd.ExecuteReader()
            dr.Read()

            linkVersao.Codigo = If(Not String.IsNullOrEmpty(dr("Codigo").ToString()), CInt(dr("Codigo")), 0)
            linkVersao.LoginFTP = If(Not String.IsNullOrEmpty(dr("LoginFTP").ToString()), CStr(dr("LoginFTP")), "")
            linkVersao.SenhaFTP = If(Not String.IsNullOrEmpty(dr("SenhaFTP").ToString()), CStr(dr("SenhaFTP")), "")
            linkVersao.ServidorFTP = If(Not String.IsNullOrEmpty(dr("ServidorFTP").ToString()), CStr(dr("ServidorFTP")), "")
            linkVersao.Link = If(Not String.IsNullOrEmpty(dr("Link").ToString()), CStr(dr("Link")), "")
            linkVersao.Software = If(Not String.IsNullOrEmpty(dr("Software").ToString()), CStr(dr("Software")), "")
            linkVersao.Versao = If(Not String.IsNullOrEmpty(dr("Versao").ToString()), CStr(dr("Versao")), "")

            Return linkVersao

        Catch ex As Exception
            Return linkVersao
        Finally
            conn.Close()
        End Try

    End Function

    ''' <summary>
    ''' The WHERE clause uses this instance's current Codigo, Software and Versao, while SET takes
    ''' the arguments, so the key itself can change. For example, an object loaded as (3, 'X',
    ''' '1.0') and called with Update(3, 'X', '1.1') rewrites that row to version 1.1.
    ''' </summary>
    Public Function Update(ByVal codigo As Integer, ByVal software As String, ByVal versao As String) As Links_Versoes

        Dim linkVersao As New Links_Versoes()
        Dim conn As New SqlConnection(ConexaoBD.StringConexao())
        Dim cmd As New SqlCommand()

        cmd.Connection = conn

        ' OUTPUT Inserted returns the row after the change. If no row matches the current key,
        ' nothing is output, Read returns False, and the blank instance comes back.
        cmd.CommandText = "UPDATE [Links_Versoes] SET [Codigo] = @codigo, [LoginFTP] = @loginFTP, [SenhaFTP] = @senhaFTP, [ServidorFTP] = @servidorFTP, [Link] = @link, [Software] = @software, [Versao] = @versao OUTPUT Inserted.[Codigo], Inserted.[LoginFTP], Inserted.[SenhaFTP], Inserted.[ServidorFTP], Inserted.[Link], Inserted.[Software], Inserted.[Versao] WHERE [Codigo] =  @codigoAtual AND [Software] =  @softwareAtual AND [Versao] =  @versaoAtual;"
        cmd.Parameters.AddWithValue("@codigo", codigo)
        cmd.Parameters.AddWithValue("@loginFTP", If(Me.LoginFTP, ""))
        cmd.Parameters.AddWithValue("@senhaFTP", If(Me.SenhaFTP, ""))
        cmd.Parameters.AddWithValue("@servidorFTP", If(Me.ServidorFTP, ""))
        cmd.Parameters.AddWithValue("@link", If(Me.Link, ""))
        cmd.Parameters.AddWithValue("@software", If(software, ""))
        cmd.Parameters.AddWithValue("@versao", If(versao, ""))
        cmd.Parameters.AddWithValue("@codigoAtual", Me.Codigo)
        cmd.Parameters.AddWithValue("@softwareAtual", If(Me.Software, ""))
        cmd.Parameters.AddWithValue("@versaoAtual", If(Me.Versao, ""))

        Try
            conn.Open()
            Dim dr As SqlDataReader

            dr = cmd.ExecuteReader()
            dr.Read()

            linkVersao.Codigo = If(Not String.IsNullOrEmpty(dr("Codigo").ToString()), CInt(dr("Codigo")), 0)
            linkVersao.LoginFTP = If(Not String.IsNullOrEmpty(dr("LoginFTP").ToString()), CStr(dr("LoginFTP")), "")
            linkVersao.SenhaFTP = If(Not String.IsNullOrEmpty(dr("SenhaFTP").ToString()), CStr(dr("SenhaFTP")), "")
            linkVersao.ServidorFTP = If(Not String.IsNullOrEmpty(dr("ServidorFTP").ToString()), CStr(dr("ServidorFTP")), "")
            linkVersao.Link = If(Not String.IsNullOrEmpty(dr("Link").ToString()), CStr(dr("Link")), "")
            linkVersao.Software = If(Not String.IsNullOrEmpty(dr("Software").ToString()), CStr(dr("Software")), "")
            linkVersao.Versao = If(Not String.IsNullOrEmpty(dr("Versao").ToString()), CStr(dr("Versao")), "")

            Return linkVersao

        Catch ex As Exception
            Return linkVersao
        Finally
            conn.Close()
        End Try

    End Function

    ''' <summary>
    ''' The row to remove is identified solely by this instance's Codigo, Software and Versao, bound
    ''' below. OUTPUT Deleted returns the removed values, or the blank instance when nothing
    ''' matched.
    ''' </summary>
    Public Function Delete(ByVal codigo As Integer, ByVal software As String, ByVal versao As String) As Links_Versoes

        Dim linkVersao As New Links_Versoes()
        Dim conn As New SqlConnection(ConexaoBD.StringConexao())
        Dim cmd As New SqlCommand()

        cmd.Connection = conn

        cmd.CommandText = "DELETE FROM [Links_Versoes] OUTPUT Deleted.[Codigo], Deleted.[LoginFTP], Deleted.[SenhaFTP], Deleted.[ServidorFTP], Deleted.[Link], Deleted.[Software], Deleted.[Versao] WHERE [Codigo] =  @codigoAtual AND [Software] =  @softwareAtual AND [Versao] =  @versaoAtual;"
        cmd.Parameters.AddWithValue("@codigoAtual", Me.Codigo)
        cmd.Parameters.AddWithValue("@softwareAtual", If(Me.Software, ""))
        cmd.Parameters.AddWithValue("@versaoAtual", If(Me.Versao, ""))

        Try
            conn.Open()
            Dim dr As SqlDataReader

            dr = cmd.ExecuteReader()
            dr.Read()

            linkVersao.Codigo = If(Not String.IsNullOrEmpty(dr("Codigo").ToString()), CInt(dr("Codigo")), 0)
            linkVersao.LoginFTP = If(Not String.IsNullOrEmpty(dr("LoginFTP").ToString()), CStr(dr("LoginFTP")), "")
            linkVersao.SenhaFTP = If(Not String.IsNullOrEmpty(dr("SenhaFTP").ToString()), CStr(dr("SenhaFTP")), "")
            linkVersao.ServidorFTP = If(Not String.IsNullOrEmpty(dr("ServidorFTP").ToString()), CStr(dr("ServidorFTP")), "")
            linkVersao.Link = If(Not String.IsNullOrEmpty(dr("Link").ToString()), CStr(dr("Link")), "")
            linkVersao.Software = If(Not String.IsNullOrEmpty(dr("Software").ToString()), CStr(dr("Software")), "")
            linkVersao.Versao = If(Not String.IsNullOrEmpty(dr("Versao").ToString()), CStr(dr("Versao")), "")

            Return linkVersao

        Catch ex As Exception
            Return linkVersao
        Finally
            conn.Close()
        End Try

    End Function
End Class
End Namespace
