' Collects a branch range, a date range and a posting filter, checks them, and turns them into a
' chain of SQL AND clauses that TalnoTec.Informes uses, together with the raw inputs, to fill a
' Crystal report shown in a VerInformes window. Load wires keyboard handling and fonts, fills
' texts and defaults, then applies saved window and colour settings, which _Closing writes back to
' the same XML entries. Enter advances between fields, the arrow keys cycle them, '*' shows a date
' control's message or opens a branch lookup, and Escape closes. The branch boxes hold the number
' as text and the looked-up code in Tag.
Imports System.Reflection
Namespace Integracion_Contable
''' <summary>
''' Selection form for the payroll settlement control report. Branch bounds, dates and the posting
''' state become a SQL fragment in condiciones; window state and gradient colours are kept in
''' ElriVo.xml next to the assembly.
''' </summary>
Public Class ControlLiquidacion2
    ''' <summary>
    ''' Builds the report's data set in infInforme from the schema path, the company, the raw inputs
    ''' and condiciones.
    ''' </summary>
    Dim TalnoTec As New TalnoTec.Informes
    ''' <summary>
    ''' Branch lookups in the Validated handlers go through this instance.
    ''' </summary>
    Dim sentFuncion As New Funcion.Funcion
    ''' <summary>
    ''' Color1 and Color2 hold the colour names that _Closing writes to ElriVo.xml; only
    ''' ColorChanged assigns them.
    ''' </summary>
    Dim Color1 As String
    Dim Color2 As String
    ''' <summary>
    ''' Accumulated AND clauses, rebuilt from scratch by ArmarCondicion on every Mostrar click.
    ''' </summary>
    Dim condiciones As String = ""
    Dim tipoFecha As String
    Dim canDecimales As Integer

    ''' <summary>
    ''' Both gradient pickers share this handler: Refresh repaints the background with the new
    ''' colours, and the names are kept for _Closing to save.
    ''' </summary>
    Private Sub ColorChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TopLeftColor.ColorChanged, BottomRightColor.ColorChanged
        MyBase.Refresh()
        Me.Color1 = TopLeftColor.Color.Name.ToString()
        Me.Color2 = BottomRightColor.Color.Name.ToString()
    End Sub
    ''' <summary>
    ''' Replaces the default background with a diagonal gradient across the whole client area,
    ''' running from TopLeftColor in the top-left corner to BottomRightColor in the bottom-right;
    ''' the brush is disposed in Finally whether or not the fill succeeds.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)
        Dim LGBrush As Brush
        ' Crear un gradiente.
        Try
            LGBrush = New System.Drawing.Drawing2D.LinearGradientBrush( _
                                Me.ClientRectangle, _
                                TopLeftColor.Color, _
                                BottomRightColor.Color, _
                                System.Drawing.Drawing2D.LinearGradientMode.ForwardDiagonal)
            ' Pintar el degradado
            e.Graphics.FillRectangle(LGBrush, Me.ClientRectangle)
        Catch
        Finally
            If Not LGBrush Is Nothing Then
                LGBrush.Dispose()
            End If
        End Try

    End Sub
    ''' <summary>
    ''' The gradient is sized from ClientRectangle, so a resize must repaint it in full.
    ''' </summary>
    Private Sub ControlLiquidacion2_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        MyBase.Refresh()
    End Sub
    ''' <summary>
    ''' Reads ElriVo.xml from the folder of the running assembly and scans the add entries under
    ''' configuration/Usuario. The entry keyed with the form name sets the window state ("1" is
    ''' maximized, any other value is normal). Keys Name &amp; "Color1" and Name &amp; "Color2" give
    ''' the gradient colours by name through Color.FromName. Keys belonging to other forms are
    ''' ignored.
    ''' </summary>
    Sub Configuraciones()
        Dim Ensamblado As Assembly = Reflection.Assembly.GetExecutingAssembly()
        Dim MyFileInfo As System.IO.FileInfo
        Dim XmlNodo As Xml.XmlNode
        Dim StringPath As String = Ensamblado.Location
        MyFileInfo = New System.IO.FileInfo(System.IO.Path.GetDirectoryName(StringPath) & "\ElriVo.xml")
        Dim MyXmlDoc As Xml.XmlDocument = New Xml.XmlDocument
        MyXmlDoc.Load(MyFileInfo.FullName)
        For Each XmlNodo In MyXmlDoc("configuration")("Usuario")
            If XmlNodo.Name = "add" Then
                If XmlNodo.Attributes.GetNamedItem("key").Value = Me.Name Then
                    If XmlNodo.Attributes.GetNamedItem("value").Value = "1" Then
                        Me.WindowState = FormWindowState.Maximized
                    Else
                        Me.WindowState = FormWindowState.Normal
                    End If
                End If
                If XmlNodo.Attributes.GetNamedItem("key").Value = Me.Name & "Color1" Then
                    Me.TopLeftColor.Color = System.Drawing.Color.FromName(XmlNodo.Attributes.GetNamedItem("value").Value.ToString())
                End If
                If XmlNodo.Attributes.GetNamedItem("key").Value = Me.Name & "Color2" Then
                    Me.BottomRightColor.Color = System.Drawing.Color.FromName(XmlNodo.Attributes.GetNamedItem("value").Value.ToString())
                End If

            End If
        Next
    End Sub
    ''' <summary>
    ''' The order matters: Texto fills the combo before Limpiar selects index 0 in it, which needs
    ''' an item to exist. Configuraciones runs last, so the saved window state and colours replace
    ''' whatever the designer set.
    ''' </summary>
    Private Sub ControlLiquidacion2_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        AsignarEventos(Me)
        Texto()
        Limpiar()
        Configuraciones()
        Me.cmdMostrar.Focus()


    End Sub

    ''' <summary>
    ''' Mirrors Configuraciones: it loads the same file, updates only those add entries whose keys
    ''' already exist for this form, and saves the file. No entry is created, so if a key is
    ''' missing, that setting is not stored.
    ''' </summary>
    Private Sub _Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        Dim Ensamblado As Assembly = Reflection.Assembly.GetExecutingAssembly()
        Dim MyFileInfo As IO.FileInfo
        Dim XmlNodo As Xml.XmlNode
        Dim StringPath As String = Ensamblado.Location
        MyFileInfo = New IO.FileInfo(IO.Path.GetDirectoryName(StringPath) & "\ElriVo.xml")
        Dim MyXmlDoc As Xml.XmlDocument = New Xml.XmlDocument
        MyXmlDoc.Load(MyFileInfo.FullName)
        For Each XmlNodo In MyXmlDoc("configuration")("Usuario")
            If XmlNodo.Name = "add" Then
                If XmlNodo.Attributes.GetNamedItem("key").Value = Me.Name Then
                    If Me.WindowState = FormWindowState.Maximized Then
                        XmlNodo.Attributes.GetNamedItem("value").Value = "1"
                    Else
                        XmlNodo.Attributes.GetNamedItem("value").Value = "0"
                    End If
                End If
                If XmlNodo.Attributes.GetNamedItem("key").Value = Me.Name & "Color1" Then
                    XmlNodo.Attributes.GetNamedItem("value").Value = Color1
                End If
                If XmlNodo.Attributes.GetNamedItem("key").Value = Me.Name & "Color2" Then
                    XmlNodo.Attributes.GetNamedItem("value").Value = Color2
                End If
            End If
        Next
        MyXmlDoc.Save(MyFileInfo.FullName)
    End Sub
    ''' <summary>
    ''' Restyles the direct children of elControl and hooks Salir to their KeyPress. It does not
    ''' recurse, so controls nested inside a GroupBox or another container get neither. Types are
    ''' matched by exact runtime type name, so a derived class with a different name is left
    ''' unchanged.
    ''' </summary>
    Private Sub AsignarEventos(ByVal elControl As System.Windows.Forms.Control)
        Dim Funciones As New Funcion.Funcion
        Dim TamanoLetra1, TamanoLetra2, TamanoLetra3, TamanoLetra4 As Single
        Dim Cajita As Windows.Forms.Control
        ' Font sizes are the global TAMANO values plus a quarter point; for example, 8 becomes
        ' 8.25.
        TamanoLetra1 = TAMANO1 + 0.25
        TamanoLetra2 = TAMANO2 + 0.25
        TamanoLetra3 = TAMANO3 + 0.25
        TamanoLetra4 = TAMANO4 + 0.25

        For Each Cajita In elControl.Controls

            AddHandler Cajita.KeyPress, AddressOf Salir

            ' Input controls get the first size and CONCOLOR1, which the Funcion helpers split
            ' into red, green and blue bytes.
            If Cajita.GetType.Name = "TextBox" Or Cajita.GetType.Name = "RadioButton" Or Cajita.GetType.Name = "TxtConta" Or Cajita.GetType.Name = "FlatComboBox" Or Cajita.GetType.Name = "CheckedListBox" Or Cajita.GetType.Name = "TxtMoneda" Then
                Cajita.Font = New System.Drawing.Font("Microsoft Sans Serif", TamanoLetra1, FontStyle.Regular, System.Drawing.GraphicsUnit.Point, 0)
                Cajita.ForeColor = System.Drawing.Color.FromArgb(CType(Funciones.ColorRed(CONCOLOR1), System.Byte), CType(Funciones.ColorGreen(CONCOLOR1), System.Byte), CType(Funciones.ColorBlue(CONCOLOR1), System.Byte))
            End If

            ' Labels and group boxes use the second size and CONCOLOR2.
            If Cajita.GetType.Name = "Label" Or Cajita.GetType.Name = "GroupBox" Then
                Cajita.Font = New System.Drawing.Font("Microsoft Sans Serif", TamanoLetra2, FontStyle.Regular, System.Drawing.GraphicsUnit.Point, 0)
                Cajita.ForeColor = System.Drawing.Color.FromArgb(CType(Funciones.ColorRed(CONCOLOR2), System.Byte), CType(Funciones.ColorGreen(CONCOLOR2), System.Byte), CType(Funciones.ColorBlue(CONCOLOR2), System.Byte))
            End If
            ' Check boxes share the input size but take CONCOLOR4.
            If Cajita.GetType.Name = "CheckBox" Then
                Cajita.Font = New System.Drawing.Font("Microsoft Sans Serif", TamanoLetra1, FontStyle.Regular, System.Drawing.GraphicsUnit.Point, 0)
                Cajita.ForeColor = System.Drawing.Color.FromArgb(CType(Funciones.ColorRed(CONCOLOR4), System.Byte), CType(Funciones.ColorGreen(CONCOLOR4), System.Byte), CType(Funciones.ColorBlue(CONCOLOR4), System.Byte))
            End If

            ' Buttons get the third size and CONCOLOR3.
            If Cajita.GetType.Name = "Button" Then
                Cajita.Font = New System.Drawing.Font("Microsoft Sans Serif", TamanoLetra3, FontStyle.Regular, System.Drawing.GraphicsUnit.Point, 0)
                Cajita.ForeColor = System.Drawing.Color.FromArgb(CType(Funciones.ColorRed(CONCOLOR3), System.Byte), CType(Funciones.ColorGreen(CONCOLOR3), System.Byte), CType(Funciones.ColorBlue(CONCOLOR3), System.Byte))
            End If

        Next

    End Sub
    ''' <summary>
    ''' Escape (27), pressed in any control wired by AsignarEventos, closes the form; closing runs
    ''' _Closing, which saves the settings.
    ''' </summary>
    Private Sub Salir(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)
        Dim KeyAscii As Short = CShort(Asc(e.KeyChar))
        If KeyAscii = 27 Then
            Me.Close()
        End If
    End Sub
    ''' <summary>
    ''' Shows the text in the auto-hiding WinPopup2 balloon. A text of exactly "0" shows nothing,
    ''' which is why Fecha1.Mensaje and Fecha2.Mensaje can be passed straight through.
    ''' </summary>
    Sub Mensaje(ByVal mensaje_desplegar As String)

        If mensaje_desplegar <> "0" Then
            With WinPopup2
                .WinPopupTitulo = "ElriVo"
                .WinPopupMensaje = mensaje_desplegar
                .WinPopupAutoHide = True
                .WinPopupGosthSpeed = 25
                .WinPopupAutoShow = True
                .WinPopupGosth = True
            End With

        End If

    End Sub
    ''' <summary>
    ''' The three items must be added in this order, because FlatComboBox1_SelectedIndexChanged maps
    ''' index 0 to no filter, 1 to posted and 2 to not posted.
    ''' </summary>
    Private Sub Texto()
        Label1.Text = "Desde Fecha"
        Label2.Text = "Hasta Fecha"
        Label3.Text = "Desde Sucursal*"
        Label4.Text = "Hasta Sucursal*"
        FlatComboBox1.Items().Add("Todos")
        FlatComboBox1.Items().Add("Integrada")
        FlatComboBox1.Items().Add("No Integrada")

        ToolTip1.SetToolTip(cmdMostrar, "Muestra el Informe")
        ToolTip1.SetToolTip(cmdLimpiar, "Limpia todos los criterios de seleccion")

    End Sub
    Private Sub Limpiar()
        Fecha1.Text = ""
        Fecha1.ResetText()
        Fecha2.ResetText()
        Fecha2.Text = Now.ToShortDateString()

        TextBox3.Text = ""
        TextBox4.Text = ""

        Label8.Text = ""
        Label9.Text = ""


        ' Tag is cleared explicitly because setting SelectedIndex to 0 raises no
        ' SelectedIndexChanged when the index is already 0.
        FlatComboBox1.Tag = ""
        FlatComboBox1.SelectedIndex = 0

    End Sub
    ''' <summary>
    ''' Only characters found in StringCadena reach the box; any other character is swallowed by
    ''' setting Handled. Among the allowed characters, Enter moves to Fecha2 and '*' (42) shows the
    ''' control's message, so both characters must be present in StringCadena for this to work.
    ''' </summary>
    Private Sub Fecha1_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Fecha1.KeyPress
        Dim AsciiCopy As Short = CShort(Asc(e.KeyChar))
        If CBool(InStr(StringCadena, CStr(Chr(AsciiCopy)), CompareMethod.Binary)) = False Then
            AsciiCopy = 0
        Else
            If AsciiCopy = 13 Then
                Fecha2.Focus()
            End If
            If AsciiCopy = 42 Then
                Mensaje(Fecha1.Mensaje)
            End If
        End If
        If AsciiCopy = 0 Then
            e.Handled = True
        End If
    End Sub
    ''' <summary>
    ''' Uses the same filter as Fecha1_KeyPress; here Enter moves to the posting combo.
    ''' </summary>
    Private Sub Fecha2_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Fecha2.KeyPress
        Dim AsciiCopy As Short = CShort(Asc(e.KeyChar))
        If CBool(InStr(StringCadena, CStr(Chr(AsciiCopy)), CompareMethod.Binary)) = False Then
            AsciiCopy = 0
        Else
            If AsciiCopy = 13 Then
                FlatComboBox1.Focus()
            End If
            If AsciiCopy = 42 Then
                Mensaje(Fecha2.Mensaje)
            End If
        End If
        If AsciiCopy = 0 Then
            e.Handled = True
        End If

    End Sub
    ''' <summary>
    ''' '*' opens the branch search. A campo_clave_tablas value of 0 means nothing was picked and
    ''' clears the box. Otherwise Tag gets the key, the box gets the branch number and Label8 gets
    ''' the description. The '*' is then swallowed so it never lands in the text.
    ''' </summary>
    Private Sub TextBox3_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox3.KeyPress
        Dim AsciiCopy As Short = CShort(Asc(e.KeyChar))
        If CBool(InStr(StringCadena, CStr(Chr(AsciiCopy)), CompareMethod.Binary)) = False Then
            AsciiCopy = 0
        Else
            If AsciiCopy = 13 Then
                TextBox4.Focus()
            End If
            If AsciiCopy = 42 Then

                buscar_tabla("SUCURSAL", "DESSUCURSAL", "CODSUCURSAL", "NUMSUCURSAL", "Buscar Sucursal", "", "", "", "", "", "", "", "", "", "", "", "")
                If campo_clave_tablas = 0 Then
                    TextBox3.Tag = 0
                    TextBox3.Text = ""
                    Label8.Text = ""
                Else
                    TextBox3.Tag = campo_clave_tablas
                    TextBox3.Text = funcion.Descripcion_Tabla("NUMSUCURSAL", "SUCURSAL", "CODSUCURSAL", campo_clave_tablas, EmpCodigo)
                    Label8.Text = funcion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", campo_clave_tablas, EmpCodigo)
                End If
                AsciiCopy = 0
            End If
        End If
        If AsciiCopy = 0 Then
            e.Handled = True
        End If
    End Sub
    ''' <summary>
    ''' Works like TextBox3_KeyPress for the upper branch bound and Label9; Enter wraps around to
    ''' Fecha1.
    ''' </summary>
    Private Sub TextBox4_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox4.KeyPress
        Dim AsciiCopy As Short = CShort(Asc(e.KeyChar))
        If CBool(InStr(StringCadena, CStr(Chr(AsciiCopy)), CompareMethod.Binary)) = False Then
            AsciiCopy = 0
        Else
            If AsciiCopy = 13 Then
                Fecha1.Focus()
            End If
            If AsciiCopy = 42 Then

                buscar_tabla("SUCURSAL", "DESSUCURSAL", "CODSUCURSAL", "NUMSUCURSAL", "Buscar Sucursal", "", "", "", "", "", "", "", "", "", "", "", "")
                If campo_clave_tablas = 0 Then
                    TextBox4.Tag = 0
                    TextBox4.Text = ""
                    Label9.Text = ""
                Else
                    TextBox4.Tag = campo_clave_tablas
                    TextBox4.Text = funcion.Descripcion_Tabla("NUMSUCURSAL", "SUCURSAL", "CODSUCURSAL", campo_clave_tablas, EmpCodigo)
                    Label9.Text = funcion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", campo_clave_tablas, EmpCodigo)
                End If
                AsciiCopy = 0
            End If
        End If
        If AsciiCopy = 0 Then
            e.Handled = True
        End If
    End Sub


    ''' <summary>
    ''' Enter moves to the Mostrar button; AsciiCopy is 0 only for a NUL character.
    ''' </summary>
    Private Sub FlatComboBox1_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles FlatComboBox1.KeyPress
        Dim AsciiCopy As Short = CShort(Asc(e.KeyChar))
        If AsciiCopy = 13 Then
            Me.cmdMostrar.Focus()
        End If
        If AsciiCopy = 0 Then
            e.Handled = True
        End If
    End Sub
    ''' <summary>
    ''' The arrow-key handlers form one ring. Down goes Fecha1, Fecha2, FlatComboBox1, TextBox3,
    ''' TextBox4 and back to Fecha1; Up walks the same ring backwards.
    ''' </summary>
    Private Sub TextBox3_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox3.KeyDown
        Select Case e.KeyCode
            Case Windows.Forms.Keys.Up
                FlatComboBox1.Focus()
            Case Windows.Forms.Keys.Down
                TextBox4.Focus()
        End Select
    End Sub
    Private Sub TextBox4_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox4.KeyDown
        Select Case e.KeyCode
            Case Windows.Forms.Keys.Up
                TextBox3.Focus()
            Case Windows.Forms.Keys.Down
                Fecha1.Focus()
        End Select
    End Sub
    Private Sub FlatComboBox1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles FlatComboBox1.KeyDown
        Select Case e.KeyCode
            Case Windows.Forms.Keys.Up
                Fecha2.Focus()
            Case Windows.Forms.Keys.Down
                TextBox3.Focus()
        End Select
    End Sub
    Private Sub Fecha1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Fecha1.KeyDown
        Select Case e.KeyCode
            Case Windows.Forms.Keys.Up
                TextBox4.Focus()
            Case Windows.Forms.Keys.Down
                Fecha2.Focus()
        End Select
    End Sub
    Private Sub Fecha2_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Fecha2.KeyDown
        Select Case e.KeyCode
            Case Windows.Forms.Keys.Up
                Fecha1.Focus()
            Case Windows.Forms.Keys.Down
                FlatComboBox1.Focus()
        End Select
    End Sub
    Private Sub Fecha1_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Fecha1.Validated
        Mensaje(Fecha1.Mensaje)
    End Sub
    ''' <summary>
    ''' An empty end date is refilled with today, so leaving the field blank still bounds the range.
    ''' </summary>
    Private Sub Fecha2_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Fecha2.Validated
        Mensaje(Fecha2.Mensaje)
        If Fecha2.FechaCadena = "" Then
            Fecha2.Text = Today
        End If
    End Sub
    ''' <summary>
    ''' Looks up the branch code for the typed number; a Validar_Tabla result of 0 means no match
    ''' and clears only the description. The typed text stays, and it is still what ArmarCondicion
    ''' filters on.
    ''' </summary>
    Private Sub TextBox3_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox3.Validated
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
    ''' <summary>
    ''' Runs the same check for the upper bound and fills Label9.
    ''' </summary>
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
    ''' ArmarCondicion must run before infInforme, which reads condiciones; when the checks fail,
    ''' nothing is rebuilt.
    ''' </summary>
    Private Sub cmdMostrar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdMostrar.Click

        If Validaciones() Then
            ArmarCondicion()
            infInforme()
        Else
            Exit Sub
        End If

    End Sub

    ''' <summary>
    ''' Each check applies only when both ends are filled. Branch numbers are compared as text, one
    ''' character at a time: with '10' and '9', '1' is compared with '9' first. Equal dates pass;
    ''' the end date must not fall before the start date.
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
    ''' Locates DsBalance.xsd next to the application and builds the data with TalnoTec from the
    ''' criteria and condiciones. It then binds that data to a new infControlLiquidacion2 report and
    ''' shows it non-modally in a maximized VerInformes window.
    ''' </summary>
    Private Sub infInforme()
        Dim local As New Funcion.Sistema
        Dim Path As String = local.AppPath(False)

        Dim Base As VerInformes

        Try
            ' When the application path ends in "bin", the last four characters (the separator and
            ' bin) are cut, so the schema is looked for one folder up: X\bin becomes X, giving
            ' X\DsBalance.xsd.
            Dim Carpeta As String = Path.Substring(Path.Length - 3, 3)
            If Carpeta = "bin" Then
                Path = Path.Substring(0, Path.Length - 4)
            End If

        Finally

        End Try

        reporte = New Reportes.infControlLiquidacion2
        Path = Path + "\DsBalance.xsd"

        Base = New VerInformes
        Base.MyCrystalReportViewer1.DisplayGroupTree = Base.MyCrystalReportViewer1.DisplayGroupTree

        ' The raw box texts, the date strings and the description labels are passed along with
        ' condiciones.
        reporte.SetDataSource(TalnoTec.infControlLiquidacion2(Path, EmpCodigo, EmpDescripcion, TextBox3.Text, TextBox4.Text, Fecha1.FechaCadena, Fecha2.FechaCadena, Label8.Text, Label9.Text, condiciones))
        Base.MyCrystalReportViewer1.ReportSource = reporte

        Base.WindowState = FormWindowState.Maximized

        Base.Show()

    End Sub
    Public Sub ArmarCondicion()
        condiciones = ""

        If TextBox3.Text.Trim.Length <> 0 And TextBox4.Text.Trim.Length <> 0 Then
            condiciones = condiciones & " AND S.NUMSUCURSAL >= '" & TextBox3.Text.Trim.Replace("'", "''") & "' AND S.NUMSUCURSAL <= '" & TextBox4.Text.Trim.Replace("'", "''") & "' "
        End If
        If TextBox3.Text.Trim.Length <> 0 And TextBox4.Text.Trim.Length = 0 Then
            condiciones = condiciones & " AND S.NUMSUCURSAL >= '" & TextBox3.Text.Trim.Replace("'", "''") & "' "
        End If
        If TextBox3.Text.Trim.Length = 0 And TextBox4.Text.Trim.Length <> 0 Then
            condiciones = condiciones & " AND S.NUMSUCURSAL <= '" & TextBox4.Text.Trim.Replace("'", "''") & "' "
        End If

        If Fecha1.FechaCadena <> "" And Fecha2.FechaCadena <> "" Then
            ' BETWEEN includes both ends, so closings whose start date equals either bound are
            ' kept.
            condiciones = condiciones & " AND pc.FECHAdesde BETWEEN CAST('" & Fecha1.FechaCadena.Replace("'", "''") & "' AS DATETIME) AND CAST('" & Fecha2.FechaCadena.Replace("'", "''") & "' AS DATETIME) "
        End If
        If Fecha1.FechaCadena <> "" And Fecha2.FechaCadena = "" Then
            condiciones = condiciones & " AND pc.FECHAdesde >= CAST('" & Fecha1.FechaCadena.Replace("'", "''") & "' AS DATETIME) "
        End If
        If Fecha1.FechaCadena = "" And Fecha2.FechaCadena <> "" Then
            condiciones = condiciones & " AND pc.FECHAdesde <= CAST('" & Fecha2.FechaCadena.Replace("'", "''") & "' AS DATETIME) "
        End If


        condiciones = condiciones & FlatComboBox1.Tag
    End Sub
    ''' <summary>
    ''' Maps the combo choice to a SQL clause stored in Tag. Integrada keeps a closing PC when
    ''' MOVIASIENTOMOVI has at least one row that refers to PC.CODCIERRE in CODCIERRESUELDOLIQ or in
    ''' CODCIERRESUELDO.
    ''' </summary>
    Private Sub FlatComboBox1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FlatComboBox1.SelectedIndexChanged

        Select Case FlatComboBox1.SelectedIndex
            Case 0
                FlatComboBox1.Tag = ""
            Case 1
                FlatComboBox1.Tag = " AND ((SELECT COUNT(MA.CODCIERRESUELDOLIQ) FROM MOVIASIENTOMOVI MA WHERE MA.CODCIERRESUELDOLIQ = PC.CODCIERRE) > 0 OR (SELECT COUNT(MA.CODCIERRESUELDO) FROM MOVIASIENTOMOVI MA WHERE MA.CODCIERRESUELDO = PC.CODCIERRE) > 0 )"
            Case 2
                ' "No Integrada": the closing is kept when neither of those two columns has
                ' a reference to PC.CODCIERRE.
                FlatComboBox1.Tag = " AND ((SELECT COUNT(MA.CODCIERRESUELDOLIQ) FROM MOVIASIENTOMOVI MA WHERE MA.CODCIERRESUELDOLIQ = PC.CODCIERRE) = 0 AND (SELECT COUNT(MA.CODCIERRESUELDO) FROM MOVIASIENTOMOVI MA WHERE MA.CODCIERRESUELDO = PC.CODCIERRE) = 0 )"
        End Select

    End Sub
End Class
End Namespace
