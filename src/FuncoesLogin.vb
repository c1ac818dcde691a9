''' <summary>
''' A single login operation, Carregar, with the value 0.
''' </summary>
Public Enum FuncoesLogin
    Carregar = 0
End Enum
