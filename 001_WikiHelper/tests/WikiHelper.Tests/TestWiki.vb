<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The wiki that the TestWiki program started for this run, read from its environment variables.
''' </summary>
Module TestWiki
    Public ReadOnly Property Api As New Uri(Environment.GetEnvironmentVariable("WIKI_API"))
    Public ReadOnly Property SysopBot As String = Environment.GetEnvironmentVariable("WIKI_SYSOP_BOT")
    Public ReadOnly Property SysopPassword As String = Environment.GetEnvironmentVariable("WIKI_SYSOP_PASSWORD")
    Public ReadOnly Property UserBot As String = Environment.GetEnvironmentVariable("WIKI_USER_BOT")
    Public ReadOnly Property UserPassword As String = Environment.GetEnvironmentVariable("WIKI_USER_PASSWORD")
    Public ReadOnly Property BlockedUser As String = Environment.GetEnvironmentVariable("WIKI_BLOCKED_USER")

    ''' <summary>
    ''' A new client and site, as the app makes them; logged in when a bot is given.
    ''' </summary>
    Public Async Function ConnectAsync(Optional bot As String = Nothing, Optional password As String = Nothing) As Task(Of WikiSite)
        Dim site = Await WikiSite.CreateAsync(New WikiClient(), Api)
        If bot IsNot Nothing Then Await site.LoginAsync(bot, password)
        Return site
    End Function
End Module
