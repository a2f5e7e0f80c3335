' Runs the purchase exchange-difference accounting integration for an optional purchase-date
' range, with a diagonal gradient background. On Load, Texto sets captions, Limpiar resets the
' dates and looks up the main currency and module codes, Configuraciones reads window state and
' colors from ElriVo.xml, and AsignarEventos styles the controls. On cmdIntegrar, Validaciones
' checks the dates, then TipoIntegracion builds the shared condiciones fragment and shows
' suppliers and expense types lacking accounts in a confirmation dialog. It then calls a daily or
' monthly method on welriTix and shows the message it returns.
Imports System.Data.SqlClient

Namespace Integracion_Contable
Public Class frmIntegracionContableComprasDiferenciaCambio

    ''' <summary>
    ''' Its DiferenciaCambioCompraProv and DiferenciaCambioMES calls do the integration, and the
    ''' returned value is shown as the result message.
    ''' </summary>
    Private welriTix As New WelriTix.IntegracionContable
    ''' <summary>
    ''' Returns tables of suppliers or expense types without an assigned account, filtered by the
    ''' same condition text used for the integration.
    ''' </summary>
    Private VerificaCuentasContables As New sentVerificaCuentasContables.VerificaCuentasContables
    Private sentFuncion As New Funcion.Funcion
    Private sentIva As New SentIva.Iva
    Dim Color1 As String
    Dim Color2 As String
    Dim temp_cuentaContable As String
    Dim codigo_Contable As String

    ''' <summary>
    ''' SQL fragment that starts with "AND", or is empty when neither date is set; ArmarCondicion
    ''' rebuilds it before each integration.
    ''' </summary>
    Dim condiciones As String
    ''' <summary>
    ''' Shared with MakeTable and TipoIntegracion; each verification call replaces it with the table
    ''' that call returns.
    ''' </summary>
    Dim dt As New DataTable
    ''' <summary>
    ''' Set in Limpiar and passed unchanged to the integration call.
    ''' </summary>
    Dim codMonedaPrincipal As Long
    Dim CodModulo As Long

    ''' <summary>
    ''' Refresh forces OnPaintBackground to repaint with the newly picked colors.
    ''' </summary>
    Private Sub ColorChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TopLeftColor.ColorChanged, BottomRightColor.ColorChanged
        Me.Refresh()
        Color1 = TopLeftColor.Color.Name.ToString
        Color2 = BottomRightColor.Color.Name.ToString
    End Sub
    ''' <summary>
    ''' Fills the whole client area with a top-left to bottom-right gradient between the two picked
    ''' colors. Any exception is caught and dropped, which covers an empty client rectangle, where
    ''' LinearGradientBrush throws.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)
        Dim b As Drawing.Brush
        Try
            b = New Drawing2D.LinearGradientBrush(Me.ClientRectangle, TopLeftColor.Color, BottomRightColor.Color, Drawing2D.LinearGradientMode.ForwardDiagonal)
            e.Graphics.FillRectangle(b, Me.ClientRectangle)
        Catch ex As Exception
        Finally
            ' b stays Nothing when the brush constructor threw, so it is disposed only if it was
            ' created.
            If Not b Is Nothing Then b.Dispose()
        End Try
    End Sub
