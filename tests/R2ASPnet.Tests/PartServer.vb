''' <summary>
''' Serves one part with the start command, on its own port and Xvfb display, with a fresh key file,
''' and presses the page's buttons as a user does: the form posted back, each InputBox answered on
''' the display with xdotool.
''' </summary>
Public Class PartServer
    Implements IDisposable

    Public ReadOnly KeyFile As String
    Private ReadOnly url As String
    Private ReadOnly display As String
    Private ReadOnly server As Process
    Private ReadOnly client As New HttpClient With {.Timeout = TimeSpan.FromMinutes(2)}

    Protected Sub New(part As String, port As Integer)
        Dim root = AppContext.BaseDirectory
        Do Until File.Exists(Path.Combine(root, "start"))
            root = Path.GetDirectoryName(root.TrimEnd("/"c))
        Loop
        KeyFile = Path.Combine(Directory.CreateTempSubdirectory().FullName, "key.bin")
        url = $"http://127.0.0.1:{port}/Default.aspx"
        Dim start As New ProcessStartInfo("bash") With {.RedirectStandardOutput = True}
        start.ArgumentList.Add(Path.Combine(root, "start"))
        start.ArgumentList.Add(part)
        start.Environment("PORT") = port.ToString()
        start.Environment("ROCKEY2_KEY") = KeyFile
        start.Environment.Remove("DISPLAY")
        server = Process.Start(start)
        Dim line As String
        Do
            line = server.StandardOutput.ReadLine()
            If line Is Nothing Then Throw New InvalidOperationException($"./start {part} ended")
        Loop Until line.StartsWith("Serving ")
        display = Regex.Match(line, "display (:\d+)").Groups(1).Value
        For attempt = 1 To 120
            Try
                client.GetStringAsync(url).Wait()
                Exit For
            Catch ex As AggregateException When attempt < 120
                Thread.Sleep(1000)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Presses the button and answers its prompts in turn. Returns what the page reports: 001's
    ''' lines written before the form, and 002's List1 items, one a line.
    ''' </summary>
    Public Function Press(button As String, ParamArray answers As String()) As String
        Dim page = client.GetStringAsync(url).Result
        Dim form As New Dictionary(Of String, String) From {{button, button.Substring(3)}}
        For Each field In {"__VIEWSTATE", "__EVENTVALIDATION"}
            form(field) = WebUtility.HtmlDecode(Regex.Match(page, $"id=""{field}"" value=""([^""]*)""").Groups(1).Value)
        Next
        ' A closed dialog can stay drawn on the display, so a prompt is a window not seen before.
        Dim seen = Prompts()
        Dim reply = client.PostAsync(url, New FormUrlEncodedContent(form))
        For Each answer In answers
            Dim prompt As String = Nothing
            Do Until prompt IsNot Nothing
                If reply.IsCompleted Then Throw New Xunit.Sdk.XunitException($"no prompt for ""{answer}"": {Reported(reply)}")
                prompt = Prompts().FirstOrDefault(Function(w) Not seen.Contains(w))
                Thread.Sleep(100)
            Loop
            seen.Add(prompt)
            Thread.Sleep(300)
            Xdotool("type", answer)
            Xdotool("key", "Return")
        Next
        Return Reported(reply)
    End Function

    Private Shared Function Reported(reply As Task(Of HttpResponseMessage)) As String
        Dim html = reply.Result.Content.ReadAsStringAsync().Result
        Dim items = Regex.Matches(html, "<option[^>]*>([^<]*)</option>").Select(Function(m) WebUtility.HtmlDecode(m.Groups(1).Value))
        Return html.Substring(0, html.IndexOf("<!DOCTYPE")) & String.Join(vbLf, items)
    End Function

    Private Function Prompts() As HashSet(Of String)
        Return Xdotool("search", "--onlyvisible", "--name", "Please input").Split(vbLf, StringSplitOptions.RemoveEmptyEntries).ToHashSet()
    End Function

    Private Function Xdotool(ParamArray args As String()) As String
        Dim run As New ProcessStartInfo("xdotool", args) With {.RedirectStandardOutput = True}
        run.Environment("DISPLAY") = display
        Using tool = Process.Start(run)
            Dim output = tool.StandardOutput.ReadToEnd()
            tool.WaitForExit()
            Return output
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Process.Start("kill", {"-TERM", server.Id.ToString()}).WaitForExit()
        server.WaitForExit(30000)
        Directory.Delete(Path.GetDirectoryName(KeyFile), True)
    End Sub
End Class

Public Class Part001 : Inherits PartServer
    Public Sub New()
        MyBase.New("001_R2ASPnet", 8101)
    End Sub
End Class

Public Class Part002 : Inherits PartServer
    Public Sub New()
        MyBase.New("002_R2ASPnet", 8102)
    End Sub
End Class
