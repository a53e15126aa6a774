''' <summary>
''' AutoCAD 2010 (R18.0) and later, from HKLM SOFTWARE\Autodesk\AutoCAD\R&lt;version&gt;\&lt;product&gt;
''' with AcadLocation; read at each call.
''' </summary>
Public Class AutoCADRegister
    Public Const Root As String = "SOFTWARE\Autodesk\AutoCAD"
    Public Shared ReadOnly Property CADs As List(Of GetInstalledCSCAD.CSCAD)
        Get
            Return GetInstalledCSCAD.GetCADs(Root, "(?<=^R)\d+\.\d+$", "AcadLocation", "AutoCAD R{0}", 18, 9999)
        End Get
    End Property
End Class

''' <summary>
''' ZWCAD 2023 and later, from HKLM SOFTWARE\ZWSOFT\ZWCAD\&lt;year&gt;\&lt;language&gt; with Location;
''' read at each call.
''' </summary>
Public Class ZWCADRegister
    Public Const Root As String = "SOFTWARE\ZWSOFT\ZWCAD"
    Public Shared ReadOnly Property ZWCADs As List(Of GetInstalledCSCAD.CSCAD)
        Get
            Return GetInstalledCSCAD.GetCADs(Root, "^\d{4}$", "Location", "ZWCAD {0}", 2023, 9999)
        End Get
    End Property
End Class

''' <summary>
''' GStarCAD 2024 and later, as GetInstalledGStarCAD finds them; read at each call.
''' </summary>
Public Class GStarCADRegister
    Public Shared ReadOnly Property GStarCADs As List(Of GetInstalledGStarCAD.GStarCAD)
        Get
            Return GetInstalledGStarCAD.GetGStarCADs
        End Get
    End Property
End Class
