' SuperLogica billing API stand-in for WSMonitor (not SuperLogica): an HTTP listener on 127.0.0.1
' that answers the two requests the program makes with the JSON that a run or a test puts in its
' data folder; it makes up no answer of its own.
'   GET /v2/financeiro/inadimplencia              -> inadimplencia.json as it is
'   GET /v2/financeiro/recorrencias?CLIENTES=<id> -> the records of recorrencias.json whose
'                                                    id_sacado_sac is <id>
' Usage: mono SuperLogicaStandIn.exe <port> <data folder>

Module Programa

    Sub Main(ByVal args As String())
        Dim pasta As String = args(1)
        Dim ouvinte As New HttpListener
        ouvinte.Prefixes.Add("http://127.0.0.1:" & args(0) & "/")
        ouvinte.Start()
        Console.WriteLine("SuperLogica stand-in listening on 127.0.0.1:" & args(0))
        Do
            Dim contexto As HttpListenerContext = ouvinte.GetContext()
            Dim caminho As String = contexto.Request.Url.AbsolutePath.TrimEnd("/"c)
            Dim resposta As String = Nothing
            If caminho = "/v2/financeiro/inadimplencia" Then
                resposta = Ler(Path.Combine(pasta, "inadimplencia.json"))
            ElseIf caminho = "/v2/financeiro/recorrencias" Then
                Dim cliente As String = contexto.Request.QueryString("CLIENTES")
                Dim registros = JArray.Parse(Ler(Path.Combine(pasta, "recorrencias.json"))).Where(Function(r) CStr(r("id_sacado_sac")) = cliente)
                resposta = New JArray(registros).ToString(Formatting.None)
            End If
            Dim dados As Byte() = Encoding.UTF8.GetBytes(If(resposta, "{""status"":""404""}"))
            contexto.Response.StatusCode = If(resposta Is Nothing, 404, 200)
            contexto.Response.ContentType = "application/json"
            contexto.Response.OutputStream.Write(dados, 0, dados.Length)
            contexto.Response.Close()
        Loop
    End Sub

    Private Function Ler(ByVal arquivo As String) As String
        Return If(File.Exists(arquivo), File.ReadAllText(arquivo), "[]")
    End Function

End Module
