Imports System.Collections.Specialized
Imports System.Configuration.Provider
Imports System.IO
Imports Xunit

' Runs Parse inside an ASP.NET application domain, the only place where Mono's
' WebConfigurationManager reads an application's web.config.
Public Class HostedParser
  Inherits MarshalByRefObject

  ''' <summary>
  ''' The call crosses into the hosted application domain through a MarshalByRefObject proxy, so the
  ''' string result and any exception thrown by TraceOutputService.Parse are carried back to the
  ''' calling test.
  ''' </summary>
  Public Function Parse(ByVal text As String) As String
    Return TraceOutputService.Parse(text)
  End Function
End Class

Public Class ProviderTests

  Private Class OtherProvider
    Inherits ProviderBase
  End Class

  ' Top and bottom banner, as StandardTraceOutputProvider writes them around a marker.
  Friend Shared Function Banners() As String()
    ' Wraps a single "|" marker and splits on it, so the two parts are the top and bottom banners.
    ' This holds as long as neither banner itself contains "|".
    Dim p As New StandardTraceOutputProvider()
    p.Initialize(Nothing, New NameValueCollection())
    Return p.PostProcess("|").Split("|"c)
  End Function

  <Fact>
  Public Sub ParseRefusesADefaultProviderThatIsNotConfigured()
    Dim here As String = AppDomain.CurrentDomain.BaseDirectory
    ' Builds a throwaway application folder under the temp path, with both assemblies in bin and
    ' the test's web.config at its root. CreateApplicationHost loads HostedParser from that bin.
    Dim app As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
    Directory.CreateDirectory(Path.Combine(app, "bin"))
    For Each f As String In {"ObtaVoCuttingEdgeMyTracer.dll", "ObtaVoCuttingEdgeMyTracer.Tests.dll"}
      File.Copy(Path.Combine(here, f), Path.Combine(app, "bin", f))
    Next
    File.Copy(Path.Combine(here, "web.config"), Path.Combine(app, "web.config"))
    Dim host As HostedParser = CType(System.Web.Hosting.ApplicationHost.CreateApplicationHost(GetType(HostedParser), "/", app), HostedParser)
    ' The text carries a trace div, so Parse has trace output to hand to a provider. With the
    ' copied web.config, that step must fail with ProviderException.
    Assert.Throws(Of ProviderException)(Function() host.Parse("page<div id=""__asptrace"">x</div>"))
  End Sub

  <Fact>
  Public Sub CollectionRefusesAnotherProviderType()
    Dim c As New TraceOutputProviderCollection()
    ' Only StandardTraceOutputProvider instances are accepted. A ProviderBase of another type is
    ' rejected with ArgumentException.
    Assert.Throws(Of ArgumentException)(Sub() c.Add(New OtherProvider()))
    Dim p As New StandardTraceOutputProvider()
    p.Initialize("std", New NameValueCollection())
    c.Add(p)
    ' Providers are looked up by the name given to Initialize.
    Assert.Same(p, c.Item("std"))
  End Sub

  <Fact>
  Public Sub StandardProviderPutsBannersAroundTheText()
    Dim b As String() = Banners()
    Assert.Contains("MyTracer", b(0))
    Assert.Contains("Cutting Edge", b(1))
    Dim p As New StandardTraceOutputProvider()
    p.Initialize(Nothing, New NameValueCollection())
    Assert.Equal(b(0) & "trace" & b(1), p.PostProcess("trace"))
    Assert.Equal(b(0) & b(1), p.PostProcess(""))
    ' Initializing with a Nothing name gives the default name and the application name "/". Empty
    ' text still gets both banners, back to back.
    Assert.Equal("/", p.ApplicationName)
    Assert.Equal("StandardTraceOutputProvider", p.Name)
  End Sub

End Class
