' Windows form that collects a branch range, an optional cancellation-date range and a cost
' centre, then asks SentAsientosAso.CancelacionAnticipadaAso to generate the proposed entry. Load
' sets the captions, fills defaults through Limpiar and then applies the saved window state and
' gradient colours from ElriVo.xml, which _Closing writes back. The Process button runs
' Validaciones, then ArmarCondicion, then GenerarAsientos; the last two share the condicion and
' codMonedaPrincipal fields, so they must run in that order. Key handlers filter typed characters,
' open lookups on '*', and move focus through a fixed ring of fields.
Imports Funcion
Imports LaMarvin.Windows.Forms
Imports System.Drawing.Drawing2D
Imports System.IO
Imports SentEmpresa
Imports SentConfiguracion
Imports SentParametros
Imports System.Xml
Imports System.Data.SqlClient
Imports Reportes
Imports SentAsientosAso


Namespace IntegracionContable
Public Class CancelacionAnticipadaPrestamoAso
    ''' <summary>
    ''' Instance used by GenerarAsientos to run the cancellation entry generation.
    ''' </summary>
    Dim SentAsientosAso As New SentAsientosAso.SentAsientosAso
    ''' <summary>
    ''' SQL fragment rebuilt from scratch by each ArmarCondicion call and consumed by
    ''' GenerarAsientos.
    ''' </summary>
    Dim condicion As String
    ''' <summary>
    ''' Set in ArmarCondicion just before GenerarAsientos passes it on, so it is only current right
    ''' after a Process click.
    ''' </summary>
    Dim codMonedaPrincipal As Long

    Dim Color1 As String
    Dim Color2 As String

    ''' <summary>
    ''' Color1 and Color2 are what _Closing writes back to ElriVo.xml, and only this handler
    ''' changes them. Color.Name must round-trip through Color.FromName in Configuraciones.
    ''' </summary>
    Private Sub ColorChanged(ByVal sender As Object, ByVal e As EventArgs) Handles TopLeftColor.ColorChanged, BottomRightColor.ColorChanged
        ' The background gradient is drawn from both colour pickers, so a repaint is needed as
        ' soon as either one changes.
        Me.Refresh()
        Color1 = TopLeftColor.Color.Name.ToString()
        Color2 = BottomRightColor.Color.Name.ToString()
    End Sub
    Protected Overrides Sub OnPaintBackground(ByVal e As PaintEventArgs)
        Dim Brush As Brush
        Try
            ' Paints the whole client area with a diagonal gradient from the top-left picker's
            ' colour to the bottom-right one. Any drawing exception is swallowed by the empty
            ' Catch, and Finally always disposes the brush.
            Brush = New LinearGradientBrush(ClientRectangle, TopLeftColor.Color, BottomRightColor.Color, LinearGradientMode.ForwardDiagonal)
            e.Graphics.FillRectangle(Brush, ClientRectangle)
        Catch
        Finally
            If Not Brush Is Nothing Then Brush.Dispose()
        End Try
    End Sub
    Private Sub _Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        ' The gradient is sized to ClientRectangle, so the whole form is repainted at its new size
        ' rather than only the newly exposed strip.
        Me.Refresh()
    End Sub
    ''' <summary>
    ''' Reads ElriVo.xml from the folder of the executing assembly, under configuration/Usuario.
    ''' Three "add" keys apply to this form: its Name ("1" means maximized, anything else means
    ''' normal), Name + "Color1" and Name + "Color2". Every "add" node needs both a key and a value
    ''' attribute. A missing file makes Load throw.
    ''' </summary>
    Private Sub Configuraciones()
        Dim DIRECTORIOAPLICACION As Reflection.Assembly
        Dim ruta As String
        Dim RutaArmar As String
        Dim CuadroDialogo As FileInfo

        ' The file is looked up next to the executing assembly, not in the current working
        ' directory.
        DIRECTORIOAPLICACION = Reflection.Assembly.GetExecutingAssembly()
        ruta = DIRECTORIOAPLICACION.Location
        RutaArmar = ruta
        RutaArmar = Path.GetDirectoryName(ruta)
        CuadroDialogo = New FileInfo(RutaArmar & "\ElriVo.xml")

        Dim xmlDoc As New XmlDocument()
        xmlDoc.Load(CuadroDialogo.FullName)

        Dim oNodo As XmlNode
        ' Nodes are matched on the key only; a key that does not exist in the file is simply never
        ' applied, and the form keeps its designer defaults.
        For Each oNodo In xmlDoc.Item("configuration").Item("Usuario")
            If oNodo.Name = "add" Then
                If oNodo.Attributes.GetNamedItem("key").Value = Me.Name.ToString Then
                    If oNodo.Attributes.GetNamedItem("value").Value = "1" Then
                        Me.WindowState = FormWindowState.Maximized
                    Else
                        Me.WindowState = FormWindowState.Normal
                    End If
                End If
                If oNodo.Attributes.GetNamedItem("key").Value = Me.Name.ToString + "Color1" Then
                    Me.TopLeftColor.Color = Drawing.Color.FromName(oNodo.Attributes.GetNamedItem("value").Value.ToString)
                End If
                If oNodo.Attributes.GetNamedItem("key").Value = Me.Name.ToString + "Color2" Then
                    Me.BottomRightColor.Color = Drawing.Color.FromName(oNodo.Attributes.GetNamedItem("value").Value.ToString)
                End If
            End If
        Next
    End Sub
    Private Sub _Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' Mirrors Configuraciones: the file is reloaded, only existing "add" nodes whose key
        ' matches are updated, and no new nodes are created. A form whose keys are absent
        ' therefore saves nothing.
        Dim DIRECTORIOAPLICACION As Reflection.Assembly
        Dim ruta As String
        Dim RutaArmar As String
        Dim CuadroDialogo As FileInfo
        Dim xmlDoc As New XmlDocument()

        DIRECTORIOAPLICACION = Reflection.Assembly.GetExecutingAssembly()
        ruta = DIRECTORIOAPLICACION.Location
        RutaArmar = ruta
        RutaArmar = Path.GetDirectoryName(ruta)
        CuadroDialogo = New FileInfo(RutaArmar & "\ElriVo.xml")
        xmlDoc.Load(CuadroDialogo.FullName)

        Dim oNodo As XmlNode
        For Each oNodo In xmlDoc.Item("configuration").Item("Usuario")
            If oNodo.Name = "add" Then
                If oNodo.Attributes.GetNamedItem("key").Value = Me.Name.ToString Then
                    ' Writes "1" or "0", matching Configuraciones, which maximizes only on "1".
                    If Me.WindowState = FormWindowState.Maximized Then
                        oNodo.Attributes.GetNamedItem("value").Value = "1"
                    Else
                        oNodo.Attributes.GetNamedItem("value").Value = "0"
                    End If
                End If
                If oNodo.Attributes.GetNamedItem("key").Value = Me.Name.ToString + "Color1" Then
                    ' Writes the Color1 and Color2 fields rather than reading the pickers, so the
                    ' saved value is whatever ColorChanged last recorded.
                    oNodo.Attributes.GetNamedItem("value").Value = Color1
                End If
                If oNodo.Attributes.GetNamedItem("key").Value = Me.Name.ToString + "Color2" Then
                    oNodo.Attributes.GetNamedItem("value").Value = Color2
                End If
            End If
        Next
        ' The whole document is saved back to the same path, keeping the other forms' entries as
        ' they were read.
        xmlDoc.Save(CuadroDialogo.FullName)
    End Sub
    Private Sub Salir(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)
        ' Attached to the form's KeyPress in Texto; Escape (27) closes the form, which in turn
        ' runs _Closing.
        Dim KeyAscii As Short = CShort(Asc(e.KeyChar))
        If KeyAscii = 27 Then
            Me.Close()
        End If
    End Sub
    Private Sub Limpiar()
        TextBox1.Text = ""
        TextBox2.Text = ""
        TextBox5.Text = ""
        Label2.Text = ""
        Label4.Text = ""
        Label10.Text = ""
        Label12.Text = ""
        Label14.Text = ""

        ' Both branch fields default to the user's current branch SucCodigo, so the default range
        ' covers only that one branch.
        TextBox1.Tag = SucCodigo
        TextBox1.Text = funcion.Descripcion_Tabla("NUMSUCURSAL", "SUCURSAL", "CODSUCURSAL", SucCodigo, EmpCodigo)
        Label2.Text = funcion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", SucCodigo, EmpCodigo)
        TextBox2.Tag = SucCodigo
        TextBox2.Text = funcion.Descripcion_Tabla("NUMSUCURSAL", "SUCURSAL", "CODSUCURSAL", SucCodigo, EmpCodigo)
        Label4.Text = funcion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", SucCodigo, EmpCodigo)

        ' The table argument carries its own WHERE, so the default cost centre is taken from the
        ' priority-1 centres of the current company; its Tag holds the key and Text and Label14
        ' show its number and description.
        TextBox5.Tag = funcion.Maximo("CODCENTRO", "CENTROCOSTO WHERE PRIORIDAD = 1 AND CODEMPRESA = " & EmpCodigo & " ")
        TextBox5.Text = funcion.Descripcion_Tabla("NUMCENTRO", "CENTROCOSTO", "CODCENTRO", Val(TextBox5.Tag), EmpCodigo)
        Label14.Text = funcion.Descripcion_Tabla("DESCENTRO", "CENTROCOSTO", "CODCENTRO", Val(TextBox5.Tag), EmpCodigo)

        ' Defaults leave the start date empty and set the end date to today. ArmarCondicion then
        ' emits only the "FECGRA <= today 23:59:59" branch.
        Fecha1.ResetText()
        Fecha2.ResetText()
        Fecha2.Text = System.DateTime.Today.ToShortDateString

        ' The summary box is also hidden in Texto, so with this form's own code the flag sent by
        ' GenerarAsientos is 0.
        FlatCheckBox1.Checked = False

        TextBox1.Focus()
    End Sub
    Private Sub Texto()
        Label1.Text = "Desde Sucursal" & "*"
        Label3.Text = "Hasta Sucursal" & "*"
        Label9.Text = "Desde Fecha Cancelación"
        Label11.Text = "Hasta Fecha Cancelación"
        Label13.Text = "Centro de Costo" & "*"
        FlatCheckBox1.Text = "Resumen"
        FlatCheckBox1.Visible = False
        cmdProcesar.Text = "&Procesar"
        cmdLimpiar.Text = "Li&mpiar"

        Tool1.SetToolTip(cmdProcesar, "Genera la propuesta de Asiento")
        Tool1.SetToolTip(cmdLimpiar, "Limpia la pantalla")

        ' Registered here rather than with Handles, so Texto must run only once per form instance
        ' or Escape would be handled repeatedly.
        AddHandler Me.KeyPress, AddressOf Salir
    End Sub
    Private Sub CancelacionAnticipadaPrestamoAso_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Texto runs before Limpiar, and Configuraciones runs last so the saved window state and
        ' colours are applied after the defaults are set.
        AsignarEventos(Me)
        Texto()
        Limpiar()
        Configuraciones()
    End Sub
    Private Sub cmdProcesar_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdProcesar.Click
        ' Validaciones stops at the first failing check, and nothing is built or sent unless all
        ' checks pass.
        If Validaciones() = True Then
            ArmarCondicion()
            GenerarAsientos()
        End If
    End Sub
    Private Sub cmdLimpiar_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdLimpiar.Click
        Limpiar()
        TextBox1.Focus()
    End Sub
    Private Sub TextBox1_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox1.KeyPress
        Dim KeyAscii As Short = CShort(Asc(e.KeyChar))
        ' Any character not in StringCadena is suppressed. Enter and '*' are only acted on if
        ' StringCadena contains them.
        If InStr(StringCadena, Chr(KeyAscii)) = 0 Then
            KeyAscii = 0
        Else
            If KeyAscii = 13 Then
                TextBox2.Focus()
            End If

            If KeyAscii = 42 Then
                ' After the lookup, a nonzero Campo_clave_tablas is taken as a chosen row, and its
                ' key, number and description fill Tag, Text and the label. A zero leaves the
                ' field unchanged, and '*' itself is never typed into the box.
                Buscar_Tabla("SUCURSAL", "DESSUCURSAL", "CODSUCURSAL", "NUMSUCURSAL", _
                            "Buscar Sucursal", "", "", "", "", "", "", "", "", "", "", "", "")
                If Not Campo_clave_tablas = 0 Then
                    TextBox1.Tag = Campo_clave_tablas
                    TextBox1.Text = Campo_numero_tablas
                    Label2.Text = Campo_descripcion_tablas
                End If
                KeyAscii = 0
            End If
        End If
        If KeyAscii = 0 Then
            e.Handled = True
        End If
    End Sub
    Private Sub TextBox2_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox2.KeyPress
        Dim KeyAscii As Short = CShort(Asc(e.KeyChar))
        ' Same filter and lookup as TextBox1, but Enter moves on to the start date.
        If InStr(StringCadena, Chr(KeyAscii)) = 0 Then
            KeyAscii = 0
        Else
            If KeyAscii = 13 Then
                Fecha1.Focus()
            End If

            If KeyAscii = 42 Then
                Buscar_Tabla("SUCURSAL", "DESSUCURSAL", "CODSUCURSAL", "NUMSUCURSAL", _
                             "Buscar Sucursal", "", "", "", "", "", "", "", "", "", "", "", "")
                If Not Campo_clave_tablas = 0 Then
                    TextBox2.Tag = Campo_clave_tablas
                    TextBox2.Text = Campo_numero_tablas
                    Label4.Text = Campo_descripcion_tablas
                End If
                KeyAscii = 0
            End If

        End If
        If KeyAscii = 0 Then
            e.Handled = True
        End If
    End Sub
    Private Sub TextBox5_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox5.KeyPress
        Dim KeyAscii As Short = CShort(Asc(e.KeyChar))
        ' Enter here jumps to the Process button, ending the field order TextBox1, TextBox2,
        ' Fecha1, Fecha2, TextBox5.
        If InStr(StringCadena, Chr(KeyAscii)) = 0 Then
            KeyAscii = 0
        Else
            If KeyAscii = 13 Then
                cmdProcesar.Focus()
            End If

            If KeyAscii = 42 Then
                Buscar_Tabla("CENTROCOSTO", "DESCENTRO", "CODCENTRO", "NUMCENTRO", _
                                "Buscar Centro de Costo", "", "", "", "", "", "", "", "", "", "", "", "")
                If Not Campo_clave_tablas = 0 Then
                    TextBox5.Tag = Campo_clave_tablas
                    TextBox5.Text = Campo_numero_tablas
                    Label14.Text = Campo_descripcion_tablas
                End If
                KeyAscii = 0
            End If
        End If
        If KeyAscii = 0 Then
            e.Handled = True
        End If
    End Sub
    Private Sub Fecha1_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Fecha1.KeyPress
        Dim KeyAscii As Short = CShort(Asc(e.KeyChar))
        If InStr(StringCadena, Chr(KeyAscii)) = 0 Then
            KeyAscii = 0
        Else
            If KeyAscii = 13 Then
                Fecha2.Focus()
            End If

            If KeyAscii = 42 Then
                ' Unlike the text boxes, '*' is not cleared here, so it still reaches the date
                ' control after its message is shown.
                Mensaje(Fecha1.Mensaje)
            End If
        End If
        If KeyAscii = 0 Then
            e.Handled = True
        End If
    End Sub
    Private Sub Fecha2_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Fecha2.KeyPress
        Dim KeyAscii As Short = CShort(Asc(e.KeyChar))
        If InStr(StringCadena, Chr(KeyAscii)) = 0 Then
            KeyAscii = 0
        Else
            If KeyAscii = 13 Then
                TextBox5.Focus()
            End If

            If KeyAscii = 42 Then
                Mensaje(Fecha2.Mensaje)
            End If
        End If
        If KeyAscii = 0 Then
            e.Handled = True
        End If
    End Sub
    Private Sub TextBox1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox1.KeyDown
        ' Up and Down move around a closed ring (TextBox1, TextBox2, Fecha1, Fecha2, TextBox5 and
        ' back to TextBox1). Handled stops the key from also moving the caret.
        Select Case e.KeyCode
            Case Keys.Up
                TextBox5.Focus()
                e.Handled = True
            Case Keys.Down
                TextBox2.Focus()
                e.Handled = True
        End Select
    End Sub
    Private Sub TextBox2_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox2.KeyDown
        Select Case e.KeyCode
            Case Keys.Up
                TextBox1.Focus()
                e.Handled = True
            Case Keys.Down
                Fecha1.Focus()
                e.Handled = True
        End Select
    End Sub
    Private Sub TextBox5_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox5.KeyDown
        Select Case e.KeyCode
            Case Keys.Up
                Fecha2.Focus()
                e.Handled = True
            Case Keys.Down
                TextBox1.Focus()
                e.Handled = True
        End Select
    End Sub
    Private Sub Fecha1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Fecha1.KeyDown
        Select Case e.KeyCode
            Case Keys.Up
                TextBox2.Focus()
                e.Handled = True
            Case Keys.Down
                Fecha2.Focus()
                e.Handled = True
        End Select
    End Sub
    Private Sub Fecha2_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Fecha2.KeyDown
        Select Case e.KeyCode
            Case Keys.Up
                Fecha1.Focus()
                e.Handled = True
            Case Keys.Down
                TextBox5.Focus()
                e.Handled = True
        End Select
    End Sub
    Private Sub TextBox1_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox1.Validated
        ' The helper receives the Process button, the field, its description label and the
        ' SUCURSAL column names. Its returned text is passed to Mensaje.
        Mensaje(funcion.validacion_codigo_tabla_dependiente(cmdProcesar, TextBox1, Label2, "CODSUCURSAL", "SUCURSAL", "DESSUCURSAL", "NUMSUCURSAL", EmpCodigo))
    End Sub
    Private Sub TextBox2_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox2.Validated
        Mensaje(funcion.validacion_codigo_tabla_dependiente(cmdProcesar, TextBox2, Label4, "CODSUCURSAL", "SUCURSAL", "DESSUCURSAL", "NUMSUCURSAL", EmpCodigo))
    End Sub
    Private Sub TextBox5_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox5.Validated
        Mensaje(funcion.validacion_codigo_tabla_dependiente(cmdProcesar, TextBox5, Label14, "CODCENTRO", "CENTROCOSTO", "DESCENTRO", "NUMCENTRO", EmpCodigo))
    End Sub
    Private Sub Fecha1_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Fecha1.Validated
        Mensaje(Fecha1.Mensaje)
    End Sub
    Private Sub Fecha2_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Fecha2.Validated
        Mensaje(Fecha2.Mensaje)
        ' An emptied end date is refilled with today, so leaving Fecha2 blank never removes the
        ' upper date bound.
        If Fecha2.FechaCadena = "" Then
            Fecha2.Text = Today()
        End If
    End Sub
    Private Function Validaciones() As Boolean
        ' The comparison is on the text, which matches the text comparisons on S.NUMSUCURSAL that
        ' ArmarCondicion builds. The check is skipped when either bound is empty.
        If TextBox1.Text.Length <> 0 And TextBox2.Text.Length <> 0 Then
            If TextBox2.Text < TextBox1.Text Then
                Mensaje("El hasta no puede ser menor al desde. Favor Verifique....")
                TextBox2.Focus()
                Return False
            End If
        End If

        If Not Fecha1.FechaCadena = "" And Not Fecha2.FechaCadena = "" Then
            ' Compares the parsed dates only when both are filled, so a one-sided date range is
            ' always accepted.
            If Fecha2.FechaDate < Fecha1.FechaDate Then
                Mensaje("La fecha hasta debe ser mayor a la fecha desde")
                Fecha2.Focus()
                Return False
            End If
        End If

        ' Only the displayed text is checked. The key actually sent to GenerarAsientos is
        ' TextBox5.Tag.
        If TextBox5.Text.Trim = "" Then
            Mensaje("Ingrese un Centro de Costo")
            TextBox5.Focus()
            Return False
        Else
            Return True
        End If
    End Function
    Private Sub ArmarCondicion()
        ' Every fragment starts with AND, so the result only makes sense appended after an
        ' existing WHERE condition. An empty string means no branch or date filter.
        condicion = ""
        If TextBox1.Text.Length <> 0 And TextBox2.Text.Length <> 0 Then
            ' Example: branches "001" and "005" give "AND S.NUMSUCURSAL >= '001' AND S.NUMSUCURSAL
            ' <= '005' ". Single quotes are doubled so a quote in the text stays inside the
            ' literal.
            condicion &= "AND S.NUMSUCURSAL >= '" & TextBox1.Text.Replace("'", "''") & "' AND S.NUMSUCURSAL <= '" & TextBox2.Text.Replace("'", "''") & "' "
        End If
        If TextBox1.Text.Length <> 0 And TextBox2.Text.Length = 0 Then
            condicion &= "AND S.NUMSUCURSAL >= '" & TextBox1.Text.Replace("'", "''") & "'"
        End If
        If TextBox1.Text.Length = 0 And TextBox2.Text.Length <> 0 Then
            condicion &= "AND S.NUMSUCURSAL <= '" & TextBox2.Text.Replace("'", "''") & "' "
        End If
        If Not Fecha1.FechaCadena = "" And Not Fecha2.FechaCadena = "" Then
            ' The end bound is pushed to 23:59:59 so records stamped during the last selected day
            ' are included. FechaCadena is inserted as-is, so its format must be one that CAST AS
            ' DATETIME accepts.
            condicion &= " AND C.FECGRA >= CAST('" & Fecha1.FechaCadena & " 00:00:00 ' AS DATETIME) AND C.FECGRA <= CAST('" & Fecha2.FechaCadena & " 23:59:59 ' AS DATETIME) "
        End If
        If Not Fecha1.FechaCadena = "" And Fecha2.FechaCadena = "" Then
            ' The one-sided branch fragment above has no trailing space, but each date fragment
            ' begins with a space, so the two never run together.
            condicion &= " AND C.FECGRA >= CAST('" & Fecha1.FechaCadena & " 00:00:00 ' AS DATETIME) "
        End If
        If Fecha1.FechaCadena = "" And Not Fecha2.FechaCadena = "" Then
            condicion &= " AND C.FECGRA <= CAST('" & Fecha2.FechaCadena & " 23:59:59 ' AS DATETIME) "
        End If

        ' Read on every Process click, so a change in the company's configuration is picked up
        ' without reopening the form.
        codMonedaPrincipal = funcion.Validar_Tabla("MONEDA1", "CONFIGURACION", "CODEMPRESA", EmpCodigo, EmpCodigo)
    End Sub
    Private Sub GenerarAsientos()
        Dim mensajeRetorno As String = ""
        Dim ResumenSel As Byte
        ' Converts the summary checkbox into the byte flag 1 or 0 that CancelacionAnticipadaAso
        ' receives.
        If (FlatCheckBox1.Checked = True) Then
            ResumenSel = 1
        Else
            ResumenSel = 0
        End If
        ' Uses the condicion and codMonedaPrincipal just set by ArmarCondicion, plus the cost
        ' centre key from TextBox5.Tag and the session's branch, user and company.
        mensajeRetorno = SentAsientosAso.CancelacionAnticipadaAso(condicion, codMonedaPrincipal, TextBox5.Tag, ResumenSel, CANDECIMALESIMPORTE,
                                                                  SucCodigo, UsuCodigo, EmpCodigo)
        ' A non-empty return is treated as success: the form is reset to its defaults first and
        ' the returned text is shown afterwards. An empty return shows the fixed "not generated"
        ' message and keeps the user's filters.
        If mensajeRetorno <> "" Then
            Limpiar()
            Mensaje(mensajeRetorno)
        Else
            Mensaje("Registros no fueron generados")
        End If
    End Sub
End Class
End Namespace