#Region "Configuraciones Adicionales"
    ''' <summary>
    ''' Goes through the add elements under configuration/Usuario. Key IntegracionContableCompras
    ''' with value "1" maximizes the form, and any other value gives Normal. The two color keys go
    ''' through Color.FromName, so an unknown name gives a color whose components are all zero.
    ''' </summary>
    Public Sub Configuraciones()
        Dim miAssemblyActual2 As System.Reflection.Assembly
        miAssemblyActual2 = System.Reflection.Assembly.GetExecutingAssembly()
        Dim s As String = miAssemblyActual2.Location
        Dim si, si2 As String
        si2 = s
        si = System.IO.Path.GetDirectoryName(s)
        ' Reads ElriVo.xml from the folder of the running assembly. Nothing catches a missing
        ' file here, so the error leaves Load.
        Dim configFile As New System.IO.FileInfo(si & "\ElriVo.xml")
        Dim configDoc As New System.Xml.XmlDocument
        configDoc.Load(configFile.FullName)
        Dim nodo As System.Xml.XmlNode
        ' A missing configuration or Usuario element leaves Nothing here and the loop throws. An
        ' add node without key or value attributes throws on .Value.
        For Each nodo In configDoc("configuration")("Usuario")
            If nodo.Name = "add" Then
                If nodo.Attributes.GetNamedItem("key").Value = "IntegracionContableCompras" Then
                    If nodo.Attributes.GetNamedItem("value").Value = "1" Then
                        Me.WindowState = FormWindowState.Maximized
                    Else
                        Me.WindowState = FormWindowState.Normal
                    End If
                End If

                If nodo.Attributes.GetNamedItem("key").Value = "IntegracionContableComprasColor1" Then
                    Me.TopLeftColor.Color = Color.FromName(nodo.Attributes.GetNamedItem("value").Value.ToString)
                End If

                If nodo.Attributes.GetNamedItem("key").Value = "IntegracionContableComprasColor2" Then
                    Me.BottomRightColor.Color = Color.FromName(nodo.Attributes.GetNamedItem("value").Value.ToString)
                End If
            End If
        Next
    End Sub
#End Region
#Region "Asignar Eventos Controles"
    ''' <summary>
    ''' Visits only the direct children of elControl and matches exact type names, so controls
    ''' nested in a container keep their font and color and get no Escape handler. Every visited
    ''' control gets Salir, whatever its type.
    ''' </summary>
    Private Sub AsignarEventos(ByVal elControl As Windows.Forms.Control)
        Dim sentFuncion As New Funcion.Funcion
        ' Each size is the global TAMANO value plus a quarter point; for example "8" gives 8.25.
        Dim TAMANOLETRA1 As Single = CDbl(TAMANO1) + 0.25
        Dim TAMANOLETRA2 As Single = CDbl(TAMANO2) + 0.25
        Dim TAMANOLETRA3 As Single = CDbl(TAMANO3) + 0.25
        Dim TAMANOLETRA4 As Single = CDbl(TAMANO4) + 0.25
        For Each control As Control In elControl.Controls
            AddHandler control.KeyPress, AddressOf Salir
            If control.GetType.Name = "TextBox" Or _
            control.GetType.Name = "RadioButton" Or _
            control.GetType.Name = "TxtConta" Or _
            control.GetType.Name = "ComboBox" Then
                control.Font = New Font("Microsoft Sans Serif", TAMANOLETRA1, FontStyle.Regular, GraphicsUnit.Point, CType(0, Byte))
                ' The red, green and blue parts are taken from CONCOLOR1 through sentFuncion and
                ' combined into an opaque color.
                control.ForeColor = System.Drawing.Color.FromArgb(sentFuncion.ColorRed(CONCOLOR1), sentFuncion.ColorGreen(CONCOLOR1), sentFuncion.ColorBlue(CONCOLOR1))
            End If
            If control.GetType.Name = "Label" Or _
            control.GetType.Name = "GroupBox" Then
                control.Font = New Font("Microsoft Sans Serif", TAMANOLETRA2, FontStyle.Regular, GraphicsUnit.Point, CType(0, Byte))
                control.ForeColor = System.Drawing.Color.FromArgb(sentFuncion.ColorRed(CONCOLOR2), sentFuncion.ColorGreen(CONCOLOR2), sentFuncion.ColorBlue(CONCOLOR2))
            End If
            If control.GetType.Name = "CheckBox" Then
                control.Font = New Font("Microsoft Sans Serif", TAMANOLETRA1, FontStyle.Regular, GraphicsUnit.Point, CType(0, Byte))
                control.ForeColor = System.Drawing.Color.FromArgb(sentFuncion.ColorRed(CONCOLOR4), sentFuncion.ColorGreen(CONCOLOR4), sentFuncion.ColorBlue(CONCOLOR4))
            End If
            If control.GetType.Name = "Button" Then
                control.Font = New Font("Microsoft Sans Serif", TAMANOLETRA3, FontStyle.Regular, GraphicsUnit.Point, CType(0, Byte))
                control.ForeColor = System.Drawing.Color.FromArgb(sentFuncion.ColorRed(CONCOLOR3), sentFuncion.ColorGreen(CONCOLOR3), sentFuncion.ColorBlue(CONCOLOR3))
            End If
        Next
    End Sub
    ''' <summary>
    ''' ASCII 27 is Escape; it closes the form from any control wired in AsignarEventos.
    ''' </summary>
    Private Sub Salir(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)
        Dim KeyAscii As Short = Asc(e.KeyChar)
        If KeyAscii = 27 Then
            Me.Close()
        End If
    End Sub
#End Region
#Region "Initialize Controles"
    Private Sub Texto()
        Me.Label2.Text = "Desde Fecha"
        Me.Label3.Text = "Hasta Fecha"
        Me.GroupBox1.Text = "Formato"
        Me.CheckBox1.Text = "Diario"
        Me.CheckBox2.Text = "Mensual"
    End Sub
    ''' <summary>
    ''' The code lookups run on every call, so the Limpiar button queries them again. Fecha2 ends up
    ''' holding today's short date.
    ''' </summary>
    Public Sub Limpiar()
        Me.Fecha1.Text = ""
        Me.Fecha1.ResetText()
        Me.Fecha2.ResetText()
        Me.Fecha2.Text = Now.ToShortDateString

        ' Finds the CODMONEDA of the MONEDA row whose NUMMONEDA equals MONEDA1 for the current
        ' company.
        codMonedaPrincipal = sentFuncion.Validar_Tabla("CODMONEDA", "MONEDA", "NUMMONEDA", MONEDA1, EmpCodigo)

        ' Module code of the module described as "Diferencia de Cambio", passed to the integration
        ' call.
        CodModulo = sentFuncion.Validar_Tabla("CODMODULO", "MODULOS", "DESMODULO", "Diferencia de Cambio", EmpCodigo)

    End Sub
    ''' <summary>
    ''' Configuraciones can throw on a missing or malformed file, and then AsignarEventos does not
    ''' run.
    ''' </summary>
    Private Sub frmIntegracionContableComprasDiferenciaCambio_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Texto()
        Limpiar()
        Configuraciones()
        AsignarEventos(Me)
    End Sub
#End Region
#Region "Fechas con formato de fecha del programa"
    ''' <summary>
    ''' A key not found in StringCadena is turned into 0 and marked Handled, so it never reaches the
    ''' box. Enter moves focus to Fecha2 and '*' (42) shows Fecha1.Mensaje, but only if StringCadena
    ''' contains those characters.
    ''' </summary>
    Private Sub Fecha1_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Fecha1.KeyPress
        Dim KeyAscii As Short = Asc(e.KeyChar)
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
    ''' Same filtering as Fecha1, but Enter moves focus to cmdIntegrar.
    ''' </summary>
    Private Sub Fecha2_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Fecha2.KeyPress
        Dim KeyAscii As Short = Asc(e.KeyChar)
        If InStr(StringCadena, Chr(KeyAscii)) = 0 Then
            KeyAscii = 0
        Else
            If KeyAscii = 13 Then
                cmdIntegrar.Focus()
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
    ''' Down moves focus to Fecha2, and Up is left alone because this is the first field.
    ''' </summary>
    Private Sub Fecha1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Fecha1.KeyDown
        If (e.KeyCode = Windows.Forms.Keys.Down) Then
            Fecha2.Focus()
        ElseIf (e.KeyCode = Windows.Forms.Keys.Up) Then
        End If
    End Sub
    Private Sub Fecha2_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Fecha2.KeyDown
        If (e.KeyCode = Windows.Forms.Keys.Down) Then
        ElseIf (e.KeyCode = Windows.Forms.Keys.Up) Then
            Fecha1.Focus()
        End If
    End Sub
    Private Sub Fecha1_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Fecha1.Validated
        Mensaje(Fecha1.Mensaje)
    End Sub
    ''' <summary>
    ''' Leaving Fecha2 empty puts today back, so the upper bound falls back to the current date
    ''' after validation.
    ''' </summary>
    Private Sub Fecha2_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Fecha2.Validated
        Mensaje(Fecha2.Mensaje)

        If Fecha2.FechaCadena = "" Then
            Fecha2.Text = Today
        End If

    End Sub
