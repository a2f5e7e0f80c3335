' Builds a filter from ranges of branch (sucursal) and association numbers, a due-date range and a
' cost center, and on Procesar passes it with a currency, posting date and month label to
' SentAsientosAso.DevengadoPlanillaAso, which returns a record count. Load runs AsignarEventos,
' Texto, Limpiar and Configuraciones in that order, so defaults are filled first and then the
' saved window state and gradient colors are read from ElriVo.xml. Closing writes those settings
' back to the same file. ArmarCondicion fills the fields condicion, mesAño and codMonedaPrincipal,
' and GenerarAsientos reads them, so each click must run the two in that order. Enter and the
' arrow keys move focus in a fixed ring, and '*' opens lookups.
Imports SentAsientosAso.SentAsientosAso
Imports System.Xml

Namespace IntegracionContable
Public Class CobroPrestamoAso

#Region "Declaraciones"
    ''' <summary>
    ''' One instance for the life of the form; GenerarAsientos reuses it on every click.
    ''' </summary>
    Dim SentAsientosAso As New SentAsientosAso.SentAsientosAso
    ''' <summary>
    ''' SQL fragment made of clauses that each start with AND, rebuilt from empty on every Procesar;
    ''' it stays empty when no range is filled.
    ''' </summary>
    Dim condicion As String
    ''' <summary>
    ''' Month label such as "Marzo de" followed by the year box text, built in ArmarCondicion from
    ''' the month combo and TextBox6.
    ''' </summary>
    Dim mesAño As String
    ''' <summary>
    ''' Stays 0 until ArmarCondicion reads MONEDA1 from CONFIGURACION for the current company, which
    ''' happens again on each click.
    ''' </summary>
    Dim codMonedaPrincipal As Long = 0
    ''' <summary>
    ''' Color1 and Color2 are set only by ColorChanged, so they hold the names picked in this
    ''' session; _Closing writes them to the XML color keys.
    ''' </summary>
    Dim Color1 As String
    Dim Color2 As String
#End Region

#Region "Colores"

    ''' <summary>
    ''' Both pickers share this handler, so a change to either one repaints and re-reads both names.
    ''' </summary>
    Private Sub ColorChanged(ByVal sender As Object, _
        ByVal e As EventArgs) Handles TopLeftColor.ColorChanged, _
        BottomRightColor.ColorChanged
        ' Refresh forces OnPaintBackground to redraw the gradient with the new colors.
        Me.Refresh()
        ' The color name is stored because Configuraciones turns it back into a color with
        ' Color.FromName on the next load.
        Color1 = TopLeftColor.Color.Name.ToString
        Color2 = BottomRightColor.Color.Name.ToString
    End Sub

    ''' <summary>
    ''' Replaces the default background with a diagonal gradient from the top-left color to the
    ''' bottom-right color across the whole client area.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal e As _
        System.Windows.Forms.PaintEventArgs)
        Dim br As System.Drawing.Brush
        Try
            br = New Drawing2D.LinearGradientBrush(Me.ClientRectangle, _
                TopLeftColor.Color, BottomRightColor.Color, _
                Drawing2D.LinearGradientMode.ForwardDiagonal)

            ' The Catch below swallows any exception from brush creation or filling, so painting
            ' never raises to the caller.
            e.Graphics.FillRectangle(br, Me.ClientRectangle)

        Catch
        Finally

            ' The brush is disposed in Finally so its GDI resource is freed even when
            ' FillRectangle throws.
            If Not br Is Nothing Then
                br.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' The gradient is sized to ClientRectangle, so every resize must repaint or enlarged areas
    ''' would keep the old gradient.
    ''' </summary>
    Private Sub _Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        Me.Refresh()
    End Sub

#End Region

#Region "Configuraciones"
    ''' <summary>
    ''' Reads per-form settings; an add whose key equals the form Name sets the window state, and
    ''' keys Name plus "Color1" or "Color2" set the two color pickers.
    ''' </summary>
    Private Sub Configuraciones()

        Dim executable As Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly()
        Dim strPath As String = executable.Location
        Dim strFolder As String = strPath
        strFolder = IO.Path.GetDirectoryName(strPath)
        ' The settings file must sit in the folder of the executing assembly; XmlDocument.Load
        ' raises an exception if it is absent, and that exception leaves the Load handler.
        Dim fileXML As New IO.FileInfo(strFolder & "\ElriVo.xml")
        Dim xmlLeer As New XmlDocument
        xmlLeer.Load(fileXML.FullName)

        'Localiza la sección de configuraciones
        Dim settings As XmlNode
        ' Enumerates the child nodes of configuration/Usuario; nodes not named "add", such as
        ' comments, are skipped by the check below.
        For Each settings In xmlLeer.Item("configuration").Item("Usuario") 'Lector de XML

            'Itera todas las llaves de configuraciones hasta hallar el formulario
            If settings.Name = "add" Then
                ' Each add element must carry both key and value attributes, since GetNamedItem is
                ' dereferenced without a Nothing check.
                If settings.Attributes.GetNamedItem("key").Value = Name.ToString Then
                    ' Only the exact text "1" maximizes; any other value, including "0", gives a
                    ' normal window.
                    If settings.Attributes.GetNamedItem("value").Value = "1" Then 'Maximiza si lo encuentra
                        WindowState = FormWindowState.Maximized
                    Else
                        WindowState = FormWindowState.Normal
                    End If
                    'Halla los colores para cada formulario
                End If
                If settings.Attributes.GetNamedItem("key").Value = Name.ToString & "Color1" Then
                    TopLeftColor.Color = Color.FromName(settings.Attributes.GetNamedItem("value").Value.ToString)
                End If
                If settings.Attributes.GetNamedItem("key").Value = Name.ToString & "Color2" Then
                    BottomRightColor.Color = Color.FromName(settings.Attributes.GetNamedItem("value").Value.ToString)
                End If
            End If
        Next

    End Sub
#End Region
#Region "Cerrar"
    ''' <summary>
    ''' Opens the same file and loop as Configuraciones but writes values instead of reading them;
    ''' only keys already in the file are updated, and no new add element is ever created.
    ''' </summary>
    Private Sub _Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        'Guarda los cambios al cerrar el formulario en las llaves que existen en el XML

        Dim executable As Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly()
        Dim strPath As String = executable.Location
        Dim strFolder As String = strPath
        strFolder = IO.Path.GetDirectoryName(strPath)
        Dim fileXML As New IO.FileInfo(strFolder & "\ElriVo.xml")
        Dim xmlAcutalizar As New XmlDocument

        xmlAcutalizar.Load(fileXML.FullName)

        'Localiza la sección de configuraciones
        Dim settings As XmlNode
        For Each settings In xmlAcutalizar.Item("configuration").Item("Usuario") 'Lector de XML

            'Itera todas las llaves de configuraciones hasta hallar el formulario
            If settings.Name = "add" Then
                If settings.Attributes.GetNamedItem("key").Value = Name.ToString Then
                    'Valida si el formulario esta cerrado o maximizado
                    If Me.WindowState = FormWindowState.Maximized Then
                        ' "1" is stored only for Maximized; Normal and Minimized both store "0",
                        ' so a minimized form reopens normal.
                        settings.Attributes.GetNamedItem("value").Value = "1"
                    Else
                        settings.Attributes.GetNamedItem("value").Value = "0"
                    End If
                End If

                'Guarda los colores del formulario
                If settings.Attributes.GetNamedItem("key").Value = Name & "Color1" Then
                    ' Writes the name stored by ColorChanged, which stays unset if no color was
                    ' changed in this session.
                    settings.Attributes.GetNamedItem("value").Value = Color1
                End If
                If settings.Attributes.GetNamedItem("key").Value = Name & "Color2" Then
                    settings.Attributes.GetNamedItem("value").Value = Color2
                End If
            End If
        Next

        ' Saving rewrites the whole file, so all forms sharing ElriVo.xml keep their own keys.
        xmlAcutalizar.Save(fileXML.FullName) 'Guarda los cambios
    End Sub

#End Region

#Region "SALIR"
    ''' <summary>
    ''' Key 27 is Escape; Texto attaches this handler to the form's KeyPress with AddHandler because
    ''' it has no Handles clause.
    ''' </summary>
    Private Sub Salir(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)
        Dim keyascii As Short = Asc(e.KeyChar) 'extraer un valor del KeyChar
        If keyascii = 27 Then
            Me.Close()
        End If
    End Sub

#End Region

#Region "LIMPIAR"
    ''' <summary>
    ''' Resets the form to its defaults: both branch bounds to the current SucCodigo, the cost
    ''' center to the CODCENTRO that Maximo returns for PRIORIDAD = 1 in this company, the due dates
    ''' to the current month, and the year to the current year.
    ''' </summary>
    Private Sub Limpiar()
        TextBox1.Text = ""
        TextBox2.Text = ""
        TextBox3.Text = ""
        TextBox4.Text = ""
        TextBox5.Text = ""
        TextBox6.Text = ""
        Label2.Text = ""
        Label4.Text = ""
        Label6.Text = ""
        Label8.Text = ""
        Label10.Text = ""
        Label12.Text = ""
        Label14.Text = ""

        ' Pattern used throughout: Tag holds the internal code, Text the visible number and the
        ' matching label the description.
        TextBox1.Tag = SucCodigo
        TextBox1.Text = funcion.Descripcion_Tabla("NUMSUCURSAL", "SUCURSAL", "CODSUCURSAL", SucCodigo, EmpCodigo)
        Label2.Text = funcion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", SucCodigo, EmpCodigo)
        TextBox2.Tag = SucCodigo
        TextBox2.Text = funcion.Descripcion_Tabla("NUMSUCURSAL", "SUCURSAL", "CODSUCURSAL", SucCodigo, EmpCodigo)
        Label4.Text = funcion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", SucCodigo, EmpCodigo)
        ' Tag is kept as returned and later converted with Val, so a non-numeric result gives code
        ' 0.
        TextBox5.Tag = funcion.Maximo("CODCENTRO", "CENTROCOSTO WHERE PRIORIDAD = 1 AND CODEMPRESA = " & EmpCodigo & " ")
        TextBox5.Text = funcion.Descripcion_Tabla("NUMCENTRO", "CENTROCOSTO", "CODCENTRO", Val(TextBox5.Tag), EmpCodigo)
        Label14.Text = funcion.Descripcion_Tabla("DESCENTRO", "CENTROCOSTO", "CODCENTRO", Val(TextBox5.Tag), EmpCodigo)

        Fecha1.ResetText()
        Fecha2.ResetText()
        Fecha3.ResetText()
        ' Builds a day-first string for the first day of this month; for March it is "01/3/" plus
        ' the year.
        Fecha1.Text = CDate("01/" & Now.Month.ToString & "/" & Now.Year.ToString).ToShortDateString
        ' DaysInMonth gives the last day, 28 to 31; February of a leap year yields "29/2/" plus
        ' the year.
        Fecha2.Text = CDate(DateTime.DaysInMonth(Now.Year, Now.Month) & "/" & Now.Month.ToString & "/" & Now.Year.ToString).ToShortDateString

        TextBox6.Text = Now.Year
        ' The month list is rebuilt before the selection is cleared, so the index below applies to
        ' a fresh list of twelve items.
        cargarcombobox1()
        ' -1 leaves no month chosen until Fecha2_Validated selects the one matching the end date.
        FlatComboBox1.SelectedIndex = -1
        TextBox1.Focus()
    End Sub
