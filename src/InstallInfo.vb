''' <summary>
''' Represents one installed app whose registration is an XML file under Reg and whose files live
''' under App, both named by its GUID. Assigning a new GUID drives loading: it sets the custom-id
''' flag, reads the registration file through Load when Installed holds, then scans the app folder
''' for dll suffixes through ValidSupport. Update writes the current values back to that file and
''' raises change notices so bound views re-read Installed and NeedUpdate. GetAllInstallGUID scans
''' the Reg folder, builds an instance for each file name shaped like a GUID, and returns the
''' installed ones ordered by Index through InstallInfoComparer.
''' </summary>
Public Class InstallInfo
    Implements ComponentModel.INotifyPropertyChanged
    Public Event PropertyChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs) Implements ComponentModel.INotifyPropertyChanged.PropertyChanged

    Public Property Name As String

    ''' <summary>
    ''' This is the default for entries whose registration file has no index element, so in
    ''' GetAllInstallGUID they sort after any entry with a smaller stored index.
    ''' </summary>
    Public Property Index As Integer = 9999
    Private _IsDragging As Boolean
    Public Property IsDragging As Boolean
        Set(value As Boolean)
            If _IsDragging <> value Then
                _IsDragging = value
                RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs("IsDragging"))
            End If
        End Set
        Get
            Return _IsDragging
        End Get
    End Property

    Private GUID_Private As String = "00000000-0000-0000-0000-000000000000"
    ''' <summary>
    ''' Matches ids whose first group is eight ASCII letters or digits and whose other groups are
    ''' all zeros, ignoring case; any nonzero character after the first hyphen makes it fail.
    ''' </summary>
    Private ReadOnly CustomRegex As New System.Text.RegularExpressions.Regex("^(?<id>(?:\d|[a-z]){8})-0{4}-0{4}-0{4}-0{12}$", System.Text.RegularExpressions.RegexOptions.IgnoreCase)

    Public Property GUID As String
        Set(value As String)
            ' Assigning the current value again does nothing, so Load and ValidSupport run only
            ' when the id really changes; both need the new value because Dir and RegFile are
            ' built from it.
            If GUID_Private <> value Then
                GUID_Private = value
                IsCustomData = CustomRegex.IsMatch(value)

                ' Load reads the registration file named by the new id and overwrites Name, Index,
                ' Path and the other stored fields; ValidSupport then refreshes the two dll-based
                ' support flags from the app folder.
                Load()
                ValidSupport()
            End If
        End Set
        Get
            Return GUID_Private
        End Get
    End Property
    Private _IsCustomData As Boolean
    ''' <summary>
    ''' Unlike the neighbouring flags, a change here raises no PropertyChanged, so bindings see the
    ''' new value only when they read it again.
    ''' </summary>
    Public Property IsCustomData As Boolean
        Set(value As Boolean)
            If _IsCustomData <> value Then
                _IsCustomData = value
            End If
        End Set
        Get
            Return _IsCustomData
        End Get
    End Property
    ''' <summary>
    ''' Dir and RegFile both join CommonConstant.InstallPath with a subfolder and the id, so
    ''' Installed, Load and Update always follow the current GUID.
    ''' </summary>
    Public ReadOnly Property Dir As String
        Get
            Return CommonConstant.InstallPath & "App\" & GUID
        End Get
    End Property

    Public ReadOnly Property RegFile As String
        Get
            Return CommonConstant.InstallPath & "Reg\" & GUID
        End Get
    End Property

    Public Property UpdateDate As String = ""
    Public Property InstallDate As String = ""
    ''' <summary>
    ''' Built from CommonConstant.ServerSite, a fixed image query and Path, with %5C, the
    ''' URL-encoded backslash, placed before cover.png.
    ''' </summary>
    Public ReadOnly Property Cover As String
        Get
            Return CommonConstant.ServerSite & "/TELLEZA/API/appimage.ashx?path=" & Path & "%5Ccover.png"
        End Get
    End Property
    Public Property backColor As String = "#FF008BFF"
    Public Property oldmd5 As String
    Public Property newmd5 As String
    Public Property version As String = "1.0.0.0"
    Public Property VIP As Boolean = False
    Public Property SystemIndex As Integer
    Public Property ResourceFrom As String = ""

    Private _IsBusy As Boolean
    Public Property IsBusy As Boolean
        Get
            Return _IsBusy
        End Get
        Set(value As Boolean)
            If value <> _IsBusy Then
                _IsBusy = value
                RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("IsBusy"))

            End If
        End Set
    End Property
    Private _IsGotSharedSignal As Boolean
    Public Property IsGotSharedSignal As Boolean
        Get
            Return _IsGotSharedSignal
        End Get
        Set(value As Boolean)
            If value <> _IsGotSharedSignal Then
                _IsGotSharedSignal = value
                RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("IsGotSharedSignal"))

            End If
        End Set
    End Property
    Private _IsSettingsShared As Boolean
    Public Property IsSettingsShared As Boolean
        Get
            Return _IsSettingsShared
        End Get
        Set(value As Boolean)
            If value <> _IsSettingsShared Then
                _IsSettingsShared = value
                RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("IsSettingsShared"))

            End If
        End Set
    End Property

    Private _IsSupportZW As Boolean
    Public Property IsSupportZW As Boolean
        Get
            Return _IsSupportZW
        End Get
        Set(value As Boolean)
            If value <> _IsSupportZW Then
                _IsSupportZW = value
                RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("IsSupportZW"))

            End If
        End Set
    End Property

    Private _IsSupportGstar As Boolean
    Public Property IsSupportGstar As Boolean
        Get
            Return _IsSupportGstar
        End Get
        Set(value As Boolean)
            If value <> _IsSupportGstar Then
                _IsSupportGstar = value
                RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("IsSupportGstar"))

            End If
        End Set
    End Property

    Private _IsSupportCS As Boolean
    Public Property IsSupportCS As Boolean
        Get
            Return _IsSupportCS
        End Get
        Set(value As Boolean)
            If value <> _IsSupportCS Then
                _IsSupportCS = value
                RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("IsSupportCS"))

            End If
        End Set
    End Property

    Private _IsSupportBrics As Boolean
    Public Property IsSupportBrics As Boolean
        Get
            Return _IsSupportBrics
        End Get
        Set(value As Boolean)
            If value <> _IsSupportBrics Then
                _IsSupportBrics = value
                RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("IsSupportBrics"))

            End If
        End Set
    End Property
    Private _CanUninstall As Boolean = True
    Public Property CanUninstall As Boolean
        Get
            Return _CanUninstall
        End Get
        Set(value As Boolean)
            If value <> _CanUninstall Then
                _CanUninstall = value
                RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("CanUninstall"))
            End If
        End Set
    End Property
    Public Property used As Boolean = True

    ''' <summary>
    ''' True only when the app is installed, a new hash is known and it differs from the stored one;
    ''' VB string comparison treats Nothing as empty, so an unset newmd5 gives False. Example: an
    ''' installed app with oldmd5 abc and newmd5 abd gives True.
    ''' </summary>
    Public ReadOnly Property NeedUpdate As Boolean
        Get
            Return Installed AndAlso newmd5 <> "" AndAlso (oldmd5 <> newmd5)
        End Get
    End Property

    Private _Path As String = ""
    ''' <summary>
    ''' Plain setter with no change notice; Load fills it from the path element and Cover reads it.
    ''' </summary>
    Public Property Path As String
        Get
            Return _Path
        End Get
        Set(value As String)
            _Path = value
        End Set
    End Property

    ''' <summary>
    ''' Needs both the registration file and the app folder; with either one alone the app counts as
    ''' not installed, so Load skips reading and NeedUpdate is False.
    ''' </summary>
    Public ReadOnly Property Installed As Boolean
        Get
            If (IO.File.Exists(RegFile) AndAlso IO.Directory.Exists(Dir)) Then
                Return True
            End If
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Only top-level files of the app folder are checked; if the folder is missing or unreadable
    ''' the exception is swallowed and both flags keep their earlier values. IsSupportCS and
    ''' IsSupportBrics are not set here.
    ''' </summary>
    Private Sub ValidSupport()
        Try


            Dim GstarFiles = IO.Directory.GetFiles(IO.Path.Combine(CommonConstant.InstallPath, "App\" & GUID), "*.dll", IO.SearchOption.TopDirectoryOnly)
            ' The suffix match ignores case, so a file named Tool_G24.DLL sets IsSupportGstar and
            ' tool_z.dll sets IsSupportZW.
            IsSupportGstar = GstarFiles.Any(Function(a) a.EndsWith("_g24.dll", StringComparison.OrdinalIgnoreCase))
            IsSupportZW = GstarFiles.Any(Function(a) a.EndsWith("_z.dll", StringComparison.OrdinalIgnoreCase))
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Reads element by element and matches names in lower case; elements without a case, including
    ''' resourcefrom, are ignored, and fields whose element is missing keep the values the instance
    ''' already had.
    ''' </summary>
    Friend Sub Load()
        If Installed Then
            Dim reader As Xml.XmlReader = Nothing
            Try
                reader = Xml.XmlReader.Create(RegFile)

                While reader.Read()
                    Select Case reader.NodeType
                        Case Xml.XmlNodeType.Element
                            Select Case reader.Name.ToLower

                                Case "name"
                                    Name = reader.ReadInnerXml
                                Case "index"
                                    Dim Temp_Int As Integer = Index
                                    Integer.TryParse(reader.ReadInnerXml, Temp_Int)
                                    Index = Temp_Int
                                Case "guid"
                                ' The guid element is skipped because the id is already known from
                                ' the file name that chose RegFile.
                                Case "path"
                                    Path = reader.ReadInnerXml
                                Case "installdate"
                                    InstallDate = reader.ReadInnerXml
                                Case "updatedate"
                                    UpdateDate = reader.ReadInnerXml
                                Case "oldmd5"
                                    oldmd5 = reader.ReadInnerXml
                                Case "backcolor"
                                    backColor = reader.ReadInnerXml
                                Case "version"
                                    version = reader.ReadInnerXml
                                Case "used"
                                    ' Update stores these flags as 1 or 0, which CBool turns back
                                    ' into True or False; words such as True also convert, but
                                    ' other text throws and the outer Catch ends the read, leaving
                                    ' later elements unread.
                                    used = CBool(reader.ReadInnerXml)
                                Case "vip"
                                    VIP = CBool(reader.ReadInnerXml)
                                Case "canuninstall"
                                    CanUninstall = CBool(reader.ReadInnerXml)
                                Case "systemindex"
                                    Dim Temp_Int As Integer = SystemIndex
                                    Integer.TryParse(reader.ReadInnerXml, Temp_Int)
                                    SystemIndex = Temp_Int

                            End Select
                    End Select
                End While
            Catch ex As Exception

            Finally
                ' Closes the reader whether the read finished or failed; the null check covers
                ' XmlReader.Create throwing before the assignment.
                reader?.Close()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Rewrites the whole registration file from the current property values, creating it if
    ''' absent; any exception, such as a missing Reg folder, is swallowed and then no change events
    ''' are raised.
    ''' </summary>
    Public Sub Update()
        Try


            Dim xws As New Xml.XmlWriterSettings
            xws.Indent = True
            xws.NewLineChars = Environment.NewLine
            Using writer As Xml.XmlWriter = Xml.XmlWriter.Create(RegFile, xws)
                writer.WriteStartDocument(True)
                writer.WriteComment("安装信息")
                writer.WriteStartElement("installinfo")
                writer.WriteStartElement("name")
                writer.WriteString(Name)
                writer.WriteEndElement()
                writer.WriteStartElement("index")
                ' Integer values are written through implicit conversion to text, which Load
                ' parses back with Integer.TryParse.
                writer.WriteString(Index)
                writer.WriteEndElement()
                writer.WriteStartElement("guid")
                writer.WriteString(GUID)
                writer.WriteEndElement()
                writer.WriteStartElement("path")
                writer.WriteString(Path)
                writer.WriteEndElement()
                writer.WriteStartElement("installdate")
                ' On the first save the file and the InstallDate property get today's date and an
                ' empty update date.
                If InstallDate = "" Then
                    InstallDate = Now.ToString("yyyy年MM月dd日")
                    writer.WriteString(InstallDate)
                    UpdateDate = ""
                Else
                    writer.WriteString(InstallDate)
                End If
                writer.WriteEndElement()
                writer.WriteStartElement("oldmd5")
                writer.WriteString(oldmd5)
                writer.WriteEndElement()
                writer.WriteStartElement("version")
                writer.WriteString(version)
                writer.WriteEndElement()
                writer.WriteStartElement("updatedate")
                writer.WriteString(UpdateDate)
                writer.WriteEndElement()
                writer.WriteStartElement("backcolor")
                writer.WriteString(backColor)
                writer.WriteEndElement()
                writer.WriteStartElement("used")
                ' Booleans are saved as 1 or 0 so that Load can read them back with CBool.
                writer.WriteString(If(used, 1, 0))
                writer.WriteEndElement()
                writer.WriteStartElement("vip")
                writer.WriteString(If(VIP, 1, 0))
                writer.WriteEndElement()
                writer.WriteStartElement("canuninstall")
                writer.WriteString(If(CanUninstall, 1, 0))
                writer.WriteEndElement()
                writer.WriteStartElement("systemindex")
                writer.WriteString(SystemIndex)
                writer.WriteEndElement()
                writer.WriteStartElement("resourcefrom")
                writer.WriteString(ResourceFrom)
                writer.WriteEndElement()
                writer.WriteEndElement()
                writer.WriteEndDocument()
                writer.Flush()
                writer.Close()

                ' Raised after the file is closed so listeners that re-read Installed or
                ' NeedUpdate see the new file; Installed can turn True here on the first save when
                ' the app folder already exists.
                RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs("Update"))
                RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs("NeedUpdate"))
                RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs("Installed"))
            End Using
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Returns an empty array when the Reg folder does not exist.
    ''' </summary>
    Public Shared Function GetAllInstallGUID() As String()
        Dim Out As New List(Of String)
        ' Accepts names shaped like a GUID whose groups hold ASCII letters or digits in any case,
        ' so files with an extension or any other name are skipped.
        Dim RegGUID As New System.Text.RegularExpressions.Regex("^(\d|[a-z]){8}-(\d|[a-z]){4}-(\d|[a-z]){4}-(\d|[a-z]){4}-(\d|[a-z]){12}$", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        Dim RegDir As String = CommonConstant.InstallPath & "Reg"
        If IO.Directory.Exists(RegDir) Then
            Dim files = IO.Directory.GetFiles(RegDir, "*", IO.SearchOption.TopDirectoryOnly)
            Dim infoList As New List(Of InstallInfo)
            For Each File As String In files
                Dim FileName As String = IO.Path.GetFileName(File)
                If RegGUID.IsMatch(FileName) Then
                    ' Setting GUID here runs Load and ValidSupport, so Index is read from the file
                    ' before sorting.
                    Dim inf As New InstallInfo() With {
                        .GUID = FileName
                    }
                    ' Registration files without a matching app folder are dropped.
                    If inf.Installed Then
                        infoList.Add(inf)
                    End If
                End If
            Next

            Dim comp As New InstallInfoComparer()
            ' List.Sort is not stable, so entries with equal Index may come back in any order.
            infoList.Sort(comp)

            For Each inf In infoList
                Out.Add(inf.GUID)
            Next
        End If
        Return Out.ToArray
    End Function

    Public Class InstallInfoComparer
        Implements IComparer(Of InstallInfo)

        ''' <summary>
        ''' Orders ascending by Index; for example Index 2 sorts before 5, and an entry left at the
        ''' default 9999 sorts after both.
        ''' </summary>
        Public Function Compare(x As InstallInfo, y As InstallInfo) As Integer Implements IComparer(Of InstallInfo).Compare
            If x.Index < y.Index Then
                Return -1
            ElseIf x.Index > y.Index Then
                Return 1
            Else
                Return 0
            End If
        End Function
    End Class


End Class
