''' <summary>Start for a caller: xsl, get and post through the library.</summary>
Module Program

  Function Main(args As String()) As Integer
    Try
      Select Case If(args.Length > 0, args(0), "")
        Case "xsl"
          Console.WriteLine($"{FenraTraXSLTransformer.XSLProcessorName()} {FenraTraXSLTransformer.XSLProcessorVersion()}")
          Dim transformer As New FenraTraXSLTransformer(Path.GetFullPath(args(1)), False)
          Dim serializer As New Saxon.Api.Serializer
          serializer.SetOutputFile(args(3))
          Using input As New FileStream(args(2), FileMode.Open)
            Dim xsl = transformer.XSL
            xsl.SetInputStream(input, New Uri(Path.GetFullPath(args(2))))
            xsl.Run(serializer)
          End Using
          Console.WriteLine($"wrote {args(3)}")
        Case "get"
          Console.WriteLine(New CXPlmNetworking().GetNetworkData2(args(1)))
        Case "post"
          Console.WriteLine(New CXPlmNetworking().PostNetworkData2(args(1), args(3), args(2)))
        Case Else
          Console.Error.WriteLine("usage: xsl <stylesheet> <input.xml> <output> | get <url> | post <url> <contentType> <payload>")
          Return 2
      End Select
      Return 0
    Catch ex As Exception
      Console.Error.WriteLine(ex.Message)
      Return 1
    End Try
  End Function

End Module
