' Builds a report of cash concepts over a range of concept numbers, with their accounting
' accounts, and shows it in a report viewer window. Loading sets captions, clears the inputs, and
' then applies the window state and gradient colors stored in ElriVo.xml next to the running
' assembly. The form writes those same settings back when it closes. The Mostrar button runs three
' steps in order: Validaciones, then ArmarCondicion to build the filter string in condicion, then
' infRangoConcepto to read that string together with the check box and radio button states.
Imports Reportes
Namespace IntegracionContable
Public Class RangoCtaContableConceptoCaja
    Dim i As Integer
    Dim tipo As Integer
    Dim condicion As String
    Dim orden As String
    Dim Color1 As String
    Dim Color2 As String

    ''' <summary>
    ''' Keeps the color names as strings so _Closing can write them back to ElriVo.xml.
    ''' </summary>
    Private Sub ColorChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles BottomRightColor.ColorChanged, TopLeftColor.ColorChanged
        Refresh()
        Color1 = TopLeftColor.Color.Name.ToString
        Color2 = BottomRightColor.Color.Name.ToString
    End Sub

    ''' <summary>
    ''' Replaces the default background with a diagonal gradient over the client area, from
    ''' TopLeftColor at the top-left corner to BottomRightColor at the bottom-right. The brush is
    ''' disposed in Finally so it is released even if filling fails.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)
        Dim Brocha As System.Drawing.Brush
        Try
            Brocha = New Drawing2D.LinearGradientBrush(Me.ClientRectangle, TopLeftColor.Color, BottomRightColor.Color, System.Drawing.Drawing2D.LinearGradientMode.ForwardDiagonal)
            e.Graphics.FillRectangle(Brocha, Me.ClientRectangle)
        Catch ex As System.Exception
        Finally
            If Brocha IsNot Nothing Then
                Brocha.Dispose()
            End If
        End Try
    End Sub
    ''' <summary>
    ''' The gradient is sized to ClientRectangle, so the whole form is repainted on resize to
    ''' stretch it to the new size.
    ''' </summary>
    Private Sub _Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        Refresh()
    End Sub
    'Carga el diseño guardado en el ElriVo
    Private Sub Configuraciones()
        Dim Ensamblado As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly ' con el ensamblado de ejecucion actual
        Dim Documento_XML = Ensamblado.Location
        Dim UnDocumento As String = Documento_XML
        UnDocumento = System.IO.Path.GetDirectoryName(Documento_XML)
        ' ElriVo.xml is located in the folder of the executing assembly, not in the working
        ' directory.
        Dim file As New System.IO.FileInfo(UnDocumento + "\ElriVo.xml")
        Dim DocumentoX As New Xml.XmlDocument
        DocumentoX.Load(file.FullName)
        Dim m_nodecoleccion As Xml.XmlNode

        ' Only <add> children of configuration/Usuario are read. The key equal to the form's Name
        ' holds the window state ("1" means maximized, anything else means normal). The keys
        ' Name+"Color1" and Name+"Color2" hold color names that are turned back into colors with
        ' Color.FromName.
        For Each m_nodecoleccion In DocumentoX("configuration")("Usuario")
            If m_nodecoleccion.Name = "add" Then
                If m_nodecoleccion.Attributes.GetNamedItem("key").Value = Me.Name.ToString Then
                    If m_nodecoleccion.Attributes.GetNamedItem("value").Value = "1" Then
                        Me.WindowState = FormWindowState.Maximized
                    Else
                        Me.WindowState = FormWindowState.Normal
                    End If
                End If
                If m_nodecoleccion.Attributes.GetNamedItem("key").Value = Me.Name.ToString + "Color1" Then
                    TopLeftColor.Color = System.Drawing.Color.FromName(m_nodecoleccion.Attributes.GetNamedItem("value").Value.ToString)
                End If
                If m_nodecoleccion.Attributes.GetNamedItem("key").Value = Me.Name.ToString + "Color2" Then
                    BottomRightColor.Color = System.Drawing.Color.FromName(m_nodecoleccion.Attributes.GetNamedItem("value").Value.ToString)
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Mirrors Configuraciones. It only rewrites entries that already exist under
    ''' configuration/Usuario and adds none, and it saves the whole file afterwards.
    ''' </summary>
    Private Sub _Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        Dim Ensamblado As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly ' con el ensamblado de ejecucion actual
        Dim Documento_XML = Ensamblado.Location
        Dim UnDocumento As String = Documento_XML
        UnDocumento = System.IO.Path.GetDirectoryName(Documento_XML)
        Dim file As New System.IO.FileInfo(UnDocumento + "\ElriVo.xml")
        Dim DocumentoX As New Xml.XmlDocument
        DocumentoX.Load(file.FullName)
        Dim m_nodecoleccion As Xml.XmlNode

        For Each m_nodecoleccion In DocumentoX("configuration")("Usuario")
            If m_nodecoleccion.Name = "add" Then
                If m_nodecoleccion.Attributes.GetNamedItem("key").Value = Me.Name.ToString Then
                    If Me.WindowState = FormWindowState.Maximized Then
                        m_nodecoleccion.Attributes.GetNamedItem("value").Value = "1"
                    Else
                        m_nodecoleccion.Attributes.GetNamedItem("value").Value = "0"
                    End If
                End If
                If m_nodecoleccion.Attributes.GetNamedItem("key").Value = Me.Name.ToString + "Color1" Then
                    m_nodecoleccion.Attributes.GetNamedItem("value").Value = Color1
                End If
                If m_nodecoleccion.Attributes.GetNamedItem("key").Value = Me.Name.ToString + "Color2" Then
                    m_nodecoleccion.Attributes.GetNamedItem("value").Value = Color2
                End If
            End If
        Next
        DocumentoX.Save(file.FullName)
    End Sub
    'Permite que al presionar la tecla ESC salga del formulario
    Private Sub Salir(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)
        Dim Tecla As Short
        Tecla = Asc(e.KeyChar)
        If Tecla = 27 Then Me.Close()
    End Sub

    ''' <summary>
    ''' Resets the form to its default state: empty range and descriptions, the title shown on every
    ''' page, alphabetical order, and the "Sin Cta. Contable" box checked. Focus then returns to the
    ''' first field.
    ''' </summary>
    Private Sub Limpiar()
        TextBox1.Text = ""
        TextBox2.Text = ""
        Label2.Text = ""
        Label4.Text = ""
        FlatCheckBox1.Checked = True
        RadioButton1.Checked = True
        FlatCheckBox3.Checked = True
        TextBox1.Focus()
    End Sub

    Private Sub Texto()
        Label1.Text = "Desde Concepto" & "*"
        Label3.Text = "Hasta Concepto" & "*"
        FlatCheckBox2.Text = "Con Cta. Contable"
        FlatCheckBox3.Text = "Sin Cta. Contable"
        FlatCheckBox1.Text = "Título en Todas las Páginas"
        RadioButton1.Text = "Orden Alfabético"
        RadioButton2.Text = "Orden Numerico"
        cmdMostrar.Text = "&Mostrar"
        cmdLimpiar.Text = "Li&mpiar"
        Tool1.SetToolTip(Me.cmdMostrar, "Muestra el Informe en Formato de Impresion")
        Tool1.SetToolTip(Me.cmdLimpiar, "Limpia la pantalla")
        ' Salir is attached here in code rather than with Handles, so Texto must run once per form
        ' load or the ESC handler would not be attached, or would be attached twice.
        AddHandler KeyPress, AddressOf Salir
    End Sub

    ''' <summary>
    ''' Configuraciones runs last, so the saved window state and colors override anything set
    ''' earlier in loading.
    ''' </summary>
    Private Sub _Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Texto()
        Limpiar()
        Principal.AsignarEventos(Me)
        Configuraciones()
    End Sub

    Private Sub cmdMostrar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdMostrar.Click
        If Validaciones() Then
            ArmarCondicion()
            infRangoConcepto()
        End If
    End Sub

    Private Sub cmdLimpiar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdLimpiar.Click
        Limpiar()
    End Sub

    ''' <summary>
    ''' A key whose character is not in StringCadena becomes 0 and is swallowed through e.Handled.
    ''' Enter (13) moves on to TextBox2. An asterisk (42) opens the concept lookup; a non-zero
    ''' Campo_clave_tablas afterwards means a row was picked, and its key, number and description
    ''' are copied into the field and Label2.
    ''' </summary>
    Private Sub TextBox1_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox1.KeyPress
        Dim Tecla As Short
        Tecla = Asc(e.KeyChar)
        If InStr(StringCadena, Chr(Tecla)) = 0 Then Tecla = 0
        If Tecla = 13 Then TextBox2.Focus()
        If Tecla = 42 Then
            Buscar_Tabla("PRESTAMOCAJACONCEPTO", "DESCONCEPTO", "CODCONCEPTO", "NUMCONCEPTO", "Buscar Concepto de Caja", "", "", "", "", "", "", "", "", "", "", "", "")
            If Not Campo_clave_tablas = 0 Then
                TextBox1.Tag = Campo_clave_tablas
                TextBox1.Text = Campo_numero_tablas
                Label2.Text = Campo_descripcion_tablas
            End If
            Tecla = 0
        End If
        If Tecla = 0 Then e.Handled = True
    End Sub

    ''' <summary>
    ''' Same filtering and lookup as TextBox1_KeyPress, but Enter moves to cmdMostrar and the chosen
    ''' description goes to Label4.
    ''' </summary>
    Private Sub TextBox2_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox2.KeyPress
        Dim Tecla As Short
        Tecla = Asc(e.KeyChar)
        If InStr(StringCadena, Chr(Tecla)) = 0 Then Tecla = 0
        If Tecla = 13 Then cmdMostrar.Focus()
        If Tecla = 42 Then
            Buscar_Tabla("PRESTAMOCAJACONCEPTO", "DESCONCEPTO", "CODCONCEPTO", "NUMCONCEPTO", "Buscar Concepto de Caja", "", "", "", "", "", "", "", "", "", "", "", "")
            If Not Campo_clave_tablas = 0 Then
                TextBox2.Tag = Campo_clave_tablas
                TextBox2.Text = Campo_numero_tablas
                Label4.Text = Campo_descripcion_tablas
            End If
            Tecla = 0
        End If
        If Tecla = 0 Then e.Handled = True
    End Sub

    ''' <summary>
    ''' With only two range fields, both Up and Down simply switch to the other one.
    ''' </summary>
    Private Sub TextBox1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox1.KeyDown
        Select Case e.KeyCode
            Case Keys.Up
                TextBox2.Focus()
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
                TextBox1.Focus()
                e.Handled = True
        End Select
    End Sub

    ''' <summary>
    ''' Passes the field, its description label, the NUMCONCEPTO/DESCONCEPTO columns of
    ''' PRESTAMOCAJACONCEPTO and EmpCodigo to funcion.descripcion_rango, and shows whatever string
    ''' it returns with Mensaje.
    ''' </summary>
    Private Sub TextBox1_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox1.Validated
        Mensaje(funcion.descripcion_rango(TextBox1, Label2, "NUMCONCEPTO", "PRESTAMOCAJACONCEPTO", "DESCONCEPTO", EmpCodigo))
    End Sub

    Private Sub TextBox2_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox2.Validated
        Mensaje(funcion.descripcion_rango(TextBox2, Label4, "NUMCONCEPTO", "PRESTAMOCAJACONCEPTO", "DESCONCEPTO", EmpCodigo))
    End Sub

    ''' <summary>
    ''' Returns True unless both ends are filled and To is less than From. This is a string
    ''' comparison, so "10" is less than "9".
    ''' </summary>
    Public Function Validaciones() As Boolean
        Validaciones = True
        If TextBox1.Text.Length <> 0 And TextBox2.Text.Length <> 0 Then
            If TextBox2.Text < TextBox1.Text Then
                Mensaje("El Hasta no puede ser menor al desde. Favor Verifique....")
                TextBox2.Focus()
                Validaciones = False
            End If
        End If
    End Function

    ''' <summary>
    ''' condicion is rebuilt from scratch on every run. Each fragment starts with "AND " and single
    ''' quotes are doubled. For example, From "100" and an empty To give "AND C.NUMCONCEPTO &gt;=
    ''' '100'", and a quote in O'X is written as O''X so it stays inside the SQL literal.
    ''' </summary>
    Private Sub ArmarCondicion()
        condicion = ""
        If TextBox1.Text.Length <> 0 And TextBox2.Text.Length <> 0 Then
            condicion += "AND C.NUMCONCEPTO >= '" & Replace(TextBox1.Text, "'", "''") & "' AND C.NUMCONCEPTO <= '" & Replace(TextBox2.Text, "'", "''") & "' "
        End If
        If TextBox1.Text.Length <> 0 And TextBox2.Text.Length = 0 Then
            condicion += "AND C.NUMCONCEPTO >= '" & Replace(TextBox1.Text, "'", "''") & "'"
        End If
        If TextBox1.Text.Length = 0 And TextBox2.Text.Length <> 0 Then
            condicion += "AND C.NUMCONCEPTO <= '" & Replace(TextBox2.Text, "'", "''") & "' "
        End If
        ' Only one box checked adds a filter on CODPLANCUENTA. With both boxes checked or both
        ' unchecked, no account filter is added.
        If FlatCheckBox2.Checked = False And FlatCheckBox3.Checked = True Then
            condicion += "AND C.CODPLANCUENTA IS NULL "
        ElseIf FlatCheckBox2.Checked = True And FlatCheckBox3.Checked = False Then
            condicion += "AND C.CODPLANCUENTA IS NOT NULL "
        End If
    End Sub

    ''' <summary>
    ''' Todas is 1 when the title is wanted on every page. tipo is 0 for alphabetical order and 1
    ''' otherwise. The trimmed range descriptions, the filter string and these flags are handed to
    ''' informe.infCtaContableConceptoCaja as the report's data source.
    ''' </summary>
    Private Sub infRangoConcepto()
        Dim Todas As Byte
        If FlatCheckBox1.Checked = True Then
            Todas = 1
        Else
            Todas = 0
        End If
        If RadioButton1.Checked = True Then
            tipo = 0
        Else
            tipo = 1
        End If
        ' A new viewer and report are created on every click, so each Mostrar opens its own
        ' maximized window without the group tree.
        Ver = New VerInformes
        reporte = New Reportes.infCtaContableConceptoCaja
        reporte.SetDataSource(informe.infCtaContableConceptoCaja(RTrim(Label2.Text), RTrim(Label4.Text), Todas, condicion, orden, tipo))
        Ver.MyCrystalReportViewer1.DisplayGroupTree = False
        Ver.MyCrystalReportViewer1.ReportSource = reporte
        Ver.WindowState = FormWindowState.Maximized
        Ver.Show()
    End Sub

End Class
End Namespace
