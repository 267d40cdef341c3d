''' <summary>
''' Holds a fixed in-memory table of 49 text emoticons and answers lookups between their names,
''' typed symbols and numeric indexes. The shared constructor fills the private list once, before
''' any shared member is first used, so callers never need to initialise it. Each lookup is a LINQ
''' scan over the list in insertion order that returns the first match, or Nothing when none
''' matches. EmotionInfo is the plain record each entry is stored as.
''' </summary>
Friend NotInheritable Class Emotions

    ''' <summary>
    ''' Only the shared constructor adds to this list, and the order of the Add calls is the order
    ''' each lookup scans, which decides the winner if two entries ever share a key.
    ''' </summary>
    Private Shared _emotionList As List(Of EmotionInfo)

    ''' <summary>
    ''' Index runs 1 to 49 without gaps, and every Name and every Symbol is distinct, so each lookup
    ''' by those keys matches at most one entry.
    ''' </summary>
    Shared Sub New()

        _emotionList = New List(Of EmotionInfo)
        ' Captions are never searched; "Smile" appears on both index 1 and index 49, which differ
        ' by Name and Symbol.
        _emotionList.Add(New EmotionInfo() With {.Index = 1, .Name = "smile", .Caption = "Smile", .Symbol = ":)"})
        _emotionList.Add(New EmotionInfo() With {.Index = 2, .Name = "very_happy", .Caption = "Very Happy", .Symbol = "(VH)"})
        _emotionList.Add(New EmotionInfo() With {.Index = 3, .Name = "baring_teeth", .Caption = "Baring Teeth", .Symbol = "(BT)"})
        _emotionList.Add(New EmotionInfo() With {.Index = 4, .Name = "winking", .Caption = "Winking", .Symbol = "(WK)"})
        _emotionList.Add(New EmotionInfo() With {.Index = 5, .Name = "shocked", .Caption = "Shocked", .Symbol = "(SH)"})
        _emotionList.Add(New EmotionInfo() With {.Index = 6, .Name = "omg", .Caption = "OMG", .Symbol = "-t)"})
        _emotionList.Add(New EmotionInfo() With {.Index = 7, .Name = "tonque_out", .Caption = "Tonque Out", .Symbol = ":p"})
        _emotionList.Add(New EmotionInfo() With {.Index = 8, .Name = "nerd", .Caption = "Nerd", .Symbol = ":w)"})
        _emotionList.Add(New EmotionInfo() With {.Index = 9, .Name = "angry", .Caption = "Angry", .Symbol = "(AN)"})
        _emotionList.Add(New EmotionInfo() With {.Index = 10, .Name = "ashamed", .Caption = "Ashamed", .Symbol = "(AH)"})
        _emotionList.Add(New EmotionInfo() With {.Index = 11, .Name = "i_dont_know", .Caption = "I dont know", .Symbol = ":^)"})
        _emotionList.Add(New EmotionInfo() With {.Index = 12, .Name = "confused", .Caption = "Confused", .Symbol = ":-s"})
        _emotionList.Add(New EmotionInfo() With {.Index = 13, .Name = "crying", .Caption = "Crying", .Symbol = ":')"})
        _emotionList.Add(New EmotionInfo() With {.Index = 14, .Name = "sad", .Caption = "Sad", .Symbol = ":("})
        _emotionList.Add(New EmotionInfo() With {.Index = 15, .Name = "dont_tell_anyone", .Caption = "Dont tell anyone", .Symbol = ":-#"})
        _emotionList.Add(New EmotionInfo() With {.Index = 16, .Name = "bye", .Caption = "Bye", .Symbol = "(B)"})
        _emotionList.Add(New EmotionInfo() With {.Index = 17, .Name = "thinking", .Caption = "Thinking", .Symbol = "*-)"})
        _emotionList.Add(New EmotionInfo() With {.Index = 18, .Name = "sorry", .Caption = "Sorry", .Symbol = ":s)"})
        _emotionList.Add(New EmotionInfo() With {.Index = 19, .Name = "sleepy", .Caption = "Sleepy", .Symbol = "|-)"})
        _emotionList.Add(New EmotionInfo() With {.Index = 20, .Name = "sick", .Caption = "Sick", .Symbol = "+o("})
        _emotionList.Add(New EmotionInfo() With {.Index = 21, .Name = "cool", .Caption = "Cool", .Symbol = "(C)"})
        _emotionList.Add(New EmotionInfo() With {.Index = 22, .Name = "angel", .Caption = "Angel", .Symbol = "-c)"})
        _emotionList.Add(New EmotionInfo() With {.Index = 23, .Name = "devil", .Caption = "Devil", .Symbol = "(D)"})
        _emotionList.Add(New EmotionInfo() With {.Index = 24, .Name = "party", .Caption = "Party", .Symbol = ":o)"})
        ' Only indexes 25 to 27 set IsBig; every other entry keeps the Boolean default False.
        _emotionList.Add(New EmotionInfo() With {.Index = 25, .Name = "whistle", .Caption = "Whistle", .Symbol = ";w)", .IsBig = True})
        _emotionList.Add(New EmotionInfo() With {.Index = 26, .Name = "brb", .Caption = "BRB", .Symbol = "(BRB)", .IsBig = True})
        _emotionList.Add(New EmotionInfo() With {.Index = 27, .Name = "secret", .Caption = "Secret", .Symbol = ":-*", .IsBig = True})
        _emotionList.Add(New EmotionInfo() With {.Index = 28, .Name = "headache", .Caption = "Headache", .Symbol = "-h)"})
        _emotionList.Add(New EmotionInfo() With {.Index = 29, .Name = "gift", .Caption = "Gift", .Symbol = "(GF)"})
        _emotionList.Add(New EmotionInfo() With {.Index = 30, .Name = "birthday_cake", .Caption = "Birthday Cake", .Symbol = "(^)"})
        _emotionList.Add(New EmotionInfo() With {.Index = 31, .Name = "heart", .Caption = "Heart", .Symbol = "(L)"})
        _emotionList.Add(New EmotionInfo() With {.Index = 32, .Name = "broken_heart", .Caption = "Broken Heart", .Symbol = "(U)"})
        _emotionList.Add(New EmotionInfo() With {.Index = 33, .Name = "star", .Caption = "Star", .Symbol = "(*)"})
        _emotionList.Add(New EmotionInfo() With {.Index = 34, .Name = "clock", .Caption = "Clock", .Symbol = "(O)"})
        _emotionList.Add(New EmotionInfo() With {.Index = 35, .Name = "coffee", .Caption = "Coffee", .Symbol = "(CF)"})
        _emotionList.Add(New EmotionInfo() With {.Index = 36, .Name = "food", .Caption = "Food", .Symbol = "PL)"})
        _emotionList.Add(New EmotionInfo() With {.Index = 37, .Name = "money", .Caption = "Money", .Symbol = "($)"})
        _emotionList.Add(New EmotionInfo() With {.Index = 38, .Name = "clapping_hands", .Caption = "Clapping Hands", .Symbol = "(H5)"})
        _emotionList.Add(New EmotionInfo() With {.Index = 39, .Name = "fingers_crossed", .Caption = "Fingers Crossed", .Symbol = "(YN)"})
        _emotionList.Add(New EmotionInfo() With {.Index = 40, .Name = "snail", .Caption = "Snail", .Symbol = "(SN)"})
        _emotionList.Add(New EmotionInfo() With {.Index = 41, .Name = "rose", .Caption = "Rose", .Symbol = "(F)"})
        _emotionList.Add(New EmotionInfo() With {.Index = 42, .Name = "wilted_rose", .Caption = "Wilted Rose", .Symbol = "(W)"})
        _emotionList.Add(New EmotionInfo() With {.Index = 43, .Name = "play", .Caption = "Play", .Symbol = "(SO)"})
        _emotionList.Add(New EmotionInfo() With {.Index = 44, .Name = "idea", .Caption = "Idea", .Symbol = "-i)"})
        _emotionList.Add(New EmotionInfo() With {.Index = 45, .Name = "beer", .Caption = "Beer", .Symbol = "(BR)"})
        _emotionList.Add(New EmotionInfo() With {.Index = 46, .Name = "phone", .Caption = "Phone", .Symbol = "(P)"})
        _emotionList.Add(New EmotionInfo() With {.Index = 47, .Name = "thumbs_up", .Caption = "Thumbs Up", .Symbol = "(Y)"})
        _emotionList.Add(New EmotionInfo() With {.Index = 48, .Name = "thumbs_down", .Caption = "Thumbs Down", .Symbol = "(N)"})
        ' A new entry needs the next Index (50) and an unused Name and Symbol, or the by-name and
        ' by-symbol lookups return only whichever was added first.
        _emotionList.Add(New EmotionInfo() With {.Index = 49, .Name = "smile2", .Caption = "Smile", .Symbol = ":-)"})
    End Sub

    ''' <summary>
    ''' For example "heart" gives "(L)"; an unknown or Nothing name gives Nothing, not "".
    ''' </summary>
    Public Shared Function GetEmotionSymbol(ByVal name As String) As String
        Return (From e As EmotionInfo In _emotionList Where e.Name = name Select e.Symbol).FirstOrDefault()
    End Function

    ''' <summary>
    ''' Reverse of GetEmotionSymbol: "(L)" gives "heart". The whole string must equal one symbol, so
    ''' a message containing a symbol does not match.
    ''' </summary>
    Public Shared Function GetEmotionName(ByVal symbol As String) As String
        Return (From e As EmotionInfo In _emotionList Where e.Symbol = symbol Select e.Name).FirstOrDefault()
    End Function

    ''' <summary>
    ''' For example 31 gives "heart"; values outside 1 to 49 give Nothing.
    ''' </summary>
    Public Shared Function GetEmotionName(ByVal index As Short) As String
        Return (From e As EmotionInfo In _emotionList Where e.Index = index Select e.Name).FirstOrDefault()
    End Function

    ''' <summary>
    ''' Returns the shared entry itself, e.g. 25 gives whistle with IsBig True; changing its fields
    ''' changes every later lookup.
    ''' </summary>
    Public Shared Function GetEmotion(ByVal index As Short) As EmotionInfo
        Return (From e As EmotionInfo In _emotionList Where e.Index = index).FirstOrDefault()
    End Function


End Class

''' <summary>
''' Being a class, each instance is shared by reference between the list and GetEmotion callers.
''' </summary>
Friend NotInheritable Class EmotionInfo

    ''' <summary>
    ''' Short, to match the Short parameters of the index lookups.
    ''' </summary>
    Public Index As Short
    Public Name As String
    Public Caption As String
    Public Symbol As String
    Public IsBig As Boolean

End Class
