' A window that collects a branch-number range, a date range and a currency with its exchange
' rate, then opens a report built from them. On load, Texto sets the captions, Limpiar sets the
' default values and the default currency, and Configuraciones applies the saved window state and
' gradient colours. The same settings file is written back by _Closing. The lookup and validation
' handlers fill the codes, descriptions and exchange rate. cmdMostrar runs Validaciones,
' ArmarCondicion, ArmarOrden and infRangoIngresosVarios in that order, because the report reads
' the condicion and tipo fields that the two middle steps fill in.
Namespace IntegracionContable
Public Class RangoIngresosVarios
    ''' <summary>
    ''' tipo carries the sort choice to the report: 0 when RadioButton1 is checked, 1 otherwise.
    ''' </summary>
    Dim tipo As Integer
    ''' <summary>
    ''' condicion holds the SQL filter fragments built by ArmarCondicion; an empty string means no
    ''' filter.
    ''' </summary>
    Dim condicion, orden As String
    ''' <summary>
    ''' canDecimales is the decimal count passed to the report, taken from the selected currency's
    ''' DECIMALES column in DecimalMoneda.
    ''' </summary>
    Dim canDecimales As Long
    ''' <summary>
    ''' Color1 and Color2 hold the colour names last captured by ColorChanged; _Closing writes them
    ''' back to the settings file.
    ''' </summary>
    Dim Color1, Color2 As String

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Both colour pickers share this handler. Refresh repaints the gradient, and the Color.Name
    ''' values are kept so _Closing can save them and Configuraciones can later rebuild them through
    ''' Color.FromName.
    ''' </summary>
    Private Sub ColorChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TopLeftColor.ColorChanged, BottomRightColor.ColorChanged
        Me.Refresh()

        Color1 = TopLeftColor.Color.Name.ToString
        Color2 = BottomRightColor.Color.Name.ToString
    End Sub
    ''' <summary>
    ''' Paints a diagonal gradient from TopLeftColor at the top-left corner to BottomRightColor at
    ''' the bottom-right corner. Any failure while building or filling the brush is swallowed, which
    ''' leaves the background unpainted, and the brush is disposed in every case.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal e As PaintEventArgs)
        Dim b As Brush = Nothing
        Try
            b = New System.Drawing.Drawing2D.LinearGradientBrush(Me.ClientRectangle, Me.TopLeftColor.Color, Me.BottomRightColor.Color, System.Drawing.Drawing2D.LinearGradientMode.ForwardDiagonal)
            e.Graphics.FillRectangle(b, Me.ClientRectangle)
        Catch
        Finally
            If b IsNot Nothing Then b.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' The gradient is sized to ClientRectangle, so each resize forces a full repaint to stretch it
    ''' to the new size.
    ''' </summary>
    Private Sub _Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        Me.Refresh()
    End Sub
    ''' <summary>
    ''' This reads ElriVo.xml next to the assembly. Under configuration/Usuario, "add" entries
    ''' keyed by the form name hold the window state ("1" = maximized), and keys name &amp;
    ''' "Color1"/"Color2" hold the colours. A missing file or missing element makes this throw.
    ''' Absent keys leave the designer defaults.
    ''' </summary>
    Private Sub Configuraciones()
        Dim miAssembly = System.Reflection.Assembly.GetExecutingAssembly()
        Dim mirutaDelEnsamblado As String = miAssembly.Location
        Dim directorio As String = mirutaDelEnsamblado
        directorio = System.IO.Path.GetDirectoryName(mirutaDelEnsamblado)
        Dim oFile As New System.IO.FileInfo(directorio & "\ElriVo.xml")
        Dim oXmld As New Xml.XmlDocument
        oXmld.Load(oFile.FullName)

        Dim iNodo As Xml.XmlNode
        ' Each "add" node is checked against all three keys. If a key appears more than once, the
        ' last matching entry wins.
        For Each iNodo In oXmld("configuration")("Usuario")
            If iNodo.Name = "add" Then
                If iNodo.Attributes.GetNamedItem("key").Value = Me.Name.ToString Then
                    If iNodo.Attributes.GetNamedItem("value").Value = "1" Then
                        Me.WindowState = FormWindowState.Maximized
                    Else
                        Me.WindowState = FormWindowState.Normal
                    End If
                End If
                If iNodo.Attributes.GetNamedItem("key").Value = Me.Name.ToString & "Color1" Then
                    Me.TopLeftColor.Color = Drawing.Color.FromName(iNodo.Attributes.GetNamedItem("value").Value.ToString)
                End If
                If iNodo.Attributes.GetNamedItem("key").Value = Me.Name.ToString & "Color2" Then
                    Me.BottomRightColor.Color = Drawing.Color.FromName(iNodo.Attributes.GetNamedItem("value").Value.ToString)
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Reopens the settings file and overwrites only the "add" entries whose keys already exist for
    ''' this form. No new entries are created, so a form with no entries saves nothing. The window
    ''' state is stored as "1" for maximized and "0" for any other state.
    ''' </summary>
    Private Sub _Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        'Leer valor del appSettings
        Dim miAssembly = System.Reflection.Assembly.GetExecutingAssembly()
        Dim mirutaDelEnsamblado As String = miAssembly.Location
        Dim directorio As String = mirutaDelEnsamblado
        directorio = System.IO.Path.GetDirectoryName(mirutaDelEnsamblado)
        Dim oFile As New System.IO.FileInfo(directorio & "\ElriVo.xml")
        Dim oXmld As New Xml.XmlDocument
        oXmld.Load(oFile.FullName)

        Dim iNodo As Xml.XmlNode
        For Each iNodo In oXmld("configuration")("Usuario")
            If iNodo.Name = "add" Then
                If iNodo.Attributes.GetNamedItem("key").Value = Me.Name.ToString Then
                    If Me.WindowState = FormWindowState.Maximized Then
                        iNodo.Attributes.GetNamedItem("value").Value = "1"
                    Else
                        iNodo.Attributes.GetNamedItem("value").Value = "0"
                    End If
                End If
                If iNodo.Attributes.GetNamedItem("key").Value = Me.Name.ToString & "Color1" Then
                    iNodo.Attributes.GetNamedItem("value").Value = Color1
                End If
                If iNodo.Attributes.GetNamedItem("key").Value = Me.Name.ToString & "Color2" Then
                    iNodo.Attributes.GetNamedItem("value").Value = Color2
                End If
            End If
        Next
        'Salvar el valor en el appSettings
        oXmld.Save(oFile.FullName)
    End Sub
    ''' <summary>
    ''' Wired to the form's KeyPress in Texto rather than through Handles. Escape closes the form,
    ''' and every other key is ignored.
    ''' </summary>
    Private Sub Salir(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)
        Dim Kac As Short
        Kac = Asc(e.KeyChar)
        If Kac = System.Windows.Forms.Keys.Escape Then
            Me.Close()
        End If
    End Sub
    ''' <summary>
    ''' Resets every input and then reapplies the defaults: today's date in both date fields, the
    ''' first sort option, the title-on-every-page option, and the default currency with its rate.
    ''' </summary>
    Private Sub Limpiar()
        TextBox1.Text = ""
        TextBox2.Text = ""
        TextBox3.Text = ""
        Label6.Text = ""
        Label3.Text = ""
        Label8.Text = ""
        TxtMoneda1.ResetText()
        Fecha1.ResetText()
        Fecha2.ResetText()
        FlatCheckBox1.Checked = True
        RadioButton1.Checked = True

        Fecha1.Text = Now.ToShortDateString
        Fecha2.Text = Now.ToShortDateString

        ' Clears the shared lookup key. The KeyPress handlers read this key after Buscar_Tabla to
        ' decide whether a row was picked.
        Campo_clave_tablas = 0
        Call MonedaPredeterminada()

        TextBox1.Focus()
    End Sub
    Private Sub Texto()
        Label1.Text = "Desde Sucursal*"
        Label2.Text = "Hasta Sucursal*"
        Label4.Text = "Desde Fecha"
        Label5.Text = "Hasta Fecha"
        Label7.Text = "Moneda*"
        Label9.Text = "Cotización"

        FlatCheckBox1.Text = "Título en Todas las Páginas"
        RadioButton1.Text = "Orden Alfabético"
        RadioButton2.Text = "Orden Numérico"
        cmdMostrar.Text = "&Mostrar"
        cmdLimpiar.Text = "Li&mpiar"

        Tool1.SetToolTip(cmdMostrar, "Muestra el Informe en Formato de Impresión")
        Tool1.SetToolTip(cmdLimpiar, "Limpia la pantalla")
        ' Texto runs on every Load, and each run adds one more Salir handler.
        AddHandler KeyPress, AddressOf Salir
    End Sub

#Region "              "

    Private Sub _Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Call Texto()
        Call Limpiar()
        Call AsignarEventos(Me)
        ' Runs after Limpiar, so the stored window state and colours override the designer values.
        Configuraciones()
    End Sub

    Private Sub cmdMostrar_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdMostrar.Click
        If Validaciones() Then
            'Armando la condicion
            Call ArmarCondicion()
            Call ArmarOrden()

            Call infRangoIngresosVarios()
        End If
    End Sub

    Private Sub cmdLimpiar_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdLimpiar.Click
        Call Limpiar()
    End Sub

    ''' <summary>
    ''' Enter moves focus to TextBox2. Character code 42 opens the branch search. When the search
    ''' leaves a non-zero key, the code goes to Tag, the number to Text and the description to
    ''' Label6. Setting Kac to 0 marks the key as handled, so the character never reaches the box.
    ''' </summary>
    Private Sub TextBox1_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox1.KeyPress
        Dim Kac As Long
        Kac = Asc(e.KeyChar)
        If Kac = Keys.Enter Then
            TextBox2.Focus()
        End If
        If Kac = 42 Then
            Buscar_Tabla("SUCURSAL", "DESSUCURSAL", "CODSUCURSAL", "NUMSUCURSAL", "Buscar Sucursal", "", "", "", "", "", "", "", "", "", "", "", "")
            If Campo_clave_tablas <> 0 Then
                TextBox1.Tag = Campo_clave_tablas
                TextBox1.Text = Campo_numero_tablas
                Label6.Text = Campo_descripcion_tablas
            End If
            Kac = 0
        End If
        If Kac = 0 Then
            e.Handled = True
        End If
    End Sub
    ''' <summary>
    ''' Same as TextBox1_KeyPress for the upper branch bound. Enter moves focus to Fecha1, and the
    ''' description goes to Label3.
    ''' </summary>
    Private Sub TextBox2_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox2.KeyPress
        Dim Kac As Long
        Kac = Asc(e.KeyChar)
        If Kac = Keys.Enter Then
            Fecha1.Focus()
        End If
        If Kac = 42 Then
            Buscar_Tabla("SUCURSAL", "DESSUCURSAL", "CODSUCURSAL", "NUMSUCURSAL", "Buscar Sucursal", "", "", "", "", "", "", "", "", "", "", "", "")
            If Campo_clave_tablas <> 0 Then
                TextBox2.Tag = Campo_clave_tablas
                TextBox2.Text = Campo_numero_tablas
                Label3.Text = Campo_descripcion_tablas
            End If
            Kac = 0
        End If
        If Kac = 0 Then
            e.Handled = True
        End If
    End Sub
    ''' <summary>
    ''' Rejects any character not found in StringCadena, so Enter moves focus and code 42 opens the
    ''' currency search only if StringCadena contains them. A picked currency fills TextBox3's Tag
    ''' and Text and the Label8 description.
    ''' </summary>
    Private Sub TextBox3_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox3.KeyPress
        Dim Kac As Short
        Kac = Asc(e.KeyChar)
        If InStr(StringCadena, Chr(Kac)) = 0 Then
            Kac = 0
        Else
            If Kac = Keys.Enter Then
                TxtMoneda1.Focus()
            End If
            If Kac = 42 Then
                Buscar_Tabla("MONEDA", "DESMONEDA", "CODMONEDA", "NUMMONEDA", "Buscar Moneda", "", "", "", "", "", "", "", "", "", "", "", "")
                If Campo_clave_tablas <> 0 Then
                    TextBox3.Tag = Campo_clave_tablas
                    TextBox3.Text = Campo_numero_tablas
                    Label8.Text = Campo_descripcion_tablas
                End If
                Kac = 0
            End If
        End If
        If Kac = 0 Then
            e.Handled = True
        End If
    End Sub
    ''' <summary>
    ''' Filters the exchange-rate box to the characters in StringCadena. Enter jumps straight to
    ''' cmdMostrar.
    ''' </summary>
    Private Sub TxtMoneda1_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TxtMoneda1.KeyPress
        Dim Kac As Short
        Kac = Asc(e.KeyChar)
        If InStr(StringCadena, Chr(Kac)) = 0 Then
            Kac = 0
        Else
            If Kac = Keys.Enter Then
                cmdMostrar.Focus()
            End If
        End If
        If Kac = 0 Then
            e.Handled = True
        End If
    End Sub
    ''' <summary>
    ''' Enter moves focus to Fecha2, and code 42 shows the control's own message. e.Handled is never
    ''' set here, so the character still reaches the date control.
    ''' </summary>
    Private Sub Fecha1_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Fecha1.KeyPress
        Dim Kac As Short
        Kac = Asc(e.KeyChar)
        If Kac = Keys.Enter Then
            Fecha2.Focus()
        End If
        If Kac = 42 Then
            Mensaje(Fecha1.Mensaje)
        End If

    End Sub
    ''' <summary>
    ''' Enter moves focus to TextBox3, which continues the entry order from the dates to the
    ''' currency.
    ''' </summary>
    Private Sub Fecha2_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Fecha2.KeyPress
        Dim Kac As Short
        Kac = Asc(e.KeyChar)
        If Kac = Keys.Enter Then
            TextBox3.Focus()

        End If
        If Kac = 42 Then
            Mensaje(Fecha2.Mensaje)
        End If

    End Sub

    ''' <summary>
    ''' The arrow keys cycle through the fields in a loop. Down goes TextBox1, TextBox2, Fecha1,
    ''' Fecha2, TextBox3, TxtMoneda1 and back to TextBox1; Up goes the reverse way. Each KeyDown
    ''' handler below holds the two neighbours of its own field in this loop.
    ''' </summary>
    Private Sub TextBox1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox1.KeyDown
        '**** Flecha Arriba
        Select Case e.KeyCode

            Case Keys.Up
                TxtMoneda1.Focus()
                e.Handled = True
                '**** Flecha Abajo
            Case Keys.Down
                TextBox2.Focus()
                e.Handled = True

        End Select
    End Sub
    Private Sub TextBox2_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox2.KeyDown
        '**** Flecha Arriba
        Select Case e.KeyCode

            Case Keys.Up
                TextBox1.Focus()
                e.Handled = True
                '**** Flecha Abajo
            Case Keys.Down
                Fecha1.Focus()
                e.Handled = True

        End Select
    End Sub
    Private Sub TextBox3_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox3.KeyDown
        '**** Flecha Arriba
        Select Case e.KeyCode

            Case Keys.Up
                Fecha2.Focus()
                e.Handled = True
                '**** Flecha Abajo
            Case Keys.Down
                TxtMoneda1.Focus()
                e.Handled = True

        End Select
    End Sub

    Private Sub TxtMoneda1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TxtMoneda1.KeyDown
        '**** Flecha Arriba
        Select Case e.KeyCode

            Case Keys.Up
                TextBox3.Focus()
                e.Handled = True
                '**** Flecha Abajo
            Case Keys.Down
                TextBox1.Focus()
                e.Handled = True

        End Select
    End Sub
    Private Sub Fecha1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Fecha1.KeyDown
        '**** Flecha Arriba
        Select Case e.KeyCode

            Case Keys.Up
                TextBox2.Focus()
                e.Handled = True
                '**** Flecha Abajo
            Case Keys.Down
                Fecha2.Focus()
                e.Handled = True

        End Select
    End Sub
    Private Sub Fecha2_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Fecha2.KeyDown
        '**** Flecha Arriba
        Select Case e.KeyCode

            Case Keys.Up
                Fecha1.Focus()
                e.Handled = True
                '**** Flecha Abajo
            Case Keys.Down
                TextBox3.Focus()
                e.Handled = True

        End Select
    End Sub

    ''' <summary>
    ''' Shows any message from funcion.descripcion_rango, which is given the box, its description
    ''' label and the branch table columns.
    ''' </summary>
    Private Sub TextBox1_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox1.Validated
        Mensaje(funcion.descripcion_rango(TextBox1, Label6, "NUMSUCURSAL", "SUCURSAL", "DESSUCURSAL", EmpCodigo))
    End Sub
    Private Sub TextBox2_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox2.Validated
        Mensaje(funcion.descripcion_rango(TextBox2, Label3, "NUMSUCURSAL", "SUCURSAL", "DESSUCURSAL", EmpCodigo))
    End Sub
    ''' <summary>
    ''' Empty input falls back to the default currency. Otherwise the currency number is resolved to
    ''' its code in Tag. When that code is 0 the handler exits, so the decimals and rate from the
    ''' previous currency stay in place.
    ''' </summary>
    Private Sub TextBox3_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox3.Validated
        Mensaje(funcion.validacion_codigo_tabla_dependiente(cmdMostrar, TextBox3, Label8, "CODMONEDA", "MONEDA", "DESMONEDA", "NUMMONEDA", EmpCodigo))
        If TextBox3.Text.Trim = "" Then
            Call MonedaPredeterminada()
        Else
            TextBox3.Tag = funcion.Descripcion_Tabla("CODMONEDA", "MONEDA", "NUMMONEDA", RTrim(TextBox3.Text), EmpCodigo)
            If Val(TextBox3.Tag) = 0 Then
                Exit Sub
            End If
            Call DecimalMoneda()
            ' MonedaCotizacion calls DecimalMoneda again, so the decimal settings are fetched
            ' twice on this path.
            Call MonedaCotizacion()
        End If
    End Sub


    Private Sub Fecha1_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Fecha1.Validated
        Mensaje(Fecha1.Mensaje) 'Disparo el msj de la fecha
    End Sub
    ''' <summary>
    ''' An empty upper date is reset to today. MonedaCotizacion looks up the rate for this date, so
    ''' the field never stays blank for that lookup.
    ''' </summary>
    Private Sub Fecha2_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Fecha2.Validated
        Mensaje(Fecha2.Mensaje) 'Disparo el msj de la fecha

        If Fecha2.FechaCadena = "" Then
            Fecha2.Text = Now.ToShortDateString
        End If

    End Sub
#End Region
    ''' <summary>
    ''' The branch bounds are compared as text, just as the SQL compares NUMSUCURSAL as quoted
    ''' strings. For example, with "2" and "10" the upper bound counts as lower and the check fails.
    ''' Each check runs only when both of its bounds are filled, and a failure moves focus to the
    ''' upper field.
    ''' </summary>
    Public Function Validaciones() As Boolean
        If TextBox1.Text.Length <> 0 And TextBox2.Text.Length <> 0 Then
            If TextBox2.Text < TextBox1.Text Then
                Mensaje("El Hasta no puede ser menor al desde. Favor Verifique....")
                TextBox2.Focus()
                Validaciones = False
                Exit Function
            End If
        End If
        If Fecha1.FechaCadena <> "" And Fecha2.FechaCadena <> "" Then
            If Fecha2.FechaDate < Fecha1.FechaDate Then
                Mensaje("La fecha debe ser mayor")
                Fecha2.Focus()
                Return False
            End If
        End If
        Validaciones = True
    End Function
    ''' <summary>
    ''' Every fragment starts with AND, and single quotes in the branch boxes are doubled. For
    ''' example, TextBox1 = "001" with TextBox2 empty gives "AND SU.NUMSUCURSAL &gt;= '001'". Date
    ''' bounds are inclusive, running from 00:00:00 on the first day to 23:59:59 on the last.
    ''' </summary>
    Private Sub ArmarCondicion()

        condicion = ""

        If TextBox1.Text.Length <> 0 And TextBox2.Text.Length <> 0 Then
            condicion = condicion & "AND SU.NUMSUCURSAL >= '" & TextBox1.Text.Replace("'", "''") & "' AND SU.NUMSUCURSAL <= '" & TextBox2.Text.Replace("'", "''") & "' "
        End If
        If TextBox1.Text.Length <> 0 And TextBox2.Text.Length = 0 Then
            condicion = condicion & "AND SU.NUMSUCURSAL >= '" & TextBox1.Text.Replace("'", "''") & "'"
        End If
        If TextBox1.Text.Length = 0 And TextBox2.Text.Length <> 0 Then
            condicion = condicion & "AND SU.NUMSUCURSAL <= '" & TextBox2.Text.Replace("'", "''") & "' "
        End If

        If Fecha1.FechaCadena <> "" And Fecha2.FechaCadena <> "" Then
            condicion = condicion & "AND I.FECHAINGRESO  >= CAST('" & Fecha1.FechaCadena & " 00:00:00 ' AS DATETIME) AND CAST(I.FECHAINGRESO AS DATETIME) <= CAST('" & Fecha2.FechaCadena & " 23:59:59 ' AS DATETIME) "
        End If
        If Fecha1.FechaCadena <> "" And Fecha2.FechaCadena = "" Then
            condicion = condicion & "AND I.FECHAINGRESO >= CAST('" & Fecha1.FechaCadena & " 00:00:00 ' AS DATETIME) "
        End If
        If Fecha1.FechaCadena = "" And Fecha2.FechaCadena <> "" Then
            condicion = condicion & "AND I.FECHAINGRESO <= CAST('" & Fecha2.FechaCadena & " 23:59:59 ' AS DATETIME) "
        End If

    End Sub
    ''' <summary>
    ''' Only tipo reaches the report. orden is cleared here and is not passed to the report.
    ''' </summary>
    Private Sub ArmarOrden()

        orden = ""
        If RadioButton1.Checked = True Then
            tipo = 0
        Else
            tipo = 1
        End If


    End Sub
    ''' <summary>
    ''' Opens a new maximized viewer on each call. The report receives the branch and currency
    ''' descriptions from the labels, the currency code from TextBox3.Tag through Val, the rate
    ''' text, canDecimales, condicion and tipo. segunda_pagina is 1 when the title-on-all-pages box
    ''' is checked.
    ''' </summary>
    Private Sub infRangoIngresosVarios()

        Dim segunda_pagina As Byte


        If FlatCheckBox1.Checked = True Then
            segunda_pagina = 1
        Else
            segunda_pagina = 0
        End If

        Ver = New VerInformes
        reporte = New Reportes.infRangoIngresosVarios
        reporte.SetDataSource(informe.infRangoIngresosVarios(Label6.Text, Label3.Text, Fecha1.FechaCadena, Fecha2.FechaCadena, Val(TextBox3.Tag), Label8.Text, TxtMoneda1.Text, canDecimales, segunda_pagina, condicion, tipo))
        Ver.MyCrystalReportViewer1.DisplayGroupTree = False
        Ver.MyCrystalReportViewer1.ReportSource = reporte
        Ver.WindowState = FormWindowState.Maximized
        Ver.Show()

    End Sub

    ''' <summary>
    ''' The old bindings are cleared first because WinForms throws when a second binding is added to
    ''' the same property. Label8 text and TextBox3 Text and Tag are bound to the "Table" columns of
    ''' the default-currency result, and the rate is loaded afterwards.
    ''' </summary>
    Private Sub MonedaPredeterminada()
        Try
            Dim Predeterminado As New DataSet
            Predeterminado = funcion.Predeterminado("CODMONEDA", "NUMMONEDA", "DESMONEDA", "MONEDA", EmpCodigo, "PRIORIDAD")

            TextBox3.DataBindings.Clear()
            Label8.DataBindings.Clear()

            Label8.DataBindings.Add(New Windows.Forms.Binding("Text", Predeterminado, "Table.DESMONEDA"))
            TextBox3.DataBindings.Add(New Windows.Forms.Binding("Text", Predeterminado, "Table.NUMMONEDA"))
            TextBox3.DataBindings.Add(New Windows.Forms.Binding("Tag", Predeterminado, "Table.CODMONEDA"))
            Call MonedaCotizacion()
        Catch er As Exception
            MsgBox("Error" & vbCrLf & er.Message)
        Finally
            ' This sits in Finally, so after a failure in the lookup or binding the "no default
            ' currency" warning also shows when TextBox3 stayed empty.
            If TextBox3.Text = "" Then
                Mensaje("No existe una moneda predeterminada, por favor ingrese una")
            End If
        End Try
    End Sub
    ''' <summary>
    ''' The rate is read from Cotizacion1Venta for the code in TextBox3.Tag and the date in Fecha2.
    ''' The binding is added and then removed, and the resulting text is passed to
    ''' TxtMoneda1.TextoSQL. A rate of 0 triggers the missing-rate message.
    ''' </summary>
    Private Sub MonedaCotizacion()
        Try
            Call DecimalMoneda()
            Dim USDCotizacion As New DataSet
            USDCotizacion = funcion.Moneda_Cotizacion(EmpCodigo, TextBox3.Tag, Fecha2.FechaCadena)
            TxtMoneda1.DataBindings.Clear()
            TxtMoneda1.DataBindings.Add(New Windows.Forms.Binding("Text", USDCotizacion, "Table.Cotizacion1Venta"))
            TxtMoneda1.DataBindings.Clear()
            TxtMoneda1.TextoSQL(TxtMoneda1.Text)
        Catch er As Exception
            MsgBox("Error" & vbCrLf & er.Message)
        Finally
            If TxtMoneda1.Text = 0 Then
                Mensaje("No existe una cotización cargada para la fecha " & Fecha2.FechaCadena & " , por favor ingrese una")
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Two separate decimal settings are made here. The rate box's decimals come from the
    ''' company-level DecimalPrincipal flag. The report's canDecimales comes from the currency's own
    ''' DECIMALES value: "0" gives 0, and any other value gives CANDECIMALESIMPORTE.
    ''' </summary>
    Private Sub DecimalMoneda()
        If funcion.DecimalPrincipal(EmpCodigo) = False Then
            TxtMoneda1.TxtMonedaDecimales = 0
        Else
            TxtMoneda1.TxtMonedaDecimales = CANDECIMALESIMPORTE
        End If

        ' esto es para el informe
        If funcion.Descripcion_Tabla("DECIMALES", "MONEDA", "CODMONEDA", TextBox3.Tag, EmpCodigo) = "0" Then
            canDecimales = 0
        Else
            canDecimales = CANDECIMALESIMPORTE
        End If
    End Sub


End Class
End Namespace