#End Region
#Region "Botones de Menu"
    ''' <summary>
    ''' Integration starts only when the date range passes Validaciones.
    ''' </summary>
    Private Sub cmdIntegrar_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdIntegrar.Click
        If Validaciones() = True Then
            TipoIntegracion(sender, e)
        End If
    End Sub
    Private Sub cmdLimpiar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdLimpiar.Click
        Limpiar()
    End Sub
#End Region

    ''' <summary>
    ''' The order is checked only when both dates are present, and equal dates pass. For example,
    ''' desde 10/05 and hasta 05/05 shows the message, moves focus to Fecha2 and returns False.
    ''' </summary>
    Private Function Validaciones() As Boolean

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
    ''' Covers three cases. With both dates it gives a closed range; with only Fecha1, for example,
    ''' it gives "AND C.FECHACOMPRA &gt;= CAST('&lt;desde&gt;' AS DATETIME) ". Dates go in as text,
    ''' and the server's CAST turns them into DATETIME.
    ''' </summary>
    Private Sub ArmarCondicion()
        condiciones = ""

        If Fecha1.FechaCadena <> "" And Fecha2.FechaCadena <> "" Then
            condiciones = condiciones & "AND C.FECHACOMPRA >= CAST('" & Fecha1.FechaCadena & "' AS DATETIME) AND C.FECHACOMPRA <= CAST('" & Fecha2.FechaCadena & "' AS DATETIME) "
        End If

        If Fecha1.FechaCadena <> "" And Fecha2.FechaCadena = "" Then
            condiciones = condiciones & "AND C.FECHACOMPRA >= CAST('" & Fecha1.FechaCadena & "' AS DATETIME) "
        End If
        If Fecha1.FechaCadena = "" And Fecha2.FechaCadena <> "" Then
            condiciones = condiciones & "AND C.FECHACOMPRA <= CAST('" & Fecha2.FechaCadena & "' AS DATETIME) "
        End If

    End Sub

    ''' <summary>
    ''' The one confirmation dialog is used for both checks in turn. Cancel on either disposes it
    ''' and stops without integrating, and any other result goes on to the next step.
    ''' </summary>
    Private Sub TipoIntegracion(ByVal sender As System.Object, ByVal e As System.EventArgs)

        Dim ds As New DataSet()
        Dim FRMCONFIRMAINTEGRACION As New frmConfirmaIntegracion

        MakeTable()
        ArmarCondicion()

        dt = VerificaCuentasContables.VerificaProveedoresCompras(EmpCodigo, condiciones)

        'mostramos aquellos proveedores que no tengan una cuenta contable asignada para saber cuales son esas facturas que
        'no se van a integrar
        If (dt.Rows.Count > 0) Then
            'aqui mostrar los proveedores
            FRMCONFIRMAINTEGRACION.Text = "Proveedores"
            FRMCONFIRMAINTEGRACION.lblAtencion.Text = "Estos Proveedores no poseen una cuenta contable asignada, y sus facturas no se incluiran en este proceso..."
            FRMCONFIRMAINTEGRACION.lblMensaje.Text = "Desea continuar?"
            FRMCONFIRMAINTEGRACION.dgSaldo.CaptionText = "Proveedores"
            FRMCONFIRMAINTEGRACION.MakeStyleSaldo()
            FRMCONFIRMAINTEGRACION.dgSaldo.DataSource = dt

            FRMCONFIRMAINTEGRACION.ShowDialog()

            ' Clears the rows bound to the dialog grid once it has closed; the next call assigns a
            ' new table to dt.
            dt.Rows.Clear()

            If (FRMCONFIRMAINTEGRACION.DialogResult = Windows.Forms.DialogResult.Cancel) Then
                FRMCONFIRMAINTEGRACION.Dispose()
                Exit Sub
            End If

        End If

        dt = VerificaCuentasContables.VerificaTipoGastoCompra(EmpCodigo, condiciones)

        If (dt.Rows.Count > 0) Then
            FRMCONFIRMAINTEGRACION.Text = "Tipos de Gastos"
            FRMCONFIRMAINTEGRACION.lblAtencion.Text = "Estos Tipos de Gastos no poseen una cuenta contable asignada, y sus facturas no se incluiran en este proceso..."
            FRMCONFIRMAINTEGRACION.lblMensaje.Text = "Desea continuar?"
            FRMCONFIRMAINTEGRACION.dgSaldo.CaptionText = "Tipos de Gastos"
            FRMCONFIRMAINTEGRACION.MakeStyleSaldo()
            FRMCONFIRMAINTEGRACION.dgSaldo.DataSource = dt

            FRMCONFIRMAINTEGRACION.ShowDialog()

            dt.Rows.Clear()

            If (FRMCONFIRMAINTEGRACION.DialogResult = Windows.Forms.DialogResult.Cancel) Then
                FRMCONFIRMAINTEGRACION.Dispose()
                Exit Sub
            End If

        End If

        FRMCONFIRMAINTEGRACION.Dispose()

        Me.Refresh()
        ' The form stays disabled with a wait cursor during the call, and Finally restores both
        ' even when the call throws. The exception still leaves this method.
        Me.Enabled = False
        Me.Cursor = Cursors.WaitCursor
        Try
            ' With CheckBox1 (caption "Diario") checked, the daily method runs, even if CheckBox2
            ' is also checked. Otherwise the monthly one runs, including when neither box is
            ' checked.
            If (CheckBox1.Checked = True) Then
                MsgBox(welriTix.DiferenciaCambioCompraProv(EmpCodigo, UsuCodigo, CodModulo, CANDECIMALESIMPORTE, codMonedaPrincipal, SucCodigo, condiciones), MsgBoxStyle.Information, "Diferencia de Cambio")
            Else
                MsgBox(welriTix.DiferenciaCambioMES(EmpCodigo, UsuCodigo, CodModulo, CANDECIMALESIMPORTE, codMonedaPrincipal, SucCodigo, condiciones), MsgBoxStyle.Information, "Diferencia de Cambio")
            End If
        Finally
            Me.Enabled = True
            Me.Cursor = Cursors.Default
        End Try
        Fecha1.Focus()

    End Sub

    ''' <summary>
    ''' Gives dt two string columns, NUMERO and DESCRIPCION.
    ''' </summary>
    Private Sub MakeTable()

        dt = New DataTable("dt")
        dt.Clear()

        Dim dccnumero As New DataColumn("NUMERO", GetType(String))
        Dim dcdescripcion As New DataColumn("DESCRIPCION", GetType(String))
        dt.Columns.Add(dccnumero)
        dt.Columns.Add(dcdescripcion)

    End Sub


End Class
End Namespace
