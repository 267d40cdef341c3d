''' <summary>
''' Registry entry indexes; ProgramCount reuses CurrentVersion's value, 1, so it adds no new index.
''' </summary>
Friend Enum RegistryEnum
    VbaProgram
    CurrentVersion
    ProgramCount = CurrentVersion
End Enum
