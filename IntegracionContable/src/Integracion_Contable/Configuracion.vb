Namespace Integracion_Contable
''' <summary>
''' Configuración del sistema: la fila de CONFIGURACION de la empresa (SentConfiguracion), la que
''' Principal.CargarConfiguraciones lee al iniciar. Sin fila, Grabar la agrega. Monedas y cuentas se
''' escriben por su número ('*' las busca) y se graban por su código. Los colores van como texto
''' "R,G,B" o el nombre de un color.
''' </summary>
Public Class Configuracion
    Dim objConfiguracion As New SentConfiguracion.Configuracion
    Dim CodConfiguracion As Long

    ' Columna de DsRecorrerDescripcion, título y, para monedas y cuentas, la tabla donde se busca.
    ' En el orden de los parámetros de Insertar y Modificar (CuentaFuturo2 y 4 no se guardan).
    Dim Campos()() As String = {
        New String() {"CANDECIMALESIMPORTE", "Decimales de Importe"}, New String() {"CANDECIMALESCANTIDAD", "Decimales de Cantidad"},
        New String() {"MONEDA1", "Moneda Principal*", "MONEDA"}, New String() {"MONEDA2", "Segunda Moneda*", "MONEDA"},
        New String() {"PRODUCTO1", "Producto: Código"}, New String() {"PRODUCTO2", "Producto: Cód. Barra"}, New String() {"PRODUCTO3", "Producto: Cód. Numérico"},
        New String() {"CALCIVA", "Calcular con IVA"}, New String() {"CALCDESC", "Calcular Descuento"}, New String() {"PORCENDESC", "% de Descuento"},
        New String() {"COSTOPP", "Costo Promedio"}, New String() {"COSTOUC", "Último Costo"},
        New String() {"COLOR1", "Color de Textos"}, New String() {"COLOR2", "Color de Etiquetas"}, New String() {"COLOR3", "Color de Botones"},
        New String() {"COLOR4", "Color de Casillas"}, New String() {"COLOR5", "Color de Grillas"}, New String() {"COLOR6", "Color de Fondo 1"},
        New String() {"COLOR7", "Color de Fondo 2"}, New String() {"COLOR8", "Color de Fondo 3"}, New String() {"COLOR9", "Color de Fondo 4"},
        New String() {"COLOR10", "Color de Fondo 5"},
        New String() {"TAMANO1", "Letra de Textos"}, New String() {"TAMANO2", "Letra de Etiquetas"}, New String() {"TAMANO3", "Letra de Botones"},
        New String() {"TAMANO4", "Letra Mediana"}, New String() {"TAMANO5", "Letra de Grillas"}, New String() {"TAMANO6", "Letra Grande"},
        New String() {"FORMATOFECHA", "Formato de Fecha"},
        New String() {"CONCOMPRAS", "Cambio en Compras"}, New String() {"CONVENTAS", "Cambio en Ventas"}, New String() {"CONCAJA", "Cambio en Caja"},
        New String() {"CONCOBROS", "Cambio en Cobros"}, New String() {"CONPAGOS", "Cambio en Pagos"}, New String() {"CONBANCOS", "Cambio en Bancos"},
        New String() {"CONDEVO", "Cambio en Devoluciones"}, New String() {"CONTRANSFER", "Cambio en Transferencias"}, New String() {"CONAJUSTE", "Cambio en Ajustes"},
        New String() {"CONTARJE", "Cambio en Tarjetas"}, New String() {"CONNDEBITO", "Cambio en Notas de Débito"}, New String() {"CONNCREDITO", "Cambio en Notas de Crédito"},
        New String() {"CONRETENPRO", "Cambio en Ret. Proveedores"}, New String() {"CONRETENCLI", "Cambio en Ret. Clientes"},
        New String() {"NUMDIFCAMPAGO", "Cta. Dif. Cambio Pagos*", "PLANCUENTAS"}, New String() {"NUMDIFCAMCOBRO", "Cta. Dif. Cambio Cobros*", "PLANCUENTAS"},
        New String() {"NUMCUENTAPOLLOSFAENADOS", "Cta. Pollos Faenados*", "PLANCUENTAS"}, New String() {"NUMCUENTAVENTAPOLLOSFAENADOS", "Cta. Venta Pollos Faenados*", "PLANCUENTAS"},
        New String() {"NUMCUENTAIMPORTACION", "Cta. de Importación*", "PLANCUENTAS"}, New String() {"NUMCUENTACAJA", "Cta. de Caja*", "PLANCUENTAS"}}

    Public Sub New()
        MyBase.New()
        InitializeComponent()
        ' One label and box per setting, in three columns; the box is named after its column.
        For i As Integer = 0 To Campos.Length - 1
            Dim etiqueta As New Label
            Dim caja As New TextBox
            etiqueta.BackColor = Color.Transparent
            etiqueta.Text = Campos(i)(1)
            etiqueta.TextAlign = ContentAlignment.MiddleRight
            etiqueta.SetBounds(8 + (i \ 17) * 245, 48 + (i Mod 17) * 24, 150, 20)
            caja.BorderStyle = BorderStyle.FixedSingle
            caja.Name = Campos(i)(0)
            caja.SetBounds(160 + (i \ 17) * 245, 48 + (i Mod 17) * 24, 85, 20)
            If Campos(i).Length > 2 Then
                caja.Tag = Campos(i)(2)
                AddHandler caja.KeyPress, AddressOf Buscar
            End If
            Controls.Add(etiqueta)
            Controls.Add(caja)
        Next
    End Sub

    ' MONEDA: CODMONEDA, NUMMONEDA, DESMONEDA; PLANCUENTAS: CODPLANCUENTA, NUMPLANCUENTA, DESPLANCUENTA
    Private Function Columna(ByVal tabla As String, ByVal prefijo As String) As String
        Return prefijo & If(tabla = "MONEDA", "MONEDA", "PLANCUENTA")
    End Function

    'El código de la moneda o cuenta cuyo número está escrito en la caja; 0 si no existe
    Private Function CodigoDe(ByVal caja As Control) As Long
        Return funcion.Validar_Tabla(Columna(caja.Tag, "COD"), caja.Tag, Columna(caja.Tag, "NUM"), caja.Text.Trim, EmpCodigo)
    End Function

    Private Sub Buscar(ByVal sender As Object, ByVal e As KeyPressEventArgs)
        If e.KeyChar <> "*"c Then Exit Sub
        Dim caja As TextBox = sender
        Buscar_Tabla(caja.Tag, Columna(caja.Tag, "DES"), Columna(caja.Tag, "COD"), Columna(caja.Tag, "NUM"), "Buscar")
        If Campo_clave_tablas <> 0 Then caja.Text = Campo_numero_tablas
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Shows the company's first settings row; with none, the boxes stay empty.
    ''' </summary>
    Private Sub Mostrar()
        Dim codigos As DataTable = objConfiguracion.DsRecorrerCodigo(EmpCodigo).Tables(0)
        CodConfiguracion = 0
        If codigos.Rows.Count > 0 Then CodConfiguracion = codigos.Rows(0)(0)
        Dim datos As DataTable = objConfiguracion.DsRecorrerDescripcion(CodConfiguracion, EmpCodigo).Tables(0)
        For Each campo() As String In Campos
            If datos.Rows.Count > 0 Then Controls(campo(0)).Text = datos.Rows(0)(campo(0)) & "" Else Controls(campo(0)).Text = ""
        Next
    End Sub

    Private Sub _Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Mostrar()
    End Sub

    ''' <summary>
    ''' The program takes the date separator from the third character of the date format, and a
    ''' currency or account number must exist ("" or "0" means none).
    ''' </summary>
    Function Validaciones() As Boolean
        If Controls("FORMATOFECHA").Text.Trim.Length < 3 Then
            Mensaje("Ingrese el formato de fecha, por ejemplo dd/MM/yyyy")
            Controls("FORMATOFECHA").Focus()
            Return False
        End If
        For Each campo() As String In Campos
            Dim caja As Control = Controls(campo(0))
            If campo.Length > 2 AndAlso caja.Text.Trim <> "" AndAlso caja.Text.Trim <> "0" AndAlso CodigoDe(caja) = 0 Then
                Mensaje("El número " & caja.Text.Trim & " no existe")
                caja.Focus()
                Return False
            End If
        Next
        Return True
    End Function

    Private Sub cmdGrabar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdGrabar.Click
        If Not Validaciones() Then Exit Sub
        Dim valores As New List(Of Object)
        valores.AddRange(New Object() {CodConfiguracion, UsuCodigo, EmpCodigo})
        For Each campo() As String In Campos
            If campo.Length > 2 Then valores.Add(CStr(CodigoDe(Controls(campo(0))))) Else valores.Add(Controls(campo(0)).Text.Trim)
        Next
        valores.Insert(valores.Count - 1, "0") 'CuentaFuturo2
        valores.Add("0") 'CuentaFuturo4
        ' Insertar and Modificar take the same 54 values; Insertar returns the new code (0 when
        ' it fails) and Modificar True or False.
        If CBool(CallByName(objConfiguracion, If(CodConfiguracion = 0, "Insertar", "Modificar"), CallType.Method, valores.ToArray())) Then
            Mensaje("Registro grabado correctamente")
            Mostrar()
        Else
            Mensaje("El registro no se ha grabado, vuelva a intentarlo")
        End If
    End Sub

    Private Sub cmdEliminar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdEliminar.Click
        If CodConfiguracion = 0 Then Exit Sub
        If Confirmar("Esta seguro de eliminar la configuración?") Then
            If objConfiguracion.Eliminar(CodConfiguracion) Then
                Mensaje("Registro eliminado correctamente")
                Mostrar()
            Else
                Mensaje("El registro no se ha eliminado, vuelva a intentarlo")
            End If
        End If
    End Sub

End Class
End Namespace
