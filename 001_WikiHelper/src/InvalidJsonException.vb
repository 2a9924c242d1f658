''' <summary>
''' Thrown by <see cref="WikiClient"/> when an answer is not valid JSON.
''' </summary>
<Serializable()> Public Class InvalidJsonException
    Inherits Exception
    Public Sub New(message As String)
        MyBase.New(message)
    End Sub
End Class
