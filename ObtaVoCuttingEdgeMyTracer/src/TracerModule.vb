Option Strict On
Imports System.Web

Public Class TracerModule
  Implements System.Web.IHttpModule

  ' The Module name is precious information when
  ' diagnosing the execution flow. We will choose a name
  ' that is unique for each Module within the application
  Public ReadOnly Property ModuleName() As String
    Get
      ' A fixed name, the same for every instance of this module.
      Return "MyTracerModule"
    End Get
  End Property

  ' The Init() routine is the most important section of your
  ' Module code as it allows you to extend the existing
  ' framework and modify the HTTP flow in the most critical
  ' steps

  ' Looking at the Object Browser, you will find a list
  ' of xxxxxxx events in the HttpApplication class
  ' where the "xxxxxx" word is part of a smart, self-explaining
  ' name:

  ' 1. Those events that follow the "Post" prefix
  '    MyTracer involves some "Post" events, typically

  Public Sub Init(ByVal app As System.Web.HttpApplication) Implements IHttpModule.Init

    ' Giving access to the HttpApplication object,
    ' Init() allows you to define the appropriate
    ' entry point for your custom Module.
    ' The events that you bind for your Module
    ' are located as event handlers in the app instance
    ' You will code you own logic in the method body

    AddHandler app.PostRequestHandlerExecute, _
                                                    AddressOf OnPostRequestHandlerExecute
  End Sub

  ''' <summary>
  ''' Nothing to release; the handler is bound per HttpApplication instance.
  ''' </summary>
  Public Sub Dispose() Implements IHttpModule.Dispose

  End Sub

  ''' <summary>
  ''' The filter can be installed after the handler has run because ASP.NET passes buffered output
  ''' through Response.Filter when it flushes, so the page and its trace both go through
  ''' TraceStream.
  ''' </summary>
  Private Sub OnPostRequestHandlerExecute(ByVal source As Object, _
               ByVal e As EventArgs)

    ' Get the instance of HttpApplication that fired the event
    Dim app As HttpApplication = DirectCast(source, HttpApplication)

    ' Checked per request, so pages with tracing off are never filtered.
    Dim context As HttpContext = app.Context

    ' Verify that the Trace operation is enabled or return
    ' without doing anything at all
    If context.Trace.IsEnabled Then

      ' Access the HTTP response
      Dim response As HttpResponse = context.Response

      ' Check on what's available
      If response Is Nothing Then Exit Sub

      ' Set a trace stream as ther response output
      response.Filter = New TraceStream(response.Filter)

    End If
  End Sub

End Class
