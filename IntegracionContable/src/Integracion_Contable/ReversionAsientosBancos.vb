' Form for removing bank accounting entries, either debits or credits, that match an entry date
' and an optional date range typed by the user. On load it sets label text, resets the inputs,
' reads window state and gradient colours from ElriVo.xml, then applies fonts, colours and an
' Escape-to-close handler to the child controls. The date boxes filter keystrokes, insert slashes
' and normalise on validation. When the revert button is clicked, the code validates the range,
' builds two SQL condition strings, asks for confirmation and passes those strings to the WelriTix
' elimination call that matches the checked mode, showing its result in a popup.
Namespace Integracion_Contable
Public Class ReversionAsientosBancos
    Private WelriTix As New WelriTix.IntegracionContable
    Private sentFuncion As New Funcion.Funcion
    Private Color1 As String
    Private Color2 As String
    ''' <summary>
    ''' ArmarCondicion rebuilds these two fragments on every click, and both are passed to the
    ''' elimination call: condiciones holds the entry-date filter, and condicionesFecha holds the
    ''' range filter for the chosen mode.
    ''' </summary>
    Dim condiciones As String = ""
    Dim condicionesFecha As String = ""
    Dim tipoFecha As String
    Dim canDecimales As Integer

    ''' <summary>
    ''' Refresh repaints the gradient with the new colours, and the colour names are stored in
    ''' Color1 and Color2.
    ''' </summary>
    Private Sub ColorChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TopLeftColor.ColorChanged, BottomRightColor.ColorChanged
        Me.Refresh()
        Color1 = Me.TopLeftColor.Color.Name.ToString
        Color2 = Me.BottomRightColor.Color.Name.ToString
    End Sub
    ''' <summary>
    ''' Paints the whole client area with a diagonal gradient between the two colour pickers. A
    ''' zero-size client area, as when the form is minimized, makes the LinearGradientBrush
    ''' constructor throw, and the inner Catch then skips painting. The Finally still disposes any
    ''' brush that was created.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)
        Dim TopLeftBrush As System.Drawing.Brush = Nothing
        Try
            Try
                TopLeftBrush = New System.Drawing.Drawing2D.LinearGradientBrush(Me.ClientRectangle, Me.TopLeftColor.Color, Me.BottomRightColor.Color, System.Drawing.Drawing2D.LinearGradientMode.ForwardDiagonal)
                e.Graphics.FillRectangle(TopLeftBrush, Me.ClientRectangle)
            Catch
            End Try
        Finally
            If TopLeftBrush IsNot Nothing Then TopLeftBrush.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' ElriVo.xml is read from the executable's folder. A missing file, or a missing
    ''' configuration/Usuario element, makes this throw during Load.
    ''' </summary>
    Public Sub Configuraciones()
        ' The path comes from the executing assembly, so the file is looked up beside the program
        ' and not in the current working directory.
        Dim Asm As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly
        Dim AsmName As String = Asm.Location
        ' Hay que sacar el archivo de configuracion de la ruta del programa y no de la base
        ' El codigo siguiente hace esto:
        Dim dir_trabajo As String = AsmName
        dir_trabajo = System.IO.Path.GetDirectoryName(AsmName)
        Dim fic As New IO.FileInfo(dir_trabajo & "\ElriVo.xml")
        Dim xmlDocument As New Xml.XmlDocument
        ' With the resolver set to Nothing, Load does not fetch external DTDs or entities
        ' referenced by the file.
        xmlDocument.XmlResolver = Nothing
        'Cargar el XML
        xmlDocument.Load(fic.FullName())
        For Each miXMLNodo As Xml.XmlNode In xmlDocument.Item("configuration").Item("Usuario")
            If miXMLNodo.Name() = "add" Then
                ' A value of "1" maximizes the form. Any other value, including an empty one,
                ' gives a normal window.
                If miXMLNodo.Attributes.GetNamedItem("key").Value = "ReversionAsientosBancos" Then
                    If miXMLNodo.Attributes.GetNamedItem("value").Value = "1" Then
                        Me.WindowState = FormWindowState.Maximized
                    Else
                        Me.WindowState = FormWindowState.Normal
                    End If
                End If
                If miXMLNodo.Attributes.GetNamedItem("key").Value = "ReversionAsientosBancosColor1" Then
                    ' The colour is looked up by name, so the file must hold names such as those
                    ' stored by ColorChanged, not numeric values.
                    TopLeftColor.Color = Color.FromName(miXMLNodo.Attributes.GetNamedItem("value").Value.ToString)
                End If
                If miXMLNodo.Attributes.GetNamedItem("key").Value = "ReversionAsientosBancosColor2" Then
                    BottomRightColor.Color = Color.FromName(miXMLNodo.Attributes.GetNamedItem("value").Value.ToString)
                End If
            End If
        Next
    End Sub
    Public Sub Mensaje(ByVal mensaje_desplegar As String)
        ' The string "0" means there is nothing to show, so results of "0" from the elimination
        ' calls produce no popup.
        If mensaje_desplegar <> "0" Then
            WinPopup1.WinPopupTitulo = "ElriVo"
            WinPopup1.WinPopupMensaje = mensaje_desplegar
            WinPopup1.WinPopupAutoHide = True
            WinPopup1.WinPopupGosthSpeed = 25
            WinPopup1.WinPopupAutoShow = True
            WinPopup1.WinPopupGosth = True
        End If
    End Sub

    ''' <summary>
    ''' Only the direct children of elControl are visited, because the loop does not recurse.
    ''' Controls placed inside a GroupBox keep their designer font and colour and get no Escape
    ''' handler.
    ''' </summary>
    Private Sub AsignarEventos(ByVal elControl As Control)
        Dim sentFun As New Funcion.Funcion
        ' Each font size is the matching global size plus a quarter point.
        Dim fuenteGrande As Single = TAMANO1 + 0.25
        Dim fuenteGrande2 As Single = TAMANO2 + 0.25
        Dim fuenteGrande3 As Single = TAMANO3 + 0.25
        Dim fuenteGrande4 As Single = TAMANO4 + 0.25
        Dim cc As Control
        For Each cc In elControl.Controls
            AddHandler cc.KeyPress, AddressOf Salir

            ' Matching is done on the exact runtime type name, so a derived control with a
            ' different class name falls through every branch.
            If cc.GetType.Name = "TextBox" Or cc.GetType.Name = "RadioButton" Or cc.GetType.Name = "TxtConta" Or cc.GetType.Name = "ComboBox" Then
                cc.Font = New Font("Microsoft Sans Serif", fuenteGrande, FontStyle.Regular, GraphicsUnit.Point, CType(0, Byte))
                cc.ForeColor = Color.FromArgb(sentFun.ColorRed(CONCOLOR1), sentFun.ColorGreen(CONCOLOR1), sentFun.ColorBlue(CONCOLOR1))
            End If
            If cc.GetType.Name = "Label" Or cc.GetType.Name = "GroupBox" Then
                cc.Font = New Font("Microsoft Sans Serif", fuenteGrande2, FontStyle.Regular, GraphicsUnit.Point, CType(0, Byte))
                cc.ForeColor = Color.FromArgb(sentFun.ColorRed(CONCOLOR2), sentFun.ColorGreen(CONCOLOR2), sentFun.ColorBlue(CONCOLOR2))
            End If
            If cc.GetType.Name = "CheckBox" Then
                cc.Font = New Font("Microsoft Sans Serif", fuenteGrande, FontStyle.Regular, GraphicsUnit.Point, CType(0, Byte))
                cc.ForeColor = Color.FromArgb(sentFun.ColorRed(CONCOLOR4), sentFun.ColorGreen(CONCOLOR4), sentFun.ColorBlue(CONCOLOR4))
            End If
            If cc.GetType.Name = "Button" Then
                cc.Font = New Font("Microsoft Sans Serif", fuenteGrande3, FontStyle.Regular, GraphicsUnit.Point, CType(0, Byte))
                cc.ForeColor = Color.FromArgb(sentFun.ColorRed(CONCOLOR3), sentFun.ColorGreen(CONCOLOR3), sentFun.ColorBlue(CONCOLOR3))
            End If
        Next
    End Sub
    Private Sub Salir(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)
        Dim KeyAscii As Short = CShort(Asc(e.KeyChar))
        ' Keys.Escape is 27, so pressing Escape in any control wired above closes the form.
        If KeyAscii = Keys.Escape Then
            Me.Close()
        End If
    End Sub
    Private Sub Texto()
        Me.Label2.Text = "Desde Fecha "
        Me.Label3.Text = "Hasta Fecha "
    End Sub
    Public Sub Limpiar()
        Me.TextBox2.Text = ""
        Me.TextBox3.Text = Now.ToShortDateString
        Me.TextBox4.Text = Now.ToShortDateString
        ' When CONBANCOS is not "1", both mode boxes are disabled. CheckBox4 is still checked
        ' below, so the form stays in debit mode.
        If CONBANCOS = "1" Then
            Me.CheckBox4.Enabled = True
            Me.CheckBox10.Enabled = True
        Else
            Me.CheckBox4.Enabled = False
            Me.CheckBox10.Enabled = False
        End If
        ' Checking CheckBox4 fires its CheckedChanged handler, which clears CheckBox10. The
        ' explicit False that follows keeps the state consistent.
        Me.CheckBox4.Checked = True
        Me.CheckBox10.Checked = False
    End Sub


    ''' <summary>
    ''' The order matters. Limpiar must run before Configuraciones, and AsignarEventos runs last so
    ''' the fonts apply to the final controls. If Configuraciones throws, the styling and the focus
    ''' call are never reached.
    ''' </summary>
    Private Sub ReversionAsientosBancos_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Texto()
        Limpiar()
        Configuraciones()
        AsignarEventos(Me)
        Me.cmdRevertir.Focus()
    End Sub
    Private Sub TextBox2_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox2.KeyPress
        Dim KeyAscii As Short = CShort(Asc(e.KeyChar))
        ' Only digits, slash, backspace and carriage return are accepted.
        Dim letras As Object = "0123456789/" & Microsoft.VisualBasic.ControlChars.Back & "" & Microsoft.VisualBasic.ControlChars.Cr
        ' Code 42 is '*', which replaces the text with today's date. The asterisk is not in the
        ' accepted set, so it is then swallowed and not typed.
        If KeyAscii = 42 Then
            Me.TextBox2.Text = Now.ToShortDateString
            Mensaje("Fecha de hoy como fecha desde")
        End If
        If InStr(letras, Chr(KeyAscii)) = 0 Then
            KeyAscii = 0
        Else
            ' At lengths 2 and 5, a slash is appended before the typed character. For example,
            ' after "12" typing "0" gives "12/0", and after "12/05" typing "2" gives "12/05/2".
            If Not KeyAscii = Keys.Back And (TextBox2.Text.Length = 2 Or TextBox2.Text.Length = 5) Then TextBox2.AppendText("/")
            If KeyAscii = Keys.Enter Then
                Me.TextBox3.Focus()
            End If
        End If
        ' Setting KeyAscii to 0 marks rejection, and Handled stops the character from reaching the
        ' box.
        If KeyAscii = 0 Then e.Handled = True
    End Sub
    Private Sub TextBox3_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox3.KeyPress
        Dim KeyAscii As Short = CShort(Asc(e.KeyChar))
        Dim letras As Object = "0123456789/" & Microsoft.VisualBasic.ControlChars.Back & "" & Microsoft.VisualBasic.ControlChars.Cr
        If KeyAscii = 42 Then
            Me.TextBox3.Text = Now.ToShortDateString
            Mensaje("Fecha de hoy como fecha hasta")
        End If
        ' The same filtering and auto-slash rules as TextBox2 apply here, with Enter moving on to
        ' TextBox4.
        If InStr(letras, Chr(KeyAscii)) = 0 Then
            KeyAscii = 0
        Else
            If Not KeyAscii = Keys.Back And (TextBox3.Text.Length = 2 Or TextBox3.Text.Length = 5) Then TextBox3.AppendText("/")
            If KeyAscii = Keys.Enter Then
                Me.TextBox4.Focus()
            End If
        End If
        If KeyAscii = 0 Then e.Handled = True
    End Sub
    Private Sub TextBox4_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox4.KeyPress
        Dim KeyAscii As Short = CShort(Asc(e.KeyChar))
        Dim letras As Object = "0123456789/" & Microsoft.VisualBasic.ControlChars.Back & "" & Microsoft.VisualBasic.ControlChars.Cr
        If KeyAscii = 42 Then
            Me.TextBox4.Text = Now.ToShortDateString
            Mensaje("Fecha de hoy como fecha desde")
        End If
        ' Here Enter moves focus to the revert button, so the Enter chain runs TextBox2, TextBox3,
        ' TextBox4, cmdRevertir.
        If InStr(letras, Chr(KeyAscii)) = 0 Then
            KeyAscii = 0
        Else
            If Not KeyAscii = Keys.Back And (TextBox4.Text.Length = 2 Or TextBox4.Text.Length = 5) Then TextBox4.AppendText("/")
            If KeyAscii = Keys.Enter Then
                Me.cmdRevertir.Focus()
            End If
        End If
        If KeyAscii = 0 Then e.Handled = True
    End Sub
    Private Sub TextBox1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        If (e.KeyCode = Keys.Down) Then
            TextBox2.Focus()
        ElseIf (e.KeyCode = Keys.Up) Then
            TextBox4.Focus()
        End If
    End Sub
    ''' <summary>
    ''' The Up and Down arrows cycle focus through TextBox2, TextBox3 and TextBox4, wrapping around
    ''' at each end.
    ''' </summary>
    Private Sub TextBox2_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox2.KeyDown
        If (e.KeyCode = Keys.Down) Then
            TextBox3.Focus()
        ElseIf (e.KeyCode = Keys.Up) Then
            TextBox4.Focus()
        End If
    End Sub
    Private Sub TextBox3_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox3.KeyDown
        If (e.KeyCode = Keys.Down) Then
            TextBox4.Focus()
        ElseIf (e.KeyCode = Keys.Up) Then
            TextBox2.Focus()
        End If
    End Sub
    Private Sub TextBox4_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox4.KeyDown
        If (e.KeyCode = Keys.Down) Then
            TextBox2.Focus()
        ElseIf (e.KeyCode = Keys.Up) Then
            TextBox3.Focus()
        End If
    End Sub
    Private Sub TextBox2_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox2.Validated
        If Me.TextBox2.Text <> "" Then
            If IsDate(Me.TextBox2.Text) Then
                ' The date is reparsed and written back through CDate, which puts it in the
                ' current culture's short form.
                Me.TextBox2.Text = CDate(TextBox2.Text)
            Else
                Mensaje("La fecha está mal escrita")
                Me.TextBox2.Text = ""
                Exit Sub
            End If
        End If
    End Sub
    Private Sub TextBox3_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox3.Validated
        If Me.TextBox3.Text <> "" Then
            If IsDate(Me.TextBox3.Text) Then
                Me.TextBox3.Text = CDate(TextBox3.Text)
                ' A valid end date is copied into TextBox4, so the entry date follows the end of
                ' the range unless the user edits it afterwards.
                Me.TextBox4.Text = CDate(TextBox3.Text)
            Else
                Mensaje("La fecha está mal escrita")
                Me.TextBox3.Text = ""
                Exit Sub
            End If
        End If
    End Sub
    Private Sub TextBox4_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox4.Validated
        If RTrim(Me.TextBox4.Text) <> "" Then
            If Not IsDate(Me.TextBox4.Text) Then
                Mensaje("No ha ingresado una fecha correcta")
                TextBox4.Focus()
                Exit Sub
            End If
            ' A date outside the fiscal period only warns and returns focus. The text is kept, and
            ' the click handler does not check it again.
            If Not sentFuncion.FechaEnPeriodo(TextBox4.Text, EmpCodigo) Then
                Mensaje("La Fecha del Asiento está fuera del Periodo Fiscal Actual")
                TextBox4.Focus()
            End If
        End If
    End Sub

    Private Sub cmdRevertir_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdRevertir.Click
        ' The conditions are built only after the range passes validation. The confirmation dialog
        ' is disposed whether or not the user answered Yes.
        If Validaciones() Then
            ArmarCondicion()
            ' Because the two checkbox handlers keep the boxes opposite, at most one branch runs:
            ' CheckBox4 selects debits, CheckBox10 selects credits.
            If (Me.CheckBox4.Checked = True) Then
                Dim frm As New Integracion_Contable.frmMensaje
                frm.lblMensaje.Text = "Esta seguro de eliminar los registros?"
                frm.ShowDialog()
                If frm.DialogResult = Windows.Forms.DialogResult.Yes Then
                    Mensaje(WelriTix.EliminarAsientosBancosDebitos(EmpCodigo, UsuCodigo, condiciones, condicionesFecha))
                    Me.TextBox2.Focus()
                End If
                frm.Dispose()
            ElseIf Me.CheckBox10.Checked = True Then
                Dim frm As New frmMensaje
                frm.lblMensaje.Text = "Esta seguro de eliminar los registros?"
                frm.ShowDialog()
                If frm.DialogResult = Windows.Forms.DialogResult.Yes Then
                    Mensaje(WelriTix.EliminarAsientosBancosCreditos(EmpCodigo, UsuCodigo, condiciones, condicionesFecha))
                    Me.TextBox2.Focus()
                End If
                frm.Dispose()
            End If
        End If
    End Sub

    Private Sub cmdLimpiar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdLimpiar.Click
        Limpiar()

    End Sub
    Private Function Validaciones() As Boolean
        ' The order is checked only when both ends are filled in. Equal dates pass, so a
        ' single-day range is allowed.
        If TextBox2.Text <> "" And TextBox3.Text <> "" Then
            If CDate(Me.TextBox2.Text) > CDate(Me.TextBox3.Text) Then
                Mensaje("La fecha hasta debe ser mayor al desde")
                Me.TextBox2.Focus()
                Return False
            End If
        End If
        Return True
    End Function

    Private Function TextoSql(ByVal valor As String) As String
        ' Trims the value and doubles each single quote, so O'B becomes O''B inside the SQL
        ' literal.
        Return valor.Trim.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Both strings are reset first, so filters from a previous click never carry over. An empty
    ''' TextBox4 adds no entry-date filter.
    ''' </summary>
    Private Sub ArmarCondicion()
        condiciones = ""
        condicionesFecha = ""
        If Me.TextBox4.Text.Trim.Length <> 0 Then condiciones = condiciones & " AND MA.FECHAASIENTO = CAST('" & TextoSql(Me.TextBox4.Text) & "' AS DATETIME) "
        If Me.CheckBox4.Checked = True Then
            ' In debit mode the range applies to D.FECHAVENCIMIENTO. With both ends filled, both
            ' bounds are inclusive. With one end filled, only that bound is added, and with
            ' neither, condicionesFecha stays empty.
            If Me.TextBox2.Text.Trim.Length <> 0 And Me.TextBox3.Text.Trim.Length <> 0 Then condicionesFecha = condicionesFecha & " AND D.FECHAVENCIMIENTO >= CAST('" & TextoSql(Me.TextBox2.Text) & "' AS DATETIME) AND D.FECHAVENCIMIENTO <= CAST('" & TextoSql(Me.TextBox3.Text) & "' AS DATETIME) "
            If Me.TextBox2.Text.Trim.Length <> 0 And Me.TextBox3.Text.Trim.Length = 0 Then condicionesFecha = condicionesFecha & " AND D.FECHAVENCIMIENTO >= CAST('" & TextoSql(Me.TextBox2.Text) & "' AS DATETIME) "
            If Me.TextBox2.Text.Trim.Length = 0 And Me.TextBox3.Text.Trim.Length <> 0 Then condicionesFecha = condicionesFecha & " AND D.FECHAVENCIMIENTO <= CAST('" & TextoSql(Me.TextBox3.Text) & "' AS DATETIME) "
        ElseIf Me.CheckBox10.Checked = True Then
            ' In credit mode the same three cases filter on C.FECHA instead.
            If Me.TextBox2.Text.Trim.Length <> 0 And Me.TextBox3.Text.Trim.Length <> 0 Then condicionesFecha = condicionesFecha & "AND C.FECHA >= CAST('" & TextoSql(Me.TextBox2.Text) & "' AS DATETIME) AND C.FECHA <= CAST('" & TextoSql(Me.TextBox3.Text) & "' AS DATETIME) "
            If Me.TextBox2.Text.Trim.Length <> 0 And Me.TextBox3.Text.Trim.Length = 0 Then condicionesFecha = condicionesFecha & "AND C.FECHA >= CAST('" & TextoSql(Me.TextBox2.Text) & "' AS DATETIME) "
            If Me.TextBox2.Text.Trim.Length = 0 And Me.TextBox3.Text.Trim.Length <> 0 Then condicionesFecha = condicionesFecha & "AND C.FECHA <= CAST('" & TextoSql(Me.TextBox3.Text) & "' AS DATETIME) "
        End If
    End Sub

    ''' <summary>
    ''' These two handlers keep exactly one mode checked. Unchecking CheckBox10 checks CheckBox4,
    ''' whose own handler then sets CheckBox10 to False, which is already its value, so no further
    ''' event fires.
    ''' </summary>
    Private Sub CheckBox10_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBox10.CheckedChanged
        If Me.CheckBox10.Checked = True Then
            Me.CheckBox4.Checked = False
        Else
            Me.CheckBox4.Checked = True
        End If
    End Sub

    ''' <summary>
    ''' This mirrors CheckBox10_CheckedChanged, so clicking either box toggles both of them.
    ''' </summary>
    Private Sub CheckBox4_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBox4.CheckedChanged
        If Me.CheckBox4.Checked = True Then
            Me.CheckBox10.Checked = False
        Else
            Me.CheckBox10.Checked = True
        End If
    End Sub

End Class
End Namespace
