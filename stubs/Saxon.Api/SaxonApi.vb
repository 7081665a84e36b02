' Stand-in for Saxon's .NET API (Saxon.Api): only the members that src/ calls.
' The work is done by System.Xml.Xsl.XslCompiledTransform, so stylesheets are XSLT 1.0.
Public Class Processor

  Public ReadOnly Property ProductTitle As String
    Get
      Return GetType(Processor).Assembly.GetCustomAttribute(Of AssemblyProductAttribute)().Product
    End Get
  End Property

  Public ReadOnly Property ProductVersion As String
    Get
      Return GetType(Processor).Assembly.GetName().Version.ToString()
    End Get
  End Property

  Public Function NewXsltCompiler() As XsltCompiler
    Return New XsltCompiler
  End Function

End Class

Public Class XsltCompiler

  ''' <summary>Base against which relative includes, imports and document() resolve.</summary>
  Public Property BaseUri As Uri

  ''' <summary>Receives one line for each compile error.</summary>
  Public Property ErrorList As IList

  ''' <summary>Compiles the stylesheet; the caller keeps and closes the reader.</summary>
  Public Function Compile(ByVal stylesheet As TextReader) As XsltExecutable
    Dim transform As New XslCompiledTransform
    Dim baseText As String = If(BaseUri Is Nothing, "", BaseUri.AbsoluteUri)
    Try
      Using reader As XmlReader = XmlReader.Create(stylesheet, New XmlReaderSettings, baseText)
        transform.Load(reader, New XsltSettings(True, False), New XmlUrlResolver)
      End Using
    Catch ex As XsltException
      ' The innermost message names the fault; a parse error carries its own line and position.
      Dim cause As Exception = ex.GetBaseException()
      Dim text As String = cause.Message.Trim()
      If cause Is ex AndAlso ex.LineNumber > 0 Then text &= $" (line {ex.LineNumber}, position {ex.LinePosition})"
      If ErrorList IsNot Nothing Then ErrorList.Add(text)
      Throw
    End Try
    Return New XsltExecutable(transform)
  End Function

End Class

Public Class XsltExecutable

  Private ReadOnly m_Transform As XslCompiledTransform

  Friend Sub New(ByVal transform As XslCompiledTransform)
    m_Transform = transform
  End Sub

  Public Function Load() As XsltTransformer
    Return New XsltTransformer(m_Transform)
  End Function

End Class

Public Class XsltTransformer

  Private ReadOnly m_Transform As XslCompiledTransform
  Private m_Input As Stream
  Private m_InputBase As Uri

  Friend Sub New(ByVal transform As XslCompiledTransform)
    m_Transform = transform
  End Sub

  Public Sub SetInputStream(ByVal input As Stream, ByVal baseUri As Uri)
    m_Input = input
    m_InputBase = baseUri
  End Sub

  ''' <summary>Transforms the input and writes the result with the stylesheet's xsl:output settings.</summary>
  Public Sub Run(ByVal destination As Serializer)
    Dim baseText As String = If(m_InputBase Is Nothing, "", m_InputBase.AbsoluteUri)
    Using reader As XmlReader = XmlReader.Create(m_Input, New XmlReaderSettings, baseText),
          writer As XmlWriter = XmlWriter.Create(destination.OutputFile, m_Transform.OutputSettings)
      m_Transform.Transform(reader, Nothing, writer, New XmlUrlResolver)
    End Using
  End Sub

End Class

Public Class Serializer

  Friend OutputFile As String

  Public Sub SetOutputFile(ByVal path As String)
    OutputFile = path
  End Sub

End Class