#End Region

#Region "Texto"
    ''' <summary>
    ''' The asterisk marks fields in the captions, but Validaciones requires only a non-blank cost
    ''' center.
    ''' </summary>
    Private Sub Texto()
        Label1.Text = "Desde Sucursal*"
        Label3.Text = "Hasta Sucursal*"
        Label5.Text = "Desde Asociación*"
        Label7.Text = "Hasta Asociación*"
        Label9.Text = "Desde Fecha Planilla"
        Label11.Text = "Hasta Fecha Planilla"
        Label13.Text = "Centro de Costo*"
        Label15.Text = "Corresponde al mes de"
        Label16.Text = "de"
        Label17.Text = "Fecha de Asiento"
        cmdProcesar.Text = "&Procesar"
        cmdLimpiar.Text = "Li&mpiar"

        Tool1.SetToolTip(cmdProcesar, "Genera la propuesta de Asiento")
        Tool1.SetToolTip(cmdLimpiar, "Limpia la pantalla")

        ' Called once from Load; each call would attach another Salir handler.
        AddHandler KeyPress, AddressOf Salir
    End Sub
#End Region

#Region "CargaFunciones"
    ''' <summary>
    ''' Texto must come before Limpiar only for captions, while Configuraciones runs last so the
    ''' window state and colors apply after the controls are filled.
    ''' </summary>
    Private Sub CobroPrestamoAso_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        AsignarEventos(Me)
        Texto()
        Limpiar()
        Configuraciones()
    End Sub
