' Collects a branch range, a sale-date range and one integration kind, then opens an
' IntegracionDatos dialog that shares this form's welriTix instance. On load, Texto sets captions,
' Limpiar fills defaults, Configuraciones reads window state and gradient colours from an XML
' file, and AsignarEventos styles the controls. Key handlers filter typing, open branch lookups on
' '*' and move focus, and Validated handlers normalise the dates. On cmdIntegrar, Validaciones
' gates TipoIntegracion, and TipoIntegracion calls ArmarCondicion so that the branch and date SQL
' fragments are in welriTix before each dialog opens.
Imports SentFuncion = Funcion.Funcion
Imports System.Xml
Imports System.IO
Imports System.Reflection

Namespace Integracion_Contable
Public Class frmIntegracionContableVentasClientes
    ''' <summary>
    ''' Shared with every IntegracionDatos dialog opened by TipoIntegracion, which reads sucursal,
    ''' condiciones, fechaDesde and fechaHasta from it.
    ''' </summary>
    Dim welriTix As New WelriTix.IntegracionContable
    Dim sentFuncion As New SentFuncion
    Dim sentIva As New SentIva.Iva
    'variables del contro del color
    Dim Color1 As String
    ''' <summary>
    ''' Color1 and Color2 hold the colour names of the two gradient pickers, refreshed on every
    ''' picker change.
    ''' </summary>
    Dim Color2 As String
    Dim temp_cuentaContable As String
    Dim codigo_Contable As String
    ''' <summary>
    ''' Date filter text, rebuilt from empty on each ArmarCondicion call and then copied to
    ''' welriTix.condiciones.
    ''' </summary>
    Dim condiciones As String

    ''' <summary>
    ''' Configuraciones also triggers this handler, because it assigns both picker colours. The
    ''' Refresh repaints the gradient through OnPaintBackground.
    ''' </summary>
    Private Sub ColorChanged(ByVal sender As Object, ByVal e As EventArgs) Handles TopLeftColor.ColorChanged, BottomRightColor.ColorChanged
        Me.Refresh()
        Color1 = Me.TopLeftColor.Color.Name.ToString()
        Color2 = Me.BottomRightColor.Color.Name.ToString()

    End Sub

    ''' <summary>
    ''' Replaces the base background paint with a diagonal gradient from the top-left picker colour
    ''' to the bottom-right one.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal e As PaintEventArgs)
        Dim lgBrush As System.Drawing.Brush = Nothing
        Try
            ' LinearGradientBrush throws on a zero-size rectangle, such as a minimized client
            ' area. The empty Catch then skips the fill, and Finally still disposes any brush that
            ' was created.
            lgBrush = New Drawing2D.LinearGradientBrush(Me.ClientRectangle, Me.TopLeftColor.Color, Me.BottomRightColor.Color, Drawing2D.LinearGradientMode.ForwardDiagonal)
            e.Graphics.FillRectangle(lgBrush, Me.ClientRectangle)
        Catch
        Finally
            If Not lgBrush Is Nothing Then
                lgBrush.Dispose()
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Settings come from an XML file in the assembly's own folder. Only "add" children of
    ''' configuration/Usuario are read, and their key selects the setting.
    ''' </summary>
    Public Sub Configuraciones()
        Dim excPath As String = (System.Reflection.Assembly.GetExecutingAssembly().Location)
        Dim sPath As String = excPath

        'Actualiza el valor combinando el actual con el path de la app pues la dll corre desde el framework y no desde carpeta de la aplicacion 
        sPath = System.IO.Path.GetDirectoryName(excPath)
        Dim fl As System.IO.FileInfo
        fl = New System.IO.FileInfo(sPath + "\ElriVo.xml")
        ' Open the file.
        Dim doc As New XmlDocument()
        doc.Load(fl.FullName)
        For Each node As XmlNode In doc("configuration")("Usuario")
            If node.Name = "add" Then
                If node.Attributes.GetNamedItem("key").Value = "IntegracionContableVentas" Then
                    ' Any value other than "1" leaves the form in Normal state, so a missing key
                    ' leaves the designer's WindowState unchanged.
                    If node.Attributes.GetNamedItem("value").Value = "1" Then
                        Me.WindowState = FormWindowState.Maximized
                    Else
                        Me.WindowState = FormWindowState.Normal
                    End If
                End If
                If node.Attributes.GetNamedItem("key").Value = "IntegracionContableVentasColor1" Then
                    ' Color.FromName takes a colour name as stored. Setting the picker raises
                    ' ColorChanged, which repaints the form.
                    Me.TopLeftColor.Color = System.Drawing.Color.FromName(node.Attributes.GetNamedItem("value").Value.ToString)
                End If
                If node.Attributes.GetNamedItem("key").Value = "IntegracionContableVentasColor2" Then
                    Me.BottomRightColor.Color = System.Drawing.Color.FromName(node.Attributes.GetNamedItem("value").Value.ToString)
                End If
            End If
        Next


    End Sub
    ''' <summary>
    ''' A "0" argument shows nothing. This lets callers pass a validator's result straight through,
    ''' as the Validated handlers do.
    ''' </summary>
    Sub Mensaje(ByVal mensaje_desplegar As String)
        If mensaje_desplegar = "0" Then Exit Sub
        WinPopup1.WinPopupTitulo = "ElriVo"
        WinPopup1.WinPopupMensaje = mensaje_desplegar
        WinPopup1.WinPopupAutoHide = True
        WinPopup1.WinPopupGosthSpeed = 25
        WinPopup1.WinPopupAutoShow = True
        WinPopup1.WinPopupGosth = True
    End Sub
    ''' <summary>
    ''' Walks only the direct children of elControl, with no recursion. Controls nested inside a
    ''' GroupBox get neither the Esc handler nor the styling.
    ''' </summary>
    Private Sub AsignarEventos(ByVal elControl As Control)
        Dim funcion As New SentFuncion
        Dim Fuente1 As Single
        Dim fuente2 As Single
        Dim fuente3 As Single
        Dim fuente4 As Single

        ' Each size gets a quarter point added. For example, a TAMANO1 of 8 gives an 8.25 pt font
        ' for text boxes, radio buttons, combo boxes and check boxes.
        Fuente1 = CDbl(TAMANO1) + 0.25
        fuente2 = CDbl(TAMANO2) + 0.25
        fuente3 = CDbl(TAMANO3) + 0.25
        fuente4 = CDbl(TAMANO4) + 0.25

        For Each ctl As Control In elControl.Controls
            ' Every direct child gets the Esc handler, so Esc closes the form from any of them.
            ' This is attached in addition to each control's own KeyPress handler.
            AddHandler ctl.KeyPress, AddressOf Salir
            ' The match is on the exact runtime type name. A subclass with a different name is
            ' skipped, which is why TxtConta is listed on its own.
            If ctl.GetType.Name = "TextBox" Or ctl.GetType.Name = "RadioButton" Or ctl.GetType.Name = "TxtConta" Or ctl.GetType.Name = "ComboBox" Then
                ctl.Font = New System.Drawing.Font("Microsoft Sans Serif", CSng(Fuente1), System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
                ctl.ForeColor = Color.FromArgb(funcion.ColorRed(CONCOLOR1), funcion.ColorGreen(CONCOLOR1), funcion.ColorBlue(CONCOLOR1))
            End If
            If ctl.GetType.Name = "Label" Or ctl.GetType.Name = "GroupBox" Then
                ctl.Font = New System.Drawing.Font("Microsoft Sans Serif", CSng(fuente2), System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
                ctl.ForeColor = Color.FromArgb(funcion.ColorRed(CONCOLOR2), funcion.ColorGreen(CONCOLOR2), funcion.ColorBlue(CONCOLOR2))
            End If
            If ctl.GetType.Name = "CheckBox" Then
                ctl.Font = New System.Drawing.Font("Microsoft Sans Serif", CSng(Fuente1), System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
                ctl.ForeColor = Color.FromArgb(funcion.ColorRed(CONCOLOR4), funcion.ColorGreen(CONCOLOR4), funcion.ColorBlue(CONCOLOR4))
            End If
            If ctl.GetType.Name = "Button" Then
                ctl.Font = New System.Drawing.Font("Microsoft Sans Serif", CSng(fuente3), System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
                ctl.ForeColor = Color.FromArgb(funcion.ColorRed(CONCOLOR3), funcion.ColorGreen(CONCOLOR3), funcion.ColorBlue(CONCOLOR3))
            End If

        Next
    End Sub

    Private Sub Salir(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)

        ' Character 27 is Escape.
        Dim KeyAscii As Short = Asc(e.KeyChar)
        If KeyAscii = 27 Then
            Me.Close()
        End If

    End Sub
    Private Sub Texto()

        Me.Label2.Text = "Desde Fecha"
        Me.Label3.Text = "Hasta Fecha"
        Me.Label5.Text = "Desde Sucursal"
        Me.Label6.Text = "Hasta Sucursal"
        Me.CheckBox2.Text = "Facturas a Cobrar al Libro de Ventas"
        Me.CheckBox9.Text = "Ventas en Stock al Libro de Ventas"
        Me.CheckBox1.Text = "Costos de Ventas"


    End Sub

    ''' <summary>
    ''' Resets the form to its starting state. Both branch boxes point at the current SucCodigo: Tag
    ''' holds the code, the text box shows NUMSUCURSAL, and the label shows DESSUCURSAL.
    ''' </summary>
    Public Sub Limpiar()
        TextBox1.Text = ""
        TextBox2.Text = ""
        ' The "hasta" date starts as today. TextBox3_Validated restores today whenever this box is
        ' emptied or invalid, and CheckBox1_CheckedChanged relies on that.
        TextBox3.Text = Now.ToShortDateString
        TextBox4.Text = ""
        TextBox5.Text = ""
        Label4.Text = ""
        Label7.Text = ""
        If Principal.CONVENTAS = "1" Then
            Me.CheckBox2.Enabled = True
            Me.CheckBox9.Enabled = True
        Else
            Me.CheckBox2.Enabled = False
            Me.CheckBox9.Enabled = False
        End If
        ' The sales-book option starts checked only when CONVENTAS enables it. The other two
        ' options start unchecked, which keeps the at-most-one-checked rule of the CheckedChanged
        ' handlers.
        CheckBox2.Checked = CheckBox2.Enabled
        CheckBox1.Checked = False
        CheckBox9.Checked = False
        TextBox5.Visible = False

        TextBox1.Tag = SucCodigo
        TextBox1.Text = sentFuncion.Descripcion_Tabla("NUMSUCURSAL", "SUCURSAL", "CODSUCURSAL", SucCodigo, EmpCodigo)
        Label4.Text = sentFuncion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", SucCodigo, EmpCodigo)
        TextBox4.Tag = SucCodigo
        TextBox4.Text = sentFuncion.Descripcion_Tabla("NUMSUCURSAL", "SUCURSAL", "CODSUCURSAL", SucCodigo, EmpCodigo)
        Label7.Text = sentFuncion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", SucCodigo, EmpCodigo)

    End Sub

    ''' <summary>
    ''' Order matters here. Limpiar must run before AsignarEventos so the styled controls already
    ''' hold their defaults, and Configuraciones sets the colours after the captions and defaults.
    ''' </summary>
    Private Sub frmIntegracionContableVentasClientes_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Texto()
        Limpiar()
        Configuraciones()
        AsignarEventos(Me)

    End Sub

    Private Sub TextBox1_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox1.KeyPress

        Dim KeyAscii As Short
        KeyAscii = Asc(e.KeyChar)
        ' Keys not found in StringCadena are swallowed. Enter moves on to the "hasta" branch box,
        ' and '*' opens the branch lookup.
        If InStr(StringCadena, Chr(KeyAscii)) = 0 Then
            KeyAscii = 0
        Else
            If KeyAscii = 13 Then TextBox4.Focus()
            If KeyAscii = 42 Then
                Buscar_Tabla("SUCURSAL", "DESSUCURSAL", "CODSUCURSAL", "NUMSUCURSAL", "Buscar Sucursal", "", "", "", "", "", "", "", "", "", "", "", "")
                ' A lookup key of 0 means no branch was chosen, so the box, its Tag and its
                ' description are cleared.
                If Campo_clave_tablas = 0 Then
                    TextBox1.Tag = 0
                    TextBox1.Text = ""
                    Label4.Text = ""

                Else
                    TextBox1.Tag = Campo_clave_tablas
                    TextBox1.Text = funcion.Descripcion_Tabla("NUMSUCURSAL", "SUCURSAL", "CODSUCURSAL", Campo_clave_tablas, EmpCodigo)
                    Label4.Text = funcion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", Campo_clave_tablas, EmpCodigo)

                End If
                ' The '*' key is swallowed so it never reaches the text.
                KeyAscii = 0
            End If
        End If
        If KeyAscii = 0 Then e.Handled = True
    End Sub

    Private Sub TextBox2_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox2.KeyPress
        Dim KeyAscii As Short
        KeyAscii = Asc(e.KeyChar)
        Dim Cadena As Object
        ' Only digits, '/', Backspace and Enter pass. Any other key is swallowed, including '*',
        ' so after '*' fills in today the asterisk itself is not inserted.
        Cadena = "0123456789/" & Chr(8) & Chr(Keys.Enter)
        If KeyAscii = 42 Then
            TextBox2.Text = Now.ToShortDateString
            Mensaje("Fecha de hoy como fecha desde")
        End If
        If InStr(Cadena, Chr(KeyAscii)) = 0 Then
            KeyAscii = 0
        Else
            ' The separator is added before the typed digit when the text is 2 or 5 characters
            ' long. For example, typing 1, 2, 0 gives "12/0", and after "12/05" the next digit
            ' gives "12/05/x".
            If KeyAscii <> 8 And (TextBox2.Text.Length = 2 Or TextBox2.Text.Length = 5) Then
                TextBox2.AppendText("/")
            End If
            If KeyAscii = Keys.Enter Then
                TextBox3.Focus()
            End If
        End If
        If KeyAscii = 0 Then
            e.Handled = True
        End If

    End Sub

    ''' <summary>
    ''' Same date input rules as TextBox2. Here Enter moves focus to the integrate button, since
    ''' this is the last field in the Enter order.
    ''' </summary>
    Private Sub TextBox3_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox3.KeyPress
        Dim KeyAscii As Short
        KeyAscii = Asc(e.KeyChar)
        Dim Cadena As Object
        Cadena = "0123456789/" & Chr(8) & Chr(Keys.Enter)
        If KeyAscii = 42 Then
            TextBox3.Text = Now.ToShortDateString
            Mensaje("Fecha de hoy como fecha hasta")
        End If
        If InStr(Cadena, Chr(KeyAscii)) = 0 Then
            KeyAscii = 0
        Else
            If KeyAscii <> 8 And (TextBox3.Text.Length = 2 Or TextBox3.Text.Length = 5) Then
                TextBox3.AppendText("/")
            End If
            If KeyAscii = Keys.Enter Then
                cmdIntegrar.Focus()
            End If
        End If
        If KeyAscii = 0 Then
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Mirrors TextBox1_KeyPress for the "hasta" branch. Enter moves on to the "desde" date box.
    ''' </summary>
    Private Sub TextBox4_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox4.KeyPress
        Dim KeyAscii As Short

        KeyAscii = Asc(e.KeyChar)
        If InStr(StringCadena, Chr(KeyAscii)) = 0 Then
            KeyAscii = 0
        Else
            If KeyAscii = 13 Then TextBox2.Focus()

            If KeyAscii = 42 Then
                Buscar_Tabla("SUCURSAL", "DESSUCURSAL", "CODSUCURSAL", "NUMSUCURSAL", "Buscar Sucursal", "", "", "", "", "", "", "", "", "", "", "", "")
                If Campo_clave_tablas = 0 Then
                    TextBox4.Tag = 0
                    TextBox4.Text = ""
                    Label7.Text = ""

                Else
                    TextBox4.Tag = Campo_clave_tablas
                    TextBox4.Text = funcion.Descripcion_Tabla("NUMSUCURSAL", "SUCURSAL", "CODSUCURSAL", Campo_clave_tablas, EmpCodigo)
                    Label7.Text = funcion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", Campo_clave_tablas, EmpCodigo)

                End If
                KeyAscii = 0
            End If
        End If
        If KeyAscii = 0 Then e.Handled = True
    End Sub
    ''' <summary>
    ''' Same date input rules for the entry-date box, which is visible only while CheckBox1 is
    ''' checked.
    ''' </summary>
    Private Sub TextBox5_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox5.KeyPress
        Dim KeyAscii As Short
        KeyAscii = Asc(e.KeyChar)
        Dim Cadena As Object
        Cadena = "0123456789/" & Chr(8) & Chr(Keys.Enter)
        If KeyAscii = 42 Then
            TextBox5.Text = Now.ToShortDateString
            Mensaje("Fecha de hoy como fecha hasta")

        End If
        If InStr(Cadena, Chr(KeyAscii)) = 0 Then
            KeyAscii = 0
        Else
            If KeyAscii <> 8 And (TextBox5.Text.Length = 2 Or TextBox5.Text.Length = 5) Then
                TextBox5.AppendText("/")
            End If
            If KeyAscii = Keys.Enter Then
                cmdIntegrar.Focus()
            End If

        End If
        If KeyAscii = 0 Then
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Up and Down cycle through the four boxes in the same order as Enter: branch from (1), branch
    ''' to (4), date from (2), date to (3), then back to 1. Up walks the cycle in reverse.
    ''' </summary>
    Private Sub TextBox1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox1.KeyDown
        If e.KeyCode = Keys.Down Then
            TextBox4.Focus()
        ElseIf e.KeyCode = Keys.Up Then
            TextBox3.Focus()
        End If
    End Sub

    Private Sub TextBox2_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox2.KeyDown
        If e.KeyCode = Keys.Down Then
            TextBox3.Focus()
        ElseIf e.KeyCode = Keys.Up Then
            TextBox4.Focus()
        End If
    End Sub

    Private Sub TextBox3_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox3.KeyDown
        If e.KeyCode = Keys.Down Then
            TextBox1.Focus()
        ElseIf e.KeyCode = Keys.Up Then
            TextBox2.Focus()
        End If
    End Sub

    Private Sub TextBox4_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox4.KeyDown
        If e.KeyCode = Keys.Down Then
            TextBox2.Focus()
        ElseIf e.KeyCode = Keys.Up Then
            TextBox1.Focus()
        End If
    End Sub

    Private Sub TextBox1_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox1.Validated
        Dim cmdtemp As New Button
        Dim Mens As String
        ' The validator returns the text to pass to Mensaje, where "0" means nothing to show. It
        ' also gets a throwaway button, so the form's real buttons are not touched.
        Mens = funcion.validacion_codigo_tabla_dependiente(cmdtemp, TextBox1, Label4, "CODSUCURSAL", "SUCURSAL", "DESSUCURSAL", "NUMSUCURSAL", EmpCodigo)
        Mensaje(Mens)

        ' Stores the branch code from Tag. ArmarCondicion later overwrites this with a SQL
        ' comparison built from the branch numbers.
        welriTix.sucursal = CStr(TextBox1.Tag)

    End Sub

    Private Sub TextBox2_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox2.Validated
        If TextBox2.Text <> "" Then
            If IsDate(TextBox2.Text) Then
                ' Writing the date back through CDate rewrites the text in the current culture's
                ' short-date format. Invalid text is cleared, so Validaciones can run CDate on
                ' whatever remains.
                TextBox2.Text = CDate(TextBox2.Text)
            Else
                Mensaje("La fecha está mal escrita")
                TextBox2.Text = ""
            End If
        End If
    End Sub

    Private Sub TextBox3_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox3.Validated
        If TextBox3.Text <> "" Then
            If IsDate(TextBox3.Text) Then
                ' The text is normalised the same way. While the entry-date box is shown, it
                ' follows the new "hasta" date.
                TextBox3.Text = CDate(TextBox3.Text)
                If TextBox5.Visible = True Then
                    TextBox5.Text = CDate(TextBox3.Text)
                End If
            Else
                Mensaje("La fecha está mal escrita")
                TextBox3.Text = Now.ToShortDateString
            End If
        Else
            TextBox3.Text = Now.ToShortDateString
        End If
    End Sub
    Private Sub TextBox5_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox5.Validated
        ' Checks run only when the cost-of-sales option is on. The date must parse and must lie in
        ' the company's current fiscal period, or focus goes back to the box.
        If RTrim(TextBox5.Text) <> "" And CheckBox1.Checked = True Then
            If Not IsDate(TextBox5.Text) Then
                Mensaje("La fecha está mal escrita")
                TextBox5.Focus()
            Else
                If Not sentFuncion.FechaEnPeriodo(TextBox5.Text, EmpCodigo) Then
                    Mensaje("La Fecha del asiento esta fuera del Periodo Fiscal Actual")
                    TextBox5.Focus()
                Else
                End If

            End If
        ElseIf CheckBox1.Checked = True Then
            Mensaje("Ingrese una fecha para el asiento")
            TextBox5.Focus()

        End If
    End Sub

    Private Sub TextBox4_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox4.Validated
        Dim cmdtemp As New Button
        Dim Mens As String
        Mens = funcion.validacion_codigo_tabla_dependiente(cmdtemp, TextBox4, Label7, "CODSUCURSAL", "SUCURSAL", "DESSUCURSAL", "NUMSUCURSAL", EmpCodigo)
        Mensaje(Mens)
    End Sub

    ''' <summary>
    ''' Returns False at the first failing rule and moves focus to that field. A branch is required,
    ''' the dates are optional but "desde" may not be after "hasta", and the cost-of-sales option
    ''' needs a valid entry date.
    ''' </summary>
    Private Function Validaciones() As Boolean

        If TextBox1.Text = "" Then
            Mensaje("Ingrese una Sucursal")
            TextBox1.Focus()
            Validaciones = False
            Exit Function
        End If

        If TextBox2.Text <> "" And TextBox3.Text <> "" Then
            ' Both texts are known to parse here, because the Validated handlers clear or replace
            ' any invalid date.
            If CDate(TextBox2.Text) > CDate(TextBox3.Text) Then
                Mensaje("La fecha hasta debe ser mayor al desde")
                TextBox2.Focus()
                Validaciones = False
                Exit Function
            End If
        End If
        If CheckBox1.Checked And Not IsDate(TextBox5.Text) Then
            Mensaje("Ingrese una fecha para el asiento")
            TextBox5.Focus()
            Validaciones = False
            Exit Function
        End If
        Validaciones = True

    End Function
    ''' <summary>
    ''' Builds the filters that the dialog reads. The branch filter uses the NUMSUCURSAL text with
    ''' single quotes doubled. For example, 1 and 3 give "BETWEEN '1' AND '3' ", and only 1 gives
    ''' "&gt;= '1' ". If both boxes are empty, sucursal stays empty.
    ''' </summary>
    Private Sub ArmarCondicion(ByVal tipo As Integer)


        condiciones = ""
        welriTix.sucursal = ""
        If TextBox1.Text.Trim.Length <> 0 And TextBox4.Text.Trim.Length <> 0 Then
            welriTix.sucursal &= "BETWEEN '" & TextBox1.Text.Trim.Replace("'", "''") & "' AND '" & TextBox4.Text.Trim.Replace("'", "''") & "' "
        End If
        If TextBox1.Text.Trim.Length <> 0 And TextBox4.Text.Trim.Length = 0 Then
            welriTix.sucursal &= ">= '" & TextBox1.Text.Trim.Replace("'", "''") & "' "
        End If
        If TextBox1.Text.Trim.Length = 0 And TextBox4.Text.Trim.Length <> 0 Then
            welriTix.sucursal &= "<= '" & TextBox4.Text.Trim.Replace("'", "''") & "' "
        End If

        ' Every kind that TipoIntegracion passes (2, 3 and 7) takes this branch. Two dates d1 and
        ' d2 produce "AND V.FECHAVENTA >= CAST('d1' AS DATETIME) AND V.FECHAVENTA <= CAST('d2' AS
        ' DATETIME) ". With one date, only its bound is added.
        If tipo = 2 Or tipo = 3 Or tipo = 7 Then
            If TextBox2.Text.Trim.Length <> 0 And TextBox3.Text.Trim.Length <> 0 Then
                condiciones &= "AND V.FECHAVENTA >= CAST('" & TextBox2.Text.Trim.Replace("'", "''") & "' AS DATETIME) AND V.FECHAVENTA <= CAST('" & TextBox3.Text.Trim.Replace("'", "''") & "' AS DATETIME) "
            End If
            If TextBox2.Text.Trim.Length <> 0 And TextBox3.Text.Trim.Length = 0 Then
                condiciones &= "AND V.FECHAVENTA >= CAST('" & TextBox2.Text.Trim.Replace("'", "''") & "' AS DATETIME) "
            End If
            If TextBox2.Text.Trim.Length = 0 And TextBox3.Text.Trim.Length <> 0 Then
                condiciones &= "AND V.FECHAVENTA <= CAST('" & TextBox3.Text.Trim.Replace("'", "''") & "' AS DATETIME) "
            End If
        End If


        welriTix.condiciones = condiciones
        ' The raw date texts are handed over as well as the SQL fragment.
        welriTix.fechaDesde = TextBox2.Text
        welriTix.fechaHasta = TextBox3.Text


    End Sub

    Private Sub cmdIntegrar_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdIntegrar.Click


        ' Nothing is integrated unless every validation rule passes.
        If Not Validaciones() Then Exit Sub
        TipoIntegracion()

    End Sub

    Private Sub cmdLimpiar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdLimpiar.Click
        Limpiar()
    End Sub

    ''' <summary>
    ''' The CheckedChanged handlers keep at most one option checked, so one click opens at most one
    ''' modal dialog, tagged 2, 3 or 7 by integration kind.
    ''' </summary>
    Private Sub TipoIntegracion()

        If CheckBox2.Checked Then
            Dim datosIntegracion As New IntegracionDatos()
            datosIntegracion.welriTix = welriTix
            datosIntegracion.integracion = 2
            ' ArmarCondicion must run before ShowDialog. The dialog holds the same
            ' welriTix instance, so it reads the sucursal and condiciones written
            ' here, not values from an earlier run.
            ArmarCondicion(2)
            datosIntegracion.ShowDialog()
            datosIntegracion.Dispose()
        End If

        If CheckBox9.Checked Then
            Dim datosIntegracion As New IntegracionDatos()
            datosIntegracion.welriTix = welriTix
            datosIntegracion.integracion = 3
            ArmarCondicion(3)
            datosIntegracion.ShowDialog()
            datosIntegracion.Dispose()
        End If

        If CheckBox1.Checked Then
            'costo de venta
            Dim datosIntegracion As New IntegracionDatos()
            datosIntegracion.welriTix = welriTix
            datosIntegracion.integracion = 7
            ' Cost of sales also receives the "hasta" date and the entry date as DateTime values.
            ' Validaciones has already ensured that TextBox5 parses.
            datosIntegracion.fechaHasta = CDate(TextBox3.Text)
            datosIntegracion.fecha_asiento = CDate(TextBox5.Text)
            ArmarCondicion(7)
            datosIntegracion.ShowDialog()
            datosIntegracion.Dispose()

        End If

        TextBox1.Focus()
    End Sub

    ''' <summary>
    ''' Turning cost of sales on shows the entry-date box, defaults it to the "hasta" date, and
    ''' clears the other two options. Turning it off clears and hides the box again.
    ''' </summary>
    Private Sub CheckBox1_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckBox1.CheckedChanged

        If CheckBox1.Checked Then
            TextBox5.Visible = True
            TextBox5.Text = CDate(TextBox3.Text)
            CheckBox2.Checked = False
            CheckBox9.Checked = False
        Else
            TextBox5.Text = ""
            TextBox5.Visible = False
        End If

    End Sub

    ''' <summary>
    ''' Checking either book option clears the others, which keeps the three options mutually
    ''' exclusive.
    ''' </summary>
    Private Sub CheckBox2_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckBox2.CheckedChanged
        If CheckBox2.Checked Then
            CheckBox1.Checked = False
            CheckBox9.Checked = False
        End If
    End Sub

    Private Sub CheckBox9_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckBox9.CheckedChanged
        If CheckBox9.Checked Then
            CheckBox1.Checked = False
            CheckBox2.Checked = False
        End If
    End Sub

End Class
End Namespace
