' Gathers a range of debit-type numbers and filter options, then opens the debit-type report with
' them. On load it sets captions, resets the fields, registers shared events and applies the
' window state and gradient colours saved in ElriVo.xml; on closing it writes those same settings
' back to the file. The two range boxes accept only characters found in StringCadena, open a
' lookup on '*', and fill their description labels when validated. Clicking Mostrar validates the
' range, rebuilds the SQL fragment in condicion, and passes it with the labels and the title and
' order flags to the report builder.
Imports System.ComponentModel
Imports System.IO
Imports System.Xml
Imports System.Reflection

Namespace Integracion_Contable
Public Class RangoCtaContableTipoDebito
    Private i As Integer
    ''' <summary>
    ''' Report order flag set just before the report is built: 0 when RadioButton1 (alphabetical) is
    ''' checked, otherwise 1.
    ''' </summary>
    Private tipo As Integer
    ''' <summary>
    ''' Rebuilt by ArmarCondicion on every Mostrar click; every clause starts with "AND", so the
    ''' report side can append it after its own WHERE conditions.
    ''' </summary>
    Private condicion As String
    Private orden As String
    'Propiedades salvar colores
    Private Color1 As String
    Private Color2 As String
#Region "DISEÑO"

    ''' <summary>
    ''' Refresh repaints the gradient through OnPaintBackground. Storing Color.Name gives a known
    ''' colour's name, or a hex ARGB string for a custom colour.
    ''' </summary>
    Private Sub ColorChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TopLeftColor.ColorChanged, BottomRightColor.ColorChanged
        'Once the ColorChanged event of the ColorPickers occur the gradient will immediate be painted by invoking the Refresh method
        Me.Refresh()
        Me.Color1 = Me.TopLeftColor.Color.Name.ToString
        Me.Color2 = Me.BottomRightColor.Color.Name.ToString
    End Sub
    ''' <summary>
    ''' Paints a diagonal gradient from the top-left colour to the bottom-right colour over the
    ''' whole client area, replacing the default background fill.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)

        'Any type of brush can be used
        Dim br As Brush

        ' LinearGradientBrush throws when the client rectangle has zero width or height, as when
        ' the form is minimised. The empty Catch then leaves the background unpainted, and Finally
        ' still disposes any brush that was created.
        Try
            'Gradients are created by the System.Drawing.Drawing2D.LinearGradientBrush class
            'On this point, LinearGradientMode.ForwardDiagonal is used but you can choose any other modes


            br = New System.Drawing.Drawing2D.LinearGradientBrush(Me.ClientRectangle, Me.TopLeftColor.Color, Me.BottomRightColor.Color, System.Drawing.Drawing2D.LinearGradientMode.ForwardDiagonal)

            'Just call the FillRectangle method of System.Drawing.Graphics to paint the background
            e.Graphics.FillRectangle(br, Me.ClientRectangle)

        Catch

        Finally
            'Cleans up the brush resources
            If Not br Is Nothing Then br.Dispose()
        End Try

    End Sub
    ''' <summary>
    ''' The gradient is sized from ClientRectangle, so a repaint is needed after every resize.
    ''' </summary>
    Private Sub _Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        Me.Refresh()
    End Sub
