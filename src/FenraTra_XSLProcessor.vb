' Compiles XSLT stylesheets with the Saxon .NET API and keeps the compiled transformer for reuse.
' The module's Init runs one transformation from fixed files on disk to a fixed output file. The
' class holds one compiled stylesheet, read either from a file path (extern) or from a string
' reader under a key (intern). Reading its XSL property returns the cached transformer. For a file
' with Recompile set, that read first recompiles the stylesheet when the file's last write time
' has changed. Compile and access durations are kept in milliseconds.
Imports System.Diagnostics
Imports Saxon.Api

''' <summary>
''' Saxon module to transform xml documents
''' uses the XSLProcessor of Saxon
''' </summary>
Friend Module FenraTraSaxon

  Private m_pProcessor As Processor
  Private m_pXsltCompiler As XsltCompiler

  ''' <summary>
  ''' Init XSL processor
  ''' </summary>
  ''' <returns> if init was successful return true </returns>
  Public Function Init() As Boolean
    ' Both files are opened before anything is compiled, so a missing file throws from here; True
    ' is returned only after the transformation has run, since every failure propagates as an
    ' exception.
    Using xsl As IO.StreamReader = New IO.StreamReader("C:\test.xsl"),
          xml As IO.FileStream = New IO.FileStream("C:\test.xml", IO.FileMode.Open)

      Dim strWriter As Serializer = New Serializer
      m_pProcessor = New Processor()
      m_pXsltCompiler = m_pProcessor.NewXsltCompiler()
      Dim tranformer = m_pXsltCompiler.Compile(xsl).Load()
      ' The URI becomes the base URI of the source document, against which relative references in
      ' the input resolve.
      tranformer.SetInputStream(xml, New Uri("http://www.vendor.example"))
      strWriter.SetOutputFile("C:\out.xml")
      tranformer.Run(strWriter)
    End Using
    Return True
  End Function

  Public Sub Test()
  End Sub

End Module

