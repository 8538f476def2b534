''' <summary>
''' Thin wrapper over My.Application.Log that writes exceptions at Error level and plain messages at
''' Warning unless another level is given.
''' </summary>
Public Class LogHelper

    Public Sub writeError(ByVal ex As System.Exception, Optional ByVal pUserInfo As String = "")

        My.Application.Log.WriteException(ex, TraceEventType.Error, pUserInfo)

    End Sub


    Sub writerDebug(ByVal msg As String, Optional ByVal pTraceEventType As TraceEventType = TraceEventType.Warning)
        My.Application.Log.WriteEntry(msg, pTraceEventType)
    End Sub

End Class
