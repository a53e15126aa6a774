Imports System.Net
Imports Newtonsoft.Json.Linq

''' <summary>
''' The calls to the product's API under CommonConstant.HttpAPIUrl. Each gives an empty answer on
''' any failure.
''' </summary>
Public Class HttpAPI
    ''' <summary>
    ''' One entry a file to install: "&lt;path under HttpAPIUrl&gt;:&lt;its FileTimeUtc&gt;".
    ''' </summary>
    Public Shared Function GetResourceList() As List(Of String)
        Try
            Return GetJson("ResourceList.ashx").Select(Function(t) t.ToString).ToList
        Catch ex As Exception
            Return New List(Of String)
        End Try
    End Function

    ''' <summary>
    ''' The app catalogue, a JSON array for AppInfo.Parse.
    ''' </summary>
    Public Shared Function GetAppList() As JArray
        Try
            Return GetJson("AppList.json")
        Catch ex As Exception
            Return New JArray
        End Try
    End Function

    Private Shared Function GetJson(path As String) As JArray
        Dim request As HttpWebRequest = WebRequest.Create(CommonConstant.HttpAPIUrl & path)
        Using response As HttpWebResponse = request.GetResponse()
            Return JArray.Parse(Http.GetResponseAsString(response, Text.Encoding.UTF8))
        End Using
    End Function
End Class
