Imports System.Windows.Forms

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

    ''' <summary>El resultado como texto: filas separadas por "|", valores por " ", números sin ceros de más.</summary>
    Public Function Texto(ByVal sql As String, ByVal ParamArray valores() As Object) As String
        Return String.Join("|", Consultar(sql, valores).Cast(Of DataRow).Select(Function(fila) String.Join(" ", fila.ItemArray.Select( _
            Function(v) If(TypeOf v Is Decimal OrElse TypeOf v Is Double, CDec(v).ToString("0.#####", Globalization.CultureInfo.InvariantCulture), v.ToString())))))
    End Function

    ''' <summary>
    ''' El asiento de apertura del ejercicio 2026: el traspaso numera a partir del último asiento del
    ''' ejercicio y no arranca con la tabla de asientos vacía.
    ''' </summary>
    Public Sub Apertura()
        Ejecutar("IF NOT EXISTS (SELECT * FROM ASIENTOS WHERE NUMASIENTO = 1) INSERT INTO ASIENTOS(CODASIENTO, NUMASIENTO, FECHAASIENTO, CODEMPRESA, CODSUCURSAL, CODMONEDA, " & _
            "COTIZACION1, COTIZACION2, CODUSUARIO, FECGRA, MARCACIERRE, GENERADO, HISTORICO, ELIMINADO) SELECT ISNULL(MAX(CODASIENTO), 0) + 1, 1, '01/01/2026', 1, 1, 1, 1, 1, 1, GETDATE(), 0, 0, 0, 0 FROM ASIENTOS")
    End Sub

    ''' <summary>
    ''' Lo que comparten las pruebas de integración, si la base aún no lo tiene: el dólar (moneda 2, a
    ''' 7000), IVA 10 % (cuentas 1410/2410) y exento, el proveedor 400 (cuenta 2101), el cliente 400
    ''' (1301, anticipos 2301), el producto 400 (venta 4301, mercadería 1401, costo 5301) y la materia
    ''' prima 401 (mercadería 1402, extra 1403), la retención (2201), las cuentas de los parámetros contables
    ''' (ventas exentas 4305 y gravadas 4301, IVA 1410/2410 y de notas de crédito 1411/2411) y de la configuración
    ''' (exentas 4306/4307, a rendir 1110, pollo faenado 1404), el comprobante 402 de ajustes negativos (5601), el
    ''' comprobante 400 (1104) y el 401 de diferencias de cambio, los tipos de gasto 400 (5501), 401 pérdida (5401) y
    ''' 402 ganancia (4401) por diferencia de cambio, el tipo de pago 400 (1105), los sistemas 2 a 8 de las propuestas, las formas de cobro 400 efectivo (1105) y
    ''' 401 cheque (1106), y la sucursal del número dado con su centro de costo.
    ''' </summary>
    Public Sub Maestros(ByVal codSucursal As Long)
        Ejecutar("IF NOT EXISTS (SELECT * FROM MONEDA WHERE CODMONEDA = 2) BEGIN " & _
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
            "INSERT INTO TIPOFORMACOBRO(CODFORCOBRO, CODEMPRESA, NUMFORCOBRO, DESFORCOBRO, CODPLANCUENTA) VALUES(401, 1, 'CHE', 'CHEQUE', 1106) END " & _
            "INSERT INTO SISTEMAS(CODSISTEMAS, CODEMPRESA, NUMSISTEMAS, DESSISTEMAS) SELECT 400 + N, 1, CONVERT(VARCHAR, N), 'SISTEMA ' + CONVERT(VARCHAR, N) " & _
            "FROM (SELECT 2 AS N UNION SELECT 3 UNION SELECT 4 UNION SELECT 5 UNION SELECT 7 UNION SELECT 8) S WHERE NOT EXISTS (SELECT * FROM SISTEMAS WHERE NUMSISTEMAS = CONVERT(VARCHAR, N)) " & _
            "IF NOT EXISTS (SELECT * FROM SUCURSAL WHERE CODSUCURSAL = @0) BEGIN " & _
            "INSERT INTO SUCURSAL(CODSUCURSAL, CODEMPRESA, NUMSUCURSAL, DESSUCURSAL, INTEGRATRANSFERENCIA) VALUES(@0, 1, CONVERT(VARCHAR, @0), 'SUCURSAL ' + CONVERT(VARCHAR, @0), 0) " & _
            "INSERT INTO CENTROCOSTO(CODCENTRO, CODEMPRESA, CODSUCURSAL, NUMCENTRO, DESCENTRO) VALUES(@0, 1, @0, CONVERT(VARCHAR, @0), 'CENTRO') END", codSucursal)
    End Sub

    ''' <summary>Una venta del producto 400 (IVA 10 %, costo promedio 600) por cantidad x precio con IVA incluido.</summary>
    Public Sub Venta(ByVal codVenta As Long, ByVal codSucursal As Long, ByVal dia As String, ByVal codMoneda As Long, ByVal cotizacion As Decimal, _
        ByVal modalidadPago As Integer, ByVal cantidad As Decimal, ByVal precio As Decimal)
        Ejecutar("INSERT INTO VENTAS(CODVENTA, CODEMPRESA, CODSUCURSAL, CODCLIENTE, CODCOMPROBANTE, NUMVENTA, FECHAVENTA, CODMONEDA, COTIZACION1, COTIZACION2, MODALIDADPAGO, ESTADO, " & _
            "TIPOVENTA, CODUSUARIO) VALUES(@0, 1, @1, 400, 400, CONVERT(VARCHAR, @0), @2, @3, @4, 1, @5, 0, 1, 1) " & _
            "INSERT INTO VENTASDETALLE(CODVENTA, CODPRODUCTO, CANTIDADVENTA, PRECIOVENTABRUTO, IVA, [DESC], COSTOPROMEDIO, CANTIDADMINIMA, CANTIDADENVASE) VALUES(@0, 400, @6, @7, 10, 0, 600, 0, 0)", _
            codVenta, codSucursal, dia, codMoneda, cotizacion, modalidadPago, cantidad, precio)
    End Sub

    ''' <summary>Un recibo de cobro del cliente 400 en efectivo; tipo 1 cancela facturas, 0 es un anticipo.</summary>
    Public Sub Cobranza(ByVal codigo As Long, ByVal codSucursal As Long, ByVal dia As String, ByVal codMoneda As Long, ByVal cotizacion As Decimal, ByVal importe As Decimal, ByVal tipo As Integer)
        Ejecutar("INSERT INTO COBRANZAS(CODCOBRANZA, CODEMPRESA, CODSUCURSAL, CODCLIENTE, CODCOMPROBANTE, NUMCOMPROBANTE, CODFORCOBRO, FECHACOBRO, CODMONEDA, IMPORTECOBRO, " & _
            "COTIZACION1, IMPORTERECIBO, COTIZACION1MR, TIPCOBRO) VALUES(@0, 1, @1, 400, 400, CONVERT(VARCHAR, @0), 400, @2, @3, @5, @4, @5, @4, @6)", _
            codigo, codSucursal, dia, codMoneda, cotizacion, importe, tipo)
    End Sub

    ''' <summary>Un recibo de pago al proveedor 400 en efectivo; tipo 1 cancela facturas, 0 es un anticipo.</summary>
    Public Sub Pago(ByVal codigo As Long, ByVal codSucursal As Long, ByVal dia As String, ByVal codMoneda As Long, ByVal cotizacion As Decimal, ByVal importe As Decimal, ByVal tipo As Integer)
        Ejecutar("INSERT INTO PAGANZAS(CODPAGANZAS, CODEMPRESA, CODSUCURSAL, CODPROVEEDOR, CODCOMPROBANTE, NUMCOMPROBANTE, CODTIPOPAGO, FECHAPAGO, CODMONEDA, IMPORTE, " & _
            "COTIZACION1, IMPORTERECIBO, COTIZACION1MR, TIPPAGO) VALUES(@0, 1, @1, 400, 400, CONVERT(VARCHAR, @0), 400, @2, @3, @5, @4, @5, @4, @6)", _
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
        Return Propuesta("M.CODSUCURSAL = @0", codSucursal)
    End Function

    ''' <summary>Lo mismo para las propuestas unidas (MOVIASIENTOMOVI) al documento, p. ej. PropuestaDe("CODVENTA", 4200).</summary>
    Public Function PropuestaDe(ByVal columna As String, ByVal codigo As Long) As String
        Return Propuesta("M.CODASIENTO IN (SELECT CODASIENTO FROM MOVIASIENTOMOVI WHERE " & columna & " = @0)", codigo)
    End Function

    Private Function Propuesta(ByVal condicion As String, ByVal valor As Long) As String
        Dim sumas As String = "ROUND(SUM(D.IMPORTEDEBE), 2), ROUND(SUM(D.IMPORTEHABER), 2) FROM MOVIASIENTODET D INNER JOIN MOVIASIENTO M ON D.CODASIENTO = M.CODASIENTO WHERE " & condicion
        Dim total As DataRow = Consultar("SELECT " & sumas, valor)(0)
        Xunit.Assert.Equal(total(0), total(1))
        Return Texto("SELECT D.CODPLANCUENTA, " & sumas & " GROUP BY D.CODPLANCUENTA ORDER BY D.CODPLANCUENTA", valor)
    End Function

