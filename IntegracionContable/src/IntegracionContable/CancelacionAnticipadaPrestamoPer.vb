Imports System.Data.SqlClient
Imports System.IO
Imports System.Xml
Imports System.ComponentModel
Imports System.Reflection
Namespace IntegracionContable
''' <summary>
''' A form that collects a range of branch numbers, an optional date range, a cost centre and a
''' summary flag, then turns them into a SQL filter fragment and passes it to SentAsientosPer to
''' generate accounting entries. The window state and the gradient colours are read from ElriVo.xml
''' next to the assembly on load and written back on close.
''' </summary>
Public Class CancelacionAnticipadaPrestamoPer
    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' Created once with the form and reused on every Procesar click. Its
    ''' CancelacionAnticipadaPrestamoPer method returns a non-empty text when entries were generated
    ''' and an empty string otherwise.
    ''' </summary>
    Dim SentAsientosPer As New SentAsientosPer.SentAsientosPer
    ''' <summary>
    ''' Filter fragment rebuilt by ArmarCondicion on every Procesar click. Each clause begins with
    ''' AND, so the fragment can be appended after an existing WHERE; an empty string means no extra
    ''' filter.
    ''' </summary>
    Dim condicion As String
    ''' <summary>
    ''' Set in ArmarCondicion from CONFIGURACION.MONEDA1 for the current company, just before
    ''' GenerarAsientos reads it.
    ''' </summary>
    Dim codMonedaPrincipal As Long
    ''' <summary>
    ''' Colour names are set only in ColorChanged. _Closing writes whatever is held here into the
    ''' Color1 and Color2 entries of the settings file.
    ''' </summary>
    Dim Color1 As String
    Dim Color2 As String

    ''' <summary>
    ''' Refresh repaints the whole gradient through OnPaintBackground. The colour names are then
    ''' kept so they can be saved on close.
    ''' </summary>
    Private Sub ColorChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TopLeftColor.ColorChanged, BottomRightColor.ColorChanged
        Me.Refresh()
        Color1 = Me.TopLeftColor.Color.Name.ToString
        Color2 = Me.BottomRightColor.Color.Name.ToString
    End Sub

    ''' <summary>
    ''' Replaces the default background with a diagonal gradient from TopLeftColor to
    ''' BottomRightColor. Any exception while painting is swallowed, so that pass simply leaves the
    ''' background unpainted, and Finally disposes the brush if one was created.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)
        Dim b As Brush
        Try
            b = New System.Drawing.Drawing2D.LinearGradientBrush(Me.ClientRectangle, Me.TopLeftColor.Color, Me.BottomRightColor.Color, System.Drawing.Drawing2D.LinearGradientMode.ForwardDiagonal)
            e.Graphics.FillRectangle(b, Me.ClientRectangle)
        Catch
        Finally
            If Not b Is Nothing Then b.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' The gradient is computed from ClientRectangle, so the whole form must be repainted on a
    ''' resize; repainting only the newly exposed area would leave a seam in the gradient.
    ''' </summary>
    Private Sub _Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        Me.Refresh()
    End Sub

    ''' <summary>
    ''' Scans the add elements under configuration/Usuario in ElriVo.xml. Each add element must have
    ''' key and value attributes, and the file and the Usuario node must exist, or this throws.
    ''' </summary>
    Private Sub Configuraciones()
        Dim assembly As Assembly = Assembly.GetExecutingAssembly
        Dim assemblyPath As String = assembly.Location
        Dim appPath As String = assemblyPath
        appPath = Path.GetDirectoryName(assemblyPath)
        Dim archivo As System.IO.FileInfo = New System.IO.FileInfo(appPath & "\ElriVo.xml")
        Dim documento As New XmlDocument
        documento.Load(archivo.FullName)
        Dim nodo As XmlNode
        For Each nodo In documento("configuration")("Usuario")
            If nodo.Name = "add" Then
                ' The key equal to the form Name holds the window state: "1" maximizes the window
                ' and any other value gives Normal.
                If nodo.Attributes.GetNamedItem("key").Value = Me.Name.ToString Then
                    If nodo.Attributes.GetNamedItem("value").Value = "1" Then
                        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
                    Else
                        Me.WindowState = System.Windows.Forms.FormWindowState.Normal
                    End If
                End If
                ' The colour keys are the form Name with a suffix. For a form named
                ' CancelacionAnticipadaPrestamoPer, the key is
                ' CancelacionAnticipadaPrestamoPerColor1, and its value is a colour name passed to
                ' Color.FromName.
                If nodo.Attributes.GetNamedItem("key").Value = Me.Name.ToString & "Color1" Then
                    Me.TopLeftColor.Color = Color.FromName(nodo.Attributes.GetNamedItem("value").Value.ToString)
                End If
                If nodo.Attributes.GetNamedItem("key").Value = Me.Name.ToString & "Color2" Then
                    Me.BottomRightColor.Color = Color.FromName(nodo.Attributes.GetNamedItem("value").Value.ToString)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Runs on every close, including a close by Escape through Salir. It updates only the entries
    ''' that already exist in the file, with no new add elements created, and then saves the file
    ''' over itself.
    ''' </summary>
    Private Sub _Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        Dim assembly As Assembly = Assembly.GetExecutingAssembly
        Dim assemblyPath As String = assembly.Location
        Dim appPath As String = assemblyPath
        appPath = Path.GetDirectoryName(assemblyPath)
        Dim archivo As System.IO.FileInfo = New System.IO.FileInfo(appPath & "\ElriVo.xml")
        Dim documento As New XmlDocument
        documento.Load(archivo.FullName)
        Dim nodo As XmlNode
        For Each nodo In documento("configuration")("Usuario")
            If nodo.Name = "add" Then
                If nodo.Attributes.GetNamedItem("key").Value = Me.Name.ToString Then
                    ' Any state other than Maximized, including Minimized, is stored as "0" and so
                    ' restores as Normal.
                    If Me.WindowState = FormWindowState.Maximized Then
                        nodo.Attributes.GetNamedItem("value").Value = "1"
                    Else
                        nodo.Attributes.GetNamedItem("value").Value = "0"
                    End If
                End If
                If nodo.Attributes.GetNamedItem("key").Value = Me.Name.ToString & "Color1" Then
                    nodo.Attributes.GetNamedItem("value").Value = Color1
                End If
                If nodo.Attributes.GetNamedItem("key").Value = Me.Name.ToString & "Color2" Then
                    nodo.Attributes.GetNamedItem("value").Value = Color2
                End If
            End If
        Next
        documento.Save(archivo.FullName)
    End Sub

    ''' <summary>
    ''' Attached to the form KeyPress event in Texto. Key code 27 is Escape.
    ''' </summary>
    Private Sub Salir(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)
        Dim KeyAscii As Short = CShort(Asc(e.KeyChar))
        If KeyAscii = 27 Then
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Restores the defaults. Both branch bounds are set to the current branch SucCodigo, the cost
    ''' centre is set, the start date is cleared, the end date is today, and Resumen is unchecked,
    ''' so a fresh form covers only the current branch up to today.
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

        ' Tag holds the internal key and Text holds the visible branch number. ArmarCondicion
        ' filters on the Text values (NUMSUCURSAL), while GenerarAsientos reads the cost centre
        ' from TextBox5.Tag.
        Me.TextBox1.Tag = SucCodigo
        Me.TextBox1.Text = funcion.Descripcion_Tabla("NUMSUCURSAL", "SUCURSAL", "CODSUCURSAL", SucCodigo, EmpCodigo)
        Me.Label2.Text = funcion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", SucCodigo, EmpCodigo)

        Me.TextBox2.Tag = SucCodigo
        Me.TextBox2.Text = funcion.Descripcion_Tabla("NUMSUCURSAL", "SUCURSAL", "CODSUCURSAL", SucCodigo, EmpCodigo)
        Me.Label4.Text = funcion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", SucCodigo, EmpCodigo)

        ' The table argument carries its own WHERE clause, so the default cost centre is the
        ' highest CODCENTRO among this company's centres with PRIORIDAD 1.
        Me.TextBox5.Tag = funcion.Maximo("CODCENTRO", "CENTROCOSTO WHERE PRIORIDAD = 1 AND CODEMPRESA = " & EmpCodigo & " ")
        Me.TextBox5.Text = funcion.Descripcion_Tabla("NUMCENTRO", "CENTROCOSTO", "CODCENTRO", Val(TextBox5.Tag), EmpCodigo)
        Me.Label14.Text = funcion.Descripcion_Tabla("DESCENTRO", "CENTROCOSTO", "CODCENTRO", Val(TextBox5.Tag), EmpCodigo)

        ' Both dates are cleared first and only Fecha2 is then filled, so by default the date
        ' range has an open start.
        Me.Fecha1.ResetText()
        Me.Fecha2.ResetText()

        Me.Fecha2.Text = Today.ToShortDateString
        FlatCheckBox1.Checked = False
        TextBox1.Focus()
    End Sub

    ''' <summary>
    ''' Called once from Load. Besides setting captions and tooltips, it attaches the Escape
    ''' handler.
    ''' </summary>
    Private Sub Texto()
        Label1.Text = "Desde Sucursal*"
        Label3.Text = "Hasta Sucursal*"
        Label9.Text = "Desde Fecha Cobro"
        Label11.Text = "Hasta Fecha Cobro"
        Label13.Text = "Centro de Costo*"
        FlatCheckBox1.Text = "Resumen"

        cmdProcesar.Text = "&Procesar"
        cmdLimpiar.Text = "Li&mpiar"

        Tool1.SetToolTip(cmdProcesar, "Genera la propuesta de Asiento")
        Tool1.SetToolTip(cmdLimpiar, "Limpia la pantalla")

        AddHandler Me.KeyPress, AddressOf Salir
    End Sub

    ''' <summary>
    ''' Order matters. Limpiar fills the default values after the captions are set, and
    ''' Configuraciones runs last so that the saved window state and colours apply on top of the
    ''' defaults.
    ''' </summary>
    Private Sub CancelacionAnticipadaPrestamoPer_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        AsignarEventos(Me)
        Texto()
        Limpiar()
        Configuraciones()
    End Sub

    ''' <summary>
    ''' ArmarCondicion must run before GenerarAsientos, because it sets both condicion and
    ''' codMonedaPrincipal, which GenerarAsientos passes on.
    ''' </summary>
    Private Sub cmdProcesar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdProcesar.Click
        If Validaciones() Then
            ArmarCondicion()
            GenerarAsientos()
        End If
    End Sub

    Private Sub cmdLimpiar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdLimpiar.Click
        Limpiar()
        TextBox1.Focus()
    End Sub

    ''' <summary>
    ''' Characters missing from StringCadena are swallowed. The Enter and '*' branches are reached
    ''' only if StringCadena contains those characters. Enter moves focus to the next field, and '*'
    ''' opens the branch lookup and is itself swallowed.
    ''' </summary>
    Private Sub TextBox1_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox1.KeyPress
        Dim KeyAscii As Short = CShort(Asc(e.KeyChar))
        If InStr(StringCadena, Chr(KeyAscii)) = 0 Then
            KeyAscii = 0
        Else
            If KeyAscii = 13 Then
                TextBox2.Focus()
            End If
            If KeyAscii = Asc("*") Then
                Buscar_Tabla("SUCURSAL", "DESSUCURSAL", "CODSUCURSAL", "NUMSUCURSAL", "Buscar Sucursal", "", "", "", "", "", "", "", "", "", "", "", "")
                ' A key of 0 in the shared Campo_clave_tablas means nothing was picked, so the
                ' box, its Tag and its label keep their previous values.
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

    ''' <summary>
    ''' Same filter and lookup as TextBox1, but Enter moves focus to Fecha1 and a pick fills
    ''' TextBox2 and Label4.
    ''' </summary>
    Private Sub TextBox2_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox2.KeyPress
        Dim KeyAscii As Short = CShort(Asc(e.KeyChar))
        If InStr(StringCadena, Chr(KeyAscii)) = 0 Then
            KeyAscii = 0
        Else
            If KeyAscii = 13 Then
                Fecha1.Focus()
            End If
            If KeyAscii = Asc("*") Then
                Buscar_Tabla("SUCURSAL", "DESSUCURSAL", "CODSUCURSAL", "NUMSUCURSAL", "Buscar Sucursal", "", "", "", "", "", "", "", "", "", "", "", "")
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

    ''' <summary>
    ''' Same pattern for the cost centre, using the CENTROCOSTO lookup. Enter jumps straight to
    ''' cmdProcesar.
    ''' </summary>
    Private Sub TextBox5_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox5.KeyPress
        Dim KeyAscii As Short = CShort(Asc(e.KeyChar))
        If InStr(StringCadena, Chr(KeyAscii)) = 0 Then
            KeyAscii = 0
        Else
            If KeyAscii = 13 Then
                cmdProcesar.Focus()
            End If
            If KeyAscii = Asc("*") Then
                Buscar_Tabla("CENTROCOSTO", "DESCENTRO", "CODCENTRO", "NUMCENTRO", "Buscar Centro de Costo", "", "", "", "", "", "", "", "", "", "", "", "")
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

    ''' <summary>
    ''' Unlike the text boxes, '*' here only shows Fecha1.Mensaje. KeyAscii is not zeroed, so the
    ''' '*' still reaches the date control.
    ''' </summary>
    Private Sub Fecha1_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Fecha1.KeyPress
        Dim KeyAscii As Short = CShort(Asc(e.KeyChar))
        If InStr(StringCadena, Chr(KeyAscii)) = 0 Then
            KeyAscii = 0
        Else
            If KeyAscii = 13 Then
                Fecha2.Focus()
            End If
            If KeyAscii = Asc("*") Then
                Mensaje(Fecha1.Mensaje)
            End If
        End If
        If KeyAscii = 0 Then
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Same as Fecha1, but Enter moves focus to TextBox5, the last field before Procesar.
    ''' </summary>
    Private Sub Fecha2_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Fecha2.KeyPress
        Dim KeyAscii As Short = CShort(Asc(e.KeyChar))
        If InStr(StringCadena, Chr(KeyAscii)) = 0 Then
            KeyAscii = 0
        Else
            If KeyAscii = 13 Then
                TextBox5.Focus()
            End If
            If KeyAscii = Asc("*") Then
                Mensaje(Fecha2.Mensaje)
            End If
        End If
        If KeyAscii = 0 Then
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' The arrow keys move focus in a ring of TextBox1, TextBox2, Fecha1, Fecha2 and TextBox5. Down
    ''' goes forward and Up goes back, and both wrap around, so Up here goes to TextBox5.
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
    ''' When focus leaves a box, the typed code is checked against its table for the current
    ''' company, with cmdProcesar and the description label passed in. Mensaje shows whatever text
    ''' the check returns.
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
    ''' After the message, a blank end date is refilled with today, so this field is never left
    ''' empty once it has been validated.
    ''' </summary>
    Private Sub Fecha2_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Fecha2.Validated
        Mensaje(Fecha2.Mensaje)
        If Fecha2.FechaCadena = "" Then
            Fecha2.Text = Today
        End If
    End Sub

    ''' <summary>
    ''' The branch and date fields are optional, and the order between each pair of bounds is
    ''' checked only when both are filled. Only the cost centre is required. Branch numbers are
    ''' compared as strings and dates are compared as dates.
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
    ''' Each group of three Ifs covers exclusive cases (both bounds, only the start, only the end),
    ''' so at most one branch clause and one date clause are added. Both bounds are inclusive.
    ''' </summary>
    Private Sub ArmarCondicion()
        condicion = ""
        If TextBox1.Text.Length <> 0 And TextBox2.Text.Length <> 0 Then
            ' Single quotes are doubled so the typed text stays inside the SQL literal. For
            ' example, 001 and 005 produce AND S.NUMSUCURSAL >= '001' AND S.NUMSUCURSAL <= '005'.
            condicion += "AND S.NUMSUCURSAL >= '" & TextBox1.Text.Replace("'", "''") & "' " +
                         "AND S.NUMSUCURSAL <= '" & TextBox2.Text.Replace("'", "''") & "' "
        End If
        If TextBox1.Text.Length <> 0 And TextBox2.Text.Length = 0 Then
            condicion += "AND S.NUMSUCURSAL >= '" & TextBox1.Text.Replace("'", "''") & "'"
        End If
        If TextBox1.Text.Length = 0 And TextBox2.Text.Length <> 0 Then
            condicion += "AND S.NUMSUCURSAL <= '" & TextBox2.Text.Replace("'", "''") & "' "
        End If
        If Fecha1.FechaCadena <> "" And Fecha2.FechaCadena <> "" Then
            ' The start date is widened to 00:00:00 and the end date to 23:59:59, so a
            ' cancellation at any time on the last day still falls inside the range.
            condicion += " AND C.FECHACANCELACION >= CAST('" & Fecha1.FechaCadena & " 00:00:00 ' AS DATETIME) " +
                            "AND C.FECHACANCELACION <= CAST('" & Fecha2.FechaCadena & " 23:59:59 ' AS DATETIME) "
        End If
        If Fecha1.FechaCadena <> "" And Fecha2.FechaCadena = "" Then
            condicion += " AND C.FECHACANCELACION >= CAST('" & Fecha1.FechaCadena & " 00:00:00 ' AS DATETIME) "
        End If
        If Fecha1.FechaCadena = "" And Fecha2.FechaCadena <> "" Then
            condicion += " AND C.FECHACANCELACION <= CAST('" & Fecha2.FechaCadena & " 23:59:59 ' AS DATETIME) "
        End If
        ' Read on every build, so a change to the company configuration takes effect on the next
        ' Procesar click.
        codMonedaPrincipal = funcion.Validar_Tabla("MONEDA1", "CONFIGURACION", "CODEMPRESA", EmpCodigo, EmpCodigo)
    End Sub

    ''' <summary>
    ''' Maps the Resumen checkbox to the byte 1 or 0 and hands the filter, currency, cost centre
    ''' key, summary flag, current branch, decimal places, user and company to SentAsientosPer.
    ''' </summary>
    Private Sub GenerarAsientos()
        Dim numDoc As String = ""
        Dim Resumenes As Byte
        If FlatCheckBox1.Checked = True Then
            Resumenes = 1
        Else
            Resumenes = 0
        End If
        numDoc = SentAsientosPer.CancelacionAnticipadaPrestamoPer(condicion, codMonedaPrincipal, CLng(TextBox5.Tag), Resumenes, SucCodigo, CANDECIMALESIMPORTE, UsuCodigo, EmpCodigo)
        ' A non-empty result resets the form with Limpiar before showing the returned text. An
        ' empty result leaves the inputs as they were so they can be adjusted.
        If numDoc <> "" Then
            Limpiar()
            Mensaje(numDoc)
        Else
            Mensaje("Registros no fueron generados")
        End If
    End Sub

End Class
End Namespace
