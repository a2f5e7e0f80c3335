' A Windows Forms screen where the user picks an optional date range, a cost centre, and either
' credits or debits, then asks an integration object to generate bank movement entries. On load,
' events are wired and captions set, the fields are reset to defaults, and the window state and
' gradient colours are read from ElriVo.xml; on closing they are written back. Processing runs in
' a fixed order. Validaciones checks the input, ArmarCondicion fills the shared fields condicion
' and codMonedaPrincipal, and GenerarAsientos reads them. So GenerarAsientos must not run before
' ArmarCondicion.
Namespace IntegracionContable
Public Class MovimientosBancarios

    ''' <summary>
    ''' Integration object whose CreditosBancarios or DebitosBancarios method does the generation;
    ''' one instance lives for the life of the form.
    ''' </summary>
    Private sentIntegracion As New WelriTix.welriTix
    ''' <summary>
    ''' SQL fragment of " AND ..." date clauses built by ArmarCondicion and passed to the
    ''' integration object; it is empty when neither date is entered.
    ''' </summary>
    Private condicion As String
    ''' <summary>
    ''' Main currency code, looked up again on every ArmarCondicion call and passed along with
    ''' condicion.
    ''' </summary>
    Private codMonedaPrincipal As Long
    ''' <summary>
    ''' Colour names set only by ColorChanged; _Closing writes them to the Color1 and Color2 entries
    ''' of the XML file.
    ''' </summary>
    Private Color1 As String
    Private Color2 As String

