' Holds one tool entry for WPF binding and builds entries from JSON. Parse(JArray) sends each
' element to Parse(JObject), which matches member names ignoring case, ignores unknown ones and
' passes the app member to AppInfo.Parse. Entries that fail to parse are dropped from the array.
Imports System.ComponentModel
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Public Class UtilityInfo
    Implements INotifyPropertyChanged
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Private _Name As String
    Public Property Name As String
        Get
            Return _Name
        End Get
        Set(value As String)
            ' VB string equality treats Nothing and "" as equal, so setting "" on an unset name
            ' raises no event; only a real change notifies.
            If value = _Name Then Return
            _Name = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Name)))
        End Set
    End Property

    Private _Info As String
    Public Property Info As String
        Get
            Return _Info
        End Get
        Set(value As String)
            If value = _Info Then Return
            _Info = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Info)))
        End Set
    End Property

    Private _Target As String
    Public Property Target As String
        Get
            Return _Target
        End Get
        Set(value As String)
            If value = _Target Then Return
            _Target = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Target)))
        End Set
    End Property

    Private _Path As String
    Public Property Path As String
        Get
            Return _Path
        End Get
        Set(value As String)
            If value = _Path Then Return
            _Path = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Path)))
        End Set
    End Property

    Private _AppInfo As AppInfo
    Public Property AppInfo As AppInfo
        Get
            Return _AppInfo
        End Get
        Set(value As AppInfo)
            ' Unlike the other setters, this one raises no PropertyChanged, so a binding on
            ' AppInfo does not see a replacement.
            _AppInfo = value
        End Set
    End Property

    Friend Shared Function Parse(JA As JArray) As UtilityInfo()
        Dim tmps As New List(Of UtilityInfo)
        ' Each element must be a JObject; any other token makes this cast throw out of the method,
        ' since no catch wraps the loop.
        For Each ja0 As JObject In JA
            Dim tmp = Parse(ja0)
            If tmp IsNot Nothing Then tmps.Add(tmp)
        Next
        Return tmps.ToArray
    End Function

    Friend Shared Function Parse(JO As JObject) As UtilityInfo
        Try
            Dim TmpUtilityInfo As New UtilityInfo
            Dim guid = ""
            Dim appjo As JObject = Nothing
            ' Members that differ only in case, such as Name and name, are read in order, so the
            ' last one wins.
            For Each pro In JO.Properties
                Select Case pro.Name.ToLower
                    Case "name"
                        TmpUtilityInfo.Name = pro.Value.ToString
                    Case "info"
                        TmpUtilityInfo.Info = pro.Value.ToString
                    Case "path"
                        TmpUtilityInfo.Path = pro.Value.ToString
                    Case "target"
                        TmpUtilityInfo.Target = pro.Value.ToString
                    Case "guid"
                        guid = pro.Value.ToString
                    ' A copy of the app object gets the tool's guid once every member is read; a
                    ' guid of its own stays.
                    Case "app"
                        ' DeepClone keeps the guid insertion away from the caller's JSON; an app
                        ' value that is not an object fails this assignment and sends the whole
                        ' entry to the catch.
                        appjo = pro.Value.DeepClone
                End Select
            Next
            If appjo IsNot Nothing Then
                ' Without a tool guid, the app still gets one, set to the empty string.
                If appjo("guid") Is Nothing Then appjo.AddFirst(New JProperty("guid", guid))
                TmpUtilityInfo.AppInfo = AppInfo.Parse(appjo)
            End If
            Return TmpUtilityInfo
        Catch ex As Exception
            ' Nothing here makes the array overload skip this entry.
            Return Nothing
        End Try
    End Function

End Class
