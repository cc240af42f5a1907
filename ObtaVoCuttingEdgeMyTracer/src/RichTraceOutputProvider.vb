Option Strict On
Imports System.Configuration.Provider
Imports System.Text
Imports System.Text.RegularExpressions

' When used for presentation, this provider refines the
' trace result.
' In order to offer the richest experience possible,
' this class adds client script and code logic
' to partition the output into separate
' trace sections which are always visible or toggled
' by clicking a button that expands or collapses
' parts of the trace data.
Public Class RichTraceOutputProvider
  Inherits StandardTraceOutputProvider

  ''' <summary>
  ''' Flags mask; only blocks whose Code shares a bit with it are emitted.
  ''' </summary>
  Private _sections As TraceSections
  ''' <summary>
  ''' True starts with tables hidden and buttons shown; false starts with tables shown and buttons
  ''' hidden.
  ''' </summary>
  Private _collapseAll As Boolean

  ' AS we parse strings, these variables
  ' track their status.
  Private m_tracePrefix As String
  ''' <summary>
  ''' These fields are written by each PostProcess call and read by its later steps. The service
  ''' keeps one provider instance for all requests, so PostProcess runs one call at a time.
  ''' </summary>
  Private m_traceSuffix As String
  Private m_body As String
  Private m_clientScript As String
  Private m_aspnetSignature As String

  ' This holds the various tablets filled
  ' with the portions of the trace information.
  Private traceBlocks As List(Of TraceBlock)

  Public Overloads Overrides Sub Initialize(ByVal name As String, ByVal config As System.Collections.Specialized.NameValueCollection)
    If String.IsNullOrEmpty(name) Then name = "RichTraceOutputProvider"
    MyBase.Initialize(name, config)

    ' Read the sections custom property. If null, set it
    ' to TraceSections.All.
    If config("sections") Is Nothing Then
      ' A missing "sections" means every flag. Otherwise the value goes through Enum.Parse,
      ' which accepts comma-separated names such as "ControlTree, FormCollection" and throws on
      ' an unknown or wrongly cased name.
      _sections = TraceSections.All
    Else
      ' If we are here, the "sections" property was found
      ' in the web.config file.
      ' Try parsing it, even though I trust myself
      ' when using string literals - consuming apps may or
      ' may not actually do that
      _sections = CType(TraceSections.Parse(GetType(TraceSections), config("sections")), TraceSections)
      ' Consume the load operation
      config.Remove("sections")
    End If

    ' Do the same thing for the CollapseAll property
    If config("collapseAll") Is Nothing Then
      _collapseAll = False
    Else
      ' A value TryParse cannot read leaves _collapseAll False; "true" and "false" match in any
      ' case.
      Boolean.TryParse(config("collapseAll"), _collapseAll)
      config.Remove("collapseAll")
    End If
  End Sub

  Public Overridable ReadOnly _
  Property Sections() As TraceSections
    Get
      Return _sections
    End Get
  End Property

  Public Overridable ReadOnly _
  Property CollapseAll() As Boolean
    Get
      Return _collapseAll
    End Get
  End Property

 ''' <summary>
 ''' Unlike the base provider, an empty trace returns an empty string, with no banners.
 ''' </summary>
 Public Overrides Function PostProcess(ByVal tracedText As String) As String

    If String.IsNullOrEmpty(tracedText) Then
      Return String.Empty
    End If

    ' Break the text following this workflow:
    ' 1. Extract signature text and trace prefix
    ' 2. Prepare the client script because it will be
    '    interlaced with the various portions
    '    of the final HTML
    ' 3. Extract the various sections
    ' 4. Build the HTML response

    SyncLock Me
      BreakTextIntoPieces(tracedText)
      ' BreakTextIntoPieces must run first because it sets m_body and m_tracePrefix. The script
      ' depends only on CollapseAll.
      PrepareClientScript()
      ExtractSections()

      Return BuildTraceOutput()
    End SyncLock
  End Function

  ''' <summary>
  ''' The prefix is everything before the first "&lt;table". The body is the rest minus 17
  ''' trailing characters, the 13 of m_traceSuffix plus 4 more. Example: 1000 characters with
  ''' "&lt;table" at 200 give a body of 1000 - 200 - 13 - 4 = 783 characters starting at 200.
  ''' </summary>
  Private Sub BreakTextIntoPieces(ByVal tracedText As String)

    ' Nothing is kept from an earlier call.
    m_tracePrefix = String.Empty
    m_traceSuffix = String.Empty
    m_body = String.Empty
    m_aspnetSignature = String.Empty
    ' If I am calling this method then surely this
    ' html contains trace output
    Dim index As Integer = tracedText.IndexOf("<table")
    ' Without a table nothing is extracted.
    If index < 0 Then Return

    ' The trace prefix, despite what is was meant to be
    ' contains the signature info of the ASP.NET engine
    ' and config information about the trace 

    m_tracePrefix = tracedText.Substring(0, index)
    ' The end of trace is a constant and closes
    ' the opening DIV element
    m_traceSuffix = "</span></div>"
    ' The body starts here
    ' Get rid of the closing "</div>"
    m_body = tracedText.Substring( _
             m_tracePrefix.Length, _
             tracedText.Length - _
              (m_tracePrefix.Length + m_traceSuffix.Length) - 4)
  End Sub

  ''' <summary>
  ''' Returns the text between the first "&lt;h3&gt;&lt;b&gt;" and the next
  ''' "&lt;/b&gt;&lt;/h3&gt;", or an empty string if either is missing.
  ''' "&lt;h3&gt;&lt;b&gt;Request Details&lt;/b&gt;&lt;/h3&gt;" gives "Request Details".
  ''' </summary>
  Private Function DetermineSectionName(ByVal body As String) _
                   As String
    Dim startIndex As Integer
    Dim endIndex As Integer
    Dim length As Integer

    startIndex = body.IndexOf("<h3><b>")
    If startIndex < 0 Then Return String.Empty
    startIndex += ("<h3><b>").Length
    endIndex = body.IndexOf("</b></h3>", startIndex)
    If endIndex < 0 Then Return String.Empty
    length = endIndex - startIndex
    Return body.Substring(startIndex, length)
  End Function

  Private Sub ExtractSections()

    ' Create the container
    traceBlocks = New List(Of TraceBlock)

    ' Split the body in blocks
    Dim tableEndRegEx As New Regex("</table>")
    ' Split drops every "</table>", so each piece needs the tag added back. Text after the last
    ' table arrives as its own piece.
    Dim blocks As String() = tableEndRegEx.Split(m_body)

    Dim blockBody As String
    Dim traceBlock As TraceBlock
    Dim sectionTitle As String
    Dim tableNamePart As String
    Dim collapseScriptPart As String
    Dim buttonTemplate As String
    Dim buttonStylePart As String
    Dim buttonHtml As String
    Dim styleIndex As Integer
    Dim tableBlock As StringBuilder
    Dim buttonBlock As StringBuilder
    Dim tableHtml As String

    For Each blockBody In blocks

      If blockBody.Equals(String.Empty) Then Continue For
      ' this is a section water mark
      sectionTitle = DetermineSectionName(blockBody)
      ' It will be used to spot the beginning of
      ' the section body and as the content of the
      ' ID property
      traceBlock = New TraceBlock()
      traceBlock.Name = sectionTitle
      ' Removing spaces turns "Request Details" into "RequestDetails", which must match a
      ' TraceSections member exactly. Enum.Parse is case-sensitive here and throws on any other
      ' heading.
      traceBlock.ID = sectionTitle.Replace(" ", "")
      ' ID and name are both the same,
      ' unless your section requires a huge title
      ' which cannot be a legal member name

      If Not String.IsNullOrEmpty(traceBlock.ID) Then
        ' This block does define a field that belongs to
        ' the traceSection enumeration. If all went on well,
        ' this matches its name
        traceBlock.Code = CType(TraceSections.Parse( _
        GetType(TraceSections), traceBlock.ID), _
        TraceSections)

        ' Prepare the button block. This is simply HTML
        buttonTemplate = "<input type=""button"" " & _
                          "name= ""{0}_Button"" " & _
                          "id=""{0}_Button"" " & _
                          "style=""{2}"" " & _
                          "onclick=""Toggle({3}, '{0}', '{0}_Button')"" " & _
                          "value=""[ {1} ]"" />"

        ' {0} is the initial button display: empty shows the button, "none" hides it.
        buttonStylePart = "display:{0};width:100%;" & _
                          "font-weight:700;font-family:verdana;" & _
                          "border:outset 2px;"

        ' Tweak the button template for each section
        buttonHtml = String.Format(buttonTemplate, traceBlock.ID, _
                                 traceBlock.Name, _
                                 String.Format(buttonStylePart, _
                                 (IIf(CollapseAll, "", "none"))), _
                                 (IIf(CollapseAll, "false", "true")))

        ' Now deal with the body of the tablet
        tableBlock = New StringBuilder(blockBody)
        ' The base pattern made us loose the table-close tag
        tableBlock.Append("</table>")

        ' Tables pass the opposite argument to the one buttons get. Together with the script,
        ' clicking a button always expands its table and clicking a table always collapses it,
        ' whatever CollapseAll is.
        collapseScriptPart = _
        "Toggle({1}, '{0}', '{0}_Button')"

        tableNamePart = String.Format(" name=""{0}"" ID=""{0}"" onclick=""{1}"" ", traceBlock.ID, String.Format(collapseScriptPart, traceBlock.ID, (IIf(CollapseAll, "true", "false"))))

        ' Inserting at offset 6 assumes the block begins with "<table".
        tableBlock.Insert("<table".Length, tableNamePart)

        tableHtml = tableBlock.ToString()
        ' The display value is prepended to the last style attribute in the block. A block with
        ' no match, or a match only at offset 0, keeps its original display.
        styleIndex = tableHtml.LastIndexOf("style=""")
        If styleIndex > 0 Then
          tableBlock.Insert(styleIndex + "style=""".Length, _
                     (IIf(CollapseAll, "display:none;", "display:;")))
        End If

        ' Consider myself lucky if you reach this point
        ' of the logic - I did and I was really proud ;-)
        ' Done with the table body
        buttonBlock = New StringBuilder(buttonHtml)
        ' The button goes before its table.
        buttonBlock.Append(tableBlock.ToString())

        traceBlock.Body = buttonBlock.ToString()
        traceBlocks.Add(traceBlock)
      Else
        ' Get the aspnet signature line
        m_aspnetSignature = blockBody
      End If
    Next

  End Sub

  ''' <summary>
  ''' Toggle's branches swap with CollapseAll, which is why the argument values written into the
  ''' buttons and tables swap as well.
  ''' </summary>
  Private Sub PrepareClientScript()
    Dim clientScript As New StringBuilder()

    clientScript.AppendLine("<script type=""text/javascript"">")
    clientScript.AppendLine("<!--")
    clientScript.AppendLine("function Toggle(showInfo, tableName, buttonName) {")
    clientScript.AppendLine("var table = document.getElementById(tableName);")
    clientScript.AppendLine("var button = document.getElementById(buttonName);")

    clientScript.AppendLine("if (showInfo) {")
    If Not CollapseAll Then
      clientScript.AppendLine("table.style[""display""] = '';")
      clientScript.AppendLine("button.style[""display""] = 'none';")
    Else
      clientScript.AppendLine("table.style[""display""] = 'none';")
      clientScript.AppendLine("button.style[""display""] = '';")
    End If
    clientScript.AppendLine("} else {")
    If Not CollapseAll Then
      clientScript.AppendLine("table.style[""display""] = 'none';")
      clientScript.AppendLine("button.style[""display""] = '';")
    Else
      clientScript.AppendLine("table.style[""display""] = '';")
      clientScript.AppendLine("button.style[""display""] = 'none';")
    End If
    clientScript.AppendLine("}")
    clientScript.AppendLine("}")
    clientScript.AppendLine("// -->")
    clientScript.AppendLine("</script>")

    ' Get the script
    m_clientScript = clientScript.ToString()
  End Sub

  ''' <summary>
  ''' The script comes first so Toggle exists before any button or table that calls it.
  ''' </summary>
  Private Function BuildTraceOutput() As String

    ' Build the final text
    Dim traceInfo As New StringBuilder()

    traceInfo.Append(m_clientScript)
    traceInfo.Append(MyBase.GetTopSignature())
    traceInfo.Append(m_tracePrefix)
    For Each block As TraceBlock In traceBlocks
      ' A block is kept only if its flag bit is set in Sections.
      If (block.Code And Sections) <> 0 Then
        traceInfo.Append(block.Body)
      End If
    Next
    ' The text after the last table goes after the kept sections; when several pieces lack a
    ' heading, only the last one survives.
    traceInfo.Append(m_aspnetSignature)
    traceInfo.Append(m_traceSuffix)

    traceInfo.Append(MyBase.GetBottomSignature())

    Return traceInfo.ToString()
  End Function
End Class
