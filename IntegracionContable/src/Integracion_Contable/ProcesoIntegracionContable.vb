' Drives a Windows Forms screen where the user picks a date range, a cost centre and which
' accounting areas to integrate, then starts the integration. On load it sets captions, resets the
' inputs to defaults, reads the window state and gradient colours from ElriVo.xml beside the
' assembly, and styles the top-level controls. When the form closes it writes the state and
' colours back to the same file. Key handlers on the two date fields and the cost-centre box
' filter keys, move focus, and open help or search with '*'. The Integrar button runs
' TipoIntegracion only after Validaciones passes, and ArmarCondicion turns the dates into SQL
' filter fragments held in the condition fields.
Imports System.Data.SqlClient
Imports System.Xml
Imports System.IO
Imports System.Drawing.Drawing2D
Imports System.ComponentModel

Namespace Integracion_Contable
Partial Public Class ProcesoIntegracionContable

    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' Colour names captured in ColorChanged; _Closing writes them back to the XML file, so they
    ''' only change when the user changes a colour picker.
    ''' </summary>
    Private Color1, Color2 As String
    ''' <summary>
    ''' SQL fragment filtering on FECHA; ArmarCondicion rebuilds it and it starts with "AND " so it
    ''' can be appended after an existing WHERE clause.
    ''' </summary>
    Private condiciones As String
    Private condicionSucursal As String
    ''' <summary>
    ''' Date filter for NC.FECHACOMPROBANTE; unlike the other fragments it starts with " WHERE", so
    ''' it must be used where the query has no WHERE of its own.
    ''' </summary>
    Private condicionesNotaCredito As String
    ''' <summary>
    ''' Date filter on TR.FECHATRANSFERENCIA, also starting with "AND ".
    ''' </summary>
    Private condicionesTransferenciasProduccion As String
    ''' <summary>
    ''' Code of the currency whose number is MONEDA1, looked up in Limpiar for the current company.
    ''' </summary>
    Private codMonedaPrincipal As Long

#Region " Windows Form Designer generated code "


    Friend WithEvents RadioButton7 As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButton15 As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButton23 As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButton26 As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButton29 As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButton32 As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButton20 As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButton35 As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButton38 As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButton4 As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButton2 As System.Windows.Forms.RadioButton
    Friend WithEvents label4 As System.Windows.Forms.TextBox
    Friend WithEvents CheckBox21 As System.Windows.Forms.CheckBox
    Friend WithEvents RadioButton41 As System.Windows.Forms.RadioButton

