' Represents one application entry from a server JSON catalog, and its properties are bound to a
' UI through INotifyPropertyChanged. The shared Parse overloads build each instance property by
' property. Along the way they derive flags and media URLs, and they copy identity fields into a
' fresh InstallInfo. Installed asks that InstallInfo for its state, and apps found to be installed
' start out selected. UtilityInfo children are attached to the Utilities collection with a
' back-reference to their owning AppInfo.
Imports Newtonsoft.Json.Linq
Imports System.Text.RegularExpressions
Imports System.ComponentModel
Imports System.Collections.ObjectModel


''' <summary>
''' Only some setters raise PropertyChanged, so bindings refresh only for those properties; for the
''' rest, a binding sees only the value present when it first reads.
''' </summary>
Public Class AppInfo
    Implements INotifyPropertyChanged

    Private _Name As String
    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set
            ' VB string comparison treats Nothing and "" as equal, so assigning "" to a never-set
            ' name raises no event.
            If Value <> _Name Then
                _Name = Value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Name"))
            End If
        End Set
    End Property

    ''' <summary>
    ''' The collection instance is created once and never replaced, so bindings to Utilities keep
    ''' seeing the same object as Parse appends children.
    ''' </summary>
    Private _Utilities As New ObservableCollection(Of UtilityInfo)
    Public ReadOnly Property Utilities() As ObservableCollection(Of UtilityInfo)
        Get
            Return _Utilities
        End Get
    End Property

    Private GUID_Private As String = "00000000-0000-0000-0000-000000000000"
    Public Property GUID() As String
        Get
            Return GUID_Private
        End Get
        Set
            ' IsCustomData is recomputed only when the GUID actually changes. For example,
            ' "1a2b3c4d-0000-0000-0000-000000000000" matches and sets it True, while a GUID with
            ' any nonzero digit after the first group sets it False.
            If GUID_Private <> Value Then
                GUID_Private = Value
                Me.IsCustomData = CustomRegex.IsMatch(Value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' The first group accepts any eight digits or letters a-z in either case, not only hex digits.
    ''' All later groups must be zeros.
    ''' </summary>
    Private ReadOnly CustomRegex As New Regex("^(?<id>(?:\d|[a-z]){8})-0{4}-0{4}-0{4}-0{12}$", RegexOptions.IgnoreCase)

    Private _IsCustomData As Boolean
    Public Property IsCustomData As Boolean
        Get
            Return _IsCustomData
        End Get
        Set(value As Boolean)
            If _IsCustomData <> value Then
                _IsCustomData = value
            End If
        End Set
    End Property

    Private _Version As String
    Public Property Version() As String
        Get
            Return _Version
        End Get
        Set
            _Version = Value
        End Set
    End Property

    Private _Path As String
    Public Property Path() As String
        Get
            Return _Path
        End Get
        Set
            _Path = Value
        End Set
    End Property

    Private _FuncInfo As String
    Public Property FuncInfo() As String
        Get
            Return _FuncInfo
        End Get
        Set
            _FuncInfo = Value
        End Set
    End Property
    Private _ShortInfo As String
    Public Property ShortInfo() As String
        Get
            Return _ShortInfo
        End Get
        Set
            _ShortInfo = Value
        End Set
    End Property
    Private _Publisher As String
    Public Property Publisher() As String
        Get
            Return _Publisher
        End Get
        Set
            _Publisher = Value
        End Set
    End Property

    Private _Copyright As String
    Public Property Copyright() As String
        Get
            Return _Copyright
        End Get
        Set
            _Copyright = Value
        End Set
    End Property

    Private _PublishDate As String
    Public Property PublishDate() As String
        Get
            Return _PublishDate
        End Get
        Set
            _PublishDate = Value
        End Set
    End Property
    Private _UpdateDate As String
    Public Property UpdateDate() As String
        Get
            Return _UpdateDate
        End Get
        Set
            _UpdateDate = Value
        End Set
    End Property

    Private _Tag As String
    Public Property Tag() As String
        Get
            Return _Tag
        End Get
        Set
            _Tag = Value
        End Set
    End Property

    Private _cadsurppout As String
    Public Property cadsurppout() As String
        Get
            Return _cadsurppout
        End Get
        Set
            _cadsurppout = Value
        End Set
    End Property

    Private _suggestLaunguage As String
    Public Property suggestLaunguage() As String
        Get
            Return _suggestLaunguage
        End Get
        Set
            _suggestLaunguage = Value
        End Set
    End Property

    Private _size As String
    Public Property size() As String
        Get
            Return _size
        End Get
        Set
            _size = Value
        End Set
    End Property

    Private _md5 As String
    Public Property md5() As String
        Get
            Return _md5
        End Get
        Set
            _md5 = Value
        End Set
    End Property
    ''' <summary>
    ''' This is an ARGB hex string (#AARRGGBB), and Parse also copies it into InstallInfo.backColor.
    ''' </summary>
    Private _backcolor As String = "#FF008BFF"
    Public Property backcolor() As String
        Get
            Return _backcolor
        End Get
        Set
            _backcolor = Value
        End Set
    End Property

    ''' <summary>
    ''' Stays "" unless Parse sees a "path" key, which builds the cover image URL.
    ''' </summary>
    Private _Cover As String = ""
    Public Property Cover() As String
        Get
            Return _Cover
        End Get
        Set
            _Cover = Value
        End Set
    End Property
    Private _Video As String = ""
    Public Property Video() As String
        Get
            Return _Video
        End Get
        Set
            _Video = Value
        End Set
    End Property
    Private _VIP As Boolean = False
    Public Property VIP As Boolean
        Get
            Return _VIP
        End Get
        Set(ByVal value As Boolean)
            _VIP = value
        End Set
    End Property
    Private _SVIP As Boolean = False
    Public Property SVIP As Boolean
        Get
            Return _SVIP
        End Get
        Set(ByVal value As Boolean)
            _SVIP = value
        End Set
    End Property
    Private _Essential As Boolean = False
    Public Property Essential As Boolean
        Get
            Return _Essential
        End Get
        Set(ByVal value As Boolean)
            _Essential = value
        End Set
    End Property
    ''' <summary>
    ''' Parse trims spaces from this value and sets DoubleClicked from whether anything remains.
    ''' </summary>
    Private _DoubleClick As String = ""
    Public Property DoubleClick As String
        Get
            Return _DoubleClick
        End Get
        Set(ByVal value As String)
            _DoubleClick = value
        End Set
    End Property
    Private _DoubleClicked As Boolean = False
    Public Property DoubleClicked As Boolean
        Get
            Return _DoubleClicked
        End Get
        Set(ByVal value As Boolean)
            _DoubleClicked = value
        End Set
    End Property
    ''' <summary>
    ''' Parse sets Systemed to True exactly when this index is nonzero.
    ''' </summary>
    Private _SystemIndex As Integer
    Public Property SystemIndex As Integer
        Get
            Return _SystemIndex
        End Get
        Set(ByVal value As Integer)
            _SystemIndex = value
        End Set
    End Property
    Private _Systemed As Boolean = False
    Public Property Systemed As Boolean
        Get
            Return _Systemed
        End Get
        Set(ByVal value As Boolean)
            _Systemed = value
        End Set
    End Property

    Private _SupportTool As Boolean
    Public Property SupportTool As Boolean
        Get
            Return _SupportTool
        End Get
        Set(ByVal value As Boolean)
            _SupportTool = value
        End Set
    End Property


    Private _IsBusy As Boolean
    Public Property IsBusy As Boolean
        Get
            Return _IsBusy
        End Get
        Set(ByVal value As Boolean)
            If value <> _IsBusy Then
                _IsBusy = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsBusy"))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Stays "-1" when the JSON has no "id" key.
    ''' </summary>
    Private _ID As String = "-1"
    Public Property ID As String
        Get
            Return _ID
        End Get
        Set(ByVal value As String)
            _ID = value
        End Set
    End Property
    Dim _WebUrl As String = ""
    Public Property WebUrl As String
        Get
            Return _WebUrl
        End Get
        Set(ByVal value As String)
            If value <> _WebUrl Then
                _WebUrl = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("WebUrl"))
            End If
        End Set
    End Property
    Dim _PackageUrl As String = ""
    Public Property PackageUrl As String
        Get
            Return _PackageUrl
        End Get
        Set(ByVal value As String)
            If value <> _PackageUrl Then
                _PackageUrl = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("PackageUrl"))
            End If
        End Set
    End Property
    ''' <summary>
    ''' Any exception, including a NullReferenceException when InstallInfo was never assigned, is
    ''' reported as not installed.
    ''' </summary>
    ReadOnly Property Installed As Boolean
        Get
            Try
                Return InstallInfo.Installed()
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    Private WithEvents _InstallInfo As InstallInfo
    Public Property InstallInfo As InstallInfo
        Get
            Return _InstallInfo
        End Get
        Set(ByVal value As InstallInfo)
            _InstallInfo = value
        End Set
    End Property

    ''' <summary>
    ''' 从Json对象解析出AppInfo对象
    ''' </summary>
    Public Shared Function Parse(JO As JObject) As AppInfo
        If JO Is Nothing Then
            Return Nothing
        End If

        ' The InstallInfo is created before the loop so that the name, guid, path, md5 and
        ' backcolor cases can copy their values into it as they are read.
        Dim AI As New AppInfo()
        AI.InstallInfo = New InstallInfo()
        ' Any conversion failure inside the loop discards the whole entry and returns Nothing, not
        ' a partly filled object. Examples are a non-boolean "vip" value, or "utilities" that is
        ' not an array of objects.
        Try
            For Each P As JProperty In JO.Properties
                ' Keys are matched case-insensitively by lowercasing, and unrecognised keys are
                ' ignored.
                Select Case P.Name.ToLower()
                    Case "cadtools"
                        ' SVIP is always the opposite of SupportTool, so an entry that supports
                        ' tools is never marked SVIP by this key.
                        AI.SupportTool = P.Value
                        AI.SVIP = Not AI.SupportTool
                    Case "bbskey"
                        AI.WebUrl = P.Value.ToString()
                    Case "packageurl"
                        AI.PackageUrl = P.Value.ToString()
                    Case "name"
                        AI.Name = P.Value.ToString()
                        AI.InstallInfo.Name = AI.Name
                    Case "guid"
                        AI.GUID = P.Value.ToString()
                        AI.InstallInfo.GUID = AI.GUID
                    Case "version"
                        AI.Version = P.Value.ToString()
                    Case "path"
                        AI.Path = P.Value.ToString()
                        AI.InstallInfo.Path = AI.Path
                        ' %5C is a URL-encoded backslash. For path "abc", the query ends in
                        ' path=abc%5Ccover.png, which the server receives as abc\cover.png.
                        AI.Cover = CommonConstant.ServerSite & "/TELLEZA/API/appimage.ashx?path=" & AI.Path & "%5Ccover.png"
                    Case "video"
                        ' The URL uses whatever Path holds at this moment, so it contains the real
                        ' folder only if "path" came earlier in the JSON object. An empty video
                        ' name leaves Video as "".
                        Dim videoName = P.Value.ToString()
                        If videoName <> "" Then
                            AI.Video = CommonConstant.ServerSite & "/TELLEZA/API/appvideo.ashx?path=" & AI.Path & "%5C" & videoName
                        End If
                    Case "funcinfo"
                        AI.FuncInfo = P.Value.ToString()
                    Case "shortinfo"
                        AI.ShortInfo = P.Value.ToString()
                    Case "publisher"
                        AI.Publisher = P.Value.ToString()
                    Case "copyright"
                        AI.Copyright = P.Value.ToString()
                    Case "publishdate"
                        AI.PublishDate = P.Value.ToString()
                    Case "updatedate"
                        AI.UpdateDate = P.Value.ToString()
                    Case "tag"
                        AI.Tag = P.Value.ToString()
                    Case "cadsurppout"
                        AI.cadsurppout = P.Value.ToString()
                    Case "suggestlaunguage"
                        AI.suggestLaunguage = P.Value.ToString()
                    Case "size"
                        AI.size = P.Value.ToString()
                    Case "md5"
                        AI.md5 = P.Value.ToString()
                        AI.InstallInfo.newmd5 = AI.md5
                    Case "backcolor"
                        AI.backcolor = P.Value.ToString()
                        AI.InstallInfo.backColor = AI.backcolor
                    Case "vip"
                        AI.VIP = P.Value
                    Case "utilities"
                        ' Each array element must be a JObject, or the cast throws and the outer
                        ' Catch rejects the whole entry.
                        Dim JA As JArray = P.Value
                        For Each JT As JObject In JA
                            Dim UI As UtilityInfo = UtilityInfo.Parse(JT)
                            UI.AppInfo = AI
                            AI.Utilities.Add(UI)
                        Next
                    Case "essential"
                        AI.Essential = P.Value
                    Case "doubleclick"
                        ' Only spaces are trimmed. "  run " becomes "run" and sets DoubleClicked
                        ' True, while "   " becomes "" and sets it False.
                        AI.DoubleClick = P.Value.ToString().Trim(" "c)
                        AI.DoubleClicked = AI.DoubleClick <> ""
                    Case "id"
                        AI.ID = P.Value.ToString()
                    Case "systemindex"
                        ' TryParse writes 0 on failure. "3" therefore gives Systemed True, while
                        ' "abc" or "0" gives False.
                        Int32.TryParse(P.Value.ToString(), AI.SystemIndex)
                        AI.Systemed = AI.SystemIndex <> 0
                    Case "issupportzw"
                        AI.IsSupportZW = P.Value.Value(Of Boolean)()
                    Case "issupportgstar"
                        AI.IsSupportGstar = P.Value.Value(Of Boolean)()

                End Select
            Next
        Catch ex As Exception
            Return Nothing
        End Try
        ' Runs after all keys are read, so InstallInfo already has its name, GUID and path.
        ' Setting IsSelected raises PropertyChanged.
        If AI.Installed() Then
            AI.IsSelected = True
        End If

        Return AI

    End Function

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Entries that fail to parse are skipped. If none succeed, the result is Nothing, not an empty
    ''' array, so callers must check for Nothing.
    ''' </summary>
    Public Shared Function Parse(JA As JArray) As AppInfo()
        Dim AIs As New List(Of AppInfo)
        For Each JT As JObject In JA
            Dim AI As AppInfo = Parse(JT)
            If AI IsNot Nothing Then
                AIs.Add(AI)
            End If
        Next
        If AIs.Count = 0 Then
            Return Nothing
        Else
            Return AIs.ToArray()
        End If
    End Function

    Private _IsSupportZW As Boolean
    Public Property IsSupportZW() As Boolean
        Get
            Return _IsSupportZW
        End Get
        Set
            If Value <> _IsSupportZW Then
                _IsSupportZW = Value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsSupportZW"))
            End If
        End Set
    End Property

    Private _IsSupportGstar As Boolean
    Public Property IsSupportGstar() As Boolean
        Get
            Return _IsSupportGstar
        End Get
        Set
            If Value <> _IsSupportGstar Then
                _IsSupportGstar = Value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsSupportGstar"))
            End If
        End Set
    End Property

    Private _IsSupportCS As Boolean
    Public Property IsSupportCS() As Boolean
        Get
            Return _IsSupportCS
        End Get
        Set
            If Value <> _IsSupportCS Then
                _IsSupportCS = Value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsSupportCS"))
            End If
        End Set
    End Property

    Private _IsSupportBrics As Boolean
    Public Property IsSupportBrics() As Boolean
        Get
            Return _IsSupportBrics
        End Get
        Set
            If Value <> _IsSupportBrics Then
                _IsSupportBrics = Value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsSupportBrics"))
            End If
        End Set
    End Property

    Private _IsSelected As Boolean
    Public Property IsSelected() As Boolean
        Get
            Return _IsSelected
        End Get
        Set
            If Value <> _IsSelected Then
                _IsSelected = Value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsSelected"))
            End If
        End Set
    End Property

    ''' <summary>
    ''' The lambda reads Me.WebUrl when the command runs, so later changes to WebUrl are used. Any
    ''' failure to start the browser process is swallowed.
    ''' </summary>
    Private _JumpUrlCommand As New ActionCommand(Sub()
                                                     Try
                                                         Process.Start(GetDefaultWebBrowser.BrowserPath, Me.WebUrl)
                                                     Catch ex As Exception

                                                     End Try

                                                 End Sub)
    Public ReadOnly Property JumpUrlCommand As ActionCommand
        Get
            Return _JumpUrlCommand
        End Get
    End Property
End Class
