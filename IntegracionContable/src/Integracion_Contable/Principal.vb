Namespace Integracion_Contable
Module Principal
#Region "  Variables Generales  "
	'Variables del Coneccion
    Private sentconfiguracion As New SentConfiguracion.Configuracion
    Private dr As SqlClient.SqlDataReader
    Public sentfuncion As New Funcion.Funcion
    Public funcion As New Funcion.Funcion
    Public Integracion As MDIIntegracion

	'Variables de Usuarios
    Public UsuCodigo As Long
    Public UsuDescripcion As String
    Public UsuNivel As Integer
	Public UsuPassword As String
	Public EmpCodigo As Long
	Public EmpDescripcion As String
	Public SucCodigo As Long
	Public SucDescripcion As String
	
	Public StringCadena As String = ",.-;:_´ç¨Ç`+^*¡ºª!·$%&/()=?¿¡\|@#~€¬[]{}<>abcdefghijklmnñopqrstuvwxyzABCDEFGHIJKLMNÑOPQRSTUVWXYZáéíóúÁÉÍÓÚ@0123456789*" & Chr(8) & Chr(13) & " "


	Public Entrar As Long
	Public CodBuscar As Long
	Public CodBuscarCuenta As Long
	Public NumBuscarCuenta As Long
    Public nomImpresora As String
    Public comprasLocales As String
    Public comprasImportaciones As String
    'Para el nombre de la pagina de internet
    Public IpMaquina As String
    Public IpMaquina2 As String


    'Para Buscar Codigo

	Public CodigoBus As String
	Public NumCodigoBus As String
	Public DescripcionBus As String
	Public NombretablaBus As String

	Public DesModulo As String
	Public NumSistemas As String
	Public ModuloCodigo As String

    'Para las cuenta de diferencia de cambio
    Public CUEDIFCAMPAGO, NUMCUEDIFCAMPAGO, DESCUEDIFCAMPAGO As String
    Public CUEDIFCAMCOBRO, NUMCUEDIFCAMCOBRO, DESCUEDIFCAMCOBRO As String
    ' Variables usadas en las configuraciones
    Public CANDECIMALESIMPORTE As String     'Para los decimales que se cargaron
    Public CANDECIMALESCANTIDAD As String     'Para los decimales que se cargaron

    Public MONEDA1 As String     'para las monedas - Nueva
    Public MONEDA2 As String     'para las monedas - Nueva
    Public PRODUCTO1 As String     ' Representa el codigo del producto
    Public PRODUCTO2 As String     ' Representa el codigo de barra del producto
    Public PRODUCTO3 As String     ' Representa el codigo numerico del producto
    Public CALCIVA As String     ' Calcular el total con iva - Si - No
    Public CALCDESC As String     ' Calcular el total con descuento - Si - No
    Public PORCENDESC As String     ' Cargar el % descuento - 1 a 99
    'Parametros para el costeo
    Public COSTOPP As String     ' costeo de pre compra
    Public COSTOUC As String     ''costeo ultimo costo
    'parametro del color
    Public CONCOLOR1 As String     ' color del texbox
    Public CONCOLOR2 As String     ' color de las letras (etiquetas)
    Public CONCOLOR3 As String     ' color de los botones (botones)
    Public CONCOLOR4 As String     ' color del chk(chequeado f seleecionado negro eso es el color de la letra letra
    Public CONCOLOR5 As String     ' color de los datagris
    Public CONCOLOR6 As String     'color de fondo 1
    Public CONCOLOR7 As String     'color de fondo 2
    Public CONCOLOR8 As String     'color de fondo 3
    Public CONCOLOR9 As String     'color de fondo 4
    Public CONCOLOR10 As String     'color de fondo 5
    'parametro del tamaño de letras
    Public TAMANO1 As String     'Letra pequeña 09
    Public TAMANO2 As String     'Letra pequeña 10
    Public TAMANO3 As String     'Letra pequeña 11
    Public TAMANO4 As String     'Letra Mediana 12
    Public TAMANO5 As String     'Letra grande 14
    Public TAMANO6 As String     'Letra grande 16
    Public FORMATOFECHA As String     'PAra controlar la fecha 
    Public FECGRA As String     'PAra controlar la fecha 

    ' Para la acentuacion del tipo de cambio
    Public CONCOMPRAS As String
    Public CONVENTAS As String
    Public CONCAJA As String
    Public CONCOBROS As String
    Public CONPAGOS As String
    Public CONBANCOS As String
    Public CONDEVO As String
    Public CONTRANSFER As String
    Public CONAJUSTE As String
    Public CONTARJE As String
    Public CONNDEBITO As String
    Public CONNCREDITO As String
    Public CONRETENPRO As String
    Public CONRETENCLI As String
    ' Identificar si pertenece a MDI
    Public Ver As VerInformes
    Public reporte As Object
    Public informe As New TalnoTec.Informes
