''' <summary>
''' Sequence kinds and three sync steps, each numbered from 1.
''' </summary>
Public Enum SequenceType
    NumericToAlpha = 1
    AlphaToNumeric = 2
    AlphaNumeric = 3
    NumericOnly = 4
    AlphaOnly = 5
End Enum

Friend Enum SyncNotesSteps
    STEP1 = 1
    STEP2 = 2
    STEP3 = 3
End Enum