#End Region

#Region "BOTONES"

    ''' <summary>
    ''' ArmarCondicion runs only after validation passes, and GenerarAsientos depends on the fields
    ''' it has just rebuilt.
    ''' </summary>
    Private Sub cmdProcesar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdProcesar.Click
        If Validaciones() Then
            ArmarCondicion()
            GenerarAsientos()
        End If

    End Sub

    Private Sub cmdLimpiar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdLimpiar.Click
        Limpiar()
        TextBox1.Focus()
    End Sub

#End Region

#Region "KEY_PRESS"

    ''' <summary>
    ''' Keys not found in StringCadena are discarded; Enter moves on; '*' opens the branch lookup
    ''' and, when Campo_clave_tablas is non-zero, copies key, number and description into this box
    ''' and Label2. The '*' itself is always discarded.
    ''' </summary>
    Private Sub TextBox1_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox1.KeyPress
        Dim keyascii As Short = Asc(e.KeyChar)
        If InStr(StringCadena, Chr(keyascii)) = 0 Then
            ' Setting keyascii to 0 is the signal checked at the end to mark the key handled so it
            ' never reaches the box.
            keyascii = 0
        Else
            If keyascii = 13 Then
                TextBox2.Focus()
            End If
            If keyascii = 42 Then
                Buscar_Tabla("SUCURSAL", "DESSUCURSAL", "CODSUCURSAL", "NUMSUCURSAL", "Buscar Sucursal", "", "", "", "", "", "", "", "", "", "", "", "")
                If Campo_clave_tablas <> 0 Then TextBox1.Tag = Campo_clave_tablas : TextBox1.Text = Campo_numero_tablas : Label2.Text = Campo_descripcion_tablas
                keyascii = 0
            End If
        End If
        If keyascii = 0 Then e.Handled = True
    End Sub

    ''' <summary>
    ''' Same rules as TextBox1 for the upper branch bound, filling Label4 and moving to TextBox3 on
    ''' Enter.
    ''' </summary>
    Private Sub TextBox2_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox2.KeyPress
        Dim keyascii As Short = Asc(e.KeyChar)
        If InStr(StringCadena, Chr(keyascii)) = 0 Then
            keyascii = 0
        Else
            If keyascii = 13 Then
                TextBox3.Focus()
            End If
            If keyascii = 42 Then
                Buscar_Tabla("SUCURSAL", "DESSUCURSAL", "CODSUCURSAL", "NUMSUCURSAL", "Buscar Sucursal", "", "", "", "", "", "", "", "", "", "", "", "")
                If Campo_clave_tablas <> 0 Then TextBox2.Tag = Campo_clave_tablas : TextBox2.Text = Campo_numero_tablas : Label4.Text = Campo_descripcion_tablas
                keyascii = 0
            End If
        End If
        If keyascii = 0 Then e.Handled = True
    End Sub

    ''' <summary>
    ''' Lower association bound; the lookup filters on ELIMINADO = 0 and the company, and adds RUC,
    ''' entry date and anniversary date columns, formatted with SQL Server style 103 (dd/mm/yyyy),
    ''' with ISNULL showing an empty text for a missing anniversary.
    ''' </summary>
    Private Sub TextBox3_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox3.KeyPress
        Dim keyascii As Short = Asc(e.KeyChar)
        If InStr(StringCadena, Chr(keyascii)) = 0 Then
            keyascii = 0
        Else
            If keyascii = 13 Then
                TextBox4.Focus()
            End If
            If keyascii = 42 Then
                Buscar_Tabla("ASOCIACION", "DESCRIPCION", "CODASOCIACION", "NUMASOCIACION", "Buscar Asociaciones", "ELIMINADO = 0 AND CODEMPRESA = ", "", "", "RUC", "RUC", "CONVERT(VARCHAR(10),FECHAINGRESO,103)", "Fecha de Ingreso", "ISNULL(CONVERT(VARCHAR(10),FECHAANIVERSARIO,103),'')", "Fecha de Aniversario", "", "", "")
                If Campo_clave_tablas <> 0 Then TextBox3.Tag = Campo_clave_tablas : TextBox3.Text = Campo_numero_tablas : Label6.Text = Campo_descripcion_tablas
                keyascii = 0
            End If
        End If
        If keyascii = 0 Then e.Handled = True
    End Sub

    ''' <summary>
    ''' Upper association bound with the same lookup, filling Label8 and moving to Fecha1 on Enter.
    ''' </summary>
    Private Sub TextBox4_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox4.KeyPress
        Dim keyascii As Short = Asc(e.KeyChar)
        If InStr(StringCadena, Chr(keyascii)) = 0 Then
            keyascii = 0
        Else
            If keyascii = 13 Then
                Fecha1.Focus()
            End If
            If keyascii = 42 Then
                Buscar_Tabla("ASOCIACION", "DESCRIPCION", "CODASOCIACION", "NUMASOCIACION", "Buscar Asociaciones", "ELIMINADO = 0 AND CODEMPRESA = ", "", "", "RUC", "RUC", "CONVERT(VARCHAR(10),FECHAINGRESO,103)", "Fecha de Ingreso", "ISNULL(CONVERT(VARCHAR(10),FECHAANIVERSARIO,103),'')", "Fecha de Aniversario", "", "", "")
                If Campo_clave_tablas <> 0 Then TextBox4.Tag = Campo_clave_tablas : TextBox4.Text = Campo_numero_tablas : Label8.Text = Campo_descripcion_tablas
                keyascii = 0
            End If
        End If
        If keyascii = 0 Then e.Handled = True
    End Sub

    ''' <summary>
    ''' Cost center lookup; Enter goes straight to the Procesar button because this is the last
    ''' field before it.
    ''' </summary>
    Private Sub TextBox5_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox5.KeyPress
        Dim keyascii As Short = Asc(e.KeyChar)
        If InStr(StringCadena, Chr(keyascii)) = 0 Then
            keyascii = 0
        Else
            If keyascii = 13 Then
                cmdProcesar.Focus()
            End If
            If keyascii = 42 Then
                Buscar_Tabla("CENTROCOSTO", "DESCENTRO", "CODCENTRO", "NUMCENTRO", "Buscar Centro de Costo", "", "", "", "", "", "", "", "", "", "", "", "")
                If Campo_clave_tablas <> 0 Then TextBox5.Tag = Campo_clave_tablas : TextBox5.Text = Campo_numero_tablas : Label14.Text = Campo_descripcion_tablas
                keyascii = 0
            End If
        End If
        If keyascii = 0 Then e.Handled = True
    End Sub

    ''' <summary>
    ''' The year box uses its own list of digits, Backspace and Enter instead of StringCadena, so
    ''' letters and '*' are rejected here.
    ''' </summary>
    Private Sub TextBox6_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox6.KeyPress
        Dim keyascii As Long = Asc(e.KeyChar)
        Dim Numeros As String = "0123456789" & vbBack & vbCr
        If InStr(Numeros, Chr(keyascii)) = 0 Then
            keyascii = 0
        Else
            If keyascii = 13 Then Fecha3.Focus()
        End If
        If keyascii = 0 Then e.Handled = True
    End Sub

    ''' <summary>
    ''' The date boxes use '*' to show the control's own Mensaje text instead of opening a lookup.
    ''' </summary>
    Private Sub Fecha1_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Fecha1.KeyPress
        Dim keyascii As Short = Asc(e.KeyChar)
        If InStr(StringCadena, Chr(keyascii)) = 0 Then
            keyascii = 0
        Else
            If keyascii = 13 Then
                Fecha2.Focus()
            End If
            If keyascii = 42 Then
                Mensaje(Fecha1.Mensaje)
            End If
        End If
        If keyascii = 0 Then e.Handled = True
    End Sub

    Private Sub Fecha2_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Fecha2.KeyPress
        Dim keyascii As Short = Asc(e.KeyChar)
        If InStr(StringCadena, Chr(keyascii)) = 0 Then
            keyascii = 0
        Else
            If keyascii = 13 Then
                FlatComboBox1.Focus()
            End If
            If keyascii = 42 Then
                Mensaje(Fecha2.Mensaje)
            End If
        End If
        If keyascii = 0 Then e.Handled = True
    End Sub

    ''' <summary>
    ''' The posting date box, reached from the year box; Enter moves on to the cost center.
    ''' </summary>
    Private Sub Fecha3_KeyPress1(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Fecha3.KeyPress
        Dim keyascii As Short = Asc(e.KeyChar)
        If InStr(StringCadena, Chr(keyascii)) = 0 Then
            keyascii = 0
        Else
            If keyascii = 13 Then
                TextBox5.Focus()
            End If
            If keyascii = 42 Then
                Mensaje(Fecha3.Mensaje)
            End If
        End If
        If keyascii = 0 Then e.Handled = True
    End Sub

    ''' <summary>
    ''' The month combo has no lookup; Enter only moves on to the year box.
    ''' </summary>
    Private Sub FlatComboBox1_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles FlatComboBox1.KeyPress
        Dim keyascii As Short = Asc(e.KeyChar)
        If InStr(StringCadena, Chr(keyascii)) = 0 Then
            keyascii = 0
        Else
            If keyascii = 13 Then
                TextBox6.Focus()
            End If
        End If
        If keyascii = 0 Then e.Handled = True
    End Sub

