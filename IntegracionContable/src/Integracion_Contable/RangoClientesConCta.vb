' Collects client and zone number ranges, an entry-date range and a chart-account filter,
' validates them, turns them into an SQL condition string and hands that string with the raw
' values to the report builder shown through MostrarInforme. On Load it styles the controls,
' resets the fields, sets the captions and restores the window state and gradient colors from an
' XML settings file beside the assembly; Closing writes those settings back. Pressing * in a code
' box opens a lookup dialog whose chosen key passes through campo_clave_Tablas to rebind the box
' and fill its description label. Enter and the arrow keys move focus in a fixed cycle, and Escape
' closes the form from any direct child control.
Imports System.Xml
Imports System.Reflection
Imports System.IO
Imports Funcion
Imports MetroFramework
Imports LaMarvin.Windows.Forms

Namespace Integracion_Contable
Public Class RangoClientesConCta
    Dim TalnoTec As New TalnoTec.Informes
    Dim sentFuncion As New Funcion.Funcion
    ''' <summary>
    ''' Filled by ArmarConsulta and read by InformeClientesConCta; every clause starts with "AND",
    ''' and the string stays empty when no filter is set.
    ''' </summary>
    Dim condiciones As String = ""
    Dim ann As New Funcion.Sistema()
    Dim CargarDatos As Boolean = True
    Dim ds As New DataSet
    Dim DsMover As New DataSet
    Public codcodigo As String
    Public numcodigo As String
    Public descodigo As String
    ''' <summary>
    ''' Key picked in the lookup dialog. It is declared String but assigned the number 0, so it
    ''' holds "0" after Limpiar and before each lookup, and a cancelled dialog leaves that "0" for
    ''' the queries that follow.
    ''' </summary>
    Dim campo_clave_Tablas As String
    Public tabla As String
    ''' <summary>
    ''' Color names captured in ColorChanged and written to the settings file by the Closing
    ''' handler.
    ''' </summary>
    Dim Color1, Color2 As String

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Refresh repaints the gradient with the new colors; the stored Color.Name text is what
    ''' Configuraciones later turns back into a color through Color.FromName.
    ''' </summary>
    Private Sub ColorChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TopLeftColor.ColorChanged, BottomRightColor.ColorChanged
        Me.Refresh()
        Color1 = Me.TopLeftColor.Color.Name.ToString()
        Color2 = Me.BottomRightColor.Color.Name.ToString()
    End Sub

    ''' <summary>
    ''' Paints a diagonal gradient over the whole client area in place of the base background.
    ''' Exceptions are swallowed by the empty Catch, and b stays Nothing when the brush constructor
    ''' throws (LinearGradientBrush rejects a rectangle with zero width or height, as when the form
    ''' is minimized), hence the Nothing check before Dispose.
    ''' </summary>
    Protected Overloads Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)
        Dim b As Brush
        Try
            ' This will produce a smooth linear transition between the two colors
            ' starting at top left of the form and ending at the bottom right
            ' of the form.
            b = New Drawing2D.LinearGradientBrush(Me.ClientRectangle, Me.TopLeftColor.Color, Me.BottomRightColor.Color, Drawing2D.LinearGradientMode.ForwardDiagonal)
            e.Graphics.FillRectangle(b, Me.ClientRectangle)
        Catch
        Finally
            If Not (b Is Nothing) Then
                b.Dispose()
            End If
        End Try
    End Sub
    ''' <summary>
    ''' The gradient depends on ClientRectangle, so a resize forces a repaint over the new size.
    ''' </summary>
    Private Sub RangoClientesConCta_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        Me.Refresh()
    End Sub
    ''' <summary>
    ''' Reads ElriVo.xml from the assembly's folder. A missing file or a missing
    ''' configuration/Usuario node throws out of Load. Every add node must carry key and value
    ''' attributes, or GetNamedItem returns Nothing and the access fails.
    ''' </summary>
    Public Sub Configuraciones()
        Dim myAssembly As Assembly
        Dim strTmp As String
        Dim ArchivoConfigMio As FileInfo
        Dim myXmlDoc As XmlDocument
        Dim nodeList As XmlNode
        Dim item As XmlNode
        myAssembly = System.Reflection.Assembly.GetExecutingAssembly()
        strTmp = myAssembly.Location
        Dim p As String
        p = strTmp
        p = Path.GetDirectoryName(strTmp)
        ArchivoConfigMio = New FileInfo(p + "\ElriVo.xml")
        myXmlDoc = New XmlDocument()
        myXmlDoc.Load(ArchivoConfigMio.FullName)
        ' Item returns the named child element, and the loop walks the children of Usuario;
        ' comments and other non-"add" nodes are skipped by the name check. The three keys are
        ' tested independently, and for the window key any value other than "1", including "0",
        ' gives Normal.
        For Each item In myXmlDoc.Item("configuration").Item("Usuario")
            nodeList = item
            If nodeList.Name = "add" Then
                If nodeList.Attributes.GetNamedItem("key").Value = "RangoClientesConCta" Then
                    If nodeList.Attributes.GetNamedItem("value").Value = "1" Then
                        Me.WindowState = Windows.Forms.FormWindowState.Maximized
                    Else
                        Me.WindowState = Windows.Forms.FormWindowState.Normal
                    End If
                End If
                If nodeList.Attributes.GetNamedItem("key").Value = "RangoClientesConCtaColor1" Then
                    Me.TopLeftColor.Color = Color.FromName(nodeList.Attributes.GetNamedItem("value").Value.ToString())
                End If
                If nodeList.Attributes.GetNamedItem("key").Value = "RangoClientesConCtaColor2" Then
                    Me.BottomRightColor.Color = Color.FromName(nodeList.Attributes.GetNamedItem("value").Value.ToString())
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Reloads the same settings file and rewrites only the "add" entries already present; a key
    ''' missing from the file is not created. A missing file makes Load throw out of this handler,
    ''' and Save overwrites the file in place.
    ''' </summary>
    Private Sub RangoClientesConCta_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        Dim myAssembly As Assembly
        Dim strTmp As String
        Dim ArchivoConfigMio As FileInfo
        Dim myXmlDoc As XmlDocument
        Dim nodeList As XmlNode
        Dim item As XmlNode
        myAssembly = System.Reflection.Assembly.GetExecutingAssembly()
        strTmp = myAssembly.Location
        Dim p As String
        p = strTmp
        p = Path.GetDirectoryName(strTmp)
        ArchivoConfigMio = New FileInfo(p + "\ElriVo.xml") 'Arma una ruta donde voy a poder un objeto file
        myXmlDoc = New XmlDocument() '' una instancia de la clase xmldocument
        myXmlDoc.Load(ArchivoConfigMio.FullName)
        For Each item In myXmlDoc.Item("configuration").Item("Usuario") 'obtengo el nodo de configuracion
            nodeList = item 'valido solo nodos add
            If nodeList.Name = "add" Then
                If nodeList.Attributes.GetNamedItem("key").Value = "RangoClientesConCta" Then
                    ' Any state other than Maximized, Minimized included, is stored as "0", which
                    ' Configuraciones reads back as Normal.
                    If Me.WindowState = Windows.Forms.FormWindowState.Maximized Then
                        nodeList.Attributes.GetNamedItem("value").Value = "1"
                    Else
                        nodeList.Attributes.GetNamedItem("value").Value = "0"
                    End If
                End If
                If nodeList.Attributes.GetNamedItem("key").Value = "RangoClientesConCtaColor1" Then
                    nodeList.Attributes.GetNamedItem("value").Value = Color1
                End If
                If nodeList.Attributes.GetNamedItem("key").Value = "RangoClientesConCtaColor2" Then
                    nodeList.Attributes.GetNamedItem("value").Value = Color2
                End If
            End If
        Next
        myXmlDoc.Save(ArchivoConfigMio.FullName)
    End Sub
    ''' <summary>
    ''' Styles only the direct children of elControl, with no recursion, so controls inside a
    ''' GroupBox or panel keep their fonts and colors and do not get the Escape handler. Types are
    ''' matched by exact runtime type name. Each font size is a Principal size plus 0.25 points,
    ''' e.g. a TAMANO1 of 8 gives 8.25, and each fore color is rebuilt from the red, green and blue
    ''' parts of a Principal CONCOLOR value.
    ''' </summary>
    Private Sub AsignarEventos(ByVal elControl As Control)
        Dim func As New Funcion.Funcion
        Dim t1, t2, t3, t4 As Single
        t1 = CDbl(Principal.TAMANO1) + 0.25
        t2 = CDbl(Principal.TAMANO2) + 0.25
        t3 = CDbl(Principal.TAMANO3) + 0.25
        t4 = CDbl(Principal.TAMANO4) + 0.25
        For Each c As Control In elControl.Controls
            ' Text inputs and radio buttons use t1 with CONCOLOR1; labels and group boxes t2 with
            ' CONCOLOR2; check boxes t1 with CONCOLOR4; buttons t3 with CONCOLOR3.
            If c.GetType.Name = "TextBox" Or c.GetType.Name = "RadioButton" Or c.GetType.Name = "TxtConta" Or c.GetType.Name = "ComboBox" Then
                DirectCast(c, Control).Font = New System.Drawing.Font("Microsoft Sans Serif", t1, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
                DirectCast(c, Control).ForeColor = Color.FromArgb(func.ColorRed(Principal.CONCOLOR1), func.ColorGreen(Principal.CONCOLOR1), func.ColorBlue(Principal.CONCOLOR1))
            End If
            If c.GetType.Name = "Label" Or c.GetType.Name = "GroupBox" Then
                DirectCast(c, Control).Font = New System.Drawing.Font("Microsoft Sans Serif", t2, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
                DirectCast(c, Control).ForeColor = Color.FromArgb(func.ColorRed(Principal.CONCOLOR2), func.ColorGreen(Principal.CONCOLOR2), func.ColorBlue(Principal.CONCOLOR2))
            End If
            If c.GetType.Name = "CheckBox" Then
                DirectCast(c, Control).Font = New System.Drawing.Font("Microsoft Sans Serif", t1, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
                DirectCast(c, Control).ForeColor = Color.FromArgb(func.ColorRed(Principal.CONCOLOR4), func.ColorGreen(Principal.CONCOLOR4), func.ColorBlue(Principal.CONCOLOR4))
            End If
            If c.GetType.Name = "Button" Then
                DirectCast(c, Control).Font = New System.Drawing.Font("Microsoft Sans Serif", t3, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
                DirectCast(c, Control).ForeColor = Color.FromArgb(func.ColorRed(Principal.CONCOLOR3), func.ColorGreen(Principal.CONCOLOR3), func.ColorBlue(Principal.CONCOLOR3))
            End If
            ' Attached to every direct child whatever its type, in addition to any handlers
            ' declared with Handles; calling AsignarEventos a second time would attach Salir
            ' twice.
            AddHandler c.KeyPress, AddressOf Me.Salir
        Next
    End Sub
    ''' <summary>
    ''' Character 27 is Escape; closing the form runs the Closing handler, which saves the window
    ''' state and colors.
    ''' </summary>
    Private Sub Salir(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)
        Dim KeyAscii As Short = Asc(e.KeyChar)
        If KeyAscii = 27 Then
            Me.Close()
        End If
    End Sub
    ''' <summary>
    ''' "0" is the value meaning no message, so callers can pass a lookup result straight in; any
    ''' other string, the empty string included, sets up WinPopup1 to show and fade out.
    ''' </summary>
    Public Sub Mensaje(ByVal mensaje_desplegar As String)
        If mensaje_desplegar <> "0" Then
            WinPopup1.WinPopupTitulo = "ElriVo"
            WinPopup1.WinPopupMensaje = mensaje_desplegar
            WinPopup1.WinPopupAutoHide = True
            WinPopup1.WinPopupGosthSpeed = 25
            WinPopup1.WinPopupAutoShow = True
            WinPopup1.WinPopupGosth = True
        End If
    End Sub
    ''' <summary>
    ''' Clears both code ranges and their description labels. Fecha1 is left empty while Fecha2 is
    ''' reset and then set to today's short date, so the default date filter is "up to today". Ambos
    ''' checked means ArmarConsulta adds no account clause, and the CheckBox3 handler also unchecks
    ''' the other two. The key goes back to 0 so no earlier lookup carries over.
    ''' </summary>
    Public Sub Limpiar()
        TextBox1.Text = ""
        TextBox2.Text = ""
        TextBox3.Text = ""
        TextBox4.Text = ""
        Fecha1.Text = ""
        Fecha1.ResetText()
        Fecha2.ResetText()
        Fecha2.Text = Now.ToShortDateString
        Label6.Text = ""
        Label9.Text = ""
        Label10.Text = ""
        Label13.Text = ""
        CheckBox1.Checked = False
        CheckBox2.Checked = False
        CheckBox3.Checked = True
        CheckBox1.Enabled = True
        CheckBox2.Enabled = True
        CheckBox3.Enabled = True
        campo_clave_Tablas = 0
    End Sub
    ''' <summary>
    ''' The asterisk in the four range captions marks the boxes where pressing * opens a lookup.
    ''' </summary>
    Public Sub texto()
        Label1.Text = "Desde Cliente*"
        Label14.Text = "Hasta Cliente*"
        Label4.Text = "Desde Zona*"
        Label22.Text = "Hasta Zona*"
        Label5.Text = "Desde Fecha Ingreso"
        Label23.Text = "Hasta Fecha Ingreso"
        CheckBox1.Text = "Con Cuenta Contable"
        CheckBox2.Text = "Sin Cuenta Contable"
        CheckBox3.Text = "Ambos"
        cmdMostrar.Enabled = True
        cmdMostrar.Text = "&Mostrar"
        Tool.SetToolTip(Me.cmdMostrar, "Muestra el Informe")
    End Sub
    ''' <summary>
    ''' AsignarEventos runs first so fonts and Escape handling are set before the fields are filled.
    ''' Configuraciones runs last, so an error reading the settings file surfaces from Load after
    ''' the form is already reset.
    ''' </summary>
    Private Sub InformeRangoClientesConCta_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        AsignarEventos(Me)
        Limpiar()
        texto()
        Configuraciones()
    End Sub

    ''' <summary>
    ''' Table and column names reach BuscarCodigo through the shared Principal search fields, set
    ''' before the dialog opens modally. On OK the chosen code is copied into campo_clave_Tablas; on
    ''' cancel it is left as the caller set it. A form shown with ShowDialog is not disposed on
    ''' close, hence the explicit Dispose.
    ''' </summary>
    Public Sub buscar_tabla(ByVal nombre_tabla As String, ByVal nombre_campo_descripcion As String, ByVal nombre_campo_codigo As String, ByVal nombre_campo_numcodigo As String, Optional ByVal orden As Long = 0)
        Dim lab As New BuscarCodigo
        Principal.CodigoBus = nombre_campo_codigo
        Principal.NumCodigoBus = nombre_campo_numcodigo
        Principal.DescripcionBus = nombre_campo_descripcion
        Principal.NombretablaBus = nombre_tabla
        lab.Text = nombre_tabla
        lab.ShowDialog()
        If lab.DialogResult = DialogResult.OK Then
            Dim ResultadoBusqueda As Parametros = lab.ResultadoBusqueda
            campo_clave_Tablas = ResultadoBusqueda.CodBuscar
        End If
        lab.Dispose()
    End Sub

    ''' <summary>
    ''' ArmarConsulta must run before InformeClientesConCta, because the report reads condiciones
    ''' and would otherwise get the previous run's filter.
    ''' </summary>
    Private Sub cmdMostrar_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdMostrar.Click
        If validaciones() Then
            ArmarConsulta()
            InformeClientesConCta()
        Else
            Exit Sub
        End If
    End Sub
    ''' <summary>
    ''' Sends both the raw box values and the built condiciones string; the dates go as their
    ''' FechaCadena text, and the schema path is built under ann.AppPath(False).
    ''' </summary>
    Private Sub InformeClientesConCta()
        MostrarInforme(New Reportes.infClientesConCta, TalnoTec.Infclientesconcta(ann.AppPath(False) & "\DsBalance.xsd", TextBox1.Text, TextBox2.Text, TextBox3.Text, TextBox4.Text, Fecha1.FechaCadena, Fecha2.FechaCadena, EmpCodigo, EmpDescripcion, condiciones))
    End Sub
    ''' <summary>
    ''' Doubles each single quote so the value stays inside an SQL string literal, e.g. O'Brien
    ''' becomes O''Brien.
    ''' </summary>
    Private Function TextoSql(ByVal valor As String) As String
        Return valor.Replace("'", "''")
    End Function
    ''' <summary>
    ''' For each From/To pair, three mutually exclusive branches apply: both set gives a closed
    ''' range, only From a lower bound, only To an upper bound, and neither adds nothing. Codes
    ''' compare as quoted text, e.g. From "100" with To empty adds "AND C.NUMCLIENTE&gt;= '100' ".
    ''' </summary>
    Private Sub ArmarConsulta()
        condiciones = ""
        If TextBox1.Text.Trim.Length <> 0 And TextBox2.Text.Trim.Length <> 0 Then
            condiciones = condiciones & "AND C.NUMCLIENTE >= '" & TextoSql(TextBox1.Text.Trim) & "' AND C.NUMCLIENTE <= '" & TextoSql(TextBox2.Text.Trim) & "' "
        End If
        If TextBox1.Text.Trim.Length <> 0 And TextBox2.Text.Trim.Length = 0 Then
            condiciones = condiciones & "AND C.NUMCLIENTE>= '" & TextoSql(TextBox1.Text.Trim) & "' "
        End If
        If TextBox1.Text.Trim.Length = 0 And TextBox2.Text.Trim.Length <> 0 Then
            condiciones = condiciones & "AND C.NUMCLIENTE <= '" & TextoSql(TextBox2.Text.Trim) & "' "
        End If

        If TextBox3.Text.Trim.Length <> 0 And TextBox4.Text.Trim.Length <> 0 Then
            condiciones = condiciones & "AND Z.NUMZONA >= '" & TextoSql(TextBox3.Text.Trim) & "' AND Z.NUMZONA <= '" & TextoSql(TextBox4.Text.Trim) & "' "
        End If
        If TextBox3.Text.Trim.Length <> 0 And TextBox4.Text.Trim.Length = 0 Then
            condiciones = condiciones & "AND Z.NUMZONA >= '" & TextoSql(TextBox3.Text.Trim) & "' "
        End If
        If TextBox3.Text.Trim.Length = 0 And TextBox4.Text.Trim.Length <> 0 Then
            condiciones = condiciones & "AND Z.NUMZONA <= '" & TextoSql(TextBox4.Text.Trim) & "' "
        End If


        ' Dates are sent as text and converted by CAST AS DATETIME, so their interpretation is
        ' left to the database; the closed-range clause ends with a space, the one-sided ones do
        ' not.
        If Fecha1.FechaCadena <> "" And Fecha2.FechaCadena <> "" Then
            condiciones = condiciones & "AND C.FECHAINGRESO >= CAST('" & TextoSql(Fecha1.FechaCadena) & "' AS DATETIME) AND C.FECHAINGRESO <= CAST('" & TextoSql(Fecha2.FechaCadena) & "' AS DATETIME) "
        End If
        If Fecha1.FechaCadena <> "" And Fecha2.FechaCadena = "" Then
            condiciones = condiciones & "AND C.FECHAINGRESO >= CAST('" & TextoSql(Fecha1.FechaCadena) & "' AS DATETIME)"
        End If
        If Fecha1.FechaCadena = "" And Fecha2.FechaCadena <> "" Then
            condiciones = condiciones & "AND C.FECHAINGRESO <= CAST('" & TextoSql(Fecha2.FechaCadena) & "' AS DATETIME)"
        End If

        ' The account clause is added only when Ambos is unchecked; with all three boxes unchecked
        ' the result is the same as Ambos.
        If CheckBox3.Checked = False Then
            If CheckBox1.Checked = True Then
                condiciones = condiciones & "AND C.CODPLANCUENTA IS NOT NULL"
            End If
            If CheckBox2.Checked = True Then
                condiciones = condiciones & "AND C.CODPLANCUENTA IS NULL"
            End If
        End If

    End Sub

    Public Function validaciones() As Boolean
        ' Text comparisons, as in the query. An empty To leaves the range open at the top.
        If TextBox2.Text.Trim <> "" And TextBox1.Text > TextBox2.Text Then
            Mensaje("El Hasta no puede ser menor al desde. Favor Verifique....")
            TextBox2.Focus()
            Return False
        ElseIf TextBox4.Text.Trim <> "" And TextBox3.Text > TextBox4.Text Then
            Mensaje("El Hasta no puede ser menor al desde. Favor Verifique....")
            TextBox4.Focus()
            Return False
        End If
        ' Dates are compared as dates only when both have text; one empty date leaves that side
        ' open.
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
    ''' Enter moves to TextBox2. On *, the key is reset to 0, the lookup runs, and the Text is
    ''' rebound to the NUMCODIGO column of the returned DataSet's "Table". Label6 gets the client's
    ''' name, with "0" shown as blank. Marking the event handled keeps the * out of the box.
    ''' </summary>
    Private Sub TextBox1_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox1.KeyPress
        Dim KeyAscii As Short = Asc(e.KeyChar)
        If KeyAscii = 13 Then
            TextBox2.Focus()
        End If
        If KeyAscii = 42 Then ' Presiono *
            Dim ds As New DataSet
            campo_clave_Tablas = 0
            buscar_tabla("CLIENTES", "RTRIM(APELLIDO)+', '+RTRIM(NOMBRE)", "CODCLIENTE", "NUMCLIENTE")
            ' A property can carry only one binding, so the old one must be cleared before Add or
            ' Add throws.
            TextBox1.DataBindings.Clear()
            ds.Dispose()
            ds.Clear()
            ds = sentFuncion.DsRecorrerTabla("NUMCLIENTE", "CLIENTES", "CODCLIENTE", campo_clave_Tablas, Principal.EmpCodigo)
            TextBox1.DataBindings.Add(New Binding("Text", ds, "Table.NUMCODIGO"))
            Label6.Text = sentFuncion.Descripcion_Tabla("RTRIM(APELLIDO)+', '+RTRIM(NOMBRE)", "CLIENTES", "CODCLIENTE", campo_clave_Tablas, Principal.EmpCodigo)
            If Label6.Text = "0" Then
                Label6.Text = ""
            End If
            e.Handled = True
        End If
        ' Only the NUL character reaches this branch, since these boxes never zero KeyAscii
        ' themselves.
        If KeyAscii = 0 Then
            e.Handled = True
        End If
    End Sub
    ''' <summary>
    ''' Same lookup flow for the upper client bound, feeding Label10; Enter moves on to the zone
    ''' range.
    ''' </summary>
    Private Sub TextBox2_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox2.KeyPress
        Dim KeyAscii As Short = Asc(e.KeyChar)
        If KeyAscii = 13 Then
            TextBox3.Focus()
        End If
        If KeyAscii = 42 Then ' Presiono *
            Dim ds As New DataSet
            campo_clave_Tablas = 0
            buscar_tabla("CLIENTES", "RTRIM(APELLIDO)+', '+RTRIM(NOMBRE)", "CODCLIENTE", "NUMCLIENTE")
            TextBox2.DataBindings.Clear()
            ds.Dispose()
            ds.Clear()
            ds = sentFuncion.DsRecorrerTabla("NUMCLIENTE", "CLIENTES", "CODCLIENTE", campo_clave_Tablas, Principal.EmpCodigo)
            TextBox2.DataBindings.Add(New Binding("Text", ds, "Table.NUMCODIGO"))
            Label10.Text = sentFuncion.Descripcion_Tabla("RTRIM(APELLIDO)+', '+RTRIM(NOMBRE)", "CLIENTES", "CODCLIENTE", campo_clave_Tablas, Principal.EmpCodigo)
            If Label10.Text = "0" Then
                Label10.Text = ""
            End If
            e.Handled = True
        End If
        If KeyAscii = 0 Then
            e.Handled = True
        End If
    End Sub
    ''' <summary>
    ''' Same flow against the zone table, showing DESZONA in Label9; Enter moves to TextBox4.
    ''' </summary>
    Private Sub TextBox3_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox3.KeyPress
        Dim KeyAscii As Short = Asc(e.KeyChar)
        If KeyAscii = 13 Then
            TextBox4.Focus()
        End If
        If KeyAscii = 42 Then ' Presiono *
            Dim ds As New DataSet
            campo_clave_Tablas = 0
            buscar_tabla("ZONA", "DESZONA", "CODZONA", "NUMZONA")
            TextBox3.DataBindings.Clear()
            ds.Dispose()
            ds.Clear()
            ds = sentFuncion.DsRecorrerTabla("NUMZONA", "ZONA", "CODZONA", campo_clave_Tablas, Principal.EmpCodigo)
            TextBox3.DataBindings.Add(New Binding("Text", ds, "Table.NUMCODIGO"))
            Label9.Text = sentFuncion.Descripcion_Tabla("DESZONA", "ZONA", "CODZONA", campo_clave_Tablas, Principal.EmpCodigo)
            If Label9.Text = "0" Then
                Label9.Text = ""
            End If
            e.Handled = True
        End If
        If KeyAscii = 0 Then
            e.Handled = True
        End If
    End Sub
    ''' <summary>
    ''' Upper zone bound, described in Label13; Enter moves on to the start date.
    ''' </summary>
    Private Sub TextBox4_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox4.KeyPress
        Dim KeyAscii As Short = Asc(e.KeyChar)
        If KeyAscii = 13 Then
            Fecha1.Focus()
        End If
        If KeyAscii = 42 Then ' Presiono *
            Dim ds As New DataSet
            campo_clave_Tablas = 0
            buscar_tabla("ZONA", "DESZONA", "CODZONA", "NUMZONA")
            TextBox4.DataBindings.Clear()
            ds.Dispose()
            ds.Clear()
            ds = sentFuncion.DsRecorrerTabla("NUMZONA", "ZONA", "CODZONA", campo_clave_Tablas, Principal.EmpCodigo)
            TextBox4.DataBindings.Add(New Binding("Text", ds, "Table.NUMCODIGO"))
            Label13.Text = sentFuncion.Descripcion_Tabla("DESZONA", "ZONA", "CODZONA", campo_clave_Tablas, Principal.EmpCodigo)
            If Label13.Text = "0" Then
                Label13.Text = ""
            End If
            e.Handled = True
        End If
        If KeyAscii = 0 Then
            e.Handled = True
        End If
    End Sub
    ''' <summary>
    ''' Characters missing from Principal.StringCadena are dropped by zeroing KeyAscii and marking
    ''' the event handled. Enter and * act only if they are in that set; * shows the date control's
    ''' own message.
    ''' </summary>
    Private Sub Fecha1_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Fecha1.KeyPress
        Dim KeyAscii As Short = Asc(e.KeyChar)
        If InStr(Principal.StringCadena, Chr(KeyAscii)) = 0 Then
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
    ''' Same filter as Fecha1, but Enter jumps to TextBox3 while the Down arrow goes to TextBox1.
    ''' </summary>
    Private Sub Fecha2_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Fecha2.KeyPress
        Dim KeyAscii As Short = Asc(e.KeyChar)
        If InStr(Principal.StringCadena, Chr(KeyAscii)) = 0 Then
            KeyAscii = 0
        Else
            If KeyAscii = 13 Then
                TextBox3.Focus()
            End If
            If KeyAscii = 42 Then
                Mensaje(Fecha2.Mensaje)
            End If
        End If
        If KeyAscii = 0 Then
            e.Handled = True
        End If
    End Sub
    '' FOCUS
    Private Sub TextBox1_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox1.Validated
        ' Each box is validated together with its description label, matching the pairs used by
        ' the lookups (TextBox1 with Label6, TextBox2 with Label10, TextBox3 with Label9, TextBox4
        ' with Label13); a "0" result shows no popup.
        Mensaje(sentFuncion.descripcion_rango(TextBox1, Label6, "NUMCLIENTE", "CLIENTES", "RTRIM(APELLIDO)+', '+RTRIM(NOMBRE)", Principal.EmpCodigo))
    End Sub
    Private Sub TextBox2_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox2.Validated
        Mensaje(sentFuncion.descripcion_rango(TextBox2, Label10, "NUMCLIENTE", "CLIENTES", "RTRIM(APELLIDO)+', '+RTRIM(NOMBRE)", Principal.EmpCodigo))
    End Sub
    Private Sub TextBox3_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox3.Validated
        Mensaje(sentFuncion.descripcion_rango(TextBox3, Label9, "NUMZONA", "ZONA", "DESZONA", Principal.EmpCodigo))
    End Sub
    Private Sub TextBox4_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox4.Validated
        Mensaje(sentFuncion.descripcion_rango(TextBox4, Label13, "NUMZONA", "ZONA", "DESZONA", Principal.EmpCodigo))
    End Sub
    Private Sub Fecha1_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Fecha1.Validated
        Mensaje(Fecha1.Mensaje)
    End Sub
    Private Sub Fecha2_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Fecha2.Validated
        ' Leaving Fecha2 empty puts today back, so the upper date bound is always set after this
        ' control loses focus, while Fecha1 may stay empty.
        Mensaje(Fecha2.Mensaje)
        If Fecha2.FechaCadena = "" Then
            Fecha2.Text = Today
        End If
    End Sub
    ''' <summary>
    ''' Up and Down move through a closed cycle TextBox1, TextBox2, TextBox3, TextBox4, Fecha1,
    ''' Fecha2 and back to TextBox1; the key is not marked handled.
    ''' </summary>
    Private Sub TextBox1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox1.KeyDown
        Select Case e.KeyCode
            Case Keys.Up ' esta moviendose hacia arriba

                Fecha2.Focus()

            Case Keys.Down ' esta moviendose hacia abajo
                TextBox2.Focus()
        End Select
    End Sub
    Private Sub TextBox2_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox2.KeyDown
        Select Case e.KeyCode
            Case Keys.Up ' esta moviendose hacia arriba

                TextBox1.Focus()

            Case Keys.Down ' esta moviendose hacia abajo
                TextBox3.Focus()
        End Select
    End Sub
    Private Sub TextBox3_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox3.KeyDown
        Select Case e.KeyCode
            Case Keys.Up ' esta moviendose hacia arriba

                TextBox2.Focus()

            Case Keys.Down ' esta moviendose hacia abajo
                TextBox4.Focus()

        End Select
    End Sub
    Private Sub TextBox4_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox4.KeyDown
        Select Case e.KeyCode
            Case Keys.Up ' esta moviendose hacia arriba

                TextBox3.Focus()

            Case Keys.Down ' esta moviendose hacia abajo
                Fecha1.Focus()

        End Select
    End Sub

    Private Sub Fecha1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Fecha1.KeyDown
        If e.KeyCode = Keys.Down Then
            Fecha2.Focus()
        ElseIf e.KeyCode = Keys.Up Then
            TextBox4.Focus()
        End If
    End Sub
    Private Sub Fecha2_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Fecha2.KeyDown
        If e.KeyCode = Keys.Down Then
            TextBox1.Focus()
        ElseIf e.KeyCode = Keys.Up Then
            Fecha1.Focus()
        End If
    End Sub


    Private Sub cmdLimpiar_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdLimpiar.Click
        ' Focus returns to the first field after the reset.
        Limpiar()
        TextBox1.Focus()
    End Sub
    ''' <summary>
    ''' Keeps at most one of the three boxes checked. Unchecking the others raises their handlers,
    ''' but those act only when their box becomes checked, so the calls do not loop.
    ''' </summary>
    Private Sub CheckBox1_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckBox1.CheckedChanged
        If CheckBox1.Checked = True Then
            CheckBox2.Checked = False
            CheckBox3.Checked = False
        End If
    End Sub
    Private Sub CheckBox2_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckBox2.CheckedChanged
        If CheckBox2.Checked = True Then
            CheckBox1.Checked = False
            CheckBox3.Checked = False
        End If
    End Sub
    Private Sub CheckBox3_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckBox3.CheckedChanged
        If CheckBox3.Checked = True Then
            CheckBox2.Checked = False
            CheckBox1.Checked = False
        End If
    End Sub
End Class
End Namespace
