''' <summary>
''' Two login outcomes. Autorizado is 0, which is also the default of an unassigned StatusLogin
''' variable.
''' </summary>
Public Enum StatusLogin
    Autorizado = 0
    Bloqueado = 1
End Enum
