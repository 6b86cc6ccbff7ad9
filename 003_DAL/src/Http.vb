' Wraps synchronous HTTP calls around HttpWebRequest and Newtonsoft.Json: GET and POST return the
' response body as text, and the generic helpers deserialize that text into the requested type.
' Every request first sets the process-wide ServicePointManager protocol to TLS 1.2. A failed
' status surfaces as a WebException from GetResponse, except in Delete, which turns a status of
' 300 or more into an Exception carrying the response body.
Imports System.Net
Imports Newtonsoft.Json
Imports System.Text
Imports System.IO
Imports System

Public Class Http

    Public Shared Function [Get](Of T)(url As String) As T
        Dim json As String = GetJson(url)

        Return JsonConvert.DeserializeObject(Of T)(json)
    End Function

    Public Shared Function GetList(Of T)(url As String) As List(Of T)
        Dim json As String = GetJson(url)

        Return JsonConvert.DeserializeObject(Of List(Of T))(json)
    End Function

    Public Shared Function GetJson(url As String) As String
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

        ' The assignment to HttpWebRequest only succeeds for http and https URLs.
        ' AutomaticDecompression makes the request advertise gzip and deflate and unpacks the body
        ' before it is read.
        Dim request As HttpWebRequest = WebRequest.Create(url)
        request.AutomaticDecompression = DecompressionMethods.GZip Or DecompressionMethods.Deflate

        Using response As HttpWebResponse = request.GetResponse()
            Using stream As Stream = response.GetResponseStream()
                Using reader As StreamReader = New StreamReader(stream)
                    Return reader.ReadToEnd()
                End Using
            End Using
        End Using

    End Function

    Public Shared Function PostToObject(Of T)(url As String, data As Object) As T
        Dim str As String = PostToJson(data, url)
        Return JsonConvert.DeserializeObject(Of T)(str)
    End Function

    ''' <summary>
    ''' The argument order here is data then url, the reverse of PostToObject. ContentLength is the
    ''' UTF-8 byte count rather than the string length, so non-ASCII text is measured correctly.
    ''' </summary>
    Public Shared Function PostToJson(data As Object, url As String) As String
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
        Dim dataContentType As String = "application/json"

        Dim s As String = JsonConvert.SerializeObject(data)
        Dim postBytes() As Byte = Encoding.UTF8.GetBytes(s)

        Dim req As WebRequest = WebRequest.Create(url)

        req.ContentLength = postBytes.Length
        req.ContentType = dataContentType
        req.Method = "POST"

        Using dataStream = req.GetRequestStream()
            dataStream.Write(postBytes, 0, postBytes.Length)
            ' The request stream is closed before GetResponse so the body is complete when the
            ' request is sent.
            dataStream.Close()
            Using responseStream = req.GetResponse().GetResponseStream()
                Using responseReader = New StreamReader(responseStream)
                    Return responseReader.ReadToEnd()
                End Using
            End Using
        End Using
    End Function

    Public Shared Sub [Delete](url As String)
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

        Dim webRequest As HttpWebRequest = WebRequest.Create(url)
        webRequest.Method = "DELETE"
        Dim response As HttpWebResponse
        Try
            response = webRequest.GetResponse()
        Catch ex As WebException When ex.Response IsNot Nothing
            ' A 4xx or 5xx status comes as a WebException that carries the response.
            response = ex.Response
        End Try
        Using response
            ' StatusCode is compared by its numeric value, so redirects and errors alike raise an
            ' Exception whose message is the response body.
            If response.StatusCode >= 300 Then
                Using stream As Stream = response.GetResponseStream()
                    Using reader As StreamReader = New StreamReader(stream)
                        Dim bodyOfResponse As String = reader.ReadToEnd()
                        Throw New Exception(bodyOfResponse)
                    End Using
                End Using
            End If
        End Using
    End Sub
End Class
