' Lets the user set optional ranges of branch, system, movement number and date, plus a module,
' then hands a SQL condition built from them to a welriTix transfer call. On load, Texto, Limpiar,
' AsignarEventos and Configuraciones run in that order, and ElriVo.xml supplies the saved window
' state and gradient colours, which _Closing writes back. Each field filters keystrokes, moves
' focus on Enter and the arrow keys, and can open a lookup with '*'. cmdTraspasar_Click runs
' Validaciones, then ArmarCondicion into the shared condicion field, then asks for confirmation,
' and picks one of two transfer calls by the selected module.
Imports System.Windows.Forms.Form
Imports System.Drawing.Drawing2D
Imports System.IO
Imports System.Xml

Namespace IntegracionContable
Public Class TraspasoContabilidad
    ''' <summary>
    ''' One shared instance serves both the module list in CargarComboBox1 and the two transfer
    ''' calls in cmdTraspasar_Click.
    ''' </summary>
    Dim welriTix As New WelriTix.welriTix
    Dim i, tipo As Integer
    ''' <summary>
    ''' condicion is rebuilt by ArmarCondicion and read by cmdTraspasar_Click. Color1 and Color2 are
    ''' filled only in ColorChanged and are written to ElriVo.xml by _Closing.
    ''' </summary>
    Dim condicion, orden, Color1, Color2 As String
    Dim canDecimales As Long
    ''' <summary>
    ''' ds1 stays bound as the combo's DataSource after CargarComboBox1, so it must not be replaced
    ''' without rebinding.
    ''' </summary>
    Dim ds1 As DataSet
    Dim newRow1 As DataRow

