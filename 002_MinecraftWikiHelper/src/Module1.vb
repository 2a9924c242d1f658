' Holds app-wide state (the wiki client and site, the last IP lookup and a Chrome preference) with
' helpers that parse a URI's query string, open a URL in a browser, and fetch IP info as JSON.
' AppStartProcess may reset UseChromeBrowser, so one Chrome failure turns it off for later calls.
Imports System.Collections.ObjectModel
Imports System.Net.Http
Imports HtmlAgilityPack
Imports Newtonsoft.Json
Imports WikiHelper
Imports WikiHelper.TemplateFormatter

Module Module1

    Public mwClient As WikiClient
    Public mwSite As WikiSite
    Public CurrentIpInfo As IpInfo
    Public UseChromeBrowser As Boolean

    Public ReadOnly Property AppMainWindow As MainWindow
        Get
            Return My.Application.MainWindow
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing when there is no "?" and skips pairs without "=". Values are not
    ''' URL-decoded, and a repeated key makes Dictionary.Add throw. Example: "p?x=1&amp;y" gives {x:
    ''' "1"}.
    ''' </summary>
    Function ParseRelativeUri(u As Uri) As ReadOnlyDictionary(Of String, String)
        If u Is Nothing Then Return Nothing
        Dim uriText As String = u.OriginalString
        Dim idx As Integer = uriText.IndexOf("?"c)
        If idx = -1 Then Return Nothing
        Dim para() As String = uriText.Substring(idx + 1).Split("&"c)
        Dim idx2 As Integer
        Dim dic As New Dictionary(Of String, String)
        For Each item In para
            idx2 = item.IndexOf("="c)
            If idx2 = -1 Then Continue For
            dic.Add(Left(item, idx2), item.Substring(idx2 + 1))
        Next
        Return New ReadOnlyDictionary(Of String, String)(dic)
    End Function

    Sub AppStartProcess(url As String)
        If UseChromeBrowser = False Then
            Process.Start(url)
        Else
            Try
                Process.Start("chrome.exe", url)
            Catch ex As System.ComponentModel.Win32Exception
                My.Log.WriteEntry("没有检测到 Chrome，usechrome选项已关闭。", TraceEventType.Error)
                My.Log.WriteEntry("请确保 Chrome 已正确安装，Chrome 便携版不受支持。不安装在默认路径的 Chrome 可能不受支持。", TraceEventType.Warning)
                UseChromeBrowser = False
                Process.Start(url)
            End Try
        End If
    End Sub

    Async Function GetIpInfo(Optional ipAddress As String = "") As Task(Of IpInfo)
        Dim client As New HttpClient
        Dim str As String
        Try
            ' An empty ipAddress adds no ip parameter to the request.
            str = Await client.GetStringAsync("http://whois.pconline.com.cn/ipJson.jsp?callback=n" & If(ipAddress <> "", "&ip=" & ipAddress, ""))
        Finally
            client.Dispose()
        End Try
        ' These replacements strip the "if(window.n) {n(" ... ");}" callback wrapper, leaving bare
        ' JSON for deserialization.
        str = str.Replace(vbCrLf, "")
        str = str.Replace(");}", "")
        str = str.Replace("if(window.n) {n(", "")
        Return JsonConvert.DeserializeObject(Of IpInfo)(str)
    End Function

End Module
