' Func stores strings in files as hex-encoded UTF-8 text, reads them back, and uses this to keep a
' machine-wide application GUID with a flag. WriteStringToPboFile encodes through StringToByte and
' writes two hex digits per byte on a single line, and ReadPboFileToString reverses this through
' ByteToString. ConfirmGuid keeps a "guid|flag" record in the common application data folder and
' falls back to the local application data folder when that fails. It sets CommonConstant.AppGUID
' on every path that returns.
Imports System.IO
Imports System.Text.RegularExpressions

Public Class Func
    '    ''' <summary>
    '    ''' 将一个字符串写到指定路径的PBO文件中
    '    ''' </summary>
    '    ''' <param name="path">文件路径</param>
    '    ''' <param name="Str">要写的字符串</param>
    Public Shared Sub WriteStringToPboFile(ByVal path As String, ByVal Str As String)
        ' OpenTextFileWriter is called with append False, so each call replaces the whole file
        ' rather than adding to it.
        Dim MyFileWriter As StreamWriter

        ' 打开一个文本文件，准备写入
        MyFileWriter = My.Computer.FileSystem.OpenTextFileWriter(path, False)

        ' 转换为byte数组
        Dim data As Byte() = StringToByte(Str)

        ' 逐个byte转化为一个hex字节(等于两个数位)，并添加到字符串末尾
        Dim hexText As String
        hexText = ""
        For i As Integer = 0 To (data.Length - 1)
            ' Hex gives uppercase digits without a leading zero, so PadLeft keeps every byte at
            ' two characters, for example byte 10 becomes "A" and then "0A". An empty input writes
            ' an empty file.
            hexText += Hex(data(i)).PadLeft(2, "0")
        Next

        ' 将hex字符串写到pbo文件
        MyFileWriter.Write(hexText)

        ' 关闭pbo文件
        MyFileWriter.Close()
    End Sub


    '    ''' <summary>
    '    ''' 将一个指定路径的PBO文件转换为字符串
    '    ''' </summary>
    '    ''' <param name="path">文件路径</param>
    Public Shared Function ReadPboFileToString(ByVal path As String) As String
        ' Only the first line is read, which holds everything because the writer never emits line
        ' breaks.
        Dim MyFileReader As StreamReader

        ' 打开pbo文件，准备读入
        MyFileReader = My.Computer.FileSystem.OpenTextFileReader(path)

        ' 从pbo文件读入一行字符串
        Dim str As String
        ' An empty file makes ReadLine return Nothing, so str.Length below throws, and
        ' ConfirmGuid's inner Try catches that.
        str = MyFileReader.ReadLine()

        ' 关闭pbo文件
        MyFileReader.Close()

        ' 每两个字符组成一个hex值，将所有的hex值转化为一个byte数组
        Dim data(str.Length / 2 - 1) As Byte
        For i As Integer = 0 To (str.Length - 1) Step 2
            Dim s As String = str(i) + str(i + 1)
            ' Each pair becomes one byte, for example "E4B8AD" gives E4, B8 and AD at indexes 0, 1
            ' and 2.
            data(i / 2) = Int32.Parse(s, Globalization.NumberStyles.AllowHexSpecifier)
        Next

        ' 将byte数据构造为一个字符串并返回
        Return ByteToString(data)
    End Function

    ''' <summary>
    ''' Both conversions use UTF-8, so the hex round trip restores the original string.
    ''' </summary>
    Public Shared Function StringToByte(ByVal s As String) As Byte()
        Return System.Text.Encoding.UTF8.GetBytes(s)
    End Function

    Public Shared Function ByteToString(ByVal b As Byte()) As String
        Return System.Text.Encoding.UTF8.GetChars(b)
    End Function

    Public Shared Function ConfirmGuid() As Boolean
        Try
            Dim AppUUIDCachePath = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + "\DratenoSoft\PboCAD\App"
            Directory.CreateDirectory(AppUUIDCachePath)
            Dim UuidCacheFilePath = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + "\DratenoSoft\PboCAD\App\UUID"
            ' On first run a fresh GUID is stored with flag "0" and the result is False.
            If Not File.Exists(UuidCacheFilePath) Then
                Dim uuid = Guid.NewGuid
                Func.WriteStringToPboFile(UuidCacheFilePath, uuid.ToString & "|" & "0")
                CommonConstant.AppGUID = uuid
                Return False
            Else
                Try
                    Dim contents = Func.ReadPboFileToString(UuidCacheFilePath).Split("|"c)
                    ' The record must contain exactly one "|" to be accepted.
                    If contents.Length = 2 Then
                        Dim hexRegex As New Regex("^([0-9a-fA-F]){8}-([0-9a-fA-F]){4}-([0-9a-fA-F]){4}-([0-9a-fA-F]){4}-([0-9a-fA-F]){12}$")
                        ' The pattern matches the dashed 8-4-4-4-12 form that Guid.ToString
                        ' writes.
                        If hexRegex.IsMatch(contents(0)) Then
                            ' The stored GUID is kept whatever the flag is, and only the flag "1"
                            ' returns True.
                            CommonConstant.AppGUID = New Guid(contents(0))
                            If contents(1) = "1" Then
                                Return True
                            Else
                                Return False
                            End If
                        End If
                    End If
                Catch ex As Exception

                End Try
                ' A record that is malformed or unreadable falls through to here and is
                ' overwritten with a new GUID and flag "0".
                Dim uuid = Guid.NewGuid
                Func.WriteStringToPboFile(UuidCacheFilePath, uuid.ToString & "|" & "0")
                CommonConstant.AppGUID = uuid
                Return False
            End If
        Catch ex As Exception
            ' This is reached when any step outside the inner Try throws, and it repeats the same
            ' logic under the local application data folder.
            Dim AppUUIDCachePath = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) + "\DratenoSoft\PboCAD\DratenoDesignCenter\App"
            Directory.CreateDirectory(AppUUIDCachePath)
            Dim UuidCacheFilePath = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) + "\DratenoSoft\PboCAD\DratenoDesignCenter\App\UUID"
            If Not File.Exists(UuidCacheFilePath) Then
                Dim uuid = Guid.NewGuid
                Func.WriteStringToPboFile(UuidCacheFilePath, uuid.ToString & "|" & "0")
                CommonConstant.AppGUID = uuid
                Return False
            Else
                Try
                    Dim contents = Func.ReadPboFileToString(UuidCacheFilePath).Split("|"c)
                    If contents.Length = 2 Then
                        Dim hexRegex As New Regex("^([0-9a-fA-F]){8}-([0-9a-fA-F]){4}-([0-9a-fA-F]){4}-([0-9a-fA-F]){4}-([0-9a-fA-F]){12}$")
                        If hexRegex.IsMatch(contents(0)) Then
                            CommonConstant.AppGUID = New Guid(contents(0))
                            If contents(1) = "1" Then
                                Return True
                            Else
                                Return False
                            End If
                        End If
                    End If
                Catch ex1 As Exception

                End Try
                Dim uuid = Guid.NewGuid
                Func.WriteStringToPboFile(UuidCacheFilePath, uuid.ToString & "|" & "0")
                CommonConstant.AppGUID = uuid
                Return False
            End If
        End Try
    End Function

End Class
