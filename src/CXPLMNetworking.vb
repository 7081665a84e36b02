' Exposes HTTP GET and POST calls to COM clients and returns the response body as a string. The
' host-part methods build a URL and pass it to the matching url-only method. That method passes
' the request and response text to DebugLog and calls the shared private request routine. It wraps
' any failure in a new exception that starts with the URL. The request routine changes the
' process-wide TLS setting only for the duration of one call.
Imports System.IO
Imports System.Net
Imports System.Text

<ComClass(CXPlmNetworking.ClassID, CXPlmNetworking.InterfaceID, CXPlmNetworking.EventID)>
Public Class CXPlmNetworking

#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class
    ' and its COM interfaces. If you change them, existing
    ' clients will no longer be able to access the class.
    Public Const ClassID As String = "95B482DD-B30F-4330-99DA-3F778BEECF0C"
    Public Const InterfaceID As String = "9607D5F0-1058-4F35-8E2E-101A30ACCCAB"
    Public Const EventID As String = "A621E132-6221-404F-8CD3-DA27FF766C5D"
#End Region

    Public Function PostNetworkData(
        ByVal protocol As String,
        ByVal host As String,
        ByVal port As Integer,
        ByVal urlComp As String,
        ByVal payload As String,
        ByVal contentType As String) As String

        Dim url As String = String.Format("{0}://{1}:{2}/{3}", protocol, host, port, urlComp)

        Return PostNetworkData2(url, payload, contentType)

    End Function

    Public Function PostNetworkData2(
    ByVal url As String,
    ByVal payload As String,
    ByVal contentType As String) As String

        Try
            DebugLog($"{url}" & vbNewLine & $"{contentType}" & vbNewLine & $"{payload}")

            Dim response As String = GetWebResponse_OlderFramework("POST", url, payload, contentType)

            DebugLog(response)

            Return response

        Catch ex As Exception
            DebugLog(ex)
            ' The new message is the URL followed by every non-empty message in the exception
            ' chain, and the original exception stays attached as InnerException for callers that
            ' need its type.
            Throw New Exception($"{url}: {ExToString(ex)}", ex)
        Finally
            DebugLog("End")
        End Try

    End Function

    Public Function GetNetworkData(
        ByVal protocol As String,
        ByVal host As String,
        ByVal port As Integer,
        ByVal urlComp As String) As String

        Dim url As String = String.Format("{0}://{1}:{2}/{3}", protocol, host, port, urlComp)

        Return GetNetworkData2(url)

    End Function

    Public Function GetNetworkData2(
            ByVal url As String) As String

        Try
            DebugLog($"{url}")

            ' Passing Nothing as payload makes the request routine skip both the request body and
            ' the content type.
            Dim response As String = GetWebResponse_OlderFramework("GET", url, Nothing, Nothing)

            DebugLog(response)

            Return response

        Catch ex As Exception
            DebugLog(ex)
            Throw New Exception($"{url}: {ExToString(ex)}", ex)
        Finally
            DebugLog("End")
        End Try

    End Function

    ''' <summary>
    ''' Walks the InnerException chain from the outermost exception inward, adding each trimmed
    ''' non-empty message on its own line; an outer "Request failed" wrapping "Unable to connect"
    ''' gives those two lines in that order.
    ''' </summary>
    Private Function ExToString(ex As Exception)

        Dim msgs As New Text.StringBuilder

        Dim ix As Exception = ex

        While ix IsNot Nothing

            Dim msg As String = $"{ix.Message}".Trim()

            If Not String.IsNullOrEmpty(msg) Then
                msgs.AppendLine(msg)
            End If

            ix = ix.InnerException
        End While

        Return msgs.ToString()

    End Function

    ' Utility function for .NET versions older than .NET 4.5
    ' Does not support gzip, more modern .NET 4.5-style usage is preferred
    ' So why is this used? We need that backwards-compatibility support.
    ' This is but one problem with using HttpWebRequest; there are others.
    Private Function GetWebResponse_OlderFramework(
        requestVerb As String,
        url As String,
        payload As String,
        contentType As String) As String

        ' SecurityProtocol applies to the whole process, so the current value is saved here and
        ' restored in the Finally block whether the request succeeds or throws.
        Dim SPM_SecurityProtocol As SecurityProtocolType = ServicePointManager.SecurityProtocol

        Try

            ServicePointManager.Expect100Continue = True

            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls11 Or SecurityProtocolType.Tls12 Or SecurityProtocolType.Tls

            Dim request As HttpWebRequest = TryCast(WebRequest.Create(url), HttpWebRequest)

            If request Is Nothing Then
                Throw New Exception("Unable to cast WebRequest to HttpWebRequest")
            End If

            request.Method = requestVerb

            ' Accepts the server certificate only when validation reported no policy errors; the
            ' callback is set on this request, not process-wide.
            request.ServerCertificateValidationCallback = Function(sender As Object, cert As System.Security.Cryptography.X509Certificates.X509Certificate, chain As System.Security.Cryptography.X509Certificates.X509Chain, sslPolicyErr As System.Net.Security.SslPolicyErrors) sslPolicyErr = System.Net.Security.SslPolicyErrors.None

            ' An empty or Nothing payload sends no body and leaves ContentType unset, even for
            ' POST.
            If Not String.IsNullOrEmpty(payload) Then
                request.ContentType = contentType

                Using reqStream As New StreamWriter(request.GetRequestStream())
                    reqStream.Write(payload)
                End Using
            End If

            ' GetResponse throws a WebException for error status codes, which reaches the caller's
            ' wrapping catch block.
            Dim response As WebResponse = request.GetResponse()

            Using resStream As New StreamReader(response.GetResponseStream())
                Return resStream.ReadToEnd()
            End Using
        Finally
            ServicePointManager.SecurityProtocol = SPM_SecurityProtocol
        End Try

    End Function


    Private Sub DebugLog(o As Object)

    End Sub


End Class
