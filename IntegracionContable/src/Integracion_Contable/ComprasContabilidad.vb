Namespace Integracion_Contable
''' <summary>
''' Control de Compras, the purchases twin of VentasContabilidad. Tipo picks the purchases shown:
''' Todos (infComprasContabilidad), Locales or Importadas (their own functions and reports, with
''' COMPRAS.IMPORTACION = 1 marking an import).
''' </summary>
Public Class ComprasContabilidad
    Inherits ControlMovimiento

    ''' <summary>
    ''' The base receives the form name, title and date column, plus a subquery that counts the
    ''' CONCOMPRAS rows for each purchase.
    ''' </summary>
    Public Sub New()
        MyBase.New("ComprasContabilidad", "Control de Compras", "C.FECHACOMPRA", _
            "(SELECT COUNT(CC.CODCOMPRA) FROM CONCOMPRAS CC WHERE CC.CODCOMPRA = C.CODCOMPRA)")
        FlatComboBox2.Items.AddRange(New Object() {"Todos", "Locales", "Importadas"})
        Label6.Visible = True
        FlatComboBox2.Visible = True
    End Sub

    Protected Overrides Function Informe(ByVal direccion As String) As DataSet
        Select Case FlatComboBox2.SelectedIndex
            Case 1
                reporte = New Reportes.infComprasContabilidadLocales
                ' ISNULL makes a null IMPORTACION count as local. The extra filter is appended to
                ' condiciones with its own leading AND.
                Return TalnoTec.infComprasContabilidadLocales(direccion, EmpCodigo, EmpDescripcion, TextBox3.Text, TextBox4.Text, Fecha1.FechaCadena, Fecha2.FechaCadena, Label8.Text, Label9.Text, condiciones & "AND ISNULL(C.IMPORTACION, 0) <> 1 ")
            Case 2
                reporte = New Reportes.infComprasContabilidadImportadas
                ' Only IMPORTACION exactly equal to 1 counts as imported, which makes this the
                ' complement of the Locales filter.
                Return TalnoTec.infComprasContabilidadImportadas(direccion, EmpCodigo, EmpDescripcion, TextBox3.Text, TextBox4.Text, Fecha1.FechaCadena, Fecha2.FechaCadena, Label8.Text, Label9.Text, condiciones & "AND C.IMPORTACION = 1 ")
            Case Else
                ' Case Else also covers no selection (index -1), so the full report is the
                ' default.
                reporte = New Reportes.infComprasContabilidad
                Return TalnoTec.infComprasContabilidad(direccion, EmpCodigo, EmpDescripcion, TextBox3.Text, TextBox4.Text, Fecha1.FechaCadena, Fecha2.FechaCadena, Label8.Text, Label9.Text, condiciones)
        End Select
    End Function

End Class
End Namespace
