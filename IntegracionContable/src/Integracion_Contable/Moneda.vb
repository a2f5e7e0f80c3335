Namespace Integracion_Contable
''' <summary>
''' Monedas y Cotización: las monedas de la empresa (SentMoneda.Moneda) y las cotizaciones diarias
''' de la moneda mostrada (sentCotizacion.Cotizacion). Elegir una fila de la grilla la pasa a la
''' fecha y los factores, para cambiarla o eliminarla.
''' </summary>
Public Class Moneda
    Dim objMoneda As New SentMoneda.Moneda
    Dim objCotizacion As New sentCotizacion.Cotizacion

    Protected Overrides Function LeerCodigos() As DataTable
        Return objMoneda.DsRecorrerCodigo(EmpCodigo).Tables(0)
    End Function

    Protected Overrides Sub Mostrar()
        Dim fila As DataRow = objMoneda.DsRecorrerDescripcion(Codigo, EmpCodigo).Tables(0).Rows(0)
        TextBox1.Text = fila("NUMMONEDA") & ""
        TextBox2.Text = fila("DESMONEDA") & ""
        TextBox3.Text = fila("SIMBOLO") & ""
        TextBox4.Text = fila("DECIMALES") & ""
        CheckBox1.Checked = Val(fila("PRIORIDAD") & "") = 1
        CargarCotizacion()
    End Sub

    Protected Overrides Sub Limpiar()
        TextBox1.Text = ""
        TextBox2.Text = ""
        TextBox3.Text = ""
        TextBox4.Text = ""
        CheckBox1.Checked = False
        CargarCotizacion()
        TextBox1.Focus()
    End Sub

    Protected Overrides Function Validaciones() As Boolean
        If TextBox1.Text.Trim = "" Or TextBox2.Text.Trim = "" Then
            Mensaje("Ingrese el número y la descripción de la moneda")
            TextBox2.Focus()
            Return False
        End If
        Return True
    End Function

    Protected Overrides Function Insertar() As Long
        ' The code argument is ignored: Insertar takes the next free one and returns it.
        Return objMoneda.Insertar(0, UsuCodigo, EmpCodigo, TextBox1.Text.Trim, TextBox2.Text.Trim, If(CheckBox1.Checked, 1, 0), Val(TextBox4.Text), TextBox3.Text.Trim)
    End Function

    Protected Overrides Function Modificar() As Boolean
        Return objMoneda.Modificar(Codigo, UsuCodigo, EmpCodigo, TextBox1.Text.Trim, TextBox2.Text.Trim, If(CheckBox1.Checked, 1, 0), Val(TextBox4.Text), TextBox3.Text.Trim)
    End Function

    Protected Overrides Function Eliminar() As Boolean
        Return objMoneda.Eliminar(Codigo)
    End Function

    Protected Overrides Function Buscar() As Long
        Buscar_Tabla("MONEDA", "DESMONEDA", "CODMONEDA", "NUMMONEDA", "Buscar Monedas")
        Return Campo_clave_tablas
    End Function

    ''' <summary>
    ''' Lists the rates of the currency shown, newest first, and leaves today's date and empty
    ''' factors ready for a new rate.
    ''' </summary>
    Private Sub CargarCotizacion()
        dgCotizacion.DataSource = objCotizacion.CargarCotizacion(EmpCodigo, Codigo, Val(CANDECIMALESIMPORTE)).Tables(0)
        Fecha1.FechaDate = Today
        TxtMoneda1.TextoSQL(0)
        TxtMoneda2.TextoSQL(0)
    End Sub

    Private Sub dgCotizacion_CurrentCellChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles dgCotizacion.CurrentCellChanged
        Dim i As Integer = dgCotizacion.CurrentRowIndex
        If i < 0 OrElse i >= CType(dgCotizacion.DataSource, DataTable).Rows.Count Then Exit Sub
        Fecha1.Text = dgCotizacion(i, 0)
        ' The factors come back from STR() with "." as the decimal point, which Val reads.
        TxtMoneda1.TextoSQL(Val(dgCotizacion(i, 1)))
        TxtMoneda2.TextoSQL(Val(dgCotizacion(i, 2)))
    End Sub

    ''' <summary>
    ''' Saves the rate of the date shown: it changes the one already there for that date, or adds
    ''' it.
    ''' </summary>
    Private Sub cmdGrabarCotizacion_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdGrabarCotizacion.Click
        If Codigo = 0 Then Exit Sub
        If Fecha1.FechaCadena = "" Then
            Mensaje("Ingrese la fecha de la cotización")
            Fecha1.Focus()
            Exit Sub
        End If
        Dim grabado As Boolean
        Try
            If objCotizacion.ExisteCotizacionDeHoy(Fecha1.FechaCadena, Codigo, EmpCodigo) Then
                grabado = objCotizacion.Modificar(Fecha1.FechaCadena, Codigo, UsuCodigo, EmpCodigo, CDbl(TxtMoneda1.Text), CDbl(TxtMoneda2.Text))
            Else
                grabado = objCotizacion.Insertar(Fecha1.FechaCadena, Codigo, UsuCodigo, EmpCodigo, CDbl(TxtMoneda1.Text), CDbl(TxtMoneda2.Text))
            End If
        Catch
            ' Insertar lets its errors through, and a factor that is not a number throws here.
            grabado = False
        End Try
        If grabado Then
            Mensaje("Cotización grabada correctamente")
            CargarCotizacion()
        Else
            Mensaje("La cotización no se ha grabado, vuelva a intentarlo")
        End If
    End Sub

    Private Sub cmdEliminarCotizacion_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdEliminarCotizacion.Click
        If Codigo = 0 Or Fecha1.FechaCadena = "" Then Exit Sub
        If Confirmar("Esta seguro de eliminar la cotización del " & Fecha1.FechaCadena & "?") Then
            If objCotizacion.Eliminar(Fecha1.FechaCadena, Codigo, EmpCodigo) Then
                Mensaje("Cotización eliminada correctamente")
                CargarCotizacion()
            Else
                Mensaje("La cotización no se ha eliminado, vuelva a intentarlo")
            End If
        End If
    End Sub

End Class
End Namespace
