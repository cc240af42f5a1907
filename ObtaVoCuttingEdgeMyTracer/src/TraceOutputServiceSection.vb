' Configuration section read from system.web/traceOutputService. It holds the providers list that
' ProvidersHelper instantiates and the name of the default provider that the service picks from
' it.
Option Strict On
Imports System.Configuration
Imports System.Web.Configuration
Imports System.Web

Public Class TraceOutputServiceSection
  Inherits System.Configuration.ConfigurationSection

  ' Define custom properties.
  <ConfigurationProperty("providers")> _
  Public ReadOnly Property Providers() As ProviderSettingsCollection
    Get
      Return CType(MyBase.Item("providers"), ProviderSettingsCollection)
    End Get
  End Property

  ''' <summary>
  ''' With no defaultProvider attribute, the name falls back to StandardTraceOutputProvider. It must
  ''' match a configured provider's name, or loading throws.
  ''' </summary>
  <ConfigurationProperty("defaultProvider", DefaultValue:="StandardTraceOutputProvider")> _
  Public Property DefaultProvider() As String
    Get
      Return CStr(MyBase.Item("defaultProvider"))
    End Get
    Set(ByVal provider As String)
      MyBase.Item("defaultProvider") = provider
    End Set
  End Property
End Class
