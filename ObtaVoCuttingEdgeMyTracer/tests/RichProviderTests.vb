Imports System.Collections.Specialized
Imports Xunit

Public Class RichProviderTests

  ' ASP.NET's trace layout: a prefix, one table per section headed <h3><b>Name</b></h3>, the
  ' signature, then "</span></div>" and four more characters.
  Private Shared Function Section(ByVal name As String) As String
    ' The section name appears in the h3 header and again in the single body row, so a test can
    ' tell whether a section's body survived.
    Return "<table cellspacing=""0"" style=""width:100%""><tr><th><h3><b>" & name & "</b></h3></th></tr><tr><td>" & name & " row</td></tr></table>"
  End Function

  ''' <summary>
  ''' Three sections and the signature. The trailing vbCrLf &amp; vbCrLf supplies the four
  ''' characters after "&lt;/span&gt;&lt;/div&gt;".
  ''' </summary>
  Private Shared ReadOnly Trace As String = "<div id=""__asptrace""><span class=""tracecontent"">" & _
    Section("Request Details") & Section("Trace Information") & Section("Control Tree") & _
    "<br/>Version signature</span></div>" & vbCrLf & vbCrLf

  Private Shared Function Provider(ByVal sections As String, ByVal collapseAll As String) As RichTraceOutputProvider
    Dim config As New NameValueCollection()
    ' A Nothing argument leaves its key out of the config, so the provider's own default applies.
    If sections IsNot Nothing Then config("sections") = sections
    If collapseAll IsNot Nothing Then config("collapseAll") = collapseAll
    Dim p As New RichTraceOutputProvider()
    p.Initialize(Nothing, config)
    Return p
  End Function

  <Fact>
  Public Sub KeepsTheChosenSectionsWithScriptAndButtons()
    ' Section names are given without spaces and separated by commas. "Request Details" is matched
    ' by "RequestDetails", and the same spaceless form becomes the table and button ids.
    Dim output As String = Provider("RequestDetails, ControlTree", Nothing).PostProcess(Trace)
    Dim b As String() = ProviderTests.Banners()
    Assert.StartsWith("<script type=""text/javascript"">", output)
    Assert.Contains("function Toggle(showInfo, tableName, buttonName)", output)
    ' The script comes first, then a newline, the top banner and the original trace div.
    Assert.Contains("</script>" & Environment.NewLine & b(0) & "<div id=""__asptrace""><span class=""tracecontent"">", output)
    ' The four characters after "</span></div>" are gone, and the bottom banner follows directly.
    Assert.EndsWith("<br/>Version signature</span></div>" & b(1), output)
    Assert.Contains("id=""RequestDetails_Button""", output)
    Assert.Contains("value=""[ Control Tree ]""", output)
    Assert.Contains("<table name=""ControlTree"" ID=""ControlTree""", output)
    ' Trace Information is not in the chosen list, so its id and its body row are both dropped.
    Assert.DoesNotContain("TraceInformation", output)
    Assert.DoesNotContain("Trace Information row", output)
    ' Each section's toggle button is written before the table it controls.
    Assert.True(output.IndexOf("RequestDetails_Button") < output.IndexOf("ID=""RequestDetails"""))
  End Sub

  <Fact>
  Public Sub CollapseAllFlipsTheFirstDisplayAndTheToggleArguments()
    Dim shown As String = Provider(Nothing, Nothing).PostProcess(Trace)
    Assert.Contains("Trace Information row", shown)
    ' By default, each button is hidden and calls Toggle(true, ...), while its table is shown and
    ' calls Toggle(false, ...).
    Assert.Contains("style=""display:none;width:100%;font-weight:700;font-family:verdana;border:outset 2px;"" onclick=""Toggle(true, 'RequestDetails', 'RequestDetails_Button')""", shown)
    Assert.Contains("onclick=""Toggle(false, 'RequestDetails', 'RequestDetails_Button')""  cellspacing=""0"" style=""display:;width:100%""", shown)

    Dim collapsed As String = Provider(Nothing, "true").PostProcess(Trace)
    ' collapseAll "true" swaps both display values and both Toggle flags.
    Assert.Contains("style=""display:;width:100%;font-weight:700;font-family:verdana;border:outset 2px;"" onclick=""Toggle(false, 'RequestDetails', 'RequestDetails_Button')""", collapsed)
    Assert.Contains("onclick=""Toggle(true, 'RequestDetails', 'RequestDetails_Button')""  cellspacing=""0"" style=""display:none;width:100%""", collapsed)
  End Sub

  <Fact>
  Public Sub EmptyTraceGivesEmptyStringAndUnknownSectionThrows()
    ' Unlike the standard provider, empty input yields an empty string with no banners.
    Assert.Equal(String.Empty, Provider(Nothing, Nothing).PostProcess(""))
    ' An unknown section name is rejected in Initialize, before any PostProcess call.
    Assert.Throws(Of ArgumentException)(Sub() Provider("RequestDetails, NoSuchSection", Nothing))
  End Sub

  <Fact>
  Public Sub EachCallWritesOnlyItsOwnTrace()
    Dim p As RichTraceOutputProvider = Provider(Nothing, Nothing)
    Dim noTable As String = "<div id=""__asptrace"">no table</div>"
    Dim withoutTable As String = p.PostProcess(noTable)
    p.PostProcess(Trace)
    ' The table-less trace must give the same output before and after a full trace is processed.
    ' This shows nothing from an earlier call carries into a later one.
    Assert.Equal(withoutTable, p.PostProcess(noTable))

    ' The service hands every request to the same provider, at the same time.
    Dim other As String = Trace.Replace("Control Tree", "Form Collection")
    ' The expected outputs are computed one at a time first. Then 400 parallel calls, alternating
    ' between the two traces, must each reproduce their own result exactly.
    Dim expected As String() = {p.PostProcess(Trace), p.PostProcess(other)}
    System.Threading.Tasks.Parallel.For(0, 400, Sub(i) Assert.Equal(expected(i Mod 2), p.PostProcess(If(i Mod 2 = 0, Trace, other))))
  End Sub

End Class
