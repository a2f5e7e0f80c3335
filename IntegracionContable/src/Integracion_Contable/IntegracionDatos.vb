Namespace Integracion_Contable
''' <summary>
''' Corre una integración de ventas con el WelriTix.IntegracionContable que prepara
''' frmIntegracionContableVentasClientes (sucursal = comparación sobre el número de sucursal,
''' condiciones = filtro de fechas de la venta): 2 clientes, 3 stock y 7 costo de ventas al libro.
''' Pide el centro de costo ("*" lo busca) y muestra lo que devuelve la integración.
''' </summary>
Public Class IntegracionDatos

    ''' <summary>
    ''' Must be set before the form loads. Load reads integracion and both dates, and
    ''' cmdProcesar_Click reads the filter fields and calls the integration methods on this object.
    ''' </summary>
    Public welriTix As WelriTix.IntegracionContable
    ''' <summary>
    ''' Picks both the title in Load and the call in cmdProcesar_Click. For any value other than 2,
    ''' 3 or 7, the designer title stays and a run writes only its start and end lines.
    ''' </summary>
    Public integracion As Integer
    Public fechaHasta As Date
    Public fecha_asiento As Date

    Private Sub IntegracionDatos_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Select Case integracion
            Case 2
                lblTitulo.Text = "Clientes a Libro de Ventas"
            Case 3
                lblTitulo.Text = "Stock a Libro de Ventas"
            Case 7
                lblTitulo.Text = "Costo de Ventas hasta el " & fechaHasta.ToShortDateString & ", asiento del " & fecha_asiento.ToShortDateString
        End Select
    End Sub

    Private Sub TextBox1_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox1.KeyPress
        If e.KeyChar = "*"c Then
            e.Handled = True
            ' The asterisk is swallowed and a search over CENTROCOSTO opens. A returned key of 0
            ' means nothing was picked, and the box is left as it was; otherwise Tag keeps the key
            ' and Text the visible number.
            MdBuscador.Buscar_Tabla("CENTROCOSTO", "DESCENTRO", "CODCENTRO", "NUMCENTRO", "Buscar Centro de Costo")
            If MdBuscador.Campo_clave_tablas <> 0 Then
                TextBox1.Tag = MdBuscador.Campo_clave_tablas
                TextBox1.Text = MdBuscador.Campo_numero_tablas
                Label1.Text = MdBuscador.Campo_descripcion_tablas
            End If
        ElseIf e.KeyChar = Chr(13) Then
            ' Moving focus to the button also raises TextBox1's Validated event.
            cmdProcesar.Focus()
        End If
    End Sub

    Private Sub TextBox1_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox1.Validated
        ' Checks the typed number against CENTROCOSTO for the current company through a shared
        ' helper that also gets cmdProcesar and Label1. Its result goes to Mensaje.
        Mensaje(funcion.validacion_codigo_tabla_dependiente(cmdProcesar, TextBox1, Label1, "CODCENTRO", "CENTROCOSTO", "DESCENTRO", "NUMCENTRO", EmpCodigo))
    End Sub

    Private Sub cmdProcesar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdProcesar.Click
        Dim condicion As String = welriTix.condiciones & " "
        ' sucursal carries its own operator, so "= 3" yields "... AND S.NUMSUCURSAL = 3".
        ' Appending an empty string turns Nothing into "", so an unset branch adds nothing.
        If welriTix.sucursal & "" <> "" Then condicion &= "AND S.NUMSUCURSAL " & welriTix.sucursal
        ' Val of an empty Tag is 0, so a run with no cost center chosen passes 0; a Tag of 15
        ' passes 15.
        Dim centroCosto As Long = Val(TextBox1.Tag & "")
        Me.Cursor = Cursors.WaitCursor
        ' The form stays disabled while the integration runs. The Finally below restores it and
        ' the cursor even when the call throws.
        Me.Enabled = False
        Try
            txtResultado.Text = "Inicio " & Now & vbCrLf
            Select Case integracion
                Case 2
                    txtResultado.Text &= welriTix.VentasClientes(EmpCodigo, UsuCodigo, centroCosto, condicion)
                Case 3
                    txtResultado.Text &= welriTix.VentasStock(EmpCodigo, UsuCodigo, Val(CANDECIMALESIMPORTE), centroCosto, condicion, SucCodigo)
                Case 7
                    ' Must be set before CostosDeVentas runs. The text follows the current
                    ' culture's short date format.
                    welriTix.fechaasiento = fecha_asiento.ToShortDateString
                    ' The module key is found by its description, and the main currency by its
                    ' number MONEDA1, both within the current company.
                    Dim codModulo As Long = funcion.Validar_Tabla("CODMODULO", "MODULOS", "DESMODULO", "Costos de Ventas", EmpCodigo)
                    Dim codMonedaPrincipal As Long = funcion.Validar_Tabla("CODMONEDA", "MONEDA", "NUMMONEDA", MONEDA1, EmpCodigo)
                    txtResultado.Text &= welriTix.CostosDeVentas(EmpCodigo, UsuCodigo, codModulo, Val(CANDECIMALESIMPORTE), codMonedaPrincipal, SucCodigo, centroCosto, condicion, 1)
            End Select
            txtResultado.Text &= vbCrLf & "Fin " & Now
        Catch ex As Exception
            ' Errors are written into the result box and not rethrown, so a failed run shows an
            ' Error line where the Fin line would be.
            txtResultado.Text &= vbCrLf & "Error: " & ex.Message
        Finally
            Me.Enabled = True
            Me.Cursor = Cursors.Default
        End Try
    End Sub

End Class
End Namespace