#Region "Generales del Formulario"
    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub
    ''' <summary>
    ''' The gradient is painted from the two pickers, so a change must repaint the form. The colour
    ''' names are kept as strings because _Closing stores them as text.
    ''' </summary>
    Private Sub ColorChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles BottomRightColor.ColorChanged, TopLeftColor.ColorChanged
        Me.Refresh()
        Color1 = Me.TopLeftColor.Color.Name.ToString()
        Color2 = Me.BottomRightColor.Color.Name.ToString()
    End Sub
    ''' <summary>
    ''' Paints a diagonal gradient from TopLeftColor at the top-left corner to BottomRightColor at
    ''' the bottom-right, across the whole client area, instead of a plain background.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)
        Dim br As Brush = Nothing
        ' Any exception while building the brush or filling the area is swallowed. The background
        ' is then left unpainted and the form keeps running.
        Try
            br = New LinearGradientBrush(Me.ClientRectangle, TopLeftColor.Color, BottomRightColor.Color, LinearGradientMode.ForwardDiagonal)
            e.Graphics.FillRectangle(br, Me.ClientRectangle)
        Catch
        Finally
            ' Finally releases the GDI brush even when the fill failed.
            If Not br Is Nothing Then br.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' The gradient is stretched over the current client rectangle, so after a resize the whole
    ''' form must be repainted, not just the newly exposed strip.
    ''' </summary>
    Private Sub _Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        Me.Refresh()
    End Sub
#End Region

#Region "Rutinas de Usuario"
    Private Sub _Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Texto sets the captions and hooks the Escape handler before Limpiar fills the fields and
        ' the module combo. Configuraciones runs last so the saved window state and colours
        ' override the designer values.
        Texto()
        Limpiar()
        AsignarEventos(Me)
        Configuraciones()
    End Sub
    ''' <summary>
    ''' Reads ElriVo.xml from the folder of the executing assembly. The file must exist, because
    ''' XmlDocument.Load throws otherwise. Under configuration/Usuario, "add" entries are matched by
    ''' key. The form name holds "1" for maximized and anything else for normal, and the form name
    ''' plus Color1 or Color2 holds a colour name. Missing keys leave the designer defaults.
    ''' </summary>
    Private Sub Configuraciones()
        ' Settings are read from the folder holding the running assembly, not from the current
        ' working directory.
        Dim newAssembly As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly
        Dim assemblyLocation As String = newAssembly.Location
        Dim sAppPath As String = assemblyLocation
        sAppPath = System.IO.Path.GetDirectoryName(assemblyLocation)
        Dim xmlFile = New FileInfo(sAppPath & "\ElriVo.xml")
        Dim xmlDoc As XmlDocument = New XmlDocument()
        xmlDoc.Load(xmlFile.FullName)

        Dim nodes As XmlNode
        ' Every "add" child is tested against all three keys. A key equal to the bare form name
        ' sets the window state, and keys with the Color1 or Color2 suffix set the pickers.
        ' Children with other names are skipped.
        For Each nodes In xmlDoc.Item("configuration").Item("Usuario")
            If nodes.Name = "add" Then
                If nodes.Attributes.GetNamedItem("key").Value = Me.Name.ToString Then
                    If nodes.Attributes.GetNamedItem("value").Value = "1" Then
                        Me.WindowState = FormWindowState.Maximized
                    Else
                        Me.WindowState = FormWindowState.Normal
                    End If
                End If
                If nodes.Attributes.GetNamedItem("key").Value = Me.Name.ToString + "Color1" Then
                    TopLeftColor.Color = Drawing.Color.FromName(nodes.Attributes.GetNamedItem("value").Value.ToString)
                End If
                If nodes.Attributes.GetNamedItem("key").Value = Me.Name.ToString + "Color2" Then
                    BottomRightColor.Color = Drawing.Color.FromName(nodes.Attributes.GetNamedItem("value").Value.ToString)
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Rewrites only keys that already exist in ElriVo.xml and never adds new ones, then saves the
    ''' whole file.
    ''' </summary>
    Private Sub _Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        ' The file is loaded fresh at close, so keys belonging to other forms are kept as they are
        ' on disk.
        Dim newAssembly As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly
        Dim assemblyLocation As String = newAssembly.Location
        Dim sAppPath As String = assemblyLocation
        sAppPath = System.IO.Path.GetDirectoryName(assemblyLocation)
        Dim xmlFile = New FileInfo(sAppPath & "\ElriVo.xml")
        Dim xmlDoc As XmlDocument = New XmlDocument()
        xmlDoc.Load(xmlFile.FullName)

        Dim nodes As XmlNode
        For Each nodes In xmlDoc.Item("configuration").Item("Usuario")
            If nodes.Name = "add" Then
                If nodes.Attributes.GetNamedItem("key").Value = Me.Name.ToString Then
                    ' Only Maximized writes "1". Normal and Minimized both write "0", so a form
                    ' closed while minimized reopens as Normal.
                    If Me.WindowState = FormWindowState.Maximized Then
                        nodes.Attributes.GetNamedItem("value").Value = "1"
                    Else
                        nodes.Attributes.GetNamedItem("value").Value = "0"
                    End If
                End If
                If nodes.Attributes.GetNamedItem("key").Value = Me.Name.ToString + "Color1" Then
                    nodes.Attributes.GetNamedItem("value").Value = Color1
                End If
                If nodes.Attributes.GetNamedItem("key").Value = Me.Name.ToString + "Color2" Then
                    nodes.Attributes.GetNamedItem("value").Value = Color2
                End If
            End If
        Next
        ' Save rewrites the whole file, including the keys of other forms, in the same place it
        ' was read from.
        xmlDoc.Save(xmlFile.FullName)
    End Sub
    ''' <summary>
    ''' Character 27 is Escape. Texto attaches this handler to the form's own KeyPress with
    ''' AddHandler, because it has no Handles clause.
    ''' </summary>
    Private Sub Salir(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)
        Dim keyascii As Short = Asc(e.KeyChar)
        If keyascii = 27 Then Call Me.Close()
    End Sub
    Private Sub Limpiar()
        TextBox1.Text = ""
        TextBox2.Text = ""
        TextBox4.Text = ""
        TextBox5.Text = ""
        TextBox7.Text = ""
        TextBox8.Text = ""
        Label2.Text = ""
        Label4.Text = ""
        Label10.Text = ""
        Label12.Text = ""
        Label14.Text = ""
        Label15.Text = ""
        ' Reloading the combo also puts the selection back on the blank "all modules" row appended
        ' in CargarComboBox1.
        Call CargarComboBox1()
        Fecha1.ResetText()
        Fecha2.ResetText()
        ' The upper date defaults to today, so a cleared screen filters up to the current day
        ' unless Fecha2 is changed.
        Fecha2.Text = Today.ToShortDateString
        ' Zero is the value the '*' lookup handlers treat as "nothing picked", so clearing it
        ' keeps an earlier choice from being reused.
        Campo_clave_tablas = 0
        TextBox1.Focus()
    End Sub
    Private Sub Texto()
        Label1.Text = "Desde Sucursal*"
        Label3.Text = "Hasta Sucursal*"
        Label9.Text = "Desde Fecha"
        Label11.Text = "Hasta Fecha"
        Label13.Text = "Desde Sistema*"
        Label8.Text = "Hasta Sistema*"
        Label16.Text = "Módulo"
        Label7.Text = "Desde Número"
        Label5.Text = "Hasta Número"

        cmdTraspasar.Text = "&Traspasar"
        cmdLimpiar.Text = "Li&mpiar"

        ' Ampersands in the captions above make T and M keyboard mnemonics for the two buttons.
        Tool1.SetToolTip(Me.cmdTraspasar, "Traspasa las propuestas a Contabilidad")
        Tool1.SetToolTip(Me.cmdLimpiar, "Limpia la pantalla")
        AddHandler Me.KeyPress, AddressOf Salir
    End Sub
    Private Sub cmdLimpiar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdLimpiar.Click
        Call Limpiar()
    End Sub
#End Region

#Region "Validaciones del Formulario"
    Private Sub TextBox1_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox1.KeyPress
        Dim keyascii As Short = Asc(e.KeyChar)
        ' A character missing from StringCadena is dropped by marking the event handled. Enter
        ' (13) and '*' (42) are tested only in the Else branch, so they act only when StringCadena
        ' contains them.
        If InStr(StringCadena, Chr(keyascii)) = 0 Then
            keyascii = 0
        Else
            If keyascii = 13 Then TextBox2.Focus()
            ' '*' opens the branch lookup. On a non-zero pick, the key goes to Tag, the branch
            ' number to Text and the description to Label2. The asterisk itself is always
            ' swallowed, even if the lookup is cancelled.
            If keyascii = 42 Then
                Call Buscar_Tabla("SUCURSAL", "DESSUCURSAL", "CODSUCURSAL", "NUMSUCURSAL", "Buscar Sucursal", "", "", "", "", "", "", "", "", "", "", "", "")
                If Campo_clave_tablas <> 0 Then
                    TextBox1.Tag = Campo_clave_tablas
                    TextBox1.Text = Campo_numero_tablas
                    Label2.Text = Campo_descripcion_tablas
                End If
                keyascii = 0
            End If
        End If
        If keyascii = 0 Then e.Handled = True
    End Sub
    Private Sub TextBox2_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox2.KeyPress
        Dim keyascii As Short = Asc(e.KeyChar)
        If InStr(StringCadena, Chr(keyascii)) = 0 Then
            keyascii = 0
        Else
            ' Enter follows the same forward chain as the Down arrow: TextBox1, TextBox2,
            ' TextBox4, TextBox5, FlatComboBox1, TextBox7, TextBox8, Fecha1, Fecha2, then
            ' cmdTraspasar.
            If keyascii = 13 Then TextBox4.Focus()
            If keyascii = 42 Then
                Call Buscar_Tabla("SUCURSAL", "DESSUCURSAL", "CODSUCURSAL", "NUMSUCURSAL", "Buscar Sucursal", "", "", "", "", "", "", "", "", "", "", "", "")
                If Campo_clave_tablas <> 0 Then
                    TextBox2.Tag = Campo_clave_tablas
                    TextBox2.Text = Campo_numero_tablas
                    Label4.Text = Campo_descripcion_tablas
                End If
                keyascii = 0
            End If
        End If
        If keyascii = 0 Then e.Handled = True
    End Sub
    Private Sub TextBox4_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox4.KeyPress
        Dim keyascii As Short = Asc(e.KeyChar)
        If InStr(StringCadena, Chr(keyascii)) = 0 Then
            keyascii = 0
        Else
            If keyascii = 13 Then TextBox5.Focus()
            ' The system fields reuse the branch pattern against the SISTEMAS table, and their
            ' descriptions go to Label14 and Label15.
            If keyascii = 42 Then
                Call Buscar_Tabla("SISTEMAS", "DESSISTEMAS", "CODSISTEMAS", "NUMSISTEMAS", "Buscar Sistemas", "", "", "", "", "", "", "", "", "", "", "", "")
                If Campo_clave_tablas <> 0 Then
                    TextBox4.Tag = Campo_clave_tablas
                    TextBox4.Text = Campo_numero_tablas
                    Label14.Text = Campo_descripcion_tablas
                End If
                keyascii = 0
            End If
        End If
        If keyascii = 0 Then e.Handled = True
    End Sub
    Private Sub TextBox5_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox5.KeyPress
        Dim keyascii As Short = Asc(e.KeyChar)
        If InStr(StringCadena, Chr(keyascii)) = 0 Then
            keyascii = 0
        Else
            If keyascii = 13 Then FlatComboBox1.Focus()
            If keyascii = 42 Then
                Call Buscar_Tabla("SISTEMAS", "DESSISTEMAS", "CODSISTEMAS", "NUMSISTEMAS", "Buscar Sistemas", "", "", "", "", "", "", "", "", "", "", "", "")
                If Campo_clave_tablas <> 0 Then
                    TextBox5.Tag = Campo_clave_tablas
                    TextBox5.Text = Campo_numero_tablas
                    Label15.Text = Campo_descripcion_tablas
                End If
                keyascii = 0
            End If
        End If
        If keyascii = 0 Then e.Handled = True
    End Sub
    Private Sub TextBox7_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox7.KeyPress
        Dim keyascii As Long = Asc(e.KeyChar)
        Dim valnum As String = "0123456789" & Chr(8) & Chr(13)
        ' The movement-number fields have no lookup. They only filter characters and move focus on
        ' Enter.
        If InStr(StringCadena, Chr(keyascii)) = 0 Then
            keyascii = 0
        Else
            If keyascii = 13 Then TextBox8.Focus()
        End If
        If keyascii = 0 Then e.Handled = True
    End Sub
    Private Sub TextBox8_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox8.KeyPress
        Dim keyascii As Long = Asc(e.KeyChar)
        Dim valnum As String = "0123456789" & Chr(8) & Chr(13)
        If InStr(StringCadena, Chr(keyascii)) = 0 Then
            keyascii = 0
        Else
            If keyascii = 13 Then Fecha1.Focus()
        End If
        If keyascii = 0 Then e.Handled = True
    End Sub
    Private Sub Fecha1_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Fecha1.KeyPress
        Dim keyascii As Short = Asc(e.KeyChar)
        If InStr(StringCadena, Chr(keyascii)) = 0 Then
            keyascii = 0
        Else
            If keyascii = 13 Then Fecha2.Focus()
            ' In the date fields, '*' shows the control's own Mensaje text instead of opening a
            ' lookup.
            If keyascii = 42 Then Call Mensaje(Fecha1.Mensaje)
        End If
        If keyascii = 0 Then e.Handled = True
    End Sub
    Private Sub Fecha2_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Fecha2.KeyPress
        Dim keyascii As Short = Asc(e.KeyChar)
        If InStr(StringCadena, Chr(keyascii)) = 0 Then
            keyascii = 0
        Else
            If keyascii = 13 Then cmdTraspasar.Focus()
            If keyascii = 42 Then Call Mensaje(Fecha2.Mensaje)
        End If
        If keyascii = 0 Then e.Handled = True
    End Sub
    Private Sub FlatComboBox1_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles FlatComboBox1.KeyPress
        Dim keyascii As Short = Asc(e.KeyChar)
        If InStr(StringCadena, Chr(keyascii)) = 0 Then
            keyascii = 0
        Else
            If keyascii = 13 Then TextBox7.Focus()
        End If
        If keyascii = 0 Then e.Handled = True
    End Sub


    ''' <summary>
    ''' Up and Down walk the same field chain as Enter, and the ends wrap: Up from TextBox1 goes to
    ''' Fecha2, and Down from Fecha2 goes back to TextBox1. Handled keeps the key from reaching the
    ''' control itself.
    ''' </summary>
    Private Sub TextBox1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox1.KeyDown
        Select Case e.KeyCode
            Case Keys.Up
                Fecha2.Focus() : e.Handled = True
            Case Keys.Down
                TextBox2.Focus() : e.Handled = True
        End Select
    End Sub
    Private Sub TextBox2_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox2.KeyDown
        Select Case e.KeyCode
            Case Keys.Up
                TextBox1.Focus() : e.Handled = True
            Case Keys.Down
                TextBox4.Focus() : e.Handled = True
        End Select
    End Sub
    Private Sub TextBox4_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox4.KeyDown
        Select Case e.KeyCode
            Case Keys.Up
                TextBox2.Focus() : e.Handled = True
            Case Keys.Down
                TextBox5.Focus() : e.Handled = True
        End Select
    End Sub
    Private Sub TextBox5_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox5.KeyDown
        Select Case e.KeyCode
            Case Keys.Up
                TextBox4.Focus() : e.Handled = True
            Case Keys.Down
                FlatComboBox1.Focus() : e.Handled = True
        End Select
    End Sub
    Private Sub TextBox7_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox7.KeyDown
        Select Case e.KeyCode
            Case Keys.Up
                FlatComboBox1.Focus() : e.Handled = True
            Case Keys.Down
                TextBox8.Focus() : e.Handled = True
        End Select
    End Sub
    Private Sub TextBox8_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox8.KeyDown
        Select Case e.KeyCode
            Case Keys.Up
                TextBox7.Focus() : e.Handled = True
            Case Keys.Down
                Fecha1.Focus() : e.Handled = True
        End Select
    End Sub
    Private Sub Fecha1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Fecha1.KeyDown
        Select Case e.KeyCode
            Case Keys.Up
                TextBox8.Focus() : e.Handled = True
            Case Keys.Down
                Fecha2.Focus() : e.Handled = True
        End Select
    End Sub
    Private Sub Fecha2_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Fecha2.KeyDown
        Select Case e.KeyCode
            Case Keys.Up
                Fecha1.Focus() : e.Handled = True
            Case Keys.Down
                TextBox1.Focus() : e.Handled = True
        End Select
    End Sub
    Private Sub FlatComboBox1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles FlatComboBox1.KeyDown
        Select Case e.KeyCode
            Case Keys.Up
                TextBox5.Focus() : e.Handled = True
            Case Keys.Down
                TextBox7.Focus() : e.Handled = True
        End Select
    End Sub
    Private Sub TextBox1_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox1.Validated
        ' After focus leaves the field, descripcion_rango receives the text box, its description
        ' label, the number column, the table, the description column and EmpCodigo, and its
        ' result goes straight to Mensaje.
        Call Mensaje(funcion.descripcion_rango(TextBox1, Label2, "NUMSUCURSAL", "SUCURSAL", "DESSUCURSAL", EmpCodigo))
    End Sub
    Private Sub TextBox2_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox2.Validated
        Call Mensaje(funcion.descripcion_rango(TextBox2, Label4, "NUMSUCURSAL", "SUCURSAL", "DESSUCURSAL", EmpCodigo))
    End Sub
    Private Sub TextBox4_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox4.Validated
        Call Mensaje(funcion.descripcion_rango(TextBox4, Label14, "NUMSISTEMAS", "SISTEMAS", "DESSISTEMAS", EmpCodigo))
    End Sub
    Private Sub TextBox5_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox5.Validated
        Call Mensaje(funcion.descripcion_rango(TextBox5, Label15, "NUMSISTEMAS", "SISTEMAS", "DESSISTEMAS", EmpCodigo))
    End Sub
    Private Sub Fecha1_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Fecha1.Validated
        Mensaje(Fecha1.Mensaje)
    End Sub
    Private Sub Fecha2_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Fecha2.Validated
        Mensaje(Fecha2.Mensaje)
        ' A blank upper date is refilled with today, so leaving Fecha2 empty never removes the
        ' upper date bound.
        If Fecha2.FechaCadena = "" Then Fecha2.Text = Today
    End Sub
