Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Web
Imports System.IO
Imports System.Web.Hosting
Imports System.Web.Routing

<WebService(Namespace:="http://tempuri.org/")> _
<WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)> _
<ToolboxItem(False)> _
Public Class Service1
    Inherits System.Web.Services.WebService

    <WebMethod()> _
    Public Function HelloWorld() As String
        Return "Hello World"
    End Function

    <WebMethod()> _
    Public Function VerificarLicenca(CNPJ As String) As String

        Try
            ' Returns CodigoLiberacao from the first matching row; any exception, including no
            ' match, yields ten zeros.
            RecebeSQL("Select CodigoLiberacao, LinkBoleto From EMPRESAS WHERE CNPJ = '" & SqlTexto(CNPJ) & "'")

            Return dt.Rows(0)("CodigoLiberacao").ToString
        Catch ex As Exception
            Return "0000000000"
        End Try

    End Function

    <WebMethod()>
    Public Function UploadFile(ByVal bytes() As Byte, ByVal fileName As String) As String
        Try
            ' The trailing separator is added so the prefix test below cannot accept a sibling
            ' folder whose name merely starts with TransientStorage.
            Dim pastaDestino As String = Path.GetFullPath(HostingEnvironment.MapPath("~/TransientStorage/"))
            If Not pastaDestino.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
                pastaDestino &= Path.DirectorySeparatorChar
            End If
            ' GetFullPath resolves '..' segments and Combine keeps a rooted fileName as given, so
            ' names resolving outside the folder fail the prefix check and come back as the
            ' exception message.
            Dim caminhoArquivo As String = Path.GetFullPath(Path.Combine(pastaDestino, fileName))
            If Not caminhoArquivo.StartsWith(pastaDestino, StringComparison.OrdinalIgnoreCase) Then
                Throw New ArgumentException("Nome de arquivo inválido.")
            End If
            Dim tempStream As New IO.MemoryStream(bytes)
            ' FileMode.Create overwrites an existing file of the same name.
            Dim targetStream As New FileStream(caminhoArquivo, FileMode.Create)
            tempStream.WriteTo(targetStream)
            tempStream.Close()
            targetStream.Close()
            targetStream.Dispose()

            Return "OK"
        Catch ex As Exception
            ' Callers tell success from failure only by the text 'OK'.
            Return ex.Message
        End Try
    End Function
End Class
