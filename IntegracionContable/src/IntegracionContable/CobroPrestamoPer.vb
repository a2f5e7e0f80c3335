' Collects a branch range, an optional collection-date range and a cost center, turns them into a
' SQL filter fragment and passes it to SentAsientosPer.CobroPrestamoPer, which returns a record
' count. On load the form wires shared events, sets captions and fills defaults from the current
' branch and a priority-1 cost center, then restores window state and gradient colors from
' ElriVo.xml; closing writes those values back to the same file. Processing runs Validaciones,
' then ArmarCondicion, which fills the condicion and codMonedaPrincipal fields, then
' GenerarAsientos, which reads them, so that order must hold. Key handlers filter typed characters
' against StringCadena, move focus in a fixed cycle and open lookups on "*".
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports System.ComponentModel


Namespace IntegracionContable
Public Class CobroPrestamoPer

    Public Sub New()
        MyBase.New()

        'El Diseñador de Windows Forms requiere esta llamada.
        InitializeComponent()

        'Agregar cualquier inicialización después de la llamada a InitializeComponent()

    End Sub

    ''' <summary>
    ''' Instance used only by GenerarAsientos to run the generation with the filter built here.
    ''' </summary>
    Private SentAsientosPer As New SentAsientosPer.SentAsientosPer
    ''' <summary>
    ''' Built by ArmarCondicion as a chain of clauses that each start with AND. It stays empty when
    ''' no branch or date bound is given.
    ''' </summary>
    Dim condicion As String
    ''' <summary>
    ''' Set in ArmarCondicion from MONEDA1 of the company's CONFIGURACION row and passed on in
    ''' GenerarAsientos.
    ''' </summary>
    Dim codMonedaPrincipal As Long
    ''' <summary>
    ''' Color1 and Color2 are assigned only in ColorChanged. _Closing writes whatever they hold into
    ''' the Color1/Color2 keys.
    ''' </summary>
    Private Color1 As String
    Private Color2 As String

    ''' <summary>
    ''' Colors are kept by Color.Name so Configuraciones can rebuild them with Color.FromName on the
    ''' next load. Refresh repaints the gradient at once.
    ''' </summary>
    Private Sub ColorChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles BottomRightColor.ColorChanged, TopLeftColor.ColorChanged
        Me.Refresh()
        Color1 = TopLeftColor.Color.Name.ToString()
        Color2 = BottomRightColor.Color.Name.ToString()
    End Sub

    ''' <summary>
    ''' Fills the whole client area with a diagonal gradient from TopLeftColor to BottomRightColor.
    ''' Any exception is swallowed, for example from a zero-size rectangle while minimized, and the
    ''' brush is always disposed in Finally.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)
        Dim lgBrush As Brush = Nothing
        Try
            lgBrush = New LinearGradientBrush(Me.ClientRectangle, TopLeftColor.Color, BottomRightColor.Color, LinearGradientMode.ForwardDiagonal)
            e.Graphics.FillRectangle(lgBrush, Me.ClientRectangle)
        Catch
        Finally
            If Not lgBrush Is Nothing Then lgBrush.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' The gradient is sized to ClientRectangle, so it has to be redrawn whenever the form resizes.
    ''' </summary>
    Private Sub _Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        Me.Refresh()
    End Sub

    ''' <summary>
    ''' Reads the per-user settings from ElriVo.xml beside the assembly. The file and its
    ''' configuration/Usuario element must exist. Each "add" node there needs both key and value
    ''' attributes, or the lookup raises an exception.
    ''' </summary>
    Private Sub Configuraciones()
        Dim Ensamblado As System.Reflection.Assembly
        Ensamblado = System.Reflection.Assembly.GetExecutingAssembly()
        Dim strAp, StrDir As String
        strAp = Ensamblado.Location
        StrDir = strAp
        StrDir = System.IO.Path.GetDirectoryName(strAp)
        Dim INFO As New System.IO.FileInfo(StrDir & "\ElriVo.xml")
        Dim XMLDoc As New System.Xml.XmlDocument
        ' With no resolver, external DTDs or entities referenced by the file are not fetched.
        XMLDoc.XmlResolver = Nothing
        XMLDoc.Load(INFO.FullName)
        Dim nodeKey As System.Xml.XmlNode
        For Each nodeKey In XMLDoc("configuration")("Usuario")
            If nodeKey.Name = "add" Then
                ' The key equal to the form name holds the window state: "1" maximizes, and any
                ' other value gives Normal. Keys named form name plus "Color1" or "Color2" hold
                ' the gradient colors.
                If nodeKey.Attributes.GetNamedItem("key").Value = CStr(Me.Name.ToString) Then
                    If nodeKey.Attributes.GetNamedItem("value").Value = "1" Then
                        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
                    Else
                        Me.WindowState = System.Windows.Forms.FormWindowState.Normal
                    End If
                End If
                If nodeKey.Attributes.GetNamedItem("key").Value = Me.Name.ToString + "Color1" Then
                    TopLeftColor.Color = Drawing.Color.FromName(CStr(nodeKey.Attributes.GetNamedItem("value").Value.ToString))
                End If
                If nodeKey.Attributes.GetNamedItem("key").Value = Me.Name.ToString + "Color2" Then
                    BottomRightColor.Color = Drawing.Color.FromName(CStr(nodeKey.Attributes.GetNamedItem("value").Value.ToString))
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Mirrors Configuraciones: it rewrites only "add" nodes that already exist (form name →
    ''' "1"/"0", Color1, Color2) and adds no missing keys, then saves over the same file.
    ''' </summary>
    Private Sub _Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        Dim Ensamblado As System.Reflection.Assembly
        Ensamblado = System.Reflection.Assembly.GetExecutingAssembly()
        Dim strAp, StrDir As String
        strAp = Ensamblado.Location
        StrDir = strAp
        StrDir = System.IO.Path.GetDirectoryName(strAp)
        Dim INFO As New System.IO.FileInfo(StrDir & "\ElriVo.xml")
        Dim XMLDoc As New System.Xml.XmlDocument
        XMLDoc.XmlResolver = Nothing
        XMLDoc.Load(INFO.FullName)
        Dim nodeKey As System.Xml.XmlNode
        For Each nodeKey In XMLDoc("configuration")("Usuario")
            If nodeKey.Name = "add" Then
                If nodeKey.Attributes.GetNamedItem("key").Value = CStr(Me.Name.ToString) Then
                    If Me.WindowState = System.Windows.Forms.FormWindowState.Maximized Then
                        nodeKey.Attributes.GetNamedItem("value").Value = "1"
                    Else
                        nodeKey.Attributes.GetNamedItem("value").Value = "0"
                    End If
                End If
                If nodeKey.Attributes.GetNamedItem("key").Value = Me.Name.ToString + "Color1" Then
                    nodeKey.Attributes.GetNamedItem("value").Value = Color1
                End If
                If nodeKey.Attributes.GetNamedItem("key").Value = Me.Name.ToString + "Color2" Then
                    nodeKey.Attributes.GetNamedItem("value").Value = Color2

                End If
            End If
        Next
        XMLDoc.Save(INFO.FullName)

    End Sub

    ''' <summary>
    ''' Attached to the form's KeyPress in Texto. Escape (27) closes the form, which triggers
    ''' _Closing and the settings save.
    ''' </summary>
    Private Sub Salir(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)
        Dim ch As Short = Asc(e.KeyChar)
        If ch = System.Windows.Forms.Keys.Escape Then
            Me.Close()
        End If
    End Sub
    Private Sub Limpiar()
        TextBox1.Text = ""
        TextBox2.Text = ""
        TextBox5.Text = ""
        Label2.Text = ""
        Label4.Text = ""
        Label10.Text = ""
        Label12.Text = ""
        Label14.Text = ""

        ' Both ends of the branch range default to the current branch, so an untouched form
        ' processes that single branch. Tag keeps the code and Text shows its number.
        TextBox1.Tag = Principal.SucCodigo
        TextBox1.Text = Principal.funcion.Descripcion_Tabla("NUMSUCURSAL", "SUCURSAL", "CODSUCURSAL", CStr(Principal.SucCodigo), Principal.EmpCodigo)
        Label2.Text = Principal.funcion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", CStr(Principal.SucCodigo), Principal.EmpCodigo)

        TextBox2.Tag = Principal.SucCodigo
        TextBox2.Text = Principal.funcion.Descripcion_Tabla("NUMSUCURSAL", "SUCURSAL", "CODSUCURSAL", CStr(Principal.SucCodigo), Principal.EmpCodigo)
        Label4.Text = Principal.funcion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", CStr(Principal.SucCodigo), Principal.EmpCodigo)

        ' The default cost center is the highest CODCENTRO among priority-1 centers of the
        ' company. Val turns the Tag back into a number for the description lookups.
        TextBox5.Tag = Principal.funcion.Maximo("CODCENTRO", "CENTROCOSTO WHERE PRIORIDAD = 1 AND CODEMPRESA = " + CStr(Principal.EmpCodigo) + " ")
        TextBox5.Text = Principal.funcion.Descripcion_Tabla("NUMCENTRO", "CENTROCOSTO", "CODCENTRO", CStr(Val(TextBox5.Tag)), Principal.EmpCodigo)
        Label14.Text = Principal.funcion.Descripcion_Tabla("DESCENTRO", "CENTROCOSTO", "CODCENTRO", CStr(Val(TextBox5.Tag)), Principal.EmpCodigo)

        ' Fecha1 is left empty, so there is no lower date bound. Fecha2 defaults to today, which
        ' makes the default range "everything up to today".
        Fecha1.ResetText()
        Fecha2.ResetText()
        Fecha2.Text = Today.ToShortDateString
        TextBox1.Focus()
    End Sub
    Private Sub Texto()
        Label1.Text = "Desde Sucursal*"
        Label3.Text = "Hasta Sucursal*"
        Label9.Text = "Desde Fecha Cobro"
        Label11.Text = "Hasta Fecha Cobro"
        Label13.Text = "Centro de Costo*"
        cmdProcesar.Text = "&Procesar"
        cmdLimpiar.Text = "Li&mpiar"
        Tool1.SetToolTip(cmdProcesar, "Genera la propuesta de Asiento")
        Tool1.SetToolTip(cmdLimpiar, "Limpia la pantalla")
        ' Texto runs once per load. Calling it again would attach Salir a second time.
        AddHandler KeyPress, New KeyPressEventHandler(AddressOf Salir)
    End Sub

    ''' <summary>
    ''' Limpiar sets the data defaults before Configuraciones applies the saved window state and
    ''' colors.
    ''' </summary>
    Private Sub CobroPrestamoPer_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Principal.AsignarEventos(Me)
        Texto()
        Limpiar()
        Configuraciones()
    End Sub

    ''' <summary>
    ''' The button is disabled while validation and generation run, so a second click cannot start
    ''' another run. It is re-enabled afterward whether or not anything was generated.
    ''' </summary>
    Private Sub cmdProcesar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdProcesar.Click
        cmdProcesar.Enabled = False
        If Validaciones() Then
            ArmarCondicion()
            GenerarAsientos()
        End If
        cmdProcesar.Enabled = True
    End Sub

    Private Sub cmdLimpiar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdLimpiar.Click
        Limpiar()
        TextBox1.Focus()
    End Sub

    ''' <summary>
    ''' Shared KeyPress pattern: a character not in StringCadena becomes 0 and is swallowed. Enter
    ''' moves focus on without being swallowed. "*" (42) opens the branch lookup and is swallowed. A
    ''' lookup result with a nonzero key fills Tag, Text and the description label.
    ''' </summary>
    Private Sub TextBox1_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox1.KeyPress
        Dim ch As Short = Asc(e.KeyChar)
        If InStr(StringCadena, Chr(ch)) = 0 Then
            ch = 0
        Else
            If ch = System.Windows.Forms.Keys.Enter Then
                TextBox2.Focus()
            End If
            If ch = 42 Then
                MdBuscador.Buscar_Tabla("SUCURSAL", "DESSUCURSAL", "CODSUCURSAL", "NUMSUCURSAL", "Buscar Sucursal", "", "", "", "", "", "", "", "", "", "", "", "")
                If Campo_clave_tablas <> 0 Then
                    TextBox1.Tag = Campo_clave_tablas
                    TextBox1.Text = Campo_numero_tablas
                    Label2.Text = Campo_descripcion_tablas
                End If
                ch = 0
            End If
        End If
        If ch = 0 Then
            e.Handled = True
        End If
    End Sub

    Private Sub TextBox2_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox2.KeyPress
        Dim ch As Short = Asc(e.KeyChar)
        If InStr(StringCadena, Chr(ch)) = 0 Then
            ch = 0
        Else
            If ch = System.Windows.Forms.Keys.Enter Then
                Fecha1.Focus()
            End If
            If ch = 42 Then
                MdBuscador.Buscar_Tabla("SUCURSAL", "DESSUCURSAL", "CODSUCURSAL", "NUMSUCURSAL", "Buscar Sucursal", "", "", "", "", "", "", "", "", "", "", "", "")
                If Campo_clave_tablas <> 0 Then
                    TextBox2.Tag = Campo_clave_tablas
                    TextBox2.Text = Campo_numero_tablas
                    Label4.Text = Campo_descripcion_tablas
                End If
                ch = 0
            End If
        End If
        If ch = 0 Then
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Enter here goes to cmdProcesar, the last stop of the Enter chain TextBox1 → TextBox2 →
    ''' Fecha1 → Fecha2 → TextBox5.
    ''' </summary>
    Private Sub TextBox5_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox5.KeyPress
        Dim ch As Short = Asc(e.KeyChar)
        If InStr(StringCadena, Chr(ch)) = 0 Then
            ch = 0
        Else
            If ch = System.Windows.Forms.Keys.Enter Then
                cmdProcesar.Focus()
            End If
            If ch = 42 Then
                MdBuscador.Buscar_Tabla("CENTROCOSTO", "DESCENTRO", "CODCENTRO", "NUMCENTRO", "Buscar Centro de Costo", "", "", "", "", "", "", "", "", "", "", "", "")
                If Campo_clave_tablas <> 0 Then
                    TextBox5.Tag = Campo_clave_tablas
                    TextBox5.Text = Campo_numero_tablas
                    Label14.Text = Campo_descripcion_tablas
                End If
                ch = 0
            End If
        End If
        If ch = 0 Then
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' For the date controls "*" only shows the control's Mensaje. ch is not zeroed, so the "*"
    ''' still reaches the control when it is in StringCadena.
    ''' </summary>
    Private Sub Fecha1_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Fecha1.KeyPress
        Dim ch As Short = Asc(e.KeyChar)
        If InStr(StringCadena, Chr(ch)) = 0 Then
            ch = 0
        Else
            If ch = System.Windows.Forms.Keys.Enter Then
                Fecha2.Focus()
            End If
            If ch = 42 Then
                Mensaje(Fecha1.Mensaje)
            End If
        End If
        If ch = 0 Then
            e.Handled = True
        End If
    End Sub

    Private Sub Fecha2_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Fecha2.KeyPress
        Dim ch As Short = Asc(e.KeyChar)
        If InStr(StringCadena, Chr(ch)) = 0 Then
            ch = 0
        Else
            If ch = System.Windows.Forms.Keys.Enter Then
                TextBox5.Focus()
            End If
            If ch = 42 Then
                Mensaje(Fecha2.Mensaje)
            End If
        End If
        If ch = 0 Then
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Up/Down arrows step through the ring TextBox1, TextBox2, Fecha1, Fecha2, TextBox5 and wrap
    ''' at both ends. Marking them handled keeps the control from acting on the arrow itself.
    ''' </summary>
    Private Sub TextBox1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox1.KeyDown
        If e.KeyCode = Windows.Forms.Keys.Up Then
            TextBox5.Focus()
            e.Handled = True
        ElseIf e.KeyCode = Windows.Forms.Keys.Down Then
            TextBox2.Focus()
            e.Handled = True
        End If
    End Sub

    Private Sub TextBox2_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox2.KeyDown
        If e.KeyCode = Windows.Forms.Keys.Up Then
            TextBox1.Focus()
            e.Handled = True
        ElseIf e.KeyCode = Windows.Forms.Keys.Down Then
            Fecha1.Focus()
            e.Handled = True
        End If
    End Sub

    Private Sub TextBox5_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox5.KeyDown
        If e.KeyCode = Windows.Forms.Keys.Up Then
            Fecha2.Focus()
            e.Handled = True
        ElseIf e.KeyCode = Windows.Forms.Keys.Down Then
            TextBox1.Focus()
            e.Handled = True
        End If
    End Sub

    Private Sub Fecha1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Fecha1.KeyDown
        If e.KeyCode = Windows.Forms.Keys.Up Then
            TextBox2.Focus()
            e.Handled = True
        ElseIf e.KeyCode = Windows.Forms.Keys.Down Then
            Fecha2.Focus()
            e.Handled = True
        End If
    End Sub

    Private Sub Fecha2_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Fecha2.KeyDown
        If e.KeyCode = Windows.Forms.Keys.Up Then
            Fecha1.Focus()
            e.Handled = True
        ElseIf e.KeyCode = Windows.Forms.Keys.Down Then
            TextBox5.Focus()
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Each code box is checked on leaving through validacion_codigo_tabla_dependiente, which gets
    ''' the processing button, the box and its label. Whatever message it returns is shown.
    ''' </summary>
    Private Sub TextBox1_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox1.Validated
        Mensaje(Principal.funcion.validacion_codigo_tabla_dependiente(cmdProcesar, TextBox1, Label2, "CODSUCURSAL", "SUCURSAL", "DESSUCURSAL", "NUMSUCURSAL", CStr(EmpCodigo)))
    End Sub

    Private Sub TextBox2_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox2.Validated
        Mensaje(Principal.funcion.validacion_codigo_tabla_dependiente(cmdProcesar, TextBox2, Label4, "CODSUCURSAL", "SUCURSAL", "DESSUCURSAL", "NUMSUCURSAL", CStr(EmpCodigo)))
    End Sub

    Private Sub TextBox5_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox5.Validated
        Mensaje(Principal.funcion.validacion_codigo_tabla_dependiente(cmdProcesar, TextBox5, Label14, "CODCENTRO", "CENTROCOSTO", "DESCENTRO", "NUMCENTRO", CStr(EmpCodigo)))
    End Sub

    Private Sub Fecha1_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Fecha1.Validated
        Mensaje(Fecha1.Mensaje)
    End Sub

    Private Sub Fecha2_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Fecha2.Validated
        Mensaje(Fecha2.Mensaje)
        ' An emptied upper date is reset to today, so after validation the upper bound is normally
        ' present.
        If Fecha2.FechaCadena = "" Then
            Fecha2.Text = Today
        End If
    End Sub

    ''' <summary>
    ''' Checks run in order and stop at the first failure, moving focus to the offending field. Only
    ''' the cost center is mandatory.
    ''' </summary>
    Private Function Validaciones() As Boolean
        If TextBox1.Text.Length <> 0 And TextBox2.Text.Length <> 0 Then
            ' Branch numbers compare as text, the same way the NUMSUCURSAL bounds compare in the
            ' SQL. For example, "9" to "10" is rejected because "10" sorts before "9".
            If TextBox2.Text < TextBox1.Text Then
                Mensaje("El hasta no puede ser menor al desde. Favor Verifique....")
                TextBox2.Focus()
                Return False
            End If
        End If

        ' Dates are compared only when both are set. Equal dates pass.
        If Not Fecha1.FechaCadena = "" And Not Fecha2.FechaCadena = "" Then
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
        End If

        Return True
    End Function

    ''' <summary>
    ''' Builds one of three branch clauses, depending on which bounds are filled. For example, "001"
    ''' and "005" give "AND S.NUMSUCURSAL &gt;= '001' AND S.NUMSUCURSAL &lt;= '005' ". Single quotes
    ''' in the text are doubled before being embedded.
    ''' </summary>
    Private Sub ArmarCondicion()
        condicion = ""
        If TextBox1.Text.Length <> 0 And TextBox2.Text.Length <> 0 Then
            condicion = condicion & "AND S.NUMSUCURSAL >= '" & TextBox1.Text.Replace("'", "''") & "' AND S.NUMSUCURSAL <= '" & TextBox2.Text.Replace("'", "''") & "' "
        End If
        If TextBox1.Text.Length <> 0 And TextBox2.Text.Length = 0 Then
            condicion = condicion & "AND S.NUMSUCURSAL >= '" & TextBox1.Text.Replace("'", "''") & "'"
        End If
        If TextBox1.Text.Length = 0 And TextBox2.Text.Length <> 0 Then
            condicion = condicion & "AND S.NUMSUCURSAL <= '" & TextBox2.Text.Replace("'", "''") & "' "
        End If


        ' Date bounds cover whole days: the lower date from 00:00:00 and the upper date through
        ' 23:59:59, each cast to DATETIME on the server.
        If Not Fecha1.FechaCadena = "" And Not Fecha2.FechaCadena = "" Then
            condicion = condicion & " AND I.FECHAINGRESO >= CAST('" & Fecha1.FechaCadena & " 00:00:00 ' AS DATETIME) AND I.FECHAINGRESO <= CAST('" & Fecha2.FechaCadena & " 23:59:59 ' AS DATETIME) "
        End If
        If Not Fecha1.FechaCadena = "" And Fecha2.FechaCadena = "" Then
            condicion = condicion & " AND I.FECHAINGRESO >= CAST('" & Fecha1.FechaCadena & " 00:00:00 ' AS DATETIME) "
        End If
        If Fecha1.FechaCadena = "" And Not Fecha2.FechaCadena = "" Then
            condicion = condicion & " AND I.FECHAINGRESO <= CAST('" & Fecha2.FechaCadena & " 23:59:59 ' AS DATETIME) "
        End If

        codMonedaPrincipal = Principal.funcion.Validar_Tabla("MONEDA1", "CONFIGURACION", "CODEMPRESA", CStr(EmpCodigo), CStr(EmpCodigo))
    End Sub

    ''' <summary>
    ''' Passes the filter, the main currency, the cost center code from TextBox5.Tag (CLng needs a
    ''' numeric Tag), the current branch, the amount decimals, the user and the company.
    ''' </summary>
    Private Sub GenerarAsientos()
        Dim cantidadRegistos As Long
        cantidadRegistos = SentAsientosPer.CobroPrestamoPer(condicion, codMonedaPrincipal, CLng(TextBox5.Tag), SucCodigo, CANDECIMALESIMPORTE, UsuCodigo, EmpCodigo)

        ' A nonzero count resets the form to its defaults through Limpiar. A zero count leaves the
        ' entered filters in place.
        If cantidadRegistos <> 0 Then
            Limpiar()
            Mensaje("Registros generados")
        Else
            Mensaje("No existen registros para generar")
        End If
    End Sub
End Class
End Namespace