#End Region

#Region "Traspaso"
    Private Sub cmdTraspasar_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdTraspasar.Click
        If Validaciones() Then
            ' The condition is built before the confirmation dialog, so it reflects the fields as
            ' they stand when the button is pressed.
            ArmarCondicion()
            Dim frmConfirmar As New frmMensaje
            frmConfirmar.lblMensaje.Text = "Esta seguro que desea realizar el traspaso?"
            frmConfirmar.ShowDialog()
            If frmConfirmar.DialogResult = Windows.Forms.DialogResult.Yes Then
                ' Only a module value of 416 takes the TraspasoAContabilidadCobroPer path. Every
                ' other value, including 0 from the blank row, uses TraspasoAContabilidad. Both
                ' get the same condition, user and company, and their result is shown through
                ' Mensaje.
                If FlatComboBox1.SelectedValue <> 416 Then
                    Call Mensaje(welriTix.TraspasoAContabilidad(condicion, UsuCodigo, EmpCodigo))
                Else
                    Call Mensaje(welriTix.TraspasoAContabilidadCobroPer(condicion, UsuCodigo, EmpCodigo))
                End If

            End If
            ' A form shown with ShowDialog is not disposed when it closes, so it is released here
            ' whichever button was pressed.
            frmConfirmar.Dispose()
        End If
    End Sub
    ''' <summary>
    ''' Returns True unless a range is inverted. Each range is checked only when both ends are
    ''' filled. The first failure shows a message, moves focus to the "hasta" field and returns
    ''' False.
    ''' </summary>
    Private Function Validaciones() As Boolean
        Validaciones = True
        If TextBox1.Text.Length <> 0 And TextBox2.Text.Length <> 0 Then
            ' Branch and system numbers are compared as strings, matching the quoted string
            ' comparison that ArmarCondicion sends for these columns.
            If (TextBox2.Text < TextBox1.Text) = True Then
                Mensaje("El hasta no puede ser menor al desde. Favor Verifique....")
                TextBox2.Focus()
                Return False
            End If
        End If
        If TextBox4.Text.Length <> 0 And TextBox5.Text.Length <> 0 Then
            If (TextBox5.Text < TextBox4.Text) = True Then
                Mensaje("El hasta no puede ser menor al desde. Favor Verifique....")
                TextBox5.Focus()
                Return False
            End If
        End If
        If TextBox7.Text.Length <> 0 And TextBox8.Text.Length <> 0 Then
            ' Non-numeric movement numbers skip this check. ArmarCondicion still turns them into
            ' numbers through NumeroSql.
            If (IsNumeric(TextBox7.Text.Trim) And IsNumeric(TextBox8.Text.Trim)) = True Then
                If (CLng(TextBox8.Text) < CLng(TextBox7.Text)) = True Then
                    Mensaje("El hasta no puede ser menor al desde. Favor Verifique....")
                    TextBox8.Focus()
                    Return False
                End If
            End If
        End If
        If Fecha1.FechaCadena <> "" And Fecha2.FechaCadena <> "" Then
            ' Dates are compared as FechaDate values rather than as text, so the display format
            ' does not affect the order.
            If Fecha2.FechaDate < Fecha1.FechaDate Then
                Mensaje("La fecha hasta debe ser mayor a la fecha desde")
                Fecha2.Focus()
                Return False
            End If
        End If
    End Function
    Private Function TextoSql(ByVal valor As String) As String
        ' Doubling single quotes keeps a value inside its quoted SQL literal, so O'Brien becomes
        ' O''Brien.
        Return Replace(valor, "'", "''")
    End Function
    Private Function NumeroSql(ByVal valor As String) As String
        ' Val reads the leading numeric part with '.' as the decimal point, and Fix truncates
        ' toward zero. For example, "12.9" gives "12", "-3.7" gives "-3", "12ab" gives "12" and ""
        ' gives "0". The invariant culture keeps the digits free of local separators.
        Return Fix(Val(valor)).ToString(Globalization.CultureInfo.InvariantCulture)
    End Function
    ''' <summary>
    ''' Each fragment starts with AND, so condicion is a run of extra conditions on the aliases S,
    ''' SI and M, and it is empty when no filter is set. Each pair of fields yields a closed range,
    ''' a lower bound only or an upper bound only. For example, TextBox1 "001" with TextBox2 empty
    ''' gives AND S.NUMSUCURSAL &gt;= '001'.
    ''' </summary>
    Private Sub ArmarCondicion()
        condicion = ""
        '---------------------------------------------
        If TextBox1.Text.Length <> 0 And TextBox2.Text.Length <> 0 Then
            condicion = condicion & "AND S.NUMSUCURSAL >= '" & TextoSql(TextBox1.Text) & "' AND S.NUMSUCURSAL <= '" & TextoSql(TextBox2.Text) & "' "
        End If
        If TextBox1.Text.Length <> 0 And TextBox2.Text.Length = 0 Then
            condicion = condicion & "AND S.NUMSUCURSAL >= '" & TextoSql(TextBox1.Text) & "'"
        End If
        If TextBox1.Text.Length = 0 And TextBox2.Text.Length <> 0 Then
            condicion = condicion & "AND S.NUMSUCURSAL <= '" & TextoSql(TextBox2.Text) & "' "
        End If
        If TextBox4.Text.Length <> 0 And TextBox5.Text.Length <> 0 Then
            condicion = condicion & "AND SI.NUMSISTEMAS >= '" & TextoSql(TextBox4.Text) & "' AND SI.NUMSISTEMAS <= '" & TextoSql(TextBox5.Text) & "' "
        End If
        If TextBox4.Text.Length <> 0 And TextBox5.Text.Length = 0 Then
            condicion = condicion & "AND SI.NUMSISTEMAS >= '" & TextoSql(TextBox4.Text) & "'"
        End If
        If TextBox4.Text.Length = 0 And TextBox5.Text.Length <> 0 Then
            condicion = condicion & "AND SI.NUMSISTEMAS <= '" & TextoSql(TextBox5.Text) & "' "
        End If
        ' Zero is the blank row appended by CargarComboBox1, so it adds no module filter.
        If FlatComboBox1.SelectedValue <> 0 Then
            condicion = condicion & "AND M.CODMODULO = " & FlatComboBox1.SelectedValue & " "
        End If
        If TextBox7.Text.Length <> 0 And TextBox8.Text.Length <> 0 Then
            condicion = condicion & "AND M.NUMMOVIMIENTO >= " & NumeroSql(TextBox7.Text) & " AND M.NUMMOVIMIENTO <= " & NumeroSql(TextBox8.Text) & " "
        End If
        If TextBox7.Text.Length <> 0 And TextBox8.Text.Length = 0 Then
            condicion = condicion & "AND M.NUMMOVIMIENTO >= " & NumeroSql(TextBox7.Text) & ""
        End If
        If TextBox7.Text.Length = 0 And TextBox8.Text.Length <> 0 Then
            condicion = condicion & "AND M.NUMMOVIMIENTO <= " & NumeroSql(TextBox8.Text) & " "
        End If
        ' Days are inclusive: the lower date starts at 00:00:00 and the upper date ends at
        ' 23:59:59, so a one-day range covers the whole day.
        If Fecha1.FechaCadena <> "" And Fecha2.FechaCadena <> "" Then
            condicion = condicion & " AND M.FECHAASIENTO >= CAST('" & TextoSql(Fecha1.FechaCadena) & " 00:00:00 ' AS DATETIME) AND M.FECHAASIENTO <= CAST('" & TextoSql(Fecha2.FechaCadena) & " 23:59:59 ' AS DATETIME) "
        End If
        If Fecha1.FechaCadena <> "" And Fecha2.FechaCadena = "" Then
            condicion = condicion & " AND M.FECHAASIENTO >= CAST('" & TextoSql(Fecha1.FechaCadena) & " 00:00:00 ' AS DATETIME) "
        End If
        If Fecha1.FechaCadena = "" And Fecha2.FechaCadena <> "" Then
            condicion = condicion & " AND M.FECHAASIENTO <= CAST('" & TextoSql(Fecha2.FechaCadena) & " 23:59:59 ' AS DATETIME) "
        End If


    End Sub
    Private Sub CargarComboBox1()
        ds1 = welriTix.Modulos(EmpCodigo)
        ' i is the row count after the append. If Modulos returns 5 rows, i is 6 and the blank row
        ' sits at index i - 1 = 5.
        i = ds1.Tables("Table").Rows.Count + 1
        newRow1 = ds1.Tables("Table").NewRow
        ds1.Tables("Table").Rows.Add(newRow1)
        ' The blank row pairs an empty description with CODMODULO 0, the value ArmarCondicion
        ' treats as "no module filter".
        ds1.Tables("Table").Rows(i - 1).Item("DESMODULO") = ""
        ds1.Tables("Table").Rows(i - 1).Item("CODMODULO") = 0

        ' The DataSource is the DataSet itself, so the members must be qualified with the table
        ' name, as in "Table.DESMODULO".
        FlatComboBox1.DataSource = ds1
        FlatComboBox1.DisplayMember = "Table.DESMODULO"
        FlatComboBox1.ValueMember = "Table.CODMODULO"
        ' Selecting the last item picks the appended blank row, so the default is all modules.
        FlatComboBox1.SelectedIndex = FlatComboBox1.Items.Count - 1
    End Sub

#End Region

End Class
End Namespace
