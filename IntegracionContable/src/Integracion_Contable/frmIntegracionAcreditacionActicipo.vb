' A Windows form that runs the accounting integration of salary advance accreditations for an
' optional date range and a chosen cost center. On load it sets label texts and defaults, reads
' window and color settings from ElriVo.xml and restyles its direct child controls. The Integrar
' button validates the inputs and builds a date filter into condiciones. It then asks for
' confirmation, once for departments missing a salary-payable account and once for departments
' missing a salary-advance account, and finally calls AcreditacionAnticipo, showing its returned
' text in a popup. Limpiar must run before integrating because it fills codMonedaPrincipal and
' CodModulo.
Option Strict Off
Option Explicit On
Imports Microsoft.VisualBasic.DateAndTime
Imports Microsoft.VisualBasic.Strings
Imports System.Windows.Forms.Cursor
Namespace Integracion_Contable
Public Class frmIntegracionAcreditacionActicipo

    ''' <summary>
    ''' Service objects that the integration and lookups delegate to. The form keeps each one for
    ''' its whole lifetime.
    ''' </summary>
    Dim welriTix As New WelriTix.IntegracionContable
    Dim VerificaCuentasContables As New sentVerificaCuentasContables.VerificaCuentasContables
    Dim sentFuncion As New Funcion.Funcion
    Dim sentIva As New SentIva.Iva

    ''' <summary>
    ''' Hold the names of the gradient colors after a color change. Painting reads TopLeftColor and
    ''' BottomRightColor directly, not these strings.
    ''' </summary>
    Dim Color1 As String
    Dim Color2 As String

    Dim temp_cuentaContable As String
    Dim codigo_Contable As String
    ''' <summary>
    ''' SQL filter fragment rebuilt by ArmarCondicion and passed unchanged to both account checks
    ''' and to the integration call.
    ''' </summary>
    Private condiciones As String
    ''' <summary>
    ''' Shared table. TipoIntegracion replaces it with each verification result and binds it to the
    ''' confirmation grid.
    ''' </summary>
    Dim dt As New DataTable
    ''' <summary>
    ''' Both are set in Limpiar from lookups by currency number and module description, and are then
    ''' passed to AcreditacionAnticipo.
    ''' </summary>
    Dim codMonedaPrincipal As Long
    Dim CodModulo As Long


    Private Sub ColorChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles BottomRightColor.ColorChanged, TopLeftColor.ColorChanged
        ' The repaint happens before the names are stored, because OnPaintBackground takes the
        ' colors from the controls themselves.
        Me.Refresh()
        Color1 = Me.TopLeftColor.Color.Name.ToString
        Color2 = Me.BottomRightColor.Color.Name.ToString
    End Sub

    ''' <summary>
    ''' Fills the whole client area with a diagonal gradient running from TopLeftColor at the top
    ''' left to BottomRightColor at the bottom right. Any drawing exception is swallowed, so a
    ''' failed paint leaves the background unpainted instead of crashing the form.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)

        Dim linearBrush As System.Drawing.Brush
        Try
            linearBrush = New System.Drawing.Drawing2D.LinearGradientBrush( _
            Me.ClientRectangle, TopLeftColor.Color, BottomRightColor.Color, _
            System.Drawing.Drawing2D.LinearGradientMode.ForwardDiagonal)
            e.Graphics.FillRectangle(linearBrush, Me.ClientRectangle)
        Catch
        Finally
            ' The brush is created inside the Try, so it may not exist if construction failed. The
            ' check avoids disposing Nothing.
            If Not (linearBrush Is Nothing) Then
                linearBrush.Dispose()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Reads ElriVo.xml next to the executing assembly. Under configuration/Usuario, an add entry
    ''' keyed by the form name with value "1" maximizes the form, and the keys Name &amp; "Color1"
    ''' and Name &amp; "Color2" hold color names. A missing file, or an add entry without key or
    ''' value, raises an exception here.
    ''' </summary>
    Public Sub Configuraciones()
        Dim archivo_conf As IO.FileInfo
        Dim nodolista As Xml.XmlNode
        Dim archivo_executable As System.Reflection.Assembly
        Dim rutaexecutable As String
        Dim direccion As String

        archivo_executable = System.Reflection.Assembly.GetExecutingAssembly
        rutaexecutable = archivo_executable.Location
        direccion = rutaexecutable

        direccion = IO.Path.GetDirectoryName(rutaexecutable)

        archivo_conf = New IO.FileInfo(direccion + "\ElriVo.xml")

        Dim docxml As New Xml.XmlDocument
        docxml.Load(archivo_conf.FullName)

        ' Walks only the direct children of configuration/Usuario. Later matching entries override
        ' earlier ones for the same key.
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

    ''' <summary>
    ''' The callers pass "0" to mean there is nothing to report, so that value shows no popup. Any
    ''' other text appears in an auto-hiding, fading popup.
    ''' </summary>
    Public Sub Mensaje(ByVal mensaje_desplegar As String)
        If mensaje_desplegar = "0" Then Exit Sub

        ' Cargando Propiedades para el mensaje emergente

        Me.WinPopup1.WinPopupTitulo = "ElriVo"
        Me.WinPopup1.WinPopupMensaje = mensaje_desplegar
        Me.WinPopup1.WinPopupAutoHide = True
        Me.WinPopup1.WinPopupGosthSpeed = 25
        Me.WinPopup1.WinPopupAutoShow = True
        Me.WinPopup1.WinPopupGosth = True

        Exit Sub

    End Sub

    ''' <summary>
    ''' Restyles only the direct children of elControl, not controls nested inside a GroupBox or
    ''' panel. Types are matched by exact type name, so a subclass with a different name is skipped.
    ''' Every direct child also gets the Salir handler, so Esc closes the form from any of them.
    ''' </summary>
    Private Sub AsignarEventos(ByVal elControl As Control)
        Dim MetFuncion As New Funcion.Funcion
        Dim objControl As Control
        Dim TamCaja, TamLetra, TamBoton, TamTitulo As Single

        ' Each configured size is raised by a quarter point. A TAMANO1 of 8, for example, gives
        ' text boxes 8.25 pt.
        TamCaja = CDbl(Principal.TAMANO1) + 0.25
        TamLetra = CDbl(Principal.TAMANO2) + 0.25
        TamBoton = CDbl(Principal.TAMANO3) + 0.25
        TamTitulo = CDbl(Principal.TAMANO4) + 0.25

        For Each objControl In elControl.Controls
            AddHandler objControl.KeyPress, AddressOf Salir

            If objControl.GetType.Name = "TextBox" Or objControl.GetType.Name = "RadioButton" Or objControl.GetType.Name = "TxtConta" Or objControl.GetType.Name = "ComboBox" Then
                objControl.Font = New Font("Microsoft Sans Serif", TamCaja, FontStyle.Regular, GraphicsUnit.Point, CType(0, Byte))
                ' The foreground color is assembled from red, green and blue parts that Funcion
                ' extracts from the configured color value. Each part is cast to a Byte, so each
                ' must be in 0 to 255.
                objControl.ForeColor = Color.FromArgb(CType(MetFuncion.ColorRed(Principal.CONCOLOR1), Byte), CType(MetFuncion.ColorGreen(Principal.CONCOLOR1), Byte), CType(MetFuncion.ColorBlue(Principal.CONCOLOR1), Byte))
            End If

            If objControl.GetType.Name = "Label" Or objControl.GetType.Name = "GroupBox" Then
                objControl.Font = New Font("Microsoft Sans Serif", TamLetra, FontStyle.Regular, GraphicsUnit.Point, CType(0, Byte))
                objControl.ForeColor = Color.FromArgb(CType(MetFuncion.ColorRed(Principal.CONCOLOR2), Byte), CType(MetFuncion.ColorGreen(Principal.CONCOLOR2), Byte), CType(MetFuncion.ColorBlue(Principal.CONCOLOR2), Byte))
            End If

            If objControl.GetType.Name = "CheckBox" Then
                objControl.Font = New Font("Microsoft Sans Serif", TamCaja, FontStyle.Regular, GraphicsUnit.Point, CType(0, Byte))
                objControl.ForeColor = Color.FromArgb(CType(MetFuncion.ColorRed(Principal.CONCOLOR4), Byte), CType(MetFuncion.ColorGreen(Principal.CONCOLOR4), Byte), CType(MetFuncion.ColorBlue(Principal.CONCOLOR4), Byte))
            End If

            If objControl.GetType.Name = "Button" Then
                objControl.Font = New Font("Microsoft Sans Serif", TamBoton, FontStyle.Regular, GraphicsUnit.Point, CType(0, Byte))
                objControl.ForeColor = Color.FromArgb(CType(MetFuncion.ColorRed(Principal.CONCOLOR3), Byte), CType(MetFuncion.ColorGreen(Principal.CONCOLOR3), Byte), CType(MetFuncion.ColorBlue(Principal.CONCOLOR3), Byte))
            End If

        Next

    End Sub

    Private Sub Salir(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)
        ' Key code 27 is Esc.
        Dim KeyAscii As Short = CShort(Asc(e.KeyChar))
        If KeyAscii = 27 Then
            Me.Close()
        End If
    End Sub

    Private Sub Texto()
        Me.Label2.Text = "Desde Fecha"
        Me.Label3.Text = "Hasta Fecha"
        Me.Label1.Text = "Integrar a Centro de Costo*"
    End Sub

    ''' <summary>
    ''' Resets the date range so that the start is empty and the end is today. It preselects the
    ''' company's priority-1 cost center.
    ''' </summary>
    Public Sub Limpiar()
        Fecha1.Text = ""
        Fecha1.ResetText()
        Fecha2.ResetText()
        Fecha2.Text = Now.ToShortDateString

        TextBox5.Text = ""
        Label8.Text = ""

        ' ---> centro de costos
        TextBox5.Tag = Principal.funcion.Maximo("CODCENTRO", "CENTROCOSTO WHERE PRIORIDAD = 1 AND CODEMPRESA = " & Principal.EmpCodigo & " ")
        TextBox5.Text = Principal.funcion.Descripcion_Tabla("NUMCENTRO", "CENTROCOSTO", "CODCENTRO", Val(TextBox5.Tag), Principal.EmpCodigo)
        Label8.Text = Principal.funcion.Descripcion_Tabla("DESCENTRO", "CENTROCOSTO", "CODCENTRO", Val(TextBox5.Tag), Principal.EmpCodigo)
        ' <--- centro de costos

        codMonedaPrincipal = sentFuncion.Validar_Tabla("CODMONEDA", "MONEDA", "NUMMONEDA", Principal.MONEDA1, Principal.EmpCodigo)
        CodModulo = sentFuncion.Validar_Tabla("CODMODULO", "MODULOS", "DESMODULO", "Acreditación de Anticipo", Principal.EmpCodigo)
    End Sub

    ''' <summary>
    ''' The order matters. Limpiar fills the lookup codes, Configuraciones throws if ElriVo.xml is
    ''' missing, and AsignarEventos restyles the controls after the configured colors are in place.
    ''' </summary>
    Private Sub frmIntegracionAcreditacionActicipo_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Texto()
        Limpiar()
        Configuraciones()
        AsignarEventos(Me)
    End Sub

    Private Sub Fecha1_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Fecha1.KeyPress
        Dim KeyAscii As Short = CShort(Asc(e.KeyChar))
        ' Keys not found in Principal.StringCadena are swallowed. Enter (13) moves to the next
        ' field and '*' (42) shows the control's own message.
        If InStr(Principal.StringCadena, Chr(KeyAscii)) = 0 Then
            KeyAscii = 0
        Else
            If KeyAscii = 13 Then Fecha2.Focus()
            If KeyAscii = 42 Then Mensaje(Fecha1.Mensaje)
        End If
        If KeyAscii = 0 Then e.Handled = True

        Exit Sub
    End Sub

    Private Sub Fecha2_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Fecha2.KeyPress
        Dim KeyAscii As Short = CShort(Asc(e.KeyChar))
        If InStr(Principal.StringCadena, Chr(KeyAscii)) = 0 Then
            KeyAscii = 0
        Else
            ' Enter moves on to the cost center field, continuing the Fecha1, Fecha2, TextBox5,
            ' cmdIntegrar chain.
            If KeyAscii = 13 Then TextBox5.Focus()
            If KeyAscii = 42 Then Mensaje(Fecha2.Mensaje)
        End If
        If KeyAscii = 0 Then e.Handled = True

        Exit Sub
    End Sub


    Private Sub TextBox5_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox5.KeyPress
        Dim KeyAscii As Short = CShort(Asc(e.KeyChar))
        If InStr(Principal.StringCadena, Chr(KeyAscii)) = 0 Then
            KeyAscii = 0
        Else
            If KeyAscii = 13 Then
                cmdIntegrar.Focus()
            End If
            ' '*' opens the cost center search. A key of 0 from the search means nothing was
            ' picked, so the field, tag and label are all cleared. The '*' itself is suppressed so
            ' it never reaches the text.
            If KeyAscii = 42 Then
                MdBuscador.Buscar_Tabla("CENTROCOSTO", "DESCENTRO", "CODCENTRO", "NUMCENTRO", "Buscar Centro de Costo", "", "", "", "", "", "", "", "", "", "", "", "")
                If MdBuscador.Campo_clave_tablas = 0 Then
                    TextBox5.Tag = 0 : TextBox5.Text = "" : Label8.Text = ""
                Else
                    TextBox5.Tag = MdBuscador.Campo_clave_tablas
                    TextBox5.Text = MdBuscador.Campo_numero_tablas
                    Label8.Text = MdBuscador.Campo_descripcion_tablas
                End If
                KeyAscii = 0
            End If
        End If
        If KeyAscii = 0 Then e.Handled = True
        Exit Sub
    End Sub

    ''' <summary>
    ''' The arrow keys cycle focus through the three inputs. Down goes Fecha1 to Fecha2 to TextBox5
    ''' to Fecha1, and Up goes the reverse way.
    ''' </summary>
    Private Sub Fecha1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Fecha1.KeyDown
        If e.KeyCode = Keys.Down Then Fecha2.Focus() : Exit Sub
        If e.KeyCode = Keys.Up Then TextBox5.Focus() : Exit Sub
    End Sub


    Private Sub Fecha2_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Fecha2.KeyDown
        If e.KeyCode = Keys.Down Then TextBox5.Focus() : Exit Sub
        If e.KeyCode = Keys.Up Then Fecha1.Focus() : Exit Sub
    End Sub

    Private Sub TextBox5_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox5.KeyDown
        If e.KeyCode = Keys.Down Then Fecha1.Focus() : Exit Sub
        If e.KeyCode = Keys.Up Then Fecha2.Focus() : Exit Sub
    End Sub

    Private Sub Fecha1_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Fecha1.Validated
        Mensaje(Fecha1.Mensaje)
        Exit Sub
    End Sub

    Private Sub Fecha2_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Fecha2.Validated
        Mensaje(Fecha2.Mensaje)
        ' An empty end date falls back to today, matching the default that Limpiar sets.
        If Fecha2.FechaCadena = "" Then Fecha2.Text = Today
        Exit Sub
    End Sub

    Private Sub TextBox5_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox5.Validated
        ' The typed cost center code is checked against CENTROCOSTO for the company. The result,
        ' or "0", goes to the popup.
        Mensaje(sentFuncion.validacion_codigo_tabla_dependiente(cmdIntegrar, TextBox5, Label8, "CODCENTRO", "CENTROCOSTO", "DESCENTRO", "NUMCENTRO", Principal.EmpCodigo))
        Exit Sub
    End Sub

    ''' <summary>
    ''' The date order is checked only when both dates are present, and equal dates pass because
    ''' Compare returns 0. A missing cost center number blocks integration.
    ''' </summary>
    Private Function Validaciones() As Boolean

        If Fecha1.FechaCadena <> "" And Fecha2.FechaCadena <> "" Then
            If DateTime.Compare(Fecha2.FechaDate, Fecha1.FechaDate) < 0 Then
                Mensaje("La fecha hasta debe ser mayor a la fecha desde")
                Fecha2.Focus()
                Return False
            End If
        End If
        If TextBox5.Text = "" Then
            Mensaje("Ingrese un Centro de Costo")
            TextBox5.Focus()
            Return False
        End If
        Return True

    End Function

    ''' <summary>
    ''' Builds at most one of three mutually exclusive filters: both bounds, start only or end only.
    ''' With both dates empty, condiciones stays "" and no date filter applies. Each fragment starts
    ''' with "AND" and ends with a space.
    ''' </summary>
    Private Sub ArmarCondicion()
        condiciones = ""

        If Fecha1.FechaCadena <> "" And Fecha2.FechaCadena <> "" Then
            ' With start d1 and end d2, for example, the result is "AND L.FECHADESDE >= CAST('d1'
            ' AS DATETIME) AND L.FECHAHASTA <= CAST('d2' AS DATETIME) ".
            condiciones = condiciones + "AND L.FECHADESDE >= CAST('" + LiteralFecha(Fecha1.FechaCadena) + "' AS DATETIME) AND L.FECHAHASTA <= CAST('" + LiteralFecha(Fecha2.FechaCadena) + "' AS DATETIME) "
        End If
        If Fecha1.FechaCadena <> "" And Fecha2.FechaCadena = "" Then
            condiciones = condiciones + "AND L.FECHADESDE >= CAST('" + LiteralFecha(Fecha1.FechaCadena) + "' AS DATETIME) "
        End If
        If Fecha1.FechaCadena = "" And Fecha2.FechaCadena <> "" Then
            condiciones = condiciones + "AND L.FECHAHASTA <= CAST('" + LiteralFecha(Fecha2.FechaCadena) + "' AS DATETIME) "
        End If

    End Sub

    ''' <summary>
    ''' Doubles every single quote so the text fits inside a quoted SQL literal, and turns Nothing
    ''' into "".
    ''' </summary>
    Private Function LiteralFecha(ByVal valor As String) As String
        If valor Is Nothing Then Return ""
        Return valor.Replace("'", "''")
    End Function

    Private Sub cmdIntegrar_Click_1(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdIntegrar.Click
        If Validaciones() = True Then
            TipoIntegracion()
        End If
    End Sub

    Private Sub cmdLimpiar_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdLimpiar.Click
        Limpiar()
    End Sub

    ''' <summary>
    ''' Both checks use the same filter. Each non-empty result is listed in the one confirmation
    ''' dialog, and Cancel at either step disposes the dialog and stops before anything is
    ''' integrated. The checks run in sequence, so a second cancel is still possible after the first
    ''' was accepted.
    ''' </summary>
    Private Sub TipoIntegracion()
        Dim tbIntegracion As New DataSet
        Dim frmConfirman As New frmConfirmaIntegracion
        MakeTable()
        ArmarCondicion()
        ' The third argument, 2, is passed as shown to the salary-payable account check.
        dt = VerificaCuentasContables.VerificaCuentaSueldoAPagarDepartamento(Principal.EmpCodigo, condiciones, 2)
        If dt.Rows.Count > 0 Then
            frmConfirman.Text = "Departamento"
            frmConfirman.lblAtencion.Text = "Estos Departamentos no poseen una cuenta de Sueldo a Pagar asignado, y no se incluiran en este proceso..."
            frmConfirman.lblMensaje.Text = "Desea continuar?"
            frmConfirman.dgSaldo.CaptionText = "Departamento"
            frmConfirman.MakeStyleSaldo()
            frmConfirman.dgSaldo.DataSource = dt
            frmConfirman.ShowDialog()
            ' The rows are cleared only after the modal dialog closes, so the grid shows them
            ' while the user decides.
            dt.Rows.Clear()
            If frmConfirman.DialogResult = Windows.Forms.DialogResult.Cancel Then
                frmConfirman.Dispose()
                Exit Sub
            End If
        End If

        MakeTable()
        dt = VerificaCuentasContables.VerificaCuentaAnticipoSueldoDepartamento(Principal.EmpCodigo, condiciones)
        If dt.Rows.Count > 0 Then
            frmConfirman.Text = "Departamento"
            frmConfirman.lblAtencion.Text = "Estos Departamentos no poseen una cuenta de Anticipo de Sueldo asignado, y no se incluiran en este proceso..."
            frmConfirman.lblMensaje.Text = "Desea continuar?"
            frmConfirman.dgSaldo.CaptionText = "Departamento"
            frmConfirman.MakeStyleSaldo()
            frmConfirman.dgSaldo.DataSource = dt
            frmConfirman.ShowDialog()
            dt.Rows.Clear()
            If frmConfirman.DialogResult = Windows.Forms.DialogResult.Cancel Then
                frmConfirman.Dispose()
                Exit Sub
            End If
        End If

        ' Reached only when both checks were empty or accepted. The dialog is disposed before the
        ' long-running integration call.
        frmConfirman.Dispose()
        Dim pasajeCuentaContable As Integer
        ' The integration gets company, user, module, decimal places, main currency, branch, the
        ' selected cost center key from TextBox5.Tag and the date filter. Its returned text is
        ' shown through Mensaje.
        Mensaje(welriTix.AcreditacionAnticipo(Principal.EmpCodigo, _
                                                             Principal.UsuCodigo, _
                                                             CodModulo, _
                                                             Principal.CANDECIMALESIMPORTE, _
                                                             codMonedaPrincipal, _
                                                             Principal.SucCodigo, _
                                                             Val(TextBox5.Tag), _
                                                             condiciones, _
                                                             pasajeCuentaContable))
    End Sub

    ''' <summary>
    ''' Creates a new two-column string table, NUMERO and DESCRIPCION, in dt.
    ''' </summary>
    Private Sub MakeTable()
        dt = New DataTable("dt")
        dt.Clear()
        Dim itemCode As New DataColumn("NUMERO", GetType(String))
        Dim itemName As New DataColumn("DESCRIPCION", GetType(String))
        dt.Columns.Add(itemCode)
        dt.Columns.Add(itemName)
    End Sub

End Class
End Namespace
