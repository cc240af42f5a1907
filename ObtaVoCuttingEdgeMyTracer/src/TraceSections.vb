''' <summary>
''' Flags enum with one bit per trace section. All is 65535, which sets bits 0–15 and so covers
''' every listed section.
''' </summary>
<Flags()> _
Public Enum TraceSections
  All = 65535
  RequestDetails = 1
  TraceInformation = 2
  ControlTree = 4
  SessionState = 8
  ApplicationState = 16
  RequestCookiesCollection = 32
  ResponseCookiesCollection = 64
  HeadersCollection = 128
  ResponseHeadersCollection = 256
  FormCollection = 512
  QuerystringCollection = 1024
  ServerVariables = 2048
End Enum
