Namespace Integracion_Contable
Partial Class MDIIntegracion
    Inherits System.Windows.Forms.Form

End Class
End Namespace
