Namespace Integracion_Contable
''' <summary>Pregunta de sí o no: el texto va en lblMensaje; Si devuelve Yes, No o cerrar no.</summary>
Public Class frmMensaje

End Class
End Namespace
