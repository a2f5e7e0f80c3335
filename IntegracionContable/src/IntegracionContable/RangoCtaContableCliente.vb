' Windows form that collects optional lower and upper bounds for client, department, city, zone
' and entry date, plus an account filter and a sort choice, then opens a report of the matching
' clients. On load it sets captions, clears the fields, wires shared events and restores window
' state and gradient colours from ElriVo.xml; the closing handler writes them back. Each code box
' filters keystrokes against StringCadena, moves focus on Enter or arrow keys, opens a lookup on
' asterisk and refreshes its description once validated. Pressing Mostrar runs Validaciones, then
' ArmarCondicion and ArmarOrden fill the condicion and orden fields, and infRangoCliente passes
' them with the captions to the report source, so these steps must run in that order.
Option Strict Off
Option Explicit On
Imports System.IO
Imports System.Xml
Imports System.IO.Path
Imports System.Reflection.Assembly
Namespace IntegracionContable
Public Class RangoCtaContableCliente
    ''' <summary>
    ''' tipo carries the sort mode chosen by the radio buttons: ArmarOrden sets 0 when RadioButton1
    ''' is checked and 1 otherwise, and infRangoCliente passes it to the report data.
    ''' </summary>
    Dim i, tipo As Int32
    ''' <summary>
    ''' condicion and orden hold SQL fragments rebuilt on each Mostrar click by ArmarCondicion and
    ''' ArmarOrden; infRangoCliente reads whatever they last held.
    ''' </summary>
    Dim condicion, orden As String
    ''' <summary>
    ''' Colour names written to ElriVo.xml by the closing handler; they are assigned only in
    ''' ColorChanged.
    ''' </summary>
    Dim Color1, Color2 As String


    ''' <summary>
    ''' Shared by both colour controls: it repaints with the new gradient and records both colour
    ''' names, so a change to either one refreshes both stored values.
    ''' </summary>
    Private Sub ColorChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TopLeftColor.ColorChanged, BottomRightColor.ColorChanged
        Refresh()
        Color1 = TopLeftColor.Color.Name.ToString
        Color2 = BottomRightColor.Color.Name.ToString
    End Sub

    ''' <summary>
    ''' Fills the whole client area with a diagonal gradient from TopLeftColor to BottomRightColor,
    ''' replacing the base background paint.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)
        Dim LinearBrush As System.Drawing.Brush
        ' Any error while building the brush or filling is swallowed, so painting just skips the
        ' background. One example is the brush rejecting a zero-sized client rectangle while the
        ' form is minimized.
        Try
            LinearBrush = New System.Drawing.Drawing2D.LinearGradientBrush( _
                Me.ClientRectangle, _
                TopLeftColor.Color, _
                BottomRightColor.Color, _
                System.Drawing.Drawing2D.LinearGradientMode.ForwardDiagonal)
            e.Graphics.FillRectangle(LinearBrush, Me.ClientRectangle)
        Catch
        Finally
            ' This check covers the case where the constructor threw and no brush was assigned. A
            ' new brush is made on every paint, so each one is disposed here.
            If Not LinearBrush Is Nothing Then
                LinearBrush.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Forces a repaint on resize so the gradient is recomputed over the new client rectangle.
    ''' </summary>
    Private Sub _Resize(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        Me.Refresh()
    End Sub
    ''' <summary>
    ''' Restores window state and gradient colours from ElriVo.xml in the folder of the executing
    ''' assembly. The file must exist and contain configuration/Usuario, or the load throws.
    ''' </summary>
    Private Sub Configuraciones()
        Dim a As Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly
        Dim archi As String = a.Location
        Dim file As String = GetDirectoryName(archi)
        Dim CFG As New System.IO.FileInfo(file & "\" & "ElriVo.xml")
        'CARGO EL ARCHIVO EN EL OBJETO
        Dim XmlD As New XmlDocument
        XmlD.Load(CFG.FullName)
        Dim MyNode As XmlNode
        ' Item returns Nothing when configuration or Usuario is missing, which makes this loop
        ' throw. Each child is visited, and nodes other than add elements are skipped.
        For Each MyNode In XmlD.Item("configuration").Item("Usuario")

            If MyNode.Name = "add" Then

                'DATOS EN CADA ETIQUETA
                If MyNode.Attributes.GetNamedItem("key").Value = Name.ToString Then
                    ' Keys are matched on the form's Name. The key equal to Name holds the window
                    ' state: "1" maximizes and any other value gives Normal. An add element
                    ' without a key or value attribute makes GetNamedItem return Nothing, and the
                    ' read throws.
                    If MyNode.Attributes.GetNamedItem("value").Value = "1" Then
                        Me.WindowState = FormWindowState.Maximized
                    Else
                        Me.WindowState = FormWindowState.Normal
                    End If

                End If

                ' For a form whose Name is RangoCtaContableCliente, the colour keys are
                ' RangoCtaContableClienteColor1 and RangoCtaContableClienteColor2. Color.FromName
                ' turns the stored name back into a colour.
                If MyNode.Attributes.GetNamedItem("key").Value = Name.ToString & "Color1" Then
                    TopLeftColor.Color = Color.FromName(MyNode.Attributes.GetNamedItem("value").Value.ToString)
                End If
                If MyNode.Attributes.GetNamedItem("key").Value = Name.ToString & "Color2" Then
                    BottomRightColor.Color = Color.FromName(MyNode.Attributes.GetNamedItem("value").Value.ToString)
                End If

            End If
        Next
    End Sub

    ''' <summary>
    ''' Writes the current window state and colours into the same ElriVo.xml entries read by
    ''' Configuraciones. Only keys already in the file are updated; missing keys are never added.
    ''' </summary>
    Private Sub _Closing(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        Dim a As Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly
        Dim archi As String = a.Location
        Dim file As String = GetDirectoryName(archi)
        Dim CFG As New System.IO.FileInfo(file & "\" & "ElriVo.xml")
        Dim XmlD As New XmlDocument
        XmlD.Load(CFG.FullName)
        'CARGO EL ARCHIVO EN EL OBJETO
        Dim MyNode As XmlNode
        ' Same traversal as Configuraciones. Values change only in the in-memory document and are
        ' persisted by the Save after the loop, so an exception mid-loop leaves the file
        ' unchanged.
        For Each MyNode In XmlD.Item("configuration").Item("Usuario")

            If MyNode.Name = "add" Then

                'DATOS EN CADA ETIQUETA
                If MyNode.Attributes.GetNamedItem("key").Value = Me.Name.ToString Then
                    ' Only maximized is recorded as "1"; minimized and normal both save "0", so a
                    ' form closed while minimized reopens Normal.
                    If Me.WindowState = FormWindowState.Maximized Then
                        MyNode.Attributes.GetNamedItem("value").Value = "1"
                    Else
                        MyNode.Attributes.GetNamedItem("value").Value = "0"
                    End If

                End If

                ' Writes the names last captured by ColorChanged rather than reading the colour
                ' controls again.
                If MyNode.Attributes.GetNamedItem("key").Value = Me.Name.ToString & "Color1" Then
                    MyNode.Attributes.GetNamedItem("value").Value = Color1
                End If
                If MyNode.Attributes.GetNamedItem("key").Value = Me.Name.ToString & "Color2" Then
                    MyNode.Attributes.GetNamedItem("value").Value = Color2
                End If
            End If
        Next
        ' Save overwrites ElriVo.xml in place, so the folder must be writable or closing throws.
        XmlD.Save(CFG.FullName)
    End Sub
    ''' <summary>
    ''' Attached to the form's KeyPress in Texto. ASCII 27 is Escape; it closes the form, which runs
    ''' the closing handler that saves settings.
    ''' </summary>
    Private Sub Salir(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)
        Dim KeyAscii As Short = Asc(e.KeyChar)
        If KeyAscii = 27 Then
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Resets every bound, description and date, and sets the option controls to their defaults:
    ''' title on every page, alphabetical order and the Sin Cta. Contable box checked. FlatCheckBox2
    ''' is left as it was.
    ''' </summary>
    Private Sub Limpiar()
        TextBox1.Text = ""
        TextBox2.Text = ""
        Label6.Text = ""
        Label10.Text = ""
        TextBox6.Text = ""
        TextBox5.Text = ""
        TextBox8.Text = ""
        TextBox7.Text = ""
        TextBox10.Text = ""
        TextBox9.Text = ""
        Label13.Text = ""
        Label12.Text = ""
        Label18.Text = ""
        Label17.Text = ""
        Label22.Text = ""
        Label21.Text = ""
        Fecha1.ResetText()
        Fecha2.ResetText()
        ' The combo is rebuilt before selecting index 1 (APELLIDO), so the sort defaults to
        ' surname. A failure here is ignored and does not stop the rest of the reset.
        Try
            cargarcombobox()
            FlatComboBox3.SelectedIndex = 1
        Catch ex As Exception

        End Try
        FlatCheckBox1.Checked = True
        RadioButton1.Checked = True
        FlatCheckBox3.Checked = True
        TextBox1.Focus()
    End Sub

    ''' <summary>
    ''' Sets every caption and tooltip in code and attaches the Escape handler. It runs once from
    ''' _Load, so the handler is attached once.
    ''' </summary>
    Private Sub Texto()

        Label1.Text = "Desde Cliente"
        Label14.Text = "Hasta Cliente"
        Label11.Text = "Desde Departamento"
        Label9.Text = "Hasta Departamento"
        Label15.Text = "Desde Ciudad"
        Label4.Text = "Hasta Ciudad"
        Label20.Text = "Desde Zona"
        Label19.Text = "Hasta Zona"
        Label5.Text = "Desde Fecha de Ingreso"
        Label23.Text = "Hasta Fecha de Ingreso"
        Label16.Text = "Orden"
        FlatCheckBox2.Text = "Con Cta. Contable"
        FlatCheckBox3.Text = "Sin Cta. Contable"
        FlatCheckBox1.Text = "Título en Todas las Páginas"
        RadioButton1.Text = "Orden Alfabético"
        RadioButton2.Text = "Orden Numerico"
        cmdMostrar.Text = "&Mostrar"
        cmdLimpiar.Text = "Li&mpiar"

        Tool1.SetToolTip(cmdMostrar, "Muestra el Informe en Formato de Impresion")
        Tool1.SetToolTip(cmdLimpiar, "Limpia la pantalla")

        AddHandler KeyPress, AddressOf Salir
    End Sub

    ''' <summary>
    ''' Order matters: captions and defaults come first, then AsignarEventos over the form, and
    ''' ElriVo.xml last so the saved window state and colours override the defaults. A missing or
    ''' malformed file makes the load throw.
    ''' </summary>
    Private Sub _Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Texto()
        Limpiar()
        AsignarEventos(Me)

        Configuraciones()
    End Sub
    Private Sub cmdMostrar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdMostrar.Click
        ' A failed validation returns before the SQL fragments are rebuilt, so no report is
        ' opened.
        If Validaciones() Then
            ArmarCondicion()
            ArmarOrden()
            infRangoCliente()
        End If
    End Sub
    Private Sub cmdLimpiar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdLimpiar.Click
        Limpiar()
    End Sub
    ''' <summary>
    ''' Lower client bound. Characters not in StringCadena are swallowed, and Enter (13) moves to
    ''' the upper client box. Because that filter runs first, the asterisk (42) lookup works only
    ''' when StringCadena contains "*".
    ''' </summary>
    Private Sub TextBox1_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox1.KeyPress
        Dim KeyAscii As Short = Asc(e.KeyChar)
        If InStr(StringCadena, Chr(KeyAscii)) = 0 Then
            KeyAscii = 0
        Else
            If KeyAscii = 13 Then
                TextBox2.Focus()
            End If
        End If
        If KeyAscii = 42 Then
            ' Buscar_Tabla reports the choice through the shared Campo_clave_tablas and
            ' Campo_numero_tablas. A key of 0 means nothing was picked and the box is left
            ' unchanged. Tag keeps the internal key while Text shows the client number.
            Buscar_Tabla("PRESTAMOCLIENTE", "APELLIDO", "CODCLIENTE", "NUMCLIENTE", "Buscar Cliente", " ELIMINADO = 0 AND CODEMPRESA = ", "", "", "NOMBRE", "Nombre", "CONVERT(VARCHAR(10),FECHAINGRESO,103)", "Ingreso", "RUC", "RUC", "", "", "")
            If Campo_clave_tablas <> 0 Then
                TextBox1.Tag = Campo_clave_tablas
                TextBox1.Text = Campo_numero_tablas
                ' Client descriptions are fetched as surname plus first name for the chosen key
                ' and company, rather than taken from Campo_descripcion_tablas.
                Label6.Text = funcion.Descripcion_Tabla("RTRIM(APELLIDO) + ' ' + RTRIM(NOMBRE)", "PRESTAMOCLIENTE", "CODCLIENTE", Campo_clave_tablas, EmpCodigo)
            End If
            KeyAscii = 0
        End If
        ' A KeyAscii of 0 marks the keystroke handled, so neither a rejected character nor the
        ' asterisk is typed into the box.
        If KeyAscii = 0 Then e.Handled = True
    End Sub
    ''' <summary>
    ''' Upper client bound, with the same rules as TextBox1; Enter moves to the lower department box
    ''' TextBox6.
    ''' </summary>
    Private Sub TextBox2_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox2.KeyPress
        Dim KeyAscii As Short = Asc(e.KeyChar)
        If InStr(StringCadena, Chr(KeyAscii)) = 0 Then
            KeyAscii = 0
        Else
            If KeyAscii = 13 Then
                TextBox6.Focus()
            End If
        End If
        If KeyAscii = 42 Then


            Buscar_Tabla("PRESTAMOCLIENTE", "APELLIDO", "CODCLIENTE", "NUMCLIENTE", "Buscar Cliente", " ELIMINADO = 0 AND CODEMPRESA = ", "", "", "NOMBRE", "Nombre", "CONVERT(VARCHAR(10),FECHAINGRESO,103)", "Ingreso", "RUC", "RUC", "", "", "")
            If Campo_clave_tablas <> 0 Then
                TextBox2.Tag = Campo_clave_tablas
                TextBox2.Text = Campo_numero_tablas
                Label10.Text = funcion.Descripcion_Tabla("RTRIM(APELLIDO) + ' ' + RTRIM(NOMBRE)", "PRESTAMOCLIENTE", "CODCLIENTE", Campo_clave_tablas, EmpCodigo)
            End If
            KeyAscii = 0
        End If
        If KeyAscii = 0 Then e.Handled = True
    End Sub
    ''' <summary>
    ''' Upper department bound, since ArmarCondicion applies &lt;= to TextBox5. Here the asterisk
    ''' test sits inside the Else branch. The effect is the same as in TextBox1, because a filtered
    ''' key already has KeyAscii 0.
    ''' </summary>
    Private Sub TextBox5_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox5.KeyPress
        Dim KeyAscii As Short = Asc(e.KeyChar)
        If InStr(StringCadena, Chr(KeyAscii)) = 0 Then
            KeyAscii = 0
        Else
            If KeyAscii = 13 Then
                TextBox8.Focus()
            End If
            If KeyAscii = 42 Then
                Buscar_Tabla("DEPARTAMENTO", "DESDEPARTAMENTO", "CODDEPARTAMENTO", "NUMDEPARTAMENTO", "Buscar Departamento", "", "", "", "", "", "", "", "", "", "", "", "")
                If Campo_clave_tablas <> 0 Then
                    TextBox5.Tag = Campo_clave_tablas
                    TextBox5.Text = Campo_numero_tablas
                    ' Department, city and zone lookups take their label text straight from
                    ' Campo_descripcion_tablas.
                    Label12.Text = Campo_descripcion_tablas
                End If
                KeyAscii = 0
            End If
        End If
        If KeyAscii = 0 Then e.Handled = True
    End Sub
    ''' <summary>
    ''' Lower department bound; Enter goes to its upper bound TextBox5, keeping each lower box
    ''' before its upper box in the Enter chain.
    ''' </summary>
    Private Sub TextBox6_KeyPress1(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox6.KeyPress
        Dim KeyAscii As Short = Asc(e.KeyChar)
        If InStr(StringCadena, Chr(KeyAscii)) = 0 Then
            KeyAscii = 0
        Else
            If KeyAscii = 13 Then
                TextBox5.Focus()
            End If
            If KeyAscii = 42 Then
                Buscar_Tabla("DEPARTAMENTO", "DESDEPARTAMENTO", "CODDEPARTAMENTO", "NUMDEPARTAMENTO", "Buscar Departamento", "", "", "", "", "", "", "", "", "", "", "", "")
                If Campo_clave_tablas <> 0 Then
                    TextBox6.Tag = Campo_clave_tablas
                    TextBox6.Text = Campo_numero_tablas
                    Label13.Text = Campo_descripcion_tablas
                End If
                KeyAscii = 0
            End If
        End If
        If KeyAscii = 0 Then e.Handled = True
    End Sub

    ''' <summary>
    ''' Upper city bound; Enter continues to the lower zone box TextBox10.
    ''' </summary>
    Private Sub TextBox7_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox7.KeyPress
        Dim KeyAscii As Short = Asc(e.KeyChar)
        If InStr(StringCadena, Chr(KeyAscii)) = 0 Then
            KeyAscii = 0
        Else
            If KeyAscii = 13 Then
                TextBox10.Focus()
            End If

        End If
        If KeyAscii = 42 Then
            Buscar_Tabla("CIUDAD", "DESCIUDAD", "CODCIUDAD", "NUMCIUDAD", "Buscar Ciudad", "", "", "", "", "", "", "", "", "", "", "", "")
            If Campo_clave_tablas <> 0 Then
                TextBox7.Tag = Campo_clave_tablas
                TextBox7.Text = Campo_numero_tablas
                Label17.Text = Campo_descripcion_tablas
            End If
            KeyAscii = 0
        End If
        If KeyAscii = 0 Then e.Handled = True
    End Sub
    ''' <summary>
    ''' Lower city bound; Enter moves to its upper bound TextBox7.
    ''' </summary>
    Private Sub TextBox8_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox8.KeyPress
        Dim KeyAscii As Short = Asc(e.KeyChar)
        If InStr(StringCadena, Chr(KeyAscii)) = 0 Then
            KeyAscii = 0
        Else
            If KeyAscii = 13 Then
                TextBox7.Focus()
            End If
        End If
        If KeyAscii = 42 Then
            Buscar_Tabla("CIUDAD", "DESCIUDAD", "CODCIUDAD", "NUMCIUDAD", "Buscar Ciudad", "", "", "", "", "", "", "", "", "", "", "", "")
            If Campo_clave_tablas <> 0 Then
                TextBox8.Tag = Campo_clave_tablas
                TextBox8.Text = Campo_numero_tablas
                Label18.Text = Campo_descripcion_tablas
            End If
            KeyAscii = 0
        End If
        If KeyAscii = 0 Then e.Handled = True
    End Sub

    ''' <summary>
    ''' Upper zone bound; Enter leaves the code boxes for the first date.
    ''' </summary>
    Private Sub TextBox9_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox9.KeyPress
        Dim KeyAscii As Short = Asc(e.KeyChar)
        If InStr(StringCadena, Chr(KeyAscii)) = 0 Then
            KeyAscii = 0
        Else
            If KeyAscii = 13 Then
                Fecha1.Focus()
            End If
        End If
        If KeyAscii = 42 Then
            Buscar_Tabla("ZONA", "DESZONA", "CODZONA", "NUMZONA", "Buscar Zona", "", "", "", "", "", "", "", "", "", "", "", "")
            If Campo_clave_tablas <> 0 Then
                TextBox9.Tag = Campo_clave_tablas
                TextBox9.Text = Campo_numero_tablas
                Label21.Text = Campo_descripcion_tablas
            End If
            KeyAscii = 0
        End If
        If KeyAscii = 0 Then e.Handled = True
    End Sub
    ''' <summary>
    ''' Lower zone bound; Enter moves to the upper zone box TextBox9.
    ''' </summary>
    Private Sub TextBox10_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox10.KeyPress
        Dim KeyAscii As Short = Asc(e.KeyChar)
        If InStr(StringCadena, Chr(KeyAscii)) = 0 Then
            KeyAscii = 0
        Else
            If KeyAscii = 13 Then
                TextBox9.Focus()
            End If
        End If
        If KeyAscii = 42 Then
            Buscar_Tabla("ZONA", "DESZONA", "CODZONA", "NUMZONA", "Buscar Zona", "", "", "", "", "", "", "", "", "", "", "", "")
            If Campo_clave_tablas <> 0 Then
                TextBox10.Tag = Campo_clave_tablas
                TextBox10.Text = Campo_numero_tablas
                Label22.Text = Campo_descripcion_tablas
            End If
            KeyAscii = 0
        End If
        If KeyAscii = 0 Then e.Handled = True
    End Sub


    ''' <summary>
    ''' On the date boxes the asterisk shows the control's own Mensaje text instead of opening a
    ''' lookup; Enter moves to the second date.
    ''' </summary>
    Private Sub Fecha1_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Fecha1.KeyPress
        Dim KeyAscii As Short = Asc(e.KeyChar)
        If KeyAscii = 13 Then Fecha2.Focus()
        If KeyAscii = 42 Then
            Mensaje(Fecha1.Mensaje)
        End If
    End Sub

    Private Sub Fecha2_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Fecha2.KeyPress
        Dim KeyAscii As Short = Asc(e.KeyChar)
        ' Enter on the last date moves to the sort combo, and Enter there moves to Mostrar, which
        ' ends the Enter chain.
        If KeyAscii = 13 Then FlatComboBox3.Focus()
        If KeyAscii = 42 Then
            Mensaje(Fecha2.Mensaje)
        End If
    End Sub
    Private Sub FlatComboBox3_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles FlatComboBox3.KeyPress
        Dim KeyAscii As Short = Asc(e.KeyChar)
        If KeyAscii = 13 Then cmdMostrar.Focus()
        ' Asterisk on the combo selects DNI, index 0 in the list built by cargarcombobox.
        If KeyAscii = 42 Then
            FlatComboBox3.SelectedIndex = 0
        End If
    End Sub
    ''' <summary>
    ''' The Up and Down arrows walk the same order as Enter, wrapping from TextBox1 up to Fecha2 and
    ''' from Fecha2 down to TextBox1; the sort combo is outside this cycle. Setting Handled keeps
    ''' the arrow from also acting inside the control.
    ''' </summary>
    Private Sub TextBox1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox1.KeyDown
        Select Case (e.KeyCode)
            Case Windows.Forms.Keys.Up
                Fecha2.Focus()
                e.Handled = True
            Case Windows.Forms.Keys.Down
                TextBox2.Focus()
                e.Handled = True
        End Select
    End Sub
    Private Sub TextBox2_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox2.KeyDown
        Select Case (e.KeyCode)
            Case Windows.Forms.Keys.Up
                TextBox1.Focus()
                e.Handled = True
            Case Windows.Forms.Keys.Down
                TextBox6.Focus()
                e.Handled = True
        End Select
    End Sub
    Private Sub TextBox5_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox5.KeyDown
        Select Case (e.KeyCode)
            Case Windows.Forms.Keys.Up
                TextBox6.Focus()
                e.Handled = True
            Case Windows.Forms.Keys.Down
                TextBox8.Focus()
                e.Handled = True
        End Select
    End Sub
    Private Sub TextBox6_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox6.KeyDown
        Select Case (e.KeyCode)
            Case Windows.Forms.Keys.Up
                TextBox2.Focus()
                e.Handled = True
            Case Windows.Forms.Keys.Down
                TextBox5.Focus()
                e.Handled = True
        End Select
    End Sub

    Private Sub TextBox7_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox7.KeyDown
        Select Case (e.KeyCode)
            Case Windows.Forms.Keys.Up
                TextBox8.Focus()
                e.Handled = True
            Case Windows.Forms.Keys.Down
                TextBox10.Focus()
                e.Handled = True
        End Select
    End Sub
    Private Sub TextBox8_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox8.KeyDown
        Select Case (e.KeyCode)
            Case Windows.Forms.Keys.Up
                TextBox5.Focus()
                e.Handled = True
            Case Windows.Forms.Keys.Down
                TextBox7.Focus()
                e.Handled = True
        End Select
    End Sub
    Private Sub TextBox9_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox9.KeyDown
        Select Case (e.KeyCode)
            Case Windows.Forms.Keys.Up
                TextBox10.Focus()
                e.Handled = True
            Case Windows.Forms.Keys.Down
                Fecha1.Focus()
                e.Handled = True
        End Select
    End Sub
    Private Sub TextBox10_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox10.KeyDown
        Select Case (e.KeyCode)
            Case Windows.Forms.Keys.Up
                TextBox7.Focus()
                e.Handled = True
            Case Windows.Forms.Keys.Down
                TextBox9.Focus()
                e.Handled = True
        End Select
    End Sub

    Private Sub Fecha1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Fecha1.KeyDown
        Select Case (e.KeyCode)
            Case Windows.Forms.Keys.Up
                TextBox9.Focus()
                e.Handled = True
            Case Windows.Forms.Keys.Down
                Fecha2.Focus()
                e.Handled = True
        End Select
    End Sub
    Private Sub Fecha2_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Fecha2.KeyDown
        Select Case (e.KeyCode)
            Case Windows.Forms.Keys.Up
                Fecha1.Focus()
                e.Handled = True
            Case Windows.Forms.Keys.Down
                TextBox1.Focus()
                e.Handled = True
        End Select
    End Sub

    ''' <summary>
    ''' Once focus leaves, descripcion_rango refreshes the label for the typed client number,
    ''' limited to non-deleted clients of the current company, and its result is passed to Mensaje.
    ''' </summary>
    Private Sub TextBox1_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox1.Validated
        Mensaje(funcion.descripcion_rango(TextBox1, Label6, "ELIMINADO = 0 AND NUMCLIENTE", "PRESTAMOCLIENTE", "RTRIM(APELLIDO) + ' ' + RTRIM(NOMBRE)", EmpCodigo))
    End Sub

    Private Sub TextBox2_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox2.Validated
        Mensaje(funcion.descripcion_rango(TextBox2, Label10, "ELIMINADO = 0 AND NUMCLIENTE", "PRESTAMOCLIENTE", "RTRIM(APELLIDO) + ' ' + RTRIM(NOMBRE)", EmpCodigo))
    End Sub

    ''' <summary>
    ''' Department, city and zone descriptions are looked up by number column alone, with no
    ''' ELIMINADO filter.
    ''' </summary>
    Private Sub TextBox5_Validated1(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox5.Validated
        Mensaje(funcion.descripcion_rango(TextBox5, Label12, "NUMDEPARTAMENTO", "DEPARTAMENTO", "DESDEPARTAMENTO", EmpCodigo))
    End Sub
    Private Sub TextBox6_Validated1(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox6.Validated
        Mensaje(funcion.descripcion_rango(TextBox6, Label13, "NUMDEPARTAMENTO", "DEPARTAMENTO", "DESDEPARTAMENTO", EmpCodigo))
    End Sub

    Private Sub TextBox7_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox7.Validated
        Mensaje(funcion.descripcion_rango(TextBox7, Label17, "NUMCIUDAD", "CIUDAD", "DESCIUDAD", EmpCodigo))
    End Sub
    Private Sub TextBox8_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox8.Validated
        Mensaje(funcion.descripcion_rango(TextBox8, Label18, "NUMCIUDAD", "CIUDAD", "DESCIUDAD", EmpCodigo))
    End Sub

    Private Sub TextBox9_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox9.Validated
        Mensaje(funcion.descripcion_rango(TextBox9, Label21, "NUMZONA", "ZONA", "DESZONA", EmpCodigo))
    End Sub
    Private Sub TextBox10_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox10.Validated
        Mensaje(funcion.descripcion_rango(TextBox10, Label22, "NUMZONA", "ZONA", "DESZONA", EmpCodigo))
    End Sub

    ''' <summary>
    ''' The date boxes report their own validation text through Mensaje.
    ''' </summary>
    Private Sub Fecha1_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Fecha1.Validated
        Mensaje(Fecha1.Mensaje)
    End Sub
    Private Sub Fecha2_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Fecha2.Validated
        Mensaje(Fecha2.Mensaje)
    End Sub

    ''' <summary>
    ''' Checks each pair in turn and stops at the first one whose upper bound is below its lower
    ''' bound, focusing the upper box and returning False. Length &lt;&gt; Nothing compares with 0,
    ''' so a pair is checked only when both boxes have text.
    ''' </summary>
    Function Validaciones() As Boolean
        If Me.TextBox1.Text.Length <> Nothing And Me.TextBox2.Text.Length <> Nothing Then
            If Me.TextBox2.Text < Me.TextBox1.Text Then
                Mensaje("El Hasta no puede ser menor al desde. Favor Verifique....")
                Me.TextBox2.Focus()
                Return False
            End If
        End If
        If Me.TextBox6.Text.Length <> Nothing And Me.TextBox5.Text.Length <> Nothing Then
            If Me.TextBox5.Text < Me.TextBox6.Text Then
                Mensaje("El Hasta no puede ser menor al desde. Favor Verifique....")
                Me.TextBox5.Focus()
                Return False
            End If
        End If
        If Me.TextBox8.Text.Length <> Nothing And Me.TextBox7.Text.Length <> Nothing Then
            If Me.TextBox7.Text < Me.TextBox8.Text Then
                Mensaje("El Hasta no puede ser menor al desde. Favor Verifique....")
                Me.TextBox7.Focus()
                Return False
            End If
        End If
        If Me.TextBox10.Text.Length <> Nothing And Me.TextBox9.Text.Length <> Nothing Then
            If Me.TextBox9.Text < Me.TextBox10.Text Then
                Mensaje("El Hasta no puede ser menor al desde. Favor Verifique....")
                Me.TextBox9.Focus()
                Return False
            End If
        End If
        ' Dates are compared as DateTime values, and only when both have text.
        If Me.Fecha1.FechaCadena <> "" And Me.Fecha2.FechaCadena <> "" Then
            If Me.Fecha2.FechaDate < Me.Fecha1.FechaDate Then
                Mensaje("La fecha debe ser mayor")
                Me.Fecha2.Focus()
                Return False
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Doubles single quotes so a value stays inside its SQL literal: A'B becomes A''B and is then
    ''' wrapped as 'A''B'.
    ''' </summary>
    Private Function Comillas(ByVal valor As String) As String
        Return Replace(valor, "'", "''")
    End Function

    ''' <summary>
    ''' Builds the WHERE fragment from the filled boxes. Every piece starts with AND, so the result
    ''' is meant to follow an existing condition, and all-empty boxes give an empty string. Each
    ''' pair yields both bounds, only &gt;= or only &lt;=. For example, clients 100 to 200 give AND
    ''' PC.NUMCLIENTE &gt;= '100' AND PC.NUMCLIENTE &lt;= '200'.
    ''' </summary>
    Private Sub ArmarCondicion()

        condicion = ""

        If Me.TextBox1.Text.Length <> Nothing And Me.TextBox2.Text.Length <> Nothing Then
            condicion = condicion & "AND PC.NUMCLIENTE >= " & "'" & Comillas(TextBox1.Text) & "'" & " AND PC.NUMCLIENTE <= " & "'" & Comillas(TextBox2.Text) & "'" & " "
        End If
        If Me.TextBox1.Text.Length <> Nothing And Me.TextBox2.Text.Length = Nothing Then
            condicion = condicion & "AND PC.NUMCLIENTE >= " & "'" & Comillas(TextBox1.Text) & "'"
        End If
        If Me.TextBox1.Text.Length = Nothing And Me.TextBox2.Text.Length <> Nothing Then
            condicion = condicion & "AND PC.NUMCLIENTE <= " & "'" & Comillas(TextBox2.Text) & "'" & " "
        End If

        ' For departments, cities and zones, the lower bound is in TextBox6, TextBox8 and
        ' TextBox10 and the upper bound in TextBox5, TextBox7 and TextBox9. This matches
        ' Validaciones and the Enter order.
        If Me.TextBox6.Text.Length <> Nothing And Me.TextBox5.Text.Length <> Nothing Then
            condicion = condicion & "AND D.NUMDEPARTAMENTO >= " & "'" & Comillas(TextBox6.Text) & "'" & " AND D.NUMDEPARTAMENTO <= " & "'" & Comillas(TextBox5.Text) & "'" & " "
        End If
        If Me.TextBox6.Text.Length <> Nothing And Me.TextBox5.Text.Length = Nothing Then
            condicion = condicion & "AND D.NUMDEPARTAMENTO >= " & "'" & Comillas(TextBox6.Text) & "'"
        End If
        If Me.TextBox6.Text.Length = Nothing And Me.TextBox5.Text.Length <> Nothing Then
            condicion = condicion & "AND D.NUMDEPARTAMENTO <= " & "'" & Comillas(TextBox5.Text) & "'" & " "
        End If

        If Me.TextBox8.Text.Length <> Nothing And Me.TextBox7.Text.Length <> Nothing Then
            condicion = condicion & "AND C.NUMCIUDAD >= " & "'" & Comillas(TextBox8.Text) & "'" & " AND C.NUMCIUDAD <= " & "'" & Comillas(TextBox7.Text) & "'" & " "
        End If
        If Me.TextBox8.Text.Length <> Nothing And Me.TextBox7.Text.Length = Nothing Then
            condicion = condicion & "AND C.NUMCIUDAD >= " & "'" & Comillas(TextBox8.Text) & "'"
        End If
        If Me.TextBox8.Text.Length = Nothing And Me.TextBox7.Text.Length <> Nothing Then
            condicion = condicion & "AND C.NUMCIUDAD <= " & "'" & Comillas(TextBox7.Text) & "'" & " "
        End If

        If Me.TextBox10.Text.Length <> Nothing And Me.TextBox9.Text.Length <> Nothing Then
            condicion = condicion & "AND Z.NUMZONA >= " & "'" & Comillas(TextBox10.Text) & "'" & " AND Z.NUMZONA <= " & "'" & Comillas(TextBox9.Text) & "'" & " "
        End If
        If Me.TextBox10.Text.Length <> Nothing And Me.TextBox9.Text.Length = Nothing Then
            condicion = condicion & "AND Z.NUMZONA >= " & "'" & Comillas(TextBox10.Text) & "'"
        End If
        If Me.TextBox10.Text.Length = Nothing And Me.TextBox9.Text.Length <> Nothing Then
            condicion = condicion & "AND Z.NUMZONA <= " & "'" & Comillas(TextBox9.Text) & "'" & " "
        End If


        ' Date bounds cover whole days: the start gets 00:00:00 and the end 23:59:59, so the whole
        ' last day is included. The date text is embedded as given and cast by SQL Server, so its
        ' format must be one the server can cast.
        If Me.Fecha1.FechaCadena <> "" And Me.Fecha2.FechaCadena <> "" Then
            condicion = condicion & "AND CAST(PC.FECHAINGRESO AS DATETIME)  >= CAST(" & "'" & Me.Fecha1.FechaCadena & " 00:00:00 '" & " AS DATETIME)" & " AND CAST(PC.FECHAINGRESO AS DATETIME) <= CAST(" & "'" & Me.Fecha2.FechaCadena & " 23:59:59 '" & " AS DATETIME)" & " "
        End If
        If Me.Fecha1.FechaCadena <> "" And Me.Fecha2.FechaCadena = "" Then
            condicion = condicion & "AND CAST(PC.FECHAINGRESO AS DATETIME) >= CAST(" & "'" & Me.Fecha1.FechaCadena & " 00:00:00 '" & " AS DATETIME)" & " "
        End If
        If Me.Fecha1.FechaCadena = "" And Me.Fecha2.FechaCadena <> "" Then
            condicion = condicion & "AND CAST(PC.FECHAINGRESO AS DATETIME) <= CAST(" & "'" & Me.Fecha2.FechaCadena & " 23:59:59 '" & " AS DATETIME)" & " "
        End If

        ' The account filter applies only when exactly one checkbox is checked. Sin alone keeps
        ' clients without CODPLANCUENTA, Con alone keeps those with one, and both or neither add
        ' nothing.
        If FlatCheckBox2.Checked = False And FlatCheckBox3.Checked = True Then
            condicion = condicion & "AND PC.CODPLANCUENTA IS NULL "
        ElseIf FlatCheckBox2.Checked = True And FlatCheckBox3.Checked = False Then
            condicion = condicion & "AND PC.CODPLANCUENTA IS NOT NULL "
        End If


    End Sub
    ''' <summary>
    ''' Maps the combo choice to a sort fragment that starts with a comma. Both radio branches build
    ''' the same fragment and differ only in tipo. An item outside the three cases leaves orden
    ''' empty.
    ''' </summary>
    Private Sub ArmarOrden()
        orden = ""
        If RadioButton1.Checked = True Then
            Select Case (FlatComboBox3.SelectedItem)
                Case "DNI"
                    orden = ", NUMCLIENTE"
                Case "APELLIDO"
                    orden = ", CLIENTE"
                Case "FECHA DE INGRESO"
                    orden = ", ORDENFECHAINGRESO"
            End Select
            tipo = 0
        Else
            Select Case (FlatComboBox3.SelectedItem)
                Case "DNI"
                    orden = ", NUMCLIENTE"
                Case "APELLIDO"
                    orden = ", CLIENTE"
                Case "FECHA DE INGRESO"
                    orden = ", ORDENFECHAINGRESO"
            End Select
            tipo = 1
        End If
    End Sub
    ''' <summary>
    ''' tit is 1 when the title should print on every page. The report receives the description
    ''' labels for its captions in lower-then-upper order, the raw date strings, and the condicion,
    ''' orden and tipo built beforehand.
    ''' </summary>
    Private Sub infRangoCliente()

        Dim x As Byte
        Dim tit As Byte

        If FlatCheckBox1.Checked = True Then
            tit = 1
        Else
            tit = 0
        End If

        ' Each click creates a new viewer and report, so repeated clicks open separate maximized
        ' windows.
        Ver = New VerInformes
        reporte = New Reportes.infRangoCtaContableCliente
        reporte.SetDataSource(informe.infRangoCtaContableCliente(RTrim(Label6.Text), RTrim(Label10.Text), Label13.Text, Label12.Text, Label18.Text, Label17.Text, Label22.Text, Label21.Text, Fecha1.FechaCadena, Fecha2.FechaCadena, tit, condicion, orden, x, tipo))
        Ver.MyCrystalReportViewer1.DisplayGroupTree = False
        Ver.MyCrystalReportViewer1.ReportSource = reporte

        Ver.WindowState = FormWindowState.Maximized
        Ver.Show()

    End Sub
    ''' <summary>
    ''' The item order is relied on elsewhere: Limpiar selects index 1 (APELLIDO), the combo's
    ''' asterisk selects index 0 (DNI), and ArmarOrden matches on these exact texts.
    ''' </summary>
    Private Sub cargarcombobox()
        FlatComboBox3.Items.Clear()
        FlatComboBox3.Items.Add("DNI")
        FlatComboBox3.Items.Add("APELLIDO")
        FlatComboBox3.Items.Add("FECHA DE INGRESO")
    End Sub
End Class
End Namespace
