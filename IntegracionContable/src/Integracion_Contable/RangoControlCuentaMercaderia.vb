' Windows form that takes a range of product barcodes, turns it into a SQL condition fragment and
' shows the product account report with it. On load it styles the direct child controls, resets
' the inputs, sets the captions, and restores the window state and gradient colours from
' ElriVo.xml beside the executing assembly. On closing it writes those settings back. Typing '*'
' in either range box opens a product search whose result comes back through the shared Campo_
' values. Mostrar runs Validaciones and then ArmarCondicion, which fills the condiciones field
' that the report call reads, so that order must hold.
Namespace Integracion_Contable
Public Class RangoControlCuentaMercaderia
    Dim TalnoTec As New TalnoTec.Informes
    Dim sentFuncion As New Funcion.Funcion
    ''' <summary>
    ''' Filled by ArmarCondicion and read by InformeProductos. It is rebuilt from empty on every
    ''' Mostrar click, so no fragment carries over between reports.
    ''' </summary>
    Dim condiciones As String = ""
    Dim ann As New Funcion.Sistema
    Dim CargarDatos As Boolean = True
    Dim ds As New DataSet
    Dim DsMover As New DataSet

    ''' <summary>
    ''' Colour names last chosen in the pickers, set by ColorChanged. Productos_Closing writes
    ''' these, not the pickers, into the InformeProductosColor keys.
    ''' </summary>
    Dim Color1 As String
    Dim Color2 As String

    Private Sub ColorChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TopLeftColor.ColorChanged, BottomRightColor.ColorChanged
        ' Refresh repaints the background with the new colours. The colour names are kept here
        ' because Closing writes Color1 and Color2, not the pickers, back to ElriVo.xml.
        Me.Refresh()
        Color1 = TopLeftColor.Color.Name.ToString
        Color2 = BottomRightColor.Color.Name.ToString
    End Sub

    ''' <summary>
    ''' Paints a diagonal gradient from TopLeftColor at the top left to BottomRightColor at the
    ''' bottom right. When the client area has zero width or height, as when minimized, the gradient
    ''' brush constructor throws. The empty Catch then skips painting, and Finally disposes any
    ''' brush that was created.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal e As _
 System.Windows.Forms.PaintEventArgs)
        Dim brush As Drawing.Brush
        Try
            brush = New Drawing2D.LinearGradientBrush(ClientRectangle, TopLeftColor.Color, BottomRightColor.Color, Drawing2D.LinearGradientMode.ForwardDiagonal)
            e.Graphics.FillRectangle(brush, ClientRectangle)
        Catch
        Finally
            If Not (brush Is Nothing) Then
                brush.Dispose()
            End If
        End Try
    End Sub
    ''' <summary>
    ''' The gradient is computed from ClientRectangle, so a full repaint on resize stretches it over
    ''' the new size instead of leaving stale bands.
    ''' </summary>
    Private Sub Productos_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        Me.Refresh()
    End Sub
    Sub Configuraciones()
        '//////////////////////////////////////////////////////
        'Abre el Archivo XML que contiene las configuraciones //
        ' Para el sistema, en el directorio principal         //
        '//////////////////////////////////////////////////////
        Dim drinfo As System.IO.DirectoryInfo
        Dim rchivoInfo As System.IO.FileInfo
        Dim rutaArchivoXML As String
        Dim Actual As Reflection.Assembly
        Dim Ensamblado As String
        'Abre el XML
        Actual = System.Reflection.Assembly.GetExecutingAssembly()
        Ensamblado = Actual.Location
        rutaArchivoXML = Ensamblado
        rutaArchivoXML = System.IO.Path.GetDirectoryName(Ensamblado)
        rchivoInfo = New System.IO.FileInfo(rutaArchivoXML & "\ElriVo.xml")
        '
        Dim xmlDoc As New System.Xml.XmlDocument
        xmlDoc.Load(rchivoInfo.FullName)
        Dim nodo As System.Xml.XmlNode
        ' Reads configuration/Usuario/add elements by key and value. A key that is absent leaves
        ' the designer default, and a value of "1" for InformeProductos means maximized.
        ' ElriVo.xml must sit next to the executing assembly, or Load throws and the form does
        ' not finish loading.
        For Each nodo In xmlDoc.Item("configuration").Item("Usuario")
            If nodo.Name = "add" Then
                Select Case nodo.Attributes.GetNamedItem("key").Value
                    Case "InformeProductos"
                        If nodo.Attributes.GetNamedItem("value").Value = "1" Then
                            Me.WindowState = FormWindowState.Maximized
                        Else
                            Me.WindowState = FormWindowState.Normal
                        End If
                    Case "InformeProductosColor1"
                        TopLeftColor.Color = Drawing.Color.FromName(nodo.Attributes.GetNamedItem("value").Value.ToString)
                    Case "InformeProductosColor2"
                        BottomRightColor.Color = Drawing.Color.FromName(nodo.Attributes.GetNamedItem("value").Value.ToString)
                End Select
            End If
        Next
    End Sub
    ''' <summary>
    ''' Rewrites only the three keys that Configuraciones reads, then saves over the same file. A
    ''' key that is missing from the Usuario element is not added. A missing file throws here, while
    ''' the form is closing. Window state is saved as "1" only when maximized. A minimized form is
    ''' saved as "0" and reopens normal.
    ''' </summary>
    Private Sub Productos_Closing(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        '//////////////////////////////////////////////////////
        'Abre el Archivo XML que contiene las configuraciones //
        ' Para el sistema, en el directorio principal         //
        '//////////////////////////////////////////////////////
        Dim drinfo As System.IO.DirectoryInfo
        Dim rchivoInfo As System.IO.FileInfo
        Dim rutaArchivoXML As String
        Dim Actual As Reflection.Assembly
        Dim Ensamblado As String
        'Abre el XML
        Actual = System.Reflection.Assembly.GetExecutingAssembly()
        Ensamblado = Actual.Location
        rutaArchivoXML = Ensamblado
        rutaArchivoXML = System.IO.Path.GetDirectoryName(Ensamblado)
        rchivoInfo = New System.IO.FileInfo(rutaArchivoXML & "\ElriVo.xml")
        '
        Dim xmlDoc As New System.Xml.XmlDocument
        xmlDoc.Load(rchivoInfo.FullName)
        Dim nodo As System.Xml.XmlNode
        For Each nodo In xmlDoc.Item("configuration").Item("Usuario")
            If nodo.Name = "add" Then
                Select Case nodo.Attributes.GetNamedItem("key").Value
                    Case "InformeProductos"
                        If WindowState = FormWindowState.Maximized Then
                            nodo.Attributes.GetNamedItem("value").Value = "1"
                        Else
                            nodo.Attributes.GetNamedItem("value").Value = "0"
                        End If

                    Case "InformeProductosColor1"
                        nodo.Attributes.GetNamedItem("value").Value = Color1
                    Case "InformeProductosColor2"
                        nodo.Attributes.GetNamedItem("value").Value = Color2
                End Select
            End If
        Next
        xmlDoc.Save(rchivoInfo.FullName)

    End Sub
    ''' <summary>
    ''' Walks only the direct children of elControl, with no recursion, so controls inside a
    ''' GroupBox or panel get neither the Escape handler nor the styling. Types are matched by their
    ''' exact class name, so a subclass with another name is skipped.
    ''' </summary>
    Private Sub AsignarEventos(ByVal elControl As System.Windows.Forms.Control)
        Dim Funcion As New Funcion.Funcion
        Dim Tamano1, Tamano2, Tamano3, Tamano4 As Single
        ' Each size is the shared Principal value plus a quarter point. For example, 8 gives a
        ' font of 8.25 points.
        Tamano1 = CType(Principal.TAMANO1 + 0.25, Single)
        Tamano2 = CType(Principal.TAMANO2 + 0.25, Single)
        Tamano3 = CType(Principal.TAMANO3 + 0.25, Single)
        Tamano4 = CType(Principal.TAMANO4 + 0.25, Single)
        Dim miControl As System.Windows.Forms.Control

        For Each miControl In elControl.Controls
            ' Every direct child closes the form on Escape. TextBox1 and TextBox2 also keep their
            ' own KeyPress handlers, which run as well.
            AddHandler miControl.KeyPress, AddressOf Salir
            If miControl.GetType.Name = "TextBox" Or miControl.GetType.Name = "RadioButton" Or miControl.GetType.Name = "TxtConta" Or miControl.GetType.Name = "ComboBox" Then
                miControl.Font = New Font("Microsoft Sans Serif", Tamano1, FontStyle.Regular, GraphicsUnit.Point, CType(0, Byte))
                miControl.ForeColor = Color.FromArgb(Funcion.ColorRed(CONCOLOR1), Funcion.ColorGreen(CONCOLOR1), Funcion.ColorBlue(CONCOLOR1))
            End If
            If miControl.GetType.Name = "Label" Or miControl.GetType.Name = "GroupBox" Then
                miControl.Font = New Font("Microsoft Sans Serif", Tamano2, FontStyle.Regular, GraphicsUnit.Point, CType(0, Byte))
                miControl.ForeColor = Color.FromArgb(Funcion.ColorRed(CONCOLOR2), Funcion.ColorGreen(CONCOLOR2), Funcion.ColorBlue(CONCOLOR2))
            End If
            If miControl.GetType.Name = "CheckBox" Then
                miControl.Font = New Font("Microsoft Sans Serif", Tamano1, FontStyle.Regular, GraphicsUnit.Point, CType(0, Byte))
                miControl.ForeColor = Color.FromArgb(Funcion.ColorRed(CONCOLOR4), Funcion.ColorGreen(CONCOLOR4), Funcion.ColorBlue(CONCOLOR4))
            End If
            If miControl.GetType.Name = "Button" Then
                miControl.Font = New Font("Microsoft Sans Serif", Tamano3, FontStyle.Regular, GraphicsUnit.Point, CType(0, Byte))
                miControl.ForeColor = Color.FromArgb(Funcion.ColorRed(CONCOLOR3), Funcion.ColorGreen(CONCOLOR3), Funcion.ColorBlue(CONCOLOR3))
            End If
        Next

    End Sub
    Private Sub Salir(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)
        Dim tecla As Int16
        tecla = Asc(e.KeyChar)
        ' Character code 27 is Escape.
        If tecla = 27 Then Me.Close()
    End Sub
    ''' <summary>
    ''' Shows the text in the popup with the program's title. The popup hides itself, fading at the
    ''' given speed.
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
    ''' Resets the range boxes, their description labels and the shared search key. Checking
    ''' CheckBox3 fires its CheckedChanged handler, which unchecks the other two.
    ''' </summary>
    Sub Limpiar()
        TextBox1.Text = ""
        TextBox2.Text = ""
        Label18.Text = ""
        Label30.Text = ""
        CheckBox1.Checked = False
        CheckBox2.Checked = False
        CheckBox3.Checked = True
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
        Tool.SetToolTip(cmdMostrar, "Muestra el Informe")
        cmdLimpiar.Text = "&Limpiar"
        Tool.SetToolTip(cmdLimpiar, "Limpia todos los criterios de seleccion")
    End Sub
    ''' <summary>
    ''' Order matters. Styling runs before the captions and saved settings are applied.
    ''' cmdMostrar.Focus comes last, so it replaces the TextBox1 focus set in Limpiar.
    ''' </summary>
    Private Sub InformeProductos_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        AsignarEventos(Me)
        Limpiar()
        texto()
        Configuraciones()
        cmdMostrar.Focus()
    End Sub
    ''' <summary>
    ''' Enter moves to TextBox2. '*' opens the product search. Buscar_Tabla leaves its result in the
    ''' shared Campo_ values, and a key of 0 is treated as no selection and clears the box.
    ''' Otherwise the key goes to Tag, the number to Text and the description to Label18.
    ''' </summary>
    Private Sub TextBox1_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox1.KeyPress
        Dim Tecla As Int16
        Tecla = Asc(e.KeyChar)
        If Tecla = 13 Then TextBox2.Focus()
        If Tecla = 42 Then
            Buscar_Tabla("PRODUCTOS", "DESPRODUCTO", "CODPRODUCTO", "CODIGOBARRA", "Buscar Productos", "", "", "", "", "", "", "", "", "", "", "", "")
            If Campo_clave_tablas = 0 Then
                TextBox1.Tag = 0
                TextBox1.Text = ""
                Label18.Text = ""
            Else
                TextBox1.Tag = Campo_clave_tablas
                TextBox1.Text = Campo_numero_tablas
                Label18.Text = Campo_descripcion_tablas
            End If
            ' Zeroing the code marks the key handled, so the '*' itself is never typed into the
            ' box.
            Tecla = 0
        End If
        If Tecla = 0 Then e.Handled = True
    End Sub
    ''' <summary>
    ''' Same pattern as TextBox1. Enter moves to the Mostrar button, and the search result fills
    ''' TextBox2, its Tag and Label30.
    ''' </summary>
    Private Sub TextBox2_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox2.KeyPress
        Dim Tecla As Int16
        Tecla = Asc(e.KeyChar)
        If Tecla = 13 Then cmdMostrar.Focus()
        If Tecla = 42 Then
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
            Tecla = 0
        End If
        If Tecla = 0 Then e.Handled = True
    End Sub
    ''' <summary>
    ''' Up and Down move between the two range boxes. Both handlers use the same mapping, so Up
    ''' always lands on TextBox1 and Down always lands on TextBox2.
    ''' </summary>
    Private Sub TextBox1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox1.KeyDown
        Select Case e.KeyCode
            Case Keys.Up
                TextBox1.Focus()
            Case Keys.Down
                TextBox2.Focus()
        End Select
    End Sub
    Private Sub TextBox2_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox2.KeyDown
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
    Private Sub cmdMostrar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdMostrar.Click
        If Validaciones() = True Then
            Call ArmarCondicion()
            InformeProductos()
        End If

    End Sub
    ''' <summary>
    ''' Passes the path of DsBalance.xsd in the application folder, the company code and name, the
    ''' condition built by ArmarCondicion and the PRODUCTO values. The result of that call is handed
    ''' to MostrarInforme with a new report instance.
    ''' </summary>
    Private Sub InformeProductos()
        MostrarInforme(New Reportes.infProductosCuentaContable, TalnoTec.InfProductosCuentaContable(ann.AppPath(False) & "\DsBalance.xsd", EmpCodigo, EmpDescripcion, condiciones, PRODUCTO1, PRODUCTO2, PRODUCTO3))
    End Sub
    ''' <summary>
    ''' At most one of the three branches matches, because they test the empty and non-empty
    ''' combinations of the trimmed boxes. Both empty gives "". Each fragment starts with AND and
    ''' ends with a space. Single quotes are doubled inside the literal. For example, From O'X with
    ''' an empty To gives AND P.CODIGOBARRA &gt;= 'O''X' followed by a space.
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
    ''' Checks the order only when both boxes are filled. The comparison is on the untrimmed text as
    ''' strings, not as numbers. For example, From "200" and To "30" passes, because '2' sorts
    ''' before '3'. From "9" and To "10" is rejected.
    ''' </summary>
    Function Validaciones() As Boolean
        If TextBox1.Text.Trim.Length <> 0 And TextBox2.Text.Trim.Length <> 0 Then
            If TextBox1.Text > TextBox2.Text Then
                Mensaje("El Hasta no puede ser menor al desde. Favor Verifique....")
                TextBox2.Focus()
                Return False
            End If
        End If
        Return True
    End Function
    ''' <summary>
    ''' On leaving a box, looks up the product description by barcode for the current company. A
    ''' result of "0" is shown as blank, and so is an empty box.
    ''' </summary>
    Private Sub TextBox1_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox1.Validated
        If TextBox1.Text.Trim.Length > 0 Then
            Label18.Text = sentFuncion.Descripcion_Tabla("DESPRODUCTO", "PRODUCTOS", "CODIGOBARRA", TextBox1.Text, EmpCodigo)
            If Label18.Text = "0" Then Label18.Text = ""
        Else : Label18.Text = ""
        End If
    End Sub
    Private Sub TextBoX2_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox2.Validated
        If TextBox2.Text.Trim.Length > 0 Then
            Label30.Text = sentFuncion.Descripcion_Tabla("DESPRODUCTO", "PRODUCTOS", "CODIGOBARRA", TextBox2.Text, EmpCodigo)
            If Label30.Text = "0" Then Label30.Text = ""
        Else : Label30.Text = ""
        End If
    End Sub

    ''' <summary>
    ''' Checking any one of the three boxes unchecks the other two. Unchecking does nothing, so all
    ''' three can end up unchecked. The handlers they trigger only act on a True value, so there is
    ''' no loop.
    ''' </summary>
    Private Sub CheckBox1_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBox1.CheckedChanged
        If CheckBox1.Checked = True Then
            CheckBox2.Checked = False
            CheckBox3.Checked = False
        End If
    End Sub

    Private Sub CheckBox2_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBox2.CheckedChanged
        If CheckBox2.Checked = True Then
            CheckBox1.Checked = False
            CheckBox3.Checked = False
        End If
    End Sub

    Private Sub CheckBox3_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckBox3.CheckedChanged
        If CheckBox3.Checked = True Then
            CheckBox1.Checked = False
            CheckBox2.Checked = False
        End If
    End Sub

    Private Sub TextBox1_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox1.TextChanged

    End Sub
End Class
End Namespace
