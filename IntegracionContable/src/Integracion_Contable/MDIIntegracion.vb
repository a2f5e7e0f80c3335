' Windows Forms partial class whose constructor builds its designer controls, whose Dispose
' releases the component container, and which creates one Funcion.Funcion instance per form.
Imports CrystalDecisions.Windows.Forms
Imports Funcion
Imports Microsoft.Win32

Namespace Integracion_Contable
Partial Public Class MDIIntegracion
    Inherits System.Windows.Forms.Form

    Public Sub New()
        InitializeComponent()
    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Components are released only when disposing is True; otherwise they are skipped, and the
        ' base class is still disposed either way.
        If disposing Then
            If components IsNot Nothing Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    Dim sentFuncion As New Funcion.Funcion

End Class
End Namespace
