Option Strict On
Imports System.IO
Imports System.Text
Imports System.Security.Permissions

' TraceStream plugs into the HTTP output
' When one of the Write() methods is called,
' the text that needs to be transmitted together
' with the page content is available. It captures that
' method and delegates the TraceOutputService
' component to process the __asptrace DIV block.
Public Class TraceStream
  Inherits MemoryStream

  Private _outputStream As Stream

  Public Sub New(ByVal outputStream As Stream)
    ' All rewritten output goes to this wrapped stream, which may itself be an earlier response
    ' filter.
    _outputStream = outputStream
  End Sub

  ''' <summary>
  ''' Each call handles only the bytes passed in, so the trace DIV is recognized only when its
  ''' opening tag falls inside a single write.
  ''' </summary>
  Public Overrides Sub Write(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer)

    ' Get the page response and deleagte all processing
    ' of the trace information to the trace output service
    Dim encoding As New UTF8Encoding
    Dim traceContent As String
    Dim pageContent As String = encoding.GetString(buffer, offset, count)
    traceContent = TraceOutputService.Parse(pageContent)

    Dim newBytes() As Byte = encoding.GetBytes(traceContent)

    ' Now write out the new bytes
    _outputStream.Write(newBytes, 0, newBytes.Length)
  End Sub
End Class
