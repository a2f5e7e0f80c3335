' Supplies Crystal Reports' caching layer with the infVentasContabilidad report. The cache calls
' CreateReport for each new instance and reads fixed settings from the properties: cacheable,
' logon info not shared, and the library's default timeout.
Option Strict Off
Option Explicit On

Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.Shared
Imports System
Imports System.ComponentModel

Namespace Reportes
<System.Drawing.ToolboxBitmapAttribute(GetType(CrystalDecisions.Shared.ExportOptions), "report.bmp")> _
Public Class CachedinfVentasContabilidad
    Inherits Component
    Implements ICachedReport

    Public Overridable Function GetCustomizedCacheKey(ByVal request As RequestContext) As String Implements _
    ICachedReport.GetCustomizedCacheKey
        ' Returns Nothing, so no request-specific key is supplied for this report.
        Return Nothing
    End Function

    Public Overridable Function CreateReport() As ReportDocument Implements ICachedReport.CreateReport
        Dim report As infVentasContabilidad
        report = New infVentasContabilidad()
        ' Hands on this component's Site so the new report sees the same host site as its cache
        ' wrapper.
        report.Site = Me.Site
        Return report
    End Function

    ''' <summary>
    ''' Each setter here and below discards its value, so unless a subclass overrides them these
    ''' settings always read the constants in their getters.
    ''' </summary>
    Public Overridable Property ShareDBLogonInfo() As Boolean Implements ICachedReport.ShareDBLogonInfo
        Get
            Return False
        End Get
        Set(ByVal Value As Boolean)
        End Set
    End Property
    Public Overridable Property IsCacheable() As Boolean Implements ICachedReport.IsCacheable
        Get
            Return True
        End Get
        Set(ByVal Value As Boolean)
        End Set
    End Property
    Public Overridable Property CacheTimeOut() As System.TimeSpan Implements ICachedReport.CacheTimeOut
        Get
            Return CachedReportConstants.DEFAULT_TIMEOUT
        End Get
        Set(ByVal Value As System.TimeSpan)
        End Set
    End Property

End Class
End Namespace
