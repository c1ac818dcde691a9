Imports System.Security.Cryptography
Imports System.Text
Imports System.ComponentModel

''' <summary>
''' Shared helpers for the web services: string encryption with a key derived by MD5, quote doubling
''' for SQL literals, random and date-derived codes, CNPJ masking and unmasking, and version and
''' character utilities. Two existence checks run a SELECT through RecebeSQL and take any exception
''' as "not found". Most helpers catch exceptions and return a fixed fallback instead of throwing.
''' GerarCodigo keeps its intermediate values in module-level fields, so each call overwrites what
''' the previous one left.
''' </summary>
Module Funcoes

    ''' <summary>
    ''' Scratch values for GerarCodigo; as module fields they are shared by every caller, not local
    ''' to one call.
    ''' </summary>
    Private DiaMes As Long = Nothing, Ano As Long = Nothing,
            ValidadorCnpj As String = Nothing

    ''' <summary>
    ''' Both methods set the same key and mode on the shared TripleDES instance before each use, so
    ''' Decrypt reverses Encrypt while the key constant stays the same.
    ''' </summary>
    Public Class Crypto

        Private Const key As String = "SUA_CHAVE_AQUI"

        Private Shared TripleDES As New TripleDESCryptoServiceProvider
        Private Shared MD5 As New MD5CryptoServiceProvider

        ''' <summary>
        ''' ASCII bytes of the text are hashed with MD5 into 16 bytes, a length TripleDES accepts as
        ''' a key.
        ''' </summary>
        Public Shared Function MD5Hash(value As String) As Byte()
            Dim hashdigest As Byte()
            Dim byteValue As Byte() = System.Text.Encoding.ASCII.GetBytes(value)
            hashdigest = MD5.ComputeHash(byteValue)
            Return hashdigest
        End Function

        Public Shared Function Encrypt(stringToEncrypt As String) As String
            Try
                TripleDES.Key = MD5Hash(key)
                TripleDES.Mode = CipherMode.ECB
                Dim buffer As Byte() = ASCIIEncoding.ASCII.GetBytes(stringToEncrypt)
                Return Convert.ToBase64String(TripleDES.CreateEncryptor().TransformFinalBlock(buffer, 0, buffer.Length))
            Catch ex As Exception
                ' Any failure yields an empty string; a successful encryption is never empty,
                ' since even empty input produces one padded block.
                Return String.Empty
            End Try
        End Function

        Public Shared Function Decrypt(encryptedString As String) As String
            Try
                TripleDES.Key = MD5Hash(key)
                TripleDES.Mode = CipherMode.ECB
                Dim buffer As Byte() = Convert.FromBase64String(encryptedString)
                Return ASCIIEncoding.ASCII.GetString(TripleDES.CreateDecryptor().TransformFinalBlock(buffer, 0, buffer.Length))
            Catch ex As Exception
                ' Bad Base64, a different key or corrupt padding all give an empty string, the
                ' same result as decrypting an encrypted empty string.
                Return String.Empty
            End Try
        End Function
    End Class

    ''' <summary>
    ''' Prepara um texto para ser usado entre aspas simples em um comando SQL.
    ''' </summary>
    Public Function SqlTexto(Valor As String) As String
        If Valor Is Nothing Then Return ""
        ' Doubling each quote keeps the value inside the literal: O'Brien becomes O''Brien.
        Return Valor.Replace("'", "''")
    End Function

    Public Function DateTimeNowddMMyyyy000000() As DateTime
        Try

            ' Drops the time part by a round trip through text; '/' and ':' in the format are the
            ' current culture's separators, and Convert.ToDateTime parses with that same culture.
            Return Convert.ToDateTime(DateTime.Now.ToString("dd/MM/yyyy 00:00:00"))

        Catch ex As Exception

            Return DateTime.Now

        End Try
    End Function


    Public Function GerarCodigoAleatorio(QuantidadeCaracteres As Integer,
        Optional SomenteNumeros As Boolean = False) As String

        Dim Letras As String = "abcdefghjkmnpqrstuvwxyz0123456789",
            NovoCodigo As String = ""

        If SomenteNumeros Then

            Letras = "0123456789"

        End If

        Using Gerador As New RNGCryptoServiceProvider
            ' Four bytes (upper bound 3) make one UInt32 per character, and its remainder by the
            ' alphabet length picks the index: 70 Mod 33 = 4 selects 'e' from the 33-symbol
            ' alphabet. A count of zero or less returns an empty string.
            Dim Bytes(3) As Byte
            For i As Integer = 0 To QuantidadeCaracteres - 1
                Gerador.GetBytes(Bytes)
                NovoCodigo &= Letras.Substring(CInt(BitConverter.ToUInt32(Bytes, 0) Mod CUInt(Letras.Length)), 1)
            Next
        End Using

        Return NovoCodigo

    End Function


    ''' <summary>
    ''' Esta Funçao serve para converter a Versao da Automacao para numeros Inteiros
    ''' serve para definir qual Versao e Maior uma sobre outra
    ''' </summary>
    Public Function ConverterVersao(VersaoString As String) As String

        Try


            If Not String.IsNullOrEmpty(VersaoString) Then

                ' Separators are removed, not numbers parsed: '1.2.10' gives '1210'; null or empty
                ' gives '0'.
                Return VersaoString.Replace(".", "").Replace(",", "").Replace("-", "")

            Else

                Return "0"

            End If

        Catch ex As Exception

            Return "0"

        End Try

    End Function


    ''' <summary>
    ''' Retorna um Cnpj mascarado. Ex.: 99.999.999/0001-99
    ''' </summary>
    Public Function FormatarCNPJ(CNPJ As String) As String

        Try

            ' In the mask, 0 requires a digit, the escaped dots are literal and '/' is the
            ' culture's date separator; '12345678000195' becomes 12.345.678/0001-95 where that
            ' separator is '/'.
            Dim Mask As New MaskedTextProvider("00\.000\.000/0000-00")

            Mask.Set(CNPJ)

            Return Mask.ToString

        Catch ex As Exception

            Return CNPJ

        End Try

    End Function

    ''' <summary>
    ''' Retorna um Cnpj sem cararteres especiais, apenas numeros.
    ''' </summary>
    Public Function DesformatarCNPJ(CNPJ As String) As String
        Try

            If Not String.IsNullOrEmpty(CNPJ) Then

                ' Only '.', '-' and '/' are removed; spaces and other characters stay.
                Return CNPJ.Replace(".", "").Replace("-", "").Replace("/", "")

            Else

                Return "00000000000000"

            End If

        Catch ex As Exception

            Return "00000000000000"

        End Try
    End Function

    ''' <summary>
    ''' Contar os Caracteres.
    ''' </summary>
    Public Function ContarCaracteres(Caractere As String, Cadeia As String) As Integer

        Dim Contador As Integer = 0

        ' A Caractere longer than one character never matches, so the count stays 0; ('a',
        ' 'banana') gives 3.
        For Each Letra As Char In Cadeia.ToCharArray()
            If Caractere = Letra.ToString() Then
                Contador = Contador + 1
            End If
        Next

        Return Contador
    End Function

    ''' <summary>
    ''' Caso a Empresa Retorne um Erro, significa que é uma Empresa nova, pois não a Registros desta.
    ''' </summary>
    Public Function EmpresaNova(CNPJ) As Boolean
        Try
            ' Existence is inferred from failure: if Rows(0) or any earlier step throws, the
            ' company counts as new.
            RecebeSQL("Select * from Empresas WHERE CNPJ = '" & SqlTexto(CNPJ) & "'")
            Dim CNPJ_Empresa = dt.Rows(0)("CNPJ").ToString
            dt.Clear()
            Return False
        Catch
            Return True
        End Try

    End Function


    ''' <summary>
    ''' Caso o CNPJ não exista, a consulta retorna um erro, significa que o certificado e novo.
    ''' </summary>
    Public Function CertificadoNovo(CNPJ) As Boolean
        Try
            RecebeSQL("Select * from Certificados WHERE CNPJ = '" & SqlTexto(CNPJ) & "'")
            Dim CNPJ_Certificado = dt.Rows(0)("CNPJ").ToString
            dt.Clear()
            Return False
        Catch
            Return True
        End Try

    End Function


    ''' <summary>
    ''' Gerando o Codigo de Chave de Recuperaçao de Senha.
    ''' </summary>
    Public Function GerarCodigo(CNPJ As String, Data As Date) As String
        Try

            ValidadorCnpj = CNPJ
            ' Keeps only the sum of the first two and last two characters as numbers, e.g. 12 + 95
            ' = 107 for 12345678000195; non-digits there throw and lead to the fallback.
            ValidadorCnpj = CInt(Left(ValidadorCnpj, 2)) + CInt(Right(ValidadorCnpj, 2))
            DiaMes = Format(Data, "ddMM")
            Ano = Format(Data, "yyyy")

            ' With DiaMes 1503, Ano 2020 and 107, the sum is 5650: the result is 16950 (sum times
            ' 3), then the two-digit year 20, then 5650, giving 16950205650. A leading zero in
            ' ddMM is lost when stored as Long.
            Return ((DiaMes + (Ano * 2) + ValidadorCnpj) * 3) & Format(Data, "yy") & (DiaMes + (Ano * 2) + ValidadorCnpj)

        Catch ex As Exception

        End Try


        Return "00000000000"

    End Function

    ''' <summary>
    ''' Caso Aja acento, retornara uma letra "_" e dando um erro de autenticao.
    ''' </summary>
    Function VerificarAcentos(textoEntrada As String) As String
        Dim resultado As String = textoEntrada
        ' Both strings hold 63 characters; each character is replaced by the one at the same index
        ' in textoNovo, and punctuation and space become '_'.
        Dim textoOriginal As String = "!#$%" + ChrW(168) + "&*()-?:{}][" + ChrW(196) + ChrW(197) + ChrW(193) + ChrW(194) + ChrW(192) + ChrW(195) + ChrW(228) + ChrW(225) + ChrW(226) + ChrW(224) + ChrW(227) + ChrW(201) + ChrW(202) + ChrW(203) + ChrW(200) + ChrW(233) + ChrW(234) + ChrW(235) + ChrW(232) + ChrW(205) + ChrW(206) + ChrW(207) + ChrW(204) + ChrW(237) + ChrW(238) + ChrW(239) + ChrW(236) + ChrW(214) + ChrW(211) + ChrW(212) + ChrW(210) + ChrW(213) + ChrW(246) + ChrW(243) + ChrW(244) + ChrW(242) + ChrW(245) + ChrW(220) + ChrW(218) + ChrW(219) + ChrW(252) + ChrW(250) + ChrW(251) + ChrW(249) + ChrW(199) + ChrW(231) + " "
        Dim textoNovo As String = "________________AAAAAAaaaaaEEEEeeeeIIIIiiiiOOOOOoooooUUUuuuuCc_"
        For i As Integer = 0 To textoOriginal.Length - 1
            resultado = resultado.Replace(textoOriginal(i).ToString, textoNovo(i).ToString).Trim
        Next
        ' Any replacement or trimming makes the texts differ, so the result is either the
        ' untouched input or the message: 'ana silva' turns into 'ana_silva' and triggers the
        ' message.
        If textoEntrada <> resultado Then
            resultado = "Falha na autenticação. O nome de usuário contém caracteres especiais ou acentos [" & textoEntrada & "]."
        End If
        Return resultado
    End Function

End Module
