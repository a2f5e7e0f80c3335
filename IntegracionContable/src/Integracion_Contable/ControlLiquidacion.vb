' Lets the user pick a date range, a branch range and an integration status, checks the choices,
' turns them into an SQL condition string and shows a report built from it in a maximized viewer
' window. Load styles the child controls, fills texts and combo items, resets the inputs and
' restores window state and gradient colors from ElriVo.xml, and Closing writes those same
' settings back. Key handlers move focus among the five inputs with Enter and the arrow keys, and
' "*" opens a branch search or shows a date message. cmdMostrar runs Validaciones, then
' ArmarCondicion, which fills the shared condiciones field, then infInforme, which passes that
' field to the report data source.
Imports System.Reflection
Imports System.IO
Imports System.Xml
Imports Funcion
Imports MetroFramework.Forms
Imports MetroFramework.Components
Imports MetroFramework
Imports MetroFramework.Controls
Imports MetroFramework.Drawing
Imports vbWindowsUI
Imports TalnoTec


Namespace Integracion_Contable
Public Class ControlLiquidacion
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Supplies the report data through infControlLiquidacion1 in infInforme.
    ''' </summary>
    Private TalnoTec As New TalnoTec.Informes

    Dim sentFuncion As New Funcion.Funcion
    ''' <summary>
    ''' Hold the gradient color names. Only ColorChanged sets them, and _Closing saves them to
    ''' ElriVo.xml.
    ''' </summary>
    Private Color1 As String
    Private Color2 As String
    ''' <summary>
    ''' Filter text built by ArmarCondicion and read by infInforme, so ArmarCondicion must run first
    ''' for each report.
    ''' </summary>
    Dim condiciones As String = ""
    Dim tipoFecha As String
    Dim canDecimales As Integer

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' Refresh repaints the gradient with the new colors, and the names are kept so _Closing can
    ''' store them. Configuraciones later reads them back with Color.FromName.
    ''' </summary>
    Private Sub ColorChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TopLeftColor.ColorChanged, BottomRightColor.ColorChanged
        Me.Refresh()
        Color1 = TopLeftColor.Color.Name.ToString
        Color2 = BottomRightColor.Color.Name.ToString
    End Sub

    ''' <summary>
    ''' Paints the whole client area with a diagonal gradient from TopLeftColor to BottomRightColor.
    ''' The empty Catch drops painting errors, such as the exception LinearGradientBrush throws for
    ''' a zero-size rectangle when the form is minimized, so the form keeps running.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)
        Dim br As System.Drawing.Brush = Nothing
        Try
            br = New System.Drawing.Drawing2D.LinearGradientBrush(Me.ClientRectangle, TopLeftColor.Color, BottomRightColor.Color, System.Drawing.Drawing2D.LinearGradientMode.ForwardDiagonal)
            e.Graphics.FillRectangle(br, Me.ClientRectangle)
        Catch
        Finally
            If Not br Is Nothing Then
                br.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' The gradient depends on ClientRectangle, so a resize needs a full repaint or the old
    ''' gradient stays in place.
    ''' </summary>
    Private Sub ControlLiquidacion_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize

        Me.Refresh()

    End Sub


    ''' <summary>
    ''' Reads ElriVo.xml from the folder of the running assembly and scans the add elements under
    ''' configuration/Usuario. A key equal to the form name picks the window state ("1" means
    ''' maximized, any other value means normal), and the keys with Color1 and Color2 appended set
    ''' the two gradient colors. A missing file or section throws here.
    ''' </summary>
    Public Sub Configuraciones()

        Dim ElriVoXML As New FileInfo(Path.GetDirectoryName((System.Reflection.Assembly.GetExecutingAssembly.Location)) & "\ElriVo.xml")
        Dim ElriVoXMLDoc As New XmlDocument
        ElriVoXMLDoc.Load(ElriVoXML.FullName)


        For Each hijoNode As Xml.XmlNode In ElriVoXMLDoc("configuration")("Usuario")
            If hijoNode.Name = "add" Then
                If hijoNode.Attributes.GetNamedItem("key").Value = Me.Name Then
                    If hijoNode.Attributes.GetNamedItem("value").Value = "1" Then
                        Me.WindowState = FormWindowState.Maximized
                    Else
                        Me.WindowState = FormWindowState.Normal
                    End If
                End If

                If hijoNode.Attributes.GetNamedItem("key").Value = Me.Name & "Color1" Then
                    Me.TopLeftColor.Color = Color.FromName(hijoNode.Attributes.GetNamedItem("value").Value.ToString)
                End If

                If hijoNode.Attributes.GetNamedItem("key").Value = Me.Name & "Color2" Then
                    Me.BottomRightColor.Color = Color.FromName(hijoNode.Attributes.GetNamedItem("value").Value.ToString)
                End If

            End If
        Next
    End Sub


    ''' <summary>
    ''' Texto must run before Limpiar, because Limpiar sets SelectedIndex = 0 on FlatComboBox1, and
    ''' that combo only has items once Texto has added them. Configuraciones runs last so the saved
    ''' window state and colors override the designer defaults.
    ''' </summary>
    Private Sub ControlLiquidacion_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        AsignarEventos(Me)
        Texto()
        Limpiar()
        Configuraciones()
        cmdMostrar.Focus()
    End Sub

    ''' <summary>
    ''' Mirrors Configuraciones: it updates only the add entries that already exist for this form's
    ''' window state and two colors, then saves the file. Missing keys are not created.
    ''' </summary>
    Private Sub _Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing

        Dim ElriVoXML As New FileInfo(Path.GetDirectoryName((System.Reflection.Assembly.GetExecutingAssembly.Location)) & "\ElriVo.xml")
        Dim ElriVoXMLDoc As New XmlDocument
        ElriVoXMLDoc.Load(ElriVoXML.FullName)

        For Each hijoNode As Xml.XmlNode In ElriVoXMLDoc("configuration")("Usuario")
            If hijoNode.Name = "add" Then
                If hijoNode.Attributes.GetNamedItem("key").Value = Me.Name Then
                    If Me.WindowState = FormWindowState.Maximized Then
                        hijoNode.Attributes.GetNamedItem("value").Value = "1"
                    Else
                        hijoNode.Attributes.GetNamedItem("value").Value = "0"
                    End If
                End If

                If hijoNode.Attributes.GetNamedItem("key").Value = Me.Name & "Color1" Then
                    hijoNode.Attributes.GetNamedItem("value").Value = Color1
                End If

                If hijoNode.Attributes.GetNamedItem("key").Value = Me.Name & "Color2" Then
                    hijoNode.Attributes.GetNamedItem("value").Value = Color2
                End If

            End If
        Next

        ElriVoXMLDoc.Save(ElriVoXML.FullName)

    End Sub

    ''' <summary>
    ''' Styles only the direct children of the given control. It does not recurse, so controls
    ''' nested inside a GroupBox keep their designer font and color. Matching uses the exact runtime
    ''' type name, so a derived control with another name is not styled. It also hooks Salir to each
    ''' child's KeyPress.
    ''' </summary>
    Private Sub AsignarEventos(ByVal elControl As System.Windows.Forms.Control)

        Dim sentFuncion As New Funcion.Funcion 'Clase de CsFunciones
        Dim elControlHijo As Windows.Forms.Control

        'TAMANO1 = TAMANO DE LA LETRA PARA TEXTBOX Y RADIOBOTON
        'TAMANO2 = TAMANO DE LA LETRA PARA LABELS Y GROUPBOX
        'TAMANO3 = TAMANO DE LA LETRA PARA LOS BOTONES
        'TAMANO4 = TAMANO DE LA LETRA PARA CHECKBOX

        Dim FuenteTamano1 As Single = TAMANO1 + 0.25
        ' Each size is the shared global setting plus a quarter point. Per the comments above,
        ' TAMANO1 is used for text boxes and check boxes, TAMANO2 for labels and group boxes, and
        ' TAMANO3 for buttons.
        Dim FuenteTamano2 As Single = TAMANO2 + 0.25
        Dim FuenteTamano3 As Single = TAMANO3 + 0.25
        Dim FuenteTamano4 As Single = TAMANO4 + 0.25

        For Each elControlHijo In elControl.Controls

            AddHandler elControlHijo.KeyPress, AddressOf Salir

            'TEXTBOX,RADIOBUTTON,FLATCOMBOBOX,CHECKEDLISTBOX
            If (elControlHijo.GetType().Name = "TextBox") Or (elControlHijo.GetType().Name = "RadioButton") Or (elControlHijo.GetType().Name = "TxtConta") Or (elControlHijo.GetType().Name = "FlatComboBox") Or (elControlHijo.GetType().Name = "CheckedListBox") Or (elControlHijo.GetType().Name = "TxtMoneda") Then
                elControlHijo.Font = New Font("Microsoft Sans Serif", FuenteTamano1, FontStyle.Regular, GraphicsUnit.Point, CType(0, Byte))
                ' Each group gets its color from its CONCOLOR setting, split into red, green and
                ' blue parts by the Funcion helpers.
                elControlHijo.ForeColor = Color.FromArgb(sentFuncion.ColorRed(CONCOLOR1), sentFuncion.ColorGreen(CONCOLOR1), sentFuncion.ColorBlue(CONCOLOR1))
            End If

            'LABEL,GROUPBOX
            If (elControlHijo.GetType().Name = "Label") Or (elControlHijo.GetType().Name = "GroupBox") Then
                elControlHijo.Font = New Font("Microsoft Sans Serif", FuenteTamano2, FontStyle.Regular, GraphicsUnit.Point, CType(0, Byte))
                elControlHijo.ForeColor = Color.FromArgb(sentFuncion.ColorRed(CONCOLOR2), sentFuncion.ColorGreen(CONCOLOR2), sentFuncion.ColorBlue(CONCOLOR2))
            End If

            'CHECKBOX
            If (elControlHijo.GetType().Name = "CheckBox") Then
                elControlHijo.Font = New Font("Microsoft Sans Serif", FuenteTamano1, FontStyle.Regular, GraphicsUnit.Point, CType(0, Byte))
                elControlHijo.ForeColor = Color.FromArgb(sentFuncion.ColorRed(CONCOLOR4), sentFuncion.ColorGreen(CONCOLOR4), sentFuncion.ColorBlue(CONCOLOR4))
            End If

            'BOTON
            If (elControlHijo.GetType().Name = "Button") Then
                elControlHijo.Font = New Font("Microsoft Sans Serif", FuenteTamano3, FontStyle.Regular, GraphicsUnit.Point, CType(0, Byte))
                elControlHijo.ForeColor = Color.FromArgb(sentFuncion.ColorRed(CONCOLOR3), sentFuncion.ColorGreen(CONCOLOR3), sentFuncion.ColorBlue(CONCOLOR3))
            End If

        Next

    End Sub
    ''' <summary>
    ''' Escape (27) in any child control closes the form, which also runs _Closing and saves the
    ''' settings.
    ''' </summary>
    Private Sub Salir(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)

        Dim Keyascii As Short = CShort(Asc(e.KeyChar))
        If Keyascii = 27 Then Me.Close()
    End Sub

    ''' <summary>
    ''' The text "0" means there is nothing to show and is skipped. Any other text appears in an
    ''' auto-hiding, fading popup.
    ''' </summary>
    Public Sub Mensaje(ByVal mensaje_desplegar As String)

        If mensaje_desplegar <> "0" Then
            Me.WinPopup2.WinPopupTitulo = "ElriVo"
            Me.WinPopup2.WinPopupMensaje = mensaje_desplegar
            Me.WinPopup2.WinPopupAutoHide = True
            Me.WinPopup2.WinPopupGosthSpeed = 25
            Me.WinPopup2.WinPopupAutoShow = True
            Me.WinPopup2.WinPopupGosth = True
        End If
    End Sub
    Private Sub Texto()

        Label1.Text = "Desde Fecha"
        Label2.Text = "Hasta Fecha"
        Label3.Text = "Desde Sucursal" + "*"
        Label4.Text = "Hasta Sucursal" + "*"
        ' The item order matters: FlatComboBox1_SelectedIndexChanged maps index 0, 1 and 2 to
        ' these three entries.
        FlatComboBox1.Items.Add("Todos")
        FlatComboBox1.Items.Add("Integrada")
        FlatComboBox1.Items.Add("No Integrada")

        ToolTip1.SetToolTip(cmdMostrar, "Muestra el Informe")
        ToolTip1.SetToolTip(cmdLimpiar, "Limpia todos los criterios de seleccion")

    End Sub
    ''' <summary>
    ''' Sets FlatComboBox1.Tag to "" explicitly because setting SelectedIndex to 0 raises no change
    ''' event when the index is already 0. Without this, a stale integration filter could remain.
    ''' Fecha2 defaults to today's date and Fecha1 to empty.
    ''' </summary>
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
        FlatComboBox1.SelectedIndex = 0

    End Sub


    ''' <summary>
    ''' Characters not found in StringCadena are discarded by marking the key handled. Enter moves
    ''' focus forward, and "*" shows the control's own date message.
    ''' </summary>
    Private Sub Fecha1_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Fecha1.KeyPress
        Dim Keyascii As Short = CShort(Asc(e.KeyChar))

        If InStr(StringCadena, Chr(Keyascii)) = 0 Then
            Keyascii = 0
        Else
            If Keyascii = 13 Then Fecha2.Focus()
            If Keyascii = 42 Then Mensaje(Fecha1.Mensaje)
        End If
        If Keyascii = 0 Then
            e.Handled = True
        End If

    End Sub
    Private Sub Fecha2_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Fecha2.KeyPress
        Dim Keyascii As Short = CShort(Asc(e.KeyChar))

        If InStr(StringCadena, Chr(Keyascii)) = 0 Then
            Keyascii = 0
        Else
            If Keyascii = 13 Then FlatComboBox1.Focus()
            If Keyascii = 42 Then Mensaje(Fecha2.Mensaje)
        End If
        If Keyascii = 0 Then
            e.Handled = True
        End If

    End Sub

    ''' <summary>
    ''' Besides the StringCadena filter and Enter moving focus to TextBox4, "*" opens the branch
    ''' search. Campo_clave_tablas is then read back: 0 clears the field, and any other value puts
    ''' the key in Tag, the branch number in Text and the description in Label8. Keyascii is set to
    ''' 0 afterwards so the "*" itself is never typed.
    ''' </summary>
    Private Sub TextBox3_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox3.KeyPress

        Dim Keyascii As Short = CShort(Asc(e.KeyChar))

        If InStr(StringCadena, Chr(Keyascii)) = 0 Then
            Keyascii = 0
        Else
            If Keyascii = 13 Then TextBox4.Focus()
            If Keyascii = 42 Then
                MdBuscador.Buscar_Tabla("SUCURSAL", "DESSUCURSAL", "CODSUCURSAL", "NUMSUCURSAL", "Buscar Sucursal", "", "", "", "", "", "", "", "", "", "", "", "")

                If Campo_clave_tablas = 0 Then
                    TextBox3.Tag = 0
                    TextBox3.Text = ""
                    Label8.Text = ""
                Else
                    TextBox3.Tag = Campo_clave_tablas
                    TextBox3.Text = funcion.Descripcion_Tabla("NUMSUCURSAL", "SUCURSAL", "CODSUCURSAL", Campo_clave_tablas, EmpCodigo)
                    Label8.Text = funcion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", Campo_clave_tablas, EmpCodigo)
                End If
                Keyascii = 0
            End If
        End If
        If Keyascii = 0 Then
            e.Handled = True
        End If
    End Sub
    ''' <summary>
    ''' Same as TextBox3_KeyPress, but for the upper branch bound. Enter wraps focus back to Fecha1.
    ''' </summary>
    Private Sub TextBox4_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox4.KeyPress

        Dim Keyascii As Short = CShort(Asc(e.KeyChar))

        If InStr(StringCadena, Chr(Keyascii)) = 0 Then
            Keyascii = 0
        Else
            If Keyascii = 13 Then Fecha1.Focus()
            If Keyascii = 42 Then
                MdBuscador.Buscar_Tabla("SUCURSAL", "DESSUCURSAL", "CODSUCURSAL", "NUMSUCURSAL", "Buscar Sucursal", "", "", "", "", "", "", "", "", "", "", "", "")

                If Campo_clave_tablas = 0 Then
                    TextBox4.Tag = 0
                    TextBox4.Text = ""
                    Label9.Text = ""
                Else
                    TextBox4.Tag = Campo_clave_tablas
                    TextBox4.Text = funcion.Descripcion_Tabla("NUMSUCURSAL", "SUCURSAL", "CODSUCURSAL", Campo_clave_tablas, EmpCodigo)
                    Label9.Text = funcion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", Campo_clave_tablas, EmpCodigo)
                End If

                Keyascii = 0
            End If
        End If
        If Keyascii = 0 Then
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Enter jumps to cmdMostrar so the report can be launched from the keyboard. Other keys reach
    ''' the combo unchanged.
    ''' </summary>
    Private Sub FlatComboBox1_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles FlatComboBox1.KeyPress

        Dim Keyascii As Short = CShort(Asc(e.KeyChar))

        If Keyascii = 13 Then cmdMostrar.Focus()
        If Keyascii = 0 Then
            e.Handled = True
        End If
    End Sub


    ''' <summary>
    ''' Up and Down move through a fixed cycle: Fecha1, Fecha2, FlatComboBox1, TextBox3, TextBox4,
    ''' then back to Fecha1. The other KeyDown handlers below follow the same ring.
    ''' </summary>
    Private Sub TextBox3_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox3.KeyDown
        Select Case e.KeyCode
            Case Keys.Up
                FlatComboBox1.Focus()
            Case Keys.Down
                TextBox4.Focus()
        End Select
    End Sub
    Private Sub TextBox4_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox4.KeyDown
        Select Case e.KeyCode
            Case Keys.Up
                TextBox3.Focus()
            Case Keys.Down
                Fecha1.Focus()
        End Select
    End Sub
    Private Sub FlatComboBox1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles FlatComboBox1.KeyDown
        Select Case e.KeyCode
            Case Keys.Up
                Fecha2.Focus()
            Case Keys.Down
                TextBox3.Focus()
        End Select
    End Sub
    Private Sub Fecha1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Fecha1.KeyDown
        Select Case e.KeyCode
            Case Keys.Up
                TextBox4.Focus()
            Case Keys.Down
                Fecha2.Focus()
        End Select
    End Sub
    Private Sub Fecha2_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Fecha2.KeyDown
        Select Case e.KeyCode
            Case Keys.Up
                Fecha1.Focus()
            Case Keys.Down
                FlatComboBox1.Focus()
        End Select
    End Sub


    Private Sub Fecha1_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Fecha1.Validated
        Mensaje(Fecha1.Mensaje)
    End Sub
    ''' <summary>
    ''' An empty upper date is replaced with today, so the report always has an end date unless the
    ''' field is cleared again.
    ''' </summary>
    Private Sub Fecha2_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Fecha2.Validated
        Mensaje(Fecha2.Mensaje)
        If Fecha2.FechaCadena = "" Then Fecha2.Text = Today
    End Sub
    ''' <summary>
    ''' Turns the typed branch number into its key through Validar_Tabla. A result of 0 is treated
    ''' as undefined and clears the description. An empty field only clears the label and leaves the
    ''' old Tag in place.
    ''' </summary>
    Private Sub TextBox3_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox3.Validated
        If TextBox3.Text.Trim = "" Then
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
        If TextBox4.Text.Trim = "" Then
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
    Private Sub cmdMostrar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdMostrar.Click
        If Validaciones() Then
            ArmarCondicion()
            infInforme()
        End If
    End Sub

    ''' <summary>
    ''' The branch bounds are compared as text, matching the quoted string comparison in
    ''' ArmarCondicion. For example, "10" sorts before "9", so 9 to 10 is rejected. Dates are
    ''' compared as dates only when both are filled in. On failure, focus goes to the upper bound.
    ''' </summary>
    Private Function Validaciones() As Boolean
        If TextBox3.Text.Trim.Length <> 0 And TextBox4.Text.Trim.Length <> 0 Then
            If TextBox3.Text.Trim > TextBox4.Text.Trim Then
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
    ''' Turns the AppPath result into the folder of the DsBalance.xsd schema. For example,
    ''' "C:\App\bin" ends in "bin", so four characters (the separator plus "bin") are cut, giving
    ''' "C:\App", which then becomes "C:\App\DsBalance.xsd".
    ''' </summary>
    Private Sub infInforme()
        Dim appPath As String
        Dim Ivpos As New Funcion.Sistema
        appPath = Ivpos.AppPath(False)
        Try
            Dim chequeo As String

            chequeo = appPath.Substring(appPath.Length - 3, 3)

            If chequeo = "bin" Then
                appPath = appPath.Substring(0, appPath.Length - 4)
            End If

        Finally
        End Try

        reporte = New Reportes.infControlLiquidacion
        appPath = appPath & "\DsBalance.xsd"
        Dim verInfor As New VerInformes
        verInfor.MyCrystalReportViewer1.DisplayGroupTree = verInfor.MyCrystalReportViewer1.DisplayGroupTree
        ' The report data comes from the raw branch texts, the date strings, the two description
        ' labels and the condiciones text built just before.
        reporte.SetDataSource(Me.TalnoTec.infControlLiquidacion1(appPath, EmpCodigo, EmpDescripcion, Me.TextBox3.Text, Me.TextBox4.Text, Fecha1.FechaCadena, Fecha2.FechaCadena, Me.Label8.Text, Me.Label9.Text, condiciones))
        verInfor.MyCrystalReportViewer1.ReportSource = reporte
        verInfor.WindowState = FormWindowState.Maximized
        verInfor.Show()

    End Sub

    ''' <summary>
    ''' Each part begins with " AND " so it can follow other conditions. A missing bound simply
    ''' leaves that side open. For example, TextBox3 = "01" with TextBox4 empty gives " AND
    ''' S.NUMSUCURSAL &gt;= '01' ". Single quotes in branch texts are doubled to stay inside the SQL
    ''' literal. The date parts use pc.FECHAdesde in the same way, and the integration filter in
    ''' FlatComboBox1.Tag is appended last.
    ''' </summary>
    Public Sub ArmarCondicion()
        condiciones = ""
        If TextBox3.Text.Trim.Length <> 0 And TextBox4.Text.Trim.Length <> 0 Then
            condiciones = condiciones + " AND S.NUMSUCURSAL >= '" & TextBox3.Text.Trim.Replace("'", "''") & "' AND S.NUMSUCURSAL <= '" & TextBox4.Text.Trim.Replace("'", "''") & "' "
        End If
        If TextBox3.Text.Trim.Length <> 0 And TextBox4.Text.Trim.Length = 0 Then
            condiciones = condiciones + " AND S.NUMSUCURSAL >= '" & TextBox3.Text.Trim.Replace("'", "''") & "' "
        End If
        If TextBox3.Text.Trim.Length = 0 And TextBox4.Text.Trim.Length <> 0 Then
            condiciones = condiciones + " AND S.NUMSUCURSAL <= '" & TextBox4.Text.Trim.Replace("'", "''") & "' "
        End If

        If Fecha1.FechaCadena <> "" And Fecha2.FechaCadena <> "" Then
            condiciones = condiciones + " AND pc.FECHAdesde BETWEEN CAST('" & Fecha1.FechaCadena & "' AS DATETIME) AND CAST('" & Fecha2.FechaCadena & "' AS DATETIME) "
        End If
        If Fecha1.FechaCadena <> "" And Fecha2.FechaCadena = "" Then
            condiciones = condiciones + " AND pc.FECHadesde >= CAST('" & Fecha1.FechaCadena & "' AS DATETIME) "
        End If
        If Fecha1.FechaCadena = "" And Fecha2.FechaCadena <> "" Then
            condiciones = condiciones + " AND pc.FECHAdesde <= CAST('" & Fecha2.FechaCadena & "' AS DATETIME) "
        End If
        condiciones = condiciones & FlatComboBox1.Tag
    End Sub
    ''' <summary>
    ''' Stores the SQL for the chosen status in Tag. Index 1 keeps the closings whose PC.CODCIERRE
    ''' appears in either the CODCIERRESUELDOLIQ or the CODCIERRESUELDO column of MOVIASIENTOMOVI.
    ''' Index 2 keeps only those found in neither column. Index 0 adds no filter.
    ''' </summary>
    Private Sub FlatComboBox1_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles FlatComboBox1.SelectedIndexChanged
        Select Case FlatComboBox1.SelectedIndex
            Case 0

                FlatComboBox1.Tag = ""
            Case 1
                FlatComboBox1.Tag = " AND ((SELECT COUNT(MA.CODCIERRESUELDOLIQ) FROM MOVIASIENTOMOVI MA WHERE MA.CODCIERRESUELDOLIQ = PC.CODCIERRE) > 0 OR (SELECT COUNT(MA.CODCIERRESUELDO) FROM MOVIASIENTOMOVI MA WHERE MA.CODCIERRESUELDO = PC.CODCIERRE) > 0 )"

            Case 2
                FlatComboBox1.Tag = " AND ((SELECT COUNT(MA.CODCIERRESUELDOLIQ) FROM MOVIASIENTOMOVI MA WHERE MA.CODCIERRESUELDOLIQ = PC.CODCIERRE) = 0 AND (SELECT COUNT(MA.CODCIERRESUELDO) FROM MOVIASIENTOMOVI MA WHERE MA.CODCIERRESUELDO = PC.CODCIERRE) = 0 )"

        End Select
    End Sub

End Class
End Namespace
