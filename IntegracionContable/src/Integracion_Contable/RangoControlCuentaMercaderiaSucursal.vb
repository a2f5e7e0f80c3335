' Windows Forms dialog that collects a range of product barcodes and a with/without/both
' accounting-account choice, then runs a product report over that range. On load it restyles the
' form's direct child controls from Principal settings, clears the inputs, sets captions, and
' restores window state and gradient colours from ElriVo.xml; closing writes those three settings
' back. Typing an asterisk in either range box opens a product lookup whose choice comes back
' through the shared Campo_* values. Pressing Mostrar runs Validaciones, then ArmarCondicion fills
' condiciones, and only then InformeProductos is called.
Imports Funcion
Imports System.Drawing.Drawing2D
Namespace Integracion_Contable
Partial Public Class RangoControlCuentaMercaderiaSucursal
    Inherits System.Windows.Forms.Form
    Private TalnoTec As New TalnoTec.Informes
    ''' <summary>
    ''' Used by both Validated handlers to fetch a product description by barcode.
    ''' </summary>
    Private sentFuncion As New Funcion.Funcion
    ''' <summary>
    ''' Rebuilt from scratch by ArmarCondicion on every successful Mostrar click; each clause begins
    ''' with "AND " and ends with a space, and the string stays empty when both range boxes are
    ''' blank.
    ''' </summary>
    Dim condiciones As String = ""
    Dim ann As New Funcion.Sistema
    Dim CargarDatos As Boolean = True
    Dim ds As New DataSet
    Dim DsMover As New DataSet
    ''' <summary>
    ''' Colour names that are set only in ColorChanged and are read by Productos_Closing.
    ''' </summary>
    Private Color1, Color2 As String


    ''' <summary>
    ''' Keeps the colour names that Productos_Closing writes back to ElriVo.xml. Configuraciones
    ''' reads them again through Color.FromName.
    ''' </summary>
    Private Sub ColorChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TopLeftColor.ColorChanged, BottomRightColor.ColorChanged
        ' Repainting first makes OnPaintBackground draw the gradient with the newly chosen
        ' colours.
        Me.Refresh()
        Color1 = TopLeftColor.Color.Name.ToString
        Color2 = BottomRightColor.Color.Name.ToString

    End Sub
    ''' <summary>
    ''' Fills the whole client area with a diagonal gradient from TopLeftColor to BottomRightColor.
    ''' Any exception is caught and the background is simply left unpainted; for example,
    ''' LinearGradientBrush rejects a rectangle of zero width or height, as a minimised form has.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal e As PaintEventArgs)

        Dim br As Brush = Nothing

        Try

            br = New LinearGradientBrush(ClientRectangle, TopLeftColor.Color, BottomRightColor.Color, LinearGradientMode.ForwardDiagonal)
            e.Graphics.FillRectangle(br, ClientRectangle)

        Catch

        Finally

            ' Disposing in Finally frees the brush's GDI resources even when FillRectangle throws.
            If br IsNot Nothing Then br.Dispose()

        End Try

    End Sub
    ''' <summary>
    ''' The gradient is stretched over ClientRectangle, so every size change needs a full repaint.
    ''' </summary>
    Private Sub Productos_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        Me.Refresh()

    End Sub
    ''' <summary>
    ''' Reads ElriVo.xml from the folder of the running assembly. Under configuration/Usuario, each
    ''' "add" node needs both "key" and "value" attributes. A missing file, section or attribute
    ''' makes this throw.
    ''' </summary>
    Sub Configuraciones()

        Dim ensamblado As Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly()
        Dim clase As String = ensamblado.Location
        Dim ff As String = clase
        ff = IO.Path.GetDirectoryName(clase)
        ' The settings file sits next to the running assembly, not in the current working
        ' directory.
        Dim fic As New IO.FileInfo(ff + "\ElriVo.xml")
        Dim doc As New Xml.XmlDocument
        doc.Load(fic.FullName)
        'Seleccionamos todos los nodos del fichero de configuración
        Dim unNodo As Xml.XmlNode
        For Each unNodo In doc("configuration")("Usuario")
            If unNodo.Name = "add" Then
                ' A value of "1" maximises the form; any other value gives the Normal state.
                If unNodo.Attributes.GetNamedItem("key").Value = "InformeProductos" Then
                    If unNodo.Attributes.GetNamedItem("value").Value = "1" Then
                        Me.WindowState = FormWindowState.Maximized
                    Else
                        Me.WindowState = FormWindowState.Normal
                    End If
                End If
                If unNodo.Attributes.GetNamedItem("key").Value = "InformeProductosColor1" Then
                    TopLeftColor.Color = System.Drawing.Color.FromName(unNodo.Attributes.GetNamedItem("value").Value.ToString)
                End If
                If unNodo.Attributes.GetNamedItem("key").Value = "InformeProductosColor2" Then
                    BottomRightColor.Color = System.Drawing.Color.FromName(unNodo.Attributes.GetNamedItem("value").Value.ToString)
                End If

            End If
        Next
    End Sub
    ''' <summary>
    ''' Writes the same three keys that Configuraciones reads. Only "add" nodes already present are
    ''' updated and no new ones are created, then the whole file is saved over the original.
    ''' </summary>
    Private Sub Productos_Closing(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing

        Dim ensamblado As Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly()
        Dim clase As String = ensamblado.Location
        Dim ff As String = clase
        ff = IO.Path.GetDirectoryName(clase)
        Dim fic As New IO.FileInfo(ff + "\ElriVo.xml")
        Dim doc As New Xml.XmlDocument
        doc.Load(fic.FullName)
        'Seleccionamos todos los nodos del fichero de configuración
        Dim unNodo As Xml.XmlNode
        For Each unNodo In doc("configuration")("Usuario")
            If unNodo.Name = "add" Then
                If unNodo.Attributes.GetNamedItem("key").Value = "InformeProductos" Then
                    ' A minimised form is stored as "0", the same as a normal one.
                    If Me.WindowState = FormWindowState.Maximized Then
                        unNodo.Attributes.GetNamedItem("value").Value = "1"
                    Else
                        unNodo.Attributes.GetNamedItem("value").Value = "0"
                    End If
                End If
                If unNodo.Attributes.GetNamedItem("key").Value = "InformeProductosColor1" Then
                    unNodo.Attributes.GetNamedItem("value").Value = Color1
                End If
                If unNodo.Attributes.GetNamedItem("key").Value = "InformeProductosColor2" Then
                    unNodo.Attributes.GetNamedItem("value").Value = Color2
                End If
            End If
        Next
        doc.Save(fic.FullName)
    End Sub

    ''' <summary>
    ''' Walks only the direct children of elControl without recursion, so controls inside a GroupBox
    ''' or panel are neither restyled nor given the Escape handler.
    ''' </summary>
    Private Sub AsignarEventos(ByVal elControl As System.Windows.Forms.Control)

        Dim lafuncion As New Funcion.Funcion
        ' Each size is the Principal value plus a quarter point; for example, 8 becomes 8.25
        ' points.
        Dim Tamano1 As Single = CDbl(Principal.TAMANO1) + 0.25
        Dim Tamano2 As Single = CDbl(Principal.TAMANO2) + 0.25
        Dim Tamano3 As Single = CDbl(Principal.TAMANO3) + 0.25
        Dim Tamano4 As Single = CDbl(Principal.TAMANO4) + 0.25
        For Each ctrl As System.Windows.Forms.Control In elControl.Controls

            ' Each direct child gets Salir, so Escape closes the form from whichever of them has
            ' focus.
            AddHandler ctrl.KeyPress, AddressOf Me.Salir
            'asignar eventos

            '1.Cambiar tipo de letra a todos los textbox
            If ctrl.GetType.Name = "TextBox" Or ctrl.GetType.Name = "RadioButton" Or ctrl.GetType.Name = "TxtConta" Or ctrl.GetType.Name = "ComboBox" Then
                ctrl.Font = New Font("Microsoft Sans Serif", Tamano1, FontStyle.Regular, GraphicsUnit.Point, CType(0, Byte))
                ' The foreground colour is built from the red, green and blue parts that the
                ' Funcion helper extracts from the configured colour value.
                ctrl.ForeColor = System.Drawing.Color.FromArgb(lafuncion.ColorRed(Principal.CONCOLOR1), lafuncion.ColorGreen(Principal.CONCOLOR1), lafuncion.ColorBlue(Principal.CONCOLOR1))
            End If

            '2.Cambiar tipo de letra a todas las etiquetas label

            If ctrl.GetType.Name = "Label" Or ctrl.GetType.Name = "GroupBox" Then
                ctrl.Font = New Font("Microsoft Sans Serif", Tamano2, FontStyle.Regular, GraphicsUnit.Point, CType(0, Byte))
                ctrl.ForeColor = System.Drawing.Color.FromArgb(lafuncion.ColorRed(Principal.CONCOLOR2), lafuncion.ColorGreen(Principal.CONCOLOR2), lafuncion.ColorBlue(Principal.CONCOLOR2))

            End If


            '5.Cambiar tipo de letra a CheckBox
            If ctrl.GetType.Name = "CheckBox" Then
                ctrl.Font = New Font("Microsoft Sans Serif", Tamano1, FontStyle.Regular, GraphicsUnit.Point, CType(0, Byte))
                ctrl.ForeColor = System.Drawing.Color.FromArgb(lafuncion.ColorRed(Principal.CONCOLOR4), lafuncion.ColorGreen(Principal.CONCOLOR4), lafuncion.ColorBlue(Principal.CONCOLOR4))

            End If

            '4.Cambiar tipo de letra a todas los botones de comando
            If ctrl.GetType.Name = "Button" Then

                ctrl.Font = New Font("Microsoft Sans Serif", Tamano3, FontStyle.Regular, GraphicsUnit.Point, CType(0, Byte))
                ctrl.ForeColor = System.Drawing.Color.FromArgb(lafuncion.ColorRed(Principal.CONCOLOR3), lafuncion.ColorGreen(Principal.CONCOLOR3), lafuncion.ColorBlue(Principal.CONCOLOR3))

            End If


        Next

    End Sub
    Private Sub Salir(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)

        ' ASCII 27 is the Escape key.
        Dim KeyAscii As Short = Asc(e.KeyChar)
        If KeyAscii = 27 Then Me.Close()

    End Sub
    ''' <summary>
    ''' Configures WinPopup1 to appear on its own with the given text and then fade out
    ''' automatically at speed 25.
    ''' </summary>
    Sub Mensaje(ByVal mensaje_desplegar As String)

        WinPopup1.WinPopupTitulo = "ElriVo"
        WinPopup1.WinPopupMensaje = mensaje_desplegar
        WinPopup1.WinPopupAutoHide = True
        WinPopup1.WinPopupGosthSpeed = 25
        WinPopup1.WinPopupAutoShow = True
        WinPopup1.WinPopupGosth = True

    End Sub

    ''' <summary>
    ''' Resets the form to "Ambos" with an empty range. Checking CheckBox3 fires its CheckedChanged
    ''' handler, which also clears the other two boxes.
    ''' </summary>
    Sub Limpiar()

        TextBox1.Text = ""
        TextBox2.Text = ""
        Label18.Text = ""
        Label30.Text = ""
        CheckBox1.Checked = False
        CheckBox2.Checked = False
        CheckBox3.Checked = True
        ' Clearing the shared lookup key means a stale selection from an earlier search cannot be
        ' read back into a range box.
        Campo_clave_tablas = 0
        TextBox1.Focus()


    End Sub

    Sub texto()

        Label1.Text = "Desde Producto*"
        Label42.Text = "Hasta Producto*"

        CheckBox1.Text = "Con Cuenta Contable"
        CheckBox2.Text = "Sin Cuenta Contable"
        CheckBox3.Text = "Ambos"

        cmdMostrar.Text = "&Mostrar"
        Tool.SetToolTip(Me.cmdMostrar, "Muestra el Informe")
        cmdLimpiar.Text = "&Limpiar"
        Tool.SetToolTip(Me.cmdLimpiar, "Limpia todos los criterios de seleccion")

    End Sub
    ''' <summary>
    ''' The order matters: styling and captions come first, and Configuraciones runs last so the
    ''' saved window state and gradient colours override the defaults.
    ''' </summary>
    Private Sub InformeProductos_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        AsignarEventos(Me)
        Limpiar()
        texto()
        'Establecer el color al formulario
        Configuraciones()
        cmdMostrar.Focus()
    End Sub
    ''' <summary>
    ''' Enter (13) moves focus to the upper bound, and an asterisk (42) opens the product search
    ''' instead of being typed.
    ''' </summary>
    Private Sub TextBox1_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox1.KeyPress
        Dim KeyAscii As Short = Asc(e.KeyChar)
        If KeyAscii = 13 Then TextBox2.Focus()
        If KeyAscii = 42 Then

            ' After the search, Campo_clave_tablas holds the chosen key, or 0 when nothing was
            ' picked.
            Buscar_Tabla("PRODUCTOS", "DESPRODUCTO", "CODPRODUCTO", "CODIGOBARRA", "Buscar Productos", "", "", "", "", "", "", "", "", "", "", "", "")
            If Campo_clave_tablas = 0 Then
                TextBox1.Tag = 0
                TextBox1.Text = ""
                Label18.Text = ""
            Else
                ' The Tag keeps the internal key, while the visible text gets the number that
                ' ArmarCondicion compares against CODIGOBARRA.
                TextBox1.Tag = Campo_clave_tablas
                TextBox1.Text = Campo_numero_tablas
                Label18.Text = Campo_descripcion_tablas
            End If
            ' Zeroing the key code marks the event as handled, so the asterisk never reaches the
            ' text box.
            KeyAscii = 0
        End If
        If KeyAscii = 0 Then e.Handled = True
    End Sub
    ''' <summary>
    ''' Same lookup as TextBox1_KeyPress, but it fills the upper bound and Label30, and Enter moves
    ''' focus to Mostrar.
    ''' </summary>
    Private Sub TextBox2_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox2.KeyPress
        Dim KeyAscii As Short = Asc(e.KeyChar)
        If KeyAscii = 13 Then cmdMostrar.Focus()
        If KeyAscii = 42 Then
            Buscar_Tabla("PRODUCTOS", "DESPRODUCTO", "CODPRODUCTO", "CODIGOBARRA", "Buscar Productos", "", "", "", "", "", "", "", "", "", "", "", "")
            If Campo_clave_tablas = 0 Then
                TextBox2.Tag = 0
                TextBox2.Text = ""
                Label30.Text = ""
            Else
                TextBox2.Tag = Campo_clave_tablas
                TextBox2.Text = Campo_numero_tablas
                Label30.Text = Campo_descripcion_tablas
            End If
            KeyAscii = 0
        End If
        If KeyAscii = 0 Then e.Handled = True
    End Sub
    ''' <summary>
    ''' Up and Down arrows move between the two range boxes; Up on the first box leaves focus where
    ''' it is.
    ''' </summary>
    Private Sub TextBox1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) _
    Handles TextBox1.KeyDown

        'Si es flecha arriba
        Select Case e.KeyCode
            Case Keys.Up
                TextBox1.Focus()
            Case Keys.Down
                TextBox2.Focus()
        End Select

    End Sub
    ''' <summary>
    ''' Down on the second box leaves focus where it is.
    ''' </summary>
    Private Sub TextBox2_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) _
    Handles TextBox2.KeyDown

        'Si es flecha arriba
        Select Case e.KeyCode
            Case Keys.Up
                TextBox1.Focus()
            Case Keys.Down
                TextBox2.Focus()
        End Select

    End Sub
    Private Sub cmdLimpiar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdLimpiar.Click
        Limpiar()
    End Sub
    ''' <summary>
    ''' condiciones is only rebuilt once validation passes, so a rejected range never produces a
    ''' report.
    ''' </summary>
    Private Sub cmdMostrar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdMostrar.Click

        If Validaciones() Then
            ArmarCondicion()
            InformeProductos()
        End If
    End Sub


    ''' <summary>
    ''' Builds one of three barcode filters, depending on which bounds are filled. For example,
    ''' "100" and an empty upper bound give "AND P.CODIGOBARRA &gt;= '100' ". Single quotes are
    ''' doubled, so O'B becomes 'O''B'.
    ''' </summary>
    Private Sub ArmarCondicion()

        condiciones = ""
        If TextBox1.Text.Trim.Length <> 0 And TextBox2.Text.Trim.Length <> 0 Then
            condiciones = condiciones & "AND P.CODIGOBARRA >= '" & TextBox1.Text.Trim.Replace("'", "''") & "' AND P.CODIGOBARRA <= '" & TextBox2.Text.Trim.Replace("'", "''") & "' "
        End If
        If TextBox1.Text.Trim.Length <> 0 And TextBox2.Text.Trim.Length = 0 Then
            condiciones = condiciones & "AND P.CODIGOBARRA >= '" & TextBox1.Text.Trim.Replace("'", "''") & "' "
        End If
        If TextBox1.Text.Trim.Length = 0 And TextBox2.Text.Trim.Length <> 0 Then
            condiciones = condiciones & "AND P.CODIGOBARRA <= '" & TextBox2.Text.Trim.Replace("'", "''") & "' "
        End If

    End Sub

    ''' <summary>
    ''' Compares the bounds as strings, not numbers; for example, "9" &gt; "10" is True, so a range
    ''' from 9 to 10 is rejected with a message and focus moves to the upper bound.
    ''' </summary>
    Function Validaciones() As Boolean

        If TextBox1.Text.Trim.Length <> 0 And TextBox2.Text.Trim.Length <> 0 Then
            If (TextBox1.Text > TextBox2.Text) Then
                Mensaje("El Hasta no puede ser menor al desde. Favor Verifique....")
                TextBox2.Focus()
                Return False
            End If
        End If
        Return True

    End Function


    Private Sub TextBox1_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox1.Validated

        If TextBox1.Text.Trim().Length > 0 Then
            ' Looks up DESPRODUCTO in PRODUCTOS by barcode for the current company,
            ' Principal.EmpCodigo. A result of "0" is treated as not found and blanked.
            Label18.Text = sentFuncion.Descripcion_Tabla("DESPRODUCTO", "PRODUCTOS", "CODIGOBARRA", TextBox1.Text, Principal.EmpCodigo)
            If Label18.Text = "0" Then
                Label18.Text = ""
            End If
        Else
            Label18.Text = ""
        End If

    End Sub
    Private Sub TextBoX2_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox2.Validated

        If TextBox2.Text.Trim().Length > 0 Then
            ' Same lookup as TextBox1_Validated, but for the upper bound's description label.
            Label30.Text = sentFuncion.Descripcion_Tabla("DESPRODUCTO", "PRODUCTOS", "CODIGOBARRA", TextBox2.Text, Principal.EmpCodigo)
            If Label30.Text = "0" Then
                Label30.Text = ""
            End If
        Else
            Label30.Text = ""
        End If

    End Sub
    ''' <summary>
    ''' The three check boxes behave like a radio group: checking one clears the other two, but
    ''' unchecking one can leave all three clear.
    ''' </summary>
    Private Sub CheckBox1_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBox1.CheckedChanged
        If CheckBox1.Checked = True Then
            CheckBox2.Checked = False
            CheckBox3.Checked = False
        End If
    End Sub
    Private Sub CheckBox2_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBox2.CheckedChanged
        If CheckBox2.Checked = True Then
            CheckBox1.Checked = False
            CheckBox3.Checked = False
        End If
    End Sub
    Private Sub CheckBox3_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBox3.CheckedChanged
        If CheckBox3.Checked = True Then
            CheckBox1.Checked = False
            CheckBox2.Checked = False
        End If
    End Sub

    Private Sub TextBox1_TextChanged(sender As Object, e As EventArgs) Handles TextBox1.TextChanged

    End Sub
End Class
End Namespace
