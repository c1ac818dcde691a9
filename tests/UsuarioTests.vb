''' <summary>
''' Calls WebServiceMonitor in-process for user maintenance and logins. Consultar seeds and reads
''' MonitorLiberacao directly to check what each call wrote. The Site collection fixture starts once
''' and nothing here deletes seeded rows, so each test uses its own names and codes. Passwords go
''' through Cifrar first, as a client would send them, except in the ControleLogin test.
''' </summary>
<Collection("Site")>
Public Class UsuarioTests

    ''' <summary>
    ''' xUnit builds a new class instance for each test, so each test gets its own
    ''' WebServiceMonitor.
    ''' </summary>
    Private ReadOnly monitor As New WebServiceMonitor()

    ''' <summary>
    ''' Looks up a user's Codigo by the stored name. Callers pass the uppercase form because INSERT
    ''' stores names uppercased (bruno becomes BRUNO). Rows(0) throws when no row matches.
    ''' </summary>
    Private Function Codigo(ByVal nome As String) As String
        Return Consultar("SELECT Codigo FROM Usuarios WHERE Nome = '" & nome & "'").Rows(0)(0).ToString()
    End Function

    <Fact>
    Public Sub ControleUsuarioInsertsUpdatesAndDeletes()
        Assert.Equal("ok", monitor.ControleUsuario("INSERT", New Ws_Usuario With {.Nome = "bruno", .Senha = Cifrar("um"), .Revenda = "r1"}).RetornoSQL)
        Dim codigoUsuario As String = Codigo("BRUNO")
        ' The apostrophe in the name checks that quotes survive the SQL the program builds.
        Assert.Equal("ok", monitor.ControleUsuario("UPDATE", New Ws_Usuario With {.Codigo = codigoUsuario, .Nome = "bruno d'silva", .Senha = Cifrar("dois"), .Revenda = "r2"}).RetornoSQL)
        ' Revenda lands in the CNPJ column, uppercased like the name, while the encrypted password
        ' is kept as sent.
        Assert.Equal({"BRUNO D'SILVA", Cifrar("dois"), "R2"}, Consultar("SELECT Nome, Senha, CNPJ FROM Usuarios WHERE Codigo = " & codigoUsuario).Rows(0).ItemArray)
        ' Senha VAZIO leaves the password untouched: the next check still finds Cifrar("dois")
        ' while name and Revenda change.
        Assert.Equal("ok", monitor.ControleUsuario("UPDATE", New Ws_Usuario With {.Codigo = codigoUsuario, .Nome = "bruno s", .Senha = "VAZIO", .Revenda = "r3"}).RetornoSQL)
        Assert.Equal({"BRUNO S", Cifrar("dois"), "R3"}, Consultar("SELECT Nome, Senha, CNPJ FROM Usuarios WHERE Codigo = " & codigoUsuario).Rows(0).ItemArray)
        Assert.Equal("ok", monitor.ControleUsuario("DELETE", New Ws_Usuario With {.Codigo = codigoUsuario}).RetornoSQL)
        Assert.Equal(0, Consultar("SELECT Codigo FROM Usuarios WHERE Codigo = " & codigoUsuario).Rows.Count)
    End Sub

    <Fact>
    Public Sub ControleUsuarioLoginBringsTheAccessLinesAndRefusesAWrongPassword()
        monitor.ControleUsuario("INSERT", New Ws_Usuario With {.Nome = "carla", .Senha = Cifrar("certa"), .Revenda = ""})
        monitor.ControleUsuario("INSERT", New Ws_Usuario With {.Nome = "davi", .Senha = Cifrar("outra"), .Revenda = ""})
        monitor.ControleUsuario("INSERT", New Ws_Usuario With {.Nome = "d'avila", .Senha = Cifrar("aspas"), .Revenda = ""})
        ' Seeds one allowed and one denied access row for CARLA, so the login below can be checked
        ' for returning both.
        Consultar("INSERT INTO Usuarios_Acesso (CodigoUsuario, Tela, Funcao, Permissao) VALUES (" & Codigo("CARLA") & ", 'Empresas', 'Incluir', 1), (" & Codigo("CARLA") & ", 'Empresas', 'Excluir', 0)")

        ' LOGIN reads LoginNome and LoginSenha rather than Nome and Senha, and reports through
        ' LoginRetorno instead of RetornoSQL.
        Dim carla As Ws_Usuario = monitor.ControleUsuario("LOGIN", New Ws_Usuario With {.LoginNome = "CARLA", .LoginSenha = Cifrar("certa"), .LoginMonitor = "m1"})
        Assert.Equal("ok", carla.LoginRetorno)
        ' Each access row comes back as |code|Tela|Funcao|Permissao|, with the bit written as True
        ' or False.
        Assert.Equal({"|" & Codigo("CARLA") & "|Empresas|Incluir|True|", "|" & Codigo("CARLA") & "|Empresas|Excluir|False|"}, carla.UsuarioAcesso)
        Assert.Equal("ok", monitor.ControleUsuario("LOGIN", New Ws_Usuario With {.LoginNome = "DAVI", .LoginSenha = Cifrar("outra")}).LoginRetorno)
        ' A wrong password gives falha rather than an exception.
        Assert.Equal("falha", monitor.ControleUsuario("LOGIN", New Ws_Usuario With {.LoginNome = "DAVI", .LoginSenha = Cifrar("errada")}).LoginRetorno)
        Assert.Equal("ok", monitor.ControleUsuario("LOGIN", New Ws_Usuario With {.LoginNome = "D'AVILA", .LoginSenha = Cifrar("aspas")}).LoginRetorno)
        ' Each DAVI attempt, good or bad, leaves one Usuarios_Log row with its Status. Ordering by
        ' Status puts falha before ok.
        Assert.Equal({"falha", "ok"}, Consultar("SELECT Status FROM Usuarios_Log WHERE Nome = 'DAVI' ORDER BY Status").Rows.Cast(Of DataRow).Select(Function(r) r(0)))
    End Sub

    <Fact>
    Public Sub ControleUsuarioAccessWritesEachPermission()
        ' The made-up user 500 starts with the opposite permissions, so the check below passes
        ' only if ACCESS overwrote both rows.
        Consultar("INSERT INTO Usuarios_Acesso (CodigoUsuario, Tela, Funcao, Permissao) VALUES (500, 'Licencas', 'Ver', 0), (500, 'Licencas', 'Zerar', 1)")
        ' ACCESS reads only UsuarioAcesso, in the same pipe form that LOGIN returns: code, screen,
        ' function, True or False.
        Dim usuario As New Ws_Usuario With {.UsuarioAcesso = {"|500|Licencas|Ver|True|", "|500|Licencas|Zerar|False|"}}
        Assert.Equal("ok", monitor.ControleUsuario("ACCESS", usuario).RetornoSQL)
        ' Ver flips from 0 to True, and Zerar flips from 1 to False.
        Assert.Equal({"Ver True", "Zerar False"}, Consultar("SELECT Funcao, Permissao FROM Usuarios_Acesso WHERE CodigoUsuario = 500 ORDER BY Funcao").Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString() & " " & r(1).ToString()))
    End Sub

    <Fact>
    Public Sub ControleLoginAuthorisesTheRightNameAndPasswordOnly()
        ' Stored with a plain password, so ControleLogin is compared against exactly the text sent
        ' below.
        monitor.ControleUsuario("INSERT", New Ws_Usuario With {.Nome = "elisa", .Senha = "senha-elisa", .Revenda = ""})
        ' The lowercase name still authorises, although INSERT stored ELISA.
        Assert.Equal(StatusLogin.Autorizado, monitor.ControleLogin(New WsLogin With {.Nome = "elisa", .Senha = "senha-elisa"}).StatusLogin)
        Assert.Equal(StatusLogin.Bloqueado, monitor.ControleLogin(New WsLogin With {.Nome = "elisa", .Senha = "errada"}).StatusLogin)
        ' An unknown name is answered with Bloqueado, like a wrong password, not with an error.
        Assert.Equal(StatusLogin.Bloqueado, monitor.ControleLogin(New WsLogin With {.Nome = "ninguem", .Senha = "senha-elisa"}).StatusLogin)
    End Sub

End Class
