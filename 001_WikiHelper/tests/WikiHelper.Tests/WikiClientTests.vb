Imports System.Collections.ObjectModel

Public Class WikiClientTests
    ''' <summary>
    ''' An empty, read-only parameter set, for calls where only the format and the action are given.
    ''' </summary>
    Private Shared ReadOnly NoParameters As New ReadOnlyDictionary(Of String, String)(New Dictionary(Of String, String))

    <Fact>
    Public Async Function ApiErrorBecomesApiExceptionWithCodeAndText() As Task
        Dim site = Await ConnectAsync(SysopBot, SysopPassword)
        ' The test expects no change with id 99999, so the API answers with error code nosuchrcid;
        ' that code becomes ErrorCode and the message names the id.
        Dim ex = Await Assert.ThrowsAsync(Of ApiException)(Function() site.PatrolAsync(99999))
        Assert.Equal("nosuchrcid", ex.ErrorCode)
        Assert.Contains("99999", ex.Message)
    End Function

    <Fact>
    Public Async Function AnswerThatIsNotJsonThrowsInvalidJsonException() As Task
        Using client As New WikiClient()
            ' index.php answers with an HTML page, so both the GET and the POST answer fail JSON
            ' parsing.
            Dim page As New Uri(Api, "index.php")
            Await Assert.ThrowsAsync(Of InvalidJsonException)(Function() client.GetAsync(page, "html", "view", NoParameters))
            Await Assert.ThrowsAsync(Of InvalidJsonException)(Function() client.PostAsync(page, "html", "view", NoParameters))
        End Using
    End Function
End Class
