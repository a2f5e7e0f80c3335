' Posts salary-advance liquidations to accounting for one cost center, optionally limited to a
' date range. On load the form sets its labels and resets the fields, which also picks the default
' cost center and looks up the main currency and module codes. It then reads window and gradient
' settings from XML and wires Escape-to-close, fonts and colors onto the child controls. The
' Integrate button validates the input and turns the dates into a SQL filter in condiciones. It
' then runs two account checks, each of which can be cancelled in a confirmation dialog, before
' calling LiquidacionAnticipo. The fields condiciones and dt carry data between ArmarCondicion,
' MakeTable and TipoIntegracion.
Imports System.IO
Imports System.Xml
Imports System.Drawing.Drawing2D

Namespace Integracion_Contable
Public Class frmIntegracionLiquidacionActicipo

    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' Its LiquidacionAnticipo call performs the integration, and the string it returns goes
    ''' straight to Mensaje.
    ''' </summary>
    Dim welriTix As New WelriTix.IntegracionContable
    ''' <summary>
    ''' Provides the two pre-checks in TipoIntegracion, each returning a table of items that lack an
    ''' account.
    ''' </summary>
    Dim VerificaCuentasContables As New sentVerificaCuentasContables.VerificaCuentasContables
    Dim sentFuncion As New Funcion.Funcion
    Dim sentIva As New SentIva.Iva
    ''' <summary>
    ''' Color names of the two gradient pickers, refreshed in ColorChanged.
    ''' </summary>
    Dim Color1 As String
    Dim Color2 As String
    Dim temp_cuentaContable, codigo_Contable As String
    ''' <summary>
    ''' SQL fragment built by ArmarCondicion; every clause starts with "AND " and it is empty when
    ''' both dates are blank. It is passed unchanged to both checks and to the integration.
    ''' </summary>
    Dim condiciones As String
    ''' <summary>
    ''' Replaced by MakeTable and then by each check's result table.
    ''' </summary>
    Dim dt As New DataTable
    ''' <summary>
    ''' Resolved in Limpiar, so they are set at load and again each time the Clean button is used.
    ''' </summary>
    Dim codMonedaPrincipal As Int64
    Dim CodModulo As Int64

    ''' <summary>
    ''' Refresh repaints the gradient background with the newly picked color.
    ''' </summary>
    Private Sub ColorChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TopLeftColor.ColorChanged, BottomRightColor.ColorChanged
        Me.Refresh()

        Color1 = TopLeftColor.Color.Name.ToString
        Color2 = BottomRightColor.Color.Name.ToString
    End Sub

    ''' <summary>
    ''' Fills the client area with a diagonal gradient between the two picked colors. Drawing errors
    ''' are swallowed so painting never raises, and the brush is disposed in Finally.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)
        Dim pincel As Brush

        Try
            pincel = New LinearGradientBrush(Me.ClientRectangle, TopLeftColor.Color, BottomRightColor.Color, LinearGradientMode.ForwardDiagonal)
            e.Graphics.FillRectangle(pincel, Me.ClientRectangle)
        Catch
        Finally
            If Not pincel Is Nothing Then
                pincel.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Reads ElriVo.xml beside the assembly. A missing file, a missing configuration/Usuario node,
    ''' or an add entry without key or value throws, and nothing here catches it. Later entries
    ''' override earlier ones.
    ''' </summary>
    Public Sub Configuraciones()
        Dim miDirectorio As Reflection.Assembly

        miDirectorio = Reflection.Assembly.GetExecutingAssembly
        Dim miDire As String
        miDire = miDirectorio.Location
        Dim miNombre As String
        miNombre = miDire
        miNombre = Path.GetDirectoryName(miDire)
        Dim infoReader As System.IO.FileInfo
        infoReader = New System.IO.FileInfo(miNombre + "\" + "ElriVo.xml")
        Dim ojbXML As New System.Xml.XmlDocument
        ojbXML.Load(infoReader.FullName)
        Dim laConf As System.Xml.XmlNode
        ' Walks the children of the Usuario node. Key Name sets the window state ("1" maximizes,
        ' any other value restores), while Name+"Color1" and Name+"Color2" set the two gradient
        ' pickers by color name.
        For Each laConf In ojbXML("configuration")("Usuario")

            If laConf.Name = "add" Then

                If laConf.Attributes.GetNamedItem("key").Value = Me.Name Then
                    If laConf.Attributes.GetNamedItem("value").Value = "1" Then
                        Me.WindowState = FormWindowState.Maximized
                    Else
                        Me.WindowState = FormWindowState.Normal
                    End If
                End If
                If laConf.Attributes.GetNamedItem("key").Value = Me.Name + "Color1" Then
                    TopLeftColor.Color = Color.FromName(laConf.Attributes.GetNamedItem("value").Value.ToString)
                End If
                If laConf.Attributes.GetNamedItem("key").Value = Me.Name + "Color2" Then
                    BottomRightColor.Color = Color.FromName(laConf.Attributes.GetNamedItem("value").Value.ToString)
                End If
            End If
        Next
    End Sub

    Public Sub Mensaje(ByVal mensaje_desplegar As String)
        ' "0" means there is nothing to show, so callers can pass check results straight in
        ' without testing them first.
        If Not mensaje_desplegar = "0" Then
            WinPopup1.WinPopupTitulo = "ElriVo"
            WinPopup1.WinPopupMensaje = mensaje_desplegar
            WinPopup1.WinPopupAutoHide = True
            WinPopup1.WinPopupGosthSpeed = 25
            WinPopup1.WinPopupAutoShow = True
            WinPopup1.WinPopupGosth = True
        End If
    End Sub

    ''' <summary>
    ''' Only the direct children of elControl are visited, with no recursion, and types are matched
    ''' by exact class name. Sizes are the configured size plus 0.25; for example, TAMANO1 = 8 gives
    ''' 8.25 pt.
    ''' </summary>
    Private Sub AsignarEventos(ByVal elControl As Control)

        Dim sentFuncion As New Funcion.Funcion
        Dim elFormato1 As Single = TAMANO1 + 0.25
        Dim elFormato2 As Single = TAMANO2 + 0.25
        Dim elFormato3 As Single = TAMANO3 + 0.25
        Dim elFormato4 As Single = TAMANO4 + 0.25
        Dim miControl As Control

        For Each miControl In elControl.Controls
            ' Every direct child gets this handler, so Escape closes the form from any of them.
            AddHandler miControl.KeyPress, AddressOf Salir
            If miControl.GetType.Name = "TextBox" Or _
            miControl.GetType.Name = "RadioButton" Or _
            miControl.GetType.Name = "TxtConta" Or _
            miControl.GetType.Name = "ComboBox" Then
                miControl.Font = New Font("Microsoft Sans Serif", elFormato1, FontStyle.Regular, GraphicsUnit.Point, 0)
                miControl.ForeColor = Color.FromArgb(sentFuncion.ColorRed(CONCOLOR1), sentFuncion.ColorGreen(CONCOLOR1), sentFuncion.ColorBlue(CONCOLOR1))
            End If

            If miControl.GetType.Name = "Label" Or miControl.GetType.Name = "GroupBox" Then
                miControl.Font = New Font("Microsoft Sans Serif", elFormato2, FontStyle.Regular, GraphicsUnit.Point, 0)
                miControl.ForeColor = Color.FromArgb(sentFuncion.ColorRed(CONCOLOR2), sentFuncion.ColorGreen(CONCOLOR2), sentFuncion.ColorBlue(CONCOLOR2))
            End If
            ' CheckBoxes use the input-control size but their own color, CONCOLOR4.
            If miControl.GetType.Name = "CheckBox" Then
                miControl.Font = New Font("Microsoft Sans Serif", elFormato1, FontStyle.Regular, GraphicsUnit.Point, 0)
                miControl.ForeColor = Color.FromArgb(sentFuncion.ColorRed(CONCOLOR4), sentFuncion.ColorGreen(CONCOLOR4), sentFuncion.ColorBlue(CONCOLOR4))
            End If
            If miControl.GetType.Name = "Button" Then
                miControl.Font = New Font("Microsoft Sans Serif", elFormato3, FontStyle.Regular, GraphicsUnit.Point, 0)
                miControl.ForeColor = Color.FromArgb(sentFuncion.ColorRed(CONCOLOR3), sentFuncion.ColorGreen(CONCOLOR3), sentFuncion.ColorBlue(CONCOLOR3))
            End If
        Next
    End Sub

    Private Sub Salir(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)

        Dim Tecla As Short = Asc(e.KeyChar)

        ' Character 27 is Escape.
        If Tecla = 27 Then
            Me.Close()
        End If
    End Sub


    Private Sub Texto()
        Label2.Text = "Desde Fecha"
        Label3.Text = "Hasta Fecha"
        Label1.Text = "Integrar a Centro de Costo" + "*"
    End Sub

    Sub Limpiar()
        Fecha1.Text = ""
        Fecha1.ResetText()
        Fecha2.ResetText()
        Fecha2.Text = Now.ToShortDateString
        TextBox5.Text = ""
        Label8.Text = ""
        ' Default center: the Maximo of CODCENTRO among priority-1 centers of the company. Tag
        ' keeps the key, Text shows its number and Label8 its description.
        TextBox5.Tag = Principal.funcion.Maximo("CODCENTRO", "CENTROCOSTO WHERE PRIORIDAD = 1 AND CODEMPRESA = " & EmpCodigo & " ")
        TextBox5.Text = Principal.funcion.Descripcion_Tabla("NUMCENTRO", "CENTROCOSTO", "CODCENTRO", Val(TextBox5.Tag), EmpCodigo)
        Label8.Text = Principal.funcion.Descripcion_Tabla("DESCENTRO", "CENTROCOSTO", "CODCENTRO", Val(TextBox5.Tag), EmpCodigo)
        codMonedaPrincipal = sentFuncion.Validar_Tabla("CODMONEDA", "MONEDA", "NUMMONEDA", MONEDA1, EmpCodigo)
        ' The module is found by its description text, so the integration is recorded under the
        ' "Liquidación de Anticipo" module.
        CodModulo = sentFuncion.Validar_Tabla("CODMODULO", "MODULOS", "DESMODULO", "Liquidación de Anticipo", EmpCodigo)
    End Sub

    Private Sub frmIntegracionLiquidacionActicipo_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Texto()
        Limpiar()
        Configuraciones()
        AsignarEventos(Me)
    End Sub

    Private Sub Fecha1_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Fecha1.KeyPress
        Dim Tecla As Short = Asc(e.KeyChar)

        ' Characters not in StringCadena are discarded by setting Handled. Enter (13) moves on to
        ' Fecha2, and '*' (42) shows the control's own message.
        If InStr(StringCadena, Chr(Tecla)) = 0 Then
            Tecla = 0
        Else
            If Tecla = 13 Then
                Fecha2.Focus()
            End If
            If Tecla = 42 Then
                Mensaje(Fecha1.Mensaje)
            End If
        End If

        If Tecla = 0 Then
            e.Handled = True
        End If
    End Sub

    Private Sub Fecha2_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Fecha2.KeyPress
        Dim Tecla As Short = Asc(e.KeyChar)
        If InStr(StringCadena, Chr(Tecla)) = 0 Then
            Tecla = 0
        Else
            If Tecla = 13 Then
                TextBox5.Focus()
            End If
            If Tecla = 42 Then
                Mensaje(Fecha2.Mensaje)
            End If
        End If

        If Tecla = 0 Then
            e.Handled = True
        End If
    End Sub

    Private Sub TextBox5_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox5.KeyPress
        Dim Tecla As Short = Asc(e.KeyChar)
        ' Same filter as the date fields; here Enter moves focus to the Integrate button.
        If InStr(StringCadena, Chr(Tecla)) = 0 Then
            Tecla = 0
        Else
            If Tecla = 13 Then
                cmdIntegrar.Focus()
            End If
            If Tecla = 42 Then
                ' '*' opens the cost-center lookup, whose choice comes back through the
                ' Campo_*_tablas globals. A key of 0 means nothing was chosen and clears the
                ' field.
                Buscar_Tabla("CENTROCOSTO", "DESCENTRO", "CODCENTRO", "NUMCENTRO", "Buscar Centro de Costo", "", "", "", "", "", "", "", "", "", "", "", "")
                If Campo_clave_tablas = 0 Then
                    TextBox5.Tag = 0
                    TextBox5.Text = ""
                    Label8.Text = ""
                Else
                    TextBox5.Tag = Campo_clave_tablas
                    TextBox5.Text = Campo_numero_tablas
                    Label8.Text = Campo_descripcion_tablas
                End If
                ' Zeroing Tecla marks the '*' as handled so it is not typed into the box.
                Tecla = 0
            End If
        End If

        If Tecla = 0 Then
            e.Handled = True
        End If
    End Sub

    Private Sub Fecha1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Fecha1.KeyDown
        ' Arrow keys cycle focus through Fecha1, Fecha2 and TextBox5 in both directions, wrapping
        ' at the ends.
        If e.KeyCode = Keys.Down Then
            Fecha2.Focus()
        ElseIf e.KeyCode = Keys.Up Then
            TextBox5.Focus()
        End If
    End Sub

    Private Sub Fecha2_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Fecha2.KeyDown
        If e.KeyCode = Keys.Down Then
            TextBox5.Focus()
        ElseIf e.KeyCode = Keys.Up Then
            Fecha1.Focus()
        End If
    End Sub

    Private Sub TextBox5_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox5.KeyDown
        If e.KeyCode = Keys.Down Then
            Fecha1.Focus()
        ElseIf e.KeyCode = Keys.Up Then
            Fecha2.Focus()
        End If
    End Sub


    Private Sub Fecha1_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Fecha1.Validated
        Mensaje(Fecha1.Mensaje)
    End Sub

    Private Sub Fecha2_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Fecha2.Validated
        Mensaje(Fecha2.Mensaje)
        ' A blank "Hasta" date is filled with today after validation.
        If Fecha2.FechaCadena = "" Then
            Fecha2.Text = Today
        End If
    End Sub

    Private Sub TextBox5_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox5.Validated
        ' Checks the typed number against CENTROCOSTO for the company and updates the box and
        ' Label8; the returned text is shown unless it is "0".
        Mensaje(sentFuncion.validacion_codigo_tabla_dependiente(cmdIntegrar, TextBox5, Label8, "CODCENTRO", "CENTROCOSTO", "DESCENTRO", "NUMCENTRO", EmpCodigo))
    End Sub

    Private Function Validaciones() As Boolean
        ' Order is only checked when both dates are set. For example, Desde 10/05 and Hasta 01/05
        ' fails and focuses Fecha2, while a single blank date passes.
        If Fecha1.FechaCadena <> "" And Fecha2.FechaCadena <> "" Then
            If Fecha2.FechaDate < Fecha1.FechaDate Then
                Mensaje("La fecha hasta debe ser mayor a la fecha desde")
                Fecha2.Focus()
                Return False
            End If
        End If
        ' The cost center is required, and the check is on the displayed text, not the Tag.
        If TextBox5.Text = "" Then
            Mensaje("Ingrese un Centro de Costo")
            TextBox5.Focus()
            Return False
        End If
        Return True
    End Function

    Private Sub ArmarCondicion()
        condiciones = ""
        ' The three branches exclude each other, so at most one adds text. For example, with only
        ' Fecha1 set to X the result is "AND L.FECHADESDE >= CAST('X' AS DATETIME) ". With neither
        ' date set it stays empty, which means no date limit.
        If Fecha1.FechaCadena <> "" And Fecha2.FechaCadena <> "" Then
            condiciones = condiciones + "AND L.FECHADESDE >= CAST('" & Fecha1.FechaCadena & "' AS DATETIME) AND L.FECHAHASTA <= CAST('" & Fecha2.FechaCadena & "' AS DATETIME) "
        End If
        If Fecha1.FechaCadena <> "" And Fecha2.FechaCadena = "" Then
            condiciones = condiciones + "AND L.FECHADESDE >= CAST('" & Fecha1.FechaCadena & "' AS DATETIME) "
        End If
        If Fecha1.FechaCadena = "" And Fecha2.FechaCadena <> "" Then
            condiciones = condiciones + "AND L.FECHAHASTA <= CAST('" & Fecha2.FechaCadena & "' AS DATETIME) "
        End If
    End Sub

    Private Sub cmdIntegrar_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdIntegrar.Click
        If Validaciones() Then
            TipoIntegracion()
        End If
    End Sub

    Private Sub cmdLimpiar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdLimpiar.Click
        Limpiar()
    End Sub

    Private Sub TipoIntegracion()
        ' ArmarCondicion must run before the checks because both use condiciones. One confirmation
        ' dialog instance is reused for both checks, and Cancel on either one stops the process
        ' before anything is posted.
        Dim ds As New DataSet
        Dim frmConfirma As New frmConfirmaIntegracion
        MakeTable()
        ArmarCondicion()
        dt = VerificaCuentasContables.VerificaCuentaAnticipoSueldoDepartamento(EmpCodigo, condiciones)
        If dt.Rows.Count > 0 Then
            frmConfirma.Text = "Departamento"
            frmConfirma.lblAtencion.Text = "Estos Departamentos no poseen una cuenta de Anticipo de Sueldo asignado, y no se incluiran en este proceso..."
            frmConfirma.lblMensaje.Text = "Desea continuar?"
            frmConfirma.dgSaldo.CaptionText = "Departamento"
            frmConfirma.MakeStyleSaldo()
            frmConfirma.dgSaldo.DataSource = dt
            frmConfirma.ShowDialog()
            ' Rows are cleared only after the dialog closes, because the grid is bound to dt while
            ' it is shown.
            dt.Rows.Clear()
            If frmConfirma.DialogResult = DialogResult.Cancel Then
                frmConfirma.Dispose()
                Exit Sub
            End If
        End If

        MakeTable()
        dt = VerificaCuentasContables.VerificaCuentaBancariaAnticipoSueldo(EmpCodigo, condiciones)
        If dt.Rows.Count > 0 Then
            frmConfirma.Text = "Cuenta Bancaria"
            frmConfirma.lblAtencion.Text = "Estas Cuentas Bancarias no poseen una cuenta contable asignada, y sus movimientos no se incluiran en este proceso..."
            frmConfirma.lblMensaje.Text = "Desea continuar?"
            frmConfirma.dgSaldo.CaptionText = "Cuenta Bancaria"
            frmConfirma.MakeStyleSaldo()
            frmConfirma.dgSaldo.DataSource = dt
            frmConfirma.ShowDialog()
            dt.Rows.Clear()
            If frmConfirma.DialogResult = DialogResult.Cancel Then
                frmConfirma.Dispose()
                Exit Sub
            End If
        End If
        ' Reached only when each check found nothing or the user accepted continuing without the
        ' listed items.
        frmConfirma.Dispose()

        Dim codigo_Contable As Integer
        ' The cost-center key comes from the Tag through Val and CLng; the returned text is shown
        ' as a popup.
        Mensaje(welriTix.LiquidacionAnticipo(EmpCodigo, UsuCodigo, CodModulo, CANDECIMALESIMPORTE, codMonedaPrincipal, SucCodigo, CLng(Val(TextBox5.Tag)), condiciones, codigo_Contable))

        ' Returns focus to the first field, ready for another run.
        Fecha1.Focus()
    End Sub

    ''' <summary>
    ''' Builds a new empty table with NUMERO and DESCRIPCION string columns, assigned to dt.
    ''' </summary>
    Private Sub MakeTable()
        dt = New DataTable("dt")
        dt.Clear()
        Dim Columna1 As New DataColumn("NUMERO", GetType(String))
        Dim Columna2 As New DataColumn("DESCRIPCION", GetType(String))
        dt.Columns.Add(Columna1)
        dt.Columns.Add(Columna2)
    End Sub
End Class
End Namespace
