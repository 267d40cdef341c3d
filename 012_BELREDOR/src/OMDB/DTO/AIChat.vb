' Carries one AI chat configuration (endpoint, key, model, prompt, generation limits and dates) as
' plain properties with no logic.
Namespace OMDB.DTO
Public Class AIChat

#Region "getter setter"
    Public Property AIChatID As Long
    Public Property AIChatName As String = String.Empty
    Public Property ServerUrl As String = String.Empty
    Public Property ApiKey As String = String.Empty
    Public Property ModelName As String = String.Empty
    Public Property SystemPrompt As String = String.Empty
    ''' <summary>
    ''' Nullable so a value can be absent; new instances start at 10, 0.7 and 4096.
    ''' </summary>
    Public Property MaxHistoryMessages As Integer? = 10
    Public Property Temperature As Double? = 0.7
    Public Property MaxTokens As Integer? = 4096
    Public Property ProviderName As String = String.Empty
    Public Property IsActive As Boolean? = True
    Public Property CreatedDate As Date
    Public Property ModifiedDate As Date

#End Region
End Class
End Namespace
