''' <summary>
''' Declares a class visible only within its assembly that cannot be inherited and has no members.
''' </summary>
Friend NotInheritable Class GraphicsHelper

End Class
