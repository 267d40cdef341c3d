''' <summary>The log calls of 004's JsonParser.vb, which the server compiles by link for the Obo client.</summary>
Module JsonParserLog
    Sub LogData(ex As Exception)
        Global.BELREDOR.ValvaTec.Func.AppendFile(ex)
    End Sub

    Sub LogData(title As String, ex As Exception)
        Global.BELREDOR.ValvaTec.Func.AppendFile(title, ex)
    End Sub
End Module
