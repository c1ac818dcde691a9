''' <summary>
''' Starts the site and its stand-ins once for the tests, as the README does (start.sh), on a data
''' folder of this run, and stops them at the end.
''' </summary>
Public Class Servidores
    Implements IDisposable

    Public Shared ReadOnly Raiz As String = AcharRaiz(AppDomain.CurrentDomain.BaseDirectory)
    Public Shared ReadOnly Dados As String = Path.Combine(Path.GetTempPath(), "wsmonitor-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Iniciar(Dados)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Iniciar("stop")
    End Sub

    Private Shared Function AcharRaiz(ByVal pasta As String) As String
        While Not File.Exists(Path.Combine(pasta, "start.sh"))
            pasta = Path.GetDirectoryName(pasta.TrimEnd(Path.DirectorySeparatorChar))
        End While
        Return pasta
    End Function

    Private Shared Sub Iniciar(ByVal argumento As String)
        Dim inicio As New Diagnostics.ProcessStartInfo("bash", """" & Path.Combine(Raiz, "start.sh") & """ """ & argumento & """")
        inicio.UseShellExecute = False
        Using processo As Diagnostics.Process = Diagnostics.Process.Start(inicio)
            processo.WaitForExit()
        End Using
    End Sub

End Class

<CollectionDefinition("Site")>
Public Class ColecaoSite
    Implements ICollectionFixture(Of Servidores)
End Class

Public Module Apoio

    ''' <summary>
    ''' Runs SQL on MonitorLiberacao through the program's own ControleConsultas.
    ''' </summary>
    Public Function Consultar(ByVal sql As String) As DataTable
        Return New WebServiceMonitor().ControleConsultas(sql)
    End Function

    ''' <summary>
    ''' Fetches a file of the site through it, or "" when the site refuses it.
    ''' </summary>
    Public Function Baixar(ByVal caminho As String) As String
        Try
            Return New Net.WebClient().DownloadString("http://127.0.0.1:40080/" & caminho)
        Catch ex As Net.WebException
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Calls a web method over SOAP through the started site and returns the answer's text.
    ''' </summary>
    Public Function Soap(ByVal servico As String, ByVal metodo As String, ByVal corpo As String) As String
        Using cliente As New Net.WebClient()
            cliente.Headers.Add("Content-Type", "text/xml; charset=utf-8")
            cliente.Headers.Add("SOAPAction", """http://tempuri.org/" & metodo & """")
            cliente.Encoding = Text.Encoding.UTF8
            Return cliente.UploadString("http://127.0.0.1:40080/" & servico,
                "<?xml version=""1.0"" encoding=""utf-8""?><soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/""><soap:Body>" &
                "<" & metodo & " xmlns=""http://tempuri.org/"">" & corpo & "</" & metodo & "></soap:Body></soap:Envelope>")
        End Using
    End Function

End Module

Public Module Cifra

    ''' <summary>
    ''' The program's own Crypto.Encrypt (Funcoes is a Friend module), for values a client sends
    ''' encrypted.
    ''' </summary>
    Public Function Cifrar(ByVal texto As String) As String
        Return CStr(GetType(Service1).Assembly.GetType("WSMonitor.Funcoes+Crypto").GetMethod("Encrypt").Invoke(Nothing, {texto}))
    End Function

End Module
