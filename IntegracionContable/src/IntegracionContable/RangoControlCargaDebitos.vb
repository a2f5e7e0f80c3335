' Collects the filters for a report on debit load controls and shows it in a report viewer.
' Loading clears the fields, fills the status list, sets the default currency and its exchange
' rate for the "to" date, then restores window state and gradient colors from ElriVo.xml; closing
' writes them back. The input boxes accept only characters found in StringCadena and move focus on
' Enter or the arrow keys, the code boxes also open a lookup on "*", and leaving a code box checks
' its code and fills its description label. "Mostrar" checks the ranges, builds the SQL filter
' text in condiciones and passes it, with the field values, to the report data source.
#Region "Imports "
Imports System.IO
Imports System.Xml
#End Region

Namespace IntegracionContable
''' <summary>Formulario de rango de informe de los controles de carga de debitos</summary>
Public Class RangoControlCargaDebitos
#Region "Declaraciones "
    ''' <summary>
    ''' Color names set by ColorChanged; they stay Nothing until a color picker raises ColorChanged.
    ''' </summary>
    Private Color1 As String
    Private Color2 As String
    ''' <summary>
    ''' SQL filter text built by ArmarCondicion and read by InfControlCargaDebitos; every clause
    ''' starts with " AND ", so it only fits after a WHERE that already has a condition.
    ''' </summary>
    Dim condiciones As String = ""
    Dim decimales As Integer
    ''' <summary>
    ''' Either 0 or CANDECIMALESIMPORTE, set by DecimalMoneda from the selected currency and passed
    ''' to the report data call.
    ''' </summary>
    Dim canDecimales As Integer
#End Region

#Region "Metodos Generados "
    Sub New()
        ' Llamada necesaria para el diseñador.
        InitializeComponent()

        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().
    End Sub

    ''' <summary>
    ''' Refresh repaints the whole gradient at once, because OnPaintBackground reads both picker
    ''' colors directly rather than these fields.
    ''' </summary>
    Private Sub ColorChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BottomRightColor.ColorChanged, TopLeftColor.ColorChanged
        ' Color1 and Color2 keep the color names that _Closing writes back to ElriVo.xml.
        Me.Refresh()
        Color1 = TopLeftColor.Color.Name.ToString
        Color2 = BottomRightColor.Color.Name.ToString
    End Sub

    ''' <summary>
    ''' Fills the client area with a diagonal gradient from TopLeftColor at the upper left to
    ''' BottomRightColor at the lower right. A zero-size client area, as when the form is minimized,
    ''' makes the LinearGradientBrush constructor throw; the empty Catch then leaves the background
    ''' unpainted, and Finally disposes the brush whenever one was created.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal e As PaintEventArgs)
        Dim oBrush As System.Drawing.Brush = Nothing
        Try
            oBrush = New System.Drawing.Drawing2D.LinearGradientBrush(Me.ClientRectangle, TopLeftColor.Color, BottomRightColor.Color, System.Drawing.Drawing2D.LinearGradientMode.ForwardDiagonal)
            e.Graphics.FillRectangle(oBrush, Me.ClientRectangle)
        Catch
        Finally
            If oBrush IsNot Nothing Then oBrush.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Repaints on each resize so the gradient is recomputed for the new client rectangle instead
    ''' of only the newly exposed strip.
    ''' </summary>
    Private Sub _Resize(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Resize
        Me.Refresh()
    End Sub

    ''' <summary>
    ''' Runs last in _Load, so saved settings override the designer colors and window state. Each
    ''' "add" child of configuration/Usuario is matched by its key, and a key that is not present
    ''' leaves the current value alone. If the file or the configuration/Usuario element is missing,
    ''' the exception leaves this method.
    ''' </summary>
    Private Sub Configuraciones()

        Dim ActualAssembly As Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly
        Dim SpyTrackAsmPath As String = ActualAssembly.Location
        Dim dirArch As String = SpyTrackAsmPath
        dirArch = Path.GetDirectoryName(SpyTrackAsmPath)
        ' ElriVo.xml is read from the folder of the executing assembly. The form name as key
        ' stores maximized ("1") or normal; the name plus Color1 or Color2 stores the gradient
        ' colors.
        Dim ConfigFile As New System.IO.FileInfo(dirArch + "\ElriVo.xml")

        Dim xNode As XmlNode
        Dim xDoc As New XmlDocument
        xDoc.Load(ConfigFile.FullName)
        For Each xNode In xDoc("configuration")("Usuario")

            If xNode.Name = "add" Then
                If xNode.Attributes.GetNamedItem("key").Value = Me.Name.ToString Then
                    ' Any value other than "1", including "0", gives a normal window.
                    If xNode.Attributes.GetNamedItem("value").Value = "1" Then
                        Me.WindowState = FormWindowState.Maximized
                    Else
                        Me.WindowState = FormWindowState.Normal
                    End If
                End If

                If xNode.Attributes.GetNamedItem("key").Value = Me.Name.ToString & "Color1" Then
                    Me.TopLeftColor.Color = System.Drawing.Color.FromName(xNode.Attributes.GetNamedItem("value").Value.ToString)
                End If

                If xNode.Attributes.GetNamedItem("key").Value = Me.Name.ToString & "Color2" Then
                    Me.BottomRightColor.Color = System.Drawing.Color.FromName(xNode.Attributes.GetNamedItem("value").Value.ToString)
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Mirrors Configuraciones: it loads the same file, overwrites only the values of keys already
    ''' present (missing keys are not added), and saves the whole document back. Window state is
    ''' stored as "1" for maximized and "0" otherwise; the colors come from Color1 and Color2 as
    ''' last set by ColorChanged.
    ''' </summary>
    Private Sub _Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing

        Dim ActualAssembly As Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly
        Dim SpyTrackAsmPath As String = ActualAssembly.Location
        Dim dirArch As String = SpyTrackAsmPath
        dirArch = Path.GetDirectoryName(SpyTrackAsmPath)
        Dim ConfigFile As New System.IO.FileInfo(dirArch + "\ElriVo.xml")
        Dim xNode As XmlNode
        Dim xDoc As New XmlDocument
        xDoc.Load(ConfigFile.FullName)
        For Each xNode In xDoc("configuration")("Usuario")

            If xNode.Name = "add" Then

                If xNode.Attributes.GetNamedItem("key").Value = Me.Name.ToString Then
                    If Me.WindowState = FormWindowState.Maximized Then
                        xNode.Attributes.GetNamedItem("value").Value = "1"
                    Else
                        xNode.Attributes.GetNamedItem("value").Value = "0"
                    End If
                End If

                If xNode.Attributes.GetNamedItem("key").Value = Me.Name.ToString & "Color1" Then
                    xNode.Attributes.GetNamedItem("value").Value = Color1
                End If

                If xNode.Attributes.GetNamedItem("key").Value = Me.Name.ToString & "Color2" Then
                    xNode.Attributes.GetNamedItem("value").Value = Color2
                End If
            End If
        Next
        xDoc.Save(ConfigFile.FullName)
    End Sub

    ''' <summary>
    ''' Attached to the form's KeyPress in texto; character 27 is Escape, which closes the form.
    ''' </summary>
    Private Sub Salir(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)
        Dim KeyAscii As Short = Asc(e.KeyChar)
        If KeyAscii = 27 Then
            Me.Close()
        End If
    End Sub
