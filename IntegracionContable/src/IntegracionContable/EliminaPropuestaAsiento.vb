Namespace IntegracionContable
Public Class EliminaPropuestaAsiento
    Dim WelriTix As New WelriTix.welriTix
    Dim i As Integer
    Dim tipo As Integer
    ''' <summary>
    ''' Holds the filter built by ArmarCondicion. It is rebuilt from scratch on every delete and
    ''' passed unchanged to the deletion call. Each clause starts with AND, so the fragment never
    ''' begins with a bare predicate.
    ''' </summary>
    Dim condicion As String
    Dim orden As String
    Dim canDecimales As Long
    ''' <summary>
    ''' Color1 and Color2 are set only by ColorChanged and read only by _Closing. _Closing writes
    ''' them under the form name plus "Color1" and "Color2".
    ''' </summary>
    Dim Color1 As String
    Dim Color2 As String
    ''' <summary>
    ''' The module list returned by WelriTix.Modulos, plus the blank row appended by
    ''' CargarComboBox1. It stays bound to FlatComboBox1 until the next reload.
    ''' </summary>
    Dim ds1 As DataSet
    Dim newRow1 As DataRow

    ''' <summary>
    ''' Refresh repaints the gradient as soon as either color picker changes. The colors are stored
    ''' by name because Configuraciones restores them with Color.FromName, which takes a name and
    ''' not an ARGB value.
    ''' </summary>
    Private Sub ColorChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TopLeftColor.ColorChanged, BottomRightColor.ColorChanged
        Me.Refresh()
        Color1 = TopLeftColor.Color.Name.ToString
        Color2 = BottomRightColor.Color.Name.ToString
    End Sub

    ''' <summary>
    ''' Paints the whole client area as a diagonal gradient from TopLeftColor to BottomRightColor in
    ''' place of the default background. LinearGradientBrush throws for an empty rectangle, for
    ''' example when the client area has zero width. The empty Catch skips painting for that pass,
    ''' and Finally still disposes the brush if it was created.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)
        Dim TopBrush As Drawing.Brush = Nothing
        Try
            TopBrush = New Drawing2D.LinearGradientBrush(Me.ClientRectangle, Me.TopLeftColor.Color, Me.BottomRightColor.Color, Drawing2D.LinearGradientMode.ForwardDiagonal)
            e.Graphics.FillRectangle(TopBrush, Me.ClientRectangle)
        Catch
        Finally
            If TopBrush IsNot Nothing Then TopBrush.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' The gradient is stretched over ClientRectangle, so a size change alters every pixel. Refresh
    ''' forces a full repaint rather than repainting only the newly exposed strip.
    ''' </summary>
    Private Sub _Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        Me.Refresh()
    End Sub

    ''' <summary>
    ''' Restores per-form window state and gradient colors from an XML file beside the executable.
    ''' It scans configuration/Usuario for add elements and acts only on three keys: the form's
    ''' Name, Name+"Color1" and Name+"Color2". Entries for other forms are ignored. The file and
    ''' both elements must exist, and every add element it reaches must carry key and value
    ''' attributes, since each is read without a check.
    ''' </summary>
    Private Sub Configuraciones()
        Dim T As Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly()
        Dim Ruta As String = T.Location ' Esto nos devuelve la ruta y nombre del ejecutable

        Dim strRutaFisicaUserConfig As String = Ruta
        'Extraer el nombre de la carpeta donde se encuentra el ejecutable
        strRutaFisicaUserConfig = System.IO.Path.GetDirectoryName(Ruta)

        ' Renombrar el fichero de configuración
        strRutaFisicaUserConfig += "\" & "ElriVo.xml"


        Dim fichero As System.IO.FileInfo
        Dim xmlDOC As Xml.XmlDocument
        Dim xmlNode As Xml.XmlNode

        ' Nombre del fichero de configuración
        fichero = New System.IO.FileInfo(strRutaFisicaUserConfig)

        ' Abrirlo e internalizarlo en memoria
        xmlDOC = New Xml.XmlDocument()
        xmlDOC.Load(fichero.FullName)

        ' Example: for a form whose Name is X, an entry with key "X" and value "1" maximizes the
        ' window, and any other value restores it to normal. An entry with key "XColor1" and value
        ' "Navy" sets TopLeftColor to Navy.
        For Each xmlNode In xmlDOC.Item("configuration").Item("Usuario")
            If xmlNode.Name = "add" Then
                If xmlNode.Attributes.GetNamedItem("key").Value = Me.Name.ToString Then
                    If xmlNode.Attributes.GetNamedItem("value").Value = "1" Then
                        Me.WindowState = FormWindowState.Maximized
                    Else
                        Me.WindowState = FormWindowState.Normal
                    End If
                End If
                If xmlNode.Attributes.GetNamedItem("key").Value = Me.Name.ToString + "Color1" Then
                    ' Color.FromName does not throw on an unrecognized name. It returns a color
                    ' with all ARGB components zero.
                    Me.TopLeftColor.Color = Drawing.Color.FromName(xmlNode.Attributes.GetNamedItem("value").Value.ToString)
                End If
                If xmlNode.Attributes.GetNamedItem("key").Value = Me.Name.ToString + "Color2" Then
                    Me.BottomRightColor.Color = Drawing.Color.FromName(xmlNode.Attributes.GetNamedItem("value").Value.ToString)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' The reverse of Configuraciones: it overwrites the matching entries with the current window
    ''' state and the stored color names, then saves the whole document. Only entries that already
    ''' exist are updated, and no add element is ever created. A form with no entries in the file
    ''' therefore persists nothing. This runs while the form is closing, so a missing file or
    ''' element raises its error at close time.
    ''' </summary>
    Private Sub _Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        Dim T As Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly()
        Dim Ruta As String = T.Location ' Esto nos devuelve la ruta y nombre del ejecutable

        Dim strRutaFisicaUserConfig As String = Ruta
        'Extraer el nombre de la carpeta donde se encuentra el ejecutable
        strRutaFisicaUserConfig = System.IO.Path.GetDirectoryName(Ruta)

        ' Renombrar el fichero de configuración
        strRutaFisicaUserConfig += "\" & "ElriVo.xml"

        Dim fichero As System.IO.FileInfo
        Dim xmlDOC As Xml.XmlDocument
        Dim xmlNode As Xml.XmlNode

        ' Nombre del fichero de configuración
        fichero = New System.IO.FileInfo(strRutaFisicaUserConfig)

        ' Abrirlo e internalizarlo en memoria
        xmlDOC = New Xml.XmlDocument()
        xmlDOC.Load(fichero.FullName)

        For Each xmlNode In xmlDOC.Item("configuration").Item("Usuario")
            If xmlNode.Name = "add" Then
                If xmlNode.Attributes.GetNamedItem("key").Value = Me.Name.ToString Then
                    ' Minimized and normal states are both stored as "0". On the next load both
                    ' reopen as a normal window.
                    If Me.WindowState = FormWindowState.Maximized Then
                        xmlNode.Attributes.GetNamedItem("value").Value = "1"
                    Else
                        xmlNode.Attributes.GetNamedItem("value").Value = "0"
                    End If
                End If
                If xmlNode.Attributes.GetNamedItem("key").Value = Me.Name.ToString + "Color1" Then
                    xmlNode.Attributes.GetNamedItem("value").Value = Color1
                End If
                If xmlNode.Attributes.GetNamedItem("key").Value = Me.Name.ToString + "Color2" Then
                    xmlNode.Attributes.GetNamedItem("value").Value = Color2
                End If
            End If
        Next
        ' Saving rewrites the file in place, so entries for other forms are kept exactly as they
        ' were loaded.
        xmlDOC.Save(fichero.FullName)
    End Sub

    ''' <summary>
    ''' Attached to the form's KeyPress in Texto. Character code 27 (Escape) closes the form, which
    ''' also triggers the settings save in _Closing.
    ''' </summary>
    Private Sub Salir(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)
        Dim KeyAscii As Short = CShort(Asc(e.KeyChar))
        If KeyAscii = 27 Then
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Returns every filter to its default: empty branch and system ranges with their descriptions,
    ''' no start date, end date today, and the blank "no module" entry selected. Zeroing
    ''' MdBuscador.Campo_clave_tablas clears the shared lookup result. It runs on load, after a
    ''' confirmed deletion, and from cmdLimpiar.
    ''' </summary>
    Private Sub Limpiar()
        TextBox1.Text = ""
        TextBox2.Text = ""
        TextBox4.Text = ""
        TextBox5.Text = ""

        Label2.Text = ""
        Label4.Text = ""
        Label10.Text = ""
        Label12.Text = ""
        Label14.Text = ""
        Label15.Text = ""
        Fecha1.ResetText()
        Fecha2.ResetText()
        ' After the reset, only the end date gets a value. The start date stays empty, so
        ' ArmarCondicion applies just an upper date bound unless the user fills Fecha1.
        Fecha2.Text = Today.ToShortDateString
        ' Reloading re-queries the module list each time the screen is cleared. This also puts the
        ' blank entry back as the selection.
        CargarComboBox1()
        MdBuscador.Campo_clave_tablas = 0
        TextBox1.Focus()
    End Sub

    ''' <summary>
    ''' The asterisk in a caption marks the fields where pressing * opens a lookup: the branch and
    ''' system boxes.
    ''' </summary>
    Private Sub Texto()
        Label1.Text = "Desde Sucursal*"
        Label3.Text = "Hasta Sucursal*"
        Label9.Text = "Desde Fecha"
        Label11.Text = "Hasta Fecha"
        Label13.Text = "Desde Sistema*"
        Label8.Text = "Hasta Sistema*"
        Label16.Text = "Módulo"


        cmdEliminar.Text = "&Eliminar"
        cmdLimpiar.Text = "Li&mpiar"

        Tool1.SetToolTip(cmdEliminar, "Muestra el informe")
        Tool1.SetToolTip(cmdLimpiar, "Limpia la pantalla")

        ' AddHandler runs each time Texto is called. Texto must therefore be called only once, or
        ' Salir would be attached again.
        AddHandler Me.KeyPress, AddressOf Salir
    End Sub

    ''' <summary>
    ''' Order: captions and the Escape handler, then defaults (which also loads the module list),
    ''' then AsignarEventos over the form's controls, and finally the saved window state and colors.
    ''' </summary>
    Private Sub _Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Texto()
        Limpiar()
        AsignarEventos(Me)
        Configuraciones()
    End Sub

    ''' <summary>
    ''' Flow: check the dates, build condicion, ask for confirmation, and only on Yes run the
    ''' deletion with condicion and EmpCodigo. The returned text is shown through Mensaje, then the
    ''' form resets. The condition is built before the dialog opens, so it reflects the fields as
    ''' they were when the button was pressed. A form shown with ShowDialog is not disposed on
    ''' close, hence the explicit Dispose.
    ''' </summary>
    Private Sub cmdEliminar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdEliminar.Click
        If Validaciones() Then
            ArmarCondicion()
            With New frmMensaje
                .lblMensaje.Text = "Esta seguro de eliminar las Propuestas?"
                .ShowDialog()
                If .DialogResult = DialogResult.Yes Then
                    Mensaje(WelriTix.EliminaPropuestaAsiento(condicion, EmpCodigo))
                    Limpiar()
                End If
                .Dispose()
            End With
        End If
    End Sub

    Private Sub cmdLimpiar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdLimpiar.Click
        Limpiar()
    End Sub

    ''' <summary>
    ''' Characters absent from StringCadena are swallowed by setting e.Handled. Enter moves to
    ''' TextBox2. The * key opens a search over SUCURSAL. When a row is picked (non-zero key), the
    ''' key goes into Tag, the number into Text and the description into Label2. The * itself is
    ''' then suppressed so it never reaches the text.
    ''' </summary>
    Private Sub TextBox1_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox1.KeyPress
        Dim KeyAscii As Short = CShort(Asc(e.KeyChar))

        ' InStr returns 0 when the character is not in StringCadena. Enter and * only reach the
        ' branches below if StringCadena contains them.
        If InStr(StringCadena, Chr(KeyAscii)) = 0 Then
            KeyAscii = 0
        Else
            If KeyAscii = 13 Then
                TextBox2.Focus()
            End If
            If KeyAscii = 42 Then
                MdBuscador.Buscar_Tabla("SUCURSAL", "DESSUCURSAL", "CODSUCURSAL", "NUMSUCURSAL", "Buscar Sucursal", "", "", "", "", "", "", "", "", "", "", "", "")
                If MdBuscador.Campo_clave_tablas <> 0 Then
                    TextBox1.Tag = MdBuscador.Campo_clave_tablas
                    TextBox1.Text = MdBuscador.Campo_numero_tablas
                    Label2.Text = MdBuscador.Campo_descripcion_tablas
                End If
                KeyAscii = 0
            End If
        End If

        If KeyAscii = 0 Then e.Handled = True
    End Sub

    ''' <summary>
    ''' Same pattern as TextBox1, for the upper branch bound. Enter moves to TextBox4, and the
    ''' lookup result goes to Label4.
    ''' </summary>
    Private Sub TextBox2_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox2.KeyPress
        Dim KeyAscii As Short = CShort(Asc(e.KeyChar))

        If InStr(StringCadena, Chr(KeyAscii)) = 0 Then
            KeyAscii = 0


        Else
            If KeyAscii = 13 Then
                TextBox4.Focus()
            End If
            If KeyAscii = 42 Then
                MdBuscador.Buscar_Tabla("SUCURSAL", "DESSUCURSAL", "CODSUCURSAL", "NUMSUCURSAL", "Buscar Sucursal", "", "", "", "", "", "", "", "", "", "", "", "")
                If MdBuscador.Campo_clave_tablas <> 0 Then
                    TextBox2.Tag = MdBuscador.Campo_clave_tablas
                    TextBox2.Text = MdBuscador.Campo_numero_tablas
                    Label4.Text = MdBuscador.Campo_descripcion_tablas
                End If
                KeyAscii = 0
            End If
        End If

        If KeyAscii = 0 Then e.Handled = True
    End Sub

    ''' <summary>
    ''' Same lookup pattern over SISTEMAS for the lower system bound, with the description in
    ''' Label14. Enter moves to TextBox5.
    ''' </summary>
    Private Sub TextBox4_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox4.KeyPress
        Dim KeyAscii As Short = CShort(Asc(e.KeyChar))

        If InStr(StringCadena, Chr(KeyAscii)) = 0 Then
            KeyAscii = 0
        Else
            If KeyAscii = 13 Then
                TextBox5.Focus()
            End If
            If KeyAscii = 42 Then
                MdBuscador.Buscar_Tabla("SISTEMAS", "DESSISTEMAS", "CODSISTEMAS", "NUMSISTEMAS", "Buscar Sistemas", "", "", "", "", "", "", "", "", "", "", "", "")
                If MdBuscador.Campo_clave_tablas <> 0 Then
                    TextBox4.Tag = MdBuscador.Campo_clave_tablas
                    TextBox4.Text = MdBuscador.Campo_numero_tablas
                    Label14.Text = MdBuscador.Campo_descripcion_tablas
                End If
                KeyAscii = 0
            End If
        End If

        If KeyAscii = 0 Then e.Handled = True
    End Sub

    ''' <summary>
    ''' Upper system bound, with the description in Label15. Enter moves on to the module combo box.
    ''' </summary>
    Private Sub TextBox5_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox5.KeyPress
        Dim KeyAscii As Short = CShort(Asc(e.KeyChar))

        If InStr(StringCadena, Chr(KeyAscii)) = 0 Then
            KeyAscii = 0
        Else
            If KeyAscii = 13 Then
                FlatComboBox1.Focus()
            End If
            If KeyAscii = 42 Then
                MdBuscador.Buscar_Tabla("SISTEMAS", "DESSISTEMAS", "CODSISTEMAS", "NUMSISTEMAS", "Buscar Sistemas", "", "", "", "", "", "", "", "", "", "", "", "")
                If MdBuscador.Campo_clave_tablas <> 0 Then
                    TextBox5.Tag = MdBuscador.Campo_clave_tablas
                    TextBox5.Text = MdBuscador.Campo_numero_tablas
                    Label15.Text = MdBuscador.Campo_descripcion_tablas
                End If
                KeyAscii = 0
            End If
        End If

        If KeyAscii = 0 Then e.Handled = True
    End Sub

    ''' <summary>
    ''' In the date fields, * shows the control's own Mensaje text instead of opening a lookup.
    ''' KeyAscii stays 42 here, so unlike in the text boxes the asterisk is not suppressed and is
    ''' passed to the control.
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

        If KeyAscii = 0 Then e.Handled = True
    End Sub

    ''' <summary>
    ''' Enter from Fecha2 moves to the delete button. This completes the Enter chain TextBox1,
    ''' TextBox2, TextBox4, TextBox5, FlatComboBox1, Fecha1, Fecha2, cmdEliminar.
    ''' </summary>
    Private Sub Fecha2_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Fecha2.KeyPress
        Dim KeyAscii As Short = CShort(Asc(e.KeyChar))

        If InStr(StringCadena, Chr(KeyAscii)) = 0 Then
            KeyAscii = 0
        Else
            If KeyAscii = 13 Then
                cmdEliminar.Focus()
            End If
            If KeyAscii = 42 Then
                Mensaje(Fecha2.Mensaje)
            End If
        End If

        If KeyAscii = 0 Then e.Handled = True
    End Sub

    Private Sub FlatComboBox1_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles FlatComboBox1.KeyPress
        Dim KeyAscii As Short = CShort(Asc(e.KeyChar))

        If InStr(StringCadena, Chr(KeyAscii)) = 0 Then
            KeyAscii = 0
        Else
            If KeyAscii = 13 Then
                Fecha1.Focus()
            End If
        End If

        If KeyAscii = 0 Then e.Handled = True
    End Sub

    ''' <summary>
    ''' The arrow keys cycle focus through TextBox1, TextBox2, TextBox4, TextBox5, FlatComboBox1,
    ''' Fecha1 and Fecha2. Up from TextBox1 wraps to Fecha2, and Down from Fecha2 wraps back to
    ''' TextBox1.
    ''' </summary>
    Private Sub TextBox1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox1.KeyDown
        Select Case e.KeyCode
            Case Keys.Up
                Fecha2.Focus()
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
                TextBox4.Focus()
                e.Handled = True
        End Select
    End Sub

    Private Sub TextBox4_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox4.KeyDown
        Select Case e.KeyCode
            Case Keys.Up
                TextBox2.Focus()
                e.Handled = True
            Case Keys.Down
                TextBox5.Focus()
                e.Handled = True
        End Select
    End Sub

    Private Sub TextBox5_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox5.KeyDown
        Select Case e.KeyCode
            Case Keys.Up
                TextBox4.Focus()
                e.Handled = True
            Case Keys.Down
                FlatComboBox1.Focus()
                e.Handled = True
        End Select
    End Sub

    Private Sub TextBox6_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        Select Case e.KeyCode
            Case Keys.Up
                TextBox5.Focus()
                e.Handled = True
            Case Keys.Down
                Fecha1.Focus()
                e.Handled = True
        End Select
    End Sub

    Private Sub Fecha1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Fecha1.KeyDown
        Select Case e.KeyCode
            Case Keys.Up
                FlatComboBox1.Focus()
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
                TextBox1.Focus()
                e.Handled = True
        End Select
    End Sub

    ''' <summary>
    ''' The combo box takes part in the same Up/Down focus cycle as the other fields, between
    ''' TextBox5 and Fecha1.
    ''' </summary>
    Private Sub FlatComboBox1_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles FlatComboBox1.KeyDown
        Select Case e.KeyCode
            Case Keys.Up
                TextBox5.Focus()
                e.Handled = True
            Case Keys.Down
                Fecha1.Focus()
                e.Handled = True
        End Select
    End Sub

    ''' <summary>
    ''' The box, its description label, and the branch table and column names go to
    ''' funcion.descripcion_rango along with EmpCodigo. Whatever string it returns is shown through
    ''' Mensaje.
    ''' </summary>
    Private Sub TextBox1_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox1.Validated
        Dim MensajeBarra As String
        MensajeBarra = funcion.descripcion_rango(TextBox1, Label2, "NUMSUCURSAL", "SUCURSAL", "DESSUCURSAL", EmpCodigo)
        Mensaje(MensajeBarra)
    End Sub

    Private Sub TextBox2_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox2.Validated
        Dim MensajeBarra As String
        MensajeBarra = funcion.descripcion_rango(TextBox2, Label4, "NUMSUCURSAL", "SUCURSAL", "DESSUCURSAL", EmpCodigo)
        Mensaje(MensajeBarra)
    End Sub

    Private Sub TextBox4_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox4.Validated
        Dim MensajeBarra As String
        MensajeBarra = funcion.descripcion_rango(TextBox4, Label14, "NUMSISTEMAS", "SISTEMAS", "DESSISTEMAS", EmpCodigo)
        Mensaje(MensajeBarra)
    End Sub

    Private Sub TextBox5_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox5.Validated
        Dim MensajeBarra As String
        MensajeBarra = funcion.descripcion_rango(TextBox5, Label15, "NUMSISTEMAS", "SISTEMAS", "DESSISTEMAS", EmpCodigo)
        Mensaje(MensajeBarra)
    End Sub

    ''' <summary>
    ''' Each date control supplies its own validation message. This handler only forwards it.
    ''' </summary>
    Private Sub Fecha1_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Fecha1.Validated
        Mensaje(Fecha1.Mensaje)
    End Sub

    ''' <summary>
    ''' An empty end date is refilled with today when the user leaves the field. Fecha2 therefore
    ''' never stays blank after losing focus, while Fecha1 may.
    ''' </summary>
    Private Sub Fecha2_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Fecha2.Validated
        Mensaje(Fecha2.Mensaje)
        If Fecha2.FechaCadena = "" Then Fecha2.Text = Today
    End Sub

    ''' <summary>
    ''' The only check is the order of the dates, and only when both are filled. For example, from
    ''' 10/05 to 01/05 is rejected and focus returns to Fecha2. Empty filters and the branch and
    ''' system ranges are accepted as typed.
    ''' </summary>
    Private Function Validaciones() As Boolean
        If Fecha1.FechaCadena <> "" And Fecha2.FechaCadena <> "" Then
            If Fecha2.FechaDate < Fecha1.FechaDate Then
                Mensaje("La fecha hasta debe ser mayor a la fecha desde")
                Fecha2.Focus()
                Return False
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Turns the filled fields into SQL predicates. A pair with both ends filled gives an inclusive
    ''' range, and a pair with one end filled gives a one-sided bound. Typed values are quoted with
    ''' apostrophes doubled. Example: TextBox1 "1", TextBox2 "5", no module, no dates gives "AND
    ''' S.NUMSUCURSAL &gt;= '1' AND S.NUMSUCURSAL &lt;= '5' AND MA.CODASIENTOCONTA IS NULL".
    ''' </summary>
    Private Sub ArmarCondicion()
        condicion = ""

        If TextBox1.Text.Length <> 0 And TextBox2.Text.Length <> 0 Then
            condicion = condicion & "AND S.NUMSUCURSAL >= " & "'" & Replace(TextBox1.Text, "'", "''") & "'" & " AND S.NUMSUCURSAL <= " & "'" & Replace(TextBox2.Text, "'", "''") & "'" & " "
        End If
        If TextBox1.Text.Length <> 0 And TextBox2.Text.Length = 0 Then
            condicion = condicion & "AND S.NUMSUCURSAL >= " & "'" & Replace(TextBox1.Text, "'", "''") & "'"
        End If
        If TextBox1.Text.Length = 0 And TextBox2.Text.Length <> 0 Then
            condicion = condicion & "AND S.NUMSUCURSAL <= " & "'" & Replace(TextBox2.Text, "'", "''") & "'" & " "
        End If
        If TextBox4.Text.Length <> 0 And TextBox5.Text.Length <> 0 Then
            condicion = condicion & "AND SI.NUMSISTEMAS >= " & "'" & Replace(TextBox4.Text, "'", "''") & "'" & " AND SI.NUMSISTEMAS <= " & "'" & Replace(TextBox5.Text, "'", "''") & "'" & " "
        End If
        If TextBox4.Text.Length <> 0 And TextBox5.Text.Length = 0 Then
            condicion = condicion & "AND SI.NUMSISTEMAS >= " & "'" & Replace(TextBox4.Text, "'", "''") & "'"
        End If
        If TextBox4.Text.Length = 0 And TextBox5.Text.Length <> 0 Then
            condicion = condicion & "AND SI.NUMSISTEMAS <= " & "'" & Replace(TextBox5.Text, "'", "''") & "'" & " "
        End If

        ' The blank row added by CargarComboBox1 carries CODMODULO 0, so selecting it adds no
        ' module filter. Any other selection is appended unquoted as a number.
        If FlatComboBox1.SelectedValue <> 0 Then
            condicion = condicion & "AND MA.CODMODULO = " & FlatComboBox1.SelectedValue & " "
        End If

        ' Both date bounds are inclusive of whole days: the start is taken at 00:00:00 and the end
        ' at 23:59:59 of the chosen day.
        If Fecha1.FechaCadena <> "" And Fecha2.FechaCadena <> "" Then
            condicion += " AND MA.FECHAASIENTO >= CAST('" & Fecha1.FechaCadena & " 00:00:00 ' AS DATETIME) AND MA.FECHAASIENTO <= CAST('" & Fecha2.FechaCadena & " 23:59:59 ' AS DATETIME) "
        End If
        If Fecha1.FechaCadena <> "" And Fecha2.FechaCadena = "" Then
            condicion += " AND MA.FECHAASIENTO >= CAST('" & Fecha1.FechaCadena & " 00:00:00 ' AS DATETIME) "
        End If
        If Fecha1.FechaCadena = "" And Fecha2.FechaCadena <> "" Then
            condicion += " AND MA.FECHAASIENTO <= CAST('" & Fecha2.FechaCadena & " 23:59:59 ' AS DATETIME) "
        End If

        ' Always appended last, so the condition is never empty. Every deletion is limited to rows
        ' whose CODASIENTOCONTA is null, whatever else was filled in.
        condicion += "AND MA.CODASIENTOCONTA IS NULL"

    End Sub

    ''' <summary>
    ''' Loads the modules for EmpCodigo and appends a blank entry with description "" and code 0,
    ''' which means "any module". It then binds the list and selects that entry. i is set to the row
    ''' count plus one before the Add, so i - 1 indexes the new row. For example, with 4 modules i
    ''' becomes 5 and the new row sits at index 4.
    ''' </summary>
    Private Sub CargarComboBox1()
        ds1 = WelriTix.Modulos(EmpCodigo)
        i = ds1.Tables("Table").Rows.Count + 1
        newRow1 = ds1.Tables("Table").NewRow()
        ds1.Tables("Table").Rows.Add(newRow1)
        ds1.Tables("Table").Rows(i - 1).Item("DESMODULO") = ""
        ds1.Tables("Table").Rows(i - 1).Item("CODMODULO") = 0

        ' The data source is the whole DataSet, so the display and value members need the "Table."
        ' prefix to reach the columns.
        FlatComboBox1.DataSource = ds1
        FlatComboBox1.DisplayMember = "Table.DESMODULO"
        FlatComboBox1.ValueMember = "Table.CODMODULO"
        ' The blank row was appended last, so the final item is always the "any module" entry.
        FlatComboBox1.SelectedIndex = FlatComboBox1.Items.Count - 1

    End Sub

End Class
End Namespace
