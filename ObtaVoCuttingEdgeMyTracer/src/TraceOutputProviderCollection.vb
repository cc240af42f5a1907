' Typed provider collection that the service fills from configuration and then indexes by name to
' select the default provider.
Option Strict On
Imports System.Configuration.Provider

' An MyTracer implementation of ProviderCollection
' contains TraceOutputProvider objects
Public Class TraceOutputProviderCollection
  Inherits ProviderCollection

  Public Shadows ReadOnly Property Item(ByVal name As String) _
   As TraceOutputProvider
    Get
      ' An unknown name yields Nothing, which the service then reports as a ProviderException.
      Return CType(MyBase.Item(name), TraceOutputProvider)
    End Get
  End Property

  Public Overrides Sub Add(ByVal provider As ProviderBase)
    If provider Is Nothing Then Throw New ArgumentNullException("provider")
    ' Rejecting other types here keeps the cast in Item from failing.
    If Not TypeOf provider Is TraceOutputProvider Then
      Throw New ArgumentException("Invalid provider type", "provider")
    End If
    MyBase.Add(provider)
  End Sub

End Class
