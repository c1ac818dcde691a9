' SQL Server stand-in for WSMonitor (not SQL Server): a small TDS 7.4 listener that answers
' System.Data.SqlClient as SQL Server would for the T-SQL this program sends, and runs that SQL on
' SQLite (Mono.Data.Sqlite), one database file for each Initial Catalog.
' Usage: mono SqlServerStandIn.exe <port> <data folder> [<folder with the <database>.sql scripts>]

Module Programa

    Sub Main(ByVal args As String())
        Bancos.Iniciar(args(1), If(args.Length > 2, args(2), ""))
        ' Listens only on the loopback address, so only clients on this machine can connect,
        ' unlike SQL Server, which can accept remote connections.
        Dim ouvinte As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        ouvinte.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & args(0))
        Do
            Dim sessao As New Sessao(ouvinte.AcceptTcpClient())
            Dim tarefa As New Thread(AddressOf sessao.Atender)
            tarefa.IsBackground = True
            tarefa.Start()
        Loop
    End Sub

End Module

''' <summary>
''' One client connection: PRELOGIN, LOGIN7, SQL batches and sp_executesql RPC calls.
''' </summary>
Public Class Sessao

    Private Const TamanhoPacote As Integer = 4096
    Private Shared ReadOnly Colacao As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private ReadOnly cliente As TcpClient
    Private ReadOnly fluxo As NetworkStream
    Private banco As Banco

    Public Sub New(ByVal cliente As TcpClient)
        Me.cliente = cliente
        fluxo = cliente.GetStream()
    End Sub

    Public Sub Atender()
        Try
            Do
                Dim tipo As Byte
                Dim mensagem As Byte() = LerMensagem(tipo)
                If mensagem Is Nothing Then Exit Do
                Select Case tipo
                    Case &H12 : ResponderPrelogin()
                    Case &H10 : ResponderLogin(mensagem)
                    Case &H1 : ExecutarLote(mensagem)
                    Case &H3 : ExecutarRpc(mensagem)
                    Case &H6
                        Dim saida As New BinaryWriter(New MemoryStream)
                        EscreverDone(saida, &HFD, &H20, 0)
                        Enviar(saida)
                    ' Any other message type, including a transaction manager request, closes the
                    ' connection here, where SQL Server would answer it.
                    Case Else : Exit Do
                End Select
            Loop
        Catch ex As Exception
            Console.WriteLine("Session ended: " & ex.Message)
        Finally
            cliente.Close()
        End Try
    End Sub

#Region "Packets"

    Private Function LerExato(ByVal quantidade As Integer) As Byte()
        Dim dados(quantidade - 1) As Byte
        Dim lidos As Integer = 0
        While lidos < quantidade
            Dim n As Integer = fluxo.Read(dados, lidos, quantidade - lidos)
            If n = 0 Then Return Nothing
            lidos += n
        End While
        Return dados
    End Function

    ''' <summary>
    ''' Joins the packets of one message until the one marked end of message.
    ''' </summary>
    Private Function LerMensagem(ByRef tipo As Byte) As Byte()
        Dim mensagem As New MemoryStream
        Do
            Dim cabecalho As Byte() = LerExato(8)
            If cabecalho Is Nothing Then Return Nothing
            tipo = cabecalho(0)
            Dim tamanho As Integer = cabecalho(2) * 256 + cabecalho(3)
            If tamanho > 8 Then
                Dim corpo As Byte() = LerExato(tamanho - 8)
                If corpo Is Nothing Then Return Nothing
                mensagem.Write(corpo, 0, corpo.Length)
            End If
            If (cabecalho(1) And 1) = 1 Then Return mensagem.ToArray()
        Loop
    End Function

    ''' <summary>
    ''' Sends what was written as a tabular result (type 4), cut into packets.
    ''' </summary>
    Private Sub Enviar(ByVal saida As BinaryWriter)
        Dim dados As Byte() = CType(saida.BaseStream, MemoryStream).ToArray()
        Dim posicao As Integer = 0, numero As Integer = 1
        Do
            Dim parte As Integer = Math.Min(TamanhoPacote - 8, dados.Length - posicao)
            Dim ultimo As Boolean = posicao + parte >= dados.Length
            Dim cabecalho As Byte() = {4, CByte(If(ultimo, 1, 0)), CByte((parte + 8) >> 8), CByte((parte + 8) And &HFF), 0, 0, CByte(numero And &HFF), 0}
            fluxo.Write(cabecalho, 0, 8)
            fluxo.Write(dados, posicao, parte)
            posicao += parte
            numero += 1
            If ultimo Then Exit Do
        Loop
    End Sub

#End Region

#Region "Login"

    Private Sub ResponderPrelogin()
        Dim saida As New BinaryWriter(New MemoryStream)
        ' VERSION, ENCRYPTION (2: not supported, so no TLS), INSTOPT, THREADID, MARS, terminator.
        Dim opcoes As Byte()() = {New Byte() {&HF, 0, &H7, &HD0, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {0, 0, 0, 0}, New Byte() {0}}
        Dim deslocamento As Integer = opcoes.Length * 5 + 1
        For i As Integer = 0 To opcoes.Length - 1
            saida.Write(CByte(i))
            saida.Write(CByte(deslocamento >> 8)) : saida.Write(CByte(deslocamento And &HFF))
            saida.Write(CByte(0)) : saida.Write(CByte(opcoes(i).Length))
            deslocamento += opcoes(i).Length
        Next
        saida.Write(CByte(&HFF))
        For Each opcao As Byte() In opcoes
            saida.Write(opcao)
        Next
        Enviar(saida)
    End Sub

    ''' <summary>
    ''' Any login name and password are accepted without a check, unlike SQL Server; only the
    ''' database name is read from the LOGIN7 body, and an empty one falls back to master.
    ''' </summary>
    Private Sub ResponderLogin(ByVal login As Byte())
        Dim inicio As Integer = BitConverter.ToUInt16(login, 68)
        Dim caracteres As Integer = BitConverter.ToUInt16(login, 70)
        Dim nomeBanco As String = Encoding.Unicode.GetString(login, inicio, caracteres * 2)
        If nomeBanco = "" Then nomeBanco = "master"
        banco = Bancos.Abrir(nomeBanco)

        Dim saida As New BinaryWriter(New MemoryStream)
        EscreverEnvChange(saida, 1, nomeBanco, "master")
        ' SQL collation: without it SqlClient fails on every command with parameters.
        saida.Write(CByte(&HE3)) : saida.Write(CUShort(8)) : saida.Write(CByte(7))
        saida.Write(CByte(5)) : saida.Write(Colacao) : saida.Write(CByte(0))
        Dim programa As String = "Microsoft SQL Server"
        saida.Write(CByte(&HAD)) : saida.Write(CUShort(1 + 4 + 1 + programa.Length * 2 + 4))
        saida.Write(CByte(1)) : saida.Write(New Byte() {&H74, 0, 0, &H4})
        EscreverBVarChar(saida, programa)
        saida.Write(New Byte() {&HF, 0, &H7, &HD0})
        ' The packet size is always reported as 4096, whatever size the client asked for in its
        ' login.
        EscreverEnvChange(saida, 4, CStr(TamanhoPacote), CStr(TamanhoPacote))
        EscreverDone(saida, &HFD, 0, 0)
        Enviar(saida)
    End Sub

#End Region

#Region "Requests"

    Private Sub ExecutarLote(ByVal mensagem As Byte())
        Dim cabecalhos As Integer = BitConverter.ToInt32(mensagem, 0)
        Dim sql As String = Encoding.Unicode.GetString(mensagem, cabecalhos, mensagem.Length - cabecalhos)
        Responder(sql, New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase), False)
    End Sub

    ''' <summary>
    ''' sp_executesql: the statement, its declarations, then the named parameters.
    ''' </summary>
    Private Sub ExecutarRpc(ByVal mensagem As Byte())
        Dim leitor As New BinaryReader(New MemoryStream(mensagem))
        leitor.BaseStream.Position = BitConverter.ToInt32(mensagem, 0)
        Dim tamanhoNome As Integer = leitor.ReadUInt16()
        ' The procedure name or number is skipped, so every RPC runs as if it were sp_executesql:
        ' the first parameter is the statement, and the second, the declarations, is ignored.
        If tamanhoNome = &HFFFF Then
            leitor.ReadUInt16()
        Else
            leitor.ReadBytes(tamanhoNome * 2)
        End If
        leitor.ReadUInt16()
        Dim valores As New List(Of Object)
        Dim parametros As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        While leitor.BaseStream.Position < leitor.BaseStream.Length
            Dim nome As String = Encoding.Unicode.GetString(leitor.ReadBytes(leitor.ReadByte() * 2))
            leitor.ReadByte()
            Dim valor As Object = LerParametro(leitor)
            If valores.Count < 2 Then
                valores.Add(valor)
            Else
                parametros(nome) = valor
            End If
        End While
        Responder(CStr(valores(0)), parametros, True)
    End Sub

    Private Shared Function LerParametro(ByVal leitor As BinaryReader) As Object
        Dim tipo As Byte = leitor.ReadByte()
        Select Case tipo
            Case &HE7, &HA7, &HEF, &HAF
                Dim maximo As Integer = leitor.ReadUInt16()
                leitor.ReadBytes(5)
                Dim dados As Byte()
                If maximo = &HFFFF Then
                    dados = LerPlp(leitor)
                Else
                    Dim tamanho As Integer = leitor.ReadUInt16()
                    dados = If(tamanho = &HFFFF, Nothing, leitor.ReadBytes(tamanho))
                End If
                If dados Is Nothing Then Return DBNull.Value
                ' Non-Unicode text parameters are always decoded with code page 1252, whatever
                ' collation the client sent.
                Return If(tipo = &HE7 OrElse tipo = &HEF, Encoding.Unicode.GetString(dados), Encoding.GetEncoding(1252).GetString(dados))
            Case &H26, &H68, &H6D, &H6F
                leitor.ReadByte()
                Dim tamanho As Integer = leitor.ReadByte()
                If tamanho = 0 Then Return DBNull.Value
                Dim dados As Byte() = leitor.ReadBytes(tamanho)
                If tipo = &H6D Then Return If(tamanho = 4, BitConverter.ToSingle(dados, 0), BitConverter.ToDouble(dados, 0))
                If tipo = &H6F Then
                    Return Bancos.TextoData(New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(dados, 0)).AddMilliseconds(BitConverter.ToUInt32(dados, 4) * 10.0 / 3.0))
                End If
                Dim numero As Long = 0
                For i As Integer = tamanho - 1 To 0 Step -1
                    numero = (numero << 8) Or dados(i)
                Next
                If tamanho < 8 AndAlso (dados(tamanho - 1) And &H80) <> 0 AndAlso tipo = &H26 Then numero -= 1L << (tamanho * 8)
                Return numero
            Case &H6A, &H6C
                leitor.ReadByte()
                leitor.ReadByte()
                Dim escala As Integer = leitor.ReadByte()
                Dim tamanho As Integer = leitor.ReadByte()
                If tamanho = 0 Then Return DBNull.Value
                Dim positivo As Boolean = leitor.ReadByte() = 1
                Dim partes(3) As Integer
                For i As Integer = 0 To (tamanho - 1) \ 4 - 1
                    partes(i) = leitor.ReadInt32()
                Next
                ' Decimal parameters come back as Double, so digits beyond Double's precision are
                ' lost, where SQL Server would keep them.
                Return CDbl(New Decimal(partes(0), partes(1), partes(2), Not positivo, CByte(escala)))
            Case Else
                ' Atender catches this exception and closes the connection, where SQL Server would
                ' return an error to the client.
                Throw New NotSupportedException("Parameter type " & tipo & " is not supported by the stand-in.")
        End Select
    End Function

    Private Shared Function LerPlp(ByVal leitor As BinaryReader) As Byte()
        If leitor.ReadUInt64() = &HFFFFFFFFFFFFFFFFUL Then Return Nothing
        Dim dados As New MemoryStream
        Do
            Dim parte As Integer = CInt(leitor.ReadUInt32())
            If parte = 0 Then Return dados.ToArray()
            dados.Write(leitor.ReadBytes(parte), 0, parte)
        Loop
    End Function

    ''' <summary>
    ''' Each statement gives its result set or its row count; an error ends the request with an
    ''' ERROR token, which SqlClient raises as a SqlException with the message.
    ''' </summary>
    Private Sub Responder(ByVal sql As String, ByVal parametros As Dictionary(Of String, Object), ByVal rpc As Boolean)
        Dim resultados As New List(Of Resultado)
        Dim erro As String = banco.Executar(sql, parametros, resultados)
        Dim saida As New BinaryWriter(New MemoryStream)
        Dim fim As Byte = If(rpc, CByte(&HFF), CByte(&HFD))
        For i As Integer = 0 To resultados.Count - 1
            Dim resultado As Resultado = resultados(i)
            If resultado.Colunas IsNot Nothing Then EscreverResultado(saida, resultado)
            Dim ultimo As Boolean = Not rpc AndAlso erro Is Nothing AndAlso i = resultados.Count - 1
            EscreverDone(saida, fim, If(ultimo, &H10, &H11), resultado.Contagem, If(resultado.Colunas Is Nothing, &HC5, &HC1))
        Next
        If erro IsNot Nothing Then
            Dim texto As Byte() = Encoding.Unicode.GetBytes(erro)
            saida.Write(CByte(&HAA)) : saida.Write(CUShort(4 + 1 + 1 + 2 + texto.Length + 1 + 1 + 4))
            saida.Write(50000) : saida.Write(CByte(1)) : saida.Write(CByte(16))
            saida.Write(CUShort(erro.Length)) : saida.Write(texto)
            saida.Write(CByte(0)) : saida.Write(CByte(0)) : saida.Write(1)
        End If
        If rpc Then
            ' The return status is always 0.
            saida.Write(CByte(&H79)) : saida.Write(0)
            EscreverDone(saida, &HFE, If(erro Is Nothing, 0, 2), 0)
        ElseIf erro IsNot Nothing OrElse resultados.Count = 0 Then
            EscreverDone(saida, &HFD, If(erro Is Nothing, 0, 2), 0)
        End If
        Enviar(saida)
    End Sub

