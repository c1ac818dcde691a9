''' <summary>
''' Vehicle operations, numbered the same as FuncaoEmpresa, from Listar at 0 to Excluir at 4.
''' </summary>
Public Enum FuncaoVeiculo
    Listar = 0
    Consultar = 1
    Inserir = 2
    Atualizar = 3
    Excluir = 4
End Enum