#End Region

#Region "KEY_DOWN"

    ''' <summary>
    ''' Up and Down walk the same ring as Enter: TextBox1, TextBox2, TextBox3, TextBox4, Fecha1,
    ''' Fecha2, FlatComboBox1, TextBox6, Fecha3, TextBox5, then back to TextBox1; Handled stops the
    ''' control's own arrow behavior.
    ''' </summary>
    Private Sub TextBox1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox1.KeyDown
        Select Case e.KeyCode
            Case Keys.Up
                TextBox5.Focus()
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
                TextBox3.Focus()
                e.Handled = True
        End Select
    End Sub

    Private Sub TextBox3_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox3.KeyDown
        Select Case e.KeyCode
            Case Keys.Up
                TextBox2.Focus()
                e.Handled = True
            Case Keys.Down
                TextBox4.Focus()
                e.Handled = True
        End Select
    End Sub

    Private Sub TextBox4_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox4.KeyDown
        Select Case e.KeyCode
            Case Keys.Up
                TextBox3.Focus()
                e.Handled = True
            Case Keys.Down
                Fecha1.Focus()
                e.Handled = True
        End Select
    End Sub

    ''' <summary>
    ''' The cost center is the ring's last field, so Down wraps to TextBox1 and Up goes to the
    ''' posting date.
    ''' </summary>
    Private Sub TextBox5_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox5.KeyDown
        Select Case e.KeyCode
            Case Keys.Up
                Fecha3.Focus()
                e.Handled = True
            Case Keys.Down
                TextBox1.Focus()
                e.Handled = True
        End Select
    End Sub

    Private Sub TextBox6_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox6.KeyDown
        Select Case e.KeyCode
            Case Keys.Up
                FlatComboBox1.Focus()
                e.Handled = True
            Case Keys.Down
                Fecha3.Focus()
                e.Handled = True
        End Select
    End Sub

    Private Sub Fecha1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Fecha1.KeyDown
        Select Case e.KeyCode
            Case Keys.Up
                TextBox4.Focus()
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
                FlatComboBox1.Focus()
                e.Handled = True
        End Select
    End Sub

    ''' <summary>
    ''' Down goes to TextBox5 and Up to TextBox6, matching the Enter order from the year box to the
    ''' posting date to the cost center.
    ''' </summary>
    Private Sub Fecha3_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Fecha3.KeyDown
        Select Case e.KeyCode
            Case Keys.Up
                TextBox6.Focus()
                e.Handled = True
            Case Keys.Down
                TextBox5.Focus()
                e.Handled = True
        End Select
    End Sub

    ''' <summary>
    ''' Down goes to TextBox6 and Up to Fecha2, matching the Enter order from Fecha2 to the combo to
    ''' the year box.
    ''' </summary>
    Private Sub FlatComboBox1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles FlatComboBox1.KeyDown
        Select Case e.KeyCode
            Case Keys.Up
                Fecha2.Focus()
                e.Handled = True
            Case Keys.Down
                TextBox6.Focus()
                e.Handled = True
        End Select
    End Sub

#End Region

#Region "VALIDATE"

    ''' <summary>
    ''' Passes the box, its label, the Procesar button and the SUCURSAL column names to
    ''' validacion_codigo_tabla_dependiente, and shows whatever text it returns through Mensaje.
    ''' </summary>
    Private Sub TextBox1_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox1.Validated
        Mensaje(funcion.validacion_codigo_tabla_dependiente(cmdProcesar, TextBox1, Label2, "CODSUCURSAL", "SUCURSAL", "DESSUCURSAL", "NUMSUCURSAL", EmpCodigo))
    End Sub

    Private Sub TextBox2_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox2.Validated
        Mensaje(funcion.validacion_codigo_tabla_dependiente(cmdProcesar, TextBox2, Label4, "CODSUCURSAL", "SUCURSAL", "DESSUCURSAL", "NUMSUCURSAL", EmpCodigo))
    End Sub

    Private Sub TextBox3_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox3.Validated
        ' The deleted-row filter travels inside the number-column argument as "ELIMINADO = 0 AND
        ' NUMASOCIACION".
        Mensaje(funcion.validacion_codigo_tabla_dependiente(cmdProcesar, TextBox3, Label6, "CODASOCIACION", "ASOCIACION", "DESCRIPCION", "ELIMINADO = 0 AND NUMASOCIACION", EmpCodigo))
    End Sub

    Private Sub TextBox4_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox4.Validated
        Mensaje(funcion.validacion_codigo_tabla_dependiente(cmdProcesar, TextBox4, Label8, "CODASOCIACION", "ASOCIACION", "DESCRIPCION", "ELIMINADO = 0 AND NUMASOCIACION", EmpCodigo))
    End Sub

    Private Sub TextBox5_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox5.Validated
        Mensaje(funcion.validacion_codigo_tabla_dependiente(cmdProcesar, TextBox5, Label14, "CODCENTRO", "CENTROCOSTO", "DESCENTRO", "NUMCENTRO", EmpCodigo))
    End Sub

    ''' <summary>
    ''' When a start date is entered, Fecha2 is moved to the last day of that month; a start in
    ''' April sets the end to "30/4/" plus the year.
    ''' </summary>
    Private Sub Fecha1_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Fecha1.Validated
        Mensaje(Fecha1.Mensaje)
        If Fecha1.FechaCadena <> "" Then Fecha2.Text = CDate(DateTime.DaysInMonth(Fecha1.FechaDate.Year, Fecha1.FechaDate.Month) & "/" & Fecha1.FechaDate.Month.ToString & "/" & Fecha1.FechaDate.Year.ToString).ToShortDateString
    End Sub

    ''' <summary>
    ''' Fills the remaining period fields from the end date: a blank end date becomes the end of the
    ''' current month, a blank posting date copies the end date, and the month combo and year box
    ''' follow the end date.
    ''' </summary>
    Private Sub Fecha2_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Fecha2.Validated
        Mensaje(Fecha2.Mensaje)
        If Fecha2.FechaCadena = "" Then Fecha2.Text = CDate(DateTime.DaysInMonth(Now.Year, Now.Month) & "/" & Now.Month.ToString & "/" & Now.Year.ToString).ToShortDateString
        If Fecha3.FechaCadena = "" Then Fecha3.Text = Fecha2.Text
        ' The combo index is month minus one, matching the order in cargarcombobox1; for an end
        ' date in October, index 9 selects "Octubre". Reordering that list would break this
        ' mapping.
        Select Case Fecha2.FechaDate.Month
            Case 1
                FlatComboBox1.SelectedIndex = 0
            Case 2
                FlatComboBox1.SelectedIndex = 1
            Case 3
                FlatComboBox1.SelectedIndex = 2
            Case 4
                FlatComboBox1.SelectedIndex = 3
            Case 5
                FlatComboBox1.SelectedIndex = 4
            Case 6
                FlatComboBox1.SelectedIndex = 5
            Case 7
                FlatComboBox1.SelectedIndex = 6
            Case 8
                FlatComboBox1.SelectedIndex = 7
            Case 9
                FlatComboBox1.SelectedIndex = 8
            Case 10
                FlatComboBox1.SelectedIndex = 9
            Case 11
                FlatComboBox1.SelectedIndex = 10
            Case 12
                FlatComboBox1.SelectedIndex = 11
        End Select
        TextBox6.Text = Fecha2.FechaDate.Year
    End Sub