#End Region
#Region "CONFIGURACION"
    ''' <summary>
    ''' Reads ElriVo.xml beside the executing assembly. Under configuration/Usuario, each "add"
    ''' node whose key equals the form name holds "1" for maximized, and the keys name+"Color1" and
    ''' name+"Color2" hold colour names. A missing file, missing element or missing key attribute
    ''' throws here.
    ''' </summary>
    Private Sub Configuraciones()
        '*************************************
        ' Trae mos el archvos de Configuracion
        Dim rootPath As FileInfo
        Dim Ruta As String
        Dim _assembly As Assembly = Assembly.GetExecutingAssembly
        Dim fileName As String = _assembly.Location
        Ruta = fileName
        Ruta = System.IO.Path.GetDirectoryName(fileName)
        ' The file path is the folder of the running assembly joined to the file name with a
        ' literal backslash.
        rootPath = New FileInfo(Ruta & "\ElriVo.xml")
        ' leemos el Archivo de Configuracion 
        Dim xml_doc As New XmlDocument
        xml_doc.Load(rootPath.FullName)
        ' Obtenemos el Formulario 
        For Each _Node As XmlNode In xml_doc.Item("configuration").Item("Usuario")
            If _Node.Name = "add" Then
                If _Node.Attributes.GetNamedItem("key").Value = Me.Name.ToString Then
                    ' Any value other than "1", "0" included, restores the normal window state.
                    If _Node.Attributes.GetNamedItem("value").Value = "1" Then
                        Me.WindowState = FormWindowState.Maximized
                    Else
                        Me.WindowState = FormWindowState.Normal
                    End If
                End If
                ' Para los Colores del Formulario
                If _Node.Attributes.GetNamedItem("key").Value = Me.Name.ToString & "Color1" Then
                    Me.TopLeftColor.Color = Color.FromName(_Node.Attributes.GetNamedItem("value").Value.ToString)
                End If
                If _Node.Attributes.GetNamedItem("key").Value = Me.Name.ToString & "Color2" Then
                    Me.BottomRightColor.Color = Color.FromName(_Node.Attributes.GetNamedItem("value").Value.ToString)
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Repeats the lookup done by Configuraciones but writes values instead of reading them, then
    ''' saves the whole document back to the same path. It only updates "add" nodes that already
    ''' exist and never creates one, so a key missing from the file stays missing.
    ''' </summary>
    Private Sub _Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        '*************************************
        ' Trae mos el archvos de Configuracion
        Dim rootPath As FileInfo
        Dim Ruta As String
        Dim _assembly As Assembly = Assembly.GetExecutingAssembly
        Dim fileName As String = _assembly.Location
        Ruta = fileName
        Ruta = System.IO.Path.GetDirectoryName(fileName)
        rootPath = New FileInfo(Ruta & "\ElriVo.xml")
        ' leemos el Archivo de Configuracion 
        Dim xml_doc As New XmlDocument
        xml_doc.Load(rootPath.FullName)
        ' Obtenemos el Formulario 
        For Each _Node As XmlNode In xml_doc.Item("configuration").Item("Usuario")
            If _Node.Name = "add" Then
                If _Node.Attributes.GetNamedItem("key").Value = Me.Name.ToString Then
                    If Me.WindowState = FormWindowState.Maximized Then
                        ' "1" and "0" are the values Configuraciones reads back on the next load.
                        _Node.Attributes.GetNamedItem("value").Value = "1"
                    Else
                        _Node.Attributes.GetNamedItem("value").Value = "0"
                    End If
                End If
                ' Para los Colores del Formulario
                If _Node.Attributes.GetNamedItem("key").Value = Me.Name.ToString & "Color1" Then
                    _Node.Attributes.GetNamedItem("value").Value = Me.Color1
                End If
                ' Para los Colores del Formulario
                If _Node.Attributes.GetNamedItem("key").Value = Me.Name.ToString & "Color2" Then
                    _Node.Attributes.GetNamedItem("value").Value = Me.Color2
                End If
            End If
        Next
        xml_doc.Save(rootPath.FullName)
    End Sub
#End Region
#Region "FUNCIONES Y PROCEDIMIENTOS"
    ''' <summary>
    ''' Attached to the form's KeyPress in Texto. Asc of the Escape character is 27, which equals
    ''' Keys.Escape, so pressing Esc closes the form.
    ''' </summary>
    Private Sub Salir(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)
        Dim key As Short = Asc(e.KeyChar)
        If key = Keys.Escape Then
            Me.Close()
        End If
    End Sub
    ''' <summary>
    ''' Resets the inputs to their defaults: title on every page, alphabetical order and
    ''' FlatCheckBox3 checked. FlatCheckBox2 is not reset and keeps its current state.
    ''' </summary>
    Private Sub Limpiar()
        Me.TextBox1.Text = ""
        Me.TextBox2.Text = ""
        Label2.Text = ""
        Label4.Text = ""
        Me.FlatCheckBox1.Checked = True
        Me.RadioButton1.Checked = True
        Me.FlatCheckBox3.Checked = True
        Me.TextBox1.Focus()
    End Sub
    ''' <summary>
    ''' Sets captions and tooltips and wires the Esc handler. _Load calls it once, so the handler is
    ''' attached only once.
    ''' </summary>
    Private Sub Texto()

        Me.Label1.Text = "Desde Tipo de Débito*"
        Me.Label3.Text = "Hasta Tipo de Débito*"
        Me.FlatCheckBox2.Text = "Con Cta. Contable"
        Me.FlatCheckBox3.Text = "Sin Cta. Contable"

        Me.FlatCheckBox1.Text = "Título en Todas las Páginas"
        Me.RadioButton1.Text = "Orden Alfabético"
        Me.RadioButton2.Text = "Orden Numerico"
        Me.cmdMostrar.Text = "&Mostrar"
        Me.cmdLimpiar.Text = "Li&mpiar"
        Me.Tool1.SetToolTip(Me.cmdMostrar, "Muestra el Informe en Formato de Impresion")
        Me.Tool1.SetToolTip(Me.cmdLimpiar, "Limpia la pantalla")
        AddHandler Me.KeyPress, AddressOf Salir
    End Sub

#End Region
#Region "NAVEGACION"
    ''' <summary>
    ''' Configuraciones runs last, so the saved window state and colours override anything set in
    ''' the earlier steps.
    ''' </summary>
    Private Sub _Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Call Texto()
        Call Limpiar()
        Call Principal.AsignarEventos(Me)
        Call Configuraciones()
    End Sub
#End Region
#Region "CLICK"
    Private Sub cmdMostrar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdMostrar.Click
        ' The report is built only when Validaciones returns True, and condicion is rebuilt first
        ' so it reflects the current inputs.
        If Validaciones() Then
            Call ArmarCondicion()
            Call infRangoTipoDebito()
        End If
    End Sub
    Private Sub infRangoTipoDebito()
        Dim sistema As New Funcion.Sistema
        Dim titulo As Byte
        ' 1 repite el título en cada página; tipo 1 ordena por número.
        If FlatCheckBox1.Checked = True Then titulo = 1 Else titulo = 0
        If RadioButton1.Checked = True Then tipo = 0 Else tipo = 1
        ' The trimmed description labels are passed for the report heading, and the data schema is
        ' DsBalance.xsd in the application folder.
        MostrarInforme(New Reportes.infCtaContableTipoDebito, informe.infCtaContableTipoDebito(sistema.AppPath(False) & "\DsBalance.xsd", EmpCodigo, EmpDescripcion, RTrim(Label2.Text), RTrim(Label4.Text), titulo, condicion, orden, CByte(tipo)))
    End Sub
    Private Sub cmdLimpiar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdLimpiar.Click
        Call Limpiar()
    End Sub
#End Region
#Region "LEAVE"
#End Region
#Region "GOTFOCUS"
#End Region
#Region "COMBOS"
#End Region
#Region "JOINS"
#End Region
#Region "KEY_PRESS"
    ''' <summary>
    ''' A character not in StringCadena is swallowed. Enter moves focus to TextBox2, and '*' opens
    ''' the debit-type lookup, but only if StringCadena contains that character. A lookup that
    ''' returns a nonzero key fills Tag, Text and Label2. Setting key to 0 keeps the '*' out of the
    ''' box.
    ''' </summary>
    Private Sub TextBox1_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox1.KeyPress
        Dim key As Short = Asc(e.KeyChar)
        If InStr(StringCadena, Chr(key)) = 0 Then
            key = 0
        Else
            If key = 13 Then Me.TextBox2.Focus()
        End If
        If key = 42 Then
            Call Buscar_Tabla("TIPODEBITO", "DESTIPODEBITO", "CODTIPODEBITO", "NUMTIPODEBITO", "Buscar Tipo de Débito", "", "", "", "", "", "", "", "", "", "", "", "")
            If campo_clave_tablas <> 0 Then
                Me.TextBox1.Tag = campo_clave_tablas
                Me.TextBox1.Text = campo_numero_tablas
                Me.Label2.Text = campo_descripcion_tablas
            End If
            key = 0
        End If
        If key = 0 Then e.Handled = True
    End Sub
    ''' <summary>
    ''' Mirrors TextBox1_KeyPress, except that Enter moves focus to cmdMostrar and a lookup fills
    ''' TextBox2 and Label4.
    ''' </summary>
    Private Sub TextBox2_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox2.KeyPress
        Dim key As Short = Asc(e.KeyChar)
        If InStr(StringCadena, Chr(key)) = 0 Then
            key = 0
        Else
            If key = 13 Then Me.cmdMostrar.Focus()
        End If
        If key = 42 Then
            Call Buscar_Tabla("TIPODEBITO", "DESTIPODEBITO", "CODTIPODEBITO", "NUMTIPODEBITO", "Buscar Tipo de Débito", "", "", "", "", "", "", "", "", "", "", "", "")
            If campo_clave_tablas <> 0 Then
                Me.TextBox2.Tag = campo_clave_tablas
                Me.TextBox2.Text = campo_numero_tablas
                Me.Label4.Text = campo_descripcion_tablas
            End If
            key = 0
        End If
        If key = 0 Then e.Handled = True
    End Sub
#End Region
#Region "KEY_DOWN"
    ''' <summary>
    ''' Up and Down both jump to the other range box, so with only two boxes either arrow toggles
    ''' between them.
    ''' </summary>
    Private Sub TextBox1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox1.KeyDown
        Select Case e.KeyCode
            Case Keys.Up
                Me.TextBox2.Focus()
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
                Me.TextBox1.Focus()
                e.Handled = True
        End Select
    End Sub
#End Region
#Region "VALIDATE"
    ''' <summary>
    ''' Passes the box, its label, the table and column names and the company code to
    ''' funcion.descripcion_rango, and shows the returned text through Mensaje.
    ''' </summary>
    Private Sub TextBox1_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox1.Validated
        Call Mensaje(funcion.descripcion_rango(Me.TextBox1, Me.Label2, "NUMTIPODEBITO", "TIPODEBITO", "DESTIPODEBITO", EmpCodigo))
    End Sub
    Private Sub TextBox2_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox2.Validated
        Call Mensaje(funcion.descripcion_rango(Me.TextBox2, Me.Label4, "NUMTIPODEBITO", "TIPODEBITO", "DESTIPODEBITO", EmpCodigo))
    End Sub
#End Region
#Region "VALIDACIONES"
    ''' <summary>
    ''' The check applies only when both boxes are filled; an empty end is always accepted. The
    ''' comparison is between strings, so Desde "9" with Hasta "10" is rejected because "10" sorts
    ''' before "9". Exit Function returns the default False.
    ''' </summary>
    Function Validaciones() As Boolean
        If TextBox1.Text.Length <> 0 And TextBox2.Text.Length <> 0 Then
            If TextBox2.Text < TextBox1.Text Then
                Call Mensaje("El Hasta no puede ser menor al desde. Favor Verifique....")
                TextBox2.Focus()
                Exit Function
            End If
        End If
        Return True
    End Function
