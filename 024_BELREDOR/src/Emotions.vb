' The rest of class Emotions, whose table of symbols is 002's Emotion.vb (compiled here by link).
Partial Friend NotInheritable Class Emotions

    ''' <summary>
    ''' Each emotion symbol in the message becomes the sprite element that the log style of
    ''' ChatRoomsController draws (span "emotion e_name" holding img "name").
    ''' </summary>
    Public Shared Function ReplaceEmotionSymbolToImage(msg As String) As String
        If String.IsNullOrEmpty(msg) Then Return msg
        For Each e As EmotionInfo In _emotionList
            msg = msg.Replace(e.Symbol, String.Format("<span class='emotion e_{0}'><img class='{0}' title='{1}' /></span>", e.Name, e.Caption))
        Next
        Return msg
    End Function
End Class
