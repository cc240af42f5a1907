Option Strict On
Imports System.Text
Imports System.Web

Public Class TraceOutputService

  ''' <summary>
  ''' Loaded on the first Parse and then kept for the lifetime of the AppDomain.
  ''' </summary>
  Private Shared _provider As TraceOutputProvider = Nothing
  Private Shared _providers As TraceOutputProviderCollection = Nothing
  Private Shared _internalLock As New Object

  ' basic interface of the state bag
  Public ReadOnly Property _
  Provider() As TraceOutputProvider
    Get
      Return _provider
    End Get
  End Property

  Public ReadOnly Property _
  Providers() As TraceOutputProviderCollection
    Get
      Return _providers
    End Get
  End Property

  ' Parse the text coming from TraceStream
  ' app should use TraceOutputProvider and get
  ' the job done
  Public Shared Function Parse( _
         ByVal pageResponse As String) As String

    ' Split the page response into two parts
    ' One is the page content
    ' The other is the trace
    Dim newPageInfo As PageOutputInfo = _
                       SplitPageResponse(pageResponse)

    ' Load the configuration data and the default provider
    LoadAllProviders()

    ' The output of the trace portion is entirely
    ' delegated to the provider component selected
    ' in the configuration file.
    Dim newTracerContent As String
    ' A page without trace is returned unchanged. Providers are still loaded first, so a
    ' configuration error throws even here.
    If String.IsNullOrEmpty(newPageInfo.PageTrace) Then
      Return newPageInfo.PageContent
    Else
      newTracerContent = _provider.PostProcess(newPageInfo.PageTrace)

      ' Build the final text that will be sent to the HTTP
      ' response.
      Dim html As New StringBuilder(newPageInfo.PageContent)
      html.Append(newTracerContent)

      ' Here you go
      Return html.ToString()
    End If

  End Function

  Private Shared Sub LoadAllProviders()
    ' Checked without the lock for speed, then again inside it, so only one thread builds the
    ' providers.
    If _provider IsNot Nothing Then Return

    SyncLock _internalLock
      ' Verify again, as meanwhile someone may have changed
      ' _provider
      If _provider IsNot Nothing Then Return

      ' Here you go
      ' Load all providers under MyTracer
      Const sectionPath As String = "system.web/traceOutputService"

      ' If the section is absent, config is Nothing and reading its Providers throws.
      Dim config As _
      TraceOutputServiceSection = _
      DirectCast(System.Web.Configuration.WebConfigurationManager. _
      GetSection(sectionPath),  _
      TraceOutputServiceSection)

      _providers = New TraceOutputProviderCollection()

      System.Web.Configuration.ProvidersHelper.InstantiateProviders( _
                                config.Providers, _
                                _providers, _
                                GetType(TraceOutputProvider))

      ' The DefaultProvider name must match a name in the providers list.
      _provider = CType( _
      _providers(config.DefaultProvider), _
      TraceOutputProvider)

      ' _provider stays Nothing on failure, so the next request tries loading again.
      If _provider Is Nothing Then
        Throw New System.Configuration.Provider. _
        ProviderException( _
        "Couldn't load the default TraceOutputProvider")
      End If
    End SyncLock
  End Sub

  Private Shared Function SplitPageResponse( _
             ByVal pageResponse As String) As PageOutputInfo

    Dim info As New PageOutputInfo()

    ' This is a safe search if we use Trace(String)
    ' Search for the starting HTML tag
    Dim tag As String = "<div id=""__asptrace"">"
    Dim index As Integer = pageResponse.IndexOf(tag)

    ' Check if no trace data is found
    If index < 0 Then
      info.PageContent = pageResponse
      info.PageTrace = String.Empty

      Return info
    End If

    ' The trace starts at the DIV tag itself.
    info.PageTrace = pageResponse.Substring(index)
    info.PageContent = _
       pageResponse.Substring(0, index)

    Return info
  End Function

End Class
