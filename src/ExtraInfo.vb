''' <summary>
''' What the workshop leaves for an unattended install before it writes "1" on the pipe: a pbo
''' file of XML, &lt;ExtraInfo&gt; with Headline, Company and ReferrerUID, in CommonConstant.TempPath.
''' </summary>
Public Class ExtraInfo
    Public Shared ReadOnly Property FilePath As String
        Get
            Return IO.Path.Combine(CommonConstant.TempPath, "ExtraInfo")
        End Get
    End Property

    Public Property Headline As String
    Public Property Company As String
    Public Property ReferrerUID As String

    ''' <summary>
    ''' Returns Nothing when the file is missing, unreadable or lacks one of the three elements.
    ''' </summary>
    Public Shared Function ReadInfo() As ExtraInfo
        Dim doc = PboFile.ReadPboFileAsXmlDoc(FilePath)
        If doc Is Nothing Then Return Nothing
        Try
            Return New ExtraInfo With {
                .Headline = doc.SelectSingleNode("ExtraInfo/Headline").InnerText,
                .Company = doc.SelectSingleNode("ExtraInfo/Company").InnerText,
                .ReferrerUID = doc.SelectSingleNode("ExtraInfo/ReferrerUID").InnerText
            }
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
End Class
