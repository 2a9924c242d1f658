Imports System.Net.Http
Imports System.Net.Sockets
Imports System.Text.RegularExpressions

''' <summary>
''' Installs a fresh MediaWiki (Debian's mediawiki package, sqlite) into a temporary folder, seeds
''' it, serves it with php -S on a free loopback port, runs the command given as arguments with
''' the wiki's address and accounts in environment variables, then stops the wiki and removes it.
''' Seeded: the sysop Admin and the plain user Editor, each with a bot password (appid "ci");
''' Editor's edits of Sandbox (three revisions) and Apple, unpatrolled, then Admin's edit of Sandbox;
''' the page OldName moved to NewName; Protected page protected; Doomed page deleted; the user
''' Vandal blocked for 2 days.
''' </summary>
Module Program
    Private Const MaintenanceDir As String = "/usr/share/mediawiki/maintenance/"
    Private ReadOnly env As New Dictionary(Of String, String)

    Function Main(args As String()) As Integer
        If args.Length = 0 Then
            Console.Error.WriteLine("usage: TestWiki COMMAND [ARGS...]")
            Return 2
        End If
        Dim dir = Path.Combine(Path.GetTempPath(), "testwiki-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(dir, "data"))
        Dim server As Process = Nothing
        Try
            Dim listener As New TcpListener(Net.IPAddress.Loopback, 0)
            listener.Start()
            Dim port = CType(listener.LocalEndpoint, Net.IPEndPoint).Port
            listener.Stop()
            Php("install.php", "--dbtype", "sqlite", "--dbpath", Path.Combine(dir, "data"), "--server", $"http://127.0.0.1:{port}",
                "--scriptpath", "", "--pass", "TestWikiAdmin123", "--confpath", dir, "TestWiki", "Admin")
            env("MW_CONFIG_FILE") = Path.Combine(dir, "LocalSettings.php")
            Seed(dir)
            server = Start($"exec php -S 127.0.0.1:{port} -t /usr/share/mediawiki </dev/null >{Quote(dir & "/server.log")} 2>&1", False)
            env("WIKI_API") = $"http://127.0.0.1:{port}/api.php"
            WaitForServer(env("WIKI_API"))
            Console.WriteLine("Test wiki at " & env("WIKI_API"))
            Dim child = Start(String.Join(" ", args), False)
            child.WaitForExit()
            Return child.ExitCode
        Finally
            If server IsNot Nothing AndAlso Not server.HasExited Then server.Kill()
            Directory.Delete(dir, True)
        End Try
    End Function

    Private Sub Seed(dir As String)
        Php("createAndPromote.php", "Editor", "EditorPass12345")
        Php("createAndPromote.php", "Vandal", "VandalPass12345")
        env("WIKI_SYSOP_BOT") = "Admin@ci"
        env("WIKI_SYSOP_PASSWORD") = BotPassword("Admin")
        env("WIKI_USER_BOT") = "Editor@ci"
        env("WIKI_USER_PASSWORD") = BotPassword("Editor")
        env("WIKI_BLOCKED_USER") = "Vandal"
        Edit(dir, "Admin", "OldName", "A page to move.")
        Edit(dir, "Admin", "Protected page", "A page to protect.")
        Edit(dir, "Admin", "Doomed page", "A page to delete.")
        Edit(dir, "Editor", "Sandbox", "First line.")
        Edit(dir, "Editor", "Sandbox", "First line." & vbLf & "Second line.")
        Edit(dir, "Editor", "Sandbox", "First line." & vbLf & "Changed second line.")
        Edit(dir, "Editor", "Apple", "An apple a day.")
        Edit(dir, "Admin", "Sandbox", "First line." & vbLf & "Changed second line." & vbLf & "Third line.")
        File.WriteAllText(dir & "/move.txt", "OldName|NewName" & vbLf)
        Php("moveBatch.php", "-u", "Admin", "-r", "Seeding", dir & "/move.txt")
        Php("protect.php", "-u", "Admin", "-r", "Seeding", "Protected page")
        File.WriteAllText(dir & "/delete.txt", "Doomed page" & vbLf)
        Php("deleteBatch.php", "-u", "Admin", "-r", "Seeding", dir & "/delete.txt")
        Sh($"echo Vandal | php {MaintenanceDir}blockUsers.php --performer Admin --reason Seeding --expiry '2 days'")
    End Sub

    Private Function BotPassword(user As String) As String
        Dim output = Php("createBotPassword.php", "--appid", "ci", "--grants", "basic,patrol", user)
        Return Regex.Match(output, "password:'([^']+)'").Groups(1).Value
    End Function

    Private Sub Edit(dir As String, user As String, title As String, text As String)
        File.WriteAllText(dir & "/edit.txt", text)
        Sh($"php {MaintenanceDir}edit.php -u {user} -s Seeding {Quote(title)} < {Quote(dir & "/edit.txt")}")
    End Sub

    Private Function Quote(value As String) As String
        Return "'" & value.Replace("'", "'\''") & "'"
    End Function

    Private Function Php(script As String, ParamArray args As String()) As String
        Return Sh("php " & MaintenanceDir & script & " " & String.Join(" ", Array.ConvertAll(args, AddressOf Quote)))
    End Function

    ''' <summary>
    ''' Runs a shell command with the wiki's environment, waits, and returns its output; throws when
    ''' the command fails.
    ''' </summary>
    Private Function Sh(command As String) As String
        Dim p = Start(command, True)
        Dim output = p.StandardOutput.ReadToEnd()
        p.WaitForExit()
        If p.ExitCode <> 0 Then Throw New InvalidOperationException(command & " failed: " & output)
        Return output
    End Function

    ''' <summary>
    ''' Starts a shell command with the wiki's environment; without capture it shares this console.
    ''' </summary>
    Private Function Start(command As String, capture As Boolean) As Process
        Dim info As New ProcessStartInfo("/bin/sh") With {
            .UseShellExecute = False,
            .RedirectStandardOutput = capture,
            .Arguments = "-c " & Chr(34) & command.Replace("\", "\\").Replace(Chr(34), "\" & Chr(34)) & Chr(34)
        }
        For Each pair In env
            info.EnvironmentVariables(pair.Key) = pair.Value
        Next
        Return Process.Start(info)
    End Function

    Private Sub WaitForServer(api As String)
        Using client As New HttpClient
            For attempt = 1 To 50
                Try
                    client.GetStringAsync(api).Wait()
                    Return
                Catch ex As AggregateException
                    Threading.Thread.Sleep(200)
                End Try
            Next
        End Using
        Throw New TimeoutException("The test wiki did not answer at " & api)
    End Sub
End Module
