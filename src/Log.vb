''' <summary>
''' Appends dated lines to text files in the site's Log folder. It is called inside Catch blocks,
''' so it never throws to its caller: a line that cannot be written is dropped.
''' </summary>
Module Log

    Public Sub Salvar(ByVal Texto As String)
        Gravar("Log", Texto)
    End Sub

    Public Sub Salvar2(ByVal Texto As String)
        Gravar("Log2", Texto)
    End Sub

    Public Sub Salvar(ByVal Nome As String, ByVal Texto As String, ByVal Nivel As Integer)
        Gravar(Nome, "[" & Nivel & "] " & Texto)
    End Sub

    Private Sub Gravar(ByVal Nome As String, ByVal Texto As String)
        Try
            Dim pasta As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Log")
            IO.Directory.CreateDirectory(pasta)
            IO.File.AppendAllText(IO.Path.Combine(pasta, Nome & ".txt"), Date.Now.ToString("dd/MM/yyyy HH:mm:ss") & " - " & Texto & Environment.NewLine)
        Catch ex As Exception
        End Try
    End Sub

End Module
