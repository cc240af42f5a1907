Option Strict On
' A simple class that holds 
' the result of the split logic of
' an HTTP response into two parts
' one being the actual viewable contents of the
' page while the latter being the generated
' content
Friend Class PageOutputInfo
  ''' <summary>
  ''' Everything before the trace DIV; PageTrace holds the DIV onward, or is empty when no DIV was
  ''' found.
  ''' </summary>
  Public PageContent As String
  Public PageTrace As String
End Class
