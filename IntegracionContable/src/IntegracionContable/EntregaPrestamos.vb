' Gathers a branch range, a delivery-date range and a cost centre, turns them into a SQL filter
' and passes it to SentAsientosPer.EntregaPrestamoPer to generate accounting entries. On load the
' form wires events, sets captions, fills defaults and restores window state and gradient colours
' from ElriVo.xml next to the assembly; closing writes those settings back. Processing runs in a
' fixed order: Validaciones, then ArmarCondicion fills condicion and codMonedaPrincipal, then
' ControlCtaCte may clear continuarProceso, and only then GenerarAsientos runs. Key handlers
' filter typed characters, open lookups on '*' and move focus around the fields in a cycle.
Option Explicit On

Namespace IntegracionContable
Public Class EntregaPrestamos
    Dim SentAsientosPer As New SentAsientosPer.SentAsientosPer
    Dim SentAsientosAso As New SentAsientosAso.SentAsientosAso
    ''' <summary>
    ''' SQL fragment rebuilt by ArmarCondicion on each Procesar click; every clause starts with AND,
    ''' and the fragment is empty when no branch or date is given.
    ''' </summary>
    Dim condicion As String
    ''' <summary>
    ''' Main currency code for the company, read in ArmarCondicion and passed on by GenerarAsientos.
    ''' </summary>
    Dim codMonedaPrincipal As Long
    ''' <summary>
    ''' Reset to True at the start of each ControlCtaCte call; it becomes False only when the
    ''' confirmation dialog is cancelled.
    ''' </summary>
    Dim continuarProceso As Boolean
    ''' <summary>
    ''' Colour names are assigned only in ColorChanged; _Closing writes them into the XML settings.
    ''' </summary>
    Dim Color1 As String, Color2 As String
    ''' <summary>
    ''' Refresh repaints the gradient with the new colours, and Color.Name yields a name that
    ''' Color.FromName in Configuraciones can turn back into a colour.
    ''' </summary>
    Private Sub ColorChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TopLeftColor.ColorChanged, BottomRightColor.ColorChanged
        Me.Refresh()
        Color1 = TopLeftColor.Color.Name.ToString
        Color2 = BottomRightColor.Color.Name.ToString
    End Sub
    ''' <summary>
    ''' Fills the whole client area with a diagonal gradient between the two colour pickers. The
    ''' empty Catch swallows any drawing failure, for example the exception LinearGradientBrush
    ''' raises for a zero-size rectangle. Finally still disposes the brush.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)
        Dim b As System.Drawing.Brush = Nothing
        Try
            b = New System.Drawing.Drawing2D.LinearGradientBrush( _
            Me.ClientRectangle, TopLeftColor.Color, _
            BottomRightColor.Color, _
            System.Drawing.Drawing2D.LinearGradientMode.ForwardDiagonal)
            e.Graphics.FillRectangle(b, Me.ClientRectangle)
        Catch
        Finally
            If b IsNot Nothing Then b.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' The gradient is sized to the client rectangle, so the form must be repainted whenever its
    ''' size changes.
    ''' </summary>
    Private Sub _Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        Refresh()
    End Sub
    ''' <summary>
    ''' Reads the "add" entries under configuration/Usuario in ElriVo.xml. A key equal to the form
    ''' name restores the window state ("1" maximizes, anything else is normal), and keys ending in
    ''' Color1 or Color2 restore the colours. A missing file, section or attribute raises an
    ''' exception here.
    ''' </summary>
    Private Sub Configuraciones()
        Dim Raiz As String = System.Reflection.Assembly.GetExecutingAssembly.Location
        Dim DirectorioApp As String
        DirectorioApp = System.Reflection.Assembly.GetExecutingAssembly.Location
        ' Only the directory of the assembly path is used; the assignment above is overwritten.
        DirectorioApp = System.IO.Path.GetDirectoryName(Raiz)
        Dim fi As New System.IO.FileInfo(DirectorioApp & "\ElriVo.xml")
        Dim xd As New Xml.XmlDocument
        xd.Load(fi.FullName)
        Dim xN As Xml.XmlNode
        For Each xN In xd("configuration")("Usuario")
            If xN.Name = "add" Then
                If xN.Attributes.GetNamedItem("key").Value = Me.Name.ToString Then
                    If xN.Attributes.GetNamedItem("value").Value = "1" Then
                        Me.WindowState = FormWindowState.Maximized
                    Else
                        Me.WindowState = FormWindowState.Normal
                    End If
                End If
                If xN.Attributes.GetNamedItem("key").Value = Me.Name.ToString & "Color1" Then
                    Me.TopLeftColor.Color = Color.FromName(xN.Attributes.GetNamedItem("value").Value.ToString)
                End If
                If xN.Attributes.GetNamedItem("key").Value = Me.Name.ToString & "Color2" Then
                    Me.BottomRightColor.Color = Color.FromName(xN.Attributes.GetNamedItem("value").Value.ToString)
                End If
            End If
        Next xN
    End Sub
    ''' <summary>
    ''' Mirrors Configuraciones. It updates only entries that already exist: state "1" when
    ''' maximized, otherwise "0", plus the two colour names. No new keys are added, then the whole
    ''' document is saved.
    ''' </summary>
    Private Sub _Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        Dim Raiz As String = System.Reflection.Assembly.GetExecutingAssembly.Location
        Dim DirectorioApp As String
        DirectorioApp = System.Reflection.Assembly.GetExecutingAssembly.Location
        DirectorioApp = System.IO.Path.GetDirectoryName(Raiz)
        Dim fi As New System.IO.FileInfo(DirectorioApp & "\ElriVo.xml")
        Dim xd As New Xml.XmlDocument
        xd.Load(fi.FullName)
        Dim xN As Xml.XmlNode
        For Each xN In xd("configuration")("Usuario")
            If xN.Name = "add" Then
                If xN.Attributes.GetNamedItem("key").Value = Me.Name.ToString Then
                    If Me.WindowState = FormWindowState.Maximized Then
                        xN.Attributes.GetNamedItem("value").Value = "1"
                    Else
                        xN.Attributes.GetNamedItem("value").Value = "0"
                    End If
                End If
                If xN.Attributes.GetNamedItem("key").Value = Me.Name.ToString & "Color1" Then
                    xN.Attributes.GetNamedItem("value").Value = Color1
                End If
                If xN.Attributes.GetNamedItem("key").Value = Me.Name.ToString & "Color2" Then
                    xN.Attributes.GetNamedItem("value").Value = Color2
                End If
            End If
        Next xN
        xd.Save(fi.FullName)
    End Sub
    ''' <summary>
    ''' Attached to the form's KeyPress in Texto; ASCII 27 (Esc) closes the form.
    ''' </summary>
    Private Sub Salir(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)
        Dim KeyAscii As Short = CShort(Asc(e.KeyChar))
        If KeyAscii = 27 Then
            Me.Close()
        End If
    End Sub
    ''' <summary>
    ''' Clears the fields, then sets both branch ends to the current branch SucCodigo. Tag holds the
    ''' key and Text the visible number. The cost centre gets the code returned by funcion.Maximo
    ''' for priority-1 centres of the company. The start date is left empty and the end date becomes
    ''' today.
    ''' </summary>
    Private Sub Limpiar()
        '
        TextBox1.Text = ""
        TextBox2.Text = ""
        TextBox5.Text = ""

        Label2.Text = ""
        Label4.Text = ""
        Label10.Text = ""
        Label12.Text = ""
        Label14.Text = ""
        '
        TextBox1.Tag = SucCodigo
        TextBox1.Text = funcion.Descripcion_Tabla("NUMSUCURSAL", "SUCURSAL", "CODSUCURSAL", CStr(SucCodigo), EmpCodigo)
        Label2.Text = funcion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", CStr(SucCodigo), EmpCodigo)
        TextBox2.Tag = SucCodigo
        TextBox2.Text = funcion.Descripcion_Tabla("NUMSUCURSAL", "SUCURSAL", "CODSUCURSAL", CStr(SucCodigo), EmpCodigo)
        Label4.Text = funcion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", CStr(SucCodigo), EmpCodigo)
        '
        TextBox5.Tag = funcion.Maximo("CODCENTRO", "CENTROCOSTO WHERE PRIORIDAD = 1 AND CODEMPRESA = " & EmpCodigo & " ")
        ' Tag holds the key as text, so Val converts it before the description lookup.
        TextBox5.Text = funcion.Descripcion_Tabla("NUMCENTRO", "CENTROCOSTO", "CODCENTRO", Val(TextBox5.Tag), EmpCodigo)
        Label14.Text = funcion.Descripcion_Tabla("DESCENTRO", "CENTROCOSTO", "CODCENTRO", Val(TextBox5.Tag), EmpCodigo)

        ' 
        Fecha1.ResetText()
        Fecha2.ResetText()
        Fecha2.Text = Today.ToShortDateString
        TextBox1.Focus()
    End Sub
    Private Sub Texto()
        Label1.Text = "Desde Sucursal*"
        Label3.Text = "Hasta Sucursal*"
        Label9.Text = "Desde Fecha Entrega"
        Label11.Text = "Hasta Fecha Entrega"
        Label13.Text = "Centro de Costo*"
        '
        cmdProcesar.Text = "&Procesar"
        cmdLimpiar.Text = "Li&mpiar"
        '
        Tool1.SetToolTip(Me.cmdProcesar, "Genera la propuesta de Asiento")
        Tool1.SetToolTip(Me.cmdLimpiar, "Limpia la pantalla")
        '
        AddHandler Me.KeyPress, AddressOf Salir

    End Sub
    ''' <summary>
    ''' AsignarEventos runs first, Texto attaches the Esc handler, Limpiar loads defaults, and
    ''' Configuraciones runs last, so saved window state and colours are applied after the defaults.
    ''' </summary>
    Private Sub _Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Call AsignarEventos(Me)
        Call Texto()
        Call Limpiar()
        Call Configuraciones()
    End Sub
    Private Sub cmdProcesar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdProcesar.Click
        ' Each step depends on the one before: ArmarCondicion fills the fields GenerarAsientos
        ' reads, and ControlCtaCte decides through continuarProceso whether generation happens.
        If Validaciones() Then
            ArmarCondicion()
            ControlCtaCte()
            If continuarProceso Then
                GenerarAsientos()
            End If
        End If
    End Sub
    Private Sub cmdLimpiar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdLimpiar.Click
        Limpiar()
        TextBox1.Focus()
    End Sub
    ''' <summary>
    ''' Any character not found in StringCadena becomes 0 and is swallowed, so Enter and '*' act
    ''' only if StringCadena contains them. Enter (13) moves to the next field. '*' (42) opens the
    ''' branch lookup, and the choice is applied only when Campo_clave_tablas is non-zero; the
    ''' asterisk itself is never typed.
    ''' </summary>
    Private Sub TextBox1_KeyPress(ByVal sender As Object, ByVal e As KeyPressEventArgs) Handles TextBox1.KeyPress
        '
        Dim KeyAscii As Short = CShort(Asc(e.KeyChar))
        If InStr(StringCadena, Chr(KeyAscii)) = 0 Then KeyAscii = 0
        If KeyAscii = 13 Then
            TextBox2.Focus()
        End If
        If KeyAscii = 42 Then
            Buscar_Tabla("SUCURSAL", "DESSUCURSAL", "CODSUCURSAL", "NUMSUCURSAL", "Buscar Sucursal", "", "", "", "", "", "", "", "", "", "", "", "")
            If Campo_clave_tablas <> 0 Then
                TextBox1.Tag = Campo_clave_tablas
                TextBox1.Text = Campo_numero_tablas
                Label2.Text = Campo_descripcion_tablas
            End If
            KeyAscii = 0
        End If
        If KeyAscii = 0 Then e.Handled = True

    End Sub
    ''' <summary>
    ''' Same pattern as TextBox1_KeyPress for the upper branch bound, with Enter moving to the start
    ''' date.
    ''' </summary>
    Private Sub TextBox2_KeyPress(ByVal sender As Object, ByVal e As KeyPressEventArgs) Handles TextBox2.KeyPress
        '
        Dim KeyAscii As Short = CShort(Asc(e.KeyChar))
        If InStr(StringCadena, Chr(KeyAscii)) = 0 Then KeyAscii = 0
        If KeyAscii = 13 Then
            Fecha1.Focus()
        End If
        If KeyAscii = 42 Then
            Buscar_Tabla("SUCURSAL", "DESSUCURSAL", "CODSUCURSAL", "NUMSUCURSAL", "Buscar Sucursal", "", "", "", "", "", "", "", "", "", "", "", "")
            If Campo_clave_tablas <> 0 Then
                TextBox2.Tag = Campo_clave_tablas
                TextBox2.Text = Campo_numero_tablas
                Label4.Text = Campo_descripcion_tablas
            End If
            KeyAscii = 0
        End If
        If KeyAscii = 0 Then e.Handled = True

    End Sub
    ''' <summary>
    ''' Same pattern for the cost centre, using the CENTROCOSTO lookup; Enter moves to the Procesar
    ''' button.
    ''' </summary>
    Private Sub TextBox5_KeyPress(ByVal sender As Object, ByVal e As KeyPressEventArgs) Handles TextBox5.KeyPress
        '
        Dim KeyAscii As Short = CShort(Asc(e.KeyChar))
        If InStr(StringCadena, Chr(KeyAscii)) = 0 Then KeyAscii = 0
        If KeyAscii = 13 Then
            cmdProcesar.Focus()
        End If
        If KeyAscii = 42 Then
            Buscar_Tabla("CENTROCOSTO", "DESCENTRO", "CODCENTRO", "NUMCENTRO", "Buscar Centro de Costo", "", "", "", "", "", "", "", "", "", "", "", "")
            If Campo_clave_tablas <> 0 Then
                TextBox5.Tag = Campo_clave_tablas
                TextBox5.Text = Campo_numero_tablas
                Label14.Text = Campo_descripcion_tablas
            End If
            KeyAscii = 0
        End If
        If KeyAscii = 0 Then e.Handled = True

    End Sub
    ''' <summary>
    ''' For the date fields '*' opens no lookup; it shows the control's own Mensaje text and is not
    ''' swallowed.
    ''' </summary>
    Private Sub Fecha1_KeyPress(ByVal sender As Object, ByVal e As KeyPressEventArgs) Handles Fecha1.KeyPress
        '
        Dim KeyAscii As Short = CShort(Asc(e.KeyChar))
        If InStr(StringCadena, Chr(KeyAscii)) = 0 Then KeyAscii = 0
        If KeyAscii = 13 Then
            Fecha2.Focus()
        End If
        If KeyAscii = 42 Then
            Mensaje(Fecha1.Mensaje)
        End If
        If KeyAscii = 0 Then e.Handled = True

    End Sub
    Private Sub Fecha2_KeyPress(ByVal sender As Object, ByVal e As KeyPressEventArgs) Handles Fecha2.KeyPress
        '
        Dim KeyAscii As Short = CShort(Asc(e.KeyChar))
        If InStr(StringCadena, Chr(KeyAscii)) = 0 Then KeyAscii = 0
        If KeyAscii = 13 Then
            TextBox5.Focus()
        End If
        If KeyAscii = 42 Then
            Mensaje(Fecha2.Mensaje)
        End If
        If KeyAscii = 0 Then e.Handled = True

    End Sub
    ''' <summary>
    ''' Up and Down arrows walk a cycle TextBox1, TextBox2, Fecha1, Fecha2, TextBox5, wrapping at
    ''' both ends. The handlers below repeat this order for the other fields.
    ''' </summary>
    Private Sub TextBox1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox1.KeyDown
        Select Case e.KeyCode
            Case Keys.Up
                Me.TextBox5.Focus()
                e.Handled = True
            Case Keys.Down
                Me.TextBox2.Focus()
                e.Handled = True
        End Select
    End Sub
    Private Sub TextBox2_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox2.KeyDown
        Select Case e.KeyCode
            Case Keys.Up
                Me.TextBox1.Focus()
                e.Handled = True
            Case Keys.Down
                Me.Fecha1.Focus()
                e.Handled = True
        End Select
    End Sub
    Private Sub TextBox5_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox5.KeyDown
        Select Case e.KeyCode
            Case Keys.Up
                Me.Fecha2.Focus()
                e.Handled = True
            Case Keys.Down
                Me.TextBox1.Focus()
                e.Handled = True
        End Select
    End Sub
    Private Sub Fecha1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Fecha1.KeyDown
        Select Case e.KeyCode
            Case Keys.Up
                Me.TextBox2.Focus()
                e.Handled = True
            Case Keys.Down
                Me.Fecha2.Focus()
                e.Handled = True
        End Select
    End Sub
    Private Sub Fecha2_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Fecha2.KeyDown
        Select Case e.KeyCode
            Case Keys.Up
                Me.Fecha1.Focus()
                e.Handled = True
            Case Keys.Down
                Me.TextBox5.Focus()
                e.Handled = True
        End Select
    End Sub
    ''' <summary>
    ''' When focus leaves the field, the entered number is checked against SUCURSAL for the company,
    ''' and the returned text is shown through Mensaje.
    ''' </summary>
    Private Sub TextBox1_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox1.Validated
        Mensaje(funcion.validacion_codigo_tabla_dependiente(cmdProcesar, TextBox1, Label2, "CODSUCURSAL", "SUCURSAL", "DESSUCURSAL", "NUMSUCURSAL", CStr(EmpCodigo)))
    End Sub
    Private Sub TextBox2_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox2.Validated
        Mensaje(funcion.validacion_codigo_tabla_dependiente(cmdProcesar, TextBox2, Label4, "CODSUCURSAL", "SUCURSAL", "DESSUCURSAL", "NUMSUCURSAL", CStr(EmpCodigo)))
    End Sub
    Private Sub TextBox5_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox5.Validated
        Mensaje(funcion.validacion_codigo_tabla_dependiente(cmdProcesar, TextBox5, Label14, "CODCENTRO", "CENTROCOSTO", "DESCENTRO", "NUMCENTRO", CStr(EmpCodigo)))
    End Sub
    Private Sub Fecha1_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Fecha1.Validated
        Mensaje(Fecha1.Mensaje)
    End Sub
    Private Sub Fecha2_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Fecha2.Validated
        Mensaje(Fecha2.Mensaje)
        ' An empty end date is replaced with today, so the upper date bound is filled again after
        ' it is cleared.
        If Fecha2.FechaCadena = "" Then Fecha2.Text = CStr(Today)
    End Sub
    ''' <summary>
    ''' Comparisons are done on the text, matching the text comparison ArmarCondicion sends for
    ''' NUMSUCURSAL, so "10" sorts before "9". Equal bounds and equal dates pass. Only a blank cost
    ''' centre is rejected outright.
    ''' </summary>
    Private Function Validaciones() As Boolean
        If TextBox1.Text.Length <> 0 And TextBox2.Text.Length <> 0 Then
            If TextBox2.Text < TextBox1.Text Then
                Mensaje("El hasta no puede ser menor al desde. Favor Verifique....")
                TextBox2.Focus()
                Return False
            End If
        End If
        If Fecha1.FechaCadena <> "" And Fecha2.FechaCadena <> "" Then
            If Fecha2.FechaDate < Fecha1.FechaDate Then
                Mensaje("La fecha hasta debe ser mayor a la fecha desde")
                Fecha2.Focus()
                Return False
            End If
        End If
        If TextBox5.Text.Trim = "" Then
            Mensaje("Ingrese un Centro de Costo")
            TextBox5.Focus()
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' Asks SentAsientosPer for rows of accounts that are not configured for the company. When any
    ''' exist they are listed in a confirmation dialog. Cancel sets continuarProceso to False; any
    ''' other result lets processing go on. With no rows, no dialog is shown.
    ''' </summary>
    Private Sub ControlCtaCte()
        Dim dato As New DataTable
        Dim frmConfirma As New frmConfirmaIntegracion
        continuarProceso = True
        dato = SentAsientosPer.VerificaPrestamoConfiguracion(EmpCodigo)
        If dato.Rows.Count > 0 Then
            frmConfirma.Text = "Cuenta Contable"
            frmConfirma.lblAtencion.Text = "Estas cuentas contables no estan configuradas"
            frmConfirma.lblMensaje.Text = "Desea continuar?"
            frmConfirma.dgSaldo.CaptionText = "Cuenta Contable"
            frmConfirma.MakeStyleSaldo()
            frmConfirma.dgSaldo.DataSource = dato
            frmConfirma.ShowDialog()
            ' The grid is bound to dato, so the rows are cleared only after the modal dialog has
            ' closed.
            dato.Rows.Clear()
            If frmConfirma.DialogResult = Windows.Forms.DialogResult.Cancel Then
                continuarProceso = False
                frmConfirma.Dispose()
            Else
            End If
        Else
        End If
        frmConfirma.Dispose()
    End Sub
    ''' <summary>
    ''' Builds condicion from whichever bounds are filled. Example: TextBox1 "001" with TextBox2
    ''' empty gives "AND S.NUMSUCURSAL &gt;= '001'". Single quotes in the branch text are doubled.
    ''' The date bounds are widened to 00:00:00 and 23:59:59, so both end days are fully included.
    ''' </summary>
    Private Sub ArmarCondicion()
        condicion = ""
        If TextBox1.Text.Length <> 0 And TextBox2.Text.Length <> 0 Then
            condicion = condicion & "AND S.NUMSUCURSAL >= '" & TextBox1.Text.Replace("'", "''") & "' AND S.NUMSUCURSAL <= '" & TextBox2.Text.Replace("'", "''") & "' "
        End If
        If TextBox1.Text.Length <> 0 And TextBox2.Text.Length = 0 Then
            condicion = condicion & "AND S.NUMSUCURSAL >= '" & TextBox1.Text.Replace("'", "''") & "'"
        End If
        If TextBox1.Text.Length = 0 And TextBox2.Text.Length <> 0 Then
            condicion = condicion & "AND S.NUMSUCURSAL <= '" & TextBox2.Text.Replace("'", "''") & "' "
        End If
        If Fecha1.FechaCadena <> "" And Fecha2.FechaCadena <> "" Then
            condicion = condicion & " AND CE.FECHAEGRESO >= CAST('" & Fecha1.FechaCadena & " 00:00:00 ' AS DATETIME) AND CE.FECHAEGRESO <= CAST('" & Fecha2.FechaCadena & " 23:59:59 ' AS DATETIME) "
        End If
        If Fecha1.FechaCadena <> "" And Fecha2.FechaCadena = "" Then
            condicion = condicion & " AND CE.FECHAEGRESO >= CAST('" & Fecha1.FechaCadena & " 00:00:00 ' AS DATETIME) "
        End If
        If Fecha1.FechaCadena = "" And Fecha2.FechaCadena <> "" Then
            condicion = condicion & " AND CE.FECHAEGRESO <= CAST('" & Fecha2.FechaCadena & " 23:59:59 ' AS DATETIME) "
        End If
        'CODIGO DE MONEDA PRINCIPAL
        codMonedaPrincipal = funcion.Validar_Tabla("MONEDA1", "CONFIGURACION", "CODEMPRESA", CStr(EmpCodigo), CStr(EmpCodigo))
    End Sub
    ''' <summary>
    ''' A non-zero result from EntregaPrestamoPer counts as entries generated, and the form is then
    ''' reset. A zero result leaves the filters in place. The cost centre is passed as the key held
    ''' in TextBox5.Tag, not the visible number.
    ''' </summary>
    Private Sub GenerarAsientos()
        Dim result As Long
        result = SentAsientosPer.EntregaPrestamoPer(condicion, codMonedaPrincipal, CLng(TextBox5.Tag), SucCodigo, CANDECIMALESIMPORTE, UsuCodigo, EmpCodigo)
        If result <> 0 Then
            Limpiar()
            Mensaje("Registros Generados")
        Else
            Mensaje("No existen registros registros para generar")
        End If
    End Sub
End Class
End Namespace
