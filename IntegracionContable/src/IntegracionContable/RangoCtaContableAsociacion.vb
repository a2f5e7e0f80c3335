' Gathers optional from/to ranges for association number, department, city, zone and entry date,
' plus filters on whether an association's six accounting-account columns are null and a sort
' choice, then turns them into SQL filter and sort fragments for a Crystal report shown in a new
' viewer window. On load the captions and Escape handler are set, the fields are reset and the
' window state and gradient colours are read from ElriVo.xml beside the executing assembly; on
' closing the same keys are written back. The fields condicion, orden and tipo carry state from
' ArmarCondicion and ArmarOrden into infRangoAsociacion, so cmdMostrar_Click must call them in
' that order. Enter, Up and Down keys move focus along one fixed chain of controls, and '*' opens
' lookups.
Imports System.Xml
Namespace IntegracionContable
Public Class RangoCtaContableAsociacion

    Dim newRow1 As DataRow
    Dim i As Integer
    ''' <summary>
    ''' Sort mode handed to the report: 0 when "Orden Alfabético" is chosen, 1 otherwise; set by
    ''' ArmarOrden.
    ''' </summary>
    Dim tipo As Integer
    ''' <summary>
    ''' SQL filter text rebuilt by ArmarCondicion on every Mostrar click; each clause opens with
    ''' "AND", so it continues a condition rather than starting one.
    ''' </summary>
    Dim condicion As String
    ''' <summary>
    ''' Sort fragment rebuilt by ArmarOrden; it starts with ", " so it extends an existing column
    ''' list, and stays empty when no combo item matches.
    ''' </summary>
    Dim orden As String
    ''' <summary>
    ''' Colour names kept in step by ColorChanged so that _Closing can write them to ElriVo.xml
    ''' under the keys &lt;form name&gt;Color1 and &lt;form name&gt;Color2.
    ''' </summary>
    Dim Color1 As String
    Dim Color2 As String

    'colores del fondo del formulario
    Private Sub ColorChanged(ByVal sender As Object, _
     ByVal e As System.EventArgs) Handles TopLeftColor.ColorChanged, _
     BottomRightColor.ColorChanged
        ' Repaint first so the gradient in OnPaintBackground picks up the new colour, then store
        ' the names, which Color.FromName in Configuraciones can read back.
        Me.Refresh()
        Color1 = Me.TopLeftColor.Color.Name.ToString
        Color2 = Me.BottomRightColor.Color.Name.ToString

    End Sub
    ''' <summary>
    ''' Replaces the default background with a diagonal gradient from TopLeftColor to
    ''' BottomRightColor across the whole client area; the base method is not called.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)
        Dim b As Brush

        ' The brush constructor throws when the client rectangle has zero width or height, as when
        ' minimized, or for unusable colours; the empty Catch skips painting instead of failing.
        Try
            b = _
             New System.Drawing.Drawing2D.LinearGradientBrush( _
             Me.ClientRectangle, _
             Me.TopLeftColor.Color, _
             Me.BottomRightColor.Color, _
             System.Drawing.Drawing2D.LinearGradientMode.ForwardDiagonal)

            e.Graphics.FillRectangle(b, Me.ClientRectangle)
        Catch
            ' an error here is likely due to invalid color property values
        Finally
            ' b stays Nothing if the constructor threw, so it is disposed only when it was
            ' created.
            If Not (b Is Nothing) Then
                b.Dispose()
            End If
        End Try

    End Sub

    Private Sub _Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        ' A gradient brush is sized to the rectangle it was built for, so the whole form is
        ' repainted on every resize to stretch the gradient over the new area.
        Me.Refresh()
    End Sub
    'funcion que llama las opciones guardadas de la ultima sesion
    Private Sub Configuraciones()
        Dim xmlDoc As XmlDocument
        Dim nodo As XmlNode
        Dim Assembly2 As System.Reflection.Assembly
        Dim archivo As System.IO.FileInfo
        'obtener la ruta donde se encuentra el archivo de configuracion
        Assembly2 = System.Reflection.Assembly.GetExecutingAssembly
        Dim Path2 As String = Assembly2.Location
        Dim Dir2 As String = Path2
        Dir2 = System.IO.Path.GetDirectoryName(Path2)
        archivo = New System.IO.FileInfo(Dir2 + "\" + "ElriVo.xml")
        xmlDoc = New XmlDocument
        xmlDoc.Load(archivo.FullName)
        ' Walks the children of configuration/Usuario; only "add" elements are read, and each must
        ' have key and value attributes or GetNamedItem returns Nothing and the read fails.
        For Each nodo In xmlDoc.Item("configuration")("Usuario")
            If nodo.Name = "add" Then
                ' Key equal to the form's Name holds the window state: "1" maximizes, any other
                ' value gives a normal window.
                If nodo.Attributes.GetNamedItem("key").Value = Me.Name.ToString Then
                    If nodo.Attributes.GetNamedItem("value").Value = "1" Then
                        Me.WindowState = FormWindowState.Maximized
                    Else
                        Me.WindowState = FormWindowState.Normal
                    End If
                End If
                ' Setting the colour controls here may in turn raise ColorChanged, which updates
                ' Color1 and Color2 and repaints.
                If nodo.Attributes.GetNamedItem("key").Value = Me.Name.ToString + "Color1" Then
                    Me.TopLeftColor.Color = System.Drawing.Color.FromName(nodo.Attributes.GetNamedItem("value").Value.ToString)
                End If
                If nodo.Attributes.GetNamedItem("key").Value = Me.Name.ToString + "Color2" Then
                    Me.BottomRightColor.Color = System.Drawing.Color.FromName(nodo.Attributes.GetNamedItem("value").Value.ToString)
                End If
            End If
        Next
    End Sub
    Private Sub _Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        Dim xmlDoc As XmlDocument
        Dim nodo As XmlNode
        Dim Assembly2 As System.Reflection.Assembly
        Dim archivo As System.IO.FileInfo

        ' Same file and path rule as Configuraciones; the file must already exist.
        Assembly2 = System.Reflection.Assembly.GetExecutingAssembly
        Dim Path2 As String = Assembly2.Location
        Dim Dir2 As String = Path2
        Dir2 = System.IO.Path.GetDirectoryName(Path2)
        archivo = New System.IO.FileInfo(Dir2 + "\" + "ElriVo.xml")
        xmlDoc = New XmlDocument
        xmlDoc.Load(archivo.FullName)
        ' Only entries whose keys are already present are updated: the form name gets "1" or "0"
        ' for maximized, and the Color keys get the stored names. Missing keys are not created.
        For Each nodo In xmlDoc.Item("configuration")("Usuario")
            If nodo.Name = "add" Then
                If nodo.Attributes.GetNamedItem("key").Value = Me.Name.ToString Then
                    If Me.WindowState = FormWindowState.Maximized Then
                        nodo.Attributes.GetNamedItem("value").Value = "1"
                    Else
                        nodo.Attributes.GetNamedItem("value").Value = "0"
                    End If
                End If
                If nodo.Attributes.GetNamedItem("key").Value = Me.Name.ToString + "Color1" Then
                    nodo.Attributes.GetNamedItem("value").Value = Color1
                End If
                If nodo.Attributes.GetNamedItem("key").Value = Me.Name.ToString + "Color2" Then
                    nodo.Attributes.GetNamedItem("value").Value = Color2
                End If
            End If
        Next
        ' The whole document is saved back in place, so other forms' entries under Usuario are
        ' kept unchanged.
        xmlDoc.Save(archivo.FullName)

    End Sub
    'cierra el formulario al presionar Escape
    Private Sub Salir(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)

        ' Hooked to the form's KeyPress in Texto; ASCII 27 is Escape.
        Dim KeyAscii As Short = CShort(Asc(e.KeyChar))
        If KeyAscii = 27 Then Me.Close()
    End Sub
    'funcion que limpia el formulario
    Private Sub Limpiar()
        Me.TextBox1.Text = ""
        Me.TextBox2.Text = ""
        Me.Label6.Text = ""
        Me.Label10.Text = ""

        Me.TextBox4.Text = ""
        Me.TextBox3.Text = ""
        Me.Label8.Text = ""
        Me.Label7.Text = ""

        Me.TextBox6.Text = ""
        Me.TextBox5.Text = ""
        Me.Label13.Text = ""
        Me.Label12.Text = ""

        Me.TextBox10.Text = ""
        Me.TextBox9.Text = ""
        Me.Label20.Text = ""
        Me.Label21.Text = ""

        ' The date boxes are emptied so their FechaCadena is "" and no date clause is built.
        Me.Fecha1.ResetText()
        Me.Fecha2.ResetText()
        ' The combo is refilled and set to its first item, "CÓDIGO"; any exception from either
        ' step is swallowed, leaving the combo as it was.
        Try
            cargarcombobox()
            Me.FlatComboBox3.SelectedIndex = 0
        Catch ex As Exception

        End Try

        ' Defaults: title on every page, alphabetical order, and only the "Sin Cta. Contable" box
        ' ticked, so by default the report lists associations that lack at least one account.
        Me.FlatCheckBox1.Checked = True
        Me.RadioButton1.Checked = True
        Me.FlatCheckBox2.Checked = False
        Me.FlatCheckBox3.Checked = True
        TextBox1.Focus()
    End Sub
    Private Sub Texto()
        Me.Label1.Text = "Desde Asociación"
        Me.Label14.Text = "Hasta Asociación"
        Me.Label4.Text = "Desde Departamento"
        Me.Label22.Text = "Hasta Departamento"
        Me.Label3.Text = "Desde Ciudad"
        Me.Label2.Text = "Hasta Ciudad"
        Me.Label11.Text = "Desde Zona"
        Me.Label9.Text = "Hasta Zona"
        Me.Label17.Text = "Desde Fecha de Ingreso"
        Me.Label15.Text = "Hasta Fecha de Ingreso"
        Me.Label16.Text = "Orden"

        Me.FlatCheckBox2.Text = "Con Cta. Contable"
        Me.FlatCheckBox3.Text = "Sin Cta. Contable"
        Me.FlatCheckBox1.Text = "Título en Todas las Páginas"
        Me.RadioButton1.Text = "Orden Alfabético"
        Me.RadioButton2.Text = "Orden Numérico"
        Me.cmdMostrar.Text = "&Mostrar"
        Me.cmdLimpiar.Text = "Li&mpiar"


        Tool1.SetToolTip(cmdMostrar, "Muestra el Informe en Formato de Impresion")
        Tool1.SetToolTip(cmdLimpiar, "Limpia la pantalla")

        ' Added here rather than with Handles so it is wired once, when _Load calls Texto.
        AddHandler Me.KeyPress, AddressOf Salir
    End Sub
    'funcion para cargar el formulario
    Private Sub _Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Captions and the Escape handler come first, then the reset, then AsignarEventos, and
        ' finally the saved settings, so the stored window state and colours override the
        ' defaults.
        Texto()
        Limpiar()
        AsignarEventos(Me)
        Configuraciones()
    End Sub

    Private Sub cmdMostrar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdMostrar.Click
        ' Validaciones focuses the offending field and returns False on a reversed range; only
        ' valid input rebuilds condicion and orden before the report reads them.
        If Validaciones() Then
            Call ArmarCondicion()
            Call ArmarOrden()
            Call infRangoAsociacion()
        End If
    End Sub

    Private Sub cmdLimpiar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdLimpiar.Click
        Limpiar()
    End Sub

    Private Sub TextBox1_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox1.KeyPress
        Dim KeyAscii As Short = CShort(Asc(e.KeyChar))
        ' StringCadena is the set of characters these boxes accept; any key not in it becomes 0
        ' and is swallowed, so Enter and '*' act only if they are in that set too.
        If InStr(StringCadena, Chr(KeyAscii)) = 0 Then
            KeyAscii = 0
        Else
            ' Enter (13) moves focus along the chain TextBox1, TextBox2, TextBox10, TextBox9,
            ' TextBox4, TextBox3, TextBox6, TextBox5, Fecha1, Fecha2, cmdMostrar.
            If KeyAscii = 13 Then
                TextBox2.Focus()
            End If
        End If
        ' '*' (42) opens the association lookup; its result is read back from Campo_clave_tablas
        ' and Campo_numero_tablas.
        If KeyAscii = 42 Then
            Call Buscar_Tabla("ASOCIACION", "DESCRIPCION", "CODASOCIACION", "NUMASOCIACION", "Buscar Asociaciones", "ELIMINADO = 0 AND CODEMPRESA = ", "", "", "RUC", "RUC", "ISNULL(CONVERT(VARCHAR(10),FECHAINGRESO,103),'')", "Ingreso", "ISNULL(CONVERT(VARCHAR(10),FECHAANIVERSARIO,103),'')", "Aniversario", "", "", "")
            ' A key of 0 means no selection, so the box keeps its text. Otherwise the key goes
            ' into Tag and the visible number into Text.
            If Campo_clave_tablas <> 0 Then
                TextBox1.Tag = Campo_clave_tablas
                TextBox1.Text = Campo_numero_tablas
                ' The association boxes fetch the description by key with Descripcion_Tabla, while
                ' the city, zone and department boxes take Campo_descripcion_tablas directly.
                Label6.Text = funcion.Descripcion_Tabla("DESCRIPCION", "ASOCIACION", "CODASOCIACION", Campo_clave_tablas, EmpCodigo)
            End If
            KeyAscii = 0
        End If
        If KeyAscii = 0 Then e.Handled = True
    End Sub

    Private Sub TextBox2_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox2.KeyPress
        Dim KeyAscii As Short = CShort(Asc(e.KeyChar))
        If InStr(StringCadena, Chr(KeyAscii)) = 0 Then
            KeyAscii = 0
        Else
            If KeyAscii = 13 Then
                TextBox10.Focus()
            End If
        End If
        If KeyAscii = 42 Then
            Call Buscar_Tabla("ASOCIACION", "DESCRIPCION", "CODASOCIACION", "NUMASOCIACION", "Buscar Asociaciones", "ELIMINADO = 0 AND CODEMPRESA = ", "", "", "RUC", "RUC", "ISNULL(CONVERT(VARCHAR(10),FECHAINGRESO,103),'')", "Ingreso", "ISNULL(CONVERT(VARCHAR(10),FECHAANIVERSARIO,103),'')", "Aniversario", "", "", "")
            If Campo_clave_tablas <> 0 Then
                TextBox2.Tag = Campo_clave_tablas
                TextBox2.Text = Campo_numero_tablas
                Label10.Text = funcion.Descripcion_Tabla("DESCRIPCION", "ASOCIACION", "CODASOCIACION", Campo_clave_tablas, EmpCodigo)
            End If
            KeyAscii = 0
        End If
        If KeyAscii = 0 Then e.Handled = True
    End Sub

    Private Sub TextBox4_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox4.KeyPress
        Dim KeyAscii As Short = CShort(Asc(e.KeyChar))
        If InStr(StringCadena, Chr(KeyAscii)) = 0 Then
            KeyAscii = 0
        Else
            If KeyAscii = 13 Then
                TextBox3.Focus()
            End If
        End If
        If KeyAscii = 42 Then
            ' TextBox4 is the "from" city and TextBox3 the "to" city, as Validaciones and
            ' ArmarCondicion compare them; the lookup passes no extra filter.
            Call Buscar_Tabla("CIUDAD", "DESCIUDAD", "CODCIUDAD", "NUMCIUDAD", "Buscar Ciudad", "", "", "", "", "", "", "", "", "", "", "", "")
            If Campo_clave_tablas <> 0 Then
                TextBox4.Tag = Campo_clave_tablas
                TextBox4.Text = Campo_numero_tablas
                Label8.Text = Campo_descripcion_tablas
            End If
            KeyAscii = 0
        End If
        If KeyAscii = 0 Then e.Handled = True
    End Sub

    Private Sub TextBox3_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox3.KeyPress
        Dim KeyAscii As Short = CShort(Asc(e.KeyChar))
        If InStr(StringCadena, Chr(KeyAscii)) = 0 Then
            KeyAscii = 0
        Else
            If KeyAscii = 13 Then
                TextBox6.Focus()
            End If
        End If
        If KeyAscii = 42 Then
            Call Buscar_Tabla("CIUDAD", "DESCIUDAD", "CODCIUDAD", "NUMCIUDAD", "Buscar Ciudad", "", "", "", "", "", "", "", "", "", "", "", "")
            If Campo_clave_tablas <> 0 Then
                TextBox3.Tag = Campo_clave_tablas
                TextBox3.Text = Campo_numero_tablas
                Label7.Text = Campo_descripcion_tablas
            End If
            KeyAscii = 0
        End If
        If KeyAscii = 0 Then e.Handled = True
    End Sub

    Private Sub TextBox6_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox6.KeyPress
        Dim KeyAscii As Short = CShort(Asc(e.KeyChar))
        If InStr(StringCadena, Chr(KeyAscii)) = 0 Then
            KeyAscii = 0
        Else
            If KeyAscii = 13 Then
                TextBox5.Focus()
            End If
        End If
        If KeyAscii = 42 Then
            ' TextBox6 is the "from" zone and TextBox5 the "to" zone.
            Call Buscar_Tabla("ZONA", "DESZONA", "CODZONA", "NUMZONA", "Buscar Zona", "", "", "", "", "", "", "", "", "", "", "", "")
            If Campo_clave_tablas <> 0 Then
                TextBox6.Tag = Campo_clave_tablas
                TextBox6.Text = Campo_numero_tablas
                Label13.Text = Campo_descripcion_tablas
            End If
            KeyAscii = 0
        End If
        If KeyAscii = 0 Then e.Handled = True
    End Sub

    Private Sub TextBox5_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox5.KeyPress
        Dim KeyAscii As Short = CShort(Asc(e.KeyChar))
        If InStr(StringCadena, Chr(KeyAscii)) = 0 Then
            KeyAscii = 0
        Else
            If KeyAscii = 13 Then
                Fecha1.Focus()
            End If
        End If
        If KeyAscii = 42 Then
            Call Buscar_Tabla("ZONA", "DESZONA", "CODZONA", "NUMZONA", "Buscar Zona", "", "", "", "", "", "", "", "", "", "", "", "")
            If Campo_clave_tablas <> 0 Then
                TextBox5.Tag = Campo_clave_tablas
                TextBox5.Text = Campo_numero_tablas
                Label12.Text = Campo_descripcion_tablas
            End If
            KeyAscii = 0
        End If
        If KeyAscii = 0 Then e.Handled = True
    End Sub

    Private Sub TextBox10_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox10.KeyPress
        Dim KeyAscii As Short = CShort(Asc(e.KeyChar))
        If InStr(StringCadena, Chr(KeyAscii)) = 0 Then
            KeyAscii = 0
        Else
            If KeyAscii = 13 Then
                TextBox9.Focus()
            End If
        End If
        If KeyAscii = 42 Then
            ' TextBox10 is the "from" department and TextBox9 the "to" department, which is why
            ' Enter goes from TextBox10 to TextBox9.
            Call Buscar_Tabla("DEPARTAMENTO", "DESDEPARTAMENTO", "CODDEPARTAMENTO", "NUMDEPARTAMENTO", "Buscar Departamento", "", "", "", "", "", "", "", "", "", "", "", "")
            If Campo_clave_tablas <> 0 Then
                TextBox10.Tag = Campo_clave_tablas
                TextBox10.Text = Campo_numero_tablas
                Label21.Text = Campo_descripcion_tablas
            End If
            KeyAscii = 0
        End If
        If KeyAscii = 0 Then e.Handled = True
    End Sub

    Private Sub TextBox9_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox9.KeyPress
        Dim KeyAscii As Short = CShort(Asc(e.KeyChar))
        If InStr(StringCadena, Chr(KeyAscii)) = 0 Then
            KeyAscii = 0
        Else
            If KeyAscii = 13 Then
                TextBox4.Focus()
            End If
        End If
        If KeyAscii = 42 Then
            Call Buscar_Tabla("DEPARTAMENTO", "DESDEPARTAMENTO", "CODDEPARTAMENTO", "NUMDEPARTAMENTO", "Buscar Departamento", "", "", "", "", "", "", "", "", "", "", "", "")
            If Campo_clave_tablas <> 0 Then
                TextBox9.Tag = Campo_clave_tablas
                TextBox9.Text = Campo_numero_tablas
                Label20.Text = Campo_descripcion_tablas
            End If
            KeyAscii = 0
        End If
        If KeyAscii = 0 Then e.Handled = True
    End Sub

    ''' <summary>
    ''' Date boxes have no character filter here; Enter advances and '*' shows the control's own
    ''' Mensaje text.
    ''' </summary>
    Private Sub Fecha1_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Fecha1.KeyPress
        Dim KeyAscii As Short = CShort(Asc(e.KeyChar))
        If KeyAscii = 13 Then
            Fecha2.Focus()
        End If
        If KeyAscii = 42 Then
            Mensaje(Fecha1.Mensaje)
        End If
    End Sub

    Private Sub Fecha2_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Fecha2.KeyPress
        Dim KeyAscii As Short = CShort(Asc(e.KeyChar))
        If KeyAscii = 13 Then
            cmdMostrar.Focus()
        End If
        If KeyAscii = 42 Then
            Mensaje(Fecha2.Mensaje)
        End If
    End Sub

    Private Sub FlatComboBox3_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles FlatComboBox3.KeyPress
        Dim KeyAscii As Short = CShort(Asc(e.KeyChar))
        If KeyAscii = 13 Then
            cmdMostrar.Focus()
        End If
        If KeyAscii = 42 Then
            ' '*' resets the sort field to its first item, "CÓDIGO".
            FlatComboBox3.SelectedIndex = 0
        End If
    End Sub

    Private Sub TextBox1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox1.KeyDown


        ' KeyCode 38 is Up and 40 is Down; they walk the same chain as Enter. Up from the first
        ' box wraps to Fecha2, and Down from Fecha2 stops on cmdMostrar.
        Select Case e.KeyCode

            Case 38
                Fecha2.Focus()
                e.Handled = True
            ' Handled stops the text box from also acting on the arrow key.
            Case 40 : TextBox2.Focus()
                e.Handled = True

        End Select
    End Sub

    Private Sub TextBox2_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox2.KeyDown


        Select Case e.KeyCode

            Case 38
                TextBox1.Focus()
                e.Handled = True
            Case 40 : TextBox10.Focus()
                e.Handled = True

        End Select
    End Sub

    Private Sub TextBox4_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox4.KeyDown



        Select Case e.KeyCode

            Case 38
                TextBox9.Focus()
                e.Handled = True
            Case 40 : TextBox3.Focus()
                e.Handled = True

        End Select
    End Sub

    Private Sub TextBox3_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox3.KeyDown


        Select Case e.KeyCode

            Case 38
                TextBox4.Focus()
                e.Handled = True
            Case 40 : TextBox6.Focus()
                e.Handled = True

        End Select
    End Sub

    Private Sub TextBox6_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox6.KeyDown



        Select Case e.KeyCode

            Case 38
                TextBox3.Focus()
                e.Handled = True
            Case 40 : TextBox5.Focus()
                e.Handled = True

        End Select
    End Sub

    Private Sub TextBox5_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox5.KeyDown



        Select Case e.KeyCode

            Case 38
                TextBox6.Focus()
                e.Handled = True
            Case 40 : Fecha1.Focus()
                e.Handled = True

        End Select
    End Sub

    Private Sub TextBox10_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox10.KeyDown


        Select Case e.KeyCode

            Case 38
                TextBox2.Focus()
                e.Handled = True
            Case 40 : TextBox9.Focus()
                e.Handled = True

        End Select
    End Sub

    Private Sub TextBox9_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox9.KeyDown


        Select Case e.KeyCode

            Case 38
                TextBox10.Focus()
                e.Handled = True
            Case 40 : TextBox4.Focus()
                e.Handled = True

        End Select
    End Sub

    Private Sub Fecha1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Fecha1.KeyDown


        Select Case e.KeyCode

            Case 38
                TextBox5.Focus()
                e.Handled = True
            Case 40 : Fecha2.Focus()
                e.Handled = True

        End Select
    End Sub

    Private Sub Fecha2_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Fecha2.KeyDown


        Select Case e.KeyCode

            Case 38
                Fecha1.Focus()
                e.Handled = True
            Case 40 : cmdMostrar.Focus()
                e.Handled = True

        End Select
    End Sub

    Private Sub TextBox1_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox1.Validated
        ' After leaving the box, descripcion_rango receives the box, its label, the column
        ' condition, the table and the description column, and its returned text is passed to
        ' Mensaje. Only the association lookups add "ELIMINADO = 0".
        Mensaje(funcion.descripcion_rango(TextBox1, Label6, "ELIMINADO = 0 AND NUMASOCIACION", "ASOCIACION", "DESCRIPCION", EmpCodigo))
    End Sub

    Private Sub TextBox2_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox2.Validated
        Mensaje(funcion.descripcion_rango(TextBox2, Label10, "ELIMINADO = 0 AND NUMASOCIACION", "ASOCIACION", "DESCRIPCION", EmpCodigo))
    End Sub
    Private Sub TextBox4_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox4.Validated
        Mensaje(funcion.descripcion_rango(TextBox4, Label8, "NUMCIUDAD", "CIUDAD", "DESCIUDAD", EmpCodigo))
    End Sub

    Private Sub TextBox3_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox3.Validated
        Mensaje(funcion.descripcion_rango(TextBox3, Label7, "NUMCIUDAD", "CIUDAD", "DESCIUDAD", EmpCodigo))
    End Sub

    Private Sub TextBox6_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox6.Validated
        Mensaje(funcion.descripcion_rango(TextBox6, Label13, "NUMZONA", "ZONA", "DESZONA", EmpCodigo))
    End Sub

    Private Sub TextBox5_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox5.Validated
        Mensaje(funcion.descripcion_rango(TextBox5, Label12, "NUMZONA", "ZONA", "DESZONA", EmpCodigo))
    End Sub

    Private Sub TextBox9_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox9.Validated
        Mensaje(funcion.descripcion_rango(TextBox9, Label20, "NUMDEPARTAMENTO", "DEPARTAMENTO", "DESDEPARTAMENTO", EmpCodigo))
    End Sub

    Private Sub TextBox10_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox10.Validated
        Mensaje(funcion.descripcion_rango(TextBox10, Label21, "NUMDEPARTAMENTO", "DEPARTAMENTO", "DESDEPARTAMENTO", EmpCodigo))
    End Sub

    Private Sub Fecha1_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Fecha1.Validated
        Mensaje(Fecha1.Mensaje)
    End Sub

    Private Sub Fecha2_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Fecha2.Validated
        Mensaje(Fecha2.Mensaje)
    End Sub

    'funcion que valida el formulario
    Public Function Validaciones() As Boolean

        ' With both ends filled, the values are compared as strings in character order, not as
        ' numbers: from "2" to "10" is rejected because "10" sorts before "2". The SQL in
        ' ArmarCondicion also compares them as quoted text.
        If TextBox1.Text.Length <> 0 And TextBox2.Text.Length <> 0 Then
            If TextBox2.Text < TextBox1.Text Then
                Mensaje("El Hasta no puede ser menor al desde. Favor Verifique....")
                TextBox2.Focus()
                Return False
            End If
        End If
        ' The department pair is checked in chain order (TextBox10 from, TextBox9 to); the "to"
        ' box gets focus on failure.
        If TextBox10.Text.Length <> 0 And TextBox9.Text.Length <> 0 Then
            If TextBox9.Text < TextBox10.Text Then
                Mensaje("El Hasta no puede ser menor al desde. Favor Verifique....")
                TextBox9.Focus()
                Return False
            End If
        End If
        If TextBox4.Text.Length <> 0 And TextBox3.Text.Length <> 0 Then
            If TextBox3.Text < TextBox4.Text Then
                Mensaje("El Hasta no puede ser menor al desde. Favor Verifique....")
                TextBox3.Focus()
                Return False
            End If
        End If
        If TextBox6.Text.Length <> 0 And TextBox5.Text.Length <> 0 Then
            If TextBox5.Text < TextBox6.Text Then
                Mensaje("El Hasta no puede ser menor al desde. Favor Verifique....")
                TextBox5.Focus()
                Return False
            End If
        End If
        ' Dates are compared through FechaDate only when both FechaCadena values are non-empty; a
        ' single date is never rejected here.
        If Fecha1.FechaCadena <> "" And Fecha2.FechaCadena <> "" Then
            If Fecha2.FechaDate < Fecha1.FechaDate Then
                Mensaje("La fecha debe ser mayor")
                Fecha2.Focus()
                Return False
            End If
        End If
        Return True
    End Function
    'duplica las comillas simples de un valor para incluirlo en la consulta
    Private Function SqlTexto(ByVal valor As String) As String
        ' Doubling each apostrophe keeps a value inside its SQL string literal: O'Neil becomes
        ' O''Neil.
        Return Replace(valor, "'", "''")
    End Function
    'funcion que arma el filtro de consulta
    Private Sub ArmarCondicion()

        ' Reset on each call so clauses from an earlier Mostrar click do not pile up.
        condicion = ""
        ' For each range, the three cases below are exclusive: both ends give >= and <=, one end
        ' gives a single bound, none gives no clause. Example: TextBox1 "5" and TextBox2 empty
        ' adds "AND A.NUMASOCIACION >= '5'".
        If TextBox1.Text.Length <> 0 And TextBox2.Text.Length <> 0 Then
            condicion = condicion & "AND A.NUMASOCIACION >= '" & SqlTexto(TextBox1.Text) & "' AND A.NUMASOCIACION <= '" & SqlTexto(TextBox2.Text) & "' "
        End If
        If TextBox1.Text.Length <> 0 And TextBox2.Text.Length = 0 Then
            condicion = condicion & "AND A.NUMASOCIACION >= '" & SqlTexto(TextBox1.Text) & "'"
        End If
        If TextBox1.Text.Length = 0 And TextBox2.Text.Length <> 0 Then
            condicion = condicion & "AND A.NUMASOCIACION <= '" & SqlTexto(TextBox2.Text) & "' "
        End If
        If TextBox10.Text.Length <> 0 And TextBox9.Text.Length <> 0 Then
            condicion = condicion & "AND D.NUMDEPARTAMENTO >= '" & SqlTexto(TextBox10.Text) & "' AND D.NUMDEPARTAMENTO <= '" & SqlTexto(TextBox9.Text) & "' "
        End If
        If TextBox10.Text.Length <> 0 And TextBox9.Text.Length = 0 Then
            condicion = condicion & "AND D.NUMDEPARTAMENTO >= '" & SqlTexto(TextBox10.Text) & "'"
        End If
        If TextBox10.Text.Length = 0 And TextBox9.Text.Length <> 0 Then
            condicion = condicion & "AND D.NUMDEPARTAMENTO <= '" & SqlTexto(TextBox9.Text) & "' "
        End If
        If TextBox4.Text.Length <> 0 And TextBox3.Text.Length <> 0 Then
            condicion = condicion & "AND CI.NUMCIUDAD >= '" & SqlTexto(TextBox4.Text) & "' AND CI.NUMCIUDAD <= '" & SqlTexto(TextBox3.Text) & "' "
        End If
        If TextBox4.Text.Length <> 0 And TextBox3.Text.Length = 0 Then
            condicion = condicion & "AND CI.NUMCIUDAD >= '" & SqlTexto(TextBox4.Text) & "'"
        End If
        If TextBox4.Text.Length = 0 And TextBox3.Text.Length <> 0 Then
            condicion = condicion & "AND CI.NUMCIUDAD <= '" & SqlTexto(TextBox3.Text) & "' "
        End If

        If TextBox6.Text.Length <> 0 And TextBox5.Text.Length <> 0 Then
            condicion = condicion & "AND Z.NUMZONA >= '" & SqlTexto(TextBox6.Text) & "' AND Z.NUMZONA <= '" & SqlTexto(TextBox5.Text) & "' "
        End If
        If TextBox6.Text.Length <> 0 And TextBox5.Text.Length = 0 Then
            condicion = condicion & "AND Z.NUMZONA >= '" & SqlTexto(TextBox6.Text) & "'"
        End If
        If TextBox6.Text.Length = 0 And TextBox5.Text.Length <> 0 Then
            condicion = condicion & "AND Z.NUMZONA <= '" & SqlTexto(TextBox5.Text) & "' "
        End If

        ' The start date gets 00:00:00 and the end date 23:59:59, so both whole days are included;
        ' FECHAINGRESO is cast to DATETIME on the server for the comparison.
        If Fecha1.FechaCadena <> "" And Fecha2.FechaCadena <> "" Then
            condicion = condicion & "AND CAST(A.FECHAINGRESO AS DATETIME)  >= CAST('" & SqlTexto(Fecha1.FechaCadena) & " 00:00:00 ' AS DATETIME) AND CAST(A.FECHAINGRESO AS DATETIME) <= CAST('" & SqlTexto(Fecha2.FechaCadena) & " 23:59:59 ' AS DATETIME) "
        End If
        If Fecha1.FechaCadena <> "" And Fecha2.FechaCadena = "" Then
            condicion = condicion & "AND CAST(A.FECHAINGRESO AS DATETIME) >= CAST('" & SqlTexto(Fecha1.FechaCadena) & " 00:00:00 ' AS DATETIME) "
        End If
        If Fecha1.FechaCadena = "" And Fecha2.FechaCadena <> "" Then
            condicion = condicion & "AND CAST(A.FECHAINGRESO AS DATETIME) <= CAST('" & SqlTexto(Fecha2.FechaCadena) & " 23:59:59 ' AS DATETIME) "
        End If

        ' Only "Sin Cta. Contable" keeps rows where any of the six account columns is null. Only
        ' "Con Cta. Contable" keeps rows where all six are filled. Both or neither adds no clause,
        ' so every association is listed.
        If Me.FlatCheckBox2.Checked = False And Me.FlatCheckBox3.Checked = True Then
            condicion &= "AND (A.CTACLIENTE IS NULL OR A.CTAINTERESAVENCER IS NULL OR A.CTABONIFIPAGADA IS NULL OR A.CTAINTDOCADEVENGAR IS NULL OR A.CTAINTERESCOBRADO IS NULL OR A.CTADEUDORESVARIOS IS NULL)"
        ElseIf Me.FlatCheckBox2.Checked = True And Me.FlatCheckBox3.Checked = False Then
            condicion &= "AND A.CTACLIENTE IS NOT NULL AND A.CTAINTERESAVENCER IS NOT NULL AND A.CTABONIFIPAGADA IS NOT NULL AND A.CTAINTDOCADEVENGAR IS NOT NULL AND A.CTAINTERESCOBRADO IS NOT NULL AND A.CTADEUDORESVARIOS IS NOT NULL "
        End If

    End Sub
    'forma el orden del filtro
    Private Sub ArmarOrden()

        ' If the combo has no selected item, no Case matches and orden stays "".
        orden = ""
        ' Alphabetical mode sorts code by NUMASOCIACION; numeric mode below uses ORDENASOCIACION
        ' instead. RUC, description and entry date map to the same columns in both modes.
        If Me.RadioButton1.Checked = True Then
            ' SelectedItem is matched against the exact strings added in cargarcombobox, accents
            ' included; changing one without the other silently drops the sort.
            Select Case Me.FlatComboBox3.SelectedItem
                Case "CÓDIGO" : orden = ", NUMASOCIACION"
                Case "RUC" : orden = ", RUC"
                Case "DESCRIPCIÓN" : orden = ", DESCRIPCION"
                Case "FECHA DE INGRESO" : orden = ", ORDENFECHAINGRESO"
            End Select
            tipo = 0
        Else
            Select Case Me.FlatComboBox3.SelectedItem
                ' Numeric mode differs only in the code column, ORDENASOCIACION.
                Case "CÓDIGO" : orden = ", ORDENASOCIACION"
                Case "RUC" : orden = ", RUC"
                Case "DESCRIPCIÓN" : orden = ", DESCRIPCION"
                Case "FECHA DE INGRESO" : orden = ", ORDENFECHAINGRESO"
            End Select
            tipo = 1
        End If

    End Sub
    'funcion que llama al reporte
    Private Sub infRangoAsociacion()
        Dim titulo As Byte

        ' The report takes 1 to repeat the title on every page and 0 otherwise.
        If FlatCheckBox1.Checked = True Then
            titulo = 1
        Else
            titulo = 0
        End If

        ' Each click creates a new viewer and report object, so earlier report windows stay open.
        Ver = New VerInformes
        reporte = New Reportes.infRangoCtaContableAsociacion
        ' The association and department descriptions are right-trimmed before being passed; the
        ' city and zone labels, the raw date strings, condicion, orden and tipo are passed as they
        ' are.
        reporte.SetDataSource(informe.infRangoCtaContableAsociacion(RTrim(Label6.Text), RTrim(Label10.Text), RTrim(Label21.Text), RTrim(Label20.Text), Label8.Text, Label7.Text, Label13.Text, Label12.Text, Fecha1.FechaCadena, Fecha2.FechaCadena, titulo, condicion, orden, CByte(tipo)))
        ' The group tree is hidden, and the window opens maximized once the report is assigned as
        ' its source.
        Ver.MyCrystalReportViewer1.DisplayGroupTree = False
        Ver.MyCrystalReportViewer1.ReportSource = reporte
        Ver.WindowState = FormWindowState.Maximized
        Ver.Show()

    End Sub
    Private Sub cargarcombobox()
        ' Clearing first keeps repeated calls from Limpiar from duplicating items; the order
        ' matters because Limpiar selects index 0, "CÓDIGO".
        Me.FlatComboBox3.Items.Clear()
        Me.FlatComboBox3.Items.Add("CÓDIGO")
        Me.FlatComboBox3.Items.Add("RUC")
        Me.FlatComboBox3.Items.Add("DESCRIPCIÓN")
        Me.FlatComboBox3.Items.Add("FECHA DE INGRESO")

    End Sub
End Class
End Namespace