#End Region

#Region "Funciones "
    ''' <summary>
    ''' Order matters: Limpiar sets Fecha2 to today before MonedaPredeterminada looks up the
    ''' exchange rate for that date, and Configuraciones runs afterwards so stored window state and
    ''' colors win.
    ''' </summary>
    Private Sub _Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load

        Principal.AsignarEventos(Me)
        Limpiar()

        texto()
        Configuraciones()

    End Sub

    ''' <summary>
    ''' Besides the captions, it attaches Salir to the form's KeyPress; each call adds one more
    ''' handler, and _Load is its only caller here.
    ''' </summary>
    Public Sub texto()

        Me.Label1.Text = "Banco*"
        Me.Label3.Text = "Desde Nº de Cuenta*"
        Me.Label4.Text = "Hasta Nº de Cuenta*"
        Me.Label5.Text = "Desde Fecha"
        Me.Label6.Text = "Hasta Fecha"
        Me.Label7.Text = "Moneda*"
        Me.Label8.Text = "Cotización"
        Me.Label10.Text = "Desde Tipo de Débito*"
        Me.Label2.Text = "Hasta Tipo de Débito*"
        Me.Label16.Text = "Estado"
        Me.FlatCheckBox2.Text = "Fecha de Vencimiento"


        Me.cmdMostrar.Text = "&Mostrar"
        Me.cmdLimpiar.Text = "Li&mpiar"


        Me.Tool1.SetToolTip(Me.cmdMostrar, "Muestra el Informe")
        Me.Tool1.SetToolTip(Me.cmdLimpiar, "Limpia todos los criterios de seleccion")
        AddHandler KeyPress, AddressOf Salir

    End Sub

    ''' <summary>
    ''' Resets the criteria to their starting state: code boxes and description labels empty, Fecha1
    ''' empty, Fecha2 today, status list back to "NO DEBITADO", due-date check off, and the currency
    ''' back to the default with its rate. Campo_clave_tablas is set to 0, the value the lookup
    ''' handlers treat as no selection.
    ''' </summary>
    Public Sub Limpiar()

        Me.TextBox1.Text = ""
        Me.TextBox3.Text = ""
        Me.TextBox4.Text = ""
        Me.TextBox5.Text = ""
        Me.TextBox6.Text = ""
        Me.TextBox7.Text = ""

        Fecha1.ResetText()
        Fecha2.ResetText()
        ' Fecha2 must hold a date before MonedaPredeterminada runs, because MonedaCotizacion reads
        ' Fecha2.FechaCadena for the rate lookup.
        Me.Fecha2.Text = Today.ToShortDateString

        Me.Label9.Text = ""
        Me.Label11.Text = ""
        Me.Label12.Text = ""
        Me.Label13.Text = ""
        Me.Label14.Text = ""
        Me.Label15.Text = ""

        cargarcombobox()

        FlatCheckBox2.Checked = False

        Campo_clave_tablas = 0
        MonedaPredeterminada()
        TextBox1.Focus()
    End Sub

    ''' <summary>
    ''' Takes row 0 of the default currency from funcion.Predeterminado and fills TextBox5 (Tag =
    ''' CODMONEDA, Text = NUMMONEDA) and Label13, then sets decimals and the rate. If no row comes
    ''' back, Rows(0) throws, the Catch swallows it, and Finally sees an empty TextBox5 and asks the
    ''' user to enter a currency.
    ''' </summary>
    Private Sub MonedaPredeterminada()
        Try

            Dim dtMoneda As New DataTable
            dtMoneda = funcion.Predeterminado("CODMONEDA", "NUMMONEDA", "DESMONEDA", "MONEDA", EmpCodigo, "PRIORIDAD").Tables("Table")

            Me.TextBox5.Tag = dtMoneda.Rows(0)("CODMONEDA")
            Me.TextBox5.Text = dtMoneda.Rows(0)("NUMMONEDA")
            Me.Label13.Text = dtMoneda.Rows(0)("DESMONEDA")
            DecimalMoneda()
            MonedaCotizacion()

        Catch
        Finally
            If (Me.TextBox5.Text = "") Then
                Mensaje("No existe una moneda predeterminada, por favor ingrese una")
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Looks up the currency in TextBox5.Tag for the Fecha2 date and writes COTIZACION1VENTA from
    ''' the first row into TxtMoneda1. A failed or empty lookup is caught; Finally then warns when
    ''' the box is empty or holds 0, so a stored rate of zero also triggers the message.
    ''' </summary>
    Private Sub MonedaCotizacion()
        Try
            Dim dtMoneda As New DataTable
            dtMoneda = funcion.Moneda_Cotizacion(EmpCodigo, CLng(Me.TextBox5.Tag), Me.Fecha2.FechaCadena).Tables("Table")
            Me.TxtMoneda1.TextoSQL(dtMoneda.Rows(0)("COTIZACION1VENTA"))
        Catch ex As Exception
        Finally
            If (Me.TxtMoneda1.Text = "" OrElse CDbl(Me.TxtMoneda1.Text) = 0) Then
                Mensaje("No existe una cotización cargada para la fecha " & Me.Fecha2.FechaCadena & " , por favor ingrese una")
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Sets two separate decimal counts: TxtMoneda1 shows 0 or CANDECIMALESIMPORTE decimals
    ''' depending on the company setting from funcion.DecimalPrincipal, while canDecimales, which
    ''' goes to the report, is 0 only when the currency's DECIMALES column reads "0".
    ''' </summary>
    Private Sub DecimalMoneda()

        If funcion.DecimalPrincipal(EmpCodigo) = False Then
            Me.TxtMoneda1.TxtMonedaDecimales = 0
        Else
            Me.TxtMoneda1.TxtMonedaDecimales = CANDECIMALESIMPORTE
        End If

        If funcion.Descripcion_Tabla("DECIMALES", "MONEDA", "CODMONEDA", Me.TextBox5.Tag, EmpCodigo) = "0" Then
            canDecimales = 0
        Else
            canDecimales = CInt(CANDECIMALESIMPORTE)
        End If

    End Sub

    ''' <summary>
    ''' The KeyPress handlers share one pattern: InStr returns 0 for a character not in
    ''' StringCadena, which equals False, so the key is rejected; KeyAscii 0 at the end sets Handled
    ''' and the character never reaches the box. Enter (13) moves to the next field, and in the code
    ''' boxes "*" (42) opens a lookup and is itself swallowed.
    ''' </summary>
    Private Sub TextBox1_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox1.KeyPress
        Dim KeyAscii As Short = Asc(e.KeyChar)

        If InStr(StringCadena, (Chr(KeyAscii))) = False Then
            KeyAscii = 0
        Else
            If KeyAscii = 13 Then
                Me.TextBox3.Focus()
            End If

            If KeyAscii = 42 Then
                Buscar_Tabla("BANCO", "DESBANCO", "CODBANCO", "NUMBANCO", "Buscar Banco", "", "", "", "", "", "", "", "", "", "", "", "")
                ' Campo_clave_tablas, Campo_numero_tablas and Campo_descripcion_tablas are shared
                ' values read after Buscar_Tabla returns; a nonzero key counts as a chosen row,
                ' and the box keeps the key in Tag, the number in Text and the description in the
                ' label.
                If Campo_clave_tablas <> 0 Then
                    Me.TextBox1.Tag = Campo_clave_tablas
                    Me.TextBox1.Text = Campo_numero_tablas
                    Me.Label9.Text = Campo_descripcion_tablas
                End If
                KeyAscii = 0
            End If
        End If

        If KeyAscii = 0 Then
            e.Handled = True
        End If

    End Sub

    ''' <summary>
    ''' Same pattern as TextBox1, but the lookup is limited to accounts whose C.CODBANCO equals
    ''' Val(TextBox1.Tag), the bank picked in the first box.
    ''' </summary>
    Private Sub TextBox3_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox3.KeyPress
        Dim KeyAscii As Short = Asc(e.KeyChar)

        If InStr(StringCadena, (Chr(KeyAscii))) = False Then
            KeyAscii = 0
        Else
            If KeyAscii = 13 Then
                Me.TextBox4.Focus()
            End If

            If KeyAscii = 42 Then
                Buscar_Tabla("CUENTABANCARIA C INNER JOIN BANCO B ON C.CODBANCO = B.CODBANCO",
                             "C.DESCRIPCION", "C.CODBANCO", "C.NUMCUENTA", "Buscar Cuenta",
                             "C.CODBANCO = " & Val(Me.TextBox1.Tag) & " AND C.CODEMPRESA = ", "", "", "RTRIM(B.DESBANCO)", "Banco",
                             "", "", "", "", "", "", "")

                If Campo_clave_tablas <> "0" Then
                    Me.TextBox3.Tag = Campo_numero_tablas
                    Me.TextBox3.Text = Campo_numero_tablas
                    Me.Label11.Text = Campo_descripcion_tablas
                End If
                KeyAscii = 0
            End If
        End If

        If KeyAscii = 0 Then
            e.Handled = True
        End If

    End Sub

    ''' <summary>
    ''' Same lookup as TextBox3 for the upper end of the account range; Enter moves on to TextBox6.
    ''' </summary>
    Private Sub TextBox4_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox4.KeyPress
        Dim KeyAscii As Short = Asc(e.KeyChar)

        If InStr(StringCadena, (Chr(KeyAscii))) = False Then
            KeyAscii = 0
        Else
            If KeyAscii = 13 Then
                Me.TextBox6.Focus()
            End If

            If KeyAscii = 42 Then
                Buscar_Tabla("CUENTABANCARIA C INNER JOIN BANCO B ON C.CODBANCO = B.CODBANCO",
                             "C.DESCRIPCION", "C.CODBANCO", "C.NUMCUENTA", "Buscar Cuenta",
                             "C.CODBANCO = " & Val(Me.TextBox1.Tag) & " AND C.CODEMPRESA = ", "", "", "RTRIM(B.DESBANCO)", "Banco",
                             "", "", "", "", "", "", "")
                If Campo_clave_tablas <> "0" Then
                    Me.TextBox4.Tag = Campo_numero_tablas
                    Me.TextBox4.Text = Campo_numero_tablas
                    Me.Label12.Text = Campo_descripcion_tablas
                End If
                KeyAscii = 0
            End If
        End If

        If KeyAscii = 0 Then
            e.Handled = True
        End If

    End Sub

    ''' <summary>
    ''' After a lookup here, decimals and the rate are recomputed only when focus leaves the box, in
    ''' TextBox5_Validated.
    ''' </summary>
    Private Sub TextBox5_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox5.KeyPress
        Dim KeyAscii As Short = Asc(e.KeyChar)

        If InStr(StringCadena, (Chr(KeyAscii))) = False Then
            KeyAscii = 0
        Else
            If KeyAscii = 13 Then
                Me.TxtMoneda1.Focus()
            End If

            If KeyAscii = 42 Then
                Buscar_Tabla("MONEDA", "DESMONEDA", "CODMONEDA", "NUMMONEDA", "Buscar Moneda", "", "", "", "", "", "", "", "", "", "", "", "")

                If Campo_clave_tablas <> 0 Then
                    Me.TextBox5.Tag = Campo_clave_tablas
                    Me.TextBox5.Text = Campo_numero_tablas
                    Me.Label13.Text = Campo_descripcion_tablas
                End If
                KeyAscii = 0
            End If
        End If

        If KeyAscii = 0 Then
            e.Handled = True
        End If

    End Sub

    ''' <summary>
    ''' Lower end of the debit type range; TextBox7 uses the same lookup for the upper end.
    ''' </summary>
    Private Sub TextBox6_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox6.KeyPress
        Dim KeyAscii As Short = Asc(e.KeyChar)

        If InStr(StringCadena, (Chr(KeyAscii))) = False Then
            KeyAscii = 0
        Else
            If KeyAscii = 13 Then
                Me.TextBox7.Focus()
            End If


            If KeyAscii = 42 Then
                Buscar_Tabla("TIPODEBITO", "DESTIPODEBITO", "CODTIPODEBITO", "NUMTIPODEBITO", "Buscar de Débito", "", "", "", "", "", "", "", "", "", "", "", "")
                If Campo_clave_tablas <> 0 Then
                    Me.TextBox6.Tag = Campo_clave_tablas
                    Me.TextBox6.Text = Campo_numero_tablas
                    Me.Label14.Text = Campo_descripcion_tablas
                End If
                KeyAscii = 0
            End If
        End If

        If KeyAscii = 0 Then
            e.Handled = True
        End If

    End Sub

    Private Sub TextBox7_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox7.KeyPress
        Dim KeyAscii As Short = Asc(e.KeyChar)

        If InStr(StringCadena, (Chr(KeyAscii))) = False Then
            KeyAscii = 0
        Else
            If KeyAscii = 13 Then
                Me.Fecha1.Focus()
            End If


            If KeyAscii = 42 Then
                Buscar_Tabla("TIPODEBITO", "DESTIPODEBITO", "CODTIPODEBITO", "NUMTIPODEBITO", "Buscar de Débito", "", "", "", "", "", "", "", "", "", "", "", "")
                If Campo_clave_tablas <> 0 Then
                    Me.TextBox7.Tag = Campo_clave_tablas
                    Me.TextBox7.Text = Campo_numero_tablas
                    Me.Label15.Text = Campo_descripcion_tablas
                End If
                KeyAscii = 0
            End If
        End If

        If KeyAscii = 0 Then
            e.Handled = True
        End If

    End Sub

    ''' <summary>
    ''' The date boxes and the rate box only filter characters and handle Enter; they have no
    ''' lookup.
    ''' </summary>
    Private Sub Fecha1_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Fecha1.KeyPress
        Dim KeyAscii As Short = Asc(e.KeyChar)

        If InStr(StringCadena, (Chr(KeyAscii))) = False Then
            KeyAscii = 0
        Else
            If KeyAscii = 13 Then
                Me.Fecha2.Focus()
            End If
        End If

        If KeyAscii = 0 Then
            e.Handled = True
        End If

    End Sub

    Private Sub Fecha2_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Fecha2.KeyPress
        Dim KeyAscii As Short = Asc(e.KeyChar)

        If InStr(StringCadena, (Chr(KeyAscii))) = False Then
            KeyAscii = 0
        Else
            If KeyAscii = 13 Then
                Me.TextBox5.Focus()
            End If
        End If

        If KeyAscii = 0 Then
            e.Handled = True
        End If

    End Sub

    Private Sub TxtMoneda1_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TxtMoneda1.KeyPress
        Dim KeyAscii As Short = Asc(e.KeyChar)

        If InStr(StringCadena, (Chr(KeyAscii))) = False Then
            KeyAscii = 0
        Else
            If KeyAscii = 13 Then
                Me.cmdMostrar.Focus()
            End If
        End If

        If KeyAscii = 0 Then
            e.Handled = True
        End If

    End Sub

    ''' <summary>
    ''' The arrow keys walk a fixed ring: TextBox1, TextBox3, TextBox4, TextBox6, TextBox7, Fecha1,
    ''' Fecha2, TextBox5, TxtMoneda1 and back to TextBox1; Up goes the other way, so Up here wraps
    ''' to TxtMoneda1.
    ''' </summary>
    Private Sub TextBox1_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox1.KeyDown
        Select Case e.KeyCode
            Case Keys.Up
                Me.TxtMoneda1.Focus()
            Case Keys.Down
                Me.TextBox3.Focus()
        End Select
    End Sub

    Private Sub TextBox3_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox3.KeyDown
        Select Case e.KeyCode
            Case Keys.Up
                Me.TextBox1.Focus()
            Case Keys.Down
                Me.TextBox4.Focus()
        End Select
    End Sub

    Private Sub TextBox4_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox4.KeyDown
        Select Case e.KeyCode
            Case Keys.Up
                Me.TextBox3.Focus()
            Case Keys.Down
                Me.TextBox6.Focus()
        End Select
    End Sub

    Private Sub TextBox5_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox5.KeyDown
        Select Case e.KeyCode
            Case Keys.Up
                Me.Fecha2.Focus()
            Case Keys.Down
                Me.TxtMoneda1.Focus()
        End Select
    End Sub

    Private Sub TextBox6_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox6.KeyDown
        Select Case e.KeyCode
            Case Keys.Up
                Me.TextBox4.Focus()
            Case Keys.Down
                Me.TextBox7.Focus()
        End Select
    End Sub

    Private Sub TextBox7_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox7.KeyDown
        Select Case e.KeyCode
            Case Keys.Up
                Me.TextBox6.Focus()
            Case Keys.Down
                Me.Fecha1.Focus()
        End Select
    End Sub

    Private Sub Fecha1_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Fecha1.KeyDown
        Select Case e.KeyCode
            Case Keys.Up
                Me.TextBox7.Focus()
            Case Keys.Down
                Me.Fecha2.Focus()
        End Select
    End Sub

    Private Sub Fecha2_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Fecha2.KeyDown
        Select Case e.KeyCode
            Case Keys.Up
                Me.Fecha1.Focus()
            Case Keys.Down
                Me.TextBox5.Focus()
        End Select
    End Sub

    Private Sub TxtMoneda1_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TxtMoneda1.KeyDown
        Select Case e.KeyCode
            Case Keys.Up
                Me.TextBox5.Focus()
            Case Keys.Down
                Me.TextBox1.Focus()
        End Select
    End Sub

    ''' <summary>
    ''' The Validated handlers check the typed code against its table, fill the matching description
    ''' label, and pass any returned text to Mensaje.
    ''' </summary>
    Private Sub TextBox1_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox1.Validated

        Mensaje(funcion.validacion_codigo_tabla_dependiente(cmdMostrar, Me.TextBox1, Me.Label9, "CODBANCO", "BANCO", "DESBANCO", "NUMBANCO", EmpCodigo))

    End Sub

    ''' <summary>
    ''' The extra condition ties the account to the chosen bank; a TextBox1.Tag of 3 gives "CODBANCO
    ''' = 3 AND NUMCUENTA".
    ''' </summary>
    Private Sub TextBox3_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox3.Validated

        Mensaje(funcion.descripcion_rango(Me.TextBox3, Me.Label11, "CODBANCO = " & Val(Me.TextBox1.Tag) & " AND NUMCUENTA", "CUENTABANCARIA", "DESCRIPCION", EmpCodigo))

    End Sub

    Private Sub TextBox4_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox4.Validated

        Mensaje(funcion.descripcion_rango(Me.TextBox4, Me.Label12, "CODBANCO = " & Val(Me.TextBox1.Tag) & " AND NUMCUENTA", "CUENTABANCARIA", "DESCRIPCION", EmpCodigo))

    End Sub


    ''' <summary>
    ''' Leaving the currency box empty puts the default currency back; otherwise decimals and the
    ''' rate are refreshed for the new currency and the current Fecha2 date.
    ''' </summary>
    Private Sub TextBox5_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox5.Validated

        Mensaje(funcion.validacion_codigo_tabla_dependiente(cmdMostrar, Me.TextBox5, Me.Label13, "CODMONEDA", "MONEDA", "DESMONEDA", "NUMMONEDA", EmpCodigo))
        If Me.TextBox5.Text = "" Then
            MonedaPredeterminada()
        Else
            DecimalMoneda()
            MonedaCotizacion()
        End If
    End Sub

    Private Sub TextBox6_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox6.Validated

        Mensaje(funcion.descripcion_rango(Me.TextBox6, Me.Label14, "NUMTIPODEBITO", "TIPODEBITO", "DESTIPODEBITO", EmpCodigo))

    End Sub

    Private Sub TextBox7_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox7.Validated

        Mensaje(funcion.descripcion_rango(Me.TextBox7, Me.Label15, "NUMTIPODEBITO", "TIPODEBITO", "DESTIPODEBITO", EmpCodigo))

    End Sub

    Private Sub Fecha1_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Fecha1.Validated
        Mensaje(Me.Fecha1.Mensaje)
    End Sub

    ''' <summary>
    ''' An empty "to" date is reset to today, so the rate lookup keeps a date to use.
    ''' </summary>
    Private Sub Fecha2_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Fecha2.Validated
        Mensaje(Me.Fecha2.Mensaje)
        If Me.Fecha2.FechaCadena = "" Then
            Me.Fecha2.Text = Today.ToShortDateString
        End If
    End Sub

    Private Sub cmdLimpiar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdLimpiar.Click
        Limpiar()
    End Sub

    ''' <summary>
    ''' Validaciones must pass before condiciones is rebuilt, and ArmarCondicion must run before the
    ''' report call because InfControlCargaDebitos only reads the field.
    ''' </summary>
    Private Sub cmdMostrar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdMostrar.Click
        If Validaciones() Then
            ArmarCondicion()
            InfControlCargaDebitos()
        End If
    End Sub

    ''' <summary>
    ''' Checks each range only when both ends are filled. Account and debit type ends are compared
    ''' as trimmed strings, so "10" counts as lower than "9"; dates are compared through FechaDate.
    ''' On failure it shows a message, focuses the "to" box and returns False.
    ''' </summary>
    Function Validaciones() As Boolean

        If Me.TextBox3.Text.Trim.Length <> 0 And Me.TextBox4.Text.Trim.Length <> 0 Then
            If Me.TextBox3.Text.Trim > Me.TextBox4.Text.Trim Then
                Mensaje("El Hasta no puede ser menor al desde. Favor Verifique....")
                Me.TextBox4.Focus()
                Return False
            End If
        End If

        If Me.TextBox6.Text.Trim.Length <> 0 And Me.TextBox7.Text.Trim.Length <> 0 Then
            If Me.TextBox6.Text.Trim > Me.TextBox7.Text.Trim Then
                Mensaje("El Hasta no puede ser menor al desde. Favor Verifique....")
                Me.TextBox7.Focus()
                Return False
            End If
        End If

        If Me.Fecha1.FechaCadena <> "" And Me.Fecha2.FechaCadena <> "" Then
            If Me.Fecha2.FechaDate < Me.Fecha1.FechaDate Then
                Mensaje("La fecha hasta no puede ser menor al desde")
                Me.Fecha2.Focus()
                Return False
            End If
        End If

        Return True

    End Function

    ''' <summary>
    ''' Doubles single quotes so typed text stays inside its SQL literal; O'Brien becomes O''Brien.
    ''' </summary>
    Private Function EscaparComillas(ByVal texto As String) As String
        Return texto.Replace("'", "''")
    End Function

    Sub ArmarCondicion()

        condiciones = ""
        Select Case Me.FlatComboBox1.SelectedItem
            Case "DEBITADO"
                condiciones = condiciones & " AND DEBITADO = 1 "
            Case "NO DEBITADO"
                condiciones = condiciones & " AND DEBITADO = 0 "
        End Select

        If Me.TextBox1.Text.Trim <> "" Then
            condiciones = condiciones & " AND B.NUMBANCO = '" & EscaparComillas(Me.TextBox1.Text.Trim) & " '"
        End If

        If Me.TextBox3.Text.Trim <> "" And Me.TextBox4.Text.Trim <> "" Then

            condiciones = condiciones & " AND CB.NUMCUENTA >= '" & EscaparComillas(Me.TextBox3.Text.Trim) & " '" & " AND CB.NUMCUENTA <= '" & EscaparComillas(Me.TextBox4.Text.Trim) & " '"

        End If

        If Me.TextBox3.Text.Trim <> "" And Me.TextBox4.Text.Trim = "" Then
            condiciones = condiciones & " AND CB.NUMCUENTA >= '" & EscaparComillas(Me.TextBox3.Text.Trim) & " '"
        End If

        If Me.TextBox3.Text.Trim = "" And Me.TextBox4.Text.Trim <> "" Then
            condiciones = condiciones & " AND CB.NUMCUENTA <= '" & EscaparComillas(Me.TextBox4.Text.Trim) & " '"
        End If

        If Me.TextBox6.Text.Trim <> "" And Me.TextBox7.Text.Trim <> "" Then

            condiciones = condiciones & " AND TD.NUMTIPODEBITO >= '" & EscaparComillas(Me.TextBox6.Text.Trim) & " '" & " AND TD.NUMTIPODEBITO <= '" & EscaparComillas(Me.TextBox7.Text.Trim) & " '"

        End If

        If Me.TextBox6.Text.Trim <> "" And Me.TextBox7.Text.Trim = "" Then
            condiciones = condiciones & " AND TD.NUMTIPODEBITO >= '" & EscaparComillas(Me.TextBox6.Text.Trim) & " '"
        End If

        If Me.TextBox6.Text.Trim = "" And Me.TextBox7.Text.Trim <> "" Then
            condiciones = condiciones & " AND TD.NUMTIPODEBITO <= '" & EscaparComillas(Me.TextBox7.Text.Trim) & " '"
        End If

        If FlatCheckBox2.Checked = False Then

            If Me.Fecha1.FechaCadena <> "" And Me.Fecha2.FechaCadena <> "" Then
                condiciones = condiciones & " AND D.FECHA >= CAST('" & EscaparComillas(Me.Fecha1.FechaCadena) & "' AS DATETIME)" & " AND D.FECHA <= CAST('" & EscaparComillas(Me.Fecha2.FechaCadena) & "' AS DATETIME)"
            End If

            If Me.Fecha1.FechaCadena <> "" And Me.Fecha2.FechaCadena = "" Then
                condiciones = condiciones & " AND D.FECHA >= CAST('" & EscaparComillas(Me.Fecha1.FechaCadena) & "' AS DATETIME) "
            End If

            If Me.Fecha1.FechaCadena = "" And Me.Fecha2.FechaCadena <> "" Then
                condiciones = condiciones & " AND D.FECHA <= CAST('" & EscaparComillas(Me.Fecha2.FechaCadena) & "' AS DATETIME)"
            End If
        Else
            If Me.Fecha1.FechaCadena <> "" And Me.Fecha2.FechaCadena <> "" Then
                condiciones = condiciones & " AND D.FECHAVENCIMIENTO >= CAST('" & EscaparComillas(Me.Fecha1.FechaCadena) & "' AS DATETIME)" & " AND D.FECHAVENCIMIENTO <= CAST('" & EscaparComillas(Me.Fecha2.FechaCadena) & "' AS DATETIME)"
            End If

            If Me.Fecha1.FechaCadena <> "" And Me.Fecha2.FechaCadena = "" Then
                condiciones = condiciones & " AND D.FECHAVENCIMIENTO >= CAST('" & EscaparComillas(Me.Fecha1.FechaCadena) & "' AS DATETIME) "
            End If

            If Me.Fecha1.FechaCadena = "" And Me.Fecha2.FechaCadena <> "" Then
                condiciones = condiciones & " AND D.FECHAVENCIMIENTO <= CAST('" & EscaparComillas(Me.Fecha2.FechaCadena) & "' AS DATETIME)"
            End If
        End If

    End Sub

    Public Sub InfControlCargaDebitos()
        ''instanciamos form de visualizador
        Ver = New VerInformes

        If Me.FlatComboBox1.SelectedItem = "TODOS" Then
            reporte = New Reportes.infRangoControlCargaDebitos
        Else
            reporte = New Reportes.infRangoDebitosPorEstado
        End If
        reporte.SetDataSource(informe.infRangoControlCargaDebito(Me.Label9.Text.Trim, Me.TextBox3.Text.Trim, Me.Label11.Text.Trim,
                                                              Me.TextBox4.Text.Trim, Me.Label12.Text.Trim, Me.Label14.Text.Trim, Me.Label15.Text.Trim, Me.Fecha1.FechaCadena, Me.Fecha2.FechaCadena,
                                                              CLng(TextBox5.Tag), Me.Label13.Text.Trim, Me.TxtMoneda1.Text, canDecimales, condiciones, Me.FlatComboBox1.SelectedItem, 0))

        Ver.MyCrystalReportViewer1.DisplayGroupTree = False

        'le pasamos el reporte y los parametros
        Ver.MyCrystalReportViewer1.ReportSource = reporte

        Ver.WindowState = FormWindowState.Maximized
        Ver.Show()
    End Sub

    ''' <summary>
    ''' The item texts must match the strings ArmarCondicion and InfControlCargaDebitos compare
    ''' against, and SelectedIndex 2 makes "NO DEBITADO" the default.
    ''' </summary>
    Private Sub cargarcombobox()
        Me.FlatComboBox1.Items.Clear()
        Me.FlatComboBox1.Items.Add("TODOS")
        Me.FlatComboBox1.Items.Add("DEBITADO")
        Me.FlatComboBox1.Items.Add("NO DEBITADO")
        Me.FlatComboBox1.SelectedIndex = 2
    End Sub
#End Region


End Class
End Namespace
