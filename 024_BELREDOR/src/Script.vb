Imports System.Web.Script.Serialization
Imports BELREDOR.ValvaTec
Imports BELREDOR.OMLS
Imports BELREDOR.OMUser
Imports BELREDOR.OMUser.Webservice
Imports OM.Packet
Imports OM.Response
Imports OM.RelationParser

#Region "Data"

''' <summary>
''' String constants naming the kinds of condition a workflow can test. NONE is the empty string, so
''' a condition with no type compares equal to it.
''' </summary>
Public Class WorkflowConditionTypes
    Public Const NONE As String = ""
    Public Const API As String = "API"
    Public Const MSGCONTAINS As String = "MSGCONTAINS"
    Public Const OFFLINEUSERS As String = "OFFLINEUSERS"
    Public Const LEAVEREPORT As String = "LEAVEREPORT"
End Class

''' <summary>
''' Describes a web call used as a workflow condition: the url to call, the arguments to send, and
''' how to judge the reply through resulttype, resultkey, resultcondition and resultvalue.
''' </summary>
Public Class WorkflowWebApi
    Public url As String
    Public args As List(Of WorkflowWebApiDetails)
    Public resulttype As String
    Public resultkey As String
    Public resultcondition As String
    Public resultvalue As String
End Class

Public Class WorkflowMessageContainsDetails
    Public type As String
    Public message As String
    Public starttime As String
    Public endtime As String
    Public users As String
End Class

''' <summary>
''' One key and value argument of a WorkflowWebApi call. Each argument carries its own method field.
''' </summary>
Public Class WorkflowWebApiDetails
    Public method As String
    Public key As String
    Public value As String
End Class

''' <summary>
''' HTTP verb names kept as strings. GET is bracketed because it is a Visual Basic keyword.
''' </summary>
Public Class WorkflowConditionMethods
    Public Const [GET] As String = "GET"
    Public Const POST As String = "POST"
    Public Const HEAD As String = "HEAD"
End Class

Public Class WorkflowActionTypes
    Public Const MESSAGE As String = "MESSAGE"
    Public Const TASK As String = "TASK"
End Class

''' <summary>
''' Ways a web call result can be read. STRING is bracketed because String is a Visual Basic
''' keyword.
''' </summary>
Public Class WorkflowAPIResultTypes
    Public Const [STRING] As String = "STRING"
    Public Const JSON As String = "JSON"
End Class

#End Region
