Namespace Global.TORTERIO.TORTERIOTools
    ''' <summary>
    ''' Messages posted by the checks, kept in order for the host to show.
    ''' </summary>
    Public Class TORTERIOMessaging

        Public Enum MsgTypes
            Information
            All
        End Enum

        Public Shared ReadOnly Messages As New List(Of String)

        ''' <summary>
        ''' Keeps the message, prefixed with its source when one is given. showNow and owner are
        ''' not used here.
        ''' </summary>
        Public Shared Sub MessageAdd2(message As String, source As String, msgType As MsgTypes, showNow As Boolean, owner As Object)
            Messages.Add(If(String.IsNullOrEmpty(source), message, source & ": " & message))
        End Sub

    End Class
End Namespace
