''' <summary> The Interface will provide the Controls Access to Whatever Parent needs to use it.  Like scrollbars. </summary>
Public Interface ISlimScrollHost
    ReadOnly Property ScrollContentHeight() As Integer
    ReadOnly Property ScrollViewHeight() As Integer
    ''' <summary>
    ''' Writable so the scrollbar can move the content.
    ''' </summary>
    Property ScrollOffset() As Integer
    ''' <summary>
    ''' Raise whenever ScrollOffset changes so the scrollbar stays in sync.
    ''' </summary>
    Event ScrollOffsetChanged As System.EventHandler
End Interface
