' Collects filters for a report (bank, account range, credit-type range, date range and currency),
' checks them, builds an SQL condition string from them and opens the report in a maximized
' viewer. On load the form clears its fields, fills in the default currency with its decimals and
' exchange rate for the Fecha2 date, sets its captions and applies the window state and gradient
' colours stored in ElriVo.xml; on closing it writes those values back. Typing '*' in a code box
' opens a lookup whose pick comes back through the shared Campo_clave_tablas, Campo_numero_tablas
' and Campo_descripcion_tablas values, and Validated handlers fill the description labels. The
' Mostrar button runs Validaciones, then ArmarCondicion to fill the condiciones field, then
' InfControlCargaCreditos, which hands that field and the shown values to the summary or detail
' report.
Imports System.Xml

Namespace IntegracionContable
Public Class RangoControlCargaCreditos
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Colour names last picked in TopLeftColor and BottomRightColor; _Closing writes them to
    ''' ElriVo.xml under the form name plus Color1 and Color2.
    ''' </summary>
    Dim Color1 As String
    Dim Color2 As String

    ''' <summary>
    ''' SQL filter text built by ArmarCondicion and passed to the report query; it is rebuilt on
    ''' each Mostrar click.
    ''' </summary>
    Dim condiciones As String = ""

    Dim decimales As Integer
    ''' <summary>
    ''' Decimal places for the chosen currency, set by DecimalMoneda and passed to the report.
    ''' </summary>
    Dim canDecimales As Integer

#Region "Windows Colors"

    ''' <summary>
    ''' Repaints so the gradient shows the new colours, and records both colour names so _Closing
    ''' can save them.
    ''' </summary>
    Private Sub ColorChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TopLeftColor.ColorChanged, BottomRightColor.ColorChanged
        Me.Refresh()
        Color1 = TopLeftColor.Color.Name.ToString
        Color2 = BottomRightColor.Color.Name.ToString
    End Sub
    ''' <summary>
    ''' Paints the whole client area with a diagonal gradient from the top-left colour to the
    ''' bottom-right colour. A zero-size client area, as when the form is minimized, makes the
    ''' LinearGradientBrush constructor throw; the empty Catch then skips painting, and Finally
    ''' disposes the brush only if it was created.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal e As PaintEventArgs)
        Dim MyBrush As System.Drawing.Brush
        Try
            MyBrush = New System.Drawing.Drawing2D.LinearGradientBrush _
                                            (Me.ClientRectangle, TopLeftColor.Color, _
                                            BottomRightColor.Color, _
                                            System.Drawing.Drawing2D.LinearGradientMode.ForwardDiagonal)
            e.Graphics.FillRectangle(MyBrush, Me.ClientRectangle)
        Catch
        Finally
            If Not MyBrush Is Nothing Then MyBrush.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' The gradient depends on ClientRectangle, so a resize must force a full repaint or the old
    ''' gradient stays stretched over the new area.
    ''' </summary>
    Private Sub _Resize(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Resize
        Me.Refresh()
    End Sub

    '//Funcion que establece las configuraciones de los formularios
    Private Sub Configuraciones()
        Dim oAssembly As Reflection.Assembly
        oAssembly = Reflection.Assembly.GetExecutingAssembly
        Dim sFullPath As String
        sFullPath = oAssembly.Location
        Dim sPath As String
        sPath = sFullPath
        sPath = System.IO.Path.GetDirectoryName(sFullPath)
        ' Settings live in ElriVo.xml beside the executing assembly. Under configuration/Usuario,
        ' the add entry keyed by the form name holds "1" for maximized. Entries keyed by the form
        ' name plus Color1 and Color2 hold colour names. There is no Try here, so a missing or
        ' malformed file raises out of the Load handler.
        Dim Appfile As New System.IO.FileInfo(sPath & "\ElriVo.xml")
        Dim appXmlDoc As New XmlDocument()
        appXmlDoc.Load(Appfile.FullName)
        Dim currentNodo As XmlNode
        ' Walks only the direct children of the Usuario element; nodes that are not add elements
        ' are skipped, and each add entry is checked against all three keys.
        For Each currentNodo In appXmlDoc("configuration")("Usuario")
            If currentNodo.Name = "add" Then
                ' A value of "1" maximizes the form; any other value restores it to Normal.
                If currentNodo.Attributes.GetNamedItem("key").Value = Me.Name.ToString Then
                    If currentNodo.Attributes.GetNamedItem("value").Value = "1" Then
                        Me.WindowState = FormWindowState.Maximized
                    Else
                        Me.WindowState = FormWindowState.Normal
                    End If
                End If
                If currentNodo.Attributes.GetNamedItem("key").Value = Me.Name.ToString + "Color1" Then
                    ' The colour is rebuilt from its stored name with Color.FromName, which is the
                    ' same form that ColorChanged saves.
                    TopLeftColor.Color = System.Drawing.Color.FromName(currentNodo.Attributes.GetNamedItem("value").Value.ToString)
                End If

                If currentNodo.Attributes.GetNamedItem("key").Value = Me.Name.ToString + "Color2" Then
                    BottomRightColor.Color = System.Drawing.Color.FromName(currentNodo.Attributes.GetNamedItem("value").Value.ToString)
                End If
            End If
        Next
    End Sub
    'Funcion que se llama al cerrar el formulario
    Private Sub _Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        Dim oAssembly As Reflection.Assembly
        oAssembly = Reflection.Assembly.GetExecutingAssembly
        Dim sFullPath As String
        sFullPath = oAssembly.Location
        Dim sPath As String
        sPath = sFullPath
        sPath = System.IO.Path.GetDirectoryName(sFullPath)
        Dim Appfile As New System.IO.FileInfo(sPath & "\ElriVo.xml")
        Dim appXmlDoc As New XmlDocument()

        appXmlDoc.Load(Appfile.FullName)
        Dim currentNodo As XmlNode
        For Each currentNodo In appXmlDoc("configuration")("Usuario")
            If currentNodo.Name = "add" Then
                    If currentNodo.Attributes.GetNamedItem("key").Value = Me.Name.ToString Then

                    ' Stores "1" for a maximized form and "0" for any other window state, which is
                    ' the pair Configuraciones reads back.
                    If Me.WindowState = FormWindowState.Maximized Then
                        currentNodo.Attributes.GetNamedItem("value").Value = "1"
                    Else
                        currentNodo.Attributes.GetNamedItem("value").Value = "0"
                    End If
                    End If

                If currentNodo.Attributes.GetNamedItem("key").Value = Me.Name.ToString + "Color1" Then
                    currentNodo.Attributes.GetNamedItem("value").Value = Color1
                End If

                If currentNodo.Attributes.GetNamedItem("key").Value = Me.Name.ToString + "Color2" Then
                    currentNodo.Attributes.GetNamedItem("value").Value = Color2
                End If
            End If
        Next
        ' Saving happens on every close; an exception while loading or saving propagates out of
        ' the Closing handler.
        appXmlDoc.Save(Appfile.FullName)
    End Sub
    ''' <summary>
    ''' Closes the form when Escape (character 27) is pressed; it is attached to the form's KeyPress
    ''' event in texto, not through Handles.
    ''' </summary>
    Private Sub Salir(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)
        Dim KeyAscii As Short = Asc(e.KeyChar)
        If KeyAscii = 27 Then Me.Close()
    End Sub

#End Region

    ''' <summary>
    ''' The order matters: Limpiar sets Fecha2 to today before MonedaPredeterminada looks up the
    ''' exchange rate for that date, and Configuraciones runs last so the saved window state and
    ''' colours take effect after the fields are set.
    ''' </summary>
    Private Sub _Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        AsignarEventos(Me)
        Limpiar()
        texto()
        Configuraciones()
    End Sub

    ''' <summary>
    ''' Sets the label and button captions; the ampersand in the button texts gives the Alt key
    ''' shortcut for that button.
    ''' </summary>
    Sub texto()
        Label1.Text = "Banco" & "*"
        Label3.Text = "Desde Nº de Cuenta" & "*"
        Label4.Text = "Hasta Nº de Cuenta" & "*"
        Label5.Text = "Desde Fecha"
        Label6.Text = "Hasta Fecha"
        Label7.Text = "Moneda" & "*"
        Label8.Text = "Cotización"
        Label10.Text = "Desde Tipo de Crédito" & "*"
        Label2.Text = "Hasta Tipo de Crédito" & "*"
        FlatCheckBox3.Text = "Detalle"
        cmdMostrar.Text = "&Mostrar"
        cmdLimpiar.Text = "Li&mpiar"

        Tool1.SetToolTip(cmdMostrar, "Muestra el Informe")
        Tool1.SetToolTip(cmdLimpiar, "Limpia todos los criterios de seleccion")

        ' The Escape handler is attached here and not in the designer; texto runs once from _Load,
        ' so it is attached once.
        AddHandler Me.KeyPress, AddressOf Salir
    End Sub

    ''' <summary>
    ''' Resets every filter to empty, sets Fecha2 to today and clears the last lookup key, then
    ''' reloads the default currency. TextBox5 is emptied first so that a failed default-currency
    ''' lookup leaves it empty and triggers the warning in MonedaPredeterminada.
    ''' </summary>
    Sub Limpiar()
        TextBox1.Text = ""
        TextBox3.Text = ""
        TextBox4.Text = ""
        TextBox5.Text = ""
        TextBox6.Text = ""
        TextBox7.Text = ""
        Fecha1.ResetText()
        Fecha2.ResetText()
        Fecha2.Text = Today.ToShortDateString
        Label9.Text = ""
        Label11.Text = ""
        Label12.Text = ""
        Label13.Text = ""
        Label14.Text = ""
        Label15.Text = ""
        FlatCheckBox3.Checked = False
        ' Clearing the shared lookup key keeps a pick made before the reset from counting as a new
        ' selection.
        Campo_clave_tablas = 0
        MonedaPredeterminada()
        TextBox1.Focus()
    End Sub

    ''' <summary>
    ''' Reads the first row, ordered by priority, of the company's currencies and shows its number
    ''' in TextBox5, keeps its code in Tag and its description in Label13. If no row comes back,
    ''' Rows(0) throws, the Catch swallows it, DecimalMoneda and MonedaCotizacion are skipped, and
    ''' Finally warns that no default currency exists.
    ''' </summary>
    Private Sub MonedaPredeterminada()
        Try
            Dim dtdatos As New DataTable
            dtdatos = funcion.Predeterminado("CODMONEDA", "NUMMONEDA", "DESMONEDA", "MONEDA", EmpCodigo, "PRIORIDAD").Tables("Table")

            TextBox5.Tag = dtdatos.Rows(0)("CODMONEDA")
            TextBox5.Text = dtdatos.Rows(0)("NUMMONEDA")
            Label13.Text = dtdatos.Rows(0)("DESMONEDA")

            ' Decimals must be set before the rate is shown, so TxtMoneda1 formats the rate with
            ' the right precision.
            DecimalMoneda()
            MonedaCotizacion()
        Catch
        Finally
            If TextBox5.Text = "" Then
                Mensaje("No existe una moneda predeterminada, por favor ingrese una")
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Looks up the rate for the currency code in TextBox5.Tag on the Fecha2 date and puts the
    ''' first row's COTIZACION1VENTA into TxtMoneda1. When there is no row or the call fails, the
    ''' rate becomes "0", and Finally then warns that no rate exists for that date.
    ''' </summary>
    Private Sub MonedaCotizacion()
        Try
            Dim dtdatos As New DataTable
            dtdatos = funcion.Moneda_Cotizacion(EmpCodigo, TextBox5.Tag, Fecha2.FechaCadena).Tables("Table")
            TxtMoneda1.TextoSQL(dtdatos.Rows(0)("COTIZACION1VENTA"))
        Catch ex As Exception
            TxtMoneda1.Text = "0"
        Finally
            If TxtMoneda1.Text = 0 Or TxtMoneda1.Text = "" Then
                Mensaje("No existe una cotización cargada para la fecha " & Fecha2.FechaCadena & " , por favor ingrese una")
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Sets two separate precisions: TxtMoneda1 gets zero decimals or CANDECIMALESIMPORTE according
    ''' to the company setting, and canDecimales gets zero when the currency's DECIMALES column
    ''' reads "0" and CANDECIMALESIMPORTE for any other value.
    ''' </summary>
    Private Sub DecimalMoneda()
        If funcion.DecimalPrincipal(EmpCodigo) = False Then
            TxtMoneda1.TxtMonedaDecimales = 0
        Else
            TxtMoneda1.TxtMonedaDecimales = CANDECIMALESIMPORTE
        End If

        If funcion.Descripcion_Tabla("DECIMALES", "MONEDA", "CODMONEDA", TextBox5.Tag, EmpCodigo) = "0" Then
            canDecimales = 0
        Else
            canDecimales = CANDECIMALESIMPORTE
        End If
    End Sub
#Region "Teclas Rapidas"

    ''' <summary>
    ''' Each KeyPress handler in this region follows the same pattern: a character not found in
    ''' StringCadena is swallowed, Enter (13) moves focus to the next field, and '*' (42) opens a
    ''' lookup and is then swallowed so it never reaches the box. Setting KeyAscii to 0 is the flag
    ''' that ends in e.Handled = True.
    ''' </summary>
    Private Sub TextBox1_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox1.KeyPress
        Dim KeyAscii As Short = Asc(e.KeyChar)
        If InStr(StringCadena, Chr(KeyAscii), CompareMethod.Binary) = 0 Then
            KeyAscii = 0
        Else
            If KeyAscii = 13 Then TextBox3.Focus()
            If KeyAscii = 42 Then
                Buscar_Tabla("BANCO", "DESBANCO", "CODBANCO", "NUMBANCO", "Buscar Banco", "", "", "", "", "", "", "", "", "", "", "", "")
                ' A nonzero Campo_clave_tablas after Buscar_Tabla is treated as a picked row; the
                ' key goes to Tag and the visible number goes to the text box.
                If Not (Campo_clave_tablas = 0) Then
                    TextBox1.Tag = Campo_clave_tablas
                    TextBox1.Text = Campo_numero_tablas
                    Label9.Text = Campo_descripcion_tablas
                End If
                KeyAscii = 0
            End If
        End If
        If KeyAscii = 0 Then e.Handled = True
    End Sub
    Private Sub TextBox3_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox3.KeyPress
        Dim KeyAscii As Short = Asc(e.KeyChar)
        If InStr(StringCadena, Chr(KeyAscii), CompareMethod.Binary) = 0 Then
            KeyAscii = 0
        Else
            If KeyAscii = 13 Then TextBox4.Focus()
            If KeyAscii = 42 Then
                ' The account lookup is limited to the bank whose key is in TextBox1.Tag, and the
                ' bank description is shown as an extra column.
                Buscar_Tabla("CUENTABANCARIA C INNER JOIN BANCO B ON C.CODBANCO = B.CODBANCO", "C.DESCRIPCION", "C.CODBANCO", "C.NUMCUENTA", "Buscar Cuenta", "C.CODBANCO = " & Val(TextBox1.Tag) & " AND C.CODEMPRESA = ", "", "", "RTRIM(B.DESBANCO)", "Banco", "", "", "", "", "", "", "")

                If Not Campo_clave_tablas = "0" Then
                    ' For accounts, Tag receives the account number rather than the key, and the
                    ' pick test compares against the string "0".
                    TextBox3.Tag = Campo_numero_tablas
                    TextBox3.Text = Campo_numero_tablas
                    Label11.Text = Campo_descripcion_tablas
                End If

                KeyAscii = 0
            End If
        End If
        If KeyAscii = 0 Then e.Handled = True
    End Sub

    Private Sub TextBox4_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox4.KeyPress
        Dim KeyAscii As Short = Asc(e.KeyChar)
        If InStr(StringCadena, Chr(KeyAscii), CompareMethod.Binary) = 0 Then
            KeyAscii = 0
        Else
            If KeyAscii = 13 Then TextBox6.Focus()
            If KeyAscii = 42 Then
                Buscar_Tabla("CUENTABANCARIA C INNER JOIN BANCO B ON C.CODBANCO = B.CODBANCO", "C.DESCRIPCION", "C.CODBANCO", "C.NUMCUENTA", "Buscar Cuenta", "C.CODBANCO = " & Val(TextBox1.Tag) & " AND C.CODEMPRESA = ", "", "", "RTRIM(B.DESBANCO)", "Banco", "", "", "", "", "", "", "")
                If Not Campo_clave_tablas = "0" Then
                    TextBox4.Tag = Campo_numero_tablas
                    TextBox4.Text = Campo_numero_tablas
                    Label12.Text = Campo_descripcion_tablas
                End If
                KeyAscii = 0
            End If
        End If
        If KeyAscii = 0 Then e.Handled = True
    End Sub

    Private Sub TextBox5_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox5.KeyPress
        Dim KeyAscii As Short = Asc(e.KeyChar)
        If InStr(StringCadena, Chr(KeyAscii), CompareMethod.Binary) = 0 Then
            KeyAscii = 0
        Else
            ' Enter in the currency box moves focus to the rate field, following the focus order
            ' bank, accounts, credit types, dates, currency, rate, Mostrar.
            If KeyAscii = 13 Then TxtMoneda1.Focus()
            If KeyAscii = 42 Then
                Buscar_Tabla("MONEDA", "DESMONEDA", "CODMONEDA", "NUMMONEDA", "Buscar Moneda", "", "", "", "", "", "", "", "", "", "", "", "")
                If Not (Campo_clave_tablas = 0) Then
                    TextBox5.Tag = Campo_clave_tablas
                    TextBox5.Text = Campo_numero_tablas
                    Label13.Text = Campo_descripcion_tablas
                End If
                KeyAscii = 0
            End If
        End If
        If KeyAscii = 0 Then e.Handled = True
    End Sub

    Private Sub TextBox6_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox6.KeyPress
        Dim KeyAscii As Short = Asc(e.KeyChar)
        If InStr(StringCadena, Chr(KeyAscii), CompareMethod.Binary) = 0 Then
            KeyAscii = 0
        Else
            If KeyAscii = 13 Then TextBox7.Focus()
            If KeyAscii = 42 Then
                ' Both credit-type boxes use the same lookup; TextBox6 is the lower bound and
                ' TextBox7 the upper bound of the range.
                Buscar_Tabla("TIPOCREDITO", "DESTIPOCREDITO", "CODTIPOCREDITO", "NUMTIPOCREDITO", "Buscar de Crédito", "", "", "", "", "", "", "", "", "", "", "", "")
                If Not (Campo_clave_tablas = 0) Then
                    TextBox6.Tag = Campo_clave_tablas
                    TextBox6.Text = Campo_numero_tablas
                    Label14.Text = Campo_descripcion_tablas
                End If
                KeyAscii = 0
            End If
        End If
        If KeyAscii = 0 Then e.Handled = True
    End Sub
    Private Sub TextBox7_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox7.KeyPress
        Dim KeyAscii As Short = Asc(e.KeyChar)
        If InStr(StringCadena, Chr(KeyAscii), CompareMethod.Binary) = 0 Then
            KeyAscii = 0
        Else
            If KeyAscii = 13 Then Fecha1.Focus()
            If KeyAscii = 42 Then
                Buscar_Tabla("TIPOCREDITO", "DESTIPOCREDITO", "CODTIPOCREDITO", "NUMTIPOCREDITO", "Buscar de Crédito", "", "", "", "", "", "", "", "", "", "", "", "")
                If Not (Campo_clave_tablas = 0) Then
                    TextBox7.Tag = Campo_clave_tablas
                    TextBox7.Text = Campo_numero_tablas
                    Label15.Text = Campo_descripcion_tablas
                End If
                KeyAscii = 0
            End If
        End If
        If KeyAscii = 0 Then e.Handled = True
    End Sub
    Private Sub Fecha1_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Fecha1.KeyPress
        Dim KeyAscii As Short = Asc(e.KeyChar)
        If InStr(StringCadena, Chr(KeyAscii), CompareMethod.Binary) = 0 Then
            KeyAscii = 0
        Else
            If KeyAscii = 13 Then Fecha2.Focus()
        End If
        If KeyAscii = 0 Then e.Handled = True
    End Sub

    Private Sub Fecha2_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Fecha2.KeyPress
        Dim KeyAscii As Short = Asc(e.KeyChar)
        If InStr(StringCadena, Chr(KeyAscii), CompareMethod.Binary) = 0 Then
            KeyAscii = 0
        Else
            If KeyAscii = 13 Then TextBox5.Focus()
        End If
        If KeyAscii = 0 Then e.Handled = True
    End Sub
    Private Sub TxtMoneda1_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TxtMoneda1.KeyPress
        Dim KeyAscii As Short = Asc(e.KeyChar)
        If InStr(StringCadena, Chr(KeyAscii), CompareMethod.Binary) = 0 Then
            KeyAscii = 0
        Else
            ' Enter on the rate field ends the chain by moving focus to the Mostrar button.
            If KeyAscii = 13 Then cmdMostrar.Focus()
        End If
        If KeyAscii = 0 Then e.Handled = True
    End Sub
    ''' <summary>
    ''' The arrow keys walk the same field order as Enter, and Up and Down move one step back or
    ''' forward; from the first and last fields they wrap round, so Up on TextBox1 goes to
    ''' TxtMoneda1 and Down on TxtMoneda1 goes to TextBox1.
    ''' </summary>
    Private Sub TextBox1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox1.KeyDown
        Select Case e.KeyCode
            Case Keys.Up : TxtMoneda1.Focus()
            Case Keys.Down : TextBox3.Focus()
        End Select
    End Sub
    Private Sub TextBox3_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox3.KeyDown
        Select Case e.KeyCode
            Case Keys.Up : TextBox1.Focus()
            Case Keys.Down : TextBox4.Focus()
        End Select
    End Sub
    Private Sub TextBox4_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox4.KeyDown
        Select Case e.KeyCode
            Case Keys.Up : TextBox3.Focus()
            Case Keys.Down : TextBox6.Focus()
        End Select
    End Sub
    Private Sub TextBox5_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox5.KeyDown
        Select Case e.KeyCode
            Case Keys.Up : Fecha2.Focus()
            Case Keys.Down : TxtMoneda1.Focus()
        End Select
    End Sub
    Private Sub TextBox6_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox6.KeyDown
        Select Case e.KeyCode
            Case Keys.Up : TextBox4.Focus()
            Case Keys.Down : TextBox7.Focus()
        End Select
    End Sub
    Private Sub TextBox7_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox7.KeyDown
        Select Case e.KeyCode
            Case Keys.Up : TextBox6.Focus()
            Case Keys.Down : Fecha1.Focus()
        End Select
    End Sub
    Private Sub Fecha1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Fecha1.KeyDown
        Select Case e.KeyCode
            Case Keys.Up : TextBox7.Focus()
            Case Keys.Down : Fecha2.Focus()
        End Select
    End Sub
    Private Sub Fecha2_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Fecha2.KeyDown
        Select Case e.KeyCode
            Case Keys.Up : Fecha1.Focus()
            Case Keys.Down : TextBox5.Focus()
        End Select
    End Sub
    Private Sub TxtMoneda1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TxtMoneda1.KeyDown
        Select Case e.KeyCode
            Case Keys.Up : TextBox5.Focus()
            Case Keys.Down : TextBox1.Focus()
        End Select
    End Sub

#End Region

#Region "Validaciones"

    Private Sub TextBox1_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox1.Validated
        ' Each Validated handler passes the message returned by the lookup helper to Mensaje, so
        ' an unknown code is reported as soon as focus leaves the box; the helper also receives
        ' the label that shows the description.
        Mensaje(funcion.validacion_codigo_tabla_dependiente(cmdMostrar, TextBox1, Label9, "CODBANCO", "BANCO", "DESBANCO", "NUMBANCO", EmpCodigo))
    End Sub
    Private Sub TextBox3_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox3.Validated
        ' The account description is looked up with a condition that includes the bank key, so the
        ' same account number under another bank does not match.
        Mensaje(funcion.descripcion_rango(TextBox3, Label11, "CODBANCO = " & Val(TextBox1.Tag) & " AND NUMCUENTA", "CUENTABANCARIA", "DESCRIPCION", EmpCodigo))
    End Sub
    Private Sub TextBox4_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox4.Validated
        Mensaje(funcion.descripcion_rango(TextBox4, Label12, "CODBANCO = " & Val(TextBox1.Tag) & " AND NUMCUENTA", "CUENTABANCARIA", "DESCRIPCION", EmpCodigo))
    End Sub
    Private Sub TextBox5_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox5.Validated
        Mensaje(funcion.validacion_codigo_tabla_dependiente(cmdMostrar, TextBox5, Label13, "CODMONEDA", "MONEDA", "DESMONEDA", "NUMMONEDA", EmpCodigo))

        ' Clearing the currency brings back the default currency; otherwise its decimals and rate
        ' are refreshed for the new code.
        If TextBox5.Text = "" Then
            MonedaPredeterminada()
        Else
            DecimalMoneda()
            MonedaCotizacion()
        End If
    End Sub
    Private Sub TextBox6_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox6.Validated
        Mensaje(funcion.descripcion_rango(TextBox6, Label14, "NUMTIPOCREDITO", "TIPOCREDITO", "DESTIPOCREDITO", EmpCodigo))
    End Sub
    Private Sub TextBox7_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox7.Validated
        Mensaje(funcion.descripcion_rango(TextBox7, Label15, "NUMTIPOCREDITO", "TIPOCREDITO", "DESTIPOCREDITO", EmpCodigo))
    End Sub
    Private Sub Fecha1_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Fecha1.Validated
        Mensaje(Fecha1.Mensaje)
    End Sub
    Private Sub Fecha2_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Fecha2.Validated
        Mensaje(Fecha2.Mensaje)
        ' An empty end date is put back to today, so the rate lookup and the report always have an
        ' end date.
        If Fecha2.FechaCadena = "" Then Fecha2.Text = Today.ToShortDateString
    End Sub
#End Region

#Region "Botones"

    Private Sub cmdLimpiar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdLimpiar.Click
        Limpiar()
    End Sub
    ''' <summary>
    ''' The report opens only when Validaciones passes; the condition string is rebuilt just before
    ''' each report so it matches the fields as they stand at that moment.
    ''' </summary>
    Private Sub cmdMostrar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdMostrar.Click
        If Validaciones() = True Then
            ArmarCondicion()
            InfControlCargaCreditos()
        End If
    End Sub

#End Region

#Region "Informe"

    ''' <summary>
    ''' Checks the three ranges in turn and stops at the first one whose upper bound is below its
    ''' lower bound, reporting it and moving focus to the upper-bound field. A range with either end
    ''' empty is not checked. The account and credit-type bounds are compared as trimmed strings
    ''' with &gt;, and the dates as FechaDate values.
    ''' </summary>
    Function Validaciones() As Boolean
        If TextBox3.Text.Trim.Length <> 0 And TextBox4.Text.Trim.Length <> 0 Then
            If TextBox3.Text.Trim > TextBox4.Text.Trim Then
                Mensaje("El Hasta no puede ser menor al desde. Favor Verifique....")
                TextBox4.Focus()
                Return False
            End If
        End If

        If TextBox6.Text.Trim.Length <> 0 And TextBox7.Text.Trim.Length <> 0 Then
            If TextBox6.Text.Trim > TextBox7.Text.Trim Then
                Mensaje("El Hasta no puede ser menor al desde. Favor Verifique....")
                TextBox7.Focus()
                Return False
            End If
        End If

        If Fecha1.FechaCadena <> "" And Fecha2.FechaCadena <> "" Then
            If Fecha2.FechaDate < Fecha1.FechaDate Then
                Mensaje("La fecha hasta no puede ser menor al desde")
                Fecha2.Focus()
                Return False
            End If
        End If

        Return True
    End Function

#Region "Armar Condicion"

    ''' <summary>
    ''' Doubles each single quote so a typed value stays inside its SQL string literal; for example
    ''' O'Hara becomes O''Hara.
    ''' </summary>
    Private Function SqlTexto(ByVal valor As String) As String
        Return valor.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Rebuilds condiciones from nothing, adding one fragment per filled filter, and each fragment
    ''' starts with " AND ". With every field empty the result is an empty string; with only
    ''' TextBox3 set to 100, for example, it is " AND CB.NUMCUENTA &gt;= '100 '". The aliases B, CB,
    ''' TC and C refer to tables in the query that receives the string.
    ''' </summary>
    Sub ArmarCondicion()
        condiciones = ""

        'FILTRAR POR BANCO O TODOS
        If Not TextBox1.Text.Trim = "" Then
            condiciones &= " AND B.NUMBANCO = '" & SqlTexto(TextBox1.Text.Trim) & " '"
        End If

        'FILTRAR POR CUENTA O TODOS
        If Not TextBox3.Text.Trim = "" And Not TextBox4.Text.Trim = "" Then
            condiciones &= " AND CB.NUMCUENTA >= '" & SqlTexto(TextBox3.Text.Trim) & " ' AND CB.NUMCUENTA <= '" & SqlTexto(TextBox4.Text.Trim) & " '"
        End If
        'DESDE SIN HASTA
        If Not TextBox3.Text.Trim = "" And TextBox4.Text.Trim = "" Then
            condiciones &= " AND CB.NUMCUENTA >= '" & SqlTexto(TextBox3.Text.Trim) & " '"
        End If
        'HASTA SIN DESDE
        If TextBox3.Text.Trim = "" And Not TextBox4.Text.Trim = "" Then
            condiciones &= " AND CB.NUMCUENTA <= '" & SqlTexto(TextBox4.Text.Trim) & " '"
        End If

        'FILTRAR POR TIPO DE CREDITO O TODOS
        If Not TextBox6.Text.Trim = "" And Not TextBox7.Text.Trim = "" Then
            condiciones &= " AND TC.NUMTIPOCREDITO >= '" & SqlTexto(TextBox6.Text.Trim) & " ' AND TC.NUMTIPOCREDITO <= '" & SqlTexto(TextBox7.Text.Trim) & " '"
        End If
        'DESDE SIN HASTA
        If Not TextBox6.Text.Trim = "" And TextBox7.Text.Trim = "" Then
            condiciones &= " AND TC.NUMTIPOCREDITO >= '" & SqlTexto(TextBox6.Text.Trim) & " '"
        End If
        'HASTA SIN DESDE
        If TextBox6.Text.Trim = "" And Not TextBox7.Text.Trim = "" Then
            condiciones &= " AND TC.NUMTIPOCREDITO <= '" & SqlTexto(TextBox7.Text.Trim) & " '"
        End If

        'FECHAS
        If Not Fecha1.FechaCadena = "" And Not Fecha2.FechaCadena = "" Then
            condiciones &= " AND C.FECHA >= CAST('" & Fecha1.FechaCadena & "' AS DATETIME) AND C.FECHA <= CAST('" & Fecha2.FechaCadena & "' AS DATETIME)"
        End If

        If Not Fecha1.FechaCadena = "" And Fecha2.FechaCadena = "" Then
            condiciones &= " AND C.FECHA >= CAST('" & Fecha1.FechaCadena & "' AS DATETIME) "
        End If
        If Fecha1.FechaCadena = "" And Not Fecha2.FechaCadena = "" Then
            condiciones &= " AND C.FECHA <= CAST('" & Fecha2.FechaCadena & "' AS DATETIME)"
        End If



    End Sub

#End Region

    ''' <summary>
    ''' The Detalle checkbox picks the detail report and dataset instead of the summary; both
    ''' receive the same arguments, including the labels' descriptions, the currency key taken from
    ''' TextBox5.Tag with CLng, the rate text, canDecimales and condiciones. Ver and reporte are
    ''' shared variables that are replaced on every run.
    ''' </summary>
    Sub InfControlCargaCreditos()
        Dim IntValcombo As Byte
        If Not FlatCheckBox3.Checked = True Then
            Ver = New VerInformes
            reporte = New Reportes.infRangoControlCargaCreditos
            reporte.SetDataSource(informe.infRangoControlCargaCreditos(Label9.Text.Trim, TextBox3.Text.Trim, Label11.Text.Trim, TextBox4.Text.Trim, Label12.Text.Trim, Label14.Text.Trim, Label15.Text.Trim, Fecha1.FechaCadena, Fecha2.FechaCadena, CLng(TextBox5.Tag), Label13.Text.Trim, TxtMoneda1.Text, canDecimales, condiciones, IntValcombo))
        Else
            Ver = New VerInformes
            reporte = New Reportes.infRangoControlCargaCreditosDetalle
            reporte.SetDataSource(informe.infRangoControlCargaCreditosDetalle(Label9.Text.Trim, TextBox3.Text.Trim, Label11.Text.Trim, TextBox4.Text.Trim, Label12.Text.Trim, Label14.Text.Trim, Label15.Text.Trim, Fecha1.FechaCadena, Fecha2.FechaCadena, CLng(TextBox5.Tag), Label13.Text.Trim, TxtMoneda1.Text, canDecimales, condiciones, IntValcombo))
        End If
        ' The group tree is hidden and the viewer window opens maximized and non-modal, so this
        ' form stays usable while the report is shown.
        Ver.MyCrystalReportViewer1.DisplayGroupTree = False
        Ver.MyCrystalReportViewer1.ReportSource = reporte
        Ver.WindowState = FormWindowState.Maximized
        Ver.Show()
    End Sub

#End Region

End Class
End Namespace
