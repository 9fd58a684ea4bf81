''' <summary>
''' Distinguishes standard modules (0) from class modules (1) by default numbering.
''' </summary>
Public Enum ModuleType
    ModuleTypeModule
    ModuleTypeClassModule
End Enum
