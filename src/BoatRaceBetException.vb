''' <summary>
''' Three exception types each pair a full message, passed to the base Exception, with a separate
''' short message kept in a private field and read back through a function; they differ only by
''' type, so a handler tells them apart by which one was thrown.
''' </summary>
Public Class BoatRaceBetRetryException
    Inherits Exception
    Dim _ShortMessage As String = ""
    Public Sub New(ByVal shortMessage As String, ByVal message As String)
        MyBase.New(message)
        _ShortMessage = shortMessage
    End Sub
    ''' <summary>
    ''' Visual Basic names are case-insensitive, so callers can write this as ShortMessage, the same
    ''' as on the other two types.
    ''' </summary>
    Public Function shortMessage() As String
        Return _ShortMessage
    End Function
End Class
Public Class BoatRaceBetSkipException
    Inherits Exception

    Private _ShortMessage As String = ""

    Public Sub New(pShortMessage As String, pMessage As String)
        MyBase.New(pMessage)
        _ShortMessage = pShortMessage
    End Sub

    Public Function ShortMessage() As String
        Return _ShortMessage
    End Function
End Class
Public Class BoatRaceBetStopException
    Inherits Exception

    Private _ShortMessage As String = ""

    Public Sub New(pShortMessage As String, pMessage As String)
        MyBase.New(pMessage)
        _ShortMessage = pShortMessage
    End Sub

    Public Function ShortMessage() As String
        Return _ShortMessage
    End Function
End Class