#Region "FORMULARIO"


    ''' <summary>
    ''' Repaints so the new gradient shows at once, and records the colour names for _Closing to
    ''' persist.
    ''' </summary>
    Private Sub ColorChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TopLeftColor.ColorChanged, BottomRightColor.ColorChanged
        Me.Refresh()

        Color1 = TopLeftColor.Color.Name.ToString
        Color2 = BottomRightColor.Color.Name.ToString

    End Sub

    ''' <summary>
    ''' Replaces the default background with a diagonal gradient from the top-left colour to the
    ''' bottom-right colour across the whole client area; a drawing error is swallowed, and the
    ''' Finally block disposes the brush.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal e As PaintEventArgs)
        Dim pincel As Brush

        Try

            pincel = New System.Drawing.Drawing2D.LinearGradientBrush(Me.ClientRectangle, TopLeftColor.Color, BottomRightColor.Color, Drawing2D.LinearGradientMode.ForwardDiagonal)

            e.Graphics.FillRectangle(pincel, Me.ClientRectangle)

        Catch
        Finally
            If Not pincel Is Nothing Then pincel.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' The gradient is sized to ClientRectangle, so it has to be repainted whenever the form size
    ''' changes.
    ''' </summary>
    Private Sub _Resize(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        Me.Refresh()
    End Sub
    ''' <summary>
    ''' Reads ElriVo.xml next to the assembly. Under configuration/Usuario, an add entry whose key
    ''' is the form name holds "1" for maximized, and keys with Color1 and Color2 appended hold
    ''' colour names.
    ''' </summary>
    Private Sub Configuraciones()

        Dim asm As Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
        Dim location As String = asm.Location
        Dim fi As IO.FileInfo
        Dim arch As String = location
        arch = IO.Path.GetDirectoryName(location)

        ' The settings file must sit in the same folder as the executing assembly;
        ' XmlDocument.Load throws if it is missing or malformed, and the exception reaches _Load.
        fi = New System.IO.FileInfo(arch & "\ElriVo.xml")

        Dim doc As New System.Xml.XmlDocument()
        doc.Load(fi.FullName)

        Dim Nodo As System.Xml.XmlNode


        '*************Alta, Baja o Modificación o Identificación del Nodo(Elemento)

        For Each Nodo In doc("configuration")("Usuario")

            ' Only add elements are acted on; other child nodes under Usuario are skipped.
            Select Case Nodo.Name

                Case "add"
                    ' Each add element needs both key and value attributes, otherwise GetNamedItem
                    ' returns Nothing and reading Value fails. Any value other than "1" gives a
                    ' normal window.
                    If Nodo.Attributes.GetNamedItem("key").Value = Me.Name.ToString Then
                        If Nodo.Attributes.GetNamedItem("value").Value = "1" Then
                            Me.WindowState = FormWindowState.Maximized
                        Else
                            Me.WindowState = FormWindowState.Normal
                        End If
                    End If

                    If Nodo.Attributes.GetNamedItem("key").Value = Me.Name.ToString + "Color1" Then
                        TopLeftColor.Color = Drawing.Color.FromName(Nodo.Attributes.GetNamedItem("value").Value.ToString)
                    End If

                    If Nodo.Attributes.GetNamedItem("key").Value = Me.Name.ToString + "Color2" Then
                        BottomRightColor.Color = Drawing.Color.FromName(Nodo.Attributes.GetNamedItem("value").Value.ToString)
                    End If

            End Select
        Next Nodo

    End Sub

 
    ''' <summary>
    ''' Mirrors Configuraciones. It only updates add entries that already exist, never creates
    ''' missing keys, and then saves the whole document back to the same path.
    ''' </summary>
    Private Sub _Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing

        Dim asm As Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
        Dim location As String = asm.Location
        Dim fi As IO.FileInfo
        Dim arch As String = location
        arch = IO.Path.GetDirectoryName(location)

        fi = New System.IO.FileInfo(arch & "\ElriVo.xml")

        Dim doc As New System.Xml.XmlDocument()
        doc.Load(fi.FullName)

        Dim Nodo As System.Xml.XmlNode


        '*************Alta, Baja o Modificación o Identificación del Nodo(Elemento)

        For Each Nodo In doc("configuration")("Usuario")

            Select Case Nodo.Name

                Case "add"

                    'COLOR EN PANTALLA
                    If Nodo.Attributes.GetNamedItem("key").Value = Me.Name.ToString Then
                        If Me.WindowState = FormWindowState.Maximized Then
                            ' A maximized form writes "1", which Configuraciones turns back into
                            ' Maximized on the next load.
                            Nodo.Attributes.GetNamedItem("value").Value = "1"
                        Else
                            Nodo.Attributes.GetNamedItem("value").Value = "0"
                        End If
                    End If

                    If Nodo.Attributes.GetNamedItem("key").Value = Me.Name.ToString + "Color1" Then
                        ' Color1 and Color2 are filled only by ColorChanged, so what gets written
                        ' depends on whether a colour changed during this session.
                        Nodo.Attributes.GetNamedItem("value").Value = Color1
                    End If

                    If Nodo.Attributes.GetNamedItem("key").Value = Me.Name.ToString + "Color2" Then
                        Nodo.Attributes.GetNamedItem("value").Value = Color2
                    End If
            End Select
        Next Nodo

        'Salva cambios en archivo
        doc.Save(fi.FullName)
    End Sub

    ''' <summary>
    ''' Attached to the form's KeyPress in Texto; Escape (27) closes the form, which triggers
    ''' _Closing and saves the settings.
    ''' </summary>
    Private Sub Salir(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)

        Dim KeyAscii As Short = Asc(e.KeyChar)
        If KeyAscii = System.Windows.Forms.Keys.Escape Then
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Resets the screen. The cost centre key is kept in TextBox5.Tag, its number in TextBox5.Text
    ''' and its description in Label14. The default key comes from funcion.Maximo over the
    ''' priority-1 centres of company EmpCodigo.
    ''' </summary>
    Private Sub Limpiar()

        TextBox5.Text = ""

        Label10.Text = ""
        Label12.Text = ""
        Label14.Text = ""

        TextBox5.Tag = funcion.Maximo("CODCENTRO", "CENTROCOSTO WHERE PRIORIDAD = 1 AND CODEMPRESA = " & EmpCodigo & " ")
        ' Val turns the Tag into a number; an empty or non-numeric Tag gives 0.
        TextBox5.Text = funcion.Descripcion_Tabla("NUMCENTRO", "CENTROCOSTO", "CODCENTRO", CDbl(Val(TextBox5.Tag)), EmpCodigo)
        Label14.Text = funcion.Descripcion_Tabla("DESCENTRO", "CENTROCOSTO", "CODCENTRO", CDbl(Val(TextBox5.Tag)), EmpCodigo)

        Fecha1.ResetText()
        Fecha2.ResetText()
        ' The start date is left empty and the end date defaults to today, so the range starts
        ' open with today as its upper bound.
        Fecha2.Text = Today.ToShortDateString

        Fecha1.Focus()

    End Sub

#End Region


    Private Sub Texto()

        Label9.Text = "Desde Fecha"
        Label11.Text = "Hasta Fecha"
        Label13.Text = "Centro de Costo*"

        FlatCheckBox1.Text = "Créditos"
        FlatCheckBox2.Text = "Débitos"

        cmdProcesar.Text = "&Procesar"
        cmdLimpiar.Text = "Li&mpiar"

        Tool1.SetToolTip(cmdProcesar, "Genera la propuesta de Asiento")
        Tool1.SetToolTip(cmdLimpiar, "Limpia la pantalla")

        ' Texto runs once from _Load; a second call would attach Salir a second time.
        AddHandler KeyPress, AddressOf Salir

    End Sub

    ''' <summary>
    ''' Order matters: events are wired first, then captions and defaults. The saved window state
    ''' and colours are applied last so nothing else overwrites them.
    ''' </summary>
    Private Sub _Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        AsignarEventos(Me)
        Texto()
        Limpiar()
        Configuraciones()

    End Sub

    ''' <summary>
    ''' Nothing is generated unless every check in Validaciones passes.
    ''' </summary>
    Private Sub cmdProcesar_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdProcesar.Click

        If Validaciones() Then
            ArmarCondicion()
            GenerarAsientos()
        End If

    End Sub

    Private Sub cmdLimpiar_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdLimpiar.Click

        Limpiar()
        Fecha1.Focus()

    End Sub

    ''' <summary>
    ''' Keys not found in StringCadena are swallowed. Enter moves focus to the Process button.
    ''' Asterisk (42) opens the cost centre search and, when Campo_clave_tablas comes back non-zero,
    ''' copies the key, number and description into the controls; the asterisk itself is never
    ''' typed.
    ''' </summary>
    Private Sub TextBox5_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox5.KeyPress

        Dim KeyAscii As Short = Asc(e.KeyChar)
        If InStr(StringCadena, Chr(KeyAscii)) = 0 Then
            KeyAscii = 0
        Else
            If KeyAscii = 13 Then cmdProcesar.Focus()
            If KeyAscii = 42 Then
                Buscar_Tabla("CENTROCOSTO", "DESCENTRO", "CODCENTRO", "NUMCENTRO", "Buscar Centro de Costo", "", "", "", "", "", "", "", "", "", "", "", "")
                If Campo_clave_tablas <> 0 Then
                    TextBox5.Tag = Campo_clave_tablas
                    TextBox5.Text = Campo_numero_tablas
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
    ''' Same key filter as TextBox5. Enter moves on to Fecha2, and asterisk shows the control's own
    ''' Mensaje.
    ''' </summary>
    Private Sub Fecha1_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Fecha1.KeyPress

        Dim KeyAscii As Short = Asc(e.KeyChar)
        If InStr(StringCadena, Chr(KeyAscii)) = 0 Then
            KeyAscii = 0
        Else
            If KeyAscii = 13 Then Fecha2.Focus()
            If KeyAscii = 42 Then Mensaje(Fecha1.Mensaje)
        End If

        If KeyAscii = 0 Then
            e.Handled = True
        End If

    End Sub

    Private Sub Fecha2_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Fecha2.KeyPress

        Dim KeyAscii As Short = Asc(e.KeyChar)
        If InStr(StringCadena, Chr(KeyAscii)) = 0 Then
            KeyAscii = 0
        Else
            If KeyAscii = 13 Then TextBox5.Focus()
            If KeyAscii = 42 Then Mensaje(Fecha2.Mensaje)
        End If

        If KeyAscii = 0 Then
            e.Handled = True
        End If

    End Sub

    ''' <summary>
    ''' Up and Down move focus around the ring Fecha1 → Fecha2 → TextBox5 → Fecha1; for example,
    ''' Down from TextBox5 wraps back to Fecha1.
    ''' </summary>
    Private Sub TextBox5_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox5.KeyDown

        Select Case e.KeyCode
            Case Keys.Up
                Fecha2.Focus()
                e.Handled = True
            Case Keys.Down
                Fecha1.Focus()
                e.Handled = True
        End Select

    End Sub

    Private Sub Fecha1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Fecha1.KeyDown

        Select Case e.KeyCode
            Case Keys.Up
                TextBox5.Focus()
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
                TextBox5.Focus()
                e.Handled = True
        End Select

    End Sub


    Private Sub TextBox5_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox5.Validated

        ' The shared validator receives the field, its description label and the table columns,
        ' and the text it returns is shown through Mensaje.
        Mensaje(funcion.validacion_codigo_tabla_dependiente(cmdProcesar, TextBox5, Label14, "CODCENTRO", "CENTROCOSTO", "DESCENTRO", "NUMCENTRO", EmpCodigo))

    End Sub

    Private Sub Fecha1_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Fecha1.Validated

        Mensaje(Fecha1.Mensaje)

    End Sub

    Private Sub Fecha2_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Fecha2.Validated

        Mensaje(Fecha2.Mensaje)
        ' An emptied end date is put back to today, so after leaving the field the range always
        ' has an upper bound.
        If Fecha2.FechaCadena = "" Then Fecha2.Text = Today

    End Sub


    ''' <summary>
    ''' Stops at the first failure, shows a message and focuses the offending control. Date order is
    ''' checked only when both dates are present; for example, a start of 10 and an end of 5 of the
    ''' same month is rejected. The type check can only fail when both boxes are unchecked.
    ''' </summary>
    Private Function Validaciones() As Boolean

        If Fecha1.FechaCadena <> "" And Fecha2.FechaCadena <> "" Then
            If Fecha2.FechaDate < Fecha1.FechaDate Then
                Mensaje("La fecha hasta debe ser mayor a la fecha desde")
                Fecha2.Focus()
                Return False
            End If
        End If

        If TextBox5.Text.Trim = "" Then
            Mensaje("Ingrese un Centro de Costo")
            TextBox5.Focus()
            Return False
        Else
            If FlatCheckBox1.Checked = False And FlatCheckBox2.Checked = False Then
                Mensaje("Seleccione una opción")
                FlatCheckBox1.Focus()
                Return False
            End If
        End If

        Return True

    End Function


    ''' <summary>
    ''' Credits filter on C.FECHA, debits on D.FECHAVENCIMIENTO. Each bound covers a whole day:
    ''' start d1 and end d2 give FECHA &gt;= 'd1 00:00:00' AND FECHA &lt;= 'd2 23:59:59'. The three
    ''' cases cover both dates, start only and end only. Each clause begins with AND, so it is meant
    ''' to follow an existing condition.
    ''' </summary>
    Private Sub ArmarCondicion()

        condicion = ""

        If FlatCheckBox1.Checked Then

            If Fecha1.FechaCadena <> "" And Fecha2.FechaCadena <> "" Then
                condicion = condicion & " AND C.FECHA >= CAST('" & Fecha1.FechaCadena & " 00:00:00 ' AS DATETIME)" & _
                " AND C.FECHA <= CAST('" & Fecha2.FechaCadena & " 23:59:59 ' AS DATETIME)" & " "
            End If
            If Fecha1.FechaCadena <> "" And Fecha2.FechaCadena = "" Then
                condicion = condicion & " AND C.FECHA >= CAST('" & Fecha1.FechaCadena & " 00:00:00 ' AS DATETIME) "
            End If
            If Fecha1.FechaCadena = "" And Fecha2.FechaCadena <> "" Then
                condicion = condicion & " AND C.FECHA <= CAST('" & Fecha2.FechaCadena & " 23:59:59 ' AS DATETIME) "
            End If

        Else 'Tablas del Financiero

            ' Same three cases as the credits branch, applied to the due date column instead of
            ' the movement date.
            If Fecha1.FechaCadena <> "" And Fecha2.FechaCadena <> "" Then
                condicion = condicion & " AND D.FECHAVENCIMIENTO >= CAST('" & Fecha1.FechaCadena & " 00:00:00 ' AS DATETIME)" & _
                " AND D.FECHAVENCIMIENTO <= CAST('" & Fecha2.FechaCadena & " 23:59:59 ' AS DATETIME)" & " "
            End If
            If Fecha1.FechaCadena <> "" And Fecha2.FechaCadena = "" Then
                condicion = condicion & " AND D.FECHAVENCIMIENTO >= CAST('" & Fecha1.FechaCadena & " 00:00:00 ' AS DATETIME) "
            End If
            If Fecha1.FechaCadena = "" And Fecha2.FechaCadena <> "" Then
                condicion = condicion & " AND D.FECHAVENCIMIENTO <= CAST('" & Fecha2.FechaCadena & " 23:59:59 ' AS DATETIME) "
            End If

        End If

        ' The currency comes from funcion.Validar_Tabla, reading MONEDA1 from CONFIGURACION for
        ' company EmpCodigo.
        codMonedaPrincipal = funcion.Validar_Tabla("MONEDA1", "CONFIGURACION", "CODEMPRESA", EmpCodigo, EmpCodigo)

    End Sub


    ''' <summary>
    ''' Passes the same arguments either way: the filter, the currency, the cost centre key from
    ''' TextBox5.Tag and the session values for branch, amount decimals, user and company. The
    ''' returned count decides the message.
    ''' </summary>
    Private Sub GenerarAsientos()

        Dim cont As Long

        If FlatCheckBox1.Checked Then 'GENERO EL ASIENTO  DE LOS CREDITOS 

            cont = sentIntegracion.CreditosBancarios(condicion, codMonedaPrincipal, TextBox5.Tag, SucCodigo, CANDECIMALESIMPORTE, UsuCodigo, EmpCodigo)

        Else 'GENERO EL ASIENTO  DE LOS DEBITOS

            cont = sentIntegracion.DebitosBancarios(condicion, codMonedaPrincipal, TextBox5.Tag, SucCodigo, CANDECIMALESIMPORTE, UsuCodigo, EmpCodigo)

        End If

        ' The form is cleared only when something was generated; with a count of 0 the user keeps
        ' the current filters and can adjust them.
        If cont <> 0 Then  'puede ser 0 o distinto de 0 porque siendo 0 indica que no hay nada que transferir
            Limpiar()
            Mensaje("Registros Generados")
        Else
            Mensaje("No existen registros registros para generar")
        End If

    End Sub

    ''' <summary>
    ''' Keeps the two boxes mutually exclusive. Checking one clears the other, and unchecking one
    ''' checks the other, so after any change exactly one is checked. The event raised on the other
    ''' box sets this box to the value it already has, so the chain stops there.
    ''' </summary>
    Private Sub FlatCheckBox1_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles FlatCheckBox1.CheckedChanged

        If FlatCheckBox1.Checked Then
            FlatCheckBox2.Checked = False
        Else
            FlatCheckBox2.Checked = True
        End If

    End Sub

    ''' <summary>
    ''' Mirror of FlatCheckBox1_CheckedChanged, so the exclusivity holds whichever box the user
    ''' clicks.
    ''' </summary>
    Private Sub FlatCheckBox2_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles FlatCheckBox2.CheckedChanged
        If FlatCheckBox2.Checked Then
            FlatCheckBox1.Checked = False
        Else
            FlatCheckBox1.Checked = True
        End If
    End Sub

End Class
End Namespace
