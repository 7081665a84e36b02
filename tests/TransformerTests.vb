''' <summary>
''' Tests FenraTraXSLTransformer by compiling stylesheets from a file path or from a reader held
''' under a key, and then running them through the XSL property the way the example program does.
''' Each test gets its own temporary folder for stylesheets, input and output, and Dispose deletes
''' that folder. The Transform helper writes a fixed input document, sets the folder as its base
''' URI, runs into out.txt and returns the text. Other tests cover recompiling after a file change,
''' processor name and version, compile errors with line and position, and the messages for empty or
''' missing arguments.
''' </summary>
Public Class TransformerTests
  Implements IDisposable

  ''' <summary>
  ''' xUnit creates a new instance for each test, so every test gets a fresh folder, and Dispose
  ''' removes it with its contents.
  ''' </summary>
  Private ReadOnly m_Folder As String = Directory.CreateTempSubdirectory("briletia").FullName

  Public Sub Dispose() Implements IDisposable.Dispose
    Directory.Delete(m_Folder, True)
  End Sub

  Private Shared Function Sheet(body As String) As String
    ' The text output method makes the result only the text nodes, for example "Hello World" with
    ' no XML declaration.
    Return "<xsl:stylesheet version=""1.0"" xmlns:xsl=""http://www.w3.org/1999/XSL/Transform""><xsl:output method=""text""/>" & body & "</xsl:stylesheet>"
  End Function

  Private Function WriteFile(name As String, text As String) As String
    Dim path = IO.Path.Combine(m_Folder, name)
    File.WriteAllText(path, text)
    Return path
  End Function

  ' Transforms a small document the way a caller does and returns what was written.
  Private Function Transform(transformer As FenraTraXSLTransformer) As String
    Dim output = IO.Path.Combine(m_Folder, "out.txt")
    Dim serializer As New Saxon.Api.Serializer
    serializer.SetOutputFile(output)
    Using input As New FileStream(WriteFile("in.xml", "<doc><name>World</name></doc>"), FileMode.Open)
      Dim xsl = transformer.XSL
      ' The trailing separator makes the URI a directory, so relative names resolve inside the
      ' folder instead of replacing its last segment.
      xsl.SetInputStream(input, New Uri(m_Folder & IO.Path.DirectorySeparatorChar))
      xsl.Run(serializer)
    End Using
    ' The output is read only after Run has returned and its writer has flushed and closed the
    ' file.
    Return File.ReadAllText(output)
  End Function

  <Fact>
  Public Sub ProcessorHasNameAndVersion()
    Assert.False(String.IsNullOrWhiteSpace(FenraTraXSLTransformer.XSLProcessorName()))
    Assert.Matches("^\d+(\.\d+)+$", FenraTraXSLTransformer.XSLProcessorVersion())
  End Sub

  <Fact>
  Public Sub CompilesFileWithSiblingIncludeAndTransforms()
    WriteFile("part.xsl", Sheet("<xsl:template name=""greet"">Hello </xsl:template>"))
    ' The include names only "part.xsl", so it resolves only if compiling uses main.xsl's own
    ' location as the base.
    Dim main = WriteFile("main.xsl", Sheet("<xsl:include href=""part.xsl""/><xsl:template match=""/""><xsl:call-template name=""greet""/><xsl:value-of select=""doc/name""/></xsl:template>"))
    Dim transformer As New FenraTraXSLTransformer(main, False)
    Assert.True(transformer.isExtern)
    Assert.Equal("Hello World", Transform(transformer))
  End Sub

  <Fact>
  Public Sub RecompilesChangedFileOnlyWhenAsked()
    Dim path = WriteFile("sheet.xsl", Sheet("<xsl:template match=""/"">one</xsl:template>"))
    Dim recompiling As New FenraTraXSLTransformer(path, True)
    Dim keeping As New FenraTraXSLTransformer(path, False)
    Assert.Equal("one", Transform(recompiling))

    WriteFile("sheet.xsl", Sheet("<xsl:template match=""/"">two</xsl:template>"))
    ' The timestamp is pushed a minute forward so that the change counts as newer even if the
    ' rewrite fell within the same clock tick as the first write.
    Dim changed = File.GetLastWriteTime(path).AddMinutes(1)
    File.SetLastWriteTime(path, changed)

    Assert.Equal("two", Transform(recompiling))
    ' ModifiedDate follows the write time of the file behind the latest compilation.
    Assert.Equal(changed, recompiling.ModifiedDate)
    ' Built with False, the transformer keeps its first compilation despite the newer file.
    Assert.Equal("one", Transform(keeping))
  End Sub

  <Fact>
  Public Sub CompilesStylesheetHeldUnderKey()
    ' The key stands where a path would be, and XSLFullPath reports the key.
    Dim transformer As New FenraTraXSLTransformer("greeting", New StringReader(Sheet("<xsl:template match=""/"">Hi <xsl:value-of select=""doc/name""/></xsl:template>")))
    Assert.True(transformer.isIntern)
    Assert.Equal("greeting", transformer.XSLFullPath)
    Assert.Equal("Hi World", Transform(transformer))
  End Sub

  <Fact>
  Public Sub CompileErrorsAndMissingArgumentsAreReported()
    Dim broken = WriteFile("broken.xsl", Sheet("<xsl:template match=""/""><xsl:nonsense/></xsl:template>"))
    Dim ex = Assert.Throws(Of Exception)(Function() New FenraTraXSLTransformer(broken, False))
    Assert.Contains("nonsense", ex.Message)
    ' Line and position are appended only when the XsltException is itself the innermost cause.
    Assert.Contains("(line 1, position", ex.Message)

    ex = Assert.Throws(Of Exception)(Function() New FenraTraXSLTransformer("key", New StringReader("<xsl:stylesheet")))
    ' Malformed XML fails in the parser, whose own message carries the line, and the pattern
    ' accepts "Line" or "line".
    Assert.Matches("[Ll]ine 1", ex.Message)

    ' A failure that leaves the compiler's error list empty keeps its cause.
    ex = Assert.Throws(Of Exception)(Function() New FenraTraXSLTransformer(IO.Path.Combine(m_Folder, "missing", "sheet.xsl"), False))
    ' When the compiler's error list stays empty, the outer message equals the inner one exactly.
    Assert.Contains("missing", Assert.IsType(Of DirectoryNotFoundException)(ex.InnerException).Message)
    Assert.Equal(ex.InnerException.Message, ex.Message)
    ' A disposed reader fails before compiling, so the ObjectDisposedException is kept as the
    ' cause.
    Dim closed As New StringReader(Sheet(""))
    closed.Dispose()
    ex = Assert.Throws(Of Exception)(Function() New FenraTraXSLTransformer("key", closed))
    Assert.IsType(Of ObjectDisposedException)(ex.InnerException)

    ' An empty path, an empty key and a null reader are each rejected with a message naming the
    ' argument.
    Assert.Contains("aXSLFullPath is NULL", Assert.Throws(Of Exception)(Function() New FenraTraXSLTransformer("", False)).Message)
    Assert.Contains("aXSLKey is NULL", Assert.Throws(Of Exception)(Function() New FenraTraXSLTransformer("", New StringReader(""))).Message)
    Assert.Contains("aXSLStream is NULL", Assert.Throws(Of Exception)(Function() New FenraTraXSLTransformer("key", CType(Nothing, StringReader))).Message)
  End Sub

End Class