#End Region

#Region "Validaciones"

    ''' <summary>
    ''' Runs the checks in order (branch range, association range, due dates, cost center); the
    ''' first failure shows a message, focuses the offending control and returns False.
    ''' </summary>
    Private Function Validaciones() As Boolean

        If TextBox1.Text.Length <> 0 And TextBox2.Text.Length <> 0 Then
            ' Branch numbers are compared as text.
            If TextBox2.Text < TextBox1.Text Then
                Mensaje("El hasta no puede ser menor al desde. Favor Verifique....")
                TextBox2.Focus() : Return False
            End If
        End If

        If TextBox3.Text.Length <> 0 And TextBox4.Text.Length <> 0 Then
            ' Association numbers are compared as integers when both are numeric, so "9" to "10"
            ' passes as 9 ≤ 10; otherwise they are compared as text.
            If IsNumeric(TextBox3.Text.Trim) And IsNumeric(TextBox4.Text.Trim) Then
                If CLng(TextBox4.Text) < CLng(TextBox3.Text) Then
                    Mensaje("El hasta no puede ser menor al desde. Favor Verifique....")
                    TextBox4.Focus() : Return False
                End If
            Else
                If TextBox4.Text < TextBox3.Text Then
                    Mensaje("El hasta no puede ser menor al desde. Favor Verifique....")
                    TextBox4.Focus() : Return False
                End If
            End If
        End If

        ' The order is checked only when both dates are present; a single date is accepted as an
        ' open range.
        If Fecha1.FechaCadena <> "" And Fecha2.FechaCadena <> "" Then
            If Fecha2.FechaDate < Fecha1.FechaDate Then
                Mensaje("La fecha hasta debe ser mayor a la fecha desde")
                Fecha2.Focus() : Return False
            End If
        End If

        ' Only the visible Text is checked, while GenerarAsientos sends TextBox5.Tag.
        If TextBox5.Text.Trim = "" Then
            Mensaje("Ingrese un Centro de Costo")
            TextBox5.Focus() : Return False
        End If

        Return True

    End Function

