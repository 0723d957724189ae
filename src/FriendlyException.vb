''' <summary>
''' Exception whose message is set solely by the caller.
''' </summary>
Public Class FriendlyException
    Inherits Exception
    Public Sub New(message As String)
        MyBase.New(message)
    End Sub
End Class
