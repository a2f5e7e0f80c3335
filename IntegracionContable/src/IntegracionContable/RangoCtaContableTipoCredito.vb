' Collects a range of credit-type numbers and an account filter, turns them into a SQL condition
' fragment, and opens a report of credit types and their accounting accounts in a viewer form. On
' load it sets caption texts, clears the inputs and reads the window state and gradient colours
' from an XML file beside the assembly; on closing it writes those same keys back. Each range box
' filters keystrokes, and an asterisk can open a lookup that fills the box and its label. The
' Mostrar button calls Validaciones, then ArmarCondicion, which leaves the fragment in condicion
' for infRangoTipoCredito to read, so that order must be kept.
Imports System.IO
Imports System.Xml
Imports System.Reflection
Imports Reportes
Imports Funcion

Namespace IntegracionContable
Public Class RangoCtaContableTipoCredito
    Inherits System.Windows.Forms.Form
    'SE DECLARA EL TAMAÑO DE VARIABLES PRIVADAS
    Private i As Int32
    Private tipo As Integer
    Private condicion As String
    Private orden As String
    ''' <summary>
    ''' Refreshing repaints the gradient with the new colours; the names are kept in Color1 and
    ''' Color2 because _Closing writes those fields, not the pickers, to the XML file.
    ''' </summary>
    Private Sub ColorChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TopLeftColor.ColorChanged, BottomRightColor.ColorChanged
        Me.Refresh()
        Color1 = TopLeftColor.Color.Name.ToString()
        Color2 = BottomRightColor.Color.Name.ToString()
    End Sub
    ''' <summary>
    ''' Paints a diagonal gradient from TopLeftColor to BottomRightColor over the whole client area.
    ''' An empty client area, as when minimized, makes the brush constructor throw; the empty Catch
    ''' then skips painting, and the Finally disposes the brush only if it was created.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)
        Dim brush As System.Drawing.Brush
        Try
            brush = New System.Drawing.Drawing2D.LinearGradientBrush(Me.ClientRectangle, TopLeftColor.Color, BottomRightColor.Color, Drawing2D.LinearGradientMode.ForwardDiagonal)
            e.Graphics.FillRectangle(brush, Me.ClientRectangle)
        Catch
        Finally
            If (Not brush Is Nothing) Then
                brush.Dispose()
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Forces a full repaint so the gradient is stretched over the new size rather than only over
    ''' the newly exposed strip.
    ''' </summary>
    Private Sub _Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        Refresh()
    End Sub
    ''' <summary>
    ''' Colour names as text; only ColorChanged sets them, and only _Closing reads them.
    ''' </summary>
    Dim Color1 As String
    Dim Color2 As String
    ''' <summary>
    ''' Reads ElriVo.xml from the assembly's folder. Among the children of configuration/Usuario,
    ''' only "add" nodes are used, and their key is matched exactly against the form's Name and Name
    ''' plus "Color1" or "Color2". A missing file or missing section makes Load or Item fail here.
    ''' </summary>
    Private Sub Configuraciones()
        'Carga Archivo de Configuracion
        Dim Ensamblado As System.Reflection.Assembly
        Ensamblado = System.Reflection.Assembly.GetExecutingAssembly
        Dim da As String
        da = Ensamblado.Location 'Devuelve D:\LOCALC~1\Temp\9\del7\kg4zppc3-1.dll
        da = System.IO.Path.GetDirectoryName(da) 'Devuelve D:\LOCALC~1\Temp\9\del7\
        Dim dai As New FileInfo(da & "\ElriVo.xml")
        Dim dae As New XmlDocument
        dae.Load(dai.FullName)
        Dim oNode As XmlNode
        For Each oNode In dae.Item("configuration").Item("Usuario")
            Select Case oNode.Name
                Case "add"
                    If oNode.Attributes.GetNamedItem("key").Value = Me.Name.ToString Then
                        ' Any value other than "1" gives a normal window.
                        If oNode.Attributes.GetNamedItem("value").Value = "1" Then
                            Me.WindowState = FormWindowState.Maximized
                        Else
                            Me.WindowState = FormWindowState.Normal
                        End If
                    End If
                    If oNode.Attributes.GetNamedItem("key").Value = Me.Name.ToString + "Color1" Then
                        TopLeftColor.Color = System.Drawing.Color.FromName(oNode.Attributes.GetNamedItem("value").Value.ToString)
                    End If
                    If oNode.Attributes.GetNamedItem("key").Value = Me.Name.ToString + "Color2" Then
                        BottomRightColor.Color = System.Drawing.Color.FromName(oNode.Attributes.GetNamedItem("value").Value.ToString)
                    End If
            End Select
        Next
    End Sub
    ''' <summary>
    ''' Mirrors Configuraciones. It edits the value attribute of "add" nodes whose key already
    ''' matches and never creates nodes, so a key absent from the file is not saved.
    ''' </summary>
    Private Sub _Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        'Guarda Archivo de Configuracion
        Dim Ensamblado As System.Reflection.Assembly
        Ensamblado = System.Reflection.Assembly.GetExecutingAssembly
        Dim da As String
        da = Ensamblado.Location 'Devuelve D:\LOCALC~1\Temp\9\del7\kg4zppc3-1.dll
        da = System.IO.Path.GetDirectoryName(da) 'Devuelve D:\LOCALC~1\Temp\9\del7\
        Dim dai As New FileInfo(da & "\ElriVo.xml")
        Dim dae As New XmlDocument
        dae.Load(dai.FullName)
        Dim oNode As XmlNode
        For Each oNode In dae.Item("configuration").Item("Usuario")
            Select Case oNode.Name
                Case "add"
                    If oNode.Attributes.GetNamedItem("key").Value = Me.Name.ToString Then
                        If Me.WindowState = FormWindowState.Maximized Then
                            oNode.Attributes.GetNamedItem("value").Value = "1"
                        Else
                            oNode.Attributes.GetNamedItem("value").Value = "0"
                        End If
                    End If
                    If oNode.Attributes.GetNamedItem("key").Value = Me.Name.ToString + "Color1" Then
                        oNode.Attributes.GetNamedItem("value").Value = Color1
                    End If
                    If oNode.Attributes.GetNamedItem("key").Value = Me.Name.ToString + "Color2" Then
                        oNode.Attributes.GetNamedItem("value").Value = Color2
                    End If
            End Select
        Next
        ' Overwrites the same file that was loaded, keeping every untouched node as it was.
        dae.Save(dai.FullName)
    End Sub
    ''' <summary>
    ''' Hooked to the form's KeyPress in Texto; Escape is character 27, the same number as
    ''' Keys.Escape, so the comparison works on the character code.
    ''' </summary>
    Private Sub Salir(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)
        Dim KeyAscii As Short = Asc(e.KeyChar)
        If KeyAscii = System.Windows.Forms.Keys.Escape Then
            Me.Close()
        End If
    End Sub
    ''' <summary>
    ''' Resets both range boxes and their description labels and sets the defaults: title on every
    ''' page, alphabetical order and "Sin Cta. Contable" checked. FlatCheckBox2 is left as it was.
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

    Private Sub Texto()
        Label1.Text = "Desde Tipo de Crédito*"
        Label3.Text = "Hasta Tipo de Crédito*"
        FlatCheckBox2.Text = "Con Cta. Contable"
        FlatCheckBox3.Text = "Sin Cta. Contable"
        FlatCheckBox1.Text = "Título en Todas las Páginas"
        RadioButton1.Text = "Orden Alfabético"
        RadioButton2.Text = "Orden Numerico"
        cmdMostrar.Text = "&Mostrar"
        cmdLimpiar.Text = "Li&mpiar"
        Tool1.SetToolTip(cmdMostrar, "Muestra el Informe en Formato de Impresion")
        Tool1.SetToolTip(cmdLimpiar, "Limpia la pantalla")
        ' Added here and not with Handles, so Salir is attached once for each call to Texto; _Load
        ' calls it once.
        AddHandler KeyPress, AddressOf Salir
    End Sub

    ''' <summary>
    ''' Texto runs before Configuraciones, so the saved window state and colours are applied after
    ''' the captions and defaults are set.
    ''' </summary>
    Private Sub _Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'CARGA DEL FORMULARIO Y CONFIGURACION DE LOS OBJETOS CONTROLES
        Texto()
        Limpiar()
        AsignarEventos(Me)
        Configuraciones()
    End Sub

    ''' <summary>
    ''' The condition is rebuilt only when validation passes, and before the report reads it.
    ''' </summary>
    Private Sub cmdMostrar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdMostrar.Click
        If Validaciones() Then
            ArmarCondicion()
            infRangoTipoCredito()
        End If
    End Sub

    Private Sub cmdLimpiar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdLimpiar.Click
        Limpiar()
    End Sub
    Private Sub TextBox1_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox1.KeyPress
        Dim KeyAscii As Short = Asc(e.KeyChar)

        ' A character not found in StringCadena is marked with 0 and swallowed at the end. Enter
        ' is character 13, equal to Keys.Enter, and moves focus to the "hasta" box.
        If InStr(StringCadena, Chr(KeyAscii)) = 0 Then
            KeyAscii = 0
        Else
            If KeyAscii = System.Windows.Forms.Keys.Enter Then
                TextBox2.Focus()
            End If
        End If
        ' Character 42 is the asterisk. It reaches this branch only if it passed the StringCadena
        ' filter above.
        If KeyAscii = 42 Then
            '-------------------------BUSCAR CONSTANTE------------------------  
            Buscar_Tabla("TIPOCREDITO", "DESTIPOCREDITO", "CODTIPOCREDITO", "NUMTIPOCREDITO", "Buscar Tipos de Créditos", "", "", "", "", "", "", "", "", "", "", "", "")
            '------------------------------------------------------------------------           
            If Campo_clave_tablas <> 0 Then
                TextBox1.Tag = Campo_clave_tablas
                TextBox1.Text = Campo_numero_tablas
                Label2.Text = Campo_descripcion_tablas
            End If
            ' The asterisk itself never reaches the box, whether or not something was chosen.
            KeyAscii = 0
        End If
        If KeyAscii = 0 Then
            e.Handled = True
        End If
    End Sub
    ''' <summary>
    ''' Same filtering and lookup as TextBox1_KeyPress, but Enter moves to cmdMostrar and the
    ''' results fill TextBox2 and Label4.
    ''' </summary>
    Private Sub TextBox2_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox2.KeyPress
        Dim KeyAscii As Short = Asc(e.KeyChar)

        If InStr(StringCadena, Chr(KeyAscii)) = 0 Then
            KeyAscii = 0
        Else
            If KeyAscii = System.Windows.Forms.Keys.Enter Then
                cmdMostrar.Focus()
            End If
        End If
        If KeyAscii = 42 Then
            '-------------------------BUSCAR CONSTANTE------------------------  
            Buscar_Tabla("TIPOCREDITO", "DESTIPOCREDITO", "CODTIPOCREDITO", "NUMTIPOCREDITO", "Buscar Tipos de Créditos", "", "", "", "", "", "", "", "", "", "", "", "")
            '------------------------------------------------------------------------           
            If Campo_clave_tablas <> 0 Then
                TextBox2.Tag = Campo_clave_tablas
                TextBox2.Text = Campo_numero_tablas
                Label4.Text = Campo_descripcion_tablas
            End If
            KeyAscii = 0
        End If
        If KeyAscii = 0 Then
            e.Handled = True
        End If
    End Sub
    ''' <summary>
    ''' Both arrows toggle focus between the two range boxes, and Handled stops the default caret
    ''' movement.
    ''' </summary>
    Private Sub TextBox1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox1.KeyDown
        Select Case e.KeyCode
            Case System.Windows.Forms.Keys.Up
                TextBox2.Focus()
                e.Handled = True
            Case System.Windows.Forms.Keys.Down
                TextBox2.Focus()
                e.Handled = True
        End Select
    End Sub
    Private Sub TextBox2_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox2.KeyDown
        Select Case e.KeyCode
            Case System.Windows.Forms.Keys.Up
                TextBox1.Focus()
                e.Handled = True
            Case System.Windows.Forms.Keys.Down
                TextBox1.Focus()
                e.Handled = True
        End Select
    End Sub
    ''' <summary>
    ''' The result of funcion.descripcion_rango is passed to Mensaje each time the box is validated;
    ''' the call receives the box, Label2 and the table and column names.
    ''' </summary>
    Private Sub TextBox1_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox1.Validated
        Mensaje(funcion.descripcion_rango(TextBox1, Label2, "NUMTIPOCREDITO", "TIPOCREDITO", "DESTIPOCREDITO", EmpCodigo))
    End Sub
    Private Sub TextBox2_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox2.Validated
        Mensaje(funcion.descripcion_rango(TextBox2, Label4, "NUMTIPOCREDITO", "TIPOCREDITO", "DESTIPOCREDITO", EmpCodigo))
    End Sub
    Public Function Validaciones() As Boolean
        ' Rejects the input only when both bounds are filled and TextBox2 sorts before TextBox1 as
        ' text; an empty bound always passes.
        If TextBox1.Text.Length <> 0 And TextBox2.Text.Length <> 0 Then
            If TextBox2.Text < TextBox1.Text Then
                Mensaje("El Hasta no puede ser menor al desde. Favor Verifique....")
                TextBox2.Focus()
                Return False
            End If
        End If
        Return True
    End Function
    Private Sub ArmarCondicion()
        condicion = ""
        ' Single quotes are doubled so that a typed quote stays inside the SQL string literal.
        Dim desde As String = TextBox1.Text.Replace("'", "''")
        Dim hasta As String = TextBox2.Text.Replace("'", "''")
        If TextBox1.Text.Length <> 0 And TextBox2.Text.Length <> 0 Then
            ' Example: desde "05" and hasta "12" give "AND T.NUMTIPOCREDITO >= '05' AND
            ' T.NUMTIPOCREDITO <= '12' ". With only one bound, only that side is limited, and with
            ' neither, no range is added.
            condicion = condicion & "AND T.NUMTIPOCREDITO >= '" & desde & "' AND T.NUMTIPOCREDITO <= '" & hasta & "' "
        End If
        If TextBox1.Text.Length <> 0 And TextBox2.Text.Length = 0 Then
            condicion = condicion & "AND T.NUMTIPOCREDITO >= '" & desde & "'"
        End If
        If TextBox1.Text.Length = 0 And TextBox2.Text.Length <> 0 Then
            condicion = condicion & "AND T.NUMTIPOCREDITO <= '" & hasta & "' "
        End If
        ' An account filter is added only when exactly one of the two boxes is checked; both or
        ' neither checked leaves the account unfiltered.
        If FlatCheckBox2.Checked = False And FlatCheckBox3.Checked = True Then
            condicion = condicion & "AND T.CODPLANCUENTA IS NULL "
        ElseIf FlatCheckBox2.Checked = True And FlatCheckBox3.Checked = False Then
            condicion = condicion & "AND T.CODPLANCUENTA IS NOT NULL "
        End If
    End Sub
    ''' <summary>
    ''' Reads condicion as ArmarCondicion last left it, turns the title checkbox into 1 or 0 and the
    ''' order radio into tipo 0 for alphabetical or 1 for numeric, then fills the report and shows
    ''' it maximized in a new viewer.
    ''' </summary>
    Private Sub infRangoTipoCredito()
        Dim titulo As Byte
        If FlatCheckBox1.Checked = True Then titulo = 1 Else titulo = 0
        If RadioButton1.Checked = True Then
            tipo = 0
        Else
            tipo = 1
        End If
        Ver = New VerInformes
        reporte = New Reportes.infCtaContableTipoCredito
        ' The description labels, trimmed on the right, are passed instead of the range numbers,
        ' together with the title flag, condition, order and tipo.
        reporte.SetDataSource(informe.infCtaContableTipoCredito(RTrim(Label2.Text), RTrim(Label4.Text), titulo, condicion, orden, CByte(tipo)))
        Ver.MyCrystalReportViewer1.DisplayGroupTree = False
        Ver.MyCrystalReportViewer1.ReportSource = reporte
        Ver.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Ver.Show()

    End Sub
End Class
End Namespace
