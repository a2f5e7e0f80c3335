' Collects filter values, turns them into an SQL condition string and opens a report in a viewer
' window. On load, Texto sets the captions and Limpiar resets the fields. That reset loads the
' module list with a blank entry, sets today as the end date and picks the default currency with
' its rate for that date. The saved window state and gradient colours are then applied. Enter and
' the arrow keys move through the fields in one fixed order, and '*' opens a lookup for branch,
' system or currency. Clicking Mostrar runs Validaciones, then ArmarCondicion fills the condicion
' field, which infPropuestaAsiento passes to the report data source along with descriptions,
' currency key, rate and decimals; closing writes window state and colours back to the same XML
' file.
Imports MetroFramework
Imports System.IO
Imports System.Xml
Imports System.Reflection
Imports WelriTix


Namespace IntegracionContable
''' <summary>
''' Filter form for the proposed journal entries report: branch and system ranges, module, date
''' range, currency and rate. Window state and gradient colours persist in ElriVo.xml.
''' </summary>
Public Class RangoPropuestaAsiento

    ''' <summary>
    ''' Supplies the module list read by CargarComboBox1.
    ''' </summary>
    Dim welriTix As New WelriTix.welriTix
    ''' <summary>
    ''' i and newRow1 are scratch values used only by CargarComboBox1.
    ''' </summary>
    Dim i As Integer
    Dim tipo As Integer
    ''' <summary>
    ''' SQL fragment rebuilt by ArmarCondicion on each Mostrar click and read by
    ''' infPropuestaAsiento; empty means no extra filter.
    ''' </summary>
    Dim condicion As String
    Dim orden As String
    ''' <summary>
    ''' Decimal count passed to the report, set by DecimalMoneda to either 0 or CANDECIMALESIMPORTE
    ''' from the chosen currency.
    ''' </summary>
    Dim canDecimales As Long
    Dim Color1 As String
    Dim Color2 As String
    ''' <summary>
    ''' Module table bound to FlatComboBox1, including the blank row CargarComboBox1 appends.
    ''' </summary>
    Dim ds1 As DataSet
    Dim newRow1 As DataRow


    Private Sub ColorChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TopLeftColor.ColorChanged, BottomRightColor.ColorChanged
        ' Repaints at once so the gradient drawn in OnPaintBackground shows the new colour.
        Refresh()
        ' Color1 and Color2 keep the colour names that _Closing writes back to ElriVo.xml.
        Color1 = TopLeftColor.Color.Name.ToString
        Color2 = BottomRightColor.Color.Name.ToString
    End Sub

    Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)  ' Paints the custom background.

        Dim BackBrush As System.Drawing.Brush

        Try
            ' The brush spans ClientRectangle diagonally from TopLeftColor to BottomRightColor and
            ' is built for the current size. A zero-width or zero-height client area, as when
            ' minimized, makes the brush constructor throw, and the empty Catch then skips
            ' painting.
            BackBrush = New System.Drawing.Drawing2D.LinearGradientBrush(ClientRectangle, _
                TopLeftColor.Color, BottomRightColor.Color, _
                Drawing2D.LinearGradientMode.ForwardDiagonal)

            e.Graphics.FillRectangle(BackBrush, ClientRectangle)
            'se puede probar con la forma principal y con otros formularios el cambio que uno quiere hacer.-
        Catch
        Finally
            ' The Nothing check covers the case where the constructor threw and no brush exists;
            ' otherwise the brush is disposed even if FillRectangle failed.
            If (BackBrush IsNot Nothing) Then
                BackBrush.Dispose()
            End If
        End Try
    End Sub

    Private Sub _Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        ' Invalidates the whole form so the gradient, sized to ClientRectangle, is redrawn for the
        ' new size.
        Refresh()
    End Sub

    Private Sub Configuraciones()
        Dim a As Assembly = Assembly.GetExecutingAssembly
        Dim appLocation As String = a.Location
        Dim appPath As String = appLocation
        appPath = System.IO.Path.GetDirectoryName(appLocation)
        ' Settings live in ElriVo.xml beside the assembly; a missing file makes XmlDocument.Load
        ' throw.
        Dim f As New System.IO.FileInfo(appPath & "\ElriVo.xml")
        Dim doc As New XmlDocument
        doc.Load(f.FullName)

        ' Each add element under configuration/Usuario is a key/value pair. A missing
        ' configuration or Usuario element gives Nothing and the loop throws.
        For Each xn As XmlNode In doc("configuration")("Usuario")
            If xn.Name = "add" Then
                ' The key equal to the form's Name holds the window state: "1" maximizes, any
                ' other value gives Normal. An add element lacking a key or value attribute makes
                ' GetNamedItem return Nothing and this line throw.
                If xn.Attributes.GetNamedItem("key").Value = Name.ToString Then
                    If xn.Attributes.GetNamedItem("value").Value = "1" Then
                        WindowState = FormWindowState.Maximized
                    Else
                        WindowState = FormWindowState.Normal
                    End If
                End If
                If xn.Attributes.GetNamedItem("key").Value = Me.Name.ToString + "Color1" Then
                    ' Stored values are colour names read back through Color.FromName, under keys
                    ' made of the form's Name plus Color1 or Color2.
                    TopLeftColor.Color = Color.FromName(xn.Attributes.GetNamedItem("value").Value.ToString)
                End If
                If xn.Attributes.GetNamedItem("key").Value = Me.Name.ToString + "Color2" Then
                    BottomRightColor.Color = Color.FromName(xn.Attributes.GetNamedItem("value").Value.ToString)
                End If

            End If
        Next
    End Sub
    Private Sub _Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        ' Resolves the same ElriVo.xml path as Configuraciones and rewrites the matching entries.
        Dim a As Assembly = Assembly.GetExecutingAssembly
        Dim appLocation As String = a.Location
        Dim appPath As String = appLocation
        appPath = System.IO.Path.GetDirectoryName(appLocation)
        Dim f As New System.IO.FileInfo(appPath & "\ElriVo.xml")

        Dim doc As New XmlDocument
        doc.Load(f.FullName)

        ' Only existing add entries are updated; a key absent from the file is not created, so
        ' that setting is not saved.
        For Each xn As XmlNode In doc("configuration")("Usuario")
            If xn.Name = "add" Then
                If xn.Attributes.GetNamedItem("key").Value = Name.ToString Then
                    ' Writes "1" for maximized and "0" otherwise, the pair Configuraciones reads
                    ' back; a minimized window is stored as "0".
                    If WindowState = FormWindowState.Maximized Then
                        xn.Attributes.GetNamedItem("value").Value = "1"
                    Else
                        xn.Attributes.GetNamedItem("value").Value = "0"
                    End If
                End If
                If xn.Attributes.GetNamedItem("key").Value = Me.Name.ToString + "Color1" Then
                    ' Color1 and Color2 hold whatever ColorChanged last captured.
                    xn.Attributes.GetNamedItem("value").Value = Color1
                End If
                If xn.Attributes.GetNamedItem("key").Value = Me.Name.ToString + "Color2" Then
                    xn.Attributes.GetNamedItem("value").Value = Color2
                End If

            End If
        Next
        ' Saves over the file in place; a failure to write throws from this Closing handler.
        doc.Save(f.FullName)

    End Sub

    ''' <summary>
    ''' Wired to the form's KeyPress by AddHandler in Texto, not by a Handles clause.
    ''' </summary>
    Private Sub Salir(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)
        Dim KeyAscii As Short = Asc(e.KeyChar)
        ' Salir del formulario con la tecla Escape
        If KeyAscii = 27 Then Me.Close()
    End Sub

    Private Sub Limpiar()

        TextBox1.Text = ""
        TextBox2.Text = ""
        TextBox3.Text = ""
        TextBox4.Text = ""
        TextBox5.Text = ""
        Label2.Text = ""
        Label4.Text = ""
        Label6.Text = ""
        Label10.Text = ""
        Label12.Text = ""
        Label14.Text = ""
        Label15.Text = ""
        ' Order matters. The module list is reloaded first. Fecha2 is set to today before
        ' MonedaPredeterminada, because MonedaCotizacion looks up the rate for Fecha2's date.
        CargarComboBox1()
        Fecha1.ResetText()
        Fecha2.ResetText()
        Fecha2.Text = Today.ToShortDateString
        FlatCheckBox1.Checked = True
        ' Resets the lookup key tested by the '*' handlers, which copy a lookup result into their
        ' field only when this value is non-zero.
        Campo_clave_tablas = 0
        MonedaPredeterminada()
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
        Label5.Text = "Moneda*"
        Label7.Text = "Cotización"
        FlatCheckBox1.Text = "Título en Todas las Páginas"
        cmdMostrar.Text = "&Mostrar"
        cmdLimpiar.Text = "Li&mpiar"
        Tool1.SetToolTip(Me.cmdMostrar, "Muestra el informe")
        Tool1.SetToolTip(Me.cmdLimpiar, "Limpia la pantalla")
        ' Texto must run once per form, since each call attaches Salir again.
        AddHandler Me.KeyPress, AddressOf Salir
    End Sub

    Private Sub _Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Captions come first, then the field reset and AsignarEventos, and the XML settings last;
        ' a missing or malformed ElriVo.xml throws from Load.
        Texto()
        Limpiar()
        AsignarEventos(Me)
        Configuraciones()
    End Sub

    Private Sub cmdMostrar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdMostrar.Click

        ' The report is built only when the ranges are in order, and condicion is rebuilt on every
        ' click so earlier filters never carry over.
        If Validaciones() = True Then
            ArmarCondicion()
            infPropuestaAsiento()
        End If

    End Sub

    Private Sub cmdLimpiar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdLimpiar.Click
        Limpiar()
    End Sub

    Private Sub TextBox1_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox1.KeyPress
        Dim KeyAscii As Short = Asc(e.KeyChar)

        ' Characters absent from StringCadena are swallowed. Enter (13) and '*' (42) act only if
        ' StringCadena contains them, because that check comes first.
        If InStr(StringCadena, Chr(KeyAscii)) = 0 Then
            KeyAscii = 0
        Else
            ' Enter advances along TextBox1, TextBox2, TextBox4, TextBox5, FlatComboBox1, Fecha1,
            ' Fecha2, TextBox3, TxtMoneda1, cmdMostrar.
            If KeyAscii = 13 Then TextBox2.Focus()
            If KeyAscii = 42 Then
                ' '*' opens the branch lookup. On a non-zero key, the key goes to Tag, the number
                ' to the box and the description to Label2.
                Buscar_Tabla("SUCURSAL", "DESSUCURSAL", "CODSUCURSAL", "NUMSUCURSAL", "Buscar Sucursal", "", "", "", "", "", "", "", "", "", "", "", "")
                If Campo_clave_tablas <> 0 Then
                    Me.TextBox1.Tag = Campo_clave_tablas
                    TextBox1.Text = Campo_numero_tablas
                    Label2.Text = Campo_descripcion_tablas
                End If
                ' Zeroing KeyAscii marks the key handled, so the '*' is not typed into the box.
                KeyAscii = 0
            End If
        End If
        If KeyAscii = 0 Then e.Handled = True
    End Sub

    Private Sub TextBox2_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox2.KeyPress
        Dim KeyAscii As Short = Asc(e.KeyChar)

        If InStr(StringCadena, Chr(KeyAscii)) = 0 Then
            KeyAscii = 0
        Else
            If KeyAscii = 13 Then TextBox4.Focus()
            If KeyAscii = 42 Then
                ' Same branch lookup as TextBox1, filling the upper bound and Label4.
                Buscar_Tabla("SUCURSAL", "DESSUCURSAL", "CODSUCURSAL", "NUMSUCURSAL", "Buscar Sucursal", "", "", "", "", "", "", "", "", "", "", "", "")
                If Campo_clave_tablas <> 0 Then
                    Me.TextBox2.Tag = Campo_clave_tablas
                    TextBox2.Text = Campo_numero_tablas
                    Label4.Text = Campo_descripcion_tablas
                End If
                KeyAscii = 0
            End If
        End If
        If KeyAscii = 0 Then e.Handled = True
    End Sub
    Private Sub TextBox3_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox3.KeyPress
        Dim KeyAscii As Short = Asc(e.KeyChar)

        If InStr(StringCadena, Chr(KeyAscii)) = 0 Then
            KeyAscii = 0
        Else
            If KeyAscii = 13 Then TxtMoneda1.Focus()
            If KeyAscii = 42 Then
                ' Currency lookup; TextBox3_Validated later sets Tag again from the typed number.
                Buscar_Tabla("MONEDA", "DESMONEDA", "CODMONEDA", "NUMMONEDA", "Buscar Moneda", "", "", "", "", "", "", "", "", "", "", "", "")
                If Campo_clave_tablas <> 0 Then
                    Me.TextBox3.Tag = Campo_clave_tablas
                    TextBox3.Text = Campo_numero_tablas
                    Label6.Text = Campo_descripcion_tablas
                End If
                KeyAscii = 0
            End If
        End If
        If KeyAscii = 0 Then e.Handled = True
    End Sub
    Private Sub TextBox4_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox4.KeyPress
        Dim KeyAscii As Short = Asc(e.KeyChar)

        If InStr(StringCadena, Chr(KeyAscii)) = 0 Then
            KeyAscii = 0
        Else
            If KeyAscii = 13 Then TextBox5.Focus()
            If KeyAscii = 42 Then
                ' System lookup for the lower system bound, with the description going to Label14.
                Buscar_Tabla("SISTEMAS", "DESSISTEMAS", "CODSISTEMAS", "NUMSISTEMAS", "Buscar Sistemas", "", "", "", "", "", "", "", "", "", "", "", "")
                If Campo_clave_tablas <> 0 Then
                    Me.TextBox4.Tag = Campo_clave_tablas
                    TextBox4.Text = Campo_numero_tablas
                    Label14.Text = Campo_descripcion_tablas
                End If
                KeyAscii = 0
            End If
        End If
        If KeyAscii = 0 Then e.Handled = True
    End Sub
    Private Sub TextBox5_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox5.KeyPress
        Dim KeyAscii As Short = Asc(e.KeyChar)

        If InStr(StringCadena, Chr(KeyAscii)) = 0 Then
            KeyAscii = 0
        Else
            If KeyAscii = 13 Then FlatComboBox1.Focus()
            If KeyAscii = 42 Then
                ' System lookup for the upper system bound, with the description going to Label15.
                Buscar_Tabla("SISTEMAS", "DESSISTEMAS", "CODSISTEMAS", "NUMSISTEMAS", "Buscar Sistemas", "", "", "", "", "", "", "", "", "", "", "", "")
                If Campo_clave_tablas <> 0 Then
                    Me.TextBox5.Tag = Campo_clave_tablas
                    TextBox5.Text = Campo_numero_tablas
                    Label15.Text = Campo_descripcion_tablas
                End If
                KeyAscii = 0
            End If
        End If
        If KeyAscii = 0 Then e.Handled = True
    End Sub
    Private Sub Fecha1_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Fecha1.KeyPress
        Dim KeyAscii As Short = Asc(e.KeyChar)

        If InStr(StringCadena, Chr(KeyAscii)) = 0 Then
            KeyAscii = 0
        Else
            If KeyAscii = 13 Then Fecha2.Focus()
            ' In a date field '*' shows the control's own Mensaje text instead of opening a
            ' lookup.
            If KeyAscii = 42 Then Mensaje(Fecha1.Mensaje)
        End If
        If KeyAscii = 0 Then e.Handled = True
    End Sub
    Private Sub Fecha2_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Fecha2.KeyPress
        Dim KeyAscii As Short = Asc(e.KeyChar)

        If InStr(StringCadena, Chr(KeyAscii)) = 0 Then
            KeyAscii = 0
        Else
            If KeyAscii = 13 Then TextBox3.Focus()
            If KeyAscii = 42 Then Mensaje(Fecha2.Mensaje)
        End If
        If KeyAscii = 0 Then e.Handled = True
    End Sub
    Private Sub TxtMoneda1_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TxtMoneda1.KeyPress
        Dim KeyAscii As Short = Asc(e.KeyChar)

        If InStr(StringCadena, Chr(KeyAscii)) = 0 Then
            KeyAscii = 0
        Else
            ' Enter in the rate box moves to cmdMostrar, ending the chain.
            If KeyAscii = 13 Then cmdMostrar.Focus()
        End If
        If KeyAscii = 0 Then e.Handled = True
    End Sub

    Private Sub FlatComboBox1_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles FlatComboBox1.KeyPress
        Dim KeyAscii As Short = Asc(e.KeyChar)

        If InStr(StringCadena, Chr(KeyAscii)) = 0 Then
            KeyAscii = 0
        Else
            ' The module combo sits in the chain between TextBox5 and Fecha1.
            If KeyAscii = 13 Then Fecha1.Focus()
        End If
        If KeyAscii = 0 Then e.Handled = True
    End Sub

    Private Sub TextBox1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox1.KeyDown
        ' Up and Down walk the same order as Enter and wrap around: Up from the first field goes
        ' to TxtMoneda1, the last one.
        Select Case e.KeyCode
            Case Keys.Up
                TxtMoneda1.Focus()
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
                TextBox4.Focus()
                e.Handled = True
        End Select
    End Sub
    Private Sub TextBox3_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox3.KeyDown
        Select Case e.KeyCode
            Case Keys.Up
                Fecha2.Focus()
                e.Handled = True
            Case Keys.Down
                TxtMoneda1.Focus()
                e.Handled = True
        End Select
    End Sub
    Private Sub TextBox4_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox4.KeyDown
        Select Case e.KeyCode
            Case Keys.Up
                TextBox2.Focus()
                e.Handled = True
            Case Keys.Down
                TextBox5.Focus()
                e.Handled = True
        End Select
    End Sub
    Private Sub TextBox5_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox5.KeyDown
        Select Case e.KeyCode
            Case Keys.Up
                TextBox4.Focus()
                e.Handled = True
            Case Keys.Down
                FlatComboBox1.Focus()
                e.Handled = True
        End Select
    End Sub
    Private Sub TextBox6_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        Select Case e.KeyCode
            Case Keys.Up
                TextBox5.Focus()
                e.Handled = True
            Case Keys.Down
                Fecha1.Focus()
                e.Handled = True
        End Select
    End Sub
    Private Sub Fecha1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Fecha1.KeyDown

        Select Case e.KeyCode
            Case Keys.Up
                FlatComboBox1.Focus()
                e.Handled = True
            Case Keys.Down
                Fecha2.Focus()
                e.Handled = True
        End Select
    End Sub
    Private Sub Fecha2_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Fecha2.KeyDown

        Select Case e.KeyCode
            Case Keys.Up
                Fecha1.Focus()
                e.Handled = True
            Case Keys.Down
                TextBox3.Focus()
                e.Handled = True
        End Select
    End Sub
    Private Sub TxtMoneda1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TxtMoneda1.KeyDown

        Select Case e.KeyCode
            Case Keys.Up
                TextBox3.Focus()
                e.Handled = True
            Case Keys.Down
                ' Down from the last field wraps back to TextBox1.
                TextBox1.Focus()
                e.Handled = True
        End Select
    End Sub
    Private Sub FlatComboBox1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles FlatComboBox1.KeyDown

        Select Case e.KeyCode
            Case Keys.Up
                TextBox5.Focus()
                e.Handled = True
            Case Keys.Down
                Fecha1.Focus()
                e.Handled = True
        End Select
    End Sub

    Private Sub TextBox1_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox1.Validated
        Dim ww_mensaje As String
        ' Each range box is checked against its table with the company code EmpCodigo when focus
        ' leaves it, and the returned text is shown through Mensaje.
        ww_mensaje = funcion.descripcion_rango(TextBox1, Label2, "NUMSUCURSAL", "SUCURSAL", "DESSUCURSAL", CStr(EmpCodigo))
        Mensaje(ww_mensaje)
    End Sub
    Private Sub TextBox2_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox2.Validated
        Dim ww_mensaje As String
        ww_mensaje = funcion.descripcion_rango(TextBox2, Label4, "NUMSUCURSAL", "SUCURSAL", "DESSUCURSAL", CStr(EmpCodigo))
        Mensaje(ww_mensaje)
    End Sub
    Private Sub TextBox3_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox3.Validated
        Dim ww_mensaje As String
        ww_mensaje = funcion.descripcion_rango(TextBox3, Label6, "NUMMONEDA", "MONEDA", "DESMONEDA", CStr(EmpCodigo))
        Mensaje(ww_mensaje)

        ' An emptied currency box falls back to the default currency and its rate.
        If TextBox3.Text.Trim = "" Then
            MonedaPredeterminada()
            Exit Sub
        End If

        ' The internal key is looked up from the typed number. If Val gives 0, as for an unknown
        ' number, decimals and rate keep their previous values.
        TextBox3.Tag = funcion.Descripcion_Tabla("CODMONEDA", "MONEDA", "NUMMONEDA", RTrim(TextBox3.Text), EmpCodigo)
        If Val(TextBox3.Tag) = 0 Then
            Exit Sub
        End If
        ' Decimals are set before the rate is loaded so canDecimales and the rate box match the
        ' new currency.
        DecimalMoneda()
        MonedaCotizacion()

    End Sub
    Private Sub TextBox4_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox4.Validated
        Dim ww_mensaje As String
        ww_mensaje = funcion.descripcion_rango(TextBox4, Label14, "NUMSISTEMAS", "SISTEMAS", "DESSISTEMAS", CStr(EmpCodigo))
        Mensaje(ww_mensaje)
    End Sub
    Private Sub TextBox5_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox5.Validated
        Dim ww_mensaje As String
        ww_mensaje = funcion.descripcion_rango(TextBox5, Label15, "NUMSISTEMAS", "SISTEMAS", "DESSISTEMAS", CStr(EmpCodigo))
        Mensaje(ww_mensaje)
    End Sub
    Private Sub Fecha1_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Fecha1.Validated
        Mensaje(Fecha1.Mensaje)
    End Sub
    Private Sub Fecha2_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Fecha2.Validated
        Mensaje(Fecha2.Mensaje)
        ' An empty end date is replaced with today, the same value Limpiar sets.
        If Fecha2.FechaCadena = "" Then Fecha2.Text = Today
    End Sub

    Private Function Validaciones() As Boolean

        ' Checked only when both bounds are filled, and the comparison is on text: from 9 to 10 is
        ' rejected because "10" sorts before "9".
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

        ' Dates compare as dates, and only when both are set.
        If Fecha1.FechaCadena <> "" And Fecha2.FechaCadena <> "" Then
            If Fecha2.FechaDate < Fecha1.FechaDate Then
                Mensaje("La fecha hasta debe ser mayor a la fecha desde")
                Fecha2.Focus()
                Return False
            End If
        End If

        Return True
    End Function

    Private Sub ArmarCondicion()

        ' Every fragment starts with AND, so condicion can only follow an existing condition.
        ' Single quotes in typed text are doubled by Replace, e.g. O'B becomes O''B.
        condicion = ""
        ' Each range has three cases: both bounds give >= and <=, only From gives >=, and only To
        ' gives <=. Both empty adds nothing. E.g. TextBox1 = 001 alone yields AND S.NUMSUCURSAL >=
        ' '001'.
        If TextBox1.Text.Length <> 0 And TextBox2.Text.Length <> 0 Then
            condicion = condicion & "AND S.NUMSUCURSAL >= '" & Replace(TextBox1.Text, "'", "''") & "' AND S.NUMSUCURSAL <= '" & Replace(TextBox2.Text, "'", "''") & "' "
        End If

        If TextBox1.Text.Length <> 0 And TextBox2.Text.Length = 0 Then
            condicion = condicion & "AND S.NUMSUCURSAL >= '" & Replace(TextBox1.Text, "'", "''") & "'"
        End If

        If TextBox1.Text.Length = 0 And TextBox2.Text.Length <> 0 Then
            condicion = condicion & "AND S.NUMSUCURSAL <= '" & Replace(TextBox2.Text, "'", "''") & "' "
        End If

        If TextBox4.Text.Length <> 0 And TextBox5.Text.Length <> 0 Then
            condicion = condicion & "AND SI.NUMSISTEMAS >= '" & Replace(TextBox4.Text, "'", "''") & "' AND SI.NUMSISTEMAS <= '" & Replace(TextBox5.Text, "'", "''") & "' "
        End If

        If TextBox4.Text.Length <> 0 And TextBox5.Text.Length = 0 Then
            condicion = condicion & "AND SI.NUMSISTEMAS >= '" & Replace(TextBox4.Text, "'", "''") & "'"
        End If

        If TextBox4.Text.Length = 0 And TextBox5.Text.Length <> 0 Then
            condicion = condicion & "AND SI.NUMSISTEMAS <= '" & Replace(TextBox5.Text, "'", "''") & "' "
        End If


        ' SelectedValue 0 is the blank row from CargarComboBox1 and means all modules; any other
        ' value filters M.CODMODULO as an unquoted number.
        If FlatComboBox1.SelectedValue <> 0 Then
            condicion &= "AND M.CODMODULO = " & FlatComboBox1.SelectedValue & " "
        End If


        If Fecha1.FechaCadena <> "" And Fecha2.FechaCadena <> "" Then
            ' The 00:00:00 and 23:59:59 times make both dates inclusive, so equal dates select
            ' that whole day. FechaCadena is inserted as text, so the server must accept its
            ' format when casting to DATETIME.
            condicion &= " AND M.FECHAASIENTO >= CAST('" & Fecha1.FechaCadena & " 00:00:00 ' AS DATETIME) AND M.FECHAASIENTO <= CAST('" & Fecha2.FechaCadena & " 23:59:59 ' AS DATETIME) "
        End If
        If Fecha1.FechaCadena <> "" And Fecha2.FechaCadena = "" Then
            condicion &= " AND M.FECHAASIENTO >= CAST('" & Fecha1.FechaCadena & " 00:00:00 ' AS DATETIME) "
        End If
        If Fecha1.FechaCadena = "" And Fecha2.FechaCadena <> "" Then
            condicion &= " AND M.FECHAASIENTO <= CAST('" & Fecha2.FechaCadena & " 23:59:59 ' AS DATETIME) "
        End If


    End Sub

    Private Sub infPropuestaAsiento()

        Dim TitulosPaginas As Byte

        ' The check box state is passed as 1 or 0.
        If FlatCheckBox1.Checked = True Then
            TitulosPaginas = 1
        Else
            TitulosPaginas = 0
        End If

        Ver = New VerInformes
        reporte = New Reportes.infRangoPropuestaAsiento
        ' Label descriptions, not the typed numbers, are passed with condicion. The currency key
        ' is Val of TextBox3.Tag, 0 if empty, and CDec throws if the rate box is empty or not
        ' numeric.
        reporte.SetDataSource(informe.infRangoPropuestaAsiento(Label2.Text, Label4.Text, Label14.Text, Label15.Text, FlatComboBox1.Text, Fecha1.FechaCadena, Fecha2.FechaCadena, CLng(Val(TextBox3.Tag)), Label6.Text, CDec(TxtMoneda1.Text), CInt(canDecimales), TitulosPaginas, condicion))

        ' Each click opens a new maximized viewer without the group tree; viewers from earlier
        ' clicks stay open.
        Ver.MyCrystalReportViewer1.DisplayGroupTree = False
        Ver.MyCrystalReportViewer1.ReportSource = reporte
        Ver.WindowState = FormWindowState.Maximized
        Ver.Show()
    End Sub

    Private Sub MonedaPredeterminada()
        Dim ds8 As DataSet

        Try
            ds8 = New DataSet
            ds8 = funcion.Predeterminado("CODMONEDA", "NUMMONEDA", "DESMONEDA", "MONEDA", EmpCodigo, "PRIORIDAD")
            ' Old bindings are cleared first because adding a second binding for the same property
            ' throws.
            TextBox3.DataBindings.Clear()
            Label6.DataBindings.Clear()
            ' Bound to the dataset's Table, these show its current row: description, number and,
            ' in Tag, the key that MonedaCotizacion converts with CLng.
            Me.Label6.DataBindings.Add(New System.Windows.Forms.Binding("Text", ds8, "Table.DESMONEDA"))
            TextBox3.DataBindings.Add(New System.Windows.Forms.Binding("Text", ds8, "Table.NUMMONEDA"))
            TextBox3.DataBindings.Add(New System.Windows.Forms.Binding("Tag", ds8, "Table.CODMONEDA"))
            MonedaCotizacion()
        Catch exc As Exception
            MsgBox("Error" & vbCrLf & exc.Message)
        Finally
            ' Runs even after an error, so an empty currency box always prompts the user.
            If TextBox3.Text = "" Then Mensaje("No existe una moneda predeterminada, por favor ingrese una")
        End Try

    End Sub
    Private Sub MonedaCotizacion()
        Dim ds8 As DataSet
        Dim exc As Exception

        Try
            DecimalMoneda()
            ds8 = New DataSet
            ' The rate is read for the date in Fecha2. The binding copies Cotizacion1Venta into
            ' the box and is then removed, so the box no longer follows the dataset before
            ' TextoSQL gets its text.
            ds8 = funcion.Moneda_Cotizacion(EmpCodigo, CLng(TextBox3.Tag), Fecha2.FechaCadena)
            TxtMoneda1.DataBindings.Clear()
            TxtMoneda1.DataBindings.Add(New System.Windows.Forms.Binding("Text", ds8, "Table.Cotizacion1Venta"))
            TxtMoneda1.DataBindings.Clear()
            TxtMoneda1.TextoSQL(TxtMoneda1.Text)

        Catch exc

            MsgBox("Error" & vbCrLf & exc.Message)

        Finally
            ' A zero rate prompts the user to enter one for the end date.
            If TxtMoneda1.Text = 0 Then Mensaje("No existe una cotización cargada para la fecha " & Fecha2.FechaCadena & " , por favor ingrese una")

        End Try
    End Sub
    Private Sub DecimalMoneda()

        ' These are two separate settings: the rate box's decimals follow the company-wide
        ' DecimalPrincipal result, while canDecimales follows the selected currency's DECIMALES
        ' column.
        If funcion.DecimalPrincipal(EmpCodigo) = False Then
            TxtMoneda1.TxtMonedaDecimales = 0
        Else
            TxtMoneda1.TxtMonedaDecimales = CANDECIMALESIMPORTE
        End If

        ' Only the text "0" gives zero decimals; any other result gives CANDECIMALESIMPORTE.
        If funcion.Descripcion_Tabla("DECIMALES", "MONEDA", "CODMONEDA", CStr(TextBox3.Tag), EmpCodigo) = "0" Then
            canDecimales = 0
        Else
            canDecimales = CANDECIMALESIMPORTE
        End If

    End Sub

    Private Sub CargarComboBox1()

        ds1 = welriTix.Modulos(EmpCodigo)

        ' i is the count after the blank row is added, so i - 1 indexes that new row; e.g. 3
        ' modules give i = 4 and the blank row at index 3.
        i = ds1.Tables("Table").Rows.Count + 1
        newRow1 = ds1.Tables("Table").NewRow

        ds1.Tables("Table").Rows.Add(newRow1)
        ' A blank description with key 0 stands for all modules, and ArmarCondicion skips the
        ' module filter for 0.
        ds1.Tables("Table").Rows(i - 1)("DESMODULO") = ""
        ds1.Tables("Table").Rows(i - 1)("CODMODULO") = 0

        FlatComboBox1.DataSource = ds1
        FlatComboBox1.DisplayMember = "Table.DESMODULO"
        FlatComboBox1.ValueMember = "Table.CODMODULO"
        ' Selecting the last item starts the combo on the blank row, so by default no module
        ' filter applies.
        FlatComboBox1.SelectedIndex = FlatComboBox1.Items.Count - 1

    End Sub
End Class
End Namespace
