Imports System.Collections.Specialized
Imports System.IO
Imports System.Net
Imports System.Text.RegularExpressions
Imports Xunit

' Runs the README's start command (start.sh) for the HTTP tests, with the part's trace folder set,
' and stops it by its process id when they are done.
Public Class ServerFixture
    Implements IDisposable

    ''' <summary>
    ''' The port is passed to start.sh and used to build BaseUrl, so both always name the same
    ''' server.
    ''' </summary>
    Public Const Port As Integer = 18480
    Public ReadOnly BaseUrl As String = "http://127.0.0.1:" & Port
    Public ReadOnly Repo As String = AppContext.BaseDirectory
    Public ReadOnly WebRoot As String
    ''' <summary>
    ''' Each run gets its own folder, which is given to the server through ScandAllPRO_SPS_trcdir.
    ''' The tests read their trace files from it, and Dispose deletes it.
    ''' </summary>
    Public ReadOnly TraceDir As String = Path.Combine(Path.GetTempPath(), "wps-trace-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly server As Process

    Public Sub New()
        Directory.CreateDirectory(TraceDir)
        Do Until File.Exists(Path.Combine(Repo, "start.sh"))
            ' BaseDirectory ends with a separator, and GetDirectoryName of such a path returns the
            ' same folder. Trimming first makes each pass step up one level, from the test
            ' binaries toward the folder that holds start.sh.
            Repo = Path.GetDirectoryName(Repo.TrimEnd("/"c))
        Loop
        ' UseShellExecute must be False, both to redirect standard output and to pass
        ' EnvironmentVariables to the child process.
        Dim start As New ProcessStartInfo("bash", "start.sh " & Port) With {.WorkingDirectory = Repo, .UseShellExecute = False, .RedirectStandardOutput = True}
        start.EnvironmentVariables("ScandAllPRO_SPS_trcdir") = TraceDir
        server = Process.Start(start)
        ' The loop reads the script's output line by line until the example-page line appears, and
        ' takes WebRoot from the earlier "web root: " line. A Nothing line means the output ended
        ' before that point.
        Do
            Dim line As String = server.StandardOutput.ReadLine()
            If line Is Nothing Then Throw New InvalidOperationException("start.sh stopped before serving")
            ' 10 is the length of "web root: ".
            If line.StartsWith("web root: ") Then WebRoot = line.Substring(10)
            If line.StartsWith("message box example: ") Then Exit Do
        Loop
        ' The announcement can come before the pages answer. The loop polls up to 120 times, one
        ' second apart, and treats a WebException as "not serving yet".
        For attempt As Integer = 1 To 120
            Try
                GetPage("/SSMessage.aspx")
                Exit For
            Catch ex As WebException
                Threading.Thread.Sleep(1000)
            End Try
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The server is stopped by sending it TERM through kill. WaitForExit first waits for kill
        ' itself, then up to 30 seconds for the server to end, and only then is the trace folder
        ' removed.
        Process.Start("kill", "-TERM " & server.Id).WaitForExit()
        server.WaitForExit(30000)
        Directory.Delete(TraceDir, True)
    End Sub

    Public Function GetPage(ByVal pagePath As String) As String
        ' DownloadString throws WebException on a failed connection or an error status. The
        ' constructor's polling relies on this.
        Using client As New WebClient() With {.Encoding = Text.Encoding.UTF8}
            Return client.DownloadString(BaseUrl & pagePath)
        End Using
    End Function

    ' Posts a page's form back as a browser does (hidden, text and chosen values), with the
    ' changes given as name, value pairs: a pressed button, an __EVENTTARGET, typed text.
    Public Function PostBack(ByVal pagePath As String, ByVal html As String, ByVal ParamArray changes() As String) As String
        Dim form As NameValueCollection = FormValues(html)
        ' The changes are read as pairs, name then value. For example, "Box$btnYES", "YES" sets
        ' form("Box$btnYES") = "YES". A name with no value after it throws
        ' IndexOutOfRangeException.
        For i As Integer = 0 To changes.Length - 1 Step 2
            form(changes(i)) = changes(i + 1)
        Next
        Using client As New WebClient() With {.Encoding = Text.Encoding.UTF8}
            ' UploadValues sends a url-encoded POST. The response bytes are decoded as UTF-8, as
            ' GetPage does.
            Return Text.Encoding.UTF8.GetString(client.UploadValues(BaseUrl & pagePath, form))
        End Using
    End Function

    Public Shared Function FormValues(ByVal html As String) As NameValueCollection
        Dim form As New NameValueCollection()
        For Each input As Match In Regex.Matches(html, "<input ([^>]*)>")
            Dim attributes As New Dictionary(Of String, String)
            ' Only double-quoted name="value" attributes are read, and their values are
            ' HTML-decoded. A bare attribute such as checked without a value is not captured.
            For Each attribute As Match In Regex.Matches(input.Groups(1).Value, "(\w+)=""([^""]*)""")
                attributes(attribute.Groups(1).Value) = WebUtility.HtmlDecode(attribute.Groups(2).Value)
            Next
            If Not attributes.ContainsKey("name") Then Continue For
            ' Every named input must carry a type attribute, or the lookup throws
            ' KeyNotFoundException. Inputs of submit and other types are left out, so the only
            ' button sent is the one named in PostBack's changes.
            Select Case attributes("type")
                Case "hidden", "text", "password"
                    form(attributes("name")) = If(attributes.ContainsKey("value"), attributes("value"), "")
                Case "checkbox"
                    ' Like a browser, a checked checkbox is sent as "on" and an unchecked one not
                    ' at all.
                    If attributes.ContainsKey("checked") Then form(attributes("name")) = "on"
            End Select
        Next
        ' The name must be the select's first attribute. Singleline lets . span lines, and the
        ' lazy (.*?) stops at the nearest </select>.
        For Each list As Match In Regex.Matches(html, "<select name=""([^""]*)""[^>]*>(.*?)</select>", RegexOptions.Singleline)
            ' The only option recognized as chosen is written as selected="selected" value="..."
            ' in that order. A list without one adds nothing to the form.
            Dim chosen As Match = Regex.Match(list.Groups(2).Value, "<option selected=""selected"" value=""([^""]*)""")
            If chosen.Success Then form(list.Groups(1).Value) = WebUtility.HtmlDecode(chosen.Groups(1).Value)
        Next
        Return form
    End Function
End Class

''' <summary>
''' All test classes marked &lt;Collection("server")&gt; share one ServerFixture. It is created
''' before the first of them runs and disposed after the last.
''' </summary>
<CollectionDefinition("server")>
Public Class ServerCollection
    Implements ICollectionFixture(Of ServerFixture)
End Class
