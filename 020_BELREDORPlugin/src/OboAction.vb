' Turns a serialized reply string into plain text or an HTML fragment, chosen by the reply ID.
' GetOboChatMessage deserializes through Func.ToClassObject, into OboDataMessageMaster for "102"
' or OboMatchLogDetails for "103", and then returns a text field or hands the object to
' GetMessageHTML or GetMatchLogHTML. The methods keep no shared state, and each one logs
' exceptions to DebugLog and then returns Nothing.
Imports System.Net
Imports Newtonsoft.Json
Imports OM.Packet

Namespace BELREDOR.Plugin
''' <summary>
''' Shape of a "102" reply: r is the text shown, e set to "true" hides source badges, and either
''' list x or the single fields s, f and t feed the badges.
''' </summary>
Public Class OboDataMessageMaster
    Public Property r As String
    Public Property m As String
    Public Property x As List(Of OboSourceDetailsArg)
    Public Property e As String
    Public Property s As String
    Public Property i As String
    Public Property d As String
    Public Property f As String
    Public Property o As String
    Public Property t As String
End Class

Public Class OboDataMessageDetails
    Inherits OboDataMessageMaster

    Public Property k As String
    Public Property p As String

End Class

''' <summary>
''' Shape of a "103" reply; each entry in r becomes one row in GetMatchLogHTML, while the plain form
''' keeps only the first entry's m.
''' </summary>
Public Class OboMatchLogDetails
    Public Property r As List(Of OboMatchLogArgs)
    Public Property m As String
    Public Property [error] As String
End Class

Public Class OboMatchLogArgs
    Public Property m As String
    Public Property i As String
    Public Property d As String
End Class

''' <summary>
''' One entry of OboDataMessageMaster.x; s picks the badge image, f gives the caption for drive
''' sources and t for note sources.
''' </summary>
Public Class OboSourceDetailsArg
    Public Property s As String
    Public Property i As String
    Public Property d As String
    Public Property f As String
    Public Property o As String
    Public Property t As String
End Class

''' <summary>
''' Values matched against the s fields; FILE has no case in GetMessageHTML, so a file source gets a
''' badge with empty image and caption.
''' </summary>
Public Class SourceType
    Public Const LOG As String = "log"
    Public Const DRIVE As String = "drive"
    Public Const NOTE As String = "note"
    Public Const MODEL As String = "model"
    Public Const FILE As String = "file"
End Class