#End Region

	<STAThread()> _
	Sub main()
        Dim Login As New Acceso


        ' VerificarModulos matches this text against the NUMSISTEMAS column.
        NumSistemas = "9" 'Variables que tiene el código NumSistemas 09 de los modulos - Integración Contable

        Entrar = 0
        Login.ShowDialog() 'Muestra el LOGIN

        'Configuraciones del menú
        Configuraciones() 'Carga las configuraciones del archivo XML
        ' This must follow Configuraciones, because the settings query uses the EmpCodigo read
        ' from the XML file.
        CargarConfiguraciones() 'Carga las configuraciones del sistema

		' The XML file and the database settings are loaded before this check, so they run even
		' when the login ends with Entrar still 0. Any non-zero value lets startup continue.
		If Entrar = 0 Then End

        Integracion = New MDIIntegracion
        Integracion.IsMdiContainer = True
		Integracion.Text = "Integración Contable - " & EmpDescripcion
        ' ShowDialog blocks until the main window closes. Main then returns and the application
        ' ends.
        Integracion.ShowDialog()
    End Sub

    Sub CargarConfiguraciones()
        Try
            dr = sentconfiguracion.BuscarConfiguracion(EmpCodigo)
            Try
                ' If several rows come back, the last row's values win. If none come back, every
                ' setting stays Nothing.
                While dr.Read
                    MONEDA1 = dr("MONEDA1")
                    MONEDA2 = dr("MONEDA2")
                    CANDECIMALESIMPORTE = dr("CANDECIMALESIMPORTE")
                    CANDECIMALESCANTIDAD = dr("CANDECIMALESCANTIDAD")
                    PRODUCTO1 = dr("PRODUCTO1")
                    FORMATOFECHA = dr("FORMATOFECHA")
                    PRODUCTO2 = dr("PRODUCTO2")
                    PRODUCTO3 = dr("PRODUCTO3")
                    CALCIVA = dr("CALCIVA")
                    CALCDESC = dr("CALCDESC")
                    COSTOPP = dr("COSTOPP")
                    CONCOLOR1 = dr("COLOR1")
                    CONCOLOR2 = dr("COLOR2")
                    CONCOLOR3 = dr("COLOR3")
                    CONCOLOR4 = dr("COLOR4")
                    CONCOLOR5 = dr("COLOR5")
                    CONCOLOR6 = dr("COLOR6")
                    CONCOLOR7 = dr("COLOR7")
                    CONCOLOR8 = dr("COLOR8")
                    CONCOLOR9 = dr("COLOR9")
                    CONCOLOR10 = dr("COLOR10")
                    TAMANO1 = dr("TAMANO1")
                    TAMANO2 = dr("TAMANO2")
                    TAMANO3 = dr("TAMANO3")
                    TAMANO4 = dr("TAMANO4")
                    TAMANO5 = dr("TAMANO5")
                    TAMANO6 = dr("TAMANO6")
                    CONCOMPRAS = dr("CONCOMPRAS")
                    CONVENTAS = dr("CONVENTAS")
                    CONCAJA = dr("CONCAJA")
                    CONCOBROS = dr("CONCOBROS")
                    CONPAGOS = dr("CONPAGOS")
                    CONBANCOS = dr("CONBANCOS")
                    CONDEVO = dr("CONDEVO")
                    CONTRANSFER = dr("CONTRANSFER")
                    CONAJUSTE = dr("CONAJUSTE")
                    CONTARJE = dr("CONTARJE")
                    CONNDEBITO = dr("CONNDEBITO")
                    CONNCREDITO = dr("CONNCREDITO")
                    CONRETENPRO = dr("CONRETENPRO")
                    CONRETENCLI = dr("CONRETENCLI")
                    CUEDIFCAMPAGO = dr("CUEDIFCAMPAGO")
                    CUEDIFCAMCOBRO = dr("CUEDIFCAMCOBRO")
                    NUMCUEDIFCAMPAGO = dr("NUMDIFCAMPAGO")
                    NUMCUEDIFCAMCOBRO = dr("NUMDIFCAMCOBRO")
                    DESCUEDIFCAMPAGO = dr("DESDIFCAMPAGO")
                    DESCUEDIFCAMCOBRO = dr("DESDIFCAMCOBRO")
                End While
            Catch ex As Exception
                MsgBox("Error al cargar las configuraciones: " & ex.Message)
            Finally
                dr.Close()
            End Try
        Catch ex As Exception
            MsgBox("Error al cargar las configuraciones: " & ex.Message)
        End Try
    End Sub

    Sub Configuraciones()
        Dim assem As System.Reflection.Assembly
        Dim str As String
        assem = System.Reflection.Assembly.GetExecutingAssembly
        str = assem.Location

        Dim NodoHijo As System.Xml.XmlNode
        Dim appath As String

        appath = str

        appath = IO.Path.GetDirectoryName(str)

        Dim Conf As New IO.FileInfo(appath & "\ElriVo.XML")
        Dim DocumentoXML As New System.Xml.XmlDocument
        ' The file is read from the folder of the executing assembly. If it is missing, Load
        ' throws, and nothing here catches the error.
        DocumentoXML.Load(Conf.FullName)

        ' con el for recorremos sólo los nodos de primera capa que tengan la etiqueta <add ... /> y guardamos cada atributo de interés.
        For Each NodoHijo In DocumentoXML("configuration")("Usuario")
            If NodoHijo.Name = "add" Then
                If NodoHijo.Attributes.GetNamedItem("key").Value = "UsuCodigo" Then
                    ' The value is converted implicitly to the field's type. A non-numeric code
                    ' throws InvalidCastException. A repeated key overwrites the earlier value.
                    UsuCodigo = NodoHijo.Attributes.GetNamedItem("value").Value
                End If
                If NodoHijo.Attributes.GetNamedItem("key").Value = "UsuDescripcion" Then
                    UsuDescripcion = NodoHijo.Attributes.GetNamedItem("value").Value
                End If
                If NodoHijo.Attributes.GetNamedItem("key").Value = "UsuNivel" Then
                    UsuNivel = NodoHijo.Attributes.GetNamedItem("value").Value
                End If


                If NodoHijo.Attributes.GetNamedItem("key").Value = "EmpCodigo" Then
                    EmpCodigo = NodoHijo.Attributes.GetNamedItem("value").Value
                End If
                If NodoHijo.Attributes.GetNamedItem("key").Value = "EmpDescripcion" Then
                    EmpDescripcion = NodoHijo.Attributes.GetNamedItem("value").Value
                End If

                If NodoHijo.Attributes.GetNamedItem("key").Value = "SucCodigo" Then
                    SucCodigo = NodoHijo.Attributes.GetNamedItem("value").Value
                End If
                If NodoHijo.Attributes.GetNamedItem("key").Value = "SucDescripcion" Then
                    SucDescripcion = NodoHijo.Attributes.GetNamedItem("value").Value
                End If
                'Para guardar la Ip de la pagina web y la Ip actual
                If NodoHijo.Attributes.GetNamedItem("key").Value = "IpMaquina" Then
                    IpMaquina = NodoHijo.Attributes.GetNamedItem("value").Value
                End If
            End If



        Next

    End Sub

	Sub Mensaje(ByVal mensaje_desplegar As String)
		' The text "0" means no message, so no pop-up is shown. The main window must already
		' exist, because Integracion is used directly.
		If mensaje_desplegar <> "0" Then
			Integracion.WinPopup1.WinPopupTitulo = "ElriVo"
			Integracion.WinPopup1.WinPopupMensaje = mensaje_desplegar
            Integracion.WinPopup1.WinPopupAutoHide = True
            Integracion.WinPopup1.WinPopupGosthSpeed = 25
            Integracion.WinPopup1.WinPopupAutoShow = True
            Integracion.WinPopup1.WinPopupGosth = True
        End If
	End Sub

	Sub VerificarModulos()
        Dim assem As System.Reflection.Assembly
        Dim str As String
        assem = System.Reflection.Assembly.GetExecutingAssembly
        str = assem.Location

        Dim NodoHijo As System.Xml.XmlNode
        Dim appath As String
        Dim Modulo As String
        Dim Codigo As Long
        Dim sentUsuarios As New sentUsuarios.sentUsuarios

        appath = str

        appath = IO.Path.GetDirectoryName(str)

        Dim Conf As New IO.FileInfo(appath & "\ElriVo.xml")
        Dim DocumentoXML As New System.Xml.XmlDocument
        DocumentoXML.Load(Conf.FullName)

        ' con el for recorremos sólo los nodos de primera capa que tengan la etiqueta <add ... /> y guardamos cada atributo de interés.
        For Each NodoHijo In DocumentoXML("configuration")("Modulos")
            If NodoHijo.Name = "add" Then
                Modulo = NodoHijo.Attributes.GetNamedItem("key").Value.ToString
                ' The lookup arguments do not depend on the node, so every module gets the same
                ' system code. It comes from NumSistemas "9".
                Codigo = sentfuncion.Validar_Tabla("CODSISTEMAS", "SISTEMAS", "NUMSISTEMAS", NumSistemas, CStr(EmpCodigo))
                ' Only the key attribute is sent as the module name. The first failed insert stops
                ' the loop, and rows inserted before it stay in place.
                If Not sentUsuarios.InsertarModulos(EmpCodigo, UsuCodigo, Codigo, Modulo) Then
                    Call Mensaje("Ha ocurrido un error en el proceso")
                    Exit Sub
                End If
            End If
        Next

        Call Mensaje("Módulos verificados correctamente")
    End Sub

    ''CONFIGURACION DE COLORES Y TAMAÑO DE LETRA 

    Sub AsignarEventos(ByVal elControl As System.Windows.Forms.Control)

        Dim funw As New Funcion.Funcion

        Dim tam01 As Single
        Dim tam02 As Single
        Dim tam03 As Single
        Dim tam04 As Single
        Dim tam05 As Single

            ' Half-point steps are kept by the Single, so TAMANO1 = "9" gives 9.25 pt. A
            ' non-numeric setting throws here, before any control is changed.
            tam01 = CDbl(TAMANO1) + 0.25
            tam02 = CDbl(TAMANO2) + 0.25
            tam03 = CDbl(TAMANO3) + 0.25
            tam04 = CDbl(TAMANO4) + 0.25
            tam05 = CDbl(TAMANO5) + 0.25

        Dim sub_ctrl As System.Windows.Forms.Control
        ' Only direct children are styled. Controls inside a Panel or GroupBox are not reached
        ' unless this is also called for that container.
        For Each sub_ctrl In elControl.Controls

            ' Matching is by short type name only. A subclass with a different name is skipped,
            ' and any type with one of these names matches whatever its namespace.
            If sub_ctrl.GetType().Name = "TextBox" Or sub_ctrl.GetType().Name = "Fecha" Or sub_ctrl.GetType().Name = "TxtConta" Or sub_ctrl.GetType().Name = "TxtMoneda" Or sub_ctrl.GetType().Name = "ComboBox" Or sub_ctrl.GetType().Name = "FlatComboBox" Then
                sub_ctrl.Font = New Font("Microsoft Sans Serif", tam01, FontStyle.Regular, GraphicsUnit.Point, CType(0, Byte))
                ' Color.FromArgb throws if any component falls outside 0 to 255.
                sub_ctrl.ForeColor = Color.FromArgb(funw.ColorRed(CONCOLOR1), funw.ColorGreen(CONCOLOR1), funw.ColorBlue(CONCOLOR1))
            End If

            If sub_ctrl.GetType().Name = "LinkLabel" Or sub_ctrl.GetType().Name = "Label" Or sub_ctrl.GetType().Name = "GroupBox" Or sub_ctrl.GetType().Name = "RadioButton" Or sub_ctrl.GetType().Name = "Panel" Or sub_ctrl.GetType().Name = "FlatCheckBox" Then
                sub_ctrl.Font = New Font("Microsoft Sans Serif", tam02, FontStyle.Regular, GraphicsUnit.Point, CType(0, Byte))
                sub_ctrl.ForeColor = Color.FromArgb(funw.ColorRed(CONCOLOR2), funw.ColorGreen(CONCOLOR2), funw.ColorBlue(CONCOLOR2))
            End If

            ' Check boxes use the small text box size with their own colour, CONCOLOR4.
            If sub_ctrl.GetType().Name = "CheckBox" Then
                sub_ctrl.Font = New Font("Microsoft Sans Serif", tam01, FontStyle.Regular, GraphicsUnit.Point, CType(0, Byte))
                sub_ctrl.ForeColor = Color.FromArgb(funw.ColorRed(CONCOLOR4), funw.ColorGreen(CONCOLOR4), funw.ColorBlue(CONCOLOR4))
            End If

            If sub_ctrl.GetType().Name = "Button" Then
                sub_ctrl.Font = New Font("Microsoft Sans Serif", tam03, FontStyle.Regular, GraphicsUnit.Point, CType(0, Byte))
                sub_ctrl.ForeColor = Color.FromArgb(funw.ColorRed(CONCOLOR3), funw.ColorGreen(CONCOLOR3), funw.ColorBlue(CONCOLOR3))
            End If

            ' A Fecha control has already received the text box font and colour above. This step
            ' only adds the separator.
            If sub_ctrl.GetType().Name = "Fecha" Then
                ' The separator is the third character of the date format. For example
                ' "dd/MM/yyyy" gives "/". This throws if FORMATOFECHA has fewer than three
                ' characters.
                CType(CObj(sub_ctrl), Fecha.Fecha).Separador = FORMATOFECHA.Substring(2, 1)
                sub_ctrl.Refresh()
            End If

            If sub_ctrl.GetType().Name = "DataGrid" Then
                sub_ctrl.Font = New Font("Microsoft Sans Serif", tam05, FontStyle.Regular, GraphicsUnit.Point, CType(0, Byte))
                sub_ctrl.ForeColor = Color.FromArgb(funw.ColorRed(CONCOLOR5), funw.ColorGreen(CONCOLOR5), funw.ColorBlue(CONCOLOR5))
            End If

        Next

    End Sub


End Module
End Namespace