End Module

''' <summary>
''' Antes de las pruebas de cada clase borra lo que dejó una corrida anterior: las propuestas y asientos
''' de 2025 y 2026 de la empresa 1 (las otras pruebas usan otros años u otra empresa) y los de la sucursal central
''' 001 (1), cuyo traspaso toma todas las de la sucursal; los libros, con su IVA, y documentos con claves 4100 a 5149 y 7100 a 7899 (los ajustes también 6000 a 6199);
''' y las cajas, bancos, tipos, productos, empleados y la configuración de sueldos que las pruebas cargan
''' con el número de su sucursal.
''' </summary>
Public Class Limpieza

    Sub New()
        Dim propuestas As String = "MOVIASIENTO WHERE CODEMPRESA = 1 AND (CODSUCURSAL = 1 OR FECHAASIENTO BETWEEN '01/01/2025' AND '31/12/2026')"
        Dim sql As String = "DELETE FROM DETASIENTO WHERE CODASIENTO IN (SELECT CODASIENTOCONTA FROM " & propuestas & ")" & _
            " DELETE FROM ASIENTOS WHERE CODASIENTO IN (SELECT CODASIENTOCONTA FROM " & propuestas & ")" & _
            " DELETE FROM MOVIASIENTODET WHERE CODASIENTO IN (SELECT CODASIENTO FROM " & propuestas & ")" & _
            " DELETE FROM MOVIASIENTOMOVI WHERE CODASIENTO IN (SELECT CODASIENTO FROM " & propuestas & ") DELETE FROM " & propuestas & _
            " DELETE FROM CONCOMPRASDETALLE WHERE CODCONCOMPRA IN (SELECT CODCONCOMPRA FROM CONCOMPRAS WHERE CODCOMPRA BETWEEN 4100 AND 5149 OR CODCOMPRA BETWEEN 7100 AND 7899)" & _
            " DELETE FROM MAGICIVA WHERE CODCONCOMPRA IN (SELECT CODCONCOMPRA FROM CONCOMPRAS WHERE CODCOMPRA BETWEEN 4100 AND 5149 OR CODCOMPRA BETWEEN 7100 AND 7899)" & _
            " DELETE FROM CONVENTASDETALLE WHERE CODCONVENTAS IN (SELECT CODCONVENTAS FROM CONVENTAS WHERE CODVENTA BETWEEN 4100 AND 5149 OR CODVENTA BETWEEN 7100 AND 7899)" & _
            " DELETE FROM MAGICIVA WHERE CODCONVENTAS IN (SELECT CODCONVENTAS FROM CONVENTAS WHERE CODVENTA BETWEEN 4100 AND 5149 OR CODVENTA BETWEEN 7100 AND 7899)" & _
            " DELETE FROM CUENTACAJA WHERE NUMCAJA IN (SELECT NUMCAJA FROM CAJA WHERE CODSUCURSAL BETWEEN 402 AND 699)" & _
            " DELETE FROM CAJA WHERE CODSUCURSAL BETWEEN 402 AND 699 DELETE FROM SUELDOCONFIG WHERE CODEMPRESA = 1"
        ' Cada grupo: la columna de la clave y las tablas que la tienen.
        Dim borrar = Sub(rango As String, grupos As String())
                         For Each grupo As String In grupos
                             Dim nombres() As String = grupo.Split(" "c)
                             For Each tabla As String In nombres.Skip(1)
                                 sql &= " DELETE FROM " & tabla & " WHERE " & nombres(0) & " BETWEEN " & rango
                             Next
                         Next
                     End Sub
        For Each rango As String In {"4100 AND 5149", "7100 AND 7899", "32200 AND 32299"}
            borrar(rango, {"CODAJUSTE AJUSTE AJUSTEDETALLE", "CODAPLICACION APLICACIONRECIBO APLICACIONRECIBOPAGO", "CODEGRESO CAJAEGRESOS PRESTAMOCAJAEGRESO", _
                "CODINGRESO CAJAFACTURASCOBRADAS CAJAFORMACOBRO CAJAINGRESOS PRESTAMOCAJAINGRESOCAB PRESTAMOCAJAINGRESODET", "CODCOBRANZA CAJAFACTURASCREDITO COBRANZAS", _
                "CODCOMPRA COMPRAS COMPRASDETALLE CONCOMPRAS MAGICIVA", "CODVENTA VENTAS VENTASDETALLE CONVENTAS MAGICIVA PRESTAMOVENTAS PRESTAMOVENTASDETALLE", _
                "CODCREDITO CREDITOS", "CODDEBITO DEBITOS", "CODDEVOLUCION DEVOLUCION DEVOLUCIONDETALLE DEVOLUCIONCOMPRA DEVOLUCIONCOMPRADETALLE", _
                "CODLIQUIDACION LIQUIDACIONBANCO", "CODORDENPROD ORDENPRODCOCINADO ORDENPRODCOCINADOMP", "CODORDENPRODUCCION ORDENPRODUCCION ORDENPRODUCCIONMATERIAPRIMA " & _
                "ORDENPRODUCCIONDERIVADO ORDENPRODUCCIONDERIVADOMATERIAPRIMA ORDENPRODUCCIONFABRICA ORDENPRODUCCIONDETALLEFABRICA ORDENPRODUCCIONMATERIAPRIMAFABRICA", _
                "CODPAGANZAS PAGANZAS CHEQUEEMITIDO", "CODRETEN PAGORETENCION", "CODCIERRE PROCESOCIERRE", "CODPRODUCCIONSUB PRODUCCIONMATADEROSUB PRODUCCIONMATADEROSUBINGRESO", _
                "CODPRODUCCION PRODUCCIONHUEVO PRODUCCIONHUEVOINGRESO PRODUCCIONHUEVOSALIDA PRODUCCIONMATADERO PRODUCCIONMATADEROINGRESO", _
                "CODTRANSFERENCIA TRANFERENCIA TRANSFERENCIASDETALLE PRODUCCIONPOLLODETALLE", "CODPROVEEDOR PROVEEDOR"})
        Next
        borrar("6000 AND 6199", {"CODAJUSTE AJUSTE AJUSTEDETALLE"})
        ' Los maestros comunes 400 y 401 de Maestros quedan.
        borrar("402 AND 699", {"CODBANCO BANCO CUENTABANCARIA", "CODTIPOCREDITO TIPOCREDITO", "CODTIPODEBITO TIPODEBITO", "CODTIPOPAGO TIPOPAGO", "CODFAMILIA FAMILIA", "CODPRODUCTO PRODUCTOS", _
            "CODTIPOEGRESO TIPOEGRESO", "CODDEPARTAMENTO DEPARTAMENTOEMPRESA", "CODEMPLEADO EMPLEADO", "CODTIPOMOV TIPOMOVIMIENTOSUELDO"})
        Ejecutar(sql)
    End Sub

End Class
