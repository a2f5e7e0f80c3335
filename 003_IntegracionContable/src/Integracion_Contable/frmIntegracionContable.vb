Namespace Integracion_Contable
''' <summary>
''' Forma común de las pantallas de integración y de reversión del menú: rango de fechas, centro de
''' costo, tipo de asiento y fecha del asiento. Cada pantalla hija da su nombre y título, el módulo
''' (DESMODULO), qué entradas usa, las verificaciones de cuentas (Verificar) y la llamada a
''' WelriTix.IntegracionContable (Integrar). Sin Verificar propio, pide confirmar la eliminación.
''' </summary>
Public MustInherit Class frmIntegracionContable

    Protected welriTix As New WelriTix.IntegracionContable
    Protected VerificaCuentasContables As New sentVerificaCuentasContables.VerificaCuentasContables
    Dim sentFuncion As New Funcion.Funcion

    Dim Color1 As String
    Dim Color2 As String
    Protected codMonedaPrincipal As Long
    Protected CodModulo As Long

    ' Lo que cada pantalla hija fija en su constructor.
    Protected Modulo As String = ""
    Protected Tipos() As String
    Protected ConCentroCosto As Boolean = True
    Protected ConFechaAsiento As Boolean = False

    Private Sub ColorChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles BottomRightColor.ColorChanged, TopLeftColor.ColorChanged
        Me.Refresh()
        Color1 = Me.TopLeftColor.Color.Name.ToString
        Color2 = Me.BottomRightColor.Color.Name.ToString
    End Sub

    Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)
        Dim linearBrush As System.Drawing.Brush
        Try
            linearBrush = New System.Drawing.Drawing2D.LinearGradientBrush( _
            Me.ClientRectangle, TopLeftColor.Color, BottomRightColor.Color, _
            System.Drawing.Drawing2D.LinearGradientMode.ForwardDiagonal)
            e.Graphics.FillRectangle(linearBrush, Me.ClientRectangle)
        Catch
        Finally
            If Not (linearBrush Is Nothing) Then
                linearBrush.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Lee de ElriVo.xml, bajo configuration/Usuario, el estado de la ventana (clave Me.Name, "1" =
    ''' maximizada) y los colores (Me.Name &amp; "Color1" y "Color2").
    ''' </summary>
    Public Sub Configuraciones()
        Dim nodolista As Xml.XmlNode
        Dim direccion As String = IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location)
        Dim docxml As New Xml.XmlDocument
        docxml.Load(New IO.FileInfo(direccion + "\ElriVo.xml").FullName)

        For Each nodolista In docxml("configuration")("Usuario")
            If nodolista.Name = "add" Then
                If (nodolista.Attributes.GetNamedItem("key").Value = Me.Name) Then
                    If (nodolista.Attributes.GetNamedItem("value").Value = "1") Then
                        Me.WindowState = FormWindowState.Maximized
                    Else
                        Me.WindowState = FormWindowState.Normal
                    End If
                End If
                If (nodolista.Attributes.GetNamedItem("key").Value = Me.Name & "Color1") Then
                    Me.TopLeftColor.Color = Color.FromName(nodolista.Attributes.GetNamedItem("value").Value.ToString)
                End If
                If (nodolista.Attributes.GetNamedItem("key").Value = Me.Name & "Color2") Then
                    Me.BottomRightColor.Color = Color.FromName(nodolista.Attributes.GetNamedItem("value").Value.ToString)
                End If
            End If
        Next
    End Sub

    Public Sub Mensaje(ByVal mensaje_desplegar As String)
        ' "0" means there is nothing to show.
        If mensaje_desplegar = "0" Then Exit Sub
        Me.WinPopup1.WinPopupTitulo = "ElriVo"
        Me.WinPopup1.WinPopupMensaje = mensaje_desplegar
        Me.WinPopup1.WinPopupAutoHide = True
        Me.WinPopup1.WinPopupGosthSpeed = 25
        Me.WinPopup1.WinPopupAutoShow = True
        Me.WinPopup1.WinPopupGosth = True
    End Sub

    Private Sub AsignarEventos(ByVal elControl As Control)
        Dim MetFuncion As New Funcion.Funcion
        Dim objControl As Control
        Dim TamCaja, TamLetra, TamBoton As Single

        TamCaja = CDbl(Principal.TAMANO1) + 0.25
        TamLetra = CDbl(Principal.TAMANO2) + 0.25
        TamBoton = CDbl(Principal.TAMANO3) + 0.25

        For Each objControl In elControl.Controls
            AddHandler objControl.KeyPress, AddressOf Salir

            If objControl.GetType.Name = "TextBox" Or objControl.GetType.Name = "ComboBox" Then
                objControl.Font = New Font("Microsoft Sans Serif", TamCaja, FontStyle.Regular, GraphicsUnit.Point, CType(0, Byte))
                objControl.ForeColor = Color.FromArgb(CType(MetFuncion.ColorRed(Principal.CONCOLOR1), Byte), CType(MetFuncion.ColorGreen(Principal.CONCOLOR1), Byte), CType(MetFuncion.ColorBlue(Principal.CONCOLOR1), Byte))
            End If
            If objControl.GetType.Name = "Label" Then
                objControl.Font = New Font("Microsoft Sans Serif", TamLetra, FontStyle.Regular, GraphicsUnit.Point, CType(0, Byte))
                objControl.ForeColor = Color.FromArgb(CType(MetFuncion.ColorRed(Principal.CONCOLOR2), Byte), CType(MetFuncion.ColorGreen(Principal.CONCOLOR2), Byte), CType(MetFuncion.ColorBlue(Principal.CONCOLOR2), Byte))
            End If
            If objControl.GetType.Name = "Button" Then
                objControl.Font = New Font("Microsoft Sans Serif", TamBoton, FontStyle.Regular, GraphicsUnit.Point, CType(0, Byte))
                objControl.ForeColor = Color.FromArgb(CType(MetFuncion.ColorRed(Principal.CONCOLOR3), Byte), CType(MetFuncion.ColorGreen(Principal.CONCOLOR3), Byte), CType(MetFuncion.ColorBlue(Principal.CONCOLOR3), Byte))
            End If
        Next
    End Sub

    Private Sub Salir(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)
        If Asc(e.KeyChar) = 27 Then Me.Close()
    End Sub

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
        Configuraciones()
        AsignarEventos(Me)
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
        Return frm.DialogResult = DialogResult.Yes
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
