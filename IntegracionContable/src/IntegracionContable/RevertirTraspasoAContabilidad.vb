Imports System.Data
Imports System.Data.SqlTypes
Imports System.Data.SqlClient
Imports WelriTix

Namespace IntegracionContable
''' <summary>
''' Collects filter ranges for reverting accounting entries (branch, system, module, entry number
''' and date) and, once the user confirms, passes them as SQL fragments to
''' sentIntegracion.RevertirAsiento. Load sets the captions, clears the fields and fills the module
''' combo, then calls AsignarEventos and finally Configuraciones, which applies the window state and
''' gradient colors saved in ElriVo.xml; _Closing writes those settings back. The KeyPress handlers
''' filter keys through StringCadena, move focus on Enter and, on '*', run Buscar_Tabla and read the
''' Campo_*_tablas values it leaves behind. cmdRevertir runs Validaciones, then ArmarCondicion fills
''' the condicion and condicionAsiento fields that are sent with UsuCodigo and EmpCodigo.
''' </summary>
Public Class RevertirTraspasoAContabilidad
    ''' <summary>
    ''' One instance serves both calls the form makes: Modulos when the module combo is filled, and
    ''' RevertirAsiento when the reversion is confirmed.
    ''' </summary>
    Private sentIntegracion As New WelriTix.welriTix
    ''' <summary>
    ''' Set in CargarComboBox1 to the row count plus one, so i - 1 is the index of the blank row
    ''' just added.
    ''' </summary>
    Dim i As Integer
    Dim tipo As Integer
    ''' <summary>
    ''' Rebuilt from scratch by ArmarCondicion on each Revertir click. It starts with an optional
    ''' join and a WHERE on the company, followed by AND clauses.
    ''' </summary>
    Dim condicion As String
    ''' <summary>
    ''' Holds only AND clauses on A.NUMASIENTO with no WHERE of its own, and is sent to
    ''' RevertirAsiento separately from condicion.
    ''' </summary>
    Dim condicionAsiento As String
    Dim orden As String
    Dim canDecimales As Long
    ''' <summary>
    ''' Set only in ColorChanged and written to ElriVo.xml by _Closing under the keys form name +
    ''' "Color1" and form name + "Color2".
    ''' </summary>
    Dim Color1 As String
    Dim Color2 As String
    ''' <summary>
    ''' ds1 stays alive as the combo's DataSource. newRow1 is the blank "no module" row appended to
    ''' it.
    ''' </summary>
    Dim ds1 As DataSet
    Dim newRow1 As DataRow

    ''' <summary>
    ''' Refresh repaints with the new gradient. The color names are stored so _Closing can persist
    ''' them, and Configuraciones reads them back with Color.FromName.
    ''' </summary>
    Private Sub ColorChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TopLeftColor.ColorChanged, BottomRightColor.ColorChanged
        Me.Refresh()
        Color1 = TopLeftColor.Color.Name.ToString
        Color2 = BottomRightColor.Color.Name.ToString
    End Sub

    ''' <summary>
    ''' Replaces normal background painting with a diagonal gradient from TopLeftColor to
    ''' BottomRightColor over the whole client area. Exceptions are swallowed, for example when
    ''' LinearGradientBrush rejects a client rectangle of zero width or height. The Finally block
    ''' disposes the brush on both paths.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)
        Dim gradientBrush As System.Drawing.Brush = Nothing
        Try
            gradientBrush = New System.Drawing.Drawing2D.LinearGradientBrush(Me.ClientRectangle, Me.TopLeftColor.Color, Me.BottomRightColor.Color, System.Drawing.Drawing2D.LinearGradientMode.ForwardDiagonal)
            e.Graphics.FillRectangle(gradientBrush, Me.ClientRectangle)
        Catch
        Finally
            If Not gradientBrush Is Nothing Then gradientBrush.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' The gradient is sized to ClientRectangle, so the whole form must be repainted whenever its
    ''' size changes.
    ''' </summary>
    Private Sub _Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        Me.Refresh()
    End Sub

    ''' <summary>
    ''' Reads ElriVo.xml from the folder of the executing assembly and scans the add elements under
    ''' configuration/Usuario. For a form named X, key "X" with value "1" maximizes it and any other
    ''' value gives Normal, while keys "XColor1" and "XColor2" set the gradient colors. The file and
    ''' both elements must exist, or Load or the indexers fail.
    ''' </summary>
    Private Sub Configuraciones()
        'Para manejar los atributos del form
        Dim currentAssembly As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
        Dim currentLoc As String = currentAssembly.Location
        Dim exePath As String = currentLoc
        exePath = System.IO.Path.GetDirectoryName(currentLoc)
        Dim Fl As New System.IO.FileInfo(exePath + "\ElriVo.xml")
        Dim doc As New Xml.XmlDocument
        Dim entrada As Xml.XmlNode
        doc.Load(Fl.FullName)

        ' Every add element must carry a key attribute, and a matching entry must also have a
        ' value attribute, or GetNamedItem returns Nothing.
        For Each entrada In doc("configuration")("Usuario")
            If entrada.Name = "add" Then
                If entrada.Attributes.GetNamedItem("key").Value = Me.Name.ToString Then
                    If entrada.Attributes.GetNamedItem("value").Value = "1" Then
                        Me.WindowState = FormWindowState.Maximized
                    Else
                        Me.WindowState = FormWindowState.Normal
                    End If
                End If
                ' Runs as the last step of _Load, so the saved colors override those set earlier
                ' in loading.
                If entrada.Attributes.GetNamedItem("key").Value = Me.Name.ToString + "Color1" Then
                    Me.TopLeftColor.Color = System.Drawing.Color.FromName(entrada.Attributes.GetNamedItem("value").Value.ToString)
                End If
                If entrada.Attributes.GetNamedItem("key").Value = Me.Name.ToString + "Color2" Then
                    Me.BottomRightColor.Color = System.Drawing.Color.FromName(entrada.Attributes.GetNamedItem("value").Value.ToString)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Mirrors Configuraciones with the same file and keys. It writes "1" or "0" for the window
    ''' state and the stored color names, then saves. Only entries that already exist are updated,
    ''' and no add element is ever created, so a form without entries persists nothing.
    ''' </summary>
    Private Sub _Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        'Para manejar los atributos del form
        Dim currentAssembly As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
        Dim currentLoc As String = currentAssembly.Location
        Dim exePath As String = currentLoc
        exePath = System.IO.Path.GetDirectoryName(currentLoc)
        Dim Fl As New System.IO.FileInfo(exePath + "\ElriVo.xml")
        Dim doc As New Xml.XmlDocument
        Dim entrada As Xml.XmlNode
        doc.Load(Fl.FullName)

        For Each entrada In doc("configuration")("Usuario")
            If entrada.Name = "add" Then
                If entrada.Attributes.GetNamedItem("key").Value = Me.Name.ToString Then
                    If Me.WindowState = FormWindowState.Maximized Then
                        entrada.Attributes.GetNamedItem("value").Value = "1"
                    Else
                        entrada.Attributes.GetNamedItem("value").Value = "0"
                    End If
                End If
                If entrada.Attributes.GetNamedItem("key").Value = Me.Name.ToString + "Color1" Then
                    entrada.Attributes.GetNamedItem("value").Value = Color1
                End If
                If entrada.Attributes.GetNamedItem("key").Value = Me.Name.ToString + "Color2" Then
                    entrada.Attributes.GetNamedItem("value").Value = Color2
                End If
            End If

        Next
        ' Rewrites the whole file, so entries for other forms are saved back unchanged.
        doc.Save(Fl.FullName)
    End Sub

    ''' <summary>
    ''' Attached to the form's KeyPress in Texto. Escape (27) closes the form, which in turn
    ''' triggers _Closing.
    ''' </summary>
    Private Sub Salir(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)
        Dim KeyAscii As Short = Asc(e.KeyChar)
        If KeyAscii = 27 Then
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Resets every filter to its starting state and is used both on load and by the Limpiar
    ''' button. Textbox Tags are not touched here.
    ''' </summary>
    Private Sub Limpiar()

        Me.TextBox1.Text = ""
        Me.TextBox2.Text = ""

        Me.TextBox4.Text = ""
        Me.TextBox5.Text = ""

        Me.TextBox7.Text = ""
        Me.TextBox8.Text = ""

        Label2.Text = ""
        Label4.Text = ""
        Label10.Text = ""
        Label12.Text = ""
        Label14.Text = ""
        Label15.Text = ""

        ' Queries Modulos again on every clear and re-selects the blank module row, so the user
        ' must choose a module again.
        CargarComboBox1()

        Me.Fecha1.ResetText()
        Me.Fecha2.ResetText()

        ' Fecha1 is left reset while Fecha2 defaults to today.
        Me.Fecha2.Text = Today.ToShortDateString

        ' The KeyPress lookups only copy a result when this global is non-zero, so resetting it
        ' discards a selection made earlier.
        Campo_clave_tablas = 0

        Me.TextBox1.Focus()

    End Sub

    ''' <summary>
    ''' The asterisk in a caption marks the fields where '*' opens a Buscar_Tabla lookup: TextBox1,
    ''' TextBox2, TextBox4 and TextBox5.
    ''' </summary>
    Private Sub Texto()
        Me.Label1.Text = "Desde Sucursal*"
        Me.Label3.Text = "Hasta Sucursal*"
        Me.Label9.Text = "Desde Fecha"
        Me.Label11.Text = "Hasta Fecha"
        Me.Label13.Text = "Desde Sistema*"
        Me.Label8.Text = "Hasta Sistema*"
        Me.Label16.Text = "Módulo"
        Me.Label7.Text = "Desde Número"
        Me.Label5.Text = "Hasta Número"
        Me.cmdRevertir.Text = "&Revertir"
        Me.cmdLimpiar.Text = "Li&mpiar"

        Tool1.SetToolTip(cmdRevertir, "Revierte los Asientos")
        Tool1.SetToolTip(cmdLimpiar, "Limpia la pantalla")

        ' Attached each time Texto runs, which happens once from _Load.
        AddHandler Me.KeyPress, New System.Windows.Forms.KeyPressEventHandler(AddressOf Salir)
    End Sub

    ''' <summary>
    ''' Order matters: captions first, then Limpiar fills the module combo and defaults, then
    ''' AsignarEventos(Me), and Configuraciones last so the saved window state and colors win.
    ''' </summary>
    Private Sub _Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Me.Texto()
        Me.Limpiar()

        AsignarEventos(Me)

        Me.Configuraciones()
    End Sub

    ''' <summary>
    ''' Nothing happens unless Validaciones passes. ArmarCondicion then builds both filter strings
    ''' before the confirmation dialog, but they are sent only when the answer is Yes. The text
    ''' returned by RevertirAsiento is shown as is through Mensaje.
    ''' </summary>
    Private Sub cmdRevertir_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdRevertir.Click

        If Validaciones() Then

            ArmarCondicion()

            Dim f As New frmMensaje
            f.lblMensaje.Text = "Esta seguro que desea realizar la reversión?"
            f.ShowDialog()

            If f.DialogResult = Windows.Forms.DialogResult.Yes Then

                Dim msg As String = sentIntegracion.RevertirAsiento(condicion, condicionAsiento, UsuCodigo, EmpCodigo)

                Mensaje(msg)

            End If

        End If

    End Sub

    Private Sub cmdLimpiar_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdLimpiar.Click
        Limpiar()
    End Sub

    ''' <summary>
    ''' Any key not found in StringCadena is zeroed and then marked Handled, which discards it;
    ''' Enter (13) and '*' (42) must appear in StringCadena to reach their branches. Enter moves
    ''' focus to TextBox2. '*' searches SUCURSAL, and if a key was selected it stores the key in
    ''' Tag, the number in Text and the description in Label2. The '*' itself is always swallowed.
    ''' </summary>
    Private Sub TextBox1_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox1.KeyPress
        Dim KeyAscii As Short = Asc(e.KeyChar)
        If InStr(StringCadena, Chr(KeyAscii)) = 0 Then
            KeyAscii = 0
        Else
            If KeyAscii = 13 Then
                Me.TextBox2.Focus()
            End If

            If KeyAscii = 42 Then
                Buscar_Tabla("SUCURSAL", "DESSUCURSAL", "CODSUCURSAL", "NUMSUCURSAL", "Buscar Sucursal", "", "", "", "", "", "", "", "", "", "", "", "")
                ' A zero key means the lookup produced no selection, so the field and its label
                ' keep their values.
                If Not (Campo_clave_tablas = 0) Then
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
    ''' Same pattern as TextBox1 for the upper branch bound: Enter goes to TextBox4, and the
    ''' description goes to Label4.
    ''' </summary>
    Private Sub TextBox2_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox2.KeyPress
        Dim KeyAscii As Short = Asc(e.KeyChar)
        If InStr(StringCadena, Chr(KeyAscii)) = 0 Then
            KeyAscii = 0
        Else
            If KeyAscii = 13 Then
                Me.TextBox4.Focus()
            End If

            If KeyAscii = 42 Then
                Buscar_Tabla("SUCURSAL", "DESSUCURSAL", "CODSUCURSAL", "NUMSUCURSAL", "Buscar Sucursal", "", "", "", "", "", "", "", "", "", "", "", "")
                If Not (Campo_clave_tablas = 0) Then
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
    ''' Lower system bound: '*' searches SISTEMAS, the description goes to Label14, and Enter goes
    ''' to TextBox5.
    ''' </summary>
    Private Sub TextBox4_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox4.KeyPress
        Dim KeyAscii As Short = Asc(e.KeyChar)
        If InStr(StringCadena, Chr(KeyAscii)) = 0 Then
            KeyAscii = 0
        Else
            If KeyAscii = 13 Then
                Me.TextBox5.Focus()
            End If

            If KeyAscii = 42 Then
                Buscar_Tabla("SISTEMAS", "DESSISTEMAS", "CODSISTEMAS", "NUMSISTEMAS", "Buscar Sistemas", "", "", "", "", "", "", "", "", "", "", "", "")
                If Not (Campo_clave_tablas = 0) Then
                    TextBox4.Tag = Campo_clave_tablas
                    TextBox4.Text = Campo_numero_tablas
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
    ''' Upper system bound: the description goes to Label15, and Enter moves on to the module combo.
    ''' </summary>
    Private Sub TextBox5_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox5.KeyPress
        Dim KeyAscii As Short = Asc(e.KeyChar)
        If InStr(StringCadena, Chr(KeyAscii)) = 0 Then
            KeyAscii = 0
        Else
            If KeyAscii = 13 Then
                Me.FlatComboBox1.Focus()
            End If

            If KeyAscii = 42 Then
                Buscar_Tabla("SISTEMAS", "DESSISTEMAS", "CODSISTEMAS", "NUMSISTEMAS", "Buscar Sistemas", "", "", "", "", "", "", "", "", "", "", "", "")
                If Not (Campo_clave_tablas = 0) Then
                    TextBox5.Tag = Campo_clave_tablas
                    TextBox5.Text = Campo_numero_tablas
                    Label15.Text = Campo_descripcion_tablas
                End If
                KeyAscii = 0
            End If
        End If

        If KeyAscii = 0 Then
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Only StringCadena filters these keys, not a digit list. Non-numeric text is later skipped by
    ''' the IsNumeric check in Validaciones, and Val in ArmarCondicion reads only the leading
    ''' digits, so "12a" becomes 12 and "abc" becomes 0.
    ''' </summary>
    Private Sub TextBox7_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox7.KeyPress
        Dim Keyascii As Long
        Keyascii = Asc(e.KeyChar)
        Dim numeros As String
        numeros = "0123456789" & Chr(8) & vbCr
        If InStr(StringCadena, Chr(Keyascii)) = 0 Then
            Keyascii = 0
        Else
            If Keyascii = 13 Then
                Me.TextBox8.Focus()
            End If
        End If

        If Keyascii = 0 Then
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Same filtering as TextBox7. Enter moves to Fecha1.
    ''' </summary>
    Private Sub TextBox8_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox8.KeyPress
        Dim Keyascii As Long
        Keyascii = Asc(e.KeyChar)
        Dim numeros As String
        numeros = "0123456789" & Chr(8) & vbCr
        If InStr(StringCadena, Chr(Keyascii)) = 0 Then
            Keyascii = 0
        Else
            If Keyascii = 13 Then
                Me.Fecha1.Focus()
            End If
        End If

        If Keyascii = 0 Then
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Enter moves to Fecha2. '*' shows Fecha1.Mensaje but, unlike the lookup fields, is not
    ''' zeroed, so the key still reaches the control.
    ''' </summary>
    Private Sub Fecha1_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Fecha1.KeyPress
        Dim KeyAscii As Short = Asc(e.KeyChar)
        If InStr(StringCadena, Chr(KeyAscii)) = 0 Then
            KeyAscii = 0
        Else
            If KeyAscii = 13 Then
                Me.Fecha2.Focus()
            End If

            If KeyAscii = 42 Then
                Mensaje(Me.Fecha1.Mensaje)
            End If
        End If

        If KeyAscii = 0 Then
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Enter moves to the Revertir button, which ends the Enter chain TextBox1, TextBox2, TextBox4,
    ''' TextBox5, combo, TextBox7, TextBox8, Fecha1, Fecha2.
    ''' </summary>
    Private Sub Fecha2_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Fecha2.KeyPress
        Dim KeyAscii As Short = Asc(e.KeyChar)
        If InStr(StringCadena, Chr(KeyAscii)) = 0 Then
            KeyAscii = 0
        Else
            If KeyAscii = 13 Then
                Me.cmdRevertir.Focus()
            End If

            If KeyAscii = 42 Then
                Mensaje(Me.Fecha2.Mensaje)
            End If
        End If

        If KeyAscii = 0 Then
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Enter moves from the module combo to the lower entry number.
    ''' </summary>
    Private Sub FlatComboBox1_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles FlatComboBox1.KeyPress
        Dim KeyAscii As Short = Asc(e.KeyChar)
        If InStr(StringCadena, Chr(KeyAscii)) = 0 Then
            KeyAscii = 0
        Else
            If KeyAscii = 13 Then
                Me.TextBox7.Focus()
            End If
        End If

        If KeyAscii = 0 Then
            e.Handled = True
        End If
    End Sub


    ''' <summary>
    ''' The arrow handlers follow the same order as Enter but wrap around: Up from TextBox1 goes to
    ''' Fecha2, and Down from Fecha2 comes back to TextBox1. Marking the key Handled stops the
    ''' control from processing the arrow itself.
    ''' </summary>
    Private Sub TextBox1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox1.KeyDown
        Select Case e.KeyCode
            Case Keys.Up
                Me.Fecha2.Focus()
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
                Me.TextBox4.Focus()
                e.Handled = True
        End Select
    End Sub

    Private Sub TextBox4_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox4.KeyDown
        Select Case e.KeyCode
            Case Keys.Up
                Me.TextBox2.Focus()
                e.Handled = True
            Case Keys.Down
                Me.TextBox5.Focus()
                e.Handled = True
        End Select
    End Sub

    Private Sub TextBox5_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox5.KeyDown
        Select Case e.KeyCode
            Case Keys.Up
                Me.TextBox4.Focus()
                e.Handled = True
            Case Keys.Down
                Me.FlatComboBox1.Focus()
                e.Handled = True
        End Select
    End Sub


    Private Sub TextBox7_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox7.KeyDown
        Select Case e.KeyCode
            Case Keys.Up
                Me.FlatComboBox1.Focus()
                e.Handled = True
            Case Keys.Down
                Me.TextBox8.Focus()
                e.Handled = True
        End Select
    End Sub

    Private Sub TextBox8_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox8.KeyDown
        Select Case e.KeyCode
            Case Keys.Up
                Me.TextBox7.Focus()
                e.Handled = True
            Case Keys.Down
                Me.Fecha1.Focus()
                e.Handled = True
        End Select
    End Sub

    Private Sub Fecha1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Fecha1.KeyDown
        Select Case e.KeyCode
            Case Keys.Up
                Me.TextBox8.Focus()
                e.Handled = True
            Case Keys.Down
                Me.Fecha2.Focus()
                e.Handled = True
        End Select
    End Sub

    Private Sub Fecha2_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Fecha2.KeyDown
        Select Case e.KeyCode
            Case Keys.Up
                Me.Fecha1.Focus()
                e.Handled = True
            Case Keys.Down
                Me.TextBox1.Focus()
                e.Handled = True
        End Select
    End Sub

    ''' <summary>
    ''' Up and Down here keep the combo from changing its selection with the arrows and move focus
    ''' instead.
    ''' </summary>
    Private Sub FlatComboBox1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles FlatComboBox1.KeyDown
        Select Case e.KeyCode
            Case Keys.Up
                Me.TextBox5.Focus()
                e.Handled = True
            Case Keys.Down
                Me.TextBox7.Focus()
                e.Handled = True
        End Select
    End Sub


    ''' <summary>
    ''' Runs after focus leaves the field. The textbox, its description label, the number column,
    ''' the table, the description column and EmpCodigo are passed to funcion.descripcion_rango, and
    ''' whatever text it returns goes to Mensaje.
    ''' </summary>
    Private Sub TextBox1_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox1.Validated
        Mensaje(funcion.descripcion_rango(TextBox1, Label2, "NUMSUCURSAL", "SUCURSAL", "DESSUCURSAL", EmpCodigo))
    End Sub

    Private Sub TextBox2_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox2.Validated
        Mensaje(funcion.descripcion_rango(TextBox2, Label4, "NUMSUCURSAL", "SUCURSAL", "DESSUCURSAL", EmpCodigo))
    End Sub

    Private Sub TextBox4_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox4.Validated
        Mensaje(funcion.descripcion_rango(TextBox4, Label14, "NUMSISTEMAS", "SISTEMAS", "DESSISTEMAS", EmpCodigo))
    End Sub

    Private Sub TextBox5_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox5.Validated
        Mensaje(funcion.descripcion_rango(TextBox5, Label15, "NUMSISTEMAS", "SISTEMAS", "DESSISTEMAS", EmpCodigo))
    End Sub

    ''' <summary>
    ''' Shows whatever message the date control reports once focus leaves it.
    ''' </summary>
    Private Sub Fecha1_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Fecha1.Validated
        Mensaje(Me.Fecha1.Mensaje)
    End Sub

    ''' <summary>
    ''' If the upper date is left empty it goes back to today, so leaving Fecha2 always leaves an
    ''' upper date.
    ''' </summary>
    Private Sub Fecha2_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Fecha2.Validated
        Mensaje(Me.Fecha2.Mensaje)

        If Me.Fecha2.FechaCadena = "" Then
            Me.Fecha2.Text = Today()
        End If
    End Sub

    ''' <summary>
    ''' Checks run in order, and the first failure shows a message, focuses the offending field and
    ''' returns False. Each range is checked only when both bounds are filled.
    ''' </summary>
    Private Function Validaciones() As Boolean

        ' Branch numbers are compared as text, the same way ArmarCondicion quotes NUMSUCURSAL in
        ' the SQL.
        If TextBox1.Text.Length <> 0 And TextBox2.Text.Length <> 0 Then
            If TextBox2.Text < TextBox1.Text Then
                Mensaje("El hasta no puede ser menor al desde. Favor Verifique....")
                TextBox2.Focus()
                Return False
            End If
        End If

        If TextBox4.Text.Length <> 0 And TextBox5.Text.Length <> 0 Then
            If TextBox5.Text < TextBox4.Text Then
                Mensaje("El hasta no puede ser menor al desde. Favor Verifique....")
                TextBox5.Focus()
                Return False
            End If
        End If

        ' A module is required. The blank row that CargarComboBox1 adds has CODMODULO 0, so
        ' leaving it selected fails here.
        If FlatComboBox1.SelectedValue = 0 Then
            Mensaje("Seleccione un Módulo")
            FlatComboBox1.Focus()
            Return False
        End If

        ' Entry numbers are compared as Long values only when both are numeric. For example, desde
        ' 5 and hasta 3 is rejected, while a non-numeric bound skips the check.
        If TextBox7.Text.Length <> 0 And TextBox8.Text.Length <> 0 Then
            If IsNumeric(TextBox7.Text.Trim) And IsNumeric(TextBox8.Text.Trim) Then
                If CLng(TextBox8.Text) < CLng(TextBox7.Text) Then
                    Mensaje("El hasta no puede ser menor al desde. Favor Verifique....")
                    TextBox8.Focus()
                    Return False
                End If
            End If
        End If

        ' The date order is checked through FechaDate only when both FechaCadena values are
        ' non-empty.
        If Me.Fecha1.FechaCadena <> "" And Me.Fecha2.FechaCadena <> "" Then
            If Me.Fecha2.FechaDate < Me.Fecha1.FechaDate Then
                Mensaje("La fecha hasta debe ser mayor a la fecha desde")
                Me.Fecha2.Focus()
                Return False
            End If
        End If

        Return True

    End Function

    ''' <summary>
    ''' Builds the filters sent to RevertirAsiento. First, funcion.Descripcion_Tabla receives a CASE
    ''' expression, the join of MOVIASIENTOMOVI with MOVIASIENTO, the column M.CODMODULO, the
    ''' selected module and EmpCodigo. The CASE gives '' when all five origin columns are null, and
    ''' the one non-null column's name when exactly one of CODPRESTAMO, CODCANCELACION, CODEGRESO or
    ''' CODINGRESO is set. Otherwise it gives 'CODCOBRO', which covers CODCOBRO alone and any mix of
    ''' two or more columns.
    ''' </summary>
    Private Sub ArmarCondicion()
        condicion = ""
        condicionAsiento = ""

        Dim ColumnaFecha As String = funcion.Descripcion_Tabla("CASE WHEN MAX(CODINGRESO) IS NULL AND MAX(CODEGRESO) IS NULL AND MAX(CODCANCELACION) IS NULL AND MAX(CODCOBRO) IS NULL AND MAX(CODPRESTAMO) IS NULL THEN '' WHEN MAX(CODINGRESO) IS NULL AND MAX(CODEGRESO) IS NULL AND MAX(CODCANCELACION) IS NULL AND MAX(CODCOBRO) IS NULL THEN 'CODPRESTAMO' WHEN MAX(CODINGRESO) IS NULL AND MAX(CODEGRESO) IS NULL AND MAX(CODPRESTAMO) IS NULL  AND MAX(CODCOBRO) IS NULL THEN 'CODCANCELACION' WHEN MAX(CODINGRESO) IS NULL AND MAX(CODPRESTAMO) IS NULL AND MAX(CODCANCELACION) IS NULL AND MAX(CODCOBRO) IS NULL  THEN 'CODEGRESO' WHEN MAX(CODEGRESO) IS NULL AND MAX(CODPRESTAMO) IS NULL AND MAX(CODCANCELACION) IS NULL AND MAX(CODCOBRO) IS NULL THEN 'CODINGRESO' ELSE 'CODCOBRO' END ", "MOVIASIENTOMOVI MM INNER JOIN MOVIASIENTO M ON MM.CODASIENTO = M.CODASIENTO", "M.CODMODULO", Me.FlatComboBox1.SelectedValue, EmpCodigo)

        ' Each of the six possible results adds exactly one prefix, and every prefix ends in WHERE
        ' M.CODEMPRESA, so all later clauses can start with AND.
        If ColumnaFecha = "" Then
            condicion = condicion & " WHERE M.CODEMPRESA = " & EmpCodigo & " "
        End If

        If ColumnaFecha = "CODINGRESO" Then
            ' Income lines are matched on both the header code and the detail code.
            condicion = condicion & " INNER JOIN PRESTAMOCAJAINGRESODET IDE ON MM.CODINGRESO = IDE.CODINGRESO  AND MM.CODINGRESODET = IDE.CODINGRESODET  WHERE M.CODEMPRESA = " & EmpCodigo & " "
        End If

        If ColumnaFecha = "CODEGRESO" Then
            condicion = condicion & " INNER JOIN PRESTAMOCAJAEGRESO E ON MM.CODEGRESO = E.CODEGRESO  WHERE M.CODEMPRESA = " & EmpCodigo & " "
        End If

        If ColumnaFecha = "CODCANCELACION" Then
            condicion = condicion & " INNER JOIN PRESTAMOCANCELACION PC ON MM.CODCANCELACION = PC.CODCANCELACION  WHERE M.CODEMPRESA = " & EmpCodigo & " "
        End If

        If ColumnaFecha = "CODPRESTAMO" Then
            ' Loan movements are matched per installment, using CODPRESTAMO together with
            ' NUMCUOTA.
            condicion = condicion & " INNER JOIN ASOCIACIONPRESTAMODET AP ON MM.CODPRESTAMO = AP.CODPRESTAMO AND MM.NUMCUOTA = AP.NUMCUOTA  WHERE M.CODEMPRESA = " & EmpCodigo & " "
        End If

        If ColumnaFecha = "CODCOBRO" Then
            condicion = condicion & " INNER JOIN ASOCIACIONCOBROCAB C ON MM.CODCOBRO = C.CODCOBRO  WHERE M.CODEMPRESA = " & EmpCodigo & " "
        End If

        ' Both bounds are inclusive, and a missing bound adds only the other side. Single quotes
        ' are doubled, so a typed O'1 becomes the literal 'O''1'.
        If Me.TextBox1.Text.Length <> 0 And TextBox2.Text.Length <> 0 Then
            condicion = condicion & "AND S.NUMSUCURSAL >= '" & Me.TextBox1.Text.Replace("'", "''") & "' AND S.NUMSUCURSAL <= '" & Me.TextBox2.Text.Replace("'", "''") & "' "
        End If

        If TextBox1.Text.Length <> 0 And TextBox2.Text.Length = 0 Then
            condicion = condicion & "AND S.NUMSUCURSAL >= '" & Me.TextBox1.Text.Replace("'", "''") & "'"
        End If

        If TextBox1.Text.Length = 0 And TextBox2.Text.Length <> 0 Then
            condicion = condicion & "AND S.NUMSUCURSAL <= '" & Me.TextBox2.Text.Replace("'", "''") & "' "
        End If

        ' The system range follows the same three cases and quoting as the branch range.
        If Me.TextBox4.Text.Length <> 0 And TextBox5.Text.Length <> 0 Then
            condicion = condicion & "AND SI.NUMSISTEMAS >= '" & Me.TextBox4.Text.Replace("'", "''") & "' AND SI.NUMSISTEMAS <= '" & Me.TextBox5.Text.Replace("'", "''") & "' "
        End If

        If TextBox4.Text.Length <> 0 And TextBox5.Text.Length = 0 Then
            condicion = condicion & "AND SI.NUMSISTEMAS >= '" & Me.TextBox4.Text.Replace("'", "''") & "'"
        End If

        If TextBox4.Text.Length = 0 And TextBox5.Text.Length <> 0 Then
            condicion = condicion & "AND SI.NUMSISTEMAS <= '" & Me.TextBox5.Text.Replace("'", "''") & "' "
        End If

        ' Always true when called from cmdRevertir, because Validaciones has already rejected
        ' module 0.
        If Me.FlatComboBox1.SelectedValue <> 0 Then condicion = condicion & "AND M.CODMODULO = " & Me.FlatComboBox1.SelectedValue & " "

        ' These clauses go to condicionAsiento, not condicion. For example, 100 and 250 produce
        ' "AND A.NUMASIENTO >= 100 AND A.NUMASIENTO <= 250 ". Val never throws on bad text.
        If Me.TextBox7.Text.Length <> 0 And TextBox8.Text.Length <> 0 Then
            condicionAsiento = condicionAsiento & "AND A.NUMASIENTO >= " & Val(Me.TextBox7.Text) & " AND A.NUMASIENTO <= " & Val(Me.TextBox8.Text) & " "
        End If

        If Me.TextBox7.Text.Length <> 0 And TextBox8.Text.Length = 0 Then
            condicionAsiento = condicionAsiento & "AND A.NUMASIENTO >= " & Val(Me.TextBox7.Text) & ""
        End If

        If Me.TextBox7.Text.Length = 0 And TextBox8.Text.Length <> 0 Then
            condicionAsiento = condicionAsiento & "AND A.NUMASIENTO <= " & Val(Me.TextBox8.Text) & " "
        End If

        ' Covers whole days: the lower bound starts at 00:00:00 and the upper bound ends at
        ' 23:59:59. If both fields hold the same FechaCadena, the filter spans that single day.
        If Me.Fecha1.FechaCadena <> "" And Me.Fecha2.FechaCadena <> "" Then
            condicion = condicion & " AND M.FECHAASIENTO >= CAST('" & Me.Fecha1.FechaCadena & " 00:00:00 ' AS DATETIME) AND M.FECHAASIENTO <= CAST('" & Me.Fecha2.FechaCadena & " 23:59:59 ' AS DATETIME) "
        End If
        If Me.Fecha1.FechaCadena <> "" And Me.Fecha2.FechaCadena = "" Then
            condicion = condicion & " AND M.FECHAASIENTO >= CAST('" & Me.Fecha1.FechaCadena & " 00:00:00 ' AS DATETIME) "
        End If
        If Me.Fecha1.FechaCadena = "" And Me.Fecha2.FechaCadena <> "" Then
            condicion = condicion & " AND M.FECHAASIENTO <= CAST('" & Me.Fecha2.FechaCadena & " 23:59:59 ' AS DATETIME) "
        End If
    End Sub

    ''' <summary>
    ''' Loads the modules for EmpCodigo, appends a blank row with CODMODULO 0 and binds the combo to
    ''' it. The result must contain a table named "Table" with DESMODULO and CODMODULO columns. For
    ''' example, 4 modules give i = 5, the blank row goes to index 4, and SelectedIndex is set to 4.
    ''' </summary>
    Private Sub CargarComboBox1()
        ds1 = (sentIntegracion.Modulos(EmpCodigo))
        i = ds1.Tables("Table").Rows.Count + 1
        newRow1 = ds1.Tables("Table").NewRow()
        ds1.Tables("Table").Rows.Add(newRow1)
        ds1.Tables("Table").Rows(i - 1).Item("DESMODULO") = ""
        ds1.Tables("Table").Rows(i - 1).Item("CODMODULO") = 0

        ' Because DataSource is the whole DataSet, the member paths must carry the "Table."
        ' prefix.
        FlatComboBox1.DataSource = (ds1)
        FlatComboBox1.DisplayMember = "Table.DESMODULO"
        FlatComboBox1.ValueMember = "Table.CODMODULO"
        ' Selects the blank row last so that a real module must be chosen before Validaciones
        ' passes.
        FlatComboBox1.SelectedIndex = FlatComboBox1.Items.Count - 1
    End Sub


End Class
End Namespace
