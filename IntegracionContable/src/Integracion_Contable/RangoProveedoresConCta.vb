Namespace Integracion_Contable
''' <summary>Cuentas Contables de Proveedores, the suppliers twin of RangoClientesConCta.</summary>
Public Class RangoProveedoresConCta
    Inherits RangoConCta

    Public Sub New()
        ' Passing P.FECGRA makes the base show the entry-date and zone ranges. The description is
        ' an SQL expression that joins the trimmed surname and name.
        MyBase.New("RangoProveedoresConCta", "Cuentas Contables de Proveedores", "Proveedor", "PROVEEDOR", _
            "RTRIM(APELLIDO)+', '+RTRIM(NOMBRE)", "CODPROVEEDOR", "NUMPROVEEDOR", "P", "P.FECGRA")
    End Sub

    Protected Overrides Function Informe(ByVal direccion As String) As DataSet
        reporte = New Reportes.InfProveedoresConCta
        ' TextBox3 and TextBox4 carry the zone bounds, and Fecha1 and Fecha2 the entry dates, next
        ' to the supplier range.
        Return TalnoTec.InfProveedoresconcta(direccion, TextBox1.Text, TextBox2.Text, TextBox3.Text, TextBox4.Text, Fecha1.FechaCadena, Fecha2.FechaCadena, EmpCodigo, EmpDescripcion, condiciones)
    End Function

End Class
End Namespace
