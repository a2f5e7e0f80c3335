Imports System.Data.SqlClient
Imports System.Windows.Forms

<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Filas de prueba y lectura de lo que dejan los procesos. Cada prueba graba con claves, fechas y
''' sucursales propias. Un MsgBox de un camino de error se cierra solo, para que la prueba falle y no se cuelgue.
''' </summary>
Module Datos

    Private reloj As New System.Threading.Timer(AddressOf CerrarMensajes, Nothing, 300, 300)

    Private Sub CerrarMensajes(ByVal estado As Object)
        For Each ventana As Form In Application.OpenForms.Cast(Of Form)().ToArray()
            ventana.BeginInvoke(New MethodInvoker(AddressOf ventana.Close))
        Next
    End Sub

    ''' <summary>Corre el lote con los valores como @p0, @p1... y devuelve su resultado.</summary>
    Public Function Tabla(ByVal sql As String, ByVal ParamArray valores() As Object) As DataTable
        Dim ser As New BD.ABD
        Dim cnn As SqlConnection = ser.Abrir()
        Try
            Dim da As New SqlDataAdapter(sql, cnn)
            For i As Integer = 0 To valores.Length - 1
                da.SelectCommand.Parameters.AddWithValue("@p" & i, valores(i))
            Next
            Dim dt As New DataTable
            da.Fill(dt)
            Return dt
        Finally
            ser.Cerrar(cnn)
        End Try
    End Function

    ''' <summary>El resultado como texto: filas separadas por "|", valores por " ", números sin ceros de más.</summary>
    Public Function Texto(ByVal sql As String, ByVal ParamArray valores() As Object) As String
        Return String.Join("|", Tabla(sql, valores).Rows.Cast(Of DataRow).Select(Function(fila) String.Join(" ", fila.ItemArray.Select( _
            Function(v) If(TypeOf v Is Decimal OrElse TypeOf v Is Double, CDec(v).ToString("0.#####", Globalization.CultureInfo.InvariantCulture), v.ToString())))))
    End Function

    Public Function Valor(ByVal sql As String, ByVal ParamArray valores() As Object) As Object
        Return Tabla(sql, valores).Rows(0)(0)
    End Function

    ''' <summary>
    ''' El asiento de apertura del ejercicio 2026: el traspaso numera a partir del último asiento del
    ''' ejercicio y no arranca con la tabla de asientos vacía.
    ''' </summary>
    Public Sub Apertura()
        Tabla("IF NOT EXISTS (SELECT * FROM ASIENTOS WHERE NUMASIENTO = 1) INSERT INTO ASIENTOS(CODASIENTO, NUMASIENTO, FECHAASIENTO, CODEMPRESA, CODSUCURSAL, CODMONEDA, " & _
            "COTIZACION1, COTIZACION2, CODUSUARIO, FECGRA, MARCACIERRE, GENERADO, HISTORICO, ELIMINADO) SELECT ISNULL(MAX(CODASIENTO), 0) + 1, 1, '01/01/2026', 1, 1, 1, 1, 1, 1, GETDATE(), 0, 0, 0, 0 FROM ASIENTOS")
    End Sub

    ''' <summary>
    ''' Lo que comparten las pruebas de integración, si la base aún no lo tiene: el dólar (moneda 2, a
    ''' 7000), IVA 10 % (cuentas 1410/2410) y exento, el proveedor 400 (cuenta 2101), el cliente 400
    ''' (1301, anticipos 2301), el producto 400 (venta 4301, mercadería 1401, costo 5301) y la materia
    ''' prima 401 (mercadería 1402, extra 1403), la retención (2201), las cuentas de los parámetros contables
    ''' (ventas exentas 4305 y gravadas 4301, IVA 1410/2410 y de notas de crédito 1411/2411) y de la configuración
    ''' (exentas 4306/4307, a rendir 1110, pollo faenado 1404), la sucursal central 001 con su centro de costo, el comprobante 402 de ajustes negativos (5601), el
    ''' comprobante 400 (1104) y el 401 de diferencias de cambio, los tipos de gasto 400 (5501), 401 pérdida (5401) y
    ''' 402 ganancia (4401) por diferencia de cambio, el tipo de pago 400 (1105), los sistemas 2 a 8 de las propuestas, las formas de cobro 400 efectivo (1105) y
    ''' 401 cheque (1106), y la sucursal del número dado con su centro de costo.
    ''' </summary>
    Public Sub Maestros(ByVal codSucursal As Long)
        Tabla("IF NOT EXISTS (SELECT * FROM MONEDA WHERE CODMONEDA = 2) BEGIN " & _
            "INSERT INTO MONEDA(CODMONEDA, CODEMPRESA, NUMMONEDA, DESMONEDA, DECIMALES) VALUES(2, 1, '2', 'DOLAR', 2) " & _
            "INSERT INTO COTIZACION(CODEMPRESA, CODMONEDA, FACTORVENTA, FACTORCOBRO, FECHAMOVIMIENTO) VALUES(1, 2, 7000, 7000, '01/01/2026') END " & _
            "IF NOT EXISTS (SELECT * FROM IVA WHERE CODIVA = 410) BEGIN " & _
            "INSERT INTO IVA(CODIVA, CODEMPRESA, NUMIVA, PORCENTAJEIVA, COHEFICIENTE, CUENTADEBE, CUENTAHABER) VALUES(410, 1, '10', 10, 1.1, 1410, 2410) " & _
            "INSERT INTO IVA(CODIVA, CODEMPRESA, NUMIVA, PORCENTAJEIVA, COHEFICIENTE, CUENTADEBE, CUENTAHABER) VALUES(400, 1, '0', 0, 1, NULL, NULL) " & _
            "INSERT INTO PROVEEDOR(CODPROVEEDOR, CODEMPRESA, NUMPROVEEDOR, APELLIDO, NOMBRE, CODPLANCUENTA, CODPLANCTAANTICIPO) VALUES(400, 1, '400', 'PROVEEDOR', 'UNO', 2101, 1201) " & _
            "INSERT INTO TIPOCLIENTE(CODTIPOCLIENTE, NUMTIPOCLIENTE) VALUES(400, '1') " & _
            "INSERT INTO CLIENTES(CODCLIENTE, CODEMPRESA, NUMCLIENTE, APELLIDO, NOMBRE, CODPLANCUENTA, CODPLANCTAANTICIPO, CODTIPOCLIENTE) VALUES(400, 1, '400', 'CLIENTE', 'UNO', 1301, 2301, 400) " & _
            "INSERT INTO PRODUCTOS(CODPRODUCTO, CODEMPRESA, DESPRODUCTO, CODIVA, CUENTAVENTA, CUENTAVENTAPUBLICO, CUENTAVENTACREDITOPRIVADO, CUENTAVENTACONTADOPUBLICO, " & _
            "CUENTAVENTACREDITOPUBLICO, CUENTAMERCADERIA, CUENTACOSTO, CONTROLASTOCK, COSTOPP) VALUES(400, 1, 'PRODUCTO', 410, 4301, 4302, 4301, 4302, 4302, 1401, 5301, 1, 600) " & _
            "INSERT INTO PRODUCTOS(CODPRODUCTO, CODEMPRESA, DESPRODUCTO, CODIVA, CUENTAVENTA, CUENTAMERCADERIA, CUENTACOSTO, CUENTAEXTRA) VALUES(401, 1, 'MATERIA PRIMA', 410, 4303, 1402, 5302, 1403) " & _
            "INSERT INTO TIPOCOMPROBANTE(CODCOMPROBANTE, CODEMPRESA, NUMCOMPROBANTE, DESCOMPROBANTE, CODPLANCUENTA, NUMTIPOCOMPRO, NCREDITO) VALUES(402, 1, 'AJ', 'AJUSTE NEGATIVO', 5601, 'AJ-', 0) " & _
            "INSERT INTO TIPORETENCION(CODPLANCUENTA, PRIORIDAD) VALUES(2201, 1) " & _
            "UPDATE CONPARAMETRO SET CUENTAVENTAEXENTA = 4305, CUENTAVENTAGRAVADA = 4301, CUENTAIVADEBE = 1410, CUENTAIVAHABER = 2410, IVANCCOMPRAS = 1411, IVANCVENTAS = 2411 WHERE CODEMPRESA = 1 " & _
            "UPDATE CONFIGURACION SET CUENTAEXENTACONTADO = 4306, CUENTAEXENTACREDITO = 4307, CUENTAARENDIR = 1110, CUENTAPOLLOFAENADO = 1404 WHERE CODEMPRESA = 1 " & _
            "INSERT INTO TIPOCOMPROBANTE(CODCOMPROBANTE, CODEMPRESA, NUMCOMPROBANTE, DESCOMPROBANTE, CODPLANCUENTA, COBROS, PAGOS, NCREDITO, NUMTIPOCOMPRO) VALUES(400, 1, 'FAC', 'FACTURA', 1104, 1, 1, 0, 'FAC') " & _
            "INSERT INTO TIPOCOMPROBANTE(CODCOMPROBANTE, CODEMPRESA, NUMCOMPROBANTE, DESCOMPROBANTE, CODPLANCUENTA, NUMTIPOCOMPRO, NCREDITO) VALUES(401, 1, 'DC', 'DIFERENCIA DE CAMBIO', 1104, 'DC', 0) " & _
            "INSERT INTO TIPOGASTODET(CODTIPOGASTODET, CODEMPRESA, NUMTIPOGASTODET, DESTIPOGASTODET, CODPLANCUENTA) VALUES(400, 1, 'GAS', 'GASTOS', 5501) " & _
            "INSERT INTO TIPOGASTODET(CODTIPOGASTODET, CODEMPRESA, NUMTIPOGASTODET, DESTIPOGASTODET, CODPLANCUENTA) VALUES(401, 1, 'DCP', 'PERDIDA POR DIFERENCIA DE CAMBIO', 5401) " & _
            "INSERT INTO TIPOGASTODET(CODTIPOGASTODET, CODEMPRESA, NUMTIPOGASTODET, DESTIPOGASTODET, CODPLANCUENTA) VALUES(402, 1, 'DCN', 'GANANCIA POR DIFERENCIA DE CAMBIO', 4401) " & _
            "INSERT INTO TIPOPAGO(CODTIPOPAGO, CODEMPRESA, NUMTIPOPAGO, DESTIPOPAGO, CODPLANCUENTA, CODPLANCUENTA2) VALUES(400, 1, 'EFE', 'EFECTIVO', 1105, 1105) " & _
            "INSERT INTO TIPOFORMACOBRO(CODFORCOBRO, CODEMPRESA, NUMFORCOBRO, DESFORCOBRO, CODPLANCUENTA) VALUES(400, 1, 'EFE', 'EFECTIVO', 1105) " & _
            "INSERT INTO TIPOFORMACOBRO(CODFORCOBRO, CODEMPRESA, NUMFORCOBRO, DESFORCOBRO, CODPLANCUENTA) VALUES(401, 1, 'CHE', 'CHEQUE', 1106) " & _
            "INSERT INTO SUCURSAL(CODSUCURSAL, CODEMPRESA, NUMSUCURSAL, DESSUCURSAL, INTEGRATRANSFERENCIA) VALUES(399, 1, '001', 'CENTRAL', 0) " & _
            "INSERT INTO CENTROCOSTO(CODCENTRO, CODEMPRESA, CODSUCURSAL, NUMCENTRO, DESCENTRO) VALUES(399, 1, 399, '399', 'CENTRAL') END " & _
            "INSERT INTO SISTEMAS(CODSISTEMAS, CODEMPRESA, NUMSISTEMAS, DESSISTEMAS) SELECT 400 + N, 1, CONVERT(VARCHAR, N), 'SISTEMA ' + CONVERT(VARCHAR, N) " & _
            "FROM (SELECT 2 AS N UNION SELECT 3 UNION SELECT 4 UNION SELECT 5 UNION SELECT 7 UNION SELECT 8) S WHERE NOT EXISTS (SELECT * FROM SISTEMAS WHERE NUMSISTEMAS = CONVERT(VARCHAR, N)) " & _
            "IF NOT EXISTS (SELECT * FROM SUCURSAL WHERE CODSUCURSAL = @p0) BEGIN " & _
            "INSERT INTO SUCURSAL(CODSUCURSAL, CODEMPRESA, NUMSUCURSAL, DESSUCURSAL, INTEGRATRANSFERENCIA) VALUES(@p0, 1, CONVERT(VARCHAR, @p0), 'SUCURSAL ' + CONVERT(VARCHAR, @p0), 0) " & _
            "INSERT INTO CENTROCOSTO(CODCENTRO, CODEMPRESA, CODSUCURSAL, NUMCENTRO, DESCENTRO) VALUES(@p0, 1, @p0, CONVERT(VARCHAR, @p0), 'CENTRO') END", codSucursal)
    End Sub

    ''' <summary>Una venta del producto 400 (IVA 10 %, costo promedio 600) por cantidad x precio con IVA incluido.</summary>
    Public Sub Venta(ByVal codVenta As Long, ByVal codSucursal As Long, ByVal dia As String, ByVal codMoneda As Long, ByVal cotizacion As Decimal, _
        ByVal modalidadPago As Integer, ByVal cantidad As Decimal, ByVal precio As Decimal)
        Tabla("INSERT INTO VENTAS(CODVENTA, CODEMPRESA, CODSUCURSAL, CODCLIENTE, CODCOMPROBANTE, NUMVENTA, FECHAVENTA, CODMONEDA, COTIZACION1, COTIZACION2, MODALIDADPAGO, ESTADO, " & _
            "TIPOVENTA, CODUSUARIO) VALUES(@p0, 1, @p1, 400, 400, CONVERT(VARCHAR, @p0), @p2, @p3, @p4, 1, @p5, 0, 1, 1) " & _
            "INSERT INTO VENTASDETALLE(CODVENTA, CODPRODUCTO, CANTIDADVENTA, PRECIOVENTABRUTO, IVA, [DESC], COSTOPROMEDIO, CANTIDADMINIMA, CANTIDADENVASE) VALUES(@p0, 400, @p6, @p7, 10, 0, 600, 0, 0)", _
            codVenta, codSucursal, dia, codMoneda, cotizacion, modalidadPago, cantidad, precio)
    End Sub

    ''' <summary>Un recibo de cobro del cliente 400 en efectivo; tipo 1 cancela facturas, 0 es un anticipo.</summary>
    Public Sub Cobranza(ByVal codigo As Long, ByVal codSucursal As Long, ByVal dia As String, ByVal codMoneda As Long, ByVal cotizacion As Decimal, ByVal importe As Decimal, ByVal tipo As Integer)
        Tabla("INSERT INTO COBRANZAS(CODCOBRANZA, CODEMPRESA, CODSUCURSAL, CODCLIENTE, CODCOMPROBANTE, NUMCOMPROBANTE, CODFORCOBRO, FECHACOBRO, CODMONEDA, IMPORTECOBRO, " & _
            "COTIZACION1, IMPORTERECIBO, COTIZACION1MR, TIPCOBRO) VALUES(@p0, 1, @p1, 400, 400, CONVERT(VARCHAR, @p0), 400, @p2, @p3, @p5, @p4, @p5, @p4, @p6)", _
            codigo, codSucursal, dia, codMoneda, cotizacion, importe, tipo)
    End Sub

    ''' <summary>Un recibo de pago al proveedor 400 en efectivo; tipo 1 cancela facturas, 0 es un anticipo.</summary>
    Public Sub Pago(ByVal codigo As Long, ByVal codSucursal As Long, ByVal dia As String, ByVal codMoneda As Long, ByVal cotizacion As Decimal, ByVal importe As Decimal, ByVal tipo As Integer)
        Tabla("INSERT INTO PAGANZAS(CODPAGANZAS, CODEMPRESA, CODSUCURSAL, CODPROVEEDOR, CODCOMPROBANTE, NUMCOMPROBANTE, CODTIPOPAGO, FECHAPAGO, CODMONEDA, IMPORTE, " & _
            "COTIZACION1, IMPORTERECIBO, COTIZACION1MR, TIPPAGO) VALUES(@p0, 1, @p1, 400, 400, CONVERT(VARCHAR, @p0), 400, @p2, @p3, @p5, @p4, @p5, @p4, @p6)", _
            codigo, codSucursal, dia, codMoneda, cotizacion, importe, tipo)
    End Sub

    ''' <summary>El filtro de fechas que arma la pantalla de integración, de un solo día.</summary>
    Public Function Fecha(ByVal dia As String) As String
        Return "AND FECHA >= CAST('" & dia & "' AS DATETIME) AND FECHA <= CAST('" & dia & "' AS DATETIME) "
    End Function

    ''' <summary>La condición de rango de sucursal que arman las pantallas (alias S).</summary>
    Public Function Sucursal(ByVal numSucursal As String) As String
        Return "AND S.NUMSUCURSAL >= '" & numSucursal & "' AND S.NUMSUCURSAL <= '" & numSucursal & "' "
    End Function

    ''' <summary>
    ''' Las propuestas (MOVIASIENTODET) de la sucursal sumadas por cuenta: "cuenta debe haber|...".
    ''' Falla si el debe total no iguala al haber.
    ''' </summary>
    Public Function Propuesta(ByVal codSucursal As Long) As String
        Return Propuesta("M.CODSUCURSAL = @p0", codSucursal)
    End Function

    ''' <summary>Lo mismo para las propuestas unidas (MOVIASIENTOMOVI) al documento, p. ej. PropuestaDe("CODVENTA", 4200).</summary>
    Public Function PropuestaDe(ByVal columna As String, ByVal codigo As Long) As String
        Return Propuesta("M.CODASIENTO IN (SELECT CODASIENTO FROM MOVIASIENTOMOVI WHERE " & columna & " = @p0)", codigo)
    End Function

    Private Function Propuesta(ByVal condicion As String, ByVal valor As Long) As String
        Dim sumas As String = "ROUND(SUM(D.IMPORTEDEBE), 2), ROUND(SUM(D.IMPORTEHABER), 2) FROM MOVIASIENTODET D INNER JOIN MOVIASIENTO M ON D.CODASIENTO = M.CODASIENTO WHERE " & condicion
        Dim total As DataRow = Tabla("SELECT " & sumas, valor).Rows(0)
        Xunit.Assert.Equal(total(0), total(1))
        Return Texto("SELECT D.CODPLANCUENTA, " & sumas & " GROUP BY D.CODPLANCUENTA ORDER BY D.CODPLANCUENTA", valor)
    End Function

End Module
