' Form that lets the user mark branches in a checked list and send the checked ones to the
' accounting verification component to be stored. On load it writes the instructions, sets the
' filter to branches with INTEGRATRANSFERENCIA = 1 and fills the list. It then applies the window
' state and gradient colors from ElriVo.xml, and fonts and colors to the direct child controls.
' The two range boxes build a NUMSUCURSAL filter that the Actualizar button uses to add more
' branches, checked, to the list. condiciones and dtSucursal are shared state: each load replaces
' dtSucursal with the table returned by Sucursal, and Grabar reuses that table's columns for the
' rows it saves.
Option Strict Off
Option Explicit On 
Imports SentIva.Iva
Imports WelriTix.IntegracionContable
Imports sentVerificaCuentasContables.VerificaCuentasContables
Imports System.Data.SqlClient
Imports System.Data

Namespace Integracion_Contable
Public Class ConfigTransferencias
    Inherits System.Windows.Forms.Form
    Dim objIntegracionContable As New WelriTix.IntegracionContable
    Dim VerificaCuentasContables As New sentVerificaCuentasContables.VerificaCuentasContables
    Dim sentFuncion As New Funcion.Funcion
    Dim objIva As New SentIva.Iva
    Dim Color1 As String
    Dim Color2 As String
    Dim temp_cuentaContable As String
    Dim codigo_Contable As String

    ''' <summary>
    ''' Fragment passed to Sucursal. Limpiar sets it to the INTEGRATRANSFERENCIA filter, and the
    ''' Actualizar button rebuilds it from the range boxes.
    ''' </summary>
    Dim condiciones As String
    Dim dt As New DataTable
    Dim codMonedaPrincipal As Long
    Dim CodModulo As Long
    ''' <summary>
    ''' Starts with no columns. It gets CODIGO and DESCRIPCION only once Sucursal has returned a
    ''' table, so Grabar depends on Load having run CargarSucursal first.
    ''' </summary>
    Dim dtSucursal As New System.Data.DataTable("dtSucursal")

    Public Sub New()
        MyBase.New()
        InitializeComponent()
        'Agregar cualquier inicialización después de la llamada a InitializeComponent()
    End Sub

    ''' <summary>
    ''' Repaints the gradient when either color picker changes and keeps the color names.
    ''' Configuraciones triggers this when it sets the colors from the file.
    ''' </summary>
    Private Sub ColorChanged(ByVal sender As Object, ByVal e As EventArgs) Handles TopLeftColor.ColorChanged, BottomRightColor.ColorChanged
        Me.Refresh()
        Color1 = TopLeftColor.Color.Name.ToString
        Color2 = BottomRightColor.Color.Name.ToString
    End Sub
    ''' <summary>
    ''' Fills the whole client area with a diagonal gradient from TopLeftColor to BottomRightColor
    ''' instead of a flat background.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)

        Dim lgb As System.Drawing.Brush
        ' Any drawing error is swallowed so painting never raises. If the brush constructor
        ' throws, lgb stays Nothing and the Finally check skips Dispose.
        Try

            lgb = New System.Drawing.Drawing2D.LinearGradientBrush(Me.ClientRectangle, TopLeftColor.Color, BottomRightColor.Color, Drawing2D.LinearGradientMode.ForwardDiagonal)
            e.Graphics.FillRectangle(lgb, Me.ClientRectangle)

        Catch
        Finally
            If Not lgb Is Nothing Then lgb.Dispose()

        End Try

    End Sub
    ''' <summary>
    ''' Reads per-user settings. An add entry whose key equals the form's Name selects maximized for
    ''' value "1" and normal for anything else. The MadreColor1 and MadreColor2 entries give the
    ''' gradient colors by name.
    ''' </summary>
    Public Sub Configuraciones()


        ' Obtiene la ruta de la aplicación y el archivo de configuración ElriVo.xml.
        Dim miAsm As Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly()
        Dim Ruta As String = miAsm.Location
        Dim Directorio As String = Ruta
        Directorio = IO.Path.GetDirectoryName(Ruta)
        ' ElriVo.xml must sit beside the executing assembly, or Load throws.
        Dim MyFileInfo As New IO.FileInfo(Directorio & "\ElriVo.xml")
        Dim xmlDoc As New Xml.XmlDocument

        ' Carga la configuración.
        xmlDoc.Load(MyFileInfo.FullName)
        Dim myNode As Xml.XmlNode
        ' Recorre los elementos de configuración del usuario.
        For Each myNode In xmlDoc("configuration")("Usuario")
            'Nodo en Nombre 'Add'
            If myNode.Name = "add" Then
                'Estado de la ventana
                If myNode.Attributes.GetNamedItem("key").Value = Me.Name Then
                    If myNode.Attributes.GetNamedItem("value").Value = "1" Then
                        Me.WindowState = FormWindowState.Maximized
                    Else
                        Me.WindowState = FormWindowState.Normal
                    End If
                End If
                ' Colores del fondo
                If myNode.Attributes.GetNamedItem("key").Value = "MadreColor1" Then
                    TopLeftColor.Color = Color.FromName(myNode.Attributes.GetNamedItem("value").Value.ToString())
                End If
                If myNode.Attributes.GetNamedItem("key").Value = "MadreColor2" Then
                    BottomRightColor.Color = Color.FromName(myNode.Attributes.GetNamedItem("value").Value.ToString())
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Shows the text in the auto-hiding, fading popup. The value "0" shows nothing, so the
    ''' Validated handlers can pass descripcion_rango's result straight through.
    ''' </summary>
    Sub Mensaje(ByVal mensaje_desplegar As String)
        If mensaje_desplegar <> "0" Then
            WinPopup1.WinPopupTitulo = "ElriVo"
            WinPopup1.WinPopupMensaje = mensaje_desplegar
            WinPopup1.WinPopupAutoHide = True
            WinPopup1.WinPopupGosthSpeed = 25
            WinPopup1.WinPopupAutoShow = True
            WinPopup1.WinPopupGosth = True
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Walks only the direct children of elControl, not nested containers. It attaches the Escape
    ''' handler to each one and styles it by exact runtime type name, so a derived control with
    ''' another type name is left unstyled.
    ''' </summary>
    Private Sub AsignarEventos(ByVal elControl As Control)
        Dim objControl As Control
        Dim sentFuncion As New Funcion.Funcion
        Dim TAMAÑO_UNO As Single
        Dim TAMAÑO_DOS As Single
        Dim TAMAÑO_TRES As Single
        Dim TAMAÑO_CUATRO As Single
        ' Each global size gets a quarter point added; for example, a TAMANO1 of 8 gives
        ' 8.25-point text.
        TAMAÑO_UNO = CDbl(TAMANO1) + 0.25
        TAMAÑO_DOS = CDbl(TAMANO2) + 0.25
        TAMAÑO_TRES = CDbl(TAMANO3) + 0.25
        TAMAÑO_CUATRO = CDbl(TAMANO4) + 0.25
        'añadir el KeyPress para todos los objetos Textbox 
        For Each objControl In elControl.Controls
            'Allow user to escape
            AddHandler objControl.KeyPress, AddressOf Salir
            ' Text-entry controls get size one and CONCOLOR1, labels and group boxes size two and
            ' CONCOLOR2, check boxes size one and CONCOLOR4, and buttons size three and CONCOLOR3.
            If objControl.GetType.Name = "TextBox" Or objControl.GetType.Name = "RadioButton" Or objControl.GetType.Name = "TxtConta" Or objControl.GetType.Name = "ComboBox" Then
                objControl.Font = New System.Drawing.Font("Microsoft Sans Serif", TAMAÑO_UNO, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
                objControl.ForeColor = System.Drawing.Color.FromArgb(sentFuncion.ColorRed(CONCOLOR1), sentFuncion.ColorGreen(CONCOLOR1), sentFuncion.ColorBlue(CONCOLOR1))
            End If
            If objControl.GetType.Name = "Label" Or objControl.GetType.Name = "GroupBox" Then
                objControl.Font = New System.Drawing.Font("Microsoft Sans Serif", TAMAÑO_DOS, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
                objControl.ForeColor = System.Drawing.Color.FromArgb(sentFuncion.ColorRed(CONCOLOR2), sentFuncion.ColorGreen(CONCOLOR2), sentFuncion.ColorBlue(CONCOLOR2))
            End If
            If objControl.GetType.Name = "CheckBox" Then
                objControl.Font = New System.Drawing.Font("Microsoft Sans Serif", TAMAÑO_UNO, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
                objControl.ForeColor = System.Drawing.Color.FromArgb(sentFuncion.ColorRed(CONCOLOR4), sentFuncion.ColorGreen(CONCOLOR4), sentFuncion.ColorBlue(CONCOLOR4))
            End If
            If objControl.GetType.Name = "Button" Then
                objControl.Font = New System.Drawing.Font("Microsoft Sans Serif", TAMAÑO_TRES, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
                objControl.ForeColor = System.Drawing.Color.FromArgb(sentFuncion.ColorRed(CONCOLOR3), sentFuncion.ColorGreen(CONCOLOR3), sentFuncion.ColorBlue(CONCOLOR3))
            End If
        Next objControl
    End Sub

    ''' <summary>
    ''' Escape (ASCII 27) in any control wired by AsignarEventos closes the form. Other keys pass
    ''' through untouched.
    ''' </summary>
    Private Sub Salir(ByVal sender As Object, ByVal e As KeyPressEventArgs)
        Dim KeyAscii As Short = CShort(Asc(e.KeyChar))
        If KeyAscii = 27 Then
            Me.Close()
        End If
    End Sub
    ''' <summary>
    ''' Label5 holds the three-step instructions. Label1 is set bold here and later shows the branch
    ''' count.
    ''' </summary>
    Private Sub Texto()
        Label5.Text = "OBS: Las sucursales marcadas son las que NO integran a la Contabilidad.*" & vbNewLine
        Label5.Text = Label5.Text & " 1. Ingrese en el desde y hasta el rango de sucursales " & vbNewLine
        Label5.Text = Label5.Text & " 2. Precione Actualizar para agregarlo a la Lista " & vbNewLine
        Label5.Text = Label5.Text & " 3. Precione Guardar para salvar los cambios. " & vbNewLine
        Label2.Text = "Desde Sucursal*"
        Label4.Text = "Hasta Sucursal*"
        Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 10, FontStyle.Bold)
        Label1.ForeColor = Color.SteelBlue
    End Sub

    ''' <summary>
    ''' Resets the range boxes and their descriptions and restores the INTEGRATRANSFERENCIA = 1
    ''' filter before reloading. ClearSelected only drops the highlight, so existing entries stay
    ''' and CargarSucursal adds only the missing ones.
    ''' </summary>
    Sub Limpiar()
        CheckedListBox1.ClearSelected()
        Label18.Text = ""
        Label30.Text = ""
        TextBox1.Text = ""
        TextBox2.Text = ""
        Label1.Text = ""
        condiciones = " AND S.INTEGRATRANSFERENCIA = 1 "
        CargarSucursal()
    End Sub
    ''' <summary>
    ''' Limpiar loads the list and gives dtSucursal the columns that Grabar later needs.
    ''' AsignarEventos runs last, after the colors and window state are in place.
    ''' </summary>
    Private Sub ConfigTransferencias_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Texto()
        Limpiar()
        Configuraciones()
        AsignarEventos(Me)
    End Sub

    Private Sub cmdGrabar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdGrabar.Click
        Grabar()
    End Sub

    ''' <summary>
    ''' Rebuilds dtSucursal from the checked entries only. Each code is looked up by matching the
    ''' trimmed description against DESSUCURSAL for the current company, and the table is then
    ''' passed to ActualizarSucursales.
    ''' </summary>
    Sub Grabar()

        ' Clear drops the rows but keeps the columns from the last Sucursal result, so the table
        ' starts empty with the CODIGO and DESCRIPCION layout.
        dtSucursal.Clear()
        Dim fila_sucursal As Integer = 0
        For I As Integer = 0 To CheckedListBox1.Items.Count - 1
            If CheckedListBox1.GetItemChecked(I) Then
                Dim nombre As String = CheckedListBox1.Items(I)
                Dim cantidad As String

                cantidad = funcion.Validar_Tabla("CODSUCURSAL", "SUCURSAL", "LTRIM(RTRIM(DESSUCURSAL))", CheckedListBox1.Items(I).Trim, Principal.EmpCodigo)

                '“Primero Agrego una nueva fila a la tabla temporal de los módulos y le asigno la cantidad de columnas que corresponden según la tabla”.
                Dim renglon As DataRow = dtSucursal.NewRow
                ' The row is added before it is filled, so fila_sucursal, counting from zero,
                ' always points at this new row.
                dtSucursal.Rows.Add(renglon)
                '“Agrego los datos necesarios a las distintas columnas”.
                dtSucursal.Rows(fila_sucursal).Item("DESCRIPCION") = CheckedListBox1.Items(I)


                dtSucursal.Rows(fila_sucursal).Item("CODIGO") = funcion.Validar_Tabla("CODSUCURSAL", "SUCURSAL", "LTRIM(RTRIM(DESSUCURSAL))", CheckedListBox1.Items(I).Trim, Principal.EmpCodigo)

                fila_sucursal = fila_sucursal + 1

            End If
        Next

        ' On failure the list is left as it was so the user can try again. On success the list is
        ' emptied and Limpiar reloads it from the database.
        If Not VerificaCuentasContables.ActualizarSucursales(dtSucursal, Principal.UsuCodigo, Principal.EmpCodigo) Then
            Mensaje("El registro no se ha grabado, vuelva a intentarlo")
        Else
            Mensaje("Registro grabado correctamente")
            CheckedListBox1.Items.Clear() 'Limpio el listado de las Sucursales Elegidas
            Limpiar()
        End If

    End Sub

    ''' <summary>
    ''' Replaces dtSucursal with the branches that match condiciones and appends each description as
    ''' a checked entry. Only entries that are already checked block a duplicate; an unchecked entry
    ''' with the same text does not.
    ''' </summary>
    Private Sub CargarSucursal()
        If dtSucursal.Rows.Count > 0 Then dtSucursal.Rows.Clear()

        dtSucursal = VerificaCuentasContables.Sucursal(condiciones, Principal.EmpCodigo)
        For rr As Integer = 0 To dtSucursal.Rows.Count - 1
            Dim codigo As String = dtSucursal.Rows(rr).Item("CODIGO")
            Dim descripcion As String = dtSucursal.Rows(rr).Item("DESCRIPCION")

            If Not CheckedListBox1.CheckedItems.Contains(dtSucursal.Rows(rr).Item("DESCRIPCION")) Then
                CheckedListBox1.Items.Add(dtSucursal.Rows(rr).Item("DESCRIPCION"), True)
            End If

        Next
        ' The count covers every entry in the list, checked or not.
        Label1.Text = "Total de Sucursales:  " & CheckedListBox1.Items.Count
    End Sub

    ''' <summary>
    ''' Up and Down both jump to the other range box, so either arrow toggles between Desde and
    ''' Hasta.
    ''' </summary>
    Private Sub TextBox1_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles TextBox1.KeyDown
        Select Case e.KeyCode
            Case Keys.Up 'flecha hacia arriba
                Me.TextBox2.Focus()
                e.Handled = True

            Case Keys.Down 'flecha hacia abajo
                Me.TextBox2.Focus()
                e.Handled = True

        End Select

    End Sub

    Private Sub TextBox2_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox2.KeyDown
        Select Case e.KeyCode
            Case Keys.Up 'flecha hacia arriba
                Me.TextBox1.Focus()
                e.Handled = True

            Case Keys.Down 'flecha hacia abajo
                Me.TextBox1.Focus()
                e.Handled = True

        End Select

    End Sub
    ''' <summary>
    ''' Characters not found in StringCadena are discarded. Enter moves to the Hasta box. An
    ''' asterisk (42) opens the branch search instead of being typed.
    ''' </summary>
    Private Sub TextBox1_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox1.KeyPress
        Dim KeyAscii As Short = CShort(Asc(e.KeyChar))
        ' Because this test runs first, the asterisk search and Enter only work when StringCadena
        ' contains those characters.
        If InStr(StringCadena, Chr(KeyAscii)) = 0 Then
            KeyAscii = 0
        Else
            If KeyAscii = 13 Then
                Me.TextBox2.Focus()
            End If
        End If
        If KeyAscii = 42 Then
            MdBuscador.Buscar_Tabla("SUCURSAL", "DESSUCURSAL", "CODSUCURSAL", "NUMSUCURSAL", "Buscar Sucursal", "", "", "", "", "", "", "", "", "", "", "", "")
            ' A key of zero means the search closed without a pick, so the box keeps its value.
            ' Otherwise the key goes to Tag, the branch number to Text and the name to Label18.
            If MdBuscador.Campo_clave_tablas <> 0 Then
                TextBox1.Tag = MdBuscador.Campo_clave_tablas
                TextBox1.Text = MdBuscador.Campo_numero_tablas
                Label18.Text = MdBuscador.Campo_descripcion_tablas
            End If
            KeyAscii = 0
        End If
        If KeyAscii = 0 Then
            e.Handled = True
        End If
    End Sub
    ''' <summary>
    ''' Same filtering as the Desde box, but Enter moves to the Actualizar button and the search
    ''' result fills Label30.
    ''' </summary>
    Private Sub TextBox2_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox2.KeyPress
        Dim KeyAscii As Short = CShort(Asc(e.KeyChar))
        If InStr(StringCadena, Chr(KeyAscii)) = 0 Then
            KeyAscii = 0
        Else
            If KeyAscii = 13 Then
                Me.cmdActualizar.Focus()
            End If
        End If
        If KeyAscii = 42 Then
            MdBuscador.Buscar_Tabla("SUCURSAL", "DESSUCURSAL", "CODSUCURSAL", "NUMSUCURSAL", "Buscar Sucursal", "", "", "", "", "", "", "", "", "", "", "", "")
            If MdBuscador.Campo_clave_tablas <> 0 Then
                TextBox2.Tag = MdBuscador.Campo_clave_tablas
                TextBox2.Text = MdBuscador.Campo_numero_tablas
                Label30.Text = MdBuscador.Campo_descripcion_tablas
            End If
            KeyAscii = 0
        End If
        If KeyAscii = 0 Then
            e.Handled = True
        End If
    End Sub
    ''' <summary>
    ''' Looks up the typed number in SUCURSAL to fill Label18, and shows any message
    ''' descripcion_rango returns unless it is "0".
    ''' </summary>
    Private Sub TextBox1_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox1.Validated
        Mensaje(funcion.descripcion_rango(TextBox1, Label18, "NUMSUCURSAL", "SUCURSAL", "DESSUCURSAL", EmpCodigo))
    End Sub

    Private Sub TextBox2_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox2.Validated
        Mensaje(funcion.descripcion_rango(TextBox2, Label30, "NUMSUCURSAL", "SUCURSAL", "DESSUCURSAL", EmpCodigo))
    End Sub

    Private Sub Label5_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Label5.Click

    End Sub

    ''' <summary>
    ''' Builds a NUMSUCURSAL range from whichever boxes are filled, fetches those branches and
    ''' appends each new description as checked. It then clears the boxes for the next range.
    ''' </summary>
    Private Sub cmdActualizar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdActualizar.Click

        condiciones = ""
        ' With Desde 3 and Hasta 7, the fragment is AND S.NUMSUCURSAL >= '3' AND S.NUMSUCURSAL <=
        ' '7'. With both boxes empty it stays empty, so neither a range nor the
        ' INTEGRATRANSFERENCIA filter is sent. Single quotes in the input are doubled before they
        ' are embedded.
        If TextBox1.Text.Length <> 0 And TextBox2.Text.Length <> 0 Then
            'Si Envio el Desde y el Hasta
            condiciones = condiciones + "AND S.NUMSUCURSAL >= '" & Replace(TextBox1.Text, "'", "''") & "' AND S.NUMSUCURSAL <= '" & Replace(TextBox2.Text, "'", "''") & "' "
        End If

        If TextBox1.Text.Length <> 0 And TextBox2.Text.Length = 0 Then
            'Si envio el Desde pero NO el Hasta.
            condiciones = condiciones + "AND S.NUMSUCURSAL >= '" & Replace(TextBox1.Text, "'", "''") & "'"
        End If

        If TextBox1.Text.Length = 0 And TextBox2.Text.Length <> 0 Then
            'Si envio el Hasta pero No el Desde.
            condiciones = condiciones + "AND S.NUMSUCURSAL <= '" & Replace(TextBox2.Text, "'", "''") & "' "
        End If

        If dtSucursal.Rows.Count > 0 Then dtSucursal.Rows.Clear()
        dtSucursal = VerificaCuentasContables.Sucursal(condiciones, Principal.EmpCodigo)
        For x As Integer = 0 To dtSucursal.Rows.Count - 1
            Dim codigo As String = dtSucursal.Rows(x).Item("CODIGO")
            Dim descripcion As String = dtSucursal.Rows(x).Item("DESCRIPCION")
            ' Unlike CargarSucursal, any existing entry, checked or not, blocks the add here, so
            ' an entry the user unchecked keeps its state.
            If Not CheckedListBox1.Items.Contains(dtSucursal.Rows(x).Item("DESCRIPCION")) Then
                CheckedListBox1.Items.Add(dtSucursal.Rows(x).Item("DESCRIPCION"), True)
                CheckedListBox1.ValueMember = dtSucursal.Rows(x).Item("CODIGO")
            End If
        Next

        'Limpio Todo para ejecutar la misma Busqueda Nuevamente
        Label18.Text = "" 'Limpio el Campo Desde la Descripcion
        Label30.Text = "" 'Limpio el Campo Hasta la Descripcion
        TextBox1.Text = "" 'Limpio el Campo Desde sucursal
        TextBox2.Text = "" 'Limpio el Campo Desde hasta
        Label1.Text = "Total de Sucursales:  " & CheckedListBox1.Items.Count 'Muestro el Total de Sucursales

    End Sub

End Class
End Namespace
