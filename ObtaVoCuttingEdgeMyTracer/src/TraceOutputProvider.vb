Option Strict On
Imports System.Configuration.Provider
Imports System.Text

' The base class for any MyTracer custom provider.
' Swapping various output providers allows
' us to plug MyTracer in any kind of text
Public MustInherit Class TraceOutputProvider
  Inherits ProviderBase

  ' The key property for the provider base
  Public MustOverride Property ApplicationName() As String

  ' Simply put your "PostProcess" logic here
  ' It transforms the trace data into the appropriate
  ' output text.
  ' Note the the final output is a combination of
  ' of content of the provided parameter(s)
  ' and any addition you intend to add from within
  ' the method body.
  Public MustOverride Function PostProcess( _
                      ByVal tracedText As String) _
                      As String

End Class

' In the config file, specifying "standard" as the
' default trace output provider or not specifying
' at all, would use this class to transfrom the
' trace page content to HTML.
Public Class StandardTraceOutputProvider
  Inherits TraceOutputProvider

  ' Layout of the signature banners
  Protected Const signatureLayout As String = _
                  "<table style='font-family:verdana;" & _
                  "font-size:8pt;width:100%;" & _
                  "background-color:yellow;'>" & _
                  "<tr><td align='center'>{0}</td></tr></table>"

  Private _applicationName As String

  ' This is the interface to setting a key property
  ' that our base provider has - the ApplicationName.
  ' We treat the ApplicationName as a mere string.
  Public Overrides Property ApplicationName() As String
    Get
      Return _applicationName
    End Get
    Set(ByVal Value As String)
      ' The application name can be free-form string
      ' in that it may be used just as an identifier
      ' or used when deriving the functional path
      ' to the application root
      _applicationName = Value
    End Set
  End Property

  ' All providers defined in MyTracer are based on the
  ' base corresponding provider in the .NET Framework,
  ' therefore, all providers must implement at least
  ' this method and call it to init the ProviderBase part.
  ' Derived providers can use the config collection
  ' to initialize their properties that are not
  ' declared in the base classes (such as ApplicationName).

  ' Here we grab the applicationName property from the
  ' config data, assign it to the property we declared
  ' and remove that value from the data
  ' to signal the base implementation that we have recognized
  ' and interpreted all the data.
  Public Overloads Overrides Sub Initialize(ByVal name As String, ByVal config As System.Collections.Specialized.NameValueCollection)
    ' A config collection is required even when it carries no attributes.
    If config Is Nothing Then
      Throw New ArgumentNullException("config")
    End If

    ' ProviderBase.Initialize rejects a null or empty name, so a default is supplied first.
    If String.IsNullOrEmpty(name) Then
      name = "StandardTraceOutputProvider"
    End If

    ' The base part is initialized before the custom attributes are read; ProviderBase allows
    ' only one Initialize per instance.
    MyBase.Initialize(name, config)

    _applicationName = config("applicationName")
    ' A missing or empty applicationName falls back to "/".
    If String.IsNullOrEmpty(_applicationName) Then
      _applicationName = "/"
    End If

    config.Remove("applicationName")
  End Sub

  ''' <summary>
  ''' Output is always header, then the trace, then footer; an empty or null trace still gets both
  ''' banners.
  ''' </summary>
  Public Overrides Function PostProcess(ByVal tracedText As String) As String

    Dim output As StringBuilder
    Dim header As String = GetTopSignature()
    output = New StringBuilder(header)
    output.Append(tracedText)
    Dim footer As String = GetBottomSignature()
    output.Append(footer)

    Return output.ToString()
  End Function

  ''' <summary>
  ''' Overridable so subclasses can change the banner text while keeping signatureLayout.
  ''' RichTraceOutputProvider calls these through MyBase, which always runs this class's version
  ''' and ignores overrides further down.
  ''' </summary>
  Protected Overridable Function GetTopSignature() As String
    Return String.Format(signatureLayout, _
    "Information provided by <b>MyTracer*" & _
    "VB</b>")
  End Function

  ''' <summary>
  ''' Same layout as the top banner; only the text differs.
  ''' </summary>
  Protected Overridable Function GetBottomSignature() As String
    Return String.Format(signatureLayout, _
    "Courtesy of <b>Cutting Edge</b>")
  End Function
End Class
