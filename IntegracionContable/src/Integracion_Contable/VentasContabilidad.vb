' Shows a filter screen for a sales report. It collects a branch range, a date range and two combo
' choices, turns them into an SQL condition string, and passes it with the raw inputs to
' TalnoTec.infVentasContabilidad, whose result goes to MostrarInforme. On load it styles the
' form's direct child controls, fills the combos, clears the fields and applies the window state
' and gradient colors read from ElriVo.xml; on closing it writes them back to the same file.
' Keyboard handlers filter characters, move focus in fixed cycles, open a branch lookup with '*'
' and close the form with Esc. The condiciones field is shared: ArmarCondicion fills it and
' infVentasContabilidad reads it, so the Mostrar click validates, then builds the condition, then
' runs the report.
Imports System.Drawing.Drawing2D
Imports System.ComponentModel
Imports System.IO
Imports System.Reflection
Imports System.Xml

Namespace Integracion_Contable
Partial Public Class VentasContabilidad
    Inherits System.Windows.Forms.Form

#Region " Código generado por el Diseñador de Windows Forms "

    ''' <summary>
    ''' Produces the report data that infVentasContabilidad hands to MostrarInforme; one instance
    ''' lives as long as the form.
    ''' </summary>
    Dim TalnoTec As New TalnoTec.Informes
    ''' <summary>
    ''' Used by the Validated handlers to turn a typed branch number into its key and description.
    ''' </summary>
    Dim sentFuncion As New Funcion.Funcion
    ''' <summary>
    ''' Color1 and Color2 hold the gradient color names captured in ColorChanged; the Closing
    ''' handler writes them back to ElriVo.xml.
    ''' </summary>
    Dim Color1 As String
    Dim Color2 As String
    ''' <summary>
    ''' SQL fragment rebuilt by ArmarCondicion and read by infVentasContabilidad; it stays empty
    ''' when no filter is set.
    ''' </summary>
    Dim condiciones As String = ""
    Dim tipoFecha As String
    Dim canDecimales As Integer

    Public Sub New()
        MyBase.New()

        'El Diseñador de Windows Forms requiere esta llamada.
        InitializeComponent()

        'Agregar cualquier inicialización después de la llamada a InitializeComponent()

    End Sub

#End Region


    ''' <summary>
    ''' Runs when either gradient picker changes. It repaints the background at once and records the
    ''' new color names so they can be saved on close.
    ''' </summary>
    Private Sub ColorChanged(ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles TopLeftColor.ColorChanged, BottomRightColor.ColorChanged

        Me.Refresh()

        'color de fondo del formulario
        Color1 = TopLeftColor.Color.Name.ToString
        Color2 = BottomRightColor.Color.Name.ToString

    End Sub

    ''' <summary>
    ''' Paints a diagonal gradient from TopLeftColor to BottomRightColor over the whole client area
    ''' instead of the plain back color. A zero-size client area, as when minimized, makes the brush
    ''' constructor throw; the empty Catch then skips painting, and Finally disposes the brush only
    ''' if one was created.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)
        Dim Brush As Brush
        Try
            Brush = New LinearGradientBrush(Me.ClientRectangle, TopLeftColor.Color, _
                BottomRightColor.Color, LinearGradientMode.ForwardDiagonal)

            e.Graphics.FillRectangle(Brush, Me.ClientRectangle)
        Catch
        Finally
            ' Brush is still Nothing when the constructor threw, hence the check before Dispose.
            If Not Brush Is Nothing Then
                Brush.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' The gradient is computed from ClientRectangle, so the whole form is repainted on every size
    ''' change; otherwise parts of the old gradient could remain.
    ''' </summary>
    Private Sub VentasContabilidad_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        Me.Refresh()
    End Sub
    ''' <summary>
    ''' Reads ElriVo.xml beside the executing assembly; the file and the configuration/Usuario node
    ''' must exist or Load throws. Only "add" entries with the matching keys are used. A value of
    ''' "1" maximizes, and any other value gives a normal window.
    ''' </summary>
    Public Sub Configuraciones()
        Dim thisAssembly As Assembly

        thisAssembly = System.Reflection.Assembly.GetExecutingAssembly()

        Dim strAppDir As String
        strAppDir = thisAssembly.Location
        Dim strCarpetaApp As String

        strCarpetaApp = Path.GetDirectoryName(strAppDir)
        ' The file is looked up in the running assembly's folder, not in the current directory.
        Dim CurrentConfig As FileInfo = New FileInfo(strCarpetaApp & "\ElriVo.xml")
        Dim CurrDoc As XmlDocument = New XmlDocument

        'Cargar el XmlDocument
        CurrDoc.Load(CurrentConfig.FullName)

        Dim MiHijo As XmlNode

        ' Every add element is tested against all three keys. An add node without a key or value
        ' attribute makes GetNamedItem return Nothing, and the .Value access then throws.
        For Each MiHijo In CurrDoc("configuration")("Usuario")
            If MiHijo.Name = "add" Then
                If MiHijo.Attributes.GetNamedItem("key").Value = "VentasContabilidad" Then
                    If MiHijo.Attributes.GetNamedItem("value").Value = "1" Then
                        WindowState = FormWindowState.Maximized
                    Else
                        WindowState = FormWindowState.Normal
                    End If
                End If
                If MiHijo.Attributes.GetNamedItem("key").Value = "VentasContabilidadColor1" Then
                    TopLeftColor.Color = Color.FromName(MiHijo.Attributes.GetNamedItem("value").Value.ToString)
                End If
                If MiHijo.Attributes.GetNamedItem("key").Value = "VentasContabilidadColor2" Then
                    BottomRightColor.Color = Color.FromName(MiHijo.Attributes.GetNamedItem("value").Value.ToString)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Order matters: Texto must fill the combo items before Limpiar sets SelectedIndex to 0, which
    ''' needs at least one item. Configuraciones runs last so the saved window state and colors
    ''' override the designer defaults.
    ''' </summary>
    Private Sub VentasContabilidad_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        AsignarEventos(Me)
        Texto()
        Limpiar()

        Configuraciones()

        cmdMostrar.Focus()

    End Sub
    ''' <summary>
    ''' Mirrors Configuraciones: it reloads ElriVo.xml, overwrites the value of the three matching
    ''' entries and saves the file. Entries that are absent are not created, so a missing key is
    ''' never persisted.
    ''' </summary>
    Private Sub VentasContabilidad_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        Dim thisAssembly As Assembly

        thisAssembly = System.Reflection.Assembly.GetExecutingAssembly()

        Dim strAppDir As String
        strAppDir = thisAssembly.Location
        Dim strCarpetaApp As String

        strCarpetaApp = Path.GetDirectoryName(strAppDir)
        Dim CurrentConfig As FileInfo = New FileInfo(strCarpetaApp & "\ElriVo.xml")
        Dim CurrDoc As XmlDocument = New XmlDocument

        'Cargar el XmlDocument
        CurrDoc.Load(CurrentConfig.FullName)

        Dim MiHijo As XmlNode

        For Each MiHijo In CurrDoc("configuration")("Usuario")
            If MiHijo.Name = "add" Then
                If MiHijo.Attributes.GetNamedItem("key").Value = "VentasContabilidad" Then
                    ' Minimized counts as not maximized, so it is stored as "0" and the form
                    ' reopens Normal.
                    If Me.WindowState = FormWindowState.Maximized Then
                        MiHijo.Attributes.GetNamedItem("value").Value = "1"
                    Else
                        MiHijo.Attributes.GetNamedItem("value").Value = "0"
                    End If
                End If
                If MiHijo.Attributes.GetNamedItem("key").Value = "VentasContabilidadColor1" Then
                    MiHijo.Attributes.GetNamedItem("value").Value = Color1
                End If
                If MiHijo.Attributes.GetNamedItem("key").Value = "VentasContabilidadColor2" Then
                    MiHijo.Attributes.GetNamedItem("value").Value = Color2
                End If
            End If
        Next
        ' Save rewrites the file in place; an exception here escapes the Closing handler.
        CurrDoc.Save(CurrentConfig.FullName)

    End Sub
    ''' <summary>
    ''' Styles only the direct children of elControl (Load passes Me), so controls nested inside
    ''' containers keep their designer font and color. Types are matched by exact runtime class
    ''' name, so a subclass with a different name is skipped.
    ''' </summary>
    Private Sub AsignarEventos(ByVal elControl As System.Windows.Forms.Control)
        Dim Sentencia As New Funcion.Funcion

        Dim mTamano1 As Single
        Dim mTamano2 As Single
        Dim mTamano3 As Single
        Dim mTamano4 As Single

        ' Each base size gets a quarter point added; for example, a TAMANO1 of 8 gives an 8.25 pt
        ' font.
        mTamano1 = TAMANO1 + 0.25
        mTamano2 = TAMANO2 + 0.25
        mTamano3 = TAMANO3 + 0.25
        mTamano4 = TAMANO4 + 0.25

        For Each Ctrl As Control In elControl.Controls
            ' Every direct child, styled or not, gets Salir, so Esc closes the form from any of
            ' them alongside the handlers wired with Handles.
            AddHandler Ctrl.KeyPress, AddressOf Salir
            If Ctrl.GetType.Name = "TextBox" Or Ctrl.GetType.Name = "RadioButton" Or Ctrl.GetType.Name = "TxtConta" _
            Or Ctrl.GetType.Name = "FlatComboBox" Or Ctrl.GetType.Name = "CheckedListBox" Or _
            Ctrl.GetType.Name = "TxtMoneda" Then
                Ctrl.Font = New System.Drawing.Font("Microsoft Sans Serif", mTamano1, _
                    System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))

                ' Each channel returned by Sentencia.ColorRed, ColorGreen and ColorBlue is
                ' narrowed to Byte, so a value outside 0 to 255 throws OverflowException.
                Ctrl.ForeColor = System.Drawing.Color.FromArgb(CType( _
                        Sentencia.ColorRed(CONCOLOR1), Byte), _
                        CType(Sentencia.ColorGreen(CONCOLOR1), Byte), _
                        CType(Sentencia.ColorBlue(CONCOLOR1), Byte))
            End If
            ' Labels and group boxes use the second size with CONCOLOR2, check boxes the first
            ' size with CONCOLOR4, and buttons the third size with CONCOLOR3.
            If Ctrl.GetType.Name = "Label" Or Ctrl.GetType.Name = "GroupBox" Then
                Ctrl.Font = New System.Drawing.Font("Microsoft Sans Serif", mTamano2, _
                                    System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
                Ctrl.ForeColor = System.Drawing.Color.FromArgb(CType( _
                        Sentencia.ColorRed(CONCOLOR2), Byte), _
                        CType(Sentencia.ColorGreen(CONCOLOR2), Byte), _
                        CType(Sentencia.ColorBlue(CONCOLOR2), Byte))

            End If
            If Ctrl.GetType.Name = "CheckBox" Then
                Ctrl.Font = New System.Drawing.Font("Microsoft Sans Serif", mTamano1, _
                                      System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
                Ctrl.ForeColor = System.Drawing.Color.FromArgb(CType( _
                        Sentencia.ColorRed(CONCOLOR4), Byte), _
                        CType(Sentencia.ColorGreen(CONCOLOR4), Byte), _
                        CType(Sentencia.ColorBlue(CONCOLOR4), Byte))
            End If
            If Ctrl.GetType.Name = "Button" Then
                Ctrl.Font = New System.Drawing.Font("Microsoft Sans Serif", mTamano3, _
                                  System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
                Ctrl.ForeColor = System.Drawing.Color.FromArgb(CType( _
                        Sentencia.ColorRed(CONCOLOR3), Byte), _
                        CType(Sentencia.ColorGreen(CONCOLOR3), Byte), _
                        CType(Sentencia.ColorBlue(CONCOLOR3), Byte))
            End If
        Next
    End Sub
    ''' <summary>
    ''' Closes on Esc (ASCII 27); Close raises the Closing event, which saves the window settings.
    ''' </summary>
    Private Sub Salir(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)
        Dim KeyAscii As Int16 = CShort(Asc(e.KeyChar))
        If KeyAscii = 27 Then
            Me.Close()
        End If
    End Sub
    ''' <summary>
    ''' The string "0" is ignored, so the Fecha handlers can pass their Mensaje property without
    ''' checking it. Any other text is set as the WinPopup2 message, along with its title and
    ''' display properties.
    ''' </summary>
    Public Sub Mensaje(ByVal mensaje_desplegar As String)
        If mensaje_desplegar <> "0" Then
            WinPopup2.WinPopupTitulo = "ElriVo"
            WinPopup2.WinPopupMensaje = mensaje_desplegar
            WinPopup2.WinPopupAutoHide = True
            WinPopup2.WinPopupGosthSpeed = 25
            WinPopup2.WinPopupAutoShow = True
            WinPopup2.WinPopupGosth = True
        End If
    End Sub
    ''' <summary>
    ''' The order of the combo items defines the SelectedIndex values that the SelectedIndexChanged
    ''' handlers map to SQL fragments, so adding or reordering items must be matched there. Running
    ''' this twice would duplicate the items.
    ''' </summary>
    Private Sub Texto()
        Label1.Text = "Desde Fecha"
        Label2.Text = "Hasta Fecha"
        Label3.Text = "Desde Sucursal*"
        Label4.Text = "Hasta Sucursal*"

        FlatComboBox1.Items.Add("Todos")
        FlatComboBox1.Items.Add("Integrada")
        FlatComboBox1.Items.Add("No Integrada")

        FlatComboBox2.Items.Add("Todos")
        FlatComboBox2.Items.Add("Clientes")
        FlatComboBox2.Items.Add("Stock")

        ToolTip1.SetToolTip(cmdMostrar, "Muestra el Informe")
        ToolTip1.SetToolTip(cmdLimpiar, "Limpia todos los criterios de seleccion")
    End Sub
    Private Sub Limpiar()
        Fecha1.Text = ""
        Fecha1.ResetText()
        Fecha2.ResetText()
        Fecha2.Text = Now.ToShortDateString
        TextBox3.Text = ""
        TextBox4.Text = ""
        Label8.Text = ""
        Label9.Text = ""

        FlatComboBox1.Tag = ""
        FlatComboBox2.Tag = ""

        FlatComboBox1.SelectedIndex = 0
        FlatComboBox2.SelectedIndex = 0

    End Sub
    ''' <summary>
    ''' Characters not found in StringCadena are swallowed by setting e.Handled. Enter moves to
    ''' Fecha2, and '*' (42) shows the control's current Mensaje.
    ''' </summary>
    Private Sub Fecha1_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Fecha1.KeyPress
        Dim KeyAscii As Int16 = CShort(Asc(e.KeyChar))
        If InStr(StringCadena, Chr(KeyAscii)) = 0 Then
            KeyAscii = 0
        Else
            If KeyAscii = 13 Then
                Fecha2.Focus()
            End If
            If KeyAscii = 42 Then
                Mensaje(Fecha1.Mensaje)
            End If
        End If
        If KeyAscii = 0 Then
            e.Handled = True
        End If
    End Sub
    ''' <summary>
    ''' Same filter as Fecha1. Enter continues the chain Fecha1, Fecha2, FlatComboBox1,
    ''' FlatComboBox2, cmdMostrar.
    ''' </summary>
    Private Sub Fecha2_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Fecha2.KeyPress
        Dim KeyAscii As Int16 = CShort(Asc(e.KeyChar))
        If InStr(StringCadena, Chr(KeyAscii)) = 0 Then
            KeyAscii = 0
        Else
            If KeyAscii = 13 Then
                FlatComboBox1.Focus()
            End If
            If KeyAscii = 42 Then
                Mensaje(Fecha2.Mensaje)
            End If
        End If
        If KeyAscii = 0 Then
            e.Handled = True
        End If
    End Sub
    ''' <summary>
    ''' '*' opens the SUCURSAL lookup, and the code then reads the shared Campo_clave_tablas as the
    ''' chosen key. A value of 0 is treated as nothing chosen and clears the box, its Tag and
    ''' Label8. Enter moves on to TextBox4.
    ''' </summary>
    Private Sub TextBox3_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox3.KeyPress
        Dim KeyAscii As Int16 = CShort(Asc(e.KeyChar))
        If InStr(StringCadena, Chr(KeyAscii)) = 0 Then
            KeyAscii = 0
        Else
            If KeyAscii = 13 Then
                TextBox4.Focus()
            End If
            If KeyAscii = 42 Then
                MdBuscador.Buscar_Tabla("SUCURSAL", _
                        "DESSUCURSAL", "CODSUCURSAL", "NUMSUCURSAL", "Buscar Sucursal", "", _
                        "", "", "", "", "", "", "", "", "", "", "")

                If Campo_clave_tablas = 0 Then
                    TextBox3.Tag = 0
                    TextBox3.Text = ""
                    Label8.Text = ""
                Else
                    TextBox3.Tag = Campo_clave_tablas
                    ' The box shows the branch number (NUMSUCURSAL) while Tag keeps the
                    ' CODSUCURSAL key, the same pair TextBox3_Validated produces from a typed
                    ' number.
                    TextBox3.Text = Principal.funcion.Descripcion_Tabla("NUMSUCURSAL", "SUCURSAL", "CODSUCURSAL", Campo_clave_tablas, EmpCodigo)
                    Label8.Text = Principal.funcion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", Campo_clave_tablas, EmpCodigo)
                End If

                ' Zeroing KeyAscii marks the '*' as handled so it is not typed into the box.
                KeyAscii = 0
            End If
        End If
        If KeyAscii = 0 Then
            e.Handled = True
        End If
    End Sub
    ''' <summary>
    ''' Same lookup as TextBox3 but fills TextBox4 and Label9; Enter wraps around to Fecha1.
    ''' </summary>
    Private Sub TextBox4_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox4.KeyPress
        Dim KeyAscii As Int16 = CShort(Asc(e.KeyChar))
        If InStr(StringCadena, Chr(KeyAscii)) = 0 Then
            KeyAscii = 0
        Else
            If KeyAscii = 13 Then
                Fecha1.Focus()
            End If
            If KeyAscii = 42 Then
                MdBuscador.Buscar_Tabla("SUCURSAL", _
                        "DESSUCURSAL", "CODSUCURSAL", "NUMSUCURSAL", "Buscar Sucursal", "", _
                        "", "", "", "", "", "", "", "", "", "", "")

                If Campo_clave_tablas = 0 Then
                    TextBox4.Tag = 0
                    TextBox4.Text = ""
                    Label9.Text = ""
                Else
                    TextBox4.Tag = Campo_clave_tablas
                    TextBox4.Text = Principal.funcion.Descripcion_Tabla("NUMSUCURSAL", "SUCURSAL", "CODSUCURSAL", Campo_clave_tablas, EmpCodigo)
                    Label9.Text = Principal.funcion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", Campo_clave_tablas, EmpCodigo)
                End If

                KeyAscii = 0
            End If
        End If
        If KeyAscii = 0 Then
            e.Handled = True
        End If
    End Sub
    ''' <summary>
    ''' Only Enter is acted on here, moving to FlatComboBox2; other keys reach the combo unchanged.
    ''' </summary>
    Private Sub FlatComboBox1_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) _
    Handles FlatComboBox1.KeyPress
        Dim KeyAscii As Int16 = CShort(Asc(e.KeyChar))
        If KeyAscii = 13 Then
            FlatComboBox2.Focus()
        End If
        If KeyAscii = 0 Then
            e.Handled = True
        End If
    End Sub
    Private Sub FlatComboBox2_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) _
    Handles FlatComboBox2.KeyPress
        Dim KeyAscii As Int16 = CShort(Asc(e.KeyChar))
        If KeyAscii = 13 Then
            cmdMostrar.Focus()
        End If
        If KeyAscii = 0 Then
            e.Handled = True
        End If
    End Sub
    ''' <summary>
    ''' Up and Down move through a ring of six fields: Fecha1, Fecha2, FlatComboBox1, FlatComboBox2,
    ''' TextBox3, TextBox4 and back to Fecha1. Each KeyDown handler links one field to its two
    ''' neighbours, so changing the order means editing both neighbouring handlers.
    ''' </summary>
    Private Sub TextBox1_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Fecha1.KeyDown
        Select Case e.KeyCode
            Case Keys.Up
                TextBox4.Focus()
            Case Keys.Down
                Fecha2.Focus()
        End Select
    End Sub
    Private Sub TextBox2_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Fecha2.KeyDown
        Select Case e.KeyCode
            Case Keys.Up
                Fecha1.Focus()
            Case Keys.Down
                FlatComboBox1.Focus()
        End Select
    End Sub
    Private Sub TextBox3_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox3.KeyDown
        Select Case e.KeyCode
            Case Keys.Up
                FlatComboBox2.Focus()
            Case Keys.Down
                TextBox4.Focus()
        End Select
    End Sub
    Private Sub TextBox4_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox4.KeyDown
        Select Case e.KeyCode
            Case Keys.Up
                TextBox3.Focus()
            Case Keys.Down
                Fecha1.Focus()
        End Select
    End Sub
    Private Sub FlatComboBox1_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) _
    Handles FlatComboBox1.KeyDown
        Select Case e.KeyCode
            Case Keys.Up
                Fecha2.Focus()
            Case Keys.Down
                FlatComboBox2.Focus()
        End Select
    End Sub
    Private Sub FlatComboBox2_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) _
    Handles FlatComboBox2.KeyDown
        Select Case e.KeyCode
            Case Keys.Up
                FlatComboBox1.Focus()
            Case Keys.Down
                TextBox3.Focus()
        End Select
    End Sub

    ''' <summary>
    ''' Validated fires after focus has left, so any message held by the date control is shown at
    ''' that point.
    ''' </summary>
    Private Sub Fecha1_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Fecha1.Validated
        Mensaje(Fecha1.Mensaje)
    End Sub
    Private Sub Fecha2_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Fecha2.Validated
        Mensaje(Fecha2.Mensaje)
        ' An empty end date is refilled with today, keeping an upper date bound in place; Fecha1
        ' may stay empty.
        If Fecha2.FechaCadena = "" Then
            Fecha2.Text = Today
        End If
    End Sub
    ''' <summary>
    ''' A typed branch number is resolved to its CODSUCURSAL key in Tag, and 0 from Validar_Tabla is
    ''' treated as not found. ArmarCondicion filters on the text, not on Tag, so Tag only drives the
    ''' description label.
    ''' </summary>
    Private Sub TextBox3_Validated(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextBox3.Validated
        If TextBox3.Text.Trim() = "" Then
            Label8.Text = ""
        Else
            TextBox3.Tag = sentFuncion.Validar_Tabla("CODSUCURSAL", "SUCURSAL", "NUMSUCURSAL", TextBox3.Text, EmpCodigo)
            If TextBox3.Tag = 0 Then
                Mensaje("Sucursal no está definida")
                Label8.Text = ""
            Else
                Label8.Text = sentFuncion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", TextBox3.Tag, EmpCodigo)
            End If
        End If
    End Sub
    Private Sub TextBox4_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox4.Validated
        If TextBox4.Text.Trim() = "" Then
            Label9.Text = ""
        Else
            TextBox4.Tag = sentFuncion.Validar_Tabla("CODSUCURSAL", "SUCURSAL", "NUMSUCURSAL", TextBox4.Text, EmpCodigo)
            If TextBox4.Tag = 0 Then
                Mensaje("Sucursal no está definida")
                Label9.Text = ""
            Else
                Label9.Text = sentFuncion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", TextBox4.Tag, EmpCodigo)
            End If
        End If
    End Sub
    Private Sub cmdLimpiar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdLimpiar.Click
        Limpiar()
    End Sub
    ''' <summary>
    ''' Validaciones must pass before ArmarCondicion rebuilds condiciones, which
    ''' infVentasContabilidad then reads. On failure, condiciones keeps its previous value and no
    ''' report is shown.
    ''' </summary>
    Private Sub cmdMostrar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdMostrar.Click

        If Validaciones() Then
            ArmarCondicion()
            infVentasContabilidad()
        End If

    End Sub
    ''' <summary>
    ''' Calcula las ventas del filtro con TalnoTec y las muestra en el visor de informes.
    ''' </summary>
    Private Sub infVentasContabilidad()
        Dim sistema As New Funcion.Sistema
        ' Besides condiciones, the DsBalance.xsd path from the application folder, the raw branch
        ' numbers, the date strings and both description labels are passed, so TalnoTec receives
        ' both the bounds and the SQL fragment.
        MostrarInforme(New Reportes.infVentasContabilidad, TalnoTec.infVentasContabilidad(sistema.AppPath(False) & "\DsBalance.xsd", EmpCodigo, EmpDescripcion, TextBox3.Text, TextBox4.Text, Fecha1.FechaCadena, Fecha2.FechaCadena, Label8.Text, Label9.Text, condiciones))
    End Sub
    ''' <summary>
    ''' Checks a range only when both ends are filled. Branch numbers are compared as strings, not
    ''' numerically, and dates through FechaDate. Equal ends pass, so a single-day or single-branch
    ''' range is allowed. On failure, focus moves to the 'to' field.
    ''' </summary>
    Private Function Validaciones() As Boolean

        If TextBox3.Text.Trim().Length <> 0 And TextBox4.Text.Trim().Length <> 0 Then
            If TextBox3.Text.Trim() > TextBox4.Text.Trim Then
                Mensaje("El Hasta no puede ser menor al desde. Favor Verifique....")
                TextBox4.Focus()
                Return False
            End If
        End If

        If Fecha1.FechaCadena <> "" And Fecha2.FechaCadena <> "" Then
            If Fecha2.FechaDate < Fecha1.FechaDate Then
                Mensaje("La fecha hasta debe ser mayor a la fecha desde")
                Fecha2.Focus()
                Return False
            End If
        End If

        Return True

    End Function
    ''' <summary>
    ''' Each fragment starts with AND and ends with a space so fragments can be joined, and single
    ''' quotes in branch numbers are doubled for SQL literals. For example, TextBox3 "001" with
    ''' TextBox4 blank gives "AND S.NUMSUCURSAL &gt;= '001' ".
    ''' </summary>
    Public Sub ArmarCondicion()

        condiciones = ""

        If TextBox3.Text.Trim().Length <> 0 And TextBox4.Text.Trim().Length <> 0 Then
            condiciones = condiciones & "AND S.NUMSUCURSAL >= '" & TextBox3.Text.Trim().Replace("'", "''") & "' AND S.NUMSUCURSAL <= '" & TextBox4.Text.Trim().Replace("'", "''") & "' "
        End If
        If TextBox3.Text.Trim().Length <> 0 And TextBox4.Text.Trim().Length = 0 Then
            condiciones = condiciones & "AND S.NUMSUCURSAL >= '" & TextBox3.Text.Trim().Replace("'", "''") & "' "
        End If
        If TextBox3.Text.Trim().Length = 0 And TextBox4.Text.Trim().Length <> 0 Then
            condiciones = condiciones & "AND S.NUMSUCURSAL <= '" & TextBox4.Text.Trim().Replace("'", "''") & "' "
        End If

        ' Two dates use BETWEEN, which includes both ends; one date gives a one-sided bound; no
        ' dates add nothing. The date strings are inserted as FechaCadena returns them and
        ' converted by CAST in the database.
        If Fecha1.FechaCadena <> "" And Fecha2.FechaCadena <> "" Then
            condiciones = condiciones & "AND V.FECHAVENTA BETWEEN CAST('" & Fecha1.FechaCadena & "' AS DATETIME) AND CAST('" & Fecha2.FechaCadena & "' AS DATETIME) "
        End If
        If Fecha1.FechaCadena <> "" And Fecha2.FechaCadena = "" Then
            condiciones = condiciones & "AND V.FECHAVENTA >= CAST('" & Fecha1.FechaCadena & "' AS DATETIME) "
        End If
        If Fecha1.FechaCadena = "" And Fecha2.FechaCadena <> "" Then
            condiciones = condiciones & "AND V.FECHAVENTA <= CAST('" & Fecha2.FechaCadena & "' AS DATETIME) "
        End If

        ' The combo fragments stored by the SelectedIndexChanged handlers are appended last,
        ' FlatComboBox1's before FlatComboBox2's.
        condiciones = condiciones & FlatComboBox1.Tag
        condiciones = condiciones & FlatComboBox2.Tag

    End Sub
    ''' <summary>
    ''' Stores the SQL fragment for the chosen item in Tag. Index 1 keeps sales that have at least
    ''' one CONVENTAS row with the same CODVENTA, index 2 keeps those with none, and index 0 adds no
    ''' filter. Any other index, such as -1, leaves Tag unchanged.
    ''' </summary>
    Private Sub FlatComboBox1_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles FlatComboBox1.SelectedIndexChanged
        Select Case FlatComboBox1.SelectedIndex
            Case 0
                ' todos
                FlatComboBox1.Tag = ""
            Case 1
                'integrada
                FlatComboBox1.Tag = "AND (SELECT COUNT(CV.CODVENTA) FROM CONVENTAS CV WHERE CV.CODVENTA = V.CODVENTA) > 0"
            Case 2
                'no integradas
                FlatComboBox1.Tag = "AND (SELECT COUNT(CV.CODVENTA) FROM CONVENTAS CV WHERE CV.CODVENTA = V.CODVENTA) = 0"
        End Select
    End Sub
    ''' <summary>
    ''' Index 1 keeps sales whose ESTADO is 5, index 2 keeps all other ESTADO values, and index 0
    ''' adds no filter.
    ''' </summary>
    Private Sub FlatComboBox2_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles FlatComboBox2.SelectedIndexChanged
        Select Case FlatComboBox2.SelectedIndex
            Case 0
                ' todos
                FlatComboBox2.Tag = ""
            Case 1
                'clientes
                FlatComboBox2.Tag = "AND V.ESTADO = 5 "
            Case 2
                'stock
                FlatComboBox2.Tag = "AND V.ESTADO <> 5 "
        End Select
    End Sub

End Class
End Namespace
