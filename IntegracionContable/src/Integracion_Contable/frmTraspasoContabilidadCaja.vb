' Collects optional filters (branch range, date range, system, module and movement-number range)
' and sends them to welriTix.TraspasoContabilidadCajaResumen, then shows the text it returns in a
' message box. Load runs Texto, Limpiar, Configuraciones and AsignarEventos in that order, so the
' defaults and the module list exist before window state, gradient colours and fonts are applied.
' KeyPress handlers move focus on Enter and open MdBuscador lookups on '*'. KeyDown handlers cycle
' focus with the arrow keys, and Validated handlers resolve typed codes into descriptions.
' Processing first passes Validaciones, which checks range order and the fiscal period, and then
' ArmarCondicion rebuilds the condiciones field from the same inputs and TipoAsiento.
Imports System.Xml
Imports System.IO
Imports System.Reflection
Imports System.Drawing
Imports System.Drawing.Drawing2D
Namespace Integracion_Contable
Public Class frmTraspasoContabilidadCaja
    ''' <summary>
    ''' Supplies the module list for FlatComboBox1 through Modulos, called by CargarComboBox1.
    ''' </summary>
    Private sentVerificaCuentasContables As New sentVerificaCuentasContables.VerificaCuentasContables
    ''' <summary>
    ''' Reads the fiscal period bounds for Validaciones and runs the summary process on
    ''' cmdTraspasar.
    ''' </summary>
    Private welriTix As New WelriTix.IntegracionContable
    Private sentFuncion As New Funcion.Funcion
    Private sentIva As New SentIva.Iva
    ''' <summary>
    ''' Hold the names of the current gradient colours, refreshed by ColorChanged.
    ''' </summary>
    Private Color1 As String
    Private Color2 As String
    Private temp_cuentaContable As String
    Private codigo_Contable As String
    ''' <summary>
    ''' SQL filter fragment rebuilt from scratch by ArmarCondicion on each process click; each
    ''' clause begins with AND and refers to the aliases S, MA, SI and MO.
    ''' </summary>
    Private condiciones As String
    ''' <summary>
    ''' Module list returned by Modulos plus one blank row appended by CargarComboBox1; bound to
    ''' FlatComboBox1.
    ''' </summary>
    Private ds1 As DataSet
    Private newRow1 As DataRow
    ''' <summary>
    ''' 1 adds MA.TIPO = 0, 2 adds MA.TIPO = 1, and any other value adds no type filter; Limpiar
    ''' resets it to 3 and a right-click on cmdTraspasar can change it.
    ''' </summary>
    Private TipoAsiento As Integer
    Private fecha5 As New Fecha.Fecha

    ''' <summary>
    ''' Shared by both colour pickers. Refresh repaints so OnPaintBackground picks up the new
    ''' gradient, and then the colour names are stored.
    ''' </summary>
    Private Sub ColorChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TopLeftColor.ColorChanged, BottomRightColor.ColorChanged
        Me.Refresh()
        Color1 = TopLeftColor.Color.Name.ToString()
        Color2 = BottomRightColor.Color.Name.ToString()
    End Sub
    ''' <summary>
    ''' Replaces the default background with a diagonal gradient across the client area, from
    ''' TopLeftColor at the top-left to BottomRightColor at the bottom-right.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)
        Dim b As Brush
        ' The empty Catch means a failed brush creation, such as a zero-size client area while
        ' minimised, leaves the background unpainted instead of raising from the paint path;
        ' Finally still disposes any brush that was created.
        Try
            b = New LinearGradientBrush(Me.ClientRectangle, TopLeftColor.Color, BottomRightColor.Color, LinearGradientMode.ForwardDiagonal)
            e.Graphics.FillRectangle(b, Me.ClientRectangle)
        Catch
        Finally
            If b IsNot Nothing Then
                b.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Reads ElriVo.xml from the folder of the executing assembly and applies the per-user settings
    ''' found under configuration/Usuario. Nothing here catches errors, so a missing file or section
    ''' raises out of the Load handler.
    ''' </summary>
    Public Sub Configuraciones()
        Dim Configuracion As Assembly
        Dim CarpetaAplicacion As String
        Configuracion = System.Reflection.Assembly.GetExecutingAssembly()
        CarpetaAplicacion = Configuracion.Location
        CarpetaAplicacion = Path.GetDirectoryName(CarpetaAplicacion)
        Dim fichero As FileInfo = New FileInfo(CarpetaAplicacion & "\ElriVo.xml")
        Dim doc As XmlDocument = New XmlDocument()
        ' Clearing the resolver stops the load from fetching external resources, such as a
        ' referenced DTD.
        doc.XmlResolver = Nothing

        doc.Load(fichero.FullName)
        Dim xmlNodo As XmlNode
        ' Only "add" elements are considered, and each is tested against all three keys, so when a
        ' key appears twice the last entry wins.
        For Each xmlNodo In doc.Item("configuration").Item("Usuario")
            If xmlNodo.Name = "add" Then
                If xmlNodo.Attributes.GetNamedItem("key").Value = "TraspasoContabilidad" Then
                    ' A value of "1" maximises the form; any other value for this key gives normal
                    ' size.
                    If xmlNodo.Attributes.GetNamedItem("value").Value = "1" Then
                        WindowState = FormWindowState.Maximized
                    Else
                        WindowState = FormWindowState.Normal
                    End If
                End If
                If xmlNodo.Attributes.GetNamedItem("key").Value = "TraspasoContabilidadColor1" Then
                    ' Colours are looked up by name with Color.FromName, the same name form that
                    ' ColorChanged stores in Color1 and Color2.
                    TopLeftColor.Color = Color.FromName(xmlNodo.Attributes.GetNamedItem("value").Value.ToString)
                End If
                If xmlNodo.Attributes.GetNamedItem("key").Value = "TraspasoContabilidadColor2" Then
                    BottomRightColor.Color = Color.FromName(xmlNodo.Attributes.GetNamedItem("value").Value.ToString)
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Shows text in the WinPopup1 notification, which appears on its own and fades out. The string
    ''' "0" counts as no message, so validation results can be passed in without checking them
    ''' first.
    ''' </summary>
    Public Sub Mensaje(ByVal mensaje_desplegar As String)
        If mensaje_desplegar <> "0" Then
            WinPopup1.WinPopupTitulo = "ElriVo"
            WinPopup1.WinPopupMensaje = mensaje_desplegar
            WinPopup1.WinPopupAutoHide = True
            WinPopup1.WinPopupGosthSpeed = 25
            WinPopup1.WinPopupAutoShow = True
            WinPopup1.WinPopupGosth = True
        End If
    End Sub

    ''' <summary>
    ''' Styles the direct children of the given control and hooks Escape handling onto each one. It
    ''' does not recurse, so controls inside a GroupBox or panel keep their own font and get no
    ''' Salir handler.
    ''' </summary>
    Private Sub AsignarEventos(ByVal elControl As System.Windows.Forms.Control)
        Dim Funcion As New Funcion.Funcion
        ' Point sizes come from the TAMANO values plus 0.25. Text inputs and check boxes share
        ' variable1, labels and group boxes use variable2, and buttons use variable3.
        Dim variable1 As Single = TAMANO1 + 0.25
        Dim variable2 As Single = TAMANO2 + 0.25
        Dim variable3 As Single = TAMANO3 + 0.25
        Dim variable4 As Single = TAMANO4 + 0.25
        For Each MiControl As System.Windows.Forms.Control In elControl.Controls
            AddHandler MiControl.KeyPress, AddressOf Salir
            ' Matches the exact runtime class name, so a control whose type has any other name is
            ' not restyled, even if it derives from one listed here.
            Select Case MiControl.GetType.Name
                Case "TextBox", "RadioButton", "TxtConta", "ComboBox"
                    MiControl.Font = New Drawing.Font("Microsoft Sans Serif", variable1, Drawing.FontStyle.Regular, Drawing.GraphicsUnit.Point, CType(0, Byte))
                    ' Funcion splits each CONCOLOR value into red, green and blue, and each part
                    ' is cast to Byte, so a part outside 0..255 would raise an OverflowException.
                    MiControl.ForeColor = Drawing.Color.FromArgb(CType(Funcion.ColorRed(CONCOLOR1), Byte), CType(Funcion.ColorGreen(CONCOLOR1), Byte), CType(Funcion.ColorBlue(CONCOLOR1), Byte))
                Case "Label", "GroupBox"
                    MiControl.Font = New Drawing.Font("Microsoft Sans Serif", variable2, Drawing.FontStyle.Regular, Drawing.GraphicsUnit.Point, CType(0, Byte))
                    MiControl.ForeColor = Drawing.Color.FromArgb(CType(Funcion.ColorRed(CONCOLOR2), Byte), CType(Funcion.ColorGreen(CONCOLOR2), Byte), CType(Funcion.ColorBlue(CONCOLOR2), Byte))
                Case "CheckBox"
                    MiControl.Font = New Drawing.Font("Microsoft Sans Serif", variable1, Drawing.FontStyle.Regular, Drawing.GraphicsUnit.Point, CType(0, Byte))
                    MiControl.ForeColor = Drawing.Color.FromArgb(CType(Funcion.ColorRed(CONCOLOR4), Byte), CType(Funcion.ColorGreen(CONCOLOR4), Byte), CType(Funcion.ColorBlue(CONCOLOR4), Byte))
                Case "Button"
                    MiControl.Font = New Drawing.Font("Microsoft Sans Serif", variable3, Drawing.FontStyle.Regular, Drawing.GraphicsUnit.Point, CType(0, Byte))
                    MiControl.ForeColor = Drawing.Color.FromArgb(CType(Funcion.ColorRed(CONCOLOR3), Byte), CType(Funcion.ColorGreen(CONCOLOR3), Byte), CType(Funcion.ColorBlue(CONCOLOR3), Byte))
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Escape (code 27) on any control wired by AsignarEventos closes the form; other keys pass
    ''' through untouched.
    ''' </summary>
    Private Sub Salir(ByVal sender As Object, _
            ByVal e As System.Windows.Forms.KeyPressEventArgs)
        Dim intKeyAscii As Short = Asc(e.KeyChar)
        If intKeyAscii = 27 Then
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Sets the captions once at load; Limpiar clears the data fields but leaves these captions
    ''' unchanged.
    ''' </summary>
    Private Sub Texto()
        Me.Label6.Text = "Desde Sucursal*"
        Me.Label9.Text = "Hasta Sucursal*"
        Me.Label2.Text = "Desde Fecha"
        Me.Label3.Text = "Hasta Fecha"
        Me.Label7.Text = "Sistema*"
        Me.Label1.Text = "Moviento"
        Me.Label4.Text = "Desde Número"
        Me.Label5.Text = "Hasta Número"
        Me.cmdTraspasar.Text = "&Procesar"
    End Sub

    ''' <summary>
    ''' Resets every filter to its default. Tag 0 on a branch field means no branch is chosen, and
    ''' an empty Fecha1 means no lower date bound. Fecha2 defaults to today, so with no edits the
    ''' only date limit is the current date.
    ''' </summary>
    Public Sub Limpiar()
        Me.TextBox2.Text = ""
        Me.TextBox2.Tag = 0
        Me.TextBox3.Text = ""
        Me.TextBox3.Tag = 0
        Me.Fecha1.Text = ""
        Me.Fecha1.ResetText()
        Me.Fecha2.ResetText()
        Me.Fecha2.Text = Now.ToShortDateString
        Me.TextBox5.Text = ""
        Me.TextBox8.Text = ""
        Me.TextBox1.Text = ""
        Me.Label8.Text = ""
        Me.Label13.Text = ""
        Me.Label10.Text = ""
        ' 3 means ArmarCondicion adds no MA.TIPO clause.
        Me.TipoAsiento = 3
        ' Presets the system field to the SISTEMAS row with code 7, with its number as text and
        ' its code as Tag. This happens before CargarComboBox1 runs, so the module list is
        ' filtered by that system.
        Dim codsistema1 As Short = 7 '"CODSISTEMAS"
        Me.TextBox1.Tag = codsistema1
        Me.TextBox1.Text = funcion.Descripcion_Tabla("NUMSISTEMAS", "SISTEMAS", "CODSISTEMAS", codsistema1, EmpCodigo)
        Me.Label8.Text = funcion.Descripcion_Tabla("DESSISTEMAS", "SISTEMAS", "CODSISTEMAS", codsistema1, EmpCodigo)
        Me.Label8.Text = ""
        Call CargarComboBox1()
    End Sub

    ''' <summary>
    ''' Order matters here. Limpiar fills TextBox1 and loads the module combo before Configuraciones
    ''' sets size and colours, and AsignarEventos runs last so it restyles every direct child
    ''' already on the form.
    ''' </summary>
    Private Sub frmTraspasoContabilidadCaja_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Call Texto()
        Call Limpiar()
        Configuraciones()
        AsignarEventos(Me)
    End Sub

    ''' <summary>
    ''' Enter moves to the Hasta branch field. '*' (code 42) opens the branch lookup and copies the
    ''' chosen branch number and description; when the lookup returns key 0, all three values are
    ''' cleared instead. Setting KeyAscii to 0 marks the key as handled, so the asterisk is not
    ''' typed into the box.
    ''' </summary>
    Private Sub TextBox2_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox2.KeyPress
        Dim KeyAscii As Short = CShort(Asc(e.KeyChar))
        If KeyAscii = 13 Then
            Me.TextBox3.Focus()
        End If
        If KeyAscii = 42 Then
            MdBuscador.Buscar_Tabla("SUCURSAL", "DESSUCURSAL", "CODSUCURSAL", "NUMSUCURSAL", "Buscar Sucursal", "", "", "", "", "", "", "", "", "", "", "", "")
            If MdBuscador.Campo_clave_tablas = 0 Then
                Me.TextBox2.Tag = 0
                Me.TextBox2.Text = ""
                Me.Label13.Text = ""
            Else
                Me.TextBox2.Tag = MdBuscador.Campo_clave_tablas
                Me.TextBox2.Text = funcion.Descripcion_Tabla("NUMSUCURSAL", "SUCURSAL", "CODSUCURSAL", MdBuscador.Campo_clave_tablas, EmpCodigo)
                Me.Label13.Text = funcion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", MdBuscador.Campo_clave_tablas, EmpCodigo)
            End If
            KeyAscii = 0
        End If
        If KeyAscii = 0 Then
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Same as TextBox2_KeyPress but for the Hasta branch: it fills Label10 and moves on to Fecha1.
    ''' Neither branch field filters characters through StringCadena.
    ''' </summary>
    Private Sub TextBox3_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox3.KeyPress
        Dim KeyAscii As Short = CShort(Asc(e.KeyChar))
        If KeyAscii = 13 Then
            Me.Fecha1.Focus()
        End If
        If KeyAscii = 42 Then
            MdBuscador.Buscar_Tabla("SUCURSAL", "DESSUCURSAL", "CODSUCURSAL", "NUMSUCURSAL", "Buscar Sucursal", "", "", "", "", "", "", "", "", "", "", "", "")
            If MdBuscador.Campo_clave_tablas = 0 Then
                Me.TextBox3.Tag = 0
                Me.TextBox3.Text = ""
                Me.Label10.Text = ""
            Else
                Me.TextBox3.Tag = MdBuscador.Campo_clave_tablas
                Me.TextBox3.Text = funcion.Descripcion_Tabla("NUMSUCURSAL", "SUCURSAL", "CODSUCURSAL", MdBuscador.Campo_clave_tablas, EmpCodigo)
                Me.Label10.Text = funcion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", MdBuscador.Campo_clave_tablas, EmpCodigo)
            End If
            KeyAscii = 0
        End If
        If KeyAscii = 0 Then
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Any character not in StringCadena is swallowed. That check runs first, so Enter and '*' only
    ''' act if StringCadena contains them. '*' shows the date control's own Mensaje text in the
    ''' popup.
    ''' </summary>
    Private Sub Fecha1_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Fecha1.KeyPress
        Dim KeyAscii As Short = CShort(Asc(e.KeyChar))
        If InStr(StringCadena, Chr(KeyAscii)) = 0 Then
            KeyAscii = 0
        Else
            If KeyAscii = 13 Then
                Me.Fecha2.Focus()
            End If
            If KeyAscii = 42 Then
                Call Mensaje(Me.Fecha1.Mensaje)
            End If
        End If
        If KeyAscii = 0 Then
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Mirrors Fecha1_KeyPress, except that Enter moves on to the system field.
    ''' </summary>
    Private Sub Fecha2_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Fecha2.KeyPress
        Dim KeyAscii As Short = CShort(Asc(e.KeyChar))
        If InStr(StringCadena, Chr(KeyAscii)) = 0 Then
            KeyAscii = 0
        Else
            If KeyAscii = 13 Then
                Me.TextBox1.Focus()
            End If
            If KeyAscii = 42 Then
                Call Mensaje(Me.Fecha2.Mensaje)
            End If
        End If
        If KeyAscii = 0 Then
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Only Enter is handled here, moving to the first movement number; other keys reach the combo
    ''' unchanged.
    ''' </summary>
    Private Sub FlatComboBox1_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles FlatComboBox1.KeyPress
        Dim KeyAscii As Short = CShort(Asc(e.KeyChar))
        If KeyAscii = 13 Then
            Me.TextBox5.Focus()
        End If
        If KeyAscii = 0 Then
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' The '*' lookup lists MOVIASIENTO rows joined to branch and module. Each row shows its number
    ''' plus the largest COMENTARIO among its detail rows, with the date in SQL Server style 103
    ''' (dd/mm/yyyy). Only movements whose CODASIENTOCONTA is null are offered. The selected key
    ''' goes to Tag and its NUMMOVIMIENTO goes to Text.
    ''' </summary>
    Private Sub TextBox5_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox5.KeyPress
        Dim KeyAscii As Short = CShort(Asc(e.KeyChar))
        If InStr(StringCadena, Chr(KeyAscii)) = 0 Then
            KeyAscii = 0
        Else
            If KeyAscii = 13 Then
                Me.TextBox8.Focus()
            End If
            If KeyAscii = 42 Then
                MdBuscador.Buscar_Tabla("MOVIASIENTO MA INNER JOIN SUCURSAL S  ON MA.CODSUCURSAL = S.CODSUCURSAL INNER JOIN MODULOS M ON MA.CODMODULO = M.CODMODULO ", "CONVERT(VARCHAR(25),NUMMOVIMIENTO) + ' - ' + (SELECT MAX(COMENTARIO) FROM MOVIASIENTODET WHERE CODASIENTO = MA.CODASIENTO)", "CODASIENTO", "CONVERT(VARCHAR(10), MA.FECHAASIENTO, 103)", "Buscar Propuesta", "MA.CODASIENTOCONTA IS NULL AND MA.CODEMPRESA = ", "", "", "S.DESSUCURSAL", "Sucursal", "M.DESMODULO", "Movimiento", "", "", "", "", "")
                If MdBuscador.Campo_clave_tablas = 0 Then
                    Me.TextBox5.Tag = 0
                    Me.TextBox5.Text = ""
                Else
                    Me.TextBox5.Tag = MdBuscador.Campo_clave_tablas
                    Me.TextBox5.Text = funcion.Descripcion_Tabla("NUMMOVIMIENTO", "MOVIASIENTO", "CODASIENTO", MdBuscador.Campo_clave_tablas, EmpCodigo)
                End If
                ' Here Handled is set directly instead of zeroing KeyAscii; either way, the
                ' asterisk is not inserted.
                e.Handled = True
            End If
        End If
        If KeyAscii = 0 Then
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Same lookup as TextBox5_KeyPress but for the upper movement number; Enter moves to
    ''' cmdTraspasar.
    ''' </summary>
    Private Sub TextBox8_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox8.KeyPress
        Dim KeyAscii As Short = CShort(Asc(e.KeyChar))
        If InStr(StringCadena, Chr(KeyAscii)) = 0 Then
            KeyAscii = 0
        Else
            If KeyAscii = 13 Then
                Me.cmdTraspasar.Focus()
            End If
            If KeyAscii = 42 Then
                MdBuscador.Buscar_Tabla("MOVIASIENTO MA INNER JOIN SUCURSAL S  ON MA.CODSUCURSAL = S.CODSUCURSAL INNER JOIN MODULOS M ON MA.CODMODULO = M.CODMODULO ", "CONVERT(VARCHAR(25),NUMMOVIMIENTO) + ' - ' + (SELECT MAX(COMENTARIO) FROM MOVIASIENTODET WHERE CODASIENTO = MA.CODASIENTO)", "CODASIENTO", "CONVERT(VARCHAR(10), MA.FECHAASIENTO, 103)", "Buscar Propuesta", "MA.CODASIENTOCONTA IS NULL AND MA.CODEMPRESA = ", "", "", "S.DESSUCURSAL", "Sucursal", "M.DESMODULO", "Movimiento", "", "", "", "", "")
                If MdBuscador.Campo_clave_tablas = 0 Then
                    Me.TextBox8.Tag = 0
                    Me.TextBox8.Text = ""
                Else
                    Me.TextBox8.Tag = MdBuscador.Campo_clave_tablas
                    Me.TextBox8.Text = funcion.Descripcion_Tabla("NUMMOVIMIENTO", "MOVIASIENTO", "CODASIENTO", MdBuscador.Campo_clave_tablas, EmpCodigo)
                End If
                e.Handled = True
            End If
        End If
        If KeyAscii = 0 Then
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' The system lookup fills Text and Label8 from the number and description MdBuscador already
    ''' returned, so no second table read is needed. The module combo is refreshed later, in
    ''' TextBox1_Validated.
    ''' </summary>
    Private Sub TextBox1_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox1.KeyPress
        Dim KeyAscii As Short = CShort(Asc(e.KeyChar))
        If InStr(StringCadena, Chr(KeyAscii)) = 0 Then
            KeyAscii = 0
        Else
            If KeyAscii = 13 Then
                Me.FlatComboBox1.Focus()
            End If
            If KeyAscii = 42 Then
                MdBuscador.Buscar_Tabla("SISTEMAS", "DESSISTEMAS", "CODSISTEMAS", "NUMSISTEMAS", "Buscar Sistemas", "", "", "", "", "", "", "", "", "", "", "", "")
                If MdBuscador.Campo_clave_tablas = 0 Then
                    Me.TextBox1.Tag = 0
                    Me.TextBox1.Text = ""
                    Me.Label8.Text = ""
                Else
                    Me.TextBox1.Tag = MdBuscador.Campo_clave_tablas
                    Me.TextBox1.Text = MdBuscador.Campo_numero_tablas
                    Me.Label8.Text = MdBuscador.Campo_descripcion_tablas
                End If
                KeyAscii = 0
            End If
        End If
        If KeyAscii = 0 Then
            e.Handled = True
        End If
    End Sub


    ''' <summary>
    ''' The arrow keys walk one fixed ring: TextBox2, TextBox3, Fecha1, Fecha2, TextBox1,
    ''' FlatComboBox1, TextBox5, TextBox8 and back to TextBox2. Up on TextBox2 wraps to TextBox8.
    ''' </summary>
    Private Sub TextBox2_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox2.KeyDown
        If e.KeyCode = Keys.Down Then
            Me.TextBox3.Focus()
        ElseIf e.KeyCode = Keys.Up Then
            Me.TextBox8.Focus()
        End If
    End Sub

    Private Sub TextBox3_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox3.KeyDown
        If e.KeyCode = Keys.Down Then
            Me.Fecha1.Focus()
        ElseIf e.KeyCode = Keys.Up Then
            Me.TextBox2.Focus()
        End If
    End Sub

    Private Sub Fecha1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Fecha1.KeyDown
        If e.KeyCode = Keys.Down Then
            Me.Fecha2.Focus()
        ElseIf e.KeyCode = Keys.Up Then
            Me.TextBox3.Focus()
        End If
    End Sub

    Private Sub Fecha2_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Fecha2.KeyDown
        If e.KeyCode = Keys.Down Then
            Me.TextBox1.Focus()
        ElseIf e.KeyCode = Keys.Up Then
            Me.Fecha1.Focus()
        End If
    End Sub

    Private Sub TextBox5_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox5.KeyDown
        If e.KeyCode = Keys.Down Then
            Me.TextBox8.Focus()
        ElseIf e.KeyCode = Keys.Up Then
            Me.FlatComboBox1.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Down on the last movement field wraps to the first branch field, which closes the ring.
    ''' </summary>
    Private Sub TextBox8_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox8.KeyDown
        If e.KeyCode = Keys.Down Then
            Me.TextBox2.Focus()
        ElseIf e.KeyCode = Keys.Up Then
            Me.TextBox5.Focus()
        End If
    End Sub

    Private Sub TextBox1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox1.KeyDown
        If e.KeyCode = Keys.Down Then
            Me.FlatComboBox1.Focus()
        ElseIf e.KeyCode = Keys.Up Then
            Me.Fecha2.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Unlike the Enter path, which only moves forward, the arrow keys also allow moving back to
    ''' the system field.
    ''' </summary>
    Private Sub FlatComboBox1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles FlatComboBox1.KeyDown
        If e.KeyCode = Keys.Down Then
            Me.TextBox5.Focus()
        ElseIf e.KeyCode = Keys.Up Then
            Me.TextBox1.Focus()
        End If
    End Sub

    ''' <summary>
    ''' The result of descripcion_rango goes to Mensaje, which ignores "0".
    ''' </summary>
    Private Sub TextBox2_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox2.Validated
        Call Mensaje(funcion.descripcion_rango(Me.TextBox2, Me.Label13, "NUMSUCURSAL", "SUCURSAL", "DESSUCURSAL", EmpCodigo))
    End Sub

    Private Sub TextBox3_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox3.Validated
        Call Mensaje(funcion.descripcion_rango(Me.TextBox3, Me.Label10, "NUMSUCURSAL", "SUCURSAL", "DESSUCURSAL", EmpCodigo))
    End Sub

    ''' <summary>
    ''' Resolves the typed system number to its CODSISTEMAS. Tag 0 means no match: the popup shows
    ''' "Sistema no definido" and Label8 is cleared. A blank box skips the lookup and keeps the old
    ''' Tag. The combo reloads in every case, unfiltered when the box is blank.
    ''' </summary>
    Private Sub TextBox1_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox1.Validated
        If Me.TextBox1.Text.Trim <> "" Then
            Me.TextBox1.Tag = sentFuncion.Validar_Tabla("CODSISTEMAS", "SISTEMAS", "NUMSISTEMAS", TextBox1.Text, EmpCodigo)
            If Me.TextBox1.Tag = 0 Then
                Call Mensaje("Sistema no definido")
                Me.Label8.Text = ""
            Else
                Me.Label8.Text = sentFuncion.Descripcion_Tabla("DESSISTEMAS", "SISTEMAS", "NUMSISTEMAS", TextBox1.Text, EmpCodigo)
            End If
        End If
        Call CargarComboBox1()
    End Sub

    ''' <summary>
    ''' A new Label that is never added to the form is passed in place of a visible label, so only
    ''' the popup message shows. The column argument puts the CODASIENTOCONTA IS NULL condition in
    ''' front of NUMMOVIMIENTO.
    ''' </summary>
    Private Sub TextBox5_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox5.Validated
        Dim Label1 As New Label
        Call Mensaje(funcion.descripcion_rango(Me.TextBox5, Label1, "CODASIENTOCONTA IS NULL AND NUMMOVIMIENTO", "MOVIASIENTO", "FECHAASIENTO", EmpCodigo))

    End Sub

    Private Sub TextBox8_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox8.Validated
        Dim Label1 As New Label
        Call Mensaje(funcion.descripcion_rango(Me.TextBox8, Label1, "CODASIENTOCONTA IS NULL AND NUMMOVIMIENTO", "MOVIASIENTO", "FECHAASIENTO", EmpCodigo))
    End Sub

    ''' <summary>
    ''' Runs only when Validaciones passes. The form is disabled with a wait cursor during the call,
    ''' and Finally restores both even if the call throws; the exception itself still propagates,
    ''' since there is no Catch. The call receives the raw date texts, the branch numbers and the
    ''' combo's SelectedValue (0 for the blank entry), and its returned text is shown as the result.
    ''' </summary>
    Private Sub cmdTraspasar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdTraspasar.Click
        If Validaciones() Then
            Call ArmarCondicion()
            ' Repaints before the form is disabled for what may be a long call.
            Me.Refresh()
            Me.Enabled = False
            Me.Cursor = Cursors.WaitCursor
            Try
                MsgBox(welriTix.TraspasoContabilidadCajaResumen(EmpCodigo, UsuCodigo, _
                Me.Fecha1.Text, Me.Fecha2.Text, _
                Me.TextBox2.Text, Me.TextBox3.Text, Me.FlatComboBox1.SelectedValue), MsgBoxStyle.Information, "Generación de Asientos")
            Finally
                Me.Enabled = True
                Me.Cursor = Cursors.Default
            End Try
        End If
    End Sub

    Private Sub cmdLimpiar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdLimpiar.Click
        Call Limpiar()
    End Sub

    ''' <summary>
    ''' Checks run in a fixed order and stop at the first failure, which shows a popup, focuses the
    ''' offending field and returns False. Empty fields skip their checks, so an all-empty form
    ''' passes as long as the fiscal period parameters load.
    ''' </summary>
    Private Function Validaciones() As Boolean
        ' Only checked when both ends are filled; an open-ended branch range is accepted.
        If Me.TextBox2.Text.Trim.Length <> 0 And Me.TextBox3.Text.Trim.Length <> 0 Then
            If Me.TextBox2.Text.Trim > Me.TextBox3.Text.Trim Then
                Call Mensaje("El Hasta no puede ser menor al desde. Favor Verifique....")
                Me.TextBox3.Focus()
                Return False
            End If
        End If
        ' Both dates must be filled for the order check; equal dates pass.
        If Me.Fecha1.FechaCadena <> "" And Me.Fecha2.FechaCadena <> "" Then
            If Me.Fecha2.FechaDate < Me.Fecha1.FechaDate Then
                Call Mensaje("La fecha hasta debe ser mayor a la fecha desde")
                Me.Fecha2.Focus()
                Return False
            End If
        End If
        ' The fiscal period bounds are read on every validation, after the order checks, and
        ' compared by date only. Each filled date must fall within INICIO..FIN inclusive: a date
        ' equal to either bound passes, while one day past FIN fails.
        Dim inicioperiodo As Date = welriTix.CargarParametrosContables(EmpCodigo, "INICIO")
        Dim finperiodo As Date = welriTix.CargarParametrosContables(EmpCodigo, "FIN")
        If Me.Fecha1.FechaCadena <> "" Then
            If Me.Fecha1.FechaDate < inicioperiodo.Date Then
                Call Mensaje("La fecha Desde debe ser mayor o igual a la fecha Inicio del Periodo Fiscal!")
                Me.Fecha1.Focus()
                Return False
            ElseIf Me.Fecha1.FechaDate > finperiodo.Date Then
                Call Mensaje("La fecha Desde debe ser menor o igual a la fecha de Fin del Periodo Fiscal!")
                Me.Fecha1.Focus()
                Return False
            End If
        End If
        If Me.Fecha2.FechaCadena <> "" Then
            If Me.Fecha2.FechaDate < inicioperiodo.Date Then
                Call Mensaje("La fecha Hasta debe ser mayor o igual a la fecha Inicio del Periodo Fiscal!")
                Me.Fecha2.Focus()
                Return False
            ElseIf Me.Fecha2.FechaDate > finperiodo.Date Then
                Call Mensaje("La fecha Hasta debe ser menor o igual a la fecha de Fin del Periodo Fiscal!")
                Me.Fecha2.Focus()
                Return False
            End If
        End If
        If Me.TextBox5.Text.Trim.Length <> 0 And Me.TextBox8.Text.Trim.Length <> 0 Then
            ' Val reads the leading number, so "12" against "9" compares as 12 > 9 and fails, and
            ' non-numeric text becomes 0.
            If Val(Me.TextBox5.Text.Trim) > Val(Me.TextBox8.Text.Trim) Then
                Call Mensaje("El Hasta no puede ser menor al desde. Favor Verifique....")
                Me.TextBox8.Focus()
                Return False
            End If
        End If
        Return True
    End Function
    ''' <summary>
    ''' Rebuilds condiciones from scratch. Each range gets a two-sided clause when both ends are
    ''' filled and a one-sided clause otherwise; for example, Desde "01" with an empty Hasta adds
    ''' AND S.NUMSUCURSAL &gt;= '01'. Single quotes in typed text are doubled so they stay inside
    ''' the SQL literal.
    ''' </summary>
    Private Sub ArmarCondicion()
        Me.condiciones = ""
        If Me.TextBox2.Text.Trim.Length <> 0 And Me.TextBox3.Text.Trim.Length <> 0 Then
            Me.condiciones = Me.condiciones + " AND S.NUMSUCURSAL >= '" + Me.TextBox2.Text.Trim.Replace("'", "''") + "'" + " AND S.NUMSUCURSAL <= '" + Me.TextBox3.Text.Trim.Replace("'", "''") + "' "
        End If
        If Me.TextBox2.Text.Trim.Length <> 0 And Me.TextBox3.Text.Trim.Length = 0 Then
            Me.condiciones = Me.condiciones + " AND S.NUMSUCURSAL >= '" + Me.TextBox2.Text.Trim.Replace("'", "''") + "' "
        End If
        If Me.TextBox2.Text.Trim.Length = 0 And Me.TextBox3.Text.Trim.Length <> 0 Then
            Me.condiciones = Me.condiciones + " AND S.NUMSUCURSAL <= '" + Me.TextBox3.Text.Trim.Replace("'", "''") + "' "
        End If
        If Me.Fecha1.FechaCadena <> "" And Me.Fecha2.FechaCadena <> "" Then
            ' Dates go in as FechaCadena text and the server casts them to DATE, so their format
            ' must be one SQL Server can parse.
            Me.condiciones = Me.condiciones + " AND MA.FECHAASIENTO BETWEEN CAST('" + Me.Fecha1.FechaCadena + "' AS DATE)" + " AND CAST('" + Me.Fecha2.FechaCadena + "' AS DATE) "
        End If
        If Me.Fecha1.FechaCadena <> "" And Me.Fecha2.FechaCadena = "" Then
            Me.condiciones = Me.condiciones + " AND MA.FECHAASIENTO >= CAST('" + Me.Fecha1.FechaCadena + "' AS DATE) "
        End If
        If Me.Fecha1.FechaCadena = "" And Me.Fecha2.FechaCadena <> "" Then
            Me.condiciones = Me.condiciones + " AND MA.FECHAASIENTO <= CAST('" + Me.Fecha2.FechaCadena + "' AS DATE) "
        End If
        If Me.TextBox5.Text.Trim.Length <> 0 And Me.TextBox8.Text.Trim.Length <> 0 Then
            ' Movement numbers are compared after CONVERT to NUMERIC(18), so "007" and "7" match
            ' the same movement.
            Me.condiciones = Me.condiciones + " AND MA.NUMMOVIMIENTO >= CONVERT(NUMERIC(18), '" + Me.TextBox5.Text.Trim.Replace("'", "''") + "')" + " AND MA.NUMMOVIMIENTO <= CONVERT(NUMERIC(18), '" + Me.TextBox8.Text.Trim.Replace("'", "''") + "') "
        End If
        If Me.TextBox5.Text.Trim.Length <> 0 And Me.TextBox8.Text.Trim.Length = 0 Then
            Me.condiciones = Me.condiciones + " AND MA.NUMMOVIMIENTO >= CONVERT(NUMERIC(18), '" + Me.TextBox5.Text.Trim.Replace("'", "''") + "') "
        End If
        If Me.TextBox5.Text.Trim.Length = 0 And Me.TextBox8.Text.Trim.Length <> 0 Then
            Me.condiciones = Me.condiciones + " AND MA.NUMMOVIMIENTO <= CONVERT(NUMERIC(18), '" + Me.TextBox8.Text.Trim.Replace("'", "''") + "') "
        End If
        If Me.TextBox3.Text.Trim.Length <> 0 Then
            Me.condiciones = Me.condiciones + " AND SI.NUMSISTEMAS = '" + Me.TextBox1.Text.Trim.Replace("'", "''") + "' "
        End If
        ' SelectedValue 0 is the blank row added by CargarComboBox1, meaning any module.
        If Me.FlatComboBox1.SelectedValue <> 0 Then
            Me.condiciones = Me.condiciones + " AND MO.CODMODULO = " & Me.FlatComboBox1.SelectedValue & ""
        End If
        ' Always appended: only movements without a CODASIENTOCONTA qualify, which matches the
        ' filter used by the movement lookups.
        Me.condiciones = Me.condiciones + " AND MA.CODASIENTOCONTA IS NULL"
        If Me.TipoAsiento = 1 Then
            Me.condiciones = Me.condiciones + " AND MA.TIPO = 0 "
        ElseIf Me.TipoAsiento = 2 Then
            Me.condiciones = Me.condiciones + " AND MA.TIPO = 1 "
        End If
    End Sub

    ''' <summary>
    ''' Loads the company's modules, filtered by the typed system number when there is one. It then
    ''' appends a blank row with CODMODULO 0 and selects it, so the default choice adds no module
    ''' filter.
    ''' </summary>
    Private Sub CargarComboBox1()
        Dim condiciones As String = ""
        If Me.TextBox1.Text.Trim <> "" Then
            condiciones = " AND S.NUMSISTEMAS = '" + Me.TextBox1.Text.Trim.Replace("'", "''") + "' "
        End If
        ds1 = Me.sentVerificaCuentasContables.Modulos(EmpCodigo, condiciones)
        ' row is one past the current count, so row - 1 is the index of the row added next; with 4
        ' modules, the blank row lands at index 4.
        Dim row As Integer = ds1.Tables("Table").Rows.Count + 1
        newRow1 = ds1.Tables("Table").NewRow()
        ds1.Tables("Table").Rows.Add(newRow1)
        ds1.Tables("Table").Rows(row - 1)("DESMODULO") = ""
        ds1.Tables("Table").Rows(row - 1)("CODMODULO") = 0
        ' Because the combo is bound to the DataSet, both members need the "Table." prefix to
        ' reach that table's columns.
        Me.FlatComboBox1.DataSource = ds1
        Me.FlatComboBox1.DisplayMember = "Table.DESMODULO"
        Me.FlatComboBox1.ValueMember = "Table.CODMODULO"
        ' The last item is the blank row just added.
        Me.FlatComboBox1.SelectedIndex = Me.FlatComboBox1.Items.Count - 1
    End Sub

    ''' <summary>
    ''' A right-click asks for the entry type. The InputBox text is converted to Integer, and text
    ''' that cannot be converted, including an empty reply or Cancel, falls back to 3. Numbers other
    ''' than 1 or 2 also give no type filter.
    ''' </summary>
    Private Sub cmdTraspasar_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles cmdTraspasar.MouseDown
        If e.Button = Windows.Forms.MouseButtons.Right Then
            Try
                TipoAsiento = (InputBox("Ingrese   1: Asientos de A;  2: Asientos de B;     3: Todos ", ""))
            Catch ex As Exception
                TipoAsiento = 3
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Selection changes need no immediate work; SelectedValue is read when processing.
    ''' </summary>
    Private Sub FlatComboBox1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FlatComboBox1.SelectedIndexChanged

    End Sub

    ''' <summary>
    ''' The system field is resolved in TextBox1_Validated, not on each keystroke.
    ''' </summary>
    Private Sub TextBox1_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextBox1.TextChanged

    End Sub

    Private Sub TextBox2_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextBox2.TextChanged

    End Sub

    Private Sub TextBox8_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextBox8.TextChanged

    End Sub
End Class
End Namespace