#End Region

#Region "Tokens"

    Private Shared Sub EscreverBVarChar(ByVal saida As BinaryWriter, ByVal texto As String)
        saida.Write(CByte(texto.Length))
        saida.Write(Encoding.Unicode.GetBytes(texto))
    End Sub

    Private Shared Sub EscreverEnvChange(ByVal saida As BinaryWriter, ByVal tipo As Byte, ByVal novo As String, ByVal antigo As String)
        saida.Write(CByte(&HE3))
        saida.Write(CUShort(1 + 1 + novo.Length * 2 + 1 + antigo.Length * 2))
        saida.Write(tipo)
        EscreverBVarChar(saida, novo)
        EscreverBVarChar(saida, antigo)
    End Sub

    Private Shared Sub EscreverDone(ByVal saida As BinaryWriter, ByVal token As Byte, ByVal estado As Integer, ByVal contagem As Long, Optional ByVal comando As Integer = 0)
        saida.Write(token)
        saida.Write(CUShort(estado))
        saida.Write(CUShort(comando))
        saida.Write(contagem)
    End Sub

    ''' <summary>
    ''' COLMETADATA and ROW tokens. Every column is nullable, or SqlClient reads INTN, BITN, FLTN
    ''' and DATETIMN values as fixed length.
    ''' </summary>
    Private Shared Sub EscreverResultado(ByVal saida As BinaryWriter, ByVal resultado As Resultado)
        saida.Write(CByte(&H81))
        saida.Write(CUShort(resultado.Colunas.Count))
        For Each coluna As Coluna In resultado.Colunas
            saida.Write(0)
            saida.Write(CUShort(1))
            Select Case coluna.Tipo
                Case "int" : saida.Write(New Byte() {&H26, 4})
                Case "bigint" : saida.Write(New Byte() {&H26, 8})
                Case "bit" : saida.Write(New Byte() {&H68, 1})
                Case "float" : saida.Write(New Byte() {&H6D, 8})
                Case "datetime" : saida.Write(New Byte() {&H6F, 8})
                ' Decimal columns are always described with precision 38 and the column's scale.
                Case "decimal" : saida.Write(New Byte() {&H6A, 17, 38, coluna.Escala})
                Case "nvarchar" : saida.Write(CByte(&HE7)) : saida.Write(CUShort(8000)) : saida.Write(Colacao)
                Case Else : saida.Write(CByte(&HE7)) : saida.Write(CUShort(&HFFFF)) : saida.Write(Colacao)
            End Select
            EscreverBVarChar(saida, coluna.Nome)
        Next
        For Each linha As Object() In resultado.Linhas
            saida.Write(CByte(&HD1))
            For i As Integer = 0 To linha.Length - 1
                EscreverValor(saida, resultado.Colunas(i), linha(i))
            Next
        Next
    End Sub

    Private Shared Sub EscreverValor(ByVal saida As BinaryWriter, ByVal coluna As Coluna, ByVal valor As Object)
        Dim nulo As Boolean = valor Is Nothing OrElse TypeOf valor Is DBNull
        Select Case coluna.Tipo
            Case "nvarchar"
                If nulo Then
                    saida.Write(CUShort(&HFFFF))
                Else
                    Dim dados As Byte() = Encoding.Unicode.GetBytes(CStr(valor))
                    saida.Write(CUShort(dados.Length)) : saida.Write(dados)
                End If
            Case "nvarcharmax"
                If nulo Then
                    saida.Write(&HFFFFFFFFFFFFFFFFUL)
                Else
                    Dim dados As Byte() = Encoding.Unicode.GetBytes(CStr(valor))
                    saida.Write(CULng(dados.Length))
                    If dados.Length > 0 Then saida.Write(dados.Length) : saida.Write(dados)
                    saida.Write(0)
                End If
            Case Else
                If nulo Then
                    saida.Write(CByte(0))
                    Return
                End If
                Select Case coluna.Tipo
                    Case "int" : saida.Write(CByte(4)) : saida.Write(CInt(valor))
                    Case "bigint" : saida.Write(CByte(8)) : saida.Write(CLng(valor))
                    Case "bit" : saida.Write(CByte(1)) : saida.Write(CByte(If(CBool(valor), 1, 0)))
                    Case "float" : saida.Write(CByte(8)) : saida.Write(CDbl(valor))
                    Case "datetime"
                        Dim data As DateTime = CDate(valor)
                        saida.Write(CByte(8))
                        saida.Write(CInt((data.Date - New DateTime(1900, 1, 1)).TotalDays))
                        saida.Write(CUInt(Math.Round(data.TimeOfDay.TotalMilliseconds * 0.3)))
                    Case "decimal"
                        Dim inteiro As Decimal = Decimal.Truncate(Math.Round(CDec(valor), coluna.Escala) * CDec(Math.Pow(10, coluna.Escala)))
                        Dim partes As Integer() = Decimal.GetBits(Math.Abs(inteiro))
                        saida.Write(CByte(17)) : saida.Write(CByte(If(inteiro < 0, 0, 1)))
                        saida.Write(partes(0)) : saida.Write(partes(1)) : saida.Write(partes(2)) : saida.Write(0)
                End Select
        End Select
    End Sub

#End Region

End Class