#End Region

    ''' <summary>
    ''' Both colour pickers share this handler; Refresh forces OnPaintBackground to redraw the
    ''' gradient with the new colour.
    ''' </summary>
    Private Sub ColorChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TopLeftColor.ColorChanged, BottomRightColor.ColorChanged

        'make sure the background is repainted
        Me.Refresh()

        ' Both names are taken on every change, so Color1 and Color2 always describe the pair of
        ' pickers, not only the one that fired.
        Color1 = TopLeftColor.Color.Name.ToString
        Color2 = BottomRightColor.Color.Name.ToString

    End Sub

    ''' <summary>
    ''' Paints the form background as a diagonal gradient from the top-left colour to the
    ''' bottom-right colour instead of the default flat fill.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)

        Dim brochaFondo As Brush

        ' The brush is rebuilt on each paint from the current ClientRectangle, so the gradient
        ' stretches to the form's size after a resize.
        Try
            ' recreate the brush to account for resizing
            brochaFondo = New LinearGradientBrush(ClientRectangle, Me.TopLeftColor.Color, Me.BottomRightColor.Color, LinearGradientMode.ForwardDiagonal)

            e.Graphics.FillRectangle(brochaFondo, ClientRectangle)
        Catch
            ' probably resized too small
        Finally
            ' If the constructor threw, brochaFondo is still Nothing, hence the check before
            ' Dispose.
            If Not brochaFondo Is Nothing Then brochaFondo.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Applies the saved per-user settings: only "add" children of configuration/Usuario are read,
    ''' and only the three keys below are acted on; other keys are ignored.
    ''' </summary>
    Public Sub Configuraciones()

        'Tomo la configuracion xml para el usuario
        Dim directorio As Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly
        Dim rutacompleta As String = directorio.Location
        Dim rutaBin As String = rutacompleta
        ' rutaBin is the folder of the running assembly, so the config file travels with the
        ' executable rather than the working directory.
        rutaBin = System.IO.Path.GetDirectoryName(rutacompleta)

        ' ElriVo.xml is read from the folder of the executing assembly, and Load throws if the
        ' file is not there.
        Dim ArchivoXMLConfig As New FileInfo(rutaBin + "\ElriVo.xml")
        Dim ArchivoXML As New XmlDocument
        Dim Totalista As XmlNode
        Dim listahijos As XmlNodeList

        ArchivoXML.Load(ArchivoXMLConfig.FullName)

        ' Item returns Nothing when the configuration or Usuario element is absent, so both must
        ' exist in ElriVo.xml.
        listahijos = ArchivoXML.Item("configuration").Item("Usuario").ChildNodes

        'Recorro todos los hijos para tomar el valor segun la clave asociada
        For Each Totalista In listahijos
            If Totalista.Name = "add" Then
                ' The stored value "1" means maximized; any other value restores the normal state.
                If Totalista.Attributes.GetNamedItem("key").Value = "ProcesoIntegracionContable" Then
                    If Totalista.Attributes.GetNamedItem("value").Value = "1" Then
                        ' 2 and 0 are FormWindowState.Maximized and Normal; _Closing writes the
                        ' same "1"/"0" convention back.
                        Me.WindowState = 2
                    Else
                        Me.WindowState = 0
                    End If
                End If

                ' Colours are stored by name and rebuilt with Color.FromName, matching the Name
                ' strings that ColorChanged records.
                If Totalista.Attributes.GetNamedItem("key").Value = "ProcesoIntegracionContableColor1" Then
                    Me.TopLeftColor.Color = Color.FromName(Totalista.Attributes.GetNamedItem("value").Value.ToString)
                End If

                If Totalista.Attributes.GetNamedItem("key").Value = "ProcesoIntegracionContableColor2" Then
                    Me.BottomRightColor.Color = Color.FromName(Totalista.Attributes.GetNamedItem("value").Value.ToString)
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Shows a message in the auto-hiding popup; the text "0" is the sentinel for no message, so
    ''' callers can pass a control's Mensaje unconditionally.
    ''' </summary>
    Public Sub Mensaje(ByVal mensaje_desplegar As String)

        If Not mensaje_desplegar = "0" Then

            WinPopup1.WinPopupTitulo = "ElriVo"
            WinPopup1.WinPopupMensaje = mensaje_desplegar
            WinPopup1.WinPopupAutoHide = True
            WinPopup1.WinPopupGosthSpeed = 25
            WinPopup1.WinPopupAutoShow = True
            WinPopup1.WinPopupGosth = True

        End If

    End Sub


    ''' <summary>
    ''' Styles and wires the direct children of elControl only; called with Me, nested controls
    ''' inside group boxes are not reached.
    ''' </summary>
    Private Sub AsignarEventos(ByVal elControl As Control)

        ' --------------------------------------------------------------------------------------
        '                       ASIGNA EVENTOS A LOS CONTROLES  
        ' --------------------------------------------------------------------------------------

        Dim sentFuncion As New Funcion.Funcion
        ' Each size is the configured TAMANO value plus 0.25 points, e.g. TAMANO1 = 8 gives an
        ' 8.25 pt font.
        Dim TamanoFuente1 As Single = CType(TAMANO1 + 0.25, Single)
        Dim TamanoFuente2 As Single = CType(TAMANO2 + 0.25, Single)
        Dim TamanoFuente3 As Single = CType(TAMANO3 + 0.25, Single)
        Dim TamanoFuente4 As Single = CType(TAMANO4 + 0.25, Single)
        Dim objControl As Control

        For Each objControl In elControl.Controls

            ' Every top-level child gets the Esc handler, so Esc closes the form whichever of them
            ' has focus.
            AddHandler objControl.KeyPress, AddressOf Salir

            ' Matching is on the exact runtime type name, so a subclass is restyled only if its
            ' name is listed, as TxtConta is.
            If objControl.GetType.Name = "TextBox" Or objControl.GetType.Name = "RadioButton" Or objControl.GetType.Name = "TxtConta" Or objControl.GetType.Name = "ComboBox" Then
                objControl.Font = New Font("Microsoft Sans Serif", TamanoFuente1, FontStyle.Regular, GraphicsUnit.Point, CType(0, Byte))
                objControl.ForeColor = Color.FromArgb(CType(sentFuncion.ColorRed(CONCOLOR1), Byte), CType(sentFuncion.ColorGreen(CONCOLOR1), Byte), CType(sentFuncion.ColorBlue(CONCOLOR1), Byte))
            End If

            ' Labels and group boxes use the second size and colour, so captions stand apart from
            ' input controls.
            If objControl.GetType.Name = "Label" Or objControl.GetType.Name = "GroupBox" Then
                objControl.Font = New Font("Microsoft Sans Serif", TamanoFuente2, FontStyle.Regular, GraphicsUnit.Point, CType(0, Byte))
                objControl.ForeColor = Color.FromArgb(CType(sentFuncion.ColorRed(CONCOLOR2), Byte), CType(sentFuncion.ColorGreen(CONCOLOR2), Byte), CType(sentFuncion.ColorBlue(CONCOLOR2), Byte))
            End If

            ' Check boxes share the input font size but take the fourth colour.
            If objControl.GetType.Name = "CheckBox" Then
                objControl.Font = New Font("Microsoft Sans Serif", TamanoFuente1, FontStyle.Regular, GraphicsUnit.Point, CType(0, Byte))
                objControl.ForeColor = Color.FromArgb(CType(sentFuncion.ColorRed(CONCOLOR4), Byte), CType(sentFuncion.ColorGreen(CONCOLOR4), Byte), CType(sentFuncion.ColorBlue(CONCOLOR4), Byte))
            End If

            ' Buttons get their own size and colour, the third of each.
            If objControl.GetType.Name = "Button" Then
                objControl.Font = New Font("Microsoft Sans Serif", TamanoFuente3, FontStyle.Regular, GraphicsUnit.Point, CType(0, Byte))
                objControl.ForeColor = Color.FromArgb(CType(sentFuncion.ColorRed(CONCOLOR3), Byte), CType(sentFuncion.ColorGreen(CONCOLOR3), Byte), CType(sentFuncion.ColorBlue(CONCOLOR3), Byte))
            End If

        Next

    End Sub

    ''' <summary>
    ''' KeyPress handler added by AsignarEventos; closing the form also runs _Closing, which saves
    ''' the settings.
    ''' </summary>
    Private Sub Salir(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)

        ' --------------------------------------------------------------------------------------
        '                       ESC PARA SALIR                  
        ' --------------------------------------------------------------------------------------

        Dim KeyAscii As Short = 0
        KeyAscii = CShort(Asc(e.KeyChar))

        ' 27 is the ASCII code of the Esc key.
        If KeyAscii = 27 Then Me.Close()

    End Sub

    ''' <summary>
    ''' Sets the Spanish captions for the labels and the 25 area check boxes; Limpiar and the
    ''' integration use the check boxes by their numbers.
    ''' </summary>
    Private Sub Texto()

        ' ---------------------------------------------------------------------------------------
        '                           CAPTURA DEL LENGUAJE
        ' ---------------------------------------------------------------------------------------

        Label2.Text = "Desde Fecha"
        Label3.Text = "Hasta Fecha"
        Label8.Text = "Integrar a Centro de Costo*"
        CheckBox1.Text = "Compras -Stock"
        CheckBox2.Text = "Compras -Proveedores"
        CheckBox3.Text = "Ventas -Stock"
        CheckBox4.Text = "Ventas -Clientes"
        CheckBox5.Text = "Costo de Ventas"
        CheckBox6.Text = "Cobro a Clientes"
        CheckBox7.Text = "Devolución de Ventas"
        CheckBox8.Text = "Bancos - Cheques"
        CheckBox9.Text = "Bancos - Depósitos"
        CheckBox10.Text = "Pago a Proveedores"
        CheckBox11.Text = "Devolución de Compras"
        CheckBox12.Text = "Diferencia de Cambio"
        CheckBox13.Text = "Retenciones"
        CheckBox14.Text = "Balanceado"
        CheckBox15.Text = "Derivados"
        CheckBox16.Text = "Fabrica"
        CheckBox17.Text = "Cocinados"
        CheckBox18.Text = "Ajustes"
        CheckBox19.Text = "Producción Matadero"
        CheckBox20.Text = "Producción Graseria"
        CheckBox23.Text = "Aplicacion de Pagos a Proveedores"
        CheckBox24.Text = "Aplicacion de Cobro a Clientes"
        CheckBox25.Text = "Transferencias de Cajas"
        CheckBox21.Text = "Transferencias"
        CheckBox22.Text = "Producción Pollitos"


    End Sub

    ''' <summary>
    ''' Restores the defaults: no start date, today as end date, every area selected, the default
    ''' radio buttons, and the company's default cost centre.
    ''' </summary>
    Public Sub Limpiar()

        ' -------------------------------------------------------------------------------
        '       SUB LIMPIAR TODO
        ' -------------------------------------------------------------------------------

        Me.Fecha1.Text = ""
        Me.Fecha1.ResetText()
        Me.Fecha2.ResetText()
        ' Only the end date gets a value, so by default the filter is open-ended at the start and
        ' stops at today.
        Me.Fecha2.Text = Now.ToShortDateString()
        Me.TextBox5.Text = ""
        Me.Label1.Text = ""
        Me.label4.Text = ""

        ' All 25 areas start selected, so the user unticks what should not be integrated.
        CheckBox1.Checked = True
        CheckBox2.Checked = True
        CheckBox3.Checked = True
        CheckBox4.Checked = True
        CheckBox5.Checked = True
        CheckBox6.Checked = True
        CheckBox7.Checked = True
        CheckBox8.Checked = True
        CheckBox9.Checked = True
        CheckBox10.Checked = True
        CheckBox11.Checked = True
        CheckBox12.Checked = True
        CheckBox13.Checked = True
        CheckBox14.Checked = True
        CheckBox15.Checked = True
        CheckBox16.Checked = True
        CheckBox17.Checked = True
        CheckBox18.Checked = True
        CheckBox19.Checked = True
        CheckBox20.Checked = True
        CheckBox21.Checked = True
        CheckBox22.Checked = True
        CheckBox23.Checked = True
        CheckBox24.Checked = True
        CheckBox25.Checked = True

        RadioButton2.Checked = True
        RadioButton4.Checked = True
        RadioButton6.Checked = True
        RadioButton7.Checked = True
        RadioButton10.Checked = True
        RadioButton14.Checked = True
        RadioButton15.Checked = True
        RadioButton20.Checked = True
        RadioButton23.Checked = True
        RadioButton26.Checked = True
        RadioButton29.Checked = True
        RadioButton32.Checked = True
        RadioButton35.Checked = True
        RadioButton38.Checked = True
        RadioButton41.Checked = True
        RadioButton44.Checked = True

        ' The default cost centre is the code funcion.Maximo returns among the company's centres
        ' with PRIORIDAD = 1; its number and description are then looked up by that code.
        TextBox5.Tag = funcion.Maximo("CODCENTRO", "CENTROCOSTO WHERE PRIORIDAD = 1 AND CODEMPRESA = " & EmpCodigo & " ")
        ' The box shows the centre number while Tag keeps the internal code, the same split that
        ' the '*' search sets.
        TextBox5.Text = funcion.Descripcion_Tabla("NUMCENTRO", "CENTROCOSTO", "CODCENTRO", Val(TextBox5.Tag), EmpCodigo)
        Label1.Text = funcion.Descripcion_Tabla("DESCENTRO", "CENTROCOSTO", "CODCENTRO", Val(TextBox5.Tag), EmpCodigo)

        ' Refreshed on every clear, so the currency code follows any change to MONEDA1 or
        ' EmpCodigo.
        codMonedaPrincipal = sentFuncion.Validar_Tabla("CODMONEDA", "MONEDA", "NUMMONEDA", MONEDA1, EmpCodigo)

    End Sub

    ''' <summary>
    ''' Order matters: captions first, then defaults, then saved settings, and styling last so it
    ''' covers the final control state.
    ''' </summary>
    Private Sub _Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Texto()
        Limpiar()
        Configuraciones()
        AsignarEventos(Me)
        ' Set after Configuraciones, so the form always opens maximized whatever flag was read
        ' from the file.
        Me.WindowState = FormWindowState.Maximized

    End Sub

    ''' <summary>
    ''' Writes the window state and colours back into the same ElriVo.xml entries; as in
    ''' Configuraciones, the file must already exist or Load throws.
    ''' </summary>
    Private Sub _Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing

        'Guardo las configuraciones del Tamaño del formulario
        Dim directorio As Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly
        Dim rutacompleta As String
        Dim rutaBin As String
        rutacompleta = directorio.Location
        rutaBin = rutacompleta
        rutaBin = System.IO.Path.GetDirectoryName(rutacompleta)
        Dim NombreArchivoXMLConfig As String = rutaBin + "\ElriVo.xml"
        Dim ArchivoXMLConfig As New FileInfo(NombreArchivoXMLConfig)
        Dim ArchivoXML As New XmlDocument
        Dim Totalista As XmlNode
        Dim listahijos As XmlNodeList
        ArchivoXML.Load(ArchivoXMLConfig.FullName)

        listahijos = ArchivoXML.Item("configuration").Item("Usuario").ChildNodes

        'Recorro todos los hijos para tomar el valor segun la clave asociada
        For Each Totalista In listahijos
            If Totalista.Name = "add" Then

                ' Entries are matched by the form's Name, while Configuraciones reads the fixed
                ' key "ProcesoIntegracionContable"; the two round-trip only while the Name equals
                ' that text.
                If Totalista.Attributes.GetNamedItem("key").Value = Me.Name.ToString Then
                    If Me.WindowState = 2 Then
                        Totalista.Attributes.GetNamedItem("value").Value = "1"
                    Else
                        Totalista.Attributes.GetNamedItem("value").Value = "0"
                    End If
                End If

                ' Keys are the form name plus "Color1" or "Color2"; only existing entries are
                ' updated, none are added.
                If Totalista.Attributes.GetNamedItem("key").Value = Me.Name.ToString & "Color1" Then
                    Totalista.Attributes.GetNamedItem("value").Value = Color1
                End If

                If Totalista.Attributes.GetNamedItem("key").Value = Me.Name.ToString & "Color2" Then
                    Totalista.Attributes.GetNamedItem("value").Value = Color2
                End If

            End If
        Next

        ' Saves the whole document, so entries for other forms in the file are kept as they were.
        ArchivoXML.Save(ArchivoXMLConfig.FullName)

    End Sub

    ''' <summary>
    ''' Keys not found in StringCadena are swallowed by setting Handled; Enter moves on to Fecha2
    ''' and '*' shows the date control's message.
    ''' </summary>
    Private Sub Fecha1_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Fecha1.KeyPress

        '-----------------------------------------------------------------------------
        '                   VALIDA TECLAS DE DESPLEGADO
        '------------------------------------------------------------------------------

        Dim KeyAscii As Short = CShort(Asc(e.KeyChar))

        If InStr(StringCadena, Chr(KeyAscii)) = 0 Then
            KeyAscii = 0
        Else
            ' 13 is Enter and 42 is '*'.
            If KeyAscii = 13 Then Fecha2.Focus()
            If KeyAscii = 42 Then Mensaje(Fecha1.Mensaje)
        End If


        ' Zero marks a rejected key, so Handled stops it reaching the date control.
        If KeyAscii = 0 Then e.Handled = True

    End Sub

    ''' <summary>
    ''' Same filter as Fecha1, but Enter moves on to the cost-centre box.
    ''' </summary>
    Private Sub Fecha2_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Fecha2.KeyPress

        '-----------------------------------------------------------------------------
        '                   VALIDA TECLAS DE DESPLEGADO
        '------------------------------------------------------------------------------

        Dim KeyAscii As Short = CShort(Asc(e.KeyChar))

        If InStr(StringCadena, Chr(KeyAscii)) = 0 Then
            KeyAscii = 0
        Else
            If KeyAscii = 13 Then TextBox5.Focus()
            If KeyAscii = 42 Then Mensaje(Fecha2.Mensaje)
        End If


        If KeyAscii = 0 Then e.Handled = True

    End Sub

    ''' <summary>
    ''' Same filter; Enter moves to the Integrar button and '*' opens the cost-centre search.
    ''' </summary>
    Private Sub TextBox5_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox5.KeyPress

        '-----------------------------------------------------------------------------
        '                   VALIDA TECLAS DE DESPLEGADO
        '------------------------------------------------------------------------------

        Dim KeyAscii As Short = CShort(Asc(e.KeyChar))

        If InStr(StringCadena, Chr(KeyAscii)) = 0 Then
            KeyAscii = 0
        Else
            If KeyAscii = 13 Then cmdIntegrar.Focus()
            If KeyAscii = 42 Then

                MdBuscador.Buscar_Tabla("CENTROCOSTO", "DESCENTRO", "CODCENTRO", "NUMCENTRO", "Buscar Centro de Costo", "", "", "", "", "", "", "", "", "", "", "", "")

                ' A returned key of 0 means nothing was picked, so the code, number and
                ' description are cleared together to keep them consistent.
                If MdBuscador.Campo_clave_tablas = 0 Then
                    Me.TextBox5.Tag = 0
                    Me.TextBox5.Text = ""
                    Me.Label1.Text = ""
                Else
                    Me.TextBox5.Tag = MdBuscador.Campo_clave_tablas
                    Me.TextBox5.Text = MdBuscador.Campo_numero_tablas
                    Me.Label1.Text = MdBuscador.Campo_descripcion_tablas
                End If

                ' Zeroing KeyAscii marks the '*' as handled so it is not typed into the box.
                KeyAscii = 0

            End If
        End If


        If KeyAscii = 0 Then e.Handled = True


    End Sub

    ''' <summary>
    ''' Up and Down arrows cycle focus around Fecha1, Fecha2 and TextBox5 in both directions,
    ''' wrapping at the ends.
    ''' </summary>
    Private Sub Fecha1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Fecha1.KeyDown
        If e.KeyCode = Keys.Down Then

            Fecha2.Focus()

        ElseIf e.KeyCode = Keys.Up Then

            TextBox5.Focus()

        End If
    End Sub

    Private Sub Fecha2_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Fecha2.KeyDown
        If e.KeyCode = Keys.Down Then

            TextBox5.Focus()

        ElseIf e.KeyCode = Keys.Up Then

            Fecha1.Focus()

        End If
    End Sub

    Private Sub TextBox5_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox5.KeyDown
        If e.KeyCode = Keys.Down Then

            Fecha1.Focus()

        ElseIf e.KeyCode = Keys.Up Then

            Fecha2.Focus()

        End If
    End Sub

    ''' <summary>
    ''' Shows whatever message the date control left; "0" shows nothing.
    ''' </summary>
    Private Sub Fecha1_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Fecha1.Validated
        Mensaje(Fecha1.Mensaje)
    End Sub
    Private Sub Fecha2_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Fecha2.Validated
        Mensaje(Fecha2.Mensaje)
        ' An emptied end date is refilled with today, so leaving the field never removes the upper
        ' bound.
        If Fecha2.FechaCadena = "" Then Me.Fecha2.Text = Today
    End Sub
    Private Sub TextBox5_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox5.Validated

        ' Checks the typed cost-centre number against CENTROCOSTO for the current company and
        ' shows the returned message, or nothing if it returns "0".
        Mensaje(sentFuncion.validacion_codigo_tabla_dependiente(Me.cmdIntegrar, Me.TextBox5, Me.Label1, "CODCENTRO", _
                                                                   "CENTROCOSTO", "DESCENTRO", "NUMCENTRO", CStr(EmpCodigo)))

    End Sub

    ''' <summary>
    ''' Integration runs only after Validaciones returns True; on failure, focus is already on the
    ''' offending field.
    ''' </summary>
    Private Sub cmdIntegrar_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdIntegrar.Click

        If Validaciones() Then TipoIntegracion()

    End Sub

    Private Sub cmdLimpiar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdLimpiar.Click

        Limpiar()

    End Sub

    ''' <summary>
    ''' Returns False on the first failed check after showing a message and focusing the field to
    ''' fix.
    ''' </summary>
    Private Function Validaciones() As Boolean

        ' The order check needs both dates; for example, from 10/05 to 03/05 fails, while an open
        ' start or end passes.
        If Fecha1.FechaCadena <> "" And Fecha2.FechaCadena <> "" Then
            If Fecha2.FechaDate < Fecha1.FechaDate Then
                Mensaje("La fecha hasta debe ser mayor a la fecha desde")
                Fecha2.Focus()
                Return False
            End If
        End If

        ' The check is on the displayed number only, so any non-empty text passes here;
        ' TextBox5_Validated does the lookup.
        If TextBox5.Text = "" Then
            Mensaje("Ingrese un Centro de Costo")
            TextBox5.Focus()
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Rebuilds the date filters from scratch on each call, so no clause from an earlier run
    ''' survives; with both dates empty all fragments stay empty.
    ''' </summary>
    Private Sub ArmarCondicion()

        condiciones = ""
        condicionesNotaCredito = ""
        condicionSucursal = ""
        condicionesTransferenciasProduccion = ""

        ' Starts from the just-cleared condiciones, so the transfer filter begins empty too.
        condicionesTransferenciasProduccion = condiciones
        ' Only one of the three date cases applies: both dates give a closed range, one alone
        ' gives a single bound, and none adds nothing.
        If Fecha1.FechaCadena <> "" And Fecha2.FechaCadena <> "" Then condicionesTransferenciasProduccion = condicionesTransferenciasProduccion & "AND TR.FECHATRANSFERENCIA >= CAST('" & Fecha1.FechaCadena & "' AS DATETIME) AND TR.FECHATRANSFERENCIA <= CAST('" & Fecha2.FechaCadena & "' AS DATETIME) "
        If Fecha1.FechaCadena <> "" And Fecha2.FechaCadena = "" Then condicionesTransferenciasProduccion = condicionesTransferenciasProduccion & "AND TR.FECHATRANSFERENCIA >= CAST('" & Fecha1.FechaCadena & "' AS DATETIME) "
        If Fecha1.FechaCadena = "" And Fecha2.FechaCadena <> "" Then condicionesTransferenciasProduccion = condicionesTransferenciasProduccion & "AND TR.FECHATRANSFERENCIA <= CAST('" & Fecha2.FechaCadena & "' AS DATETIME) "

        'Busco la fecha hasta y la fecha desde
        If Fecha1.FechaCadena <> "" And Fecha2.FechaCadena <> "" Then condiciones = condiciones & "AND FECHA >= CAST('" & Fecha1.FechaCadena & "' AS DATETIME) AND FECHA <= CAST('" & Fecha2.FechaCadena & "' AS DATETIME) "
        ' With only a start date, e.g. 01/03, the fragment is "AND FECHA >= CAST('01/03' AS
        ' DATETIME) ".
        If Fecha1.FechaCadena <> "" And Fecha2.FechaCadena = "" Then condiciones = condiciones & "AND FECHA >= CAST('" & Fecha1.FechaCadena & "' AS DATETIME) "
        If Fecha1.FechaCadena = "" And Fecha2.FechaCadena <> "" Then condiciones = condiciones & "AND FECHA <= CAST('" & Fecha2.FechaCadena & "' AS DATETIME) "

        ' Times 00:00:00 and 23:59:59 widen the range to whole days, so a voucher dated the end
        ' day in the afternoon is still included.
        If Fecha1.FechaCadena <> "" And Fecha2.FechaCadena <> "" Then condicionesNotaCredito = condicionesNotaCredito & " WHERE NC.FECHACOMPROBANTE >= CAST('" & Fecha1.FechaCadena & " 00:00:00' AS DATETIME) AND NC.FECHACOMPROBANTE <= CAST('" & Fecha2.FechaCadena & " 23:59:59' AS DATETIME) "
        If Fecha1.FechaCadena <> "" And Fecha2.FechaCadena = "" Then condicionesNotaCredito = condicionesNotaCredito & " WHERE NC.FECHACOMPROBANTE >= CAST('" & Fecha1.FechaCadena & " 00:00:00' AS DATETIME)"
        If Fecha1.FechaCadena = "" And Fecha2.FechaCadena <> "" Then condicionesNotaCredito = condicionesNotaCredito & " WHERE NC.FECHACOMPROBANTE <= CAST('" & Fecha2.FechaCadena & " 23:59:59' AS DATETIME) "

    End Sub


End Class
End Namespace
