Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Web
Imports System.Web.Hosting
Imports WSMonitor.Ws_Certificado

<WebService(Namespace:="http://tempuri.org/")> _
<WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)> _
<ToolboxItem(False)> _
Public Class WebServiceVELVILIN
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Dispatches on the exact, case-sensitive text of Funcao; any value other than INSERT, UPDATE,
    ''' LOAD or DELETE leaves the If without a Return, so the caller gets Nothing. Each handled
    ''' branch returns the same Ws_Empresa it received, with RetornoSQL set from _retornoSQL as it
    ''' stands after the SQL call, or to the exception message.
    ''' </summary>
    <WebMethod()>
    Public Function ControleCliente(Funcao As String, Inf_Cliente As Ws_Empresa) As Ws_Empresa
        Try

            If Funcao = "INSERT" Then
                ' Inclusao takes the server's current time as text in the server culture; Selecao
                ' and Inativo start at '0'.
                EnviarSQL("INSERT INTO [Empresas] ([CNPJ],[Razao],[Fantasia],[Software],[Inclusao],[InclusaoUsuario],[Selecao],[Cidade],[UF],[Telefone],[Email],[CNPJ_Revenda],[Endereco],[Numero],[CEP],[Bairro],[IdSuperLogica], [Inativo]) VALUES ('" & SqlTexto(Inf_Cliente.CNPJ) & "', '" & SqlTexto(Inf_Cliente.Razao) & "','" & SqlTexto(Inf_Cliente.Fantasia) & "', '" & SqlTexto(Inf_Cliente.Software) & "', '" & DateTime.Now & "', '" & SqlTexto(Inf_Cliente.Usuario) & "','0', '" & SqlTexto(Inf_Cliente.Cidade) & "','" & SqlTexto(Inf_Cliente.UF) & "','" & SqlTexto(Inf_Cliente.Telefone) & "','" & SqlTexto(Inf_Cliente.Email) & "','" & SqlTexto(Inf_Cliente.Revenda) & "', '" & SqlTexto(Inf_Cliente.Endereco) & "','" & SqlTexto(Inf_Cliente.Numero) & "','" & SqlTexto(Inf_Cliente.CEP) & "','" & SqlTexto(Inf_Cliente.Bairro) & "','" & SqlTexto(Inf_Cliente.IdSuperLogica) & "','0')")
                Inf_Cliente.RetornoSQL = _retornoSQL
                Return Inf_Cliente
            ElseIf Funcao = "UPDATE" Then
                ' Rows are matched by CNPJ, which is itself never changed; the Inclusao fields
                ' stay as inserted, Alteracao comes from the caller, and ValidadeCertificado is
                ' written to the Certificado column.
                EnviarSQL("UPDATE [Empresas] SET [Razao] = '" & SqlTexto(Inf_Cliente.Razao) & "' ,[Fantasia] = '" & SqlTexto(Inf_Cliente.Fantasia) & "',[Software] = '" & SqlTexto(Inf_Cliente.Software) & "', [Alteracao] = '" & SqlTexto(Inf_Cliente.Alteracao) & "',[AlteracaoUsuario] = '" & SqlTexto(Inf_Cliente.Usuario) & "',[Cidade] = '" & SqlTexto(Inf_Cliente.Cidade) & "',[UF] = '" & SqlTexto(Inf_Cliente.UF) & "',[Telefone] = '" & SqlTexto(Inf_Cliente.Telefone) & "',[Email] = '" & SqlTexto(Inf_Cliente.Email) & "',[Certificado] = '" & SqlTexto(Inf_Cliente.ValidadeCertificado) & "',[CNPJ_Revenda] = '" & SqlTexto(Inf_Cliente.Revenda) & "',[Endereco] = '" & SqlTexto(Inf_Cliente.Endereco) & "',[Numero] = '" & SqlTexto(Inf_Cliente.Numero) & "',[CEP] = '" & SqlTexto(Inf_Cliente.CEP) & "',[Bairro] = '" & SqlTexto(Inf_Cliente.Bairro) & "',[IdSuperLogica] = '" & SqlTexto(Inf_Cliente.IdSuperLogica) & "' WHERE CNPJ = '" & SqlTexto(Inf_Cliente.CNPJ) & "'")
                Inf_Cliente.RetornoSQL = _retornoSQL
                Return Inf_Cliente
            ElseIf Funcao = "LOAD" Then
                Try
                    ' The subquery adds ArquivoCertificado, the first certificate's Arquivo or
                    ' 'vazio' when there is none, next to all Empresas columns. Inactive companies
                    ' are not filtered out.
                    RecebeSQL("SELECT *, Isnull((SELECT TOP 1 [Certificados].[Arquivo] FROM [Certificados] WHERE Empresas.CNPJ = Certificados.CNPJ), 'vazio') as ArquivoCertificado  FROM Empresas WHERE [CNPJ] = '" & SqlTexto(Inf_Cliente.CNPJ) & "'")

                    Inf_Cliente.CNPJ = dt.Rows(0)("CNPJ").ToString
                    Inf_Cliente.Razao = dt.Rows(0)("Razao").ToString
                    Inf_Cliente.Software = dt.Rows(0)("Software").ToString
                    Inf_Cliente.Fantasia = dt.Rows(0)("Fantasia").ToString
                    Inf_Cliente.Telefone = dt.Rows(0)("Telefone").ToString
                    Inf_Cliente.Email = dt.Rows(0)("Email").ToString
                    Inf_Cliente.Endereco = dt.Rows(0)("Endereco").ToString
                    Inf_Cliente.Numero = dt.Rows(0)("Numero").ToString
                    Inf_Cliente.CEP = dt.Rows(0)("CEP").ToString
                    Inf_Cliente.Bairro = dt.Rows(0)("Bairro").ToString
                    Inf_Cliente.Cidade = dt.Rows(0)("Cidade").ToString
                    Inf_Cliente.UF = dt.Rows(0)("UF").ToString
                    Inf_Cliente.IdSuperLogica = dt.Rows(0)("idSuperLogica").ToString
                    Inf_Cliente.Revenda = dt.Rows(0)("CNPJ_Revenda").ToString
                    ' Joined as 'value - user'; when both columns read as empty, the result is ' -
                    ' '.
                    Inf_Cliente.Inclusao = dt.Rows(0)("Inclusao").ToString & " - " & dt.Rows(0)("InclusaoUsuario").ToString
                    Inf_Cliente.Alteracao = dt.Rows(0)("Alteracao").ToString & " - " & dt.Rows(0)("AlteracaoUsuario").ToString
                    ' Carregar receives the CNPJ as read back from the row, not the one sent.
                    Inf_Cliente.CertificadoDigital = Carregar(dt.Rows(0)("CNPJ").ToString)
                    Inf_Cliente.RetornoSQL = _retornoSQL

                    Return Inf_Cliente
                Catch ex As Exception
                    ' If any read fails, fields already copied keep their new values and the rest
                    ' keep what the caller sent.
                    Inf_Cliente.RetornoSQL = _retornoSQL
                    Return Inf_Cliente

                End Try
            ElseIf Funcao = "DELETE" Then
                ' Deletion is soft: the row stays with Inativo = 1, so LOAD still finds it.
                EnviarSQL("UPDATE [Empresas] SET [Inativo] = 1 WHERE CNPJ = '" & SqlTexto(Inf_Cliente.CNPJ) & "'")
                Inf_Cliente.RetornoSQL = _retornoSQL
                Return Inf_Cliente
            End If

        Catch ex As Exception
            ' Catches exceptions from INSERT, UPDATE and DELETE; those from LOAD are handled by
            ' its inner catch.
            Inf_Cliente.RetornoSQL = ex.Message
            Return Inf_Cliente

        End Try

    End Function
End Class
