''' <summary>
''' Groups three exception types that pass only a message, and optionally an inner exception that
''' becomes InnerException, on to System.Exception. LostConnectionConfigException accepts only a
''' message; the other two also take an inner exception. disposeMyException takes an exception as
''' its argument.
''' </summary>
Module MyException
    Public Class LostConnectionConfigException
        Inherits System.Exception
        Public Sub New(ByVal pMessage As String)
            MyBase.New(pMessage)
        End Sub
    End Class

    Public Class DataBaseSyncFailedException
        Inherits System.Exception
        Public Sub New(ByVal pMessage As String)
            MyBase.New(pMessage)
        End Sub

        Public Sub New(ByVal pMessage As String, ByVal pExp As Exception)
            MyBase.New(pMessage, pExp)

        End Sub
    End Class


    Public Class DBDisconnectException
        Inherits System.Exception
        Public Sub New(ByVal pMessage As String)
            MyBase.New(pMessage)
        End Sub
        Public Sub New(ByVal pMessage As String, ByVal pExp As Exception)
            MyBase.New(pMessage, pExp)
        End Sub
    End Class



    Public Sub disposeMyException(ByVal pExp As Exception)
    End Sub
End Module
