''' <summary>
''' Enumerations list the operations for each kind of record, numbered from zero. The same operation
''' name has different numbers in different enumerations: Consultar is 0, 1 or 1, so values cannot
''' be cast between them.
''' </summary>
Public Enum FuncaoArquivo
    Consultar = 0
    Inserir = 1
    Atualizar = 2
    Excluir = 3
End Enum

Public Enum FuncaoEmpresa
    Listar = 0
    Consultar = 1
    Inserir = 2
    Atualizar = 3
    Excluir = 4
End Enum

Public Enum FuncaoLicenca
    Listar = 0
    Consultar = 1
    Inserir = 2
    Atualizar = 3
    Excluir = 4
    ''' <summary>
    ''' Values from Zerar onward appear only in this enumeration.
    ''' </summary>
    Zerar = 5
    Ativar = 6
    Inativar = 7
    Historico = 8
    LojaInserir = 9
    LojaExcluir = 10
    LojaAtulizar = 11
End Enum

Public Enum FuncaoScript
    Atualizar = 0
    Consultar = 1
End Enum

Public Enum FuncaoLiberacao
    Consultar = 0
    Inserir = 1
    Atualizar = 2
    Excluir = 3
End Enum
