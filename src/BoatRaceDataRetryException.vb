''' <summary>
''' Exception that adds nothing to Exception beyond requiring a message.
''' </summary>
Public Class BoatRaceDataRetryException
    Inherits Exception

    ''' <summary>
    ''' The only constructor, so every instance needs a message.
    ''' </summary>
    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
End Class
