' A Windows Forms screen that collects a branch range, an optional collection-date range and a
' cost centre. It turns them into an SQL filter fragment and passes that to
' SentAsientosPer.CobroPrestamoPerPorCancelacion to generate accounting entries. On load it wires
' events, sets captions, fills defaults and then applies window state and gradient colours read
' from ElriVo.xml; on closing it writes the same keys back. The Procesar button runs Validaciones,
' then ArmarCondicion, which fills the shared fields condicion and codMonedaPrincipal, then
' GenerarAsientos, which reads them. Key handlers filter typed characters, move focus on Enter and
' the arrow keys, and open a lookup on "*".
Imports System.Xml
Imports System.IO
Imports System.ComponentModel
Imports System.Reflection

Namespace IntegracionContable
Public Class CobroPorCancelacion
    ''' <summary>
    ''' Created together with the form and used only by GenerarAsientos.
    ''' </summary>
    Private SentAsientosPer As New SentAsientosPer.SentAsientosPer
    ''' <summary>
    ''' SQL fragment rebuilt by ArmarCondicion on every Procesar click; every clause it holds begins
    ''' with AND, and it stays empty when no branch or date is given.
    ''' </summary>
    Private condicion As String

    ''' <summary>
    ''' Main currency code for the company, read from CONFIGURACION.MONEDA1 in ArmarCondicion and
    ''' passed on by GenerarAsientos.
    ''' </summary>
    Private codMonedaPrincipal As Long

    ''' <summary>
    ''' Colour names recorded by ColorChanged; _Closing writes them into the Color1 and Color2
    ''' entries of ElriVo.xml.
    ''' </summary>
    Dim Color1 As String
    Dim Color2 As String

    Private Sub ColorChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TopLeftColor.ColorChanged, BottomRightColor.ColorChanged
        Refresh()

        Me.Color1 = TopLeftColor.Color.Name.ToString
        Me.Color2 = BottomRightColor.Color.Name.ToString
    End Sub

    ''' <summary>
    ''' Fills the whole client area with a diagonal gradient from TopLeftColor to BottomRightColor
    ''' instead of the default background. Any exception from building the brush, such as an empty
    ''' client rectangle while minimized, is swallowed, and the brush is disposed in Finally on both
    ''' paths.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal e As PaintEventArgs)
        Dim brush As Drawing.Brush = Nothing
        Try
            brush = New Drawing.Drawing2D.LinearGradientBrush(ClientRectangle, TopLeftColor.Color, BottomRightColor.Color, Drawing.Drawing2D.LinearGradientMode.ForwardDiagonal)
            e.Graphics.FillRectangle(brush, ClientRectangle)
        Catch
        Finally
            If brush IsNot Nothing Then brush.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' The gradient depends on ClientRectangle, so a new size needs a full repaint.
    ''' </summary>
    Private Sub _Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        Me.Refresh()
    End Sub

    ''' <summary>
    ''' Reads window state and colours from ElriVo.xml beside the executing assembly. The file, its
    ''' configuration/Usuario node and a key and value on every add entry must exist, or loading
    ''' fails. Any value other than "1" restores a normal window.
    ''' </summary>
    Private Sub Configuraciones()
        ' The file is looked up in the folder of the executing assembly, not in the current
        ' working directory.
        Dim assem As Assembly = Assembly.GetExecutingAssembly()
        Dim aPath As String = (assem.Location)
        Dim InstallFilePath As String = aPath
        InstallFilePath = Path.GetDirectoryName(aPath)
        Dim fi As FileInfo = New FileInfo(InstallFilePath & "\ElriVo.xml")
        Dim doc As New XmlDocument

        doc.Load(fi.FullName)

        ' Entries are matched by key: the form's Name selects the window state, and Name plus
        ' "Color1" or "Color2" selects a colour, e.g. "CobroPorCancelacionColor1" when the form is
        ' named CobroPorCancelacion. Child nodes that are not "add" elements, such as comments,
        ' are skipped.
        For Each nodeMnu As XmlNode In doc("configuration")("Usuario")
            If nodeMnu.Name = "add" Then
                If nodeMnu.Attributes.GetNamedItem("key").Value = Me.Name.ToString Then
                    If nodeMnu.Attributes.GetNamedItem("value").Value = "1" Then
                        Me.WindowState = FormWindowState.Maximized
                    Else
                        Me.WindowState = FormWindowState.Normal
                    End If
                End If
                If nodeMnu.Attributes.GetNamedItem("key").Value = Me.Name.ToString + "Color1" Then
                    Me.TopLeftColor.Color = Color.FromName(nodeMnu.Attributes.GetNamedItem("value").Value.ToString)

                End If

                If nodeMnu.Attributes.GetNamedItem("key").Value = Me.Name.ToString + "Color2" Then
                    Me.BottomRightColor.Color = Color.FromName(nodeMnu.Attributes.GetNamedItem("value").Value.ToString)

                End If

            End If
        Next
    End Sub

    ''' <summary>
    ''' Reloads the file rather than keeping the copy read at load time, so entries belonging to
    ''' other forms are written back unchanged. Only add entries that already exist are updated; a
    ''' missing key is not created.
    ''' </summary>
    Private Sub _Closing(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        Dim assem As Assembly = Assembly.GetExecutingAssembly()
        Dim aPath As String = (assem.Location)
        Dim InstallFilePath As String = aPath
        InstallFilePath = Path.GetDirectoryName(aPath)
        Dim fi As FileInfo = New FileInfo(InstallFilePath & "\ElriVo.xml")
        Dim doc As New XmlDocument

        doc.Load(fi.FullName)

        For Each nodeMnu As XmlNode In doc("configuration")("Usuario")
            If nodeMnu.Name = "add" Then
                If nodeMnu.Attributes.GetNamedItem("key").Value = Me.Name.ToString Then
                    ' Minimized and Normal both save "0", which Configuraciones restores as a
                    ' normal window.
                    If Me.WindowState = FormWindowState.Maximized Then
                        nodeMnu.Attributes.GetNamedItem("value").Value = "1"
                    Else
                        nodeMnu.Attributes.GetNamedItem("value").Value = "0"

                    End If
                End If

                If nodeMnu.Attributes.GetNamedItem("key").Value = Me.Name.ToString + "Color1" Then
                    nodeMnu.Attributes.GetNamedItem("value").Value = Color1

                End If

                If nodeMnu.Attributes.GetNamedItem("key").Value = Me.Name.ToString + "Color2" Then
                    nodeMnu.Attributes.GetNamedItem("value").Value = Color2

                End If
            End If
        Next

        ' Overwrites the file at the same path; an exception from Load or Save here is not caught
        ' inside this handler.
        doc.Save(fi.FullName)

    End Sub
    ''' <summary>
    ''' Attached to the form's KeyPress by Texto; character 27 (Esc) closes the form.
    ''' </summary>
    Private Sub Salir(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)
        Dim KeyAscii As Short = CShort(Asc(e.KeyChar))
        If KeyAscii = 27 Then
            Me.Close()
        End If
    End Sub
    ''' <summary>
    ''' Resets the screen to its defaults. Both branch boxes get the current branch SucCodigo, so
    ''' the default range covers that one branch. The cost centre comes from funcion.Maximo over
    ''' priority-1 centres of the company, Fecha1 is left empty and Fecha2 gets today. Each Tag
    ''' holds the record key, each Text its number and the paired label its description.
    ''' </summary>
    Private Sub Limpiar()
        TextBox1.Text = ""
        TextBox2.Text = ""
        TextBox5.Text = ""
        Label2.Text = ""
        Label4.Text = ""
        Label10.Text = ""
        Label12.Text = ""
        Label14.Text = ""
        TextBox1.Tag = SucCodigo
        TextBox1.Text = funcion.Descripcion_Tabla("NUMSUCURSAL", "SUCURSAL", "CODSUCURSAL", SucCodigo, EmpCodigo)
        Label2.Text = funcion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", SucCodigo, EmpCodigo)
        TextBox2.Tag = SucCodigo
        TextBox2.Text = funcion.Descripcion_Tabla("NUMSUCURSAL", "SUCURSAL", "CODSUCURSAL", SucCodigo, EmpCodigo)
        Label4.Text = funcion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", SucCodigo, EmpCodigo)
        ' The WHERE filter travels inside the table argument, so funcion.Maximo receives
        ' "CENTROCOSTO WHERE PRIORIDAD = 1 AND CODEMPRESA = n" as its table text.
        TextBox5.Tag = funcion.Maximo("CODCENTRO", "CENTROCOSTO WHERE PRIORIDAD = 1 AND CODEMPRESA = " & EmpCodigo & " ")
        TextBox5.Text = funcion.Descripcion_Tabla("NUMCENTRO", "CENTROCOSTO", "CODCENTRO", Val(TextBox5.Tag), EmpCodigo)
        Label14.Text = funcion.Descripcion_Tabla("DESCENTRO", "CENTROCOSTO", "CODCENTRO", Val(TextBox5.Tag), EmpCodigo)
        Fecha1.ResetText()
        Fecha2.ResetText()
        Fecha2.Text = Today.ToShortDateString
        TextBox1.Focus()
    End Sub
    ''' <summary>
    ''' Called only from Load; calling it again would register Salir a second time.
    ''' </summary>
    Private Sub Texto()
        Label1.Text = "Desde Sucursal*"
        Label3.Text = "Hasta Sucursal*"
        Label9.Text = "Desde Fecha Cobro"
        Label11.Text = "Hasta Fecha Cobro"
        Label13.Text = "Centro de Costo*"
        cmdProcesar.Text = "&Procesar"
        cmdLimpiar.Text = "Li&mpiar"
        Tool1.SetToolTip(cmdProcesar, "Genera la propuesta de Asiento")
        Tool1.SetToolTip(cmdLimpiar, "Limpia la pantalla")
        AddHandler KeyPress, AddressOf Salir
    End Sub
    ''' <summary>
    ''' Configuraciones runs last so the saved window state and colours apply after Limpiar has set
    ''' the field defaults.
    ''' </summary>
    Private Sub CobroPorCancelacion_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        AsignarEventos(Me)
        Texto()
        Limpiar()
        Configuraciones()
    End Sub
    ''' <summary>
    ''' ArmarCondicion must run before GenerarAsientos because it refreshes both condicion and
    ''' codMonedaPrincipal from the current inputs.
    ''' </summary>
    Private Sub cmdProcesar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdProcesar.Click
        If Validaciones() = True Then
            ArmarCondicion()
            GenerarAsientos()
        End If
    End Sub

    Private Sub cmdLimpiar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdLimpiar.Click
        Limpiar()
        TextBox1.Focus()
    End Sub
    ''' <summary>
    ''' Characters missing from StringCadena are discarded through e.Handled. Enter and "*" must
    ''' therefore be in StringCadena to reach the checks below. Enter moves to TextBox2. "*" opens
    ''' the branch lookup, copies key, number and description only when a row was chosen
    ''' (Campo_clave_tablas nonzero), and the asterisk itself is discarded.
    ''' </summary>
    Private Sub TextBox1_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox1.KeyPress
        Dim KeyAscii As Short = CShort(Asc(e.KeyChar))
        If InStr(StringCadena, Chr(KeyAscii)) = 0 Then
            KeyAscii = 0
        Else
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
        End If
        If KeyAscii = 0 Then
            e.Handled = True
        End If
    End Sub
    ''' <summary>
    ''' Same filtering and lookup as TextBox1; Enter moves on to Fecha1.
    ''' </summary>
    Private Sub TextBox2_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox2.KeyPress
        Dim KeyAscii As Short = CShort(Asc(e.KeyChar))
        If InStr(StringCadena, Chr(KeyAscii)) = 0 Then
            KeyAscii = 0
        Else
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
        End If
        If KeyAscii = 0 Then
            e.Handled = True
        End If
    End Sub
    ''' <summary>
    ''' Same pattern against CENTROCOSTO; Enter moves to cmdProcesar, ending the Enter chain
    ''' TextBox1, TextBox2, Fecha1, Fecha2, TextBox5.
    ''' </summary>
    Private Sub TextBox5_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox5.KeyPress
        Dim KeyAscii As Short = CShort(Asc(e.KeyChar))
        If InStr(StringCadena, Chr(KeyAscii)) = 0 Then
            KeyAscii = 0
        Else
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
        End If
        If KeyAscii = 0 Then
            e.Handled = True
        End If
    End Sub
    ''' <summary>
    ''' Here "*" only shows Fecha1.Mensaje. KeyAscii stays 42, so the asterisk is not marked handled
    ''' and still reaches the control.
    ''' </summary>
    Private Sub Fecha1_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Fecha1.KeyPress
        Dim KeyAscii As Short = CShort(Asc(e.KeyChar))
        If InStr(StringCadena, Chr(KeyAscii)) = 0 Then
            KeyAscii = 0
        Else
            If KeyAscii = 13 Then
                Fecha2.Focus()
            End If
            If KeyAscii = 42 Then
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
    ''' <summary>
    ''' The arrow keys move through a closed cycle TextBox1, TextBox2, Fecha1, Fecha2, TextBox5:
    ''' Down goes forward, Up goes back, and both wrap at the ends.
    ''' </summary>
    Private Sub TextBox1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox1.KeyDown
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
    ''' <summary>
    ''' Passes the Procesar button, the box, its description label and the SUCURSAL column names to
    ''' funcion.validacion_codigo_tabla_dependiente and shows the returned text through Mensaje.
    ''' </summary>
    Private Sub TextBox1_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox1.Validated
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
    ''' <summary>
    ''' An empty upper date is refilled with today, so the range always ends no later than today by
    ''' default; Fecha1 may stay empty, which means no lower bound.
    ''' </summary>
    Private Sub Fecha2_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Fecha2.Validated
        Mensaje(Fecha2.Mensaje)
        If Fecha2.FechaCadena = "" Then
            Fecha2.Text = Today
        End If
    End Sub
    ''' <summary>
    ''' The branch check compares the Text values as strings, the same way ArmarCondicion quotes
    ''' NUMSUCURSAL. For example, "9" to "10" is rejected because "10" sorts before "9". The branch
    ''' fields may be empty, but the cost centre is required.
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
            ' Equal dates pass; only an upper date strictly before the lower one is rejected.
            If CDate(Fecha2.FechaDate) < CDate(Fecha1.FechaDate) Then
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
    ''' Builds one clause per bound that was given. For example, branches "001" to "003" with no
    ''' dates give "AND S.NUMSUCURSAL &gt;= '001' AND S.NUMSUCURSAL &lt;= '003' ". Single quotes in
    ''' the input are doubled, so O'K becomes 'O''K'. The clauses refer to the aliases S and I.
    ''' </summary>
    Private Sub ArmarCondicion()
        condicion = ""
        '----------desde y hasta sucursal----------
        If TextBox1.Text.Length <> 0 And TextBox2.Text.Length <> 0 Then
            condicion = condicion & "AND S.NUMSUCURSAL >= '" & Replace(TextBox1.Text, "'", "''") & "' AND S.NUMSUCURSAL <= '" & Replace(TextBox2.Text, "'", "''") & "' "
        End If
        If TextBox1.Text.Length <> 0 And TextBox2.Text.Length = 0 Then
            condicion = condicion & "AND S.NUMSUCURSAL >= '" & Replace(TextBox1.Text, "'", "''") & "'"
        End If
        If TextBox1.Text.Length = 0 And TextBox2.Text.Length <> 0 Then
            condicion = condicion & "AND S.NUMSUCURSAL <= '" & Replace(TextBox2.Text, "'", "''") & "' "
        End If
        '------------Desde y hasta fecha de cobro del prestamo-----------------
        If Fecha1.FechaCadena <> "" And Fecha2.FechaCadena <> "" Then
            ' Covers whole days, from 00:00:00 of the first date to 23:59:59 of the last. The
            ' FechaCadena text is embedded unchanged, so its format must be one the database's
            ' CAST to DATETIME accepts.
            condicion = condicion & " AND I.FECHAINGRESO >= CAST('" & Fecha1.FechaCadena & " 00:00:00 ' AS DATETIME) AND I.FECHAINGRESO <= CAST('" & Fecha2.FechaCadena & " 23:59:59 ' AS DATETIME) "
        End If
        If Fecha1.FechaCadena <> "" And Fecha2.FechaCadena = "" Then
            condicion = condicion & " AND I.FECHAINGRESO >= CAST('" & Fecha1.FechaCadena & " 00:00:00 ' AS DATETIME) "
        End If
        If Fecha1.FechaCadena = "" And Fecha2.FechaCadena <> "" Then
            condicion = condicion & " AND I.FECHAINGRESO <= CAST('" & Fecha2.FechaCadena & " 23:59:59 ' AS DATETIME) "
        End If

        ' Read again on each run, so a changed company configuration takes effect without
        ' reopening the form.
        codMonedaPrincipal = funcion.Validar_Tabla("MONEDA1", "CONFIGURACION", "CODEMPRESA", EmpCodigo, EmpCodigo)
    End Sub

    ''' <summary>
    ''' Passes the filter, currency, cost-centre key from TextBox5.Tag, current branch, decimal
    ''' count, user and company. A nonzero result clears the form through Limpiar; zero keeps the
    ''' inputs so the user can adjust them.
    ''' </summary>
    Private Sub GenerarAsientos()
        Dim Resultado As Long = SentAsientosPer.CobroPrestamoPerPorCancelacion(condicion, codMonedaPrincipal, TextBox5.Tag, SucCodigo, CANDECIMALESIMPORTE, UsuCodigo, EmpCodigo)

        If Resultado <> 0 Then
            Limpiar()
            Mensaje("Registros generados")
        Else
            Mensaje("No existen registros para generar")
        End If

    End Sub
End Class
End Namespace
