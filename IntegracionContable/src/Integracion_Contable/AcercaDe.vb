Namespace Integracion_Contable
''' <summary>Nombre y versión del programa.</summary>
Public Class AcercaDe

    Private Sub AcercaDe_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' This shows the file version of the running assembly's file, not its assembly version.
        lblVersion.Text = "Versión: " & FileVersionInfo.GetVersionInfo(Reflection.Assembly.GetExecutingAssembly().Location).FileVersion
    End Sub

End Class
End Namespace
