Namespace Integracion_Contable
''' <summary>
''' Forma común de las pantallas de integración y de reversión del menú, en el marco de Madre: rango
''' de fechas, centro de costo, tipo de asiento y fecha del asiento. Cada pantalla hija da su nombre
''' y título, el módulo (DESMODULO), qué entradas usa, las verificaciones de cuentas (Verificar) y la
''' llamada a WelriTix.IntegracionContable (Integrar). Sin Verificar propio, pide confirmar la eliminación.
''' </summary>
Public MustInherit Class frmIntegracionContable

    Protected welriTix As New WelriTix.IntegracionContable
    Protected VerificaCuentasContables As New sentVerificaCuentasContables.VerificaCuentasContables
    Dim sentFuncion As New Funcion.Funcion

    Protected codMonedaPrincipal As Long
    Protected CodModulo As Long

    ' Lo que cada pantalla hija fija en su constructor.
    Protected Modulo As String = ""
    Protected Tipos() As String
    Protected ConCentroCosto As Boolean = True
    Protected ConFechaAsiento As Boolean = False

    Public Sub Limpiar()
        Fecha1.Text = ""
        Fecha2.Text = Now.ToShortDateString
        Fecha3.Text = Now.ToShortDateString
        If ComboBox1.Items.Count > 0 Then ComboBox1.SelectedIndex = 0

        ' ---> centro de costos: the key goes in Tag, its number in the box and its name in Label8.
        TextBox5.Tag = Principal.funcion.Maximo("CODCENTRO", "CENTROCOSTO WHERE PRIORIDAD = 1 AND CODEMPRESA = " & Principal.EmpCodigo & " ")
        TextBox5.Text = Principal.funcion.Descripcion_Tabla("NUMCENTRO", "CENTROCOSTO", "CODCENTRO", Val(TextBox5.Tag), Principal.EmpCodigo)
        Label8.Text = Principal.funcion.Descripcion_Tabla("DESCENTRO", "CENTROCOSTO", "CODCENTRO", Val(TextBox5.Tag), Principal.EmpCodigo)

        codMonedaPrincipal = sentFuncion.Validar_Tabla("CODMONEDA", "MONEDA", "NUMMONEDA", Principal.MONEDA1, Principal.EmpCodigo)
        ' The module is looked up by its description, the same text the menu uses.
        If Modulo <> "" Then CodModulo = sentFuncion.Validar_Tabla("CODMODULO", "MODULOS", "DESMODULO", Modulo, Principal.EmpCodigo)
    End Sub

    Private Sub frmIntegracionContable_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Label1.Visible = ConCentroCosto : TextBox5.Visible = ConCentroCosto : Label8.Visible = ConCentroCosto
        Label4.Visible = ConFechaAsiento : Fecha3.Visible = ConFechaAsiento
        Label5.Visible = Tipos IsNot Nothing : ComboBox1.Visible = Tipos IsNot Nothing
        If Tipos IsNot Nothing Then ComboBox1.Items.AddRange(Tipos)
        Limpiar()
    End Sub

    ''' <summary>
    ''' Keys outside Principal.StringCadena are dropped; Enter moves to the next input and '*' shows
    ''' the date's message, or on the cost centre opens the search.
    ''' </summary>
    Private Sub Entradas_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Fecha1.KeyPress, Fecha2.KeyPress, Fecha3.KeyPress, TextBox5.KeyPress
        Dim KeyAscii As Short = CShort(Asc(e.KeyChar))
        If InStr(Principal.StringCadena, Chr(KeyAscii)) = 0 Then
            KeyAscii = 0
        ElseIf KeyAscii = 13 Then
            Me.SelectNextControl(sender, True, True, False, True)
        ElseIf KeyAscii = 42 And sender Is TextBox5 Then
            MdBuscador.Buscar_Tabla("CENTROCOSTO", "DESCENTRO", "CODCENTRO", "NUMCENTRO", "Buscar Centro de Costo", "", "", "", "", "", "", "", "", "", "", "", "")
            If MdBuscador.Campo_clave_tablas = 0 Then
                TextBox5.Tag = 0 : TextBox5.Text = "" : Label8.Text = ""
            Else
                TextBox5.Tag = MdBuscador.Campo_clave_tablas
                TextBox5.Text = MdBuscador.Campo_numero_tablas
                Label8.Text = MdBuscador.Campo_descripcion_tablas
            End If
            KeyAscii = 0
        ElseIf KeyAscii = 42 Then
            Mensaje(CType(sender, Fecha.Fecha).Mensaje)
        End If
        If KeyAscii = 0 Then e.Handled = True
    End Sub

    Private Sub Entradas_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Fecha1.KeyDown, Fecha2.KeyDown, Fecha3.KeyDown, TextBox5.KeyDown, ComboBox1.KeyDown
        If e.KeyCode = Keys.Down Then Me.SelectNextControl(sender, True, True, False, True)
        If e.KeyCode = Keys.Up Then Me.SelectNextControl(sender, False, True, False, True)
    End Sub

    Private Sub Fechas_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Fecha1.Validated, Fecha2.Validated
        Mensaje(CType(sender, Fecha.Fecha).Mensaje)
    End Sub

    Private Sub Fecha3_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Fecha3.Validated
        Mensaje(Fecha3.Mensaje)
        ' Only warns: the date is still used.
        If Fecha3.FechaCadena <> "" AndAlso Not sentFuncion.FechaEnPeriodo(Fecha3.FechaCadena, Principal.EmpCodigo) Then
            Mensaje("La Fecha del Asiento está fuera del Periodo Fiscal Actual")
        End If
    End Sub

    Private Sub TextBox5_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox5.Validated
        Mensaje(sentFuncion.validacion_codigo_tabla_dependiente(cmdIntegrar, TextBox5, Label8, "CODCENTRO", "CENTROCOSTO", "DESCENTRO", "NUMCENTRO", Principal.EmpCodigo))
    End Sub

    Private Function Validaciones() As Boolean
        If Fecha1.FechaCadena <> "" And Fecha2.FechaCadena <> "" Then
            If DateTime.Compare(Fecha2.FechaDate, Fecha1.FechaDate) < 0 Then
                Mensaje("La fecha hasta debe ser mayor a la fecha desde")
                Fecha2.Focus()
                Return False
            End If
        End If
        If ConCentroCosto And TextBox5.Text = "" Then
            Mensaje("Ingrese un Centro de Costo")
            TextBox5.Focus()
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' The date range as a piece to append to a WHERE: "AND desde &gt;= Fecha1 AND hasta &lt;= Fecha2",
    ''' where hasta is the column that ends a period (the same column when not given). An empty
    ''' date leaves that side open.
    ''' </summary>
    Protected Function Condicion(ByVal desde As String, Optional ByVal hasta As String = "") As String
        If hasta = "" Then hasta = desde
        Condicion = ""
        If Fecha1.FechaCadena <> "" Then Condicion = "AND " & desde & " >= CAST('" & Fecha1.FechaCadena & "' AS DATETIME) "
        If Fecha2.FechaCadena <> "" Then Condicion = Condicion & "AND " & hasta & " <= CAST('" & Fecha2.FechaCadena & "' AS DATETIME) "
    End Function

    ''' <summary>The entry-date piece for the reversals; empty when no date is given.</summary>
    Protected Function CondicionAsiento() As String
        CondicionAsiento = ""
        If Fecha3.FechaCadena <> "" Then CondicionAsiento = " AND MA.FECHAASIENTO = CAST('" & Fecha3.FechaCadena & "' AS DATETIME) "
    End Function

    ''' <summary>The chosen entry type: 1 for the first one offered (Movimiento).</summary>
    Protected ReadOnly Property Tipo() As Byte
        Get
            Return CByte(Math.Max(ComboBox1.SelectedIndex, 0) + 1)
        End Get
    End Property

    ''' <summary>
    ''' Shows what lacks an account and asks whether to go on; Cancel stops. With detiene the
    ''' process never goes on when something is listed.
    ''' </summary>
    Protected Function Verifica(ByVal dt As DataTable, ByVal titulo As String, ByVal atencion As String, Optional ByVal detiene As Boolean = False) As Boolean
        If dt.Rows.Count = 0 Then Return True
        Dim frmConfirma As New frmConfirmaIntegracion
        frmConfirma.Text = titulo
        frmConfirma.lblAtencion.Text = atencion
        frmConfirma.lblMensaje.Text = If(detiene, "Este proceso no continuara", "Desea continuar?")
        frmConfirma.dgSaldo.CaptionText = titulo
        frmConfirma.MakeStyleSaldo()
        frmConfirma.dgSaldo.DataSource = dt
        frmConfirma.ShowDialog()
        Verifica = Not detiene And frmConfirma.DialogResult <> DialogResult.Cancel
        frmConfirma.Dispose()
    End Function

    ''' <summary>The account checks of the screen; by default, the confirmation of a reversal.</summary>
    Protected Overridable Function Verificar() As Boolean
        Dim frm As New frmMensaje
        frm.lblMensaje.Text = "Esta seguro de eliminar los registros?"
        frm.ShowDialog()
        Verificar = frm.DialogResult = DialogResult.Yes
        frm.Dispose()
    End Function

    ''' <summary>Runs the screen's WelriTix method and returns its message.</summary>
    Protected MustOverride Function Integrar() As String

    Private Sub cmdIntegrar_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdIntegrar.Click
        If Validaciones() AndAlso Verificar() Then
            Me.Cursor = Cursors.WaitCursor
            Try
                Mensaje(Integrar())
            Finally
                Me.Cursor = Cursors.Default
            End Try
            Fecha1.Focus()
        End If
    End Sub

    Private Sub cmdLimpiar_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdLimpiar.Click
        Limpiar()
    End Sub

End Class
End Namespace