#End Region

#Region "ArmarCondicion"

    ''' <summary>
    ''' Appends one clause per filled bound, doubling single quotes inside each literal; the aliases
    ''' SU, A and PD must exist in the query this fragment is appended to. With only TextBox1 =
    ''' "001" the result is "AND SU.NUMSUCURSAL &gt;= '001'".
    ''' </summary>
    Private Sub ArmarCondicion()

        condicion = ""
        mesAño = ""

        If TextBox1.Text.Length <> 0 And TextBox2.Text.Length <> 0 Then
            condicion = condicion & "AND SU.NUMSUCURSAL >= '" & TextBox1.Text.Replace("'", "''") & "' AND SU.NUMSUCURSAL <= '" & TextBox2.Text.Replace("'", "''") & "' "
        End If
        If TextBox1.Text.Length <> 0 And TextBox2.Text.Length = 0 Then
            condicion = condicion & "AND SU.NUMSUCURSAL >= '" & TextBox1.Text.Replace("'", "''") & "'"
        End If
        If TextBox1.Text.Length = 0 And TextBox2.Text.Length <> 0 Then
            condicion = condicion & "AND SU.NUMSUCURSAL <= '" & TextBox2.Text.Replace("'", "''") & "' "
        End If

        ' When both association bounds are given, a numeric bound is wrapped in
        ' CONVERT(NUMERIC(10), ...); a single bound below is always sent as a quoted string.
        If TextBox3.Text.Length <> 0 And TextBox4.Text.Length <> 0 Then
            If IsNumeric(TextBox3.Text.Trim) Then
                condicion = condicion & " AND A.NUMASOCIACION >= CONVERT(NUMERIC(10),'" & TextBox3.Text.Replace("'", "''") & "')"
            Else
                condicion = condicion & " AND A.NUMASOCIACION >= '" & TextBox3.Text.Replace("'", "''") & "' "
            End If
            If IsNumeric(TextBox4.Text.Trim) Then
                condicion = condicion & " AND A.NUMASOCIACION <= CONVERT(NUMERIC(10),'" & TextBox4.Text.Replace("'", "''") & "') "
            Else
                condicion = condicion & " AND A.NUMASOCIACION <= '" & TextBox4.Text.Replace("'", "''") & "' "
            End If
        End If
        If TextBox3.Text.Length <> 0 And TextBox4.Text.Length = 0 Then
            condicion = condicion & "AND A.NUMASOCIACION >= '" & TextBox3.Text.Replace("'", "''") & "'"
        End If
        If TextBox3.Text.Length = 0 And TextBox4.Text.Length <> 0 Then
            condicion = condicion & "AND A.NUMASOCIACION <= '" & TextBox4.Text.Replace("'", "''") & "' "
        End If


        ' The start is taken at 00:00:00 and the end at 23:59:59, so due dates on the last day are
        ' included.
        If Fecha1.FechaCadena <> "" And Fecha2.FechaCadena <> "" Then
            condicion = condicion & " AND PD.FECHAVCTO >= CAST('" & Fecha1.FechaCadena & " 00:00:00 ' AS DATETIME) AND PD.FECHAVCTO <= CAST('" & Fecha2.FechaCadena & " 23:59:59 ' AS DATETIME) "
        End If
        If Fecha1.FechaCadena <> "" And Fecha2.FechaCadena = "" Then
            condicion = condicion & " AND PD.FECHAVCTO >= CAST('" & Fecha1.FechaCadena & " 00:00:00 ' AS DATETIME) "
        End If
        If Fecha1.FechaCadena = "" And Fecha2.FechaCadena <> "" Then
            condicion = condicion & " AND PD.FECHAVCTO <= CAST('" & Fecha2.FechaCadena & " 23:59:59 ' AS DATETIME) "
        End If

        ' Re-read on every click, so a change to the company configuration applies without
        ' reopening the form.
        codMonedaPrincipal = funcion.Validar_Tabla("MONEDA1", "CONFIGURACION", "CODEMPRESA", EmpCodigo, EmpCodigo)
        ' Concatenates the selected month name, " de " and the trimmed year; with no month
        ' selected, the label starts with " de ".
        mesAño = ((FlatComboBox1.SelectedItem) & " de " & TextBox6.Text.Trim)

    End Sub

#End Region

#Region "GenerarAsientos"

    ''' <summary>
    ''' Sends the filter, main currency, cost center code from Tag, posting date, month label,
    ''' CANDECIMALESIMPORTE, and the current branch, user and company; a non-zero count means
    ''' entries were generated.
    ''' </summary>
    Private Sub GenerarAsientos()
        Dim CantidadRegistros As Long

        CantidadRegistros = SentAsientosAso.DevengadoPlanillaAso(condicion, codMonedaPrincipal, TextBox5.Tag, Fecha3.FechaCadena, mesAño, CANDECIMALESIMPORTE, SucCodigo, UsuCodigo, EmpCodigo)
        If CantidadRegistros <> 0 Then
            Mensaje("Registros generados")
            ' Success resets the form for the next run; on zero below, the inputs are left as they
            ' were so the user can widen the filters.
            Limpiar()
        Else
            Mensaje("No existen registros para generar")
        End If

    End Sub

#End Region

#Region "cargarcombobox1"
    ''' <summary>
    ''' Spanish month names in calendar order, index 0 being Enero; Fecha2_Validated relies on this
    ''' order, and Clear stops repeated Limpiar calls from adding duplicates.
    ''' </summary>
    Private Sub cargarcombobox1()
        FlatComboBox1.Items.Clear()
        FlatComboBox1.Items.Add("Enero")
        FlatComboBox1.Items.Add("Febrero")
        FlatComboBox1.Items.Add("Marzo")
        FlatComboBox1.Items.Add("Abril")
        FlatComboBox1.Items.Add("Mayo")
        FlatComboBox1.Items.Add("Junio")
        FlatComboBox1.Items.Add("Julio")
        FlatComboBox1.Items.Add("Agosto")
        FlatComboBox1.Items.Add("Setiembre")
        FlatComboBox1.Items.Add("Octubre")
        FlatComboBox1.Items.Add("Noviembre")
        FlatComboBox1.Items.Add("Diciembre")
    End Sub
#End Region

End Class
End Namespace
