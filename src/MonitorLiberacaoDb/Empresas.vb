' Maps one row of the SQL Server table [Empresas] to an object with one property per column, keyed
' by CNPJ. The shared SelectCNPJ loads a row into a new instance. The instance method Update
' writes every column except CNPJ from the current object, then reads the same row back into a
' fresh instance. Both open their own connection from ConexaoBD.StringConexao, turn database NULLs
' into empty strings, False or 0 while reading, and close the connection in Finally. A caller can
' fetch with SelectCNPJ, change properties and call Update, whose result shows what the table now
' holds.
Imports System.Data.SqlClient
Imports Newtonsoft.Json

Namespace MonitorLiberacaoDb
''' <summary>
''' Each property name matches a column name in [Empresas], and both methods list the columns by
''' hand. Adding a column therefore means changing the property list, the SELECT text, the UPDATE
''' text, the parameter list and both mapping blocks.
''' </summary>
Public Class Empresas
  ''' <summary>
  ''' Row key: SelectCNPJ filters on it, and Update uses it only in WHERE and never in SET, so an
  ''' update cannot change a row's CNPJ.
  ''' </summary>
  Public Property CNPJ As String
  Public Property Razao As String
  Public Property Fantasia As String
  Public Property Software As String
  ''' <summary>
  ''' Held as a String. The value read is converted to text by implicit conversion and sent back as
  ''' text on update, so its format is whatever that conversion produces. Inclusao, Alteracao and
  ''' UltimoEnvio work the same way.
  ''' </summary>
  Public Property DataBloqueio As String
  Public Property CodigoLiberacao As String
  Public Property LinkBoleto As String
  Public Property Inclusao As String
  Public Property InclusaoUsuario As String
  Public Property Alteracao As String
  Public Property AlteracaoUsuario As String
  ''' <summary>
  ''' Nullable flags like this one come back as False, never Nothing, when the column is NULL. A
  ''' Nothing set by a caller is sent by Update as an empty string.
  ''' </summary>
  Public Property Selecao As Boolean?
  Public Property Cidade As String
  Public Property UF As String
  Public Property Telefone As String
  Public Property Email As String
  Public Property Certificado As String
  Public Property UltimoEnvio As String
  Public Property VersaoSoftware As String
  Public Property ForcarAtualizacao As Boolean?
  Public Property CNPJ_Revenda As String
  Public Property TamanhoBanco As String
  Public Property CaminhoBanco As String
  Public Property Endereco As String
  Public Property Numero As String
  Public Property CEP As String
  Public Property Bairro As String
  Public Property IdSuperLogica As String
  Public Property TefSite As String
  Public Property TefUsuario As String
  Public Property TefSenha As String
  Public Property TefSolucao As String
  Public Property SoftSuperLoja As Boolean?
  Public Property SoftSysPDV As Boolean?
  Public Property SoftTOTVsChef As Boolean?
  Public Property SoftStore As Boolean?
  Public Property SoftTEF As Boolean?
  Public Property Inativo As Boolean?
  Public Property SoftOutros As Boolean?
  Public Property VersaoCliente As String
  Public Property CodigoLiberacaoSL As String
  ''' <summary>
  ''' NULL reads as 0. On update the number is sent as its text, so 10 becomes "10" and Nothing
  ''' becomes an empty string.
  ''' </summary>
  Public Property DiaVencimento As Integer?

  ''' <summary>
  ''' Returns a new Empresas filled from the row whose CNPJ equals the argument. The function name
  ''' doubles as the result variable, so the same object is returned whether the mapping finishes or
  ''' an exception cuts it short. No exception reaches the caller and none is logged here.
  ''' </summary>
  Public Shared Function SelectCNPJ(ByVal cnpj As String) As Empresas

    ' Created before any database work, so a failed open or a missing row still yields a non-null
    ' object whose properties are left Nothing.
    SelectCNPJ = New Empresas

    Dim conn As New SqlConnection(ConexaoBD.StringConexao())
    Dim cmd As New SqlCommand

    cmd.Connection = conn

    ' The mapping below reads by column name, not position, so the order of this list does not
    ' matter, but each name must be present in the result.
    cmd.CommandText = "SELECT [CNPJ], [Razao], [Fantasia], [Software], [DataBloqueio], [CodigoLiberacao], " &
                      "   [LinkBoleto], [Inclusao], [InclusaoUsuario], [Alteracao], [AlteracaoUsuario], [Selecao], " &
                      "   [Cidade], [UF], [Telefone], [Email], [Certificado], [UltimoEnvio], [VersaoSoftware], [ForcarAtualizacao], [CNPJ_Revenda], " &
                      "   [TamanhoBanco], [CaminhoBanco], [Endereco], [Numero], [CEP], [Bairro], [IdSuperLogica], [TefSite], [TefUsuario], " &
                      "   [TefSenha], [TefSolucao], [SoftSuperLoja], [SoftSysPDV], [SoftTOTVsChef], [SoftStore], [SoftTEF], [Inativo], [SoftOutros], " &
                      "   [VersaoCliente], [CodigoLiberacaoSL], [DiaVencimento] " &
                      "FROM [Empresas] " &
                      "WHERE [CNPJ] = @CNPJ;"
    ' A Nothing argument is sent as an empty string, so the query looks for an empty CNPJ instead
    ' of binding a null parameter value.
    cmd.Parameters.AddWithValue("@CNPJ", If(cnpj, String.Empty))

    Try
      conn.Open()
      Dim dr As SqlDataReader = cmd.ExecuteReader
      ' The Boolean result of Read is ignored. When no row matches, the first column access below
      ' throws InvalidOperationException and the Catch returns the object untouched. The caller
      ' then gets an instance whose CNPJ is Nothing, which is how an absent row shows up.
      dr.Read()

      ' Each line turns DBNull into a default. DBNull.Value.ToString() is an empty string, so a
      ' NULL or empty CNPJ becomes String.Empty. Otherwise the raw Object from the reader is
      ' assigned and converted implicitly to the property type, which compiles only with Option
      ' Strict Off.
      SelectCNPJ.CNPJ = If(String.IsNullOrEmpty(dr("CNPJ").ToString()), String.Empty, dr("CNPJ"))
      SelectCNPJ.Razao = If(String.IsNullOrEmpty(dr("Razao").ToString()), String.Empty, dr("Razao"))
      SelectCNPJ.Fantasia = If(String.IsNullOrEmpty(dr("Fantasia").ToString()), String.Empty, dr("Fantasia"))
      SelectCNPJ.Software = If(String.IsNullOrEmpty(dr("Software").ToString()), String.Empty, dr("Software"))
      SelectCNPJ.DataBloqueio = If(String.IsNullOrEmpty(dr("DataBloqueio").ToString()), String.Empty, dr("DataBloqueio"))
      SelectCNPJ.CodigoLiberacao = If(String.IsNullOrEmpty(dr("CodigoLiberacao").ToString()), String.Empty, dr("CodigoLiberacao"))
      SelectCNPJ.LinkBoleto = If(String.IsNullOrEmpty(dr("LinkBoleto").ToString()), String.Empty, dr("LinkBoleto"))
      SelectCNPJ.Inclusao = If(String.IsNullOrEmpty(dr("Inclusao").ToString()), String.Empty, dr("Inclusao"))
      SelectCNPJ.InclusaoUsuario = If(String.IsNullOrEmpty(dr("InclusaoUsuario").ToString()), String.Empty, dr("InclusaoUsuario"))
      SelectCNPJ.Alteracao = If(String.IsNullOrEmpty(dr("Alteracao").ToString()), String.Empty, dr("Alteracao"))
      SelectCNPJ.AlteracaoUsuario = If(String.IsNullOrEmpty(dr("AlteracaoUsuario").ToString()), String.Empty, dr("AlteracaoUsuario"))
      ' Nullable Boolean columns use the same test with False as the default. For example, a NULL
      ' Selecao gives False, while a non-null value is converted to Boolean? from the reader's
      ' Object.
      SelectCNPJ.Selecao = If(String.IsNullOrEmpty(dr("Selecao").ToString()), New Boolean?(False), dr("Selecao"))
      SelectCNPJ.Cidade = If(String.IsNullOrEmpty(dr("Cidade").ToString()), String.Empty, dr("Cidade"))
      SelectCNPJ.UF = If(String.IsNullOrEmpty(dr("UF").ToString()), String.Empty, dr("UF"))
      SelectCNPJ.Telefone = If(String.IsNullOrEmpty(dr("Telefone").ToString()), String.Empty, dr("Telefone"))
      SelectCNPJ.Email = If(String.IsNullOrEmpty(dr("Email").ToString()), String.Empty, dr("Email"))
      SelectCNPJ.Certificado = If(String.IsNullOrEmpty(dr("Certificado").ToString()), String.Empty, dr("Certificado"))
      SelectCNPJ.UltimoEnvio = If(String.IsNullOrEmpty(dr("UltimoEnvio").ToString()), String.Empty, dr("UltimoEnvio"))
      SelectCNPJ.VersaoSoftware = If(String.IsNullOrEmpty(dr("VersaoSoftware").ToString()), String.Empty, dr("VersaoSoftware"))
      SelectCNPJ.ForcarAtualizacao = If(String.IsNullOrEmpty(dr("ForcarAtualizacao").ToString()), New Boolean?(False), dr("ForcarAtualizacao"))
      SelectCNPJ.CNPJ_Revenda = If(String.IsNullOrEmpty(dr("CNPJ_Revenda").ToString()), String.Empty, dr("CNPJ_Revenda"))
      SelectCNPJ.TamanhoBanco = If(String.IsNullOrEmpty(dr("TamanhoBanco").ToString()), String.Empty, dr("TamanhoBanco"))
      SelectCNPJ.CaminhoBanco = If(String.IsNullOrEmpty(dr("CaminhoBanco").ToString()), String.Empty, dr("CaminhoBanco"))
      SelectCNPJ.Endereco = If(String.IsNullOrEmpty(dr("Endereco").ToString()), String.Empty, dr("Endereco"))
      SelectCNPJ.Numero = If(String.IsNullOrEmpty(dr("Numero").ToString()), String.Empty, dr("Numero"))
      SelectCNPJ.CEP = If(String.IsNullOrEmpty(dr("CEP").ToString()), String.Empty, dr("CEP"))
      SelectCNPJ.Bairro = If(String.IsNullOrEmpty(dr("Bairro").ToString()), String.Empty, dr("Bairro"))
      SelectCNPJ.IdSuperLogica = If(String.IsNullOrEmpty(dr("IdSuperLogica").ToString()), String.Empty, dr("IdSuperLogica"))
      SelectCNPJ.TefSite = If(String.IsNullOrEmpty(dr("TefSite").ToString()), String.Empty, dr("TefSite"))
      SelectCNPJ.TefUsuario = If(String.IsNullOrEmpty(dr("TefUsuario").ToString()), String.Empty, dr("TefUsuario"))
      SelectCNPJ.TefSenha = If(String.IsNullOrEmpty(dr("TefSenha").ToString()), String.Empty, dr("TefSenha"))
      SelectCNPJ.TefSolucao = If(String.IsNullOrEmpty(dr("TefSolucao").ToString()), String.Empty, dr("TefSolucao"))
      SelectCNPJ.SoftSuperLoja = If(String.IsNullOrEmpty(dr("SoftSuperLoja").ToString()), New Boolean?(False), dr("SoftSuperLoja"))
      SelectCNPJ.SoftSysPDV = If(String.IsNullOrEmpty(dr("SoftSysPDV").ToString()), New Boolean?(False), dr("SoftSysPDV"))
      SelectCNPJ.SoftTOTVsChef = If(String.IsNullOrEmpty(dr("SoftTOTVsChef").ToString()), New Boolean?(False), dr("SoftTOTVsChef"))
      SelectCNPJ.SoftStore = If(String.IsNullOrEmpty(dr("SoftStore").ToString()), New Boolean?(False), dr("SoftStore"))
      SelectCNPJ.SoftTEF = If(String.IsNullOrEmpty(dr("SoftTEF").ToString()), New Boolean?(False), dr("SoftTEF"))
      SelectCNPJ.Inativo = If(String.IsNullOrEmpty(dr("Inativo").ToString()), New Boolean?(False), dr("Inativo"))
      SelectCNPJ.SoftOutros = If(String.IsNullOrEmpty(dr("SoftOutros").ToString()), New Boolean?(False), dr("SoftOutros"))
      SelectCNPJ.VersaoCliente = If(String.IsNullOrEmpty(dr("VersaoCliente").ToString()), String.Empty, dr("VersaoCliente"))
      SelectCNPJ.CodigoLiberacaoSL = If(String.IsNullOrEmpty(dr("CodigoLiberacaoSL").ToString()), String.Empty, dr("CodigoLiberacaoSL"))
      ' A NULL DiaVencimento reads as 0, so after loading a stored 0 cannot be told apart from a
      ' missing day.
      SelectCNPJ.DiaVencimento = If(String.IsNullOrEmpty(dr("DiaVencimento").ToString()), New Integer?(0), dr("DiaVencimento"))

    Catch ex As Exception
      ' Returning here still runs Finally, so the connection is closed on this path too.
      Return SelectCNPJ
    Finally
      ' Runs after normal completion and after the Catch return alike.
      conn.Close()
    End Try

  End Function

  ''' <summary>
  ''' Writes every property of this instance except CNPJ to the row with this instance's CNPJ. It
  ''' then returns a separate Empresas built from that row as re-read in the same batch, leaving
  ''' this instance unchanged. On any error the exception is logged, and the returned object holds
  ''' whatever was mapped before the error, or Nothing properties if the read never started.
  ''' </summary>
  Public Function Update() As Empresas

    Update = New Empresas

    Dim conn As New SqlConnection(ConexaoBD.StringConexao())
    Dim cmd As New SqlCommand

    cmd.Connection = conn

    ' Two statements run in one command. The UPDATE produces no result set, so the reader's first
    ' result set is the SELECT *, which the mapping reads by column name after the change. If no
    ' row has this CNPJ, nothing is updated and the SELECT is empty, so the first column access
    ' throws and the Catch path is taken.
    cmd.CommandText = "UPDATE [Empresas] SET " &
                     "[Razao] = @Razao, [Fantasia] = @Fantasia, [Software] = @Software, [DataBloqueio] = @DataBloqueio, " &
                     "[CodigoLiberacao] = @CodigoLiberacao, [LinkBoleto] = @LinkBoleto, [Inclusao] = @Inclusao, " &
                     "[InclusaoUsuario] = @InclusaoUsuario, [Alteracao] = @Alteracao, [AlteracaoUsuario] = @AlteracaoUsuario, " &
                     "[Selecao] = @Selecao, [Cidade] = @Cidade, [UF] = @UF, [Telefone] = @Telefone, " &
                     "[Email] = @Email, [Certificado] = @Certificado, [UltimoEnvio] = @UltimoEnvio, [VersaoSoftware] = @VersaoSoftware, " &
                     "[ForcarAtualizacao] = @ForcarAtualizacao, [CNPJ_Revenda] = @CNPJ_Revenda, [TamanhoBanco] = @TamanhoBanco, " &
                     "[CaminhoBanco] = @CaminhoBanco, [Endereco] = @Endereco, [Numero] = @Numero, [CEP] = @CEP, [Bairro] = @Bairro, " &
                     "[IdSuperLogica] = @IdSuperLogica, [TefSite] = @TefSite, [TefUsuario] = @TefUsuario, " &
                     "[TefSenha] = @TefSenha, [TefSolucao] = @TefSolucao, [SoftSuperLoja] = @SoftSuperLoja, [SoftSysPDV] = @SoftSysPDV, " &
                     "[SoftTOTVsChef] = @SoftTOTVsChef, [SoftStore] = @SoftStore, [SoftTEF] = @SoftTEF, [Inativo] = @Inativo, [SoftOutros] = @SoftOutros, " &
                     "[VersaoCliente] = @VersaoCliente, [CodigoLiberacaoSL] = @CodigoLiberacaoSL, [DiaVencimento] = @DiaVencimento " &
                      "WHERE [CNPJ] =  @CNPJ; Select * From Empresas WHERE [CNPJ] =  @CNPJ"

    ' String properties left Nothing are written as empty strings, so Update stores no NULL in
    ' these columns. A column that was NULL and read as String.Empty is saved back as an empty
    ' string.
    cmd.Parameters.AddWithValue("@Razao", If(Razao, String.Empty))
    cmd.Parameters.AddWithValue("@Fantasia", If(Fantasia, String.Empty))
    cmd.Parameters.AddWithValue("@Software", If(Software, String.Empty))
    cmd.Parameters.AddWithValue("@DataBloqueio", If(DataBloqueio, String.Empty))
    cmd.Parameters.AddWithValue("@CodigoLiberacao", If(CodigoLiberacao, String.Empty))
    cmd.Parameters.AddWithValue("@LinkBoleto", If(LinkBoleto, String.Empty))
    cmd.Parameters.AddWithValue("@Inclusao", If(Inclusao, String.Empty))
    cmd.Parameters.AddWithValue("@InclusaoUsuario", If(InclusaoUsuario, String.Empty))
    cmd.Parameters.AddWithValue("@Alteracao", If(Alteracao, String.Empty))
    cmd.Parameters.AddWithValue("@AlteracaoUsuario", If(AlteracaoUsuario, String.Empty))
    ' Nullable flags are sent as text: True becomes "True", False becomes "False", and Nothing
    ' becomes an empty string, because Nullable(Of Boolean).ToString returns an empty string when
    ' there is no value. The server converts the text to the column's type.
    cmd.Parameters.AddWithValue("@Selecao", Selecao.ToString())
    cmd.Parameters.AddWithValue("@Cidade", If(Cidade, String.Empty))
    cmd.Parameters.AddWithValue("@UF", If(UF, String.Empty))
    cmd.Parameters.AddWithValue("@Telefone", If(Telefone, String.Empty))
    cmd.Parameters.AddWithValue("@Email", If(Email, String.Empty))
    cmd.Parameters.AddWithValue("@Certificado", If(Certificado, String.Empty))
    cmd.Parameters.AddWithValue("@UltimoEnvio", If(UltimoEnvio, String.Empty))
    cmd.Parameters.AddWithValue("@VersaoSoftware", If(VersaoSoftware, String.Empty))
    cmd.Parameters.AddWithValue("@ForcarAtualizacao", ForcarAtualizacao.ToString())
    cmd.Parameters.AddWithValue("@CNPJ_Revenda", If(CNPJ_Revenda, String.Empty))
    cmd.Parameters.AddWithValue("@TamanhoBanco", If(TamanhoBanco, String.Empty))
    cmd.Parameters.AddWithValue("@CaminhoBanco", If(CaminhoBanco, String.Empty))
    cmd.Parameters.AddWithValue("@Endereco", If(Endereco, String.Empty))
    cmd.Parameters.AddWithValue("@Numero", If(Numero, String.Empty))
    cmd.Parameters.AddWithValue("@CEP", If(CEP, String.Empty))
    cmd.Parameters.AddWithValue("@Bairro", If(Bairro, String.Empty))
    cmd.Parameters.AddWithValue("@IdSuperLogica", If(IdSuperLogica, String.Empty))
    cmd.Parameters.AddWithValue("@TefSite", If(TefSite, String.Empty))
    cmd.Parameters.AddWithValue("@TefUsuario", If(TefUsuario, String.Empty))
    cmd.Parameters.AddWithValue("@TefSenha", If(TefSenha, String.Empty))
    cmd.Parameters.AddWithValue("@TefSolucao", If(TefSolucao, String.Empty))
    cmd.Parameters.AddWithValue("@SoftSuperLoja", SoftSuperLoja.ToString())
    cmd.Parameters.AddWithValue("@SoftSysPDV", SoftSysPDV.ToString())
    cmd.Parameters.AddWithValue("@SoftTOTVsChef", SoftTOTVsChef.ToString())
    cmd.Parameters.AddWithValue("@SoftStore", SoftStore.ToString())
    cmd.Parameters.AddWithValue("@SoftTEF", SoftTEF.ToString())
    cmd.Parameters.AddWithValue("@Inativo", Inativo.ToString())
    cmd.Parameters.AddWithValue("@SoftOutros", SoftOutros.ToString())
    cmd.Parameters.AddWithValue("@VersaoCliente", If(VersaoCliente, String.Empty))
    cmd.Parameters.AddWithValue("@CodigoLiberacaoSL", If(CodigoLiberacaoSL, String.Empty))
    ' Sent as text the same way: 15 becomes "15" and Nothing becomes an empty string.
    cmd.Parameters.AddWithValue("@DiaVencimento", DiaVencimento.ToString())
    ' Added last, but parameters are bound by name, so its position in the list does not matter. A
    ' Nothing CNPJ targets an empty key.
    cmd.Parameters.AddWithValue("@CNPJ", If(CNPJ, String.Empty))

    Try
      conn.Open()
      Dim dr As SqlDataReader = cmd.ExecuteReader
      ' As in SelectCNPJ, the Read result is ignored, and a missing row surfaces as an exception
      ' on the next line.
      dr.Read()

      ' Uses the same mapping as SelectCNPJ, so the returned copy shows NULLs as empty strings,
      ' False or 0 rather than exactly what was sent.
      Update.CNPJ = If(String.IsNullOrEmpty(dr("CNPJ").ToString()), String.Empty, dr("CNPJ"))
      Update.Razao = If(String.IsNullOrEmpty(dr("Razao").ToString()), String.Empty, dr("Razao"))
      Update.Fantasia = If(String.IsNullOrEmpty(dr("Fantasia").ToString()), String.Empty, dr("Fantasia"))
      Update.Software = If(String.IsNullOrEmpty(dr("Software").ToString()), String.Empty, dr("Software"))
      Update.DataBloqueio = If(String.IsNullOrEmpty(dr("DataBloqueio").ToString()), String.Empty, dr("DataBloqueio"))
      Update.CodigoLiberacao = If(String.IsNullOrEmpty(dr("CodigoLiberacao").ToString()), String.Empty, dr("CodigoLiberacao"))
      Update.LinkBoleto = If(String.IsNullOrEmpty(dr("LinkBoleto").ToString()), String.Empty, dr("LinkBoleto"))
      Update.Inclusao = If(String.IsNullOrEmpty(dr("Inclusao").ToString()), String.Empty, dr("Inclusao"))
      Update.InclusaoUsuario = If(String.IsNullOrEmpty(dr("InclusaoUsuario").ToString()), String.Empty, dr("InclusaoUsuario"))
      Update.Alteracao = If(String.IsNullOrEmpty(dr("Alteracao").ToString()), String.Empty, dr("Alteracao"))
      Update.AlteracaoUsuario = If(String.IsNullOrEmpty(dr("AlteracaoUsuario").ToString()), String.Empty, dr("AlteracaoUsuario"))
      Update.Selecao = If(String.IsNullOrEmpty(dr("Selecao").ToString()), New Boolean?(False), dr("Selecao"))
      Update.Cidade = If(String.IsNullOrEmpty(dr("Cidade").ToString()), String.Empty, dr("Cidade"))
      Update.UF = If(String.IsNullOrEmpty(dr("UF").ToString()), String.Empty, dr("UF"))
      Update.Telefone = If(String.IsNullOrEmpty(dr("Telefone").ToString()), String.Empty, dr("Telefone"))
      Update.Email = If(String.IsNullOrEmpty(dr("Email").ToString()), String.Empty, dr("Email"))
      Update.Certificado = If(String.IsNullOrEmpty(dr("Certificado").ToString()), String.Empty, dr("Certificado"))
      Update.UltimoEnvio = If(String.IsNullOrEmpty(dr("UltimoEnvio").ToString()), String.Empty, dr("UltimoEnvio"))
      Update.VersaoSoftware = If(String.IsNullOrEmpty(dr("VersaoSoftware").ToString()), String.Empty, dr("VersaoSoftware"))
      Update.ForcarAtualizacao = If(String.IsNullOrEmpty(dr("ForcarAtualizacao").ToString()), New Boolean?(False), dr("ForcarAtualizacao"))
      Update.CNPJ_Revenda = If(String.IsNullOrEmpty(dr("CNPJ_Revenda").ToString()), String.Empty, dr("CNPJ_Revenda"))
      Update.TamanhoBanco = If(String.IsNullOrEmpty(dr("TamanhoBanco").ToString()), String.Empty, dr("TamanhoBanco"))
      Update.CaminhoBanco = If(String.IsNullOrEmpty(dr("CaminhoBanco").ToString()), String.Empty, dr("CaminhoBanco"))
      Update.Endereco = If(String.IsNullOrEmpty(dr("Endereco").ToString()), String.Empty, dr("Endereco"))
      Update.Numero = If(String.IsNullOrEmpty(dr("Numero").ToString()), String.Empty, dr("Numero"))
      Update.CEP = If(String.IsNullOrEmpty(dr("CEP").ToString()), String.Empty, dr("CEP"))
      Update.Bairro = If(String.IsNullOrEmpty(dr("Bairro").ToString()), String.Empty, dr("Bairro"))
      Update.IdSuperLogica = If(String.IsNullOrEmpty(dr("IdSuperLogica").ToString()), String.Empty, dr("IdSuperLogica"))
      Update.TefSite = If(String.IsNullOrEmpty(dr("TefSite").ToString()), String.Empty, dr("TefSite"))
      Update.TefUsuario = If(String.IsNullOrEmpty(dr("TefUsuario").ToString()), String.Empty, dr("TefUsuario"))
      Update.TefSenha = If(String.IsNullOrEmpty(dr("TefSenha").ToString()), String.Empty, dr("TefSenha"))
      Update.TefSolucao = If(String.IsNullOrEmpty(dr("TefSolucao").ToString()), String.Empty, dr("TefSolucao"))
      Update.SoftSuperLoja = If(String.IsNullOrEmpty(dr("SoftSuperLoja").ToString()), New Boolean?(False), dr("SoftSuperLoja"))
      Update.SoftSysPDV = If(String.IsNullOrEmpty(dr("SoftSysPDV").ToString()), New Boolean?(False), dr("SoftSysPDV"))
      Update.SoftTOTVsChef = If(String.IsNullOrEmpty(dr("SoftTOTVsChef").ToString()), New Boolean?(False), dr("SoftTOTVsChef"))
      Update.SoftStore = If(String.IsNullOrEmpty(dr("SoftStore").ToString()), New Boolean?(False), dr("SoftStore"))
      Update.SoftTEF = If(String.IsNullOrEmpty(dr("SoftTEF").ToString()), New Boolean?(False), dr("SoftTEF"))
      Update.Inativo = If(String.IsNullOrEmpty(dr("Inativo").ToString()), New Boolean?(False), dr("Inativo"))
      Update.SoftOutros = If(String.IsNullOrEmpty(dr("SoftOutros").ToString()), New Boolean?(False), dr("SoftOutros"))
      Update.VersaoCliente = If(String.IsNullOrEmpty(dr("VersaoCliente").ToString()), String.Empty, dr("VersaoCliente"))
      Update.CodigoLiberacaoSL = If(String.IsNullOrEmpty(dr("CodigoLiberacaoSL").ToString()), String.Empty, dr("CodigoLiberacaoSL"))
      Update.DiaVencimento = If(String.IsNullOrEmpty(dr("DiaVencimento").ToString()), New Integer?(0), dr("DiaVencimento"))


    Catch ex As Exception
      ' The exception is serialized to indented JSON with Newtonsoft and passed to Log.Salvar
      ' along with the text "AM3StoreDb" and 0. SelectCNPJ has no such call, so only update
      ' failures are recorded.
      Log.Salvar("AM3StoreDb", JsonConvert.SerializeObject(ex, Formatting.Indented), 0)
      Return Update
    Finally
      ' Closes the connection on both the normal path and the Catch return, after the reader has
      ' been used.
      conn.Close()
    End Try

  End Function

End Class
End Namespace
