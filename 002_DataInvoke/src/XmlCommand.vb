' Turns request XML into a ParameterInput and turns objects or error messages into response XML.
' ReadParameter reads each parameter from the first tag of that name at any depth, through
' ReadValue and FormatValue. ReadValueList collects repeated kmcode tags. GetResultXml fills a
' resource template with a status code, message and content. GetXml serializes any object and
' falls back to that template on error.
Imports System.Xml
Imports Core
Imports Core.Common
Imports Core.Enums
Imports System.IO
Imports System.Xml.Serialization
Class XmlCommand


  Public Shared Function ReadParameter(ByVal sXml As String) As ParameterInput
    Dim objpi As New ParameterInput()
    ' An empty request gives the constructor defaults and does not parse any XML.
    If sXml = "" Then
      Return objpi
    End If
    Try
      Dim doc As New XmlDocument()
      doc.LoadXml(sXml)
      objpi = New ParameterInput()
      objpi.softtype = CStr(FormatValue(ReadValue(doc, "softtype"), iDataFormat.String, Nothing, -1))
      objpi.softcode = CStr(FormatValue(ReadValue(doc, "softcode"), iDataFormat.String, Nothing, -1))
      objpi.dbfile = CStr(FormatValue(ReadValue(doc, "dbfile"), iDataFormat.String, Nothing, -1))
      objpi.dbserver = CStr(FormatValue(ReadValue(doc, "dbserver"), iDataFormat.String, Nothing, -1))
      objpi.dbuser = CStr(FormatValue(ReadValue(doc, "dbuser"), iDataFormat.String, Nothing, -1))
      objpi.dbpass = CStr(FormatValue(ReadValue(doc, "dbpass"), iDataFormat.String, Nothing, -1))
      objpi.kmjc = CInt(FormatValue(ReadValue(doc, "kmjc"), iDataFormat.Integer, Nothing, -1))
      objpi.ztdm = CStr(FormatValue(ReadValue(doc, "ztdm"), iDataFormat.String, Nothing, -1))
      objpi.kjqj = CStr(FormatValue(ReadValue(doc, "kjqj"), iDataFormat.String, Nothing, -1))
      objpi.LstCFLKM = ReadValueList(doc, "kmcode")
      objpi.qyid = CStr(FormatValue(ReadValue(doc, "qyid"), iDataFormat.String, Nothing, -1))
      Return objpi
    Catch ex As Exception
      ' Rethrowing with Throw ex resets the stack trace to this method.
      Throw ex
    End Try
  End Function

  Private Shared Function ReadValue(ByVal doc As XmlDocument, ByVal sKey As String) As String

    Dim sValue As String = ""
    ' GetElementsByTagName searches the whole document, so nesting does not matter and the first
    ' match wins. A missing tag gives an empty string.
    Dim nList As XmlNodeList = doc.GetElementsByTagName(sKey)
    If nList Is Nothing OrElse nList.Count = 0 Then
      Return sValue
    End If
    sValue = nList(0).InnerText
    Return sValue
  End Function
  Private Shared Function ReadValueList(ByVal doc As XmlDocument, ByVal sKey As String) As List(Of String)
    Dim mLstCFLKM As New List(Of String)()
    Dim nList As XmlNodeList = doc.GetElementsByTagName(sKey)
    If nList Is Nothing OrElse nList.Count = 0 Then
      Return mLstCFLKM
    End If
    For i As Integer = 0 To nList.Count - 1
      ' Blank values are skipped, and trimmed values are de-duplicated case-sensitively in order
      ' of first appearance, e.g. " 1001 ", "1001", "" gives ["1001"].
      If nList(i).InnerText.Trim() = "" Then
        Continue For
      End If
      If (Not mLstCFLKM.Contains(nList(i).InnerText.Trim())) Then
        mLstCFLKM.Add(nList(i).InnerText.Trim())
      End If
    Next

    Return mLstCFLKM
  End Function

  Public Shared Function GetResultXml(ByVal sResultMessage As String, ByVal xmlContent As String) As String
    Dim sXml As String = My.Resources.resultmodel
    Dim rcode As Integer
    ' Any non-empty message marks a failure with code 1; an empty message gives code 0.
    If sResultMessage <> "" Then
      rcode = 1
    Else
      rcode = 0
    End If
    ' Placeholders are replaced in order #0#, #1#, #2#, and the values go in verbatim, so markup
    ' inside xmlContent stays markup.
    sXml = sXml.Replace("#0#", rcode).Replace("#1#", sResultMessage).Replace("#2#", xmlContent)
    Return sXml
  End Function
  Public Shared Function GetXml(Of T)(ByVal o As T) As String
    ' Nothing gives a success envelope with empty content, not an empty string.
    If o Is Nothing Then
      Return GetResultXml("", "")
    End If
    Dim xml As MemoryStream = Nothing
    Dim sr As StreamReader = Nothing
    Try
      Dim sNamespace As New XmlSerializerNamespaces()
      ' Registering an empty prefix and namespace stops the serializer from adding the xsi and xsd
      ' namespace declarations to the root.
      sNamespace.Add("", "")
      xml = New MemoryStream()
      Dim xs As New XmlSerializer(GetType(T))
      Dim settings As New XmlWriterSettings()
      settings.OmitXmlDeclaration = True
      settings.Indent = True
      ' Indent
      settings.IndentChars = vbTab
      Dim Writer As XmlWriter = XmlWriter.Create(xml, settings)


      xs.Serialize(Writer, o, sNamespace)
      ' The stream must be rewound before reading, otherwise ReadToEnd starts at the end and
      ' returns nothing.
      xml.Seek(0, SeekOrigin.Begin)
      sr = New StreamReader(xml)
      ' On success the bare serialized XML is returned; only the Nothing and error paths come
      ' wrapped in the result template.
      Return sr.ReadToEnd()
    Catch ex As Exception
      Return GetResultXml(ex.Message, "")
    Finally
      If Not xml Is Nothing Then
        xml.Close()
        xml.Dispose()
      End If
      If Not sr Is Nothing Then
        sr.Close()
        sr.Dispose()
      End If
    End Try
  End Function
End Class
