' Holds one trace section: flag code, title, space-free ID and button-plus-table HTML.
Option Strict On

Friend Class TraceBlock
  Public Code As TraceSections
  Public Name As String
  Public ID As String
  Public Body As String
End Class
