Imports System.IO
Imports System.Net
Imports System.Text

Public Class Http
    ''' <summary>
    ''' A POST of the fields as an url-encoded form. Files can't be sent this way, and no caller
    ''' sends any. A rangeFrom above 0 asks for the answer from that byte on.
    ''' </summary>
    Public Shared Function GetPOSTWebRequest(url As String, fields As Dictionary(Of String, String), files As String(), Optional rangeFrom As Long = 0) As HttpWebRequest
        If files IsNot Nothing AndAlso files.Length > 0 Then Throw New NotSupportedException("files")
        Dim body = Encoding.UTF8.GetBytes(String.Join("&", fields.Select(Function(f) Uri.EscapeDataString(f.Key) & "=" & Uri.EscapeDataString(f.Value))))
        Dim request As HttpWebRequest = WebRequest.Create(url)
        request.Method = "POST"
        request.ContentType = "application/x-www-form-urlencoded"
        request.ContentLength = body.Length
        If rangeFrom > 0 Then request.AddRange(rangeFrom)
        Using stream = request.GetRequestStream()
            stream.Write(body, 0, body.Length)
        End Using
        Return request
    End Function

    Public Shared Function GetResponseAsString(response As HttpWebResponse, encoding As Encoding) As String
        Using reader As New StreamReader(response.GetResponseStream(), encoding)
            Return reader.ReadToEnd()
        End Using
    End Function
End Class
