' Provides MD5 helpers that hash a byte array, a file or a string and return the digest as hex,
' plus a text file format that stores a string as the hex digits of its UTF-8 bytes on one line.
' WriteStringToPboFile and ReadPboFileToString undo each other, and the XmlDocument wrappers pass
' a document's markup through them, turning failures into False or Nothing.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Hashes come back as lowercase hex from BytesToHex, so a 16-byte MD5 digest always gives a
''' 32-character string.
''' </summary>
Public Class MD5
    Public Shared Function CalByteSMD5(Bytes As Byte()) As String
        Dim MD5 As New System.Security.Cryptography.MD5CryptoServiceProvider
        Dim ByteMD5 As Byte() = MD5.ComputeHash(Bytes)
        Return BytesToHex(ByteMD5)
    End Function

    Public Shared Function CalFileMD5(file As String) As String
        Dim MD5 As New System.Security.Cryptography.MD5CryptoServiceProvider
        ' FileShare.Read lets other processes keep reading the file while it is hashed; the stream
        ' is disposed right after the digest is computed.
        Dim CalFile As New System.IO.FileStream(file, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.Read)
        Dim ByteMD5 As Byte() = MD5.ComputeHash(CalFile)
        CalFile.Dispose()
        Return BytesToHex(ByteMD5)
    End Function

    Public Shared Function CalStrMD5(InStr As String) As String
        Dim MD5 As New System.Security.Cryptography.MD5CryptoServiceProvider
        ' Encoding.Default depends on the platform, so non-ASCII text can hash differently from
        ' the same text hashed as UTF-8 bytes through CalByteSMD5.
        Dim Bytes As Byte() = System.Text.Encoding.Default.GetBytes(InStr)
        Dim ByteMD5 As Byte() = MD5.ComputeHash(Bytes)
        Return BytesToHex(ByteMD5)
    End Function

    Public Shared Function BytesToHex(bt As Byte()) As String
        Dim temp As String = ""
        For i As Integer = 0 To bt.Length - 1
            ' The x2 format gives two lowercase hex digits per byte, for example 10 becomes 0a.
            temp += bt(i).ToString("x2")
        Next
        Return temp
    End Function

End Class

Public Class PboFile

    Public Shared Function WriteXmlDocToPboFile(SavePath As String, XmlDoc As Xml.XmlDocument) As Boolean
        Try
            WriteStringToPboFile(SavePath, XmlDoc.InnerXml)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing both for a missing file and for contents that fail to decode or parse as
    ''' XML.
    ''' </summary>
    Public Shared Function ReadPboFileAsXmlDoc(Path As String) As Xml.XmlDocument
        If File.Exists(Path) = True Then
            Try
                Dim XmlStr As String = ReadPboFileToString(Path)
                Dim XmlDoc As New Xml.XmlDocument
                XmlDoc.InnerXml = XmlStr
                Return XmlDoc
            Catch ex As Exception
                Return Nothing
            End Try
        Else
            Return Nothing
        End If
    End Function

    Public Shared Sub WriteStringToPboFile(path As String, Str As String)
        Dim writer As StreamWriter
        writer = My.Computer.FileSystem.OpenTextFileWriter(path, False)
        Dim Buff() As Byte
        Buff = StringToByte(Str)
        Dim FileStr As String = ""
        For i As Integer = 0 To Buff.Length - 1
            ' Hex returns uppercase digits with no leading zero, so PadLeft keeps every byte at
            ' two characters; byte 10 becomes 0A, and é, whose UTF-8 bytes are C3 A9, is stored as
            ' C3A9.
            FileStr = FileStr & Hex(Buff(i)).PadLeft(2, "0")
        Next

        writer.Write(FileStr)
        writer.Close()
    End Sub
    Public Shared Function ReadPboFileToString(path As String) As String
        Dim reader As StreamReader = My.Computer.FileSystem.OpenTextFileReader(path)
        Dim Str As String
        ' Only the first line is read, which holds the whole content because the writer emits no
        ' line breaks.
        Str = reader.ReadLine()
        reader.Close()
        ' The upper bound is half the length minus one, so four hex characters give two bytes at
        ' indexes 0 and 1.
        Dim bt((Str.Length / 2) - 1) As Byte
        For i As Integer = 0 To Str.Length - 1 Step 2
            Dim a As String = Str(i) & Str(i + 1)
            ' AllowHexSpecifier accepts either letter case, so uppercase digits from the writer
            ' parse back; for example 3C61 decodes to the bytes 3C and 61, the text <a.
            bt(i / 2) = Integer.Parse(a, System.Globalization.NumberStyles.AllowHexSpecifier)
        Next
        Return ByteToString(bt)
    End Function

    Public Shared Function StringToByte(ByVal s As String) As Byte()
        '--------------------------------------------------------------------------------
        '过程:  StringToByte
        '描述:  把一个字符串（可以是中英文），转化为byte数组
        '--------------------------------------------------------------------------------
        Return System.Text.Encoding.UTF8.GetBytes(s)
    End Function

    Public Shared Function ByteToString(ByVal b() As Byte) As String
        ' ----------------------------------------------------------------------------
        '过程:  ByteToString
        '描述:  把一个byte数组，转化为字符串（可以处理中英文）
        ' ----------------------------------------------------------------------------
        ' Decoding with UTF-8 matches StringToByte, so non-ASCII text survives the round trip.
        Return New String(System.Text.Encoding.UTF8.GetChars(b))
    End Function
End Class
