Public Class TokenManagerTests
    <Fact>
    Public Async Function EveryTokenTypeRefreshesAndChecksValid() As Task
        Dim site = Await ConnectAsync(SysopBot, SysopPassword)
        For Each type In {WikiTokenType.Csrf, WikiTokenType.Login, WikiTokenType.Patrol, WikiTokenType.UserRights, WikiTokenType.Watch}
            ' The tokens fetched at connect belong to the anonymous session before the login.
            Await site.TokenManager.RefreshTokenAsync(type)
            Assert.True(Await site.TokenManager.CheckTokenAsync(type), type.ToString())
        Next
    End Function
End Class
