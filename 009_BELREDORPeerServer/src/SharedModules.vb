' BELREDOR.Common.SharedModules, which SSActions imports and no folder holds: the shared helpers of
' BELREDOR.Common.Func (LogData, DeleteFile, BytesToString) by that name.
Namespace Global.BELREDOR.Common
    Friend Class SharedModules
        Inherits Func
    End Class
End Namespace
