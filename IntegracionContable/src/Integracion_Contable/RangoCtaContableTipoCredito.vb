' A form that sets a range of credit types and an accounting-account filter, then shows a report
' of them. On load it sets captions, clears the inputs and reads the saved window state and
' gradient colours from an XML file in the assembly's directory. On closing it writes the same
' keys back to that file. Clicking Mostrar validates the range and builds the SQL fragment in
' condicion. That fragment, together with tipo, the title flag and the range descriptions in
' Label2 and Label4, goes to the report.
Imports System.ComponentModel
Imports system.Xml
Imports system.IO

Namespace Integracion_Contable
Public Class RangoCtaContableTipoCredito
    Dim i As Integer
    Dim tipo As Integer
    'cadena
    Dim condicion As String
    Dim orden As String
    'Colores
    Dim Color1 As String
    Dim Color2 As String
#Region "Variables"
#End Region
#Region "Procesos"
    ''' <summary>
    ''' Refreshes so OnPaintBackground redraws the gradient with the new colour. It stores both
    ''' names so _Closing can persist them.
    ''' </summary>
    Private Sub ColorChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TopLeftColor.ColorChanged, BottomRightColor.ColorChanged
        Me.Refresh()

        Color1 = TopLeftColor.Color.Name.ToString
        Color2 = BottomRightColor.Color.Name.ToString
    End Sub

    ''' <summary>
    ''' Fills the client area with a diagonal gradient from TopLeftColor to BottomRightColor. Any
    ''' drawing error is swallowed, and the Finally disposes the brush whether or not the fill
    ''' succeeded.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal e As PaintEventArgs)
        Dim gradient As Brush

        Try
            gradient = New Drawing2D.LinearGradientBrush(Me.ClientRectangle, TopLeftColor.Color, BottomRightColor.Color, Drawing2D.LinearGradientMode.ForwardDiagonal)
            e.Graphics.FillRectangle(gradient, Me.ClientRectangle)
        Catch
        Finally
            If Not gradient Is Nothing Then gradient.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' The gradient spans ClientRectangle, so it must be repainted whenever the size changes.
    ''' </summary>
    Private Sub _Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        Me.Refresh()
    End Sub

    ''' <summary>
    ''' Reads the add elements under configuration/Usuario. The key equal to the form name sets the
    ''' window state: value "1" maximizes, anything else leaves it normal. For a form named F, the
    ''' key "FColor1" with the value "Red" sets TopLeftColor to Red through Color.FromName.
    ''' </summary>
    Private Sub Configuraciones()

        Dim Ensamblado As Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly
        Dim sLocation As String = Ensamblado.Location
        'La ruta del DLL
        Dim sPath As String = sLocation
        'La ruta del Directorio del DLL
        sPath = Path.GetDirectoryName(sLocation)
        'La ruta special del Archivo de Configuracion
        Dim FileAppXml As New FileInfo(sPath & "\" & "ElriVo.xml")
        'Lee XML
        Dim XmlDoc As New XmlDocument
        XmlDoc.Load(FileAppXml.FullName)

        For Each ElemNode As XmlNode In XmlDoc.Item("configuration").Item("Usuario")

            If ElemNode.Name = "add" Then
                If ElemNode.Attributes.GetNamedItem("key").Value = Me.Name.ToString Then
                    If ElemNode.Attributes.GetNamedItem("value").Value = "1" Then
                        Me.WindowState = FormWindowState.Maximized
                    Else
                        Me.WindowState = FormWindowState.Normal
                    End If
                End If

                'Colores
                If ElemNode.Attributes.GetNamedItem("key").Value = Me.Name.ToString + "Color1" Then TopLeftColor.Color = Color.FromName(ElemNode.Attributes.GetNamedItem("value").Value.ToString)
                If ElemNode.Attributes.GetNamedItem("key").Value = Me.Name.ToString + "Color2" Then BottomRightColor.Color = Color.FromName(ElemNode.Attributes.GetNamedItem("value").Value.ToString)
            End If

        Next

    End Sub

    ''' <summary>
    ''' Mirrors Configuraciones on the same file and nodes. Maximized is stored as "1" and any other
    ''' state as "0". Only existing keys are updated; no nodes are added. The whole document is then
    ''' saved over the file.
    ''' </summary>
    Private Sub _Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing

        Dim Ensamblado As Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly
        Dim sLocation As String = Ensamblado.Location
        'La ruta del DLL
        Dim sPath As String = sLocation
        'La ruta del Directorio del DLL
        sPath = Path.GetDirectoryName(sLocation)
        'La ruta special del Archivo de Configuracion
        Dim FileAppXml As New FileInfo(sPath & "\" & "ElriVo.xml")

        'Lee XML
        Dim XmlDoc As New XmlDocument
        XmlDoc.Load(FileAppXml.FullName)

        For Each ElemNode As XmlNode In XmlDoc.Item("configuration").Item("Usuario")

            If ElemNode.Name = "add" Then
                If ElemNode.Attributes.GetNamedItem("key").Value = Me.Name.ToString Then
                    If Me.WindowState = FormWindowState.Maximized Then
                        ElemNode.Attributes.GetNamedItem("value").Value = "1"
                    Else
                        ElemNode.Attributes.GetNamedItem("value").Value = "0"
                    End If
                End If

                'Colores
                If ElemNode.Attributes.GetNamedItem("key").Value = Me.Name.ToString + "Color1" Then ElemNode.Attributes.GetNamedItem("value").Value = Color1
                If ElemNode.Attributes.GetNamedItem("key").Value = Me.Name.ToString + "Color2" Then ElemNode.Attributes.GetNamedItem("value").Value = Color2
            End If

        Next
        'Guarda Archivo
        XmlDoc.Save(FileAppXml.FullName)
    End Sub

    ''' <summary>
    ''' Attached by Texto rather than by Handles. Escape (ASCII 27) closes the form.
    ''' </summary>
    Private Sub Salir(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)
        Dim KeyAscii As Short = Asc(e.KeyChar)
        If KeyAscii = 27 Then
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Restores the defaults: empty range and descriptions, title on every page, alphabetical order
    ''' and "Sin Cta." checked. FlatCheckBox2 keeps whatever state it had. Focus returns to the
    ''' first bound.
    ''' </summary>
    Private Sub Limpiar()
        TextBox1.Text = ""
        TextBox2.Text = ""
        Label2.Text = ""
        Label4.Text = ""
        FlatCheckBox1.Checked = True
        RadioButton1.Checked = True
        FlatCheckBox3.Checked = True
        TextBox1.Focus()
    End Sub

    ''' <summary>
    ''' Sets all captions and tooltips and wires Escape to Salir. Each call adds another KeyPress
    ''' handler, so it runs once, from _Load.
    ''' </summary>
    Private Sub Texto()
        Label1.Text = "Desde Tipo de Crédito" & "*"
        Label3.Text = "Hasta Tipo de Crédito" & "*"
        FlatCheckBox2.Text = "Con Cta. Contable"
        FlatCheckBox3.Text = "Sin Cta. Contable"
        FlatCheckBox1.Text = "Título en Todas las Páginas"
        RadioButton1.Text = "Orden Alfabético"
        RadioButton2.Text = "Orden Numerico"
        cmdMostrar.Text = "&Mostrar"
        cmdLimpiar.Text = "Li&mpiar"

        Tool1.SetToolTip(cmdMostrar, "Muestra el Informe en Formato de Impresion")
        Tool1.SetToolTip(cmdLimpiar, "Limpia la pantalla")
        AddHandler Me.KeyPress, AddressOf Salir
    End Sub

    ''' <summary>
    ''' Configuraciones runs last, so the saved window state and colours override anything the
    ''' earlier steps set.
    ''' </summary>
    Private Sub _Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Call Texto()
        Call Limpiar()
        Call Principal.AsignarEventos(Me)
        Call Configuraciones()
    End Sub

    Private Sub cmdMostrar_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdMostrar.Click
        If Validaciones() = True Then
            ArmarCondicion()
            infRangoTipoCredito()
        End If
    End Sub
    ''' <summary>
    ''' titulo is 1 to repeat the title on each page. tipo is 0 for alphabetical order and 1 for
    ''' numeric order. The labels are right-trimmed before they are passed as range descriptions.
    ''' </summary>
    Private Sub infRangoTipoCredito()
        Dim sistema As New Funcion.Sistema
        Dim titulo As Byte
        ' 1 repite el título en cada página; tipo 1 ordena por número.
        If FlatCheckBox1.Checked = True Then titulo = 1 Else titulo = 0
        If RadioButton1.Checked = True Then tipo = 0 Else tipo = 1
        MostrarInforme(New Reportes.infCtaContableTipoCredito, informe.infCtaContableTipoCredito(sistema.AppPath(False) & "\DsBalance.xsd", EmpCodigo, EmpDescripcion, RTrim(Label2.Text), RTrim(Label4.Text), titulo, condicion, orden, CByte(tipo)))
    End Sub

    Private Sub cmdLimpiar_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdLimpiar.Click
        Limpiar()
    End Sub

    ''' <summary>
    ''' Characters not found in StringCadena become 0 and are discarded. Enter moves to the upper
    ''' bound. Because the filter runs first, "*" opens the lookup only if StringCadena contains it.
    ''' After a lookup that returns a non-zero key, Tag holds the key, Text holds the number and
    ''' Label2 holds the description.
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
            Buscar_Tabla("TIPOCREDITO", "DESTIPOCREDITO", "CODTIPOCREDITO", "NUMTIPOCREDITO", "Buscar Tipos de Créditos", "", "", "", "", "", "", "", "", "", "", "", "")
            If Campo_clave_tablas <> 0 Then
                TextBox1.Tag = Campo_clave_tablas
                TextBox1.Text = Campo_numero_tablas
                Label2.Text = Campo_descripcion_tablas
            End If
            KeyAscii = 0
        End If
        ' A KeyAscii of 0 marks the key as consumed, whether it was filtered out or used for the
        ' lookup.
        If KeyAscii = 0 Then e.Handled = True
    End Sub

    ''' <summary>
    ''' Same filter and lookup as TextBox1, writing to TextBox2 and Label4. Enter moves to
    ''' cmdMostrar.
    ''' </summary>
    Private Sub TextBox2_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox2.KeyPress
        Dim KeyAscii As Short = Asc(e.KeyChar)
        If InStr(StringCadena, Chr(KeyAscii)) = 0 Then
            KeyAscii = 0
        Else
            If KeyAscii = 13 Then
                cmdMostrar.Focus()
            End If
        End If
        If KeyAscii = 42 Then
            Buscar_Tabla("TIPOCREDITO", "DESTIPOCREDITO", "CODTIPOCREDITO", "NUMTIPOCREDITO", "Buscar Tipos de Créditos", "", "", "", "", "", "", "", "", "", "", "", "")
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
    ''' With only two range fields, both Up and Down jump to the other box.
    ''' </summary>
    Private Sub TextBox1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox1.KeyDown
        Select Case e.KeyCode
            Case Keys.Up
                TextBox2.Focus()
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
                TextBox1.Focus()
                e.Handled = True
        End Select
    End Sub

    ''' <summary>
    ''' descripcion_rango receives the box, its label and the table and column names. Its returned
    ''' text is shown through Mensaje.
    ''' </summary>
    Private Sub TextBox1_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox1.Validated
        Mensaje(funcion.descripcion_rango(TextBox1, Label2, "NUMTIPOCREDITO", "TIPOCREDITO", "DESTIPOCREDITO", EmpCodigo))
    End Sub

    Private Sub TextBox2_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox2.Validated
        Mensaje(funcion.descripcion_rango(TextBox2, Label4, "NUMTIPOCREDITO", "TIPOCREDITO", "DESTIPOCREDITO", EmpCodigo))
    End Sub

    ''' <summary>
    ''' Checks only when both bounds are filled. The comparison is on strings, not numbers, so "10"
    ''' sorts before "9" and the range 9 to 10 is rejected. On rejection, focus returns to the upper
    ''' bound.
    ''' </summary>
    Function Validaciones() As Boolean

        If TextBox1.Text.Length <> 0 And TextBox2.Text.Length <> 0 Then
            If TextBox2.Text < TextBox1.Text Then
                Mensaje("El Hasta no puede ser menor al desde. Favor Verifique....")
                TextBox2.Focus()
                Return False
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Each bound is applied only when filled; single quotes are doubled so the value stays inside
    ''' its literal. For example, 5 and 20 give "AND T.NUMTIPOCREDITO &gt;= '5' AND T.NUMTIPOCREDITO
    ''' &lt;= '20' ". The account filter is added only when exactly one of the two boxes is checked.
    ''' Both or neither add no account clause.
    ''' </summary>
    Private Sub ArmarCondicion()
        condicion = ""
        If TextBox1.Text.Length <> 0 And TextBox2.Text.Length <> 0 Then
            condicion += "AND T.NUMTIPOCREDITO >= '" & Replace(TextBox1.Text, "'", "''") & "' AND T.NUMTIPOCREDITO <= '" & Replace(TextBox2.Text, "'", "''") & "' "
        End If
        If TextBox1.Text.Length <> 0 And TextBox2.Text.Length = 0 Then
            condicion += "AND T.NUMTIPOCREDITO >= '" & Replace(TextBox1.Text, "'", "''") & "'"
        End If
        If TextBox1.Text.Length = 0 And TextBox2.Text.Length <> 0 Then
            condicion += "AND T.NUMTIPOCREDITO <= '" & Replace(TextBox2.Text, "'", "''") & "' "
        End If
        If FlatCheckBox2.Checked = False And FlatCheckBox3.Checked = True Then
            condicion += "AND T.CODPLANCUENTA IS NULL "
        ElseIf FlatCheckBox2.Checked = True And FlatCheckBox3.Checked = False Then
            condicion += "AND T.CODPLANCUENTA IS NOT NULL "
        End If
    End Sub
#End Region
End Class
End Namespace