''' <summary>
''' xsl transformer.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class FenraTraXSLTransformer
  Private m_XSLFullPath As String = ""
  ''' <summary>
  ''' For a file, the last write time seen at the last compile, compared with the current one in
  ''' getTransformer; for a stream, the construction time.
  ''' </summary>
  Private m_modifiedDate As Date = Nothing
  Private m_XSL As XsltTransformer = Nothing
  Private m_Recompile As Boolean = False
  Private m_AccessTime As Long

  ''' <summary>
  ''' Milliseconds spent compiling and loading in the latest successful createTransformer call; a
  ''' failed compile leaves it unchanged.
  ''' </summary>
  Private m_TransformationTime As Long
  Private m_Extern As Boolean

  ''' <summary>
  ''' get XSL processor version
  ''' </summary>
  ''' <returns>Saxon version</returns>
  Public Shared Function XSLProcessorVersion() As String
    Try
      Dim processor = New Saxon.Api.Processor
      Return processor.ProductVersion
    Catch ex As Exception
      Throw ex
    End Try
  End Function

  ''' <summary>
  ''' get XSL processor name
  ''' </summary>
  ''' <returns>Saxon</returns>
  Public Shared Function XSLProcessorName() As String
    Try
      Dim processor = New Saxon.Api.Processor
      Return processor.ProductTitle
    Catch ex As Exception
      Throw ex
    End Try
  End Function

  ''' <summary>
  ''' full path of xsl script
  ''' </summary>
  ''' <value>path of xsl script to be transformed</value>
  ''' <returns>path </returns>
  Public Property XSLFullPath As String
    Set(value As String)
      m_XSLFullPath = value
    End Set
    Get
      Return m_XSLFullPath
    End Get
  End Property

  Public Property ModifiedDate As Date
    Set(value As Date)
      m_modifiedDate = value
    End Set
    Get
      Return m_modifiedDate
    End Get
  End Property

  ''' <summary>
  ''' A get goes through getTransformer, so it can recompile and it updates GetTime; a set replaces
  ''' the cached transformer without touching ModifiedDate.
  ''' </summary>
  Public Property XSL As XsltTransformer
    Get
      Return getTransformer()
    End Get
    Set(ByVal aXSL As XsltTransformer)
      m_XSL = aXSL
    End Set
  End Property

  Public Property Recompile As Boolean
    Set(ByVal aRecompile As Boolean)
      If aRecompile Then
        m_Recompile = True
      Else
        m_Recompile = False
      End If
    End Set
    Get
      Return m_Recompile
    End Get
  End Property

  Public ReadOnly Property Transformationtime As Long
    Get
      Return m_TransformationTime
    End Get
  End Property

  Public ReadOnly Property GetTime As Long
    Get
      Return m_AccessTime
    End Get
  End Property
  ''' <summary>Whether the transformer points to a file or a key of a stream</summary>
  Public ReadOnly Property isExtern As Boolean
    Get
      Return m_Extern
    End Get
  End Property

  ''' <summary>Whether the transformer points to a file or a key of a stream</summary>
  Public ReadOnly Property isIntern As Boolean
    Get
      Return Not m_Extern
    End Get
  End Property


  Public Sub New(ByVal aXSLFullPath As String, ByVal aRecompile As Boolean)
    If String.IsNullOrEmpty(aXSLFullPath) Then Throw New Exception(System.Reflection.MethodBase.GetCurrentMethod().ToString + " : aXSLFullPath is NULL or empty")

    m_XSLFullPath = aXSLFullPath
    m_Extern = True
    ' m_XSLFullPath must be assigned before this call because createTransformer reads the file
    ' from it.
    m_XSL = createTransformer()
    m_modifiedDate = IO.File.GetLastWriteTime(aXSLFullPath)
    m_Recompile = aRecompile
  End Sub

  Public Sub New(ByVal aXSLKey As String, ByVal aXSLStream As IO.StringReader)
    If String.IsNullOrEmpty(aXSLKey) Then Throw New Exception(System.Reflection.MethodBase.GetCurrentMethod().ToString + " : aXSLKey is NULL or empty")
    If aXSLStream Is Nothing Then Throw New Exception(System.Reflection.MethodBase.GetCurrentMethod().ToString + " : aXSLStream is NULL")
    ' The key is stored in the path field only as a name; with m_Extern False, getTransformer
    ' never checks the file system and Recompile stays off.
    m_XSLFullPath = aXSLKey
    m_Extern = False
    m_XSL = createTransformer(aXSLStream)
    m_modifiedDate = Now
    m_Recompile = False
  End Sub

  Private Function getTransformer() As XsltTransformer
    Try
      Dim time As New Stopwatch
      Dim modifiedDate As Date
      time.Reset()
      time.Start()

      If m_Extern Then
        modifiedDate = IO.File.GetLastWriteTime(m_XSLFullPath)
        If (Date.Compare(m_modifiedDate, modifiedDate) <> 0) And m_Recompile Then
          ' Any difference in write time, earlier or later, triggers this; the fields are replaced
          ' only after compiling succeeds, so a compile error keeps the previous transformer and
          ' date and the next access retries.
          Dim xsl As XsltTransformer = createTransformer()
          m_modifiedDate = modifiedDate
          m_XSL = xsl
        End If
      End If
      time.Stop()
      m_AccessTime = time.ElapsedMilliseconds
      Return m_XSL
    Catch ex As Exception
      Throw ex
    End Try

  End Function

  Private Function createTransformer() As XsltTransformer

    Dim errors As New ArrayList
    Try
      Dim tranformationTime As New Stopwatch
      tranformationTime.Reset()
      tranformationTime.Start()
      Using xsl As IO.StreamReader = New IO.StreamReader(m_XSLFullPath)
        Dim compiler = (New Processor()).NewXsltCompiler
        ' The stylesheet's folder plus a trailing separator becomes the base URI, so relative
        ' includes and imports resolve beside the script; C:\xsl\main.xsl gives C:\xsl\, and
        ' without the separator the last folder name would be dropped during resolution.
        Dim baseU As String = IO.Path.GetDirectoryName(m_XSLFullPath)
        compiler.BaseUri = New Uri(baseU + IO.Path.DirectorySeparatorChar)

        ' Saxon adds the static errors found while compiling to this list, which the general catch
        ' below turns into the exception message.
        compiler.ErrorList = errors
        Dim xmlTransformer As XsltTransformer = compiler.Compile(xsl).Load()
        tranformationTime.Stop()
        m_TransformationTime = tranformationTime.ElapsedMilliseconds
        Return xmlTransformer
      End Using
    Catch ex As IO.FileNotFoundException
      Throw ex

    Catch ex As Exception
      Dim strexe As String = Nothing
      For Each item In errors
        If String.IsNullOrEmpty(strexe) Then
          strexe = item.ToString
        Else
          strexe += vbCrLf + item.ToString
        End If
      Next
      ' Collected compiler messages are joined with CRLF; when none were collected strexe is still
      ' Nothing and the original exception's message is used.
      Throw New Exception(If(strexe, ex.Message), ex)
    End Try
  End Function

  Private Function createTransformer(ByVal aXSLStream As IO.StringReader) As XsltTransformer
    Dim errors As New ArrayList
    Try
      Dim tranformationTime As New Stopwatch
      tranformationTime.Reset()
      tranformationTime.Start()
      ' Unlike the file overload, no BaseUri is set on this compiler.
      Dim compiler = (New Processor()).NewXsltCompiler
      compiler.ErrorList = errors
      Dim xmlTransformer As XsltTransformer = compiler.Compile(aXSLStream).Load()
      tranformationTime.Stop()
      m_TransformationTime = tranformationTime.ElapsedMilliseconds
      Return xmlTransformer
    Catch ex As IO.FileNotFoundException
      Throw ex

    Catch ex As Exception
      Dim strexe As String = Nothing
      For Each item In errors
        If String.IsNullOrEmpty(strexe) Then
          strexe = item.ToString
        Else
          strexe += vbCrLf + item.ToString
        End If
      Next
      Throw New Exception(If(strexe, ex.Message), ex)
    End Try
  End Function

End Class
