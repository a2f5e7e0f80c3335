' Builds the filter for a report of miscellaneous outgoing payments ("egresos") by branch range,
' date range and currency, and opens it in a report viewer. On load, the form sets captions, fills
' defaults such as today's dates and the preferred currency with its exchange rate, and then
' applies the saved window state and gradient colours from ElriVo.xml. The colours and window
' state are written back to that file on close. Pressing Mostrar validates the ranges, builds an
' SQL condition fragment and sort type into fields, and passes them with the on-screen values to
' the report data source. Typing an asterisk in a code box opens a lookup whose result comes back
' through shared Campo_* variables.
Namespace IntegracionContable
Public Class RangoEgresosVarios
    ''' <summary>
    ''' Sort selector passed to the report: 0 when alphabetical order is chosen, 1 otherwise. It is
    ''' set by ArmarOrden.
    ''' </summary>
    Dim tipo As Integer
    ''' <summary>
    ''' SQL fragment rebuilt by ArmarCondicion on each Mostrar click and handed unchanged to the
    ''' report data source.
    ''' </summary>
    Dim condicion As String
    Dim orden As String
    ''' <summary>
    ''' Decimal places sent to the report: 0 when the selected currency's DECIMALES column is "0",
    ''' otherwise CANDECIMALESIMPORTE.
    ''' </summary>
    Dim canDecimales As Long
    ''' <summary>
    ''' Colour names captured on each colour change and written to ElriVo.xml in _Closing.
    ''' </summary>
    Dim Color1, Color2 As String
    Private Sub ColorChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TopLeftColor.ColorChanged, BottomRightColor.ColorChanged
        ' Repaints so OnPaintBackground redraws the gradient with the new colours.
        Me.Refresh()
        Color1 = TopLeftColor.Color.Name.ToString
        Color2 = BottomRightColor.Color.Name.ToString
    End Sub
    ''' <summary>
    ''' Paints the form background as a diagonal gradient from TopLeftColor to BottomRightColor
    ''' across the whole client area, in place of a solid colour.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)
        Dim B As Drawing.Brush = Nothing
        Try
            ' Throws argument null exceptions during form construction  
            B = New Drawing2D.LinearGradientBrush(Me.ClientRectangle, _
              TopLeftColor.Color, BottomRightColor.Color, Drawing2D.LinearGradientMode.ForwardDiagonal)
            e.Graphics.FillRectangle(B, Me.ClientRectangle)
        Catch
        Finally
            ' The brush wraps a native GDI+ object, so it is released even when creation or
            ' filling throws.
            If B IsNot Nothing Then B.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' The gradient is sized to ClientRectangle, so every resize needs a full repaint or the old
    ''' gradient would be stretched or partly stale.
    ''' </summary>
    Private Sub _Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        Me.Refresh()
    End Sub

    ''' <summary>
    ''' This reads ElriVo.xml from the folder of the executing assembly. A missing file makes Load
    ''' throw out of _Load. Every "add" element under configuration/Usuario must carry both key and
    ''' value, or GetNamedItem returns Nothing and the comparison throws.
    ''' </summary>
    Private Sub Configuraciones()
        Dim direccion As Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
        Dim caminoCompletoDeArchivo As String
        caminoCompletoDeArchivo = direccion.Location
        Dim caminoCompletoDirectorio As String = caminoCompletoDeArchivo
        caminoCompletoDirectorio = System.IO.Path.GetDirectoryName(caminoCompletoDeArchivo)
        Dim pathLocal As New System.IO.FileInfo(caminoCompletoDirectorio & "\" & "ElriVo.xml")
        Dim archivoConfiguracion As New Xml.XmlDocument()
        archivoConfiguracion.Load(pathLocal.FullName)
        Dim XmlUsuarios As System.Xml.XmlNode
        ' Each "add" entry is tested against three keys built from the form's Name. For a form
        ' named Frm, the keys are "Frm" for window state, "FrmColor1" and "FrmColor2".
        For Each XmlUsuarios In archivoConfiguracion("configuration")("Usuario")
            If XmlUsuarios.Name = "add" Then
                If XmlUsuarios.Attributes.GetNamedItem("key").Value = Me.Name.ToString Then
                    ' Only the exact text "1" maximizes the form; any other value restores it to
                    ' normal size.
                    If XmlUsuarios.Attributes.GetNamedItem("value").Value = "1" Then
                        WindowState = FormWindowState.Maximized
                    Else
                        WindowState = FormWindowState.Normal
                    End If
                End If
                If XmlUsuarios.Attributes.GetNamedItem("key").Value = Me.Name.ToString & "Color1" Then
                    TopLeftColor.Color = Drawing.Color.FromName(XmlUsuarios.Attributes.GetNamedItem("value").Value.ToString)
                End If
                If XmlUsuarios.Attributes.GetNamedItem("key").Value = Me.Name.ToString & "Color2" Then
                    BottomRightColor.Color = Drawing.Color.FromName(XmlUsuarios.Attributes.GetNamedItem("value").Value.ToString)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Reloads the file rather than keeping a copy from load, so entries for other forms are
    ''' written back as they are on disk. Only keys already present in the file are updated; a
    ''' missing key is never added.
    ''' </summary>
    Private Sub _Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        Dim direccion As Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
        Dim caminoCompletoDeArchivo As String
        caminoCompletoDeArchivo = direccion.Location
        Dim caminoCompletoDirectorio As String = caminoCompletoDeArchivo
        caminoCompletoDirectorio = System.IO.Path.GetDirectoryName(caminoCompletoDeArchivo)
        Dim pathLocal As New System.IO.FileInfo(caminoCompletoDirectorio & "\" & "ElriVo.xml")
        Dim archivoConfiguracion As New Xml.XmlDocument()
        archivoConfiguracion.Load(pathLocal.FullName)
        Dim XmlUsuarios As System.Xml.XmlNode
        For Each XmlUsuarios In archivoConfiguracion("configuration")("Usuario")
            If XmlUsuarios.Name = "add" Then
                If XmlUsuarios.Attributes.GetNamedItem("key").Value = Me.Name.ToString Then
                    If WindowState = FormWindowState.Maximized Then
                        XmlUsuarios.Attributes.GetNamedItem("value").Value = "1"
                    Else
                        XmlUsuarios.Attributes.GetNamedItem("value").Value = "0"
                    End If
                End If
                If XmlUsuarios.Attributes.GetNamedItem("key").Value = Me.Name.ToString & "Color1" Then
                    XmlUsuarios.Attributes.GetNamedItem("value").Value = Color1
                End If
                If XmlUsuarios.Attributes.GetNamedItem("key").Value = Me.Name.ToString & "Color2" Then
                    XmlUsuarios.Attributes.GetNamedItem("value").Value = Color2
                End If
            End If
        Next
        ' Overwrites ElriVo.xml beside the executing assembly, so the folder must be writable or
        ' closing throws.
        archivoConfiguracion.Save(pathLocal.FullName)
    End Sub

    ''' <summary>
    ''' Attached in Texto. Character code 27 is Escape, which closes the form.
    ''' </summary>
    Private Sub Salir(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)
        Dim KeyAscii As Short = CShort(Asc(e.KeyChar))
        If KeyAscii = 27 Then Me.Close()
    End Sub

    Private Sub Limpiar()
        'LIMPIA
        TextBox1.Text = "" : TextBox2.Text = "" : TextBox3.Text = "" : Label6.Text = "" : Label3.Text = "" : Label8.Text = ""
        TxtMoneda1.ResetText()
        ' Dates are reset to today before MonedaPredeterminada runs, because MonedaCotizacion
        ' reads Fecha2 as the date of the exchange rate.
        Fecha1.ResetText() : Fecha2.ResetText()
        FlatCheckBox1.Checked = True
        RadioButton1.Checked = True
        Fecha1.Text = Now.ToShortDateString : Fecha2.Text = Now.ToShortDateString
        ' Clears the shared lookup result so a stale key from an earlier search cannot be read as
        ' a new selection.
        Campo_clave_tablas = 0
        MonedaPredeterminada()
        TextBox1.Focus()
    End Sub
    Private Sub Texto()
        Label1.Text = "Desde Sucursal*" : Label2.Text = "Hasta Sucursal*" : Label4.Text = "Desde Fecha" : Label5.Text = "Hasta Fecha" : Label7.Text = "Moneda*" : Label9.Text = "Cotización"
        FlatCheckBox1.Text = "Título en Todas las Páginas"
        RadioButton1.Text = "Orden Alfabético"
        RadioButton2.Text = "Orden Numérico"
        cmdMostrar.Text = "&Mostrar"
        cmdLimpiar.Text = "Li&mpiar"
        Tool1.SetToolTip(cmdMostrar, "Muestra el Informe en Formato de Impresión")
        Tool1.SetToolTip(cmdLimpiar, "Limpia la pantalla")
        AddHandler KeyPress, AddressOf Salir
    End Sub
    ''' <summary>
    ''' The order matters. Defaults are filled first, and Configuraciones runs last so the saved
    ''' window state and colours override the designer values.
    ''' </summary>
    Private Sub _Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Texto()
        Limpiar()
        AsignarEventos(Me)
        Configuraciones()
    End Sub

    ''' <summary>
    ''' Validaciones must pass before the condition is built. ArmarCondicion and ArmarOrden leave
    ''' their results in fields that infRangoControlCargaEgreso reads.
    ''' </summary>
    Private Sub cmdMostrar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdMostrar.Click
        If Validaciones() = True Then
            Call ArmarCondicion()
            Call ArmarOrden()
            Call infRangoControlCargaEgreso()
        End If
    End Sub

    Private Sub cmdLimpiar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdLimpiar.Click
        Limpiar()
    End Sub

    Private Sub TextBox1_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox1.KeyPress
        Dim KeyAscii As Long = Asc(e.KeyChar)
        If KeyAscii = Keys.Enter Then TextBox2.Focus()
        ' Code 42 is the asterisk. It opens the branch lookup, and Buscar_Tabla reports the chosen
        ' row through Campo_clave_tablas, Campo_numero_tablas and Campo_descripcion_tablas. A key
        ' of 0 means nothing was chosen and the box is left as it was.
        If KeyAscii = 42 Then
            Buscar_Tabla("SUCURSAL", "DESSUCURSAL", "CODSUCURSAL", "NUMSUCURSAL", "Buscar Sucursal", "", "", "", "", "", "", "", "", "", "", "", "")
            If Campo_clave_tablas <> 0 Then
                TextBox1.Tag = Campo_clave_tablas
                TextBox1.Text = Campo_numero_tablas
                Label6.Text = Campo_descripcion_tablas
            End If
            ' Zeroing the key marks the asterisk as handled, so it is not typed into the box;
            ' Enter, by contrast, still passes through after moving focus.
            KeyAscii = 0
        End If
        If KeyAscii = 0 Then e.Handled = True
    End Sub
    Private Sub TextBox2_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox2.KeyPress
        Dim KeyAscii As Long = Asc(e.KeyChar)
        If KeyAscii = Keys.Enter Then Fecha1.Focus()
        If KeyAscii = 42 Then
            Buscar_Tabla("SUCURSAL", "DESSUCURSAL", "CODSUCURSAL", "NUMSUCURSAL", "Buscar Sucursal", "", "", "", "", "", "", "", "", "", "", "", "")
            If Campo_clave_tablas <> 0 Then
                TextBox2.Tag = Campo_clave_tablas
                TextBox2.Text = Campo_numero_tablas
                Label3.Text = Campo_descripcion_tablas
            End If
            KeyAscii = 0
        End If
        If KeyAscii = 0 Then e.Handled = True
    End Sub
    Private Sub TextBox3_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox3.KeyPress
        Dim KeyAscii As Short = CShort(Asc(e.KeyChar))
        ' Any character not contained in StringCadena is swallowed. Enter and the asterisk only
        ' reach the branches below if StringCadena contains them.
        If InStr(StringCadena, Chr(KeyAscii)) = 0 Then
            KeyAscii = 0
        Else
            If KeyAscii = Keys.Enter Then TxtMoneda1.Focus()
            If KeyAscii = 42 Then
                Buscar_Tabla("MONEDA", "DESMONEDA", "CODMONEDA", "NUMMONEDA", "Buscar Moneda", "", "", "", "", "", "", "", "", "", "", "", "")
                If Campo_clave_tablas <> 0 Then
                    TextBox3.Tag = Campo_clave_tablas
                    TextBox3.Text = Campo_numero_tablas
                    Label8.Text = Campo_descripcion_tablas
                End If
                KeyAscii = 0
            End If
        End If
        If KeyAscii = 0 Then e.Handled = True
    End Sub
    Private Sub TxtMoneda1_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TxtMoneda1.KeyPress
        Dim KeyAscii As Short = CShort(Asc(e.KeyChar))
        If InStr(StringCadena, Chr(KeyAscii)) = 0 Then
            KeyAscii = 0
        Else
            If KeyAscii = Keys.Enter Then cmdMostrar.Focus()
        End If
        If KeyAscii = 0 Then e.Handled = True
    End Sub
    Private Sub Fecha1_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Fecha1.KeyPress
        Dim KeyAscii As Short = CShort(Asc(e.KeyChar))
        If KeyAscii = 13 Then Fecha2.Focus()
        If KeyAscii = 42 Then Mensaje(Fecha1.Mensaje)
    End Sub
    Private Sub Fecha2_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Fecha2.KeyPress
        Dim KeyAscii As Short = CShort(Asc(e.KeyChar))
        If KeyAscii = 13 Then TextBox3.Focus()
        If KeyAscii = 42 Then Mensaje(Fecha2.Mensaje)
    End Sub
    ''' <summary>
    ''' Up and Down arrows move through a ring: TextBox1, TextBox2, Fecha1, Fecha2, TextBox3,
    ''' TxtMoneda1 and back to TextBox1. Each handler marks the key handled so the control does not
    ''' also act on it.
    ''' </summary>
    Private Sub TextBox1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox1.KeyDown
        Select Case e.KeyCode
            Case Keys.Up : TxtMoneda1.Focus()
                e.Handled = True
            Case Keys.Down : TextBox2.Focus()
                e.Handled = True
        End Select
    End Sub
    Private Sub TextBox2_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox2.KeyDown
        Select Case e.KeyCode
            Case Keys.Up : TextBox1.Focus()
                e.Handled = True
            Case Keys.Down : Fecha1.Focus()
                e.Handled = True
        End Select
    End Sub

    Private Sub TextBox3_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox3.KeyDown
        Select Case e.KeyCode
            Case Keys.Up : Fecha2.Focus()
                e.Handled = True
            Case Keys.Down : TxtMoneda1.Focus()
                e.Handled = True
        End Select
    End Sub

    Private Sub TxtMoneda1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TxtMoneda1.KeyDown
        Select Case e.KeyCode
            Case Keys.Up : TextBox3.Focus()
                e.Handled = True
            Case Keys.Down : TextBox1.Focus()
                e.Handled = True
        End Select
    End Sub

    Private Sub Fecha1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Fecha1.KeyDown
        Select Case e.KeyCode
            Case Keys.Up : TextBox2.Focus()
                e.Handled = True
            Case Keys.Down : Fecha2.Focus()
                e.Handled = True
        End Select
    End Sub
    Private Sub Fecha2_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Fecha2.KeyDown
        Select Case e.KeyCode
            Case Keys.Up : Fecha1.Focus()
                e.Handled = True
            Case Keys.Down : TextBox3.Focus()
                e.Handled = True
        End Select
    End Sub

    Private Sub TextBox1_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox1.Validated
        ' descripcion_rango fills Label6 with the branch description and returns a message text,
        ' which Mensaje shows.
        Mensaje(funcion.descripcion_rango(TextBox1, Label6, "NUMSUCURSAL", "SUCURSAL", "DESSUCURSAL", EmpCodigo))
    End Sub

    Private Sub TextBox2_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox2.Validated
        Mensaje(funcion.descripcion_rango(TextBox2, Label3, "NUMSUCURSAL", "SUCURSAL", "DESSUCURSAL", EmpCodigo))
    End Sub

    Private Sub TextBox3_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox3.Validated
        Mensaje(funcion.validacion_codigo_tabla_dependiente(cmdMostrar, TextBox3, Label8, "CODMONEDA", "MONEDA", "DESMONEDA", "NUMMONEDA", EmpCodigo))
        ' An emptied currency box is refilled with the company's preferred currency instead of
        ' being left blank.
        If TextBox3.Text.Trim = "" Then
            MonedaPredeterminada()
            Exit Sub
        Else
            ' Resolves the typed currency number to its internal code and keeps it in Tag, which
            ' the rate lookup and the report use. A code of 0 means no match was found, so
            ' decimals and rate are left untouched.
            TextBox3.Tag = funcion.Descripcion_Tabla("CODMONEDA", "MONEDA", "NUMMONEDA", RTrim(TextBox3.Text), EmpCodigo)
            If Val(TextBox3.Tag) = 0 Then Exit Sub
            DecimalMoneda()
            MonedaCotizacion()
        End If
    End Sub
    Private Sub Fecha1_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Fecha1.Validated
        Mensaje(Fecha1.Mensaje)
    End Sub
    Private Sub Fecha2_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Fecha2.Validated
        Mensaje(Fecha2.Mensaje)
        ' An empty end date is replaced by today, which keeps a date available for the exchange
        ' rate lookup.
        If Fecha2.FechaCadena = "" Then : Fecha2.Text = Now.ToShortDateString
        End If
    End Sub

    Function Validaciones() As Boolean
        ' Each range is checked only when both ends are filled; a single open end is accepted.
        ' Branch numbers are compared as text, in line with the text comparison built in
        ' ArmarCondicion.
        If TextBox1.Text.Length <> 0 And TextBox2.Text.Length <> 0 Then
            If TextBox2.Text < TextBox1.Text Then
                Mensaje("El Hasta no puede ser menor al desde. Favor Verifique....")
                TextBox2.Focus()
                Return False
                Exit Function
            End If
        End If
        If Fecha1.FechaCadena <> "" And Fecha2.FechaCadena <> "" Then
            If Fecha2.FechaDate < Fecha1.FechaDate Then
                Mensaje("La fecha debe ser mayor")
                Fecha2.Focus()
                Return False
                Exit Function
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Every fragment starts with "AND", so the receiver must append it after an existing WHERE
    ''' condition. Single quotes in branch numbers are doubled to keep them inside the SQL literals.
    ''' For example, a from-branch of 0001 with an empty to-branch yields "AND SU.NUMSUCURSAL &gt;=
    ''' '0001'".
    ''' </summary>
    Private Sub ArmarCondicion()
        condicion = ""
        Dim desde As String = TextBox1.Text.Replace("'", "''")
        Dim hasta As String = TextBox2.Text.Replace("'", "''")
        If TextBox1.Text.Length <> 0 And TextBox2.Text.Length <> 0 Then
            condicion = condicion & "AND SU.NUMSUCURSAL >= '" & desde & "' AND SU.NUMSUCURSAL <= '" & hasta & "' "
        End If
        If TextBox1.Text.Length <> 0 And TextBox2.Text.Length = 0 Then
            condicion = condicion & "AND SU.NUMSUCURSAL >= '" & desde & "'"
        End If
        If TextBox1.Text.Length = 0 And TextBox2.Text.Length <> 0 Then
            condicion = condicion & "AND SU.NUMSUCURSAL <= '" & hasta & "' "
        End If
        If Fecha1.FechaCadena <> "" And Fecha2.FechaCadena <> "" Then
            ' The from-date starts at 00:00:00 and the to-date ends at 23:59:59, so payments made
            ' at any time on the last day are included.
            condicion = condicion & "AND E.FECHAEGRESO  >= CAST('" & Fecha1.FechaCadena & " 00:00:00 ' AS DATETIME) AND CAST(E.FECHAEGRESO AS DATETIME) <= CAST('" & Fecha2.FechaCadena & " 23:59:59 ' AS DATETIME) "
        End If
        If Fecha1.FechaCadena <> "" And Fecha2.FechaCadena = "" Then
            condicion = condicion & "AND E.FECHAEGRESO >= CAST('" & Fecha1.FechaCadena & " 00:00:00 ' AS DATETIME) "
        End If
        If Fecha1.FechaCadena = "" And Fecha2.FechaCadena <> "" Then
            condicion = condicion & "AND E.FECHAEGRESO <= CAST('" & Fecha2.FechaCadena & " 23:59:59 ' AS DATETIME) "
        End If
    End Sub
    Private Sub ArmarOrden()
        orden = ""
        If RadioButton1.Checked = True Then : tipo = 0
        Else : tipo = 1
        End If
    End Sub
    ''' <summary>
    ''' titulo is 1 when the title should repeat on every page. The report receives descriptions
    ''' rather than codes for branches and currency, the currency code from TextBox3.Tag, and the
    ''' rate as typed. Ver and reporte are replaced on each call, so every click opens a new viewer
    ''' window.
    ''' </summary>
    Private Sub infRangoControlCargaEgreso()
        Dim titulo As Byte
        If FlatCheckBox1.Checked = True Then : titulo = 1
        Else : titulo = 0
        End If
        Ver = New VerInformes
        reporte = New Reportes.infRangoEgresosVarios
        reporte.SetDataSource(informe.infRangoEgresosVarios(Label6.Text, Label3.Text, Fecha1.FechaCadena, Fecha2.FechaCadena, Val(TextBox3.Tag), Label8.Text, TxtMoneda1.Text, canDecimales, titulo, condicion, tipo))
        Ver.MyCrystalReportViewer1.DisplayGroupTree = False
        Ver.MyCrystalReportViewer1.ReportSource = reporte
        Ver.WindowState = FormWindowState.Maximized
        Ver.Show()
    End Sub
    ''' <summary>
    ''' Looks up the company's preferred currency by the PRIORIDAD column. Existing bindings are
    ''' cleared first because binding a property that is already bound throws. These bindings stay
    ''' attached to the returned data set, and the exchange rate is then loaded for that currency.
    ''' </summary>
    Private Sub MonedaPredeterminada()
        Try
            Dim ds_Predeterminado As New DataSet
            ds_Predeterminado = funcion.Predeterminado("CODMONEDA", "NUMMONEDA", "DESMONEDA", "MONEDA", EmpCodigo, "PRIORIDAD")
            TextBox3.DataBindings.Clear()
            Label8.DataBindings.Clear()
            Label8.DataBindings.Add(New Binding("Text", ds_Predeterminado, "Table.DESMONEDA"))
            TextBox3.DataBindings.Add(New Binding("Text", ds_Predeterminado, "Table.NUMMONEDA"))
            TextBox3.DataBindings.Add(New Binding("Tag", ds_Predeterminado, "Table.CODMONEDA"))
            'Cargamos la cotizacion
            MonedaCotizacion()
        Catch ex As Exception
            MsgBox("Error" & vbNewLine & ex.Message)
        Finally
            ' Runs even after an error, so an empty currency box always produces a prompt to enter
            ' one.
            If TextBox3.Text = "" Then Mensaje("No existe una moneda predeterminada, por favor ingrese una")
        End Try
    End Sub

    ''' <summary>
    ''' DecimalMoneda runs first so the rate box's decimal setting is in place before the rate is
    ''' written into it.
    ''' </summary>
    Private Sub MonedaCotizacion()
        Try
            DecimalMoneda()
            Dim ds_cotizacion As New DataSet
            ds_cotizacion = funcion.Moneda_Cotizacion(EmpCodigo, TextBox3.Tag, Fecha2.FechaCadena)
            TxtMoneda1.DataBindings.Clear()
            ' The binding copies Cotizacion1Venta from the first row into Text. Clearing it at
            ' once keeps that value but detaches the box, so the user can edit the rate freely.
            TxtMoneda1.DataBindings.Add(New Binding("Text", ds_cotizacion, "Table.Cotizacion1Venta"))
            TxtMoneda1.DataBindings.Clear()
            TxtMoneda1.TextoSQL(TxtMoneda1.Text)
        Catch ex As Exception
            MsgBox("Error" & vbNewLine & ex.Message)
        Finally
            ' Prompts whenever the rate reads as zero, including when no rate row exists for the
            ' end date.
            If TxtMoneda1.Text = 0 Then Mensaje("No existe una cotización cargada para la fecha " & Fecha2.FechaCadena & " , por favor ingrese una")
        End Try
    End Sub
    ''' <summary>
    ''' Sets two separate settings. The rate box's decimals depend on a company-wide flag, while the
    ''' report's canDecimales depends on the DECIMALES column of the selected currency. For example,
    ''' a currency whose DECIMALES is "0" sends 0 to the report even when the company flag is on.
    ''' </summary>
    Private Sub DecimalMoneda()
        If funcion.DecimalPrincipal(EmpCodigo) = False Then
            TxtMoneda1.TxtMonedaDecimales = 0
        Else
            TxtMoneda1.TxtMonedaDecimales = CANDECIMALESIMPORTE
        End If
        If funcion.Descripcion_Tabla("DECIMALES", "MONEDA", "CODMONEDA", TextBox3.Tag, EmpCodigo) = "0" Then
            canDecimales = 0
        Else
            canDecimales = CANDECIMALESIMPORTE
        End If
    End Sub
End Class
End Namespace
