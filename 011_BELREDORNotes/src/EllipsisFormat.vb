''' <summary>
''' Used to format ellipsis ('...') string content for paintting on a Form, e.g. for Notifier etc.
''' </summary>
<Flags()> _
Public Enum EllipsisFormat
    ''' <summary>
    ''' Start is 2 and Middle 3, so Middle shares its bits with End Or Start; Path is 4, Word 8.
    ''' </summary>
    None = 0
    ''' <summary>'...' at the End: "The quick brown ..."</summary>
    [End] = 1
    ''' <summary>'...' at the Start: "... brown fox jumps"</summary>
    Start
    ''' <summary>'...' in the Middle: "The quick...fox jumps"</summary>
    Middle
    ''' <summary>'...' both at the Start and End, showing the file name and parent path only</summary>
    Path
    ''' <summary>'...' at a Word boundary near the center: "The quick ... jumps"</summary>
    Word = 8
End Enum