#End Region
#Region "FILTROS"
    ''' <summary>
    ''' Single quotes are doubled before each value is embedded as a string literal. For example,
    ''' Desde "05" with Hasta empty yields "AND T.NUMTIPODEBITO &gt;= '05'", which matches the
    ''' string ordering used by Validaciones.
    ''' </summary>
    Private Sub ArmarCondicion()
        condicion = ""
        If TextBox1.Text.Length <> 0 And TextBox2.Text.Length <> 0 Then
            condicion = condicion & "AND T.NUMTIPODEBITO >= '" & TextBox1.Text.Replace("'", "''") & "' AND T.NUMTIPODEBITO <= '" & TextBox2.Text.Replace("'", "''") & "' "
        End If
        If TextBox1.Text.Length <> 0 And TextBox2.Text.Length = 0 Then
            condicion = condicion & "AND T.NUMTIPODEBITO >= '" & TextBox1.Text.Replace("'", "''") & "'"
        End If
        If TextBox1.Text.Length = 0 And TextBox2.Text.Length <> 0 Then
            condicion = condicion & "AND T.NUMTIPODEBITO <= '" & TextBox2.Text.Replace("'", "''") & "' "
        End If
        ' A CODPLANCUENTA clause is added only when exactly one of the two account checkboxes is
        ' checked. With both checked or neither checked, no clause is added and no account filter
        ' applies.
        If FlatCheckBox2.Checked = False And FlatCheckBox3.Checked = True Then
            condicion = condicion & "AND T.CODPLANCUENTA IS NULL "
        ElseIf FlatCheckBox2.Checked = True And FlatCheckBox3.Checked = False Then
            condicion = condicion & "AND T.CODPLANCUENTA IS NOT NULL "
        End If
    End Sub
#End Region
End Class
End Namespace
