Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports Xunit

' Starts the example site (example/site.sh) for the tests in this class, and stops it after them.
Public Class SiteFixture
  Implements IDisposable

  ''' <summary>
  ''' Both site.sh and the Get URL use this port.
  ''' </summary>
  Public Const Port As Integer = 8095
  Public ReadOnly Example As String

  Public Sub New()
    Dim dir As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
    ' Walks up from the test output folder to the first ancestor holding example/site.sh. The loop
    ' has no other exit.
    Do Until File.Exists(Path.Combine(dir.FullName, "example", "site.sh"))
      dir = dir.Parent
    Loop
    Example = Path.Combine(dir.FullName, "example")
    Site("start")
  End Sub

  Private Sub Site(ByVal command As String)
    ' Runs "bash site.sh <command> <port>" in the example folder and waits for it. A non-zero exit
    ' throws, so a failed start fails construction of the fixture.
    Dim p As Process = Process.Start(New ProcessStartInfo("bash", String.Format("site.sh {0} {1}", command, Port)) With {.WorkingDirectory = Example, .UseShellExecute = False})
    p.WaitForExit()
    If p.ExitCode <> 0 Then Throw New InvalidOperationException("site.sh " & command & " failed")
  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose
    Site("stop")
  End Sub
End Class

Public Class SiteTests
  Implements IClassFixture(Of SiteFixture)

  Private ReadOnly _site As SiteFixture

  ''' <summary>
  ''' xUnit passes one fixture instance, shared by every test in this class.
  ''' </summary>
  Public Sub New(ByVal site As SiteFixture)
    _site = site
  End Sub

  Private Shared Function [Get](ByVal page As String) As String
    ' UTF-8 decoding is what lets the non-ASCII name checked below compare equal.
    Using client As New WebClient() With {.Encoding = System.Text.Encoding.UTF8}
      Return client.DownloadString(String.Format("http://127.0.0.1:{0}/{1}", SiteFixture.Port, page))
    End Using
  End Function

  <Fact>
  Public Sub TracedPageGetsBannersAroundItsTrace()
    Dim b As String() = ProviderTests.Banners()
    Dim html As String = [Get]("Traced.aspx?name=Ann")
    ' pageEnd points just past "</html>". The top banner and trace div must begin exactly there,
    ' so the trace is appended after the page.
    Dim pageEnd As Integer = html.IndexOf("</html>") + "</html>".Length
    Assert.StartsWith("<html>", html.TrimStart())
    Assert.Contains("<p>Hello, Ann</p>", html.Substring(0, pageEnd))
    Assert.Equal(pageEnd, html.IndexOf(b(0) & "<div id=""__asptrace"">"))
    Assert.EndsWith("</div>" & b(1), html)
    ' A non-ASCII name must survive the query string and the response unchanged.
    Dim name As String = ChrW(&H17D) & "ofia"
    Assert.Contains("<p>Hello, " & name & "</p>", [Get]("Traced.aspx?name=" & name))
  End Sub

  <Fact>
  Public Sub UntracedPageComesBackAsWritten()
    Dim written As String = File.ReadAllText(Path.Combine(_site.Example, "Untraced.aspx"))
    ' The response must equal the file's text from "<html>" onward. Whatever precedes it in the
    ' file is not sent, and nothing is appended.
    Assert.Equal(written.Substring(written.IndexOf("<html>")), [Get]("Untraced.aspx"))
  End Sub

End Class
