''' <summary>
''' Visor de informes del programa (VerInformes), sobre el visor del motor de informes.
''' </summary>
Public Class myCrystalReportViewer
    Inherits CrystalDecisions.Windows.Forms.CrystalReportViewer
End Class