Public Class OboActions
    ''' <summary>
    ''' Returns Object because no return type is declared; an ID other than "102" or "103" yields an
    ''' empty string, and the image arguments matter only when isPlain is False.
    ''' </summary>
    Public Shared Function GetOboChatMessage(msg As String, replyID As String, Optional isPlain As Boolean = False, Optional driveImg As String = "", Optional logImg As String = "", Optional llmImg As String = "", Optional noteImg As String = "")
        Try
            Dim replyMessage As String = String.Empty
            Select Case replyID
                Case "102"
                    Dim messageDetails As OboDataMessageMaster = Func.ToClassObject(Of OboDataMessageMaster)(msg)
                    If isPlain Then
                        replyMessage = messageDetails.r
                    Else
                        replyMessage = GetMessageHTML(messageDetails.r, messageDetails, driveImg, logImg, llmImg, noteImg)
                    End If

                Case "103"
                    Dim matchLogs As OboMatchLogDetails = Func.ToClassObject(Of OboMatchLogDetails)(msg)
                    If matchLogs IsNot Nothing Then
                        If isPlain Then
                            ' With three entries, the plain reply is just r(0).m; an empty list
                            ' leaves the reply empty.
                            If matchLogs.r.Count > 0 Then
                                replyMessage = matchLogs.r(0).m
                            End If
                        Else
                            replyMessage = GetMatchLogHTML(matchLogs)
                        End If
                    End If

            End Select

            Return replyMessage
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Function


    ''' <summary>
    ''' Wraps the message in a pre block, then, unless e is "true", appends one badge per x entry,
    ''' or a single badge from s when x is Nothing and s is non-empty.
    ''' </summary>
    Private Shared Function GetMessageHTML(message As String, Optional dataMsg As OboDataMessageMaster = Nothing, Optional driveImg As String = "", Optional logImg As String = "", Optional llmImg As String = "", Optional noteImg As String = "")
        Dim htmlBuilder As New Text.StringBuilder
        Try

            Dim sourceImgsrc As String = String.Empty
            Dim sourceDetails As String = String.Empty
            Dim sourceName As String = String.Empty
            Dim isFromData As Boolean
            If dataMsg IsNot Nothing Then
                ' Lower-cased first, so "True" or "TRUE" also count; an empty or missing e leaves
                ' badges on.
                If Not String.IsNullOrEmpty(dataMsg.e) AndAlso dataMsg.e.ToLower.Equals("true") Then
                    isFromData = True
                End If
            End If

            With htmlBuilder
                .Append("<pre>")
                .Append(WebUtility.HtmlEncode(message))
                .Append("</pre>")

                If dataMsg IsNot Nothing AndAlso Not isFromData Then

                    If dataMsg.x IsNot Nothing Then
                        ' The counter only marks the first badge for margin-left-0; with two
                        ' entries the classes are "source  margin-left-0" and "source ".
                        Dim sctr As Int16 = 0

                        For Each src As OboSourceDetailsArg In dataMsg.x

                            Dim sourceClass As String = String.Empty
                            If sctr = 0 Then
                                sourceClass = " margin-left-0"
                            End If
                            sourceImgsrc = String.Empty
                            sourceDetails = String.Empty

                            ' Only drive and note sources get a caption; log and model show the
                            ' image alone, and any other value leaves image and caption empty.
                            Select Case src.s
                                Case SourceType.DRIVE
                                    sourceImgsrc = driveImg
                                    sourceDetails = src.f
                                Case SourceType.LOG
                                    sourceImgsrc = logImg
                                Case SourceType.MODEL
                                    sourceImgsrc = llmImg
                                Case SourceType.NOTE
                                    sourceImgsrc = noteImg
                                    sourceDetails = src.t
                                    sourceName = SourceType.NOTE

                            End Select
                            .Append(String.Format("<div class='source {0}'><img src='{1}' title='Source: {2}' />&nbsp;{3}</div>", sourceClass, sourceImgsrc, WebUtility.HtmlEncode(src.s), WebUtility.HtmlEncode(sourceDetails)))
                            sctr += 1
                        Next
                    Else
                        If Not String.IsNullOrEmpty(dataMsg.s) Then
                            Select Case dataMsg.s
                                Case SourceType.DRIVE
                                    sourceImgsrc = driveImg
                                    sourceDetails = dataMsg.f
                                Case SourceType.LOG
                                    sourceImgsrc = logImg
                                Case SourceType.MODEL
                                    sourceImgsrc = llmImg
                                Case SourceType.NOTE
                                    sourceImgsrc = noteImg
                                    sourceDetails = dataMsg.t
                                    sourceName = SourceType.NOTE
                            End Select
                            ' Unlike the loop, this badge always has margin-left-0 and puts
                            ' sourceName on the img as a class, which is "note" for note sources
                            ' and empty otherwise.
                            .Append(String.Format("<div class='source margin-left-0'><img class='{0}' src='{1}' title='Source: {2}' />&nbsp;{3}</div>", sourceName, sourceImgsrc, WebUtility.HtmlEncode(dataMsg.s), WebUtility.HtmlEncode(sourceDetails)))
                        End If
                    End If
                End If
            End With
            Return htmlBuilder.ToString

        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Function

    ''' <summary>
    ''' Renders each entry as a msg-row div with the encoded message and its local time; a Nothing
    ''' argument gives an empty string.
    ''' </summary>
    Private Shared Function GetMatchLogHTML(matchLogs As OboMatchLogDetails)
        Try
            If matchLogs Is Nothing Then
                Return String.Empty
            End If

            Dim htmlBuilder As New Text.StringBuilder
            Dim utcCommitDate As Date
            With htmlBuilder
                For Each log As OboMatchLogArgs In matchLogs.r

                    .Append("<div class='msg-row'>")

                    .AppendFormat("<div class='msg_content'>{0}</div>", WebUtility.HtmlEncode(log.m))

                    ' ToLocalTime treats the parsed value as UTC unless its Kind is already Local,
                    ' before Func.ToShortDateTimeFormat formats it.
                    utcCommitDate = Func.ConvertDateString(log.d).ToLocalTime
                    .AppendFormat("<span class='msg-time'>{0}</span>", Func.ToShortDateTimeFormat(utcCommitDate))

                    .Append("</div>")

                Next
            End With

            Return htmlBuilder.ToString

        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Function

End Class
End Namespace
