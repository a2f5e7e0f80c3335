Option Strict Off
Option Explicit On

Imports System.Data.SqlClient
Namespace WelriTix
Partial Public Class IntegracionContable

    ''' <summary>
    ''' Builds a single T-SQL batch that posts every pending sale of the company into CONVENTAS,
    ''' MAGICIVA and CONVENTASDETALLE, runs it with an audit record inside one transaction, and
    ''' returns a Spanish message with how many sales were integrated. CondicionesVentas is appended
    ''' verbatim after the fixed WHERE filters and before ORDER BY, so it must be empty or a valid
    ''' continuation of that WHERE clause, for example one starting with AND.
    ''' </summary>
    Public Function VentasStock(ByVal codEmpresa As Long, ByVal codUsuario As Long, ByVal candecimalesimporte As Integer, ByVal codCentroCosto As Long, ByVal CondicionesVentas As String, ByVal CodSucursal As Long) As String
        Dim contador As Long

        Dim objLibVta As New GarnoVio.LibroVenta
        ' NuevaVenta gives the first NUMVENTA to store in CONVENTAS. The batch then adds 1 for
        ' each further sale, so sales processed in one call get consecutive numbers starting here.
        Dim codLibVta As Long = objLibVta.NuevaVenta(codEmpresa)

        sql = ""
        sql = " DECLARE @CODVENTA NUMERIC(18),@NUMVENTA CHAR(20),@CODMONEDA NUMERIC(18) " & vbCrLf
        sql = sql & " DECLARE @CODSUCURSAL NUMERIC(5),@CODUSUARIO NUMERIC(5),@CODEMPRESA NUMERIC(5) " & vbCrLf
        sql = sql & " DECLARE @CODCLIENTE NUMERIC(18),@CODCOMPROBANTE NUMERIC(18),@FECHACOMPROBANTE DATETIME " & vbCrLf
        sql = sql & " DECLARE @CUENTADEBECREDITO NUMERIC(18), @CUENTADEBECONTADO NUMERIC(18) " & vbCrLf
        sql = sql & " DECLARE @CUENTAVENTA NUMERIC(18),@IMPORTEEXENTA NUMERIC(18,5) " & vbCrLf
        sql = sql & " DECLARE @IMPORTEGRAVADA NUMERIC(18,5),@IMPORTEIVA NUMERIC(18,5) " & vbCrLf
        sql = sql & " DECLARE @IMPORTEBASEIMPONIBLE NUMERIC(18,5), @IMPORTERETENCION  NUMERIC(18,5) " & vbCrLf
        sql = sql & " DECLARE @ANULADO INTEGER, @COTIZACION1 NUMERIC(18,5), @COTIZACION2 NUMERIC(18,5) " & vbCrLf
        sql = sql & " DECLARE @TIPOIVA INTEGER, @MODALIDADPAGO INTEGER, @PORCENTAJEIVA NUMERIC(18,5) " & vbCrLf
        sql = sql & " DECLARE @CUENTAIVA NUMERIC(18), @CENTROCOSTO NUMERIC(18) " & vbCrLf
        sql = sql & " DECLARE @EMPRESA NUMERIC(18), @USUARIO NUMERIC(18) " & vbCrLf
        sql = sql & " DECLARE @CONTADOR NUMERIC(18), @CANDECIMALES INTEGER, @CANDECIMALESIMPORTE INTEGER, @DECIMALES INTEGER " & vbCrLf
        sql = sql & " DECLARE @TOTALFACTURA NUMERIC(18,5), @CODCONVENTA NUMERIC(18), @NUMVENTACON NUMERIC(18) " & vbCrLf
        sql = sql & " DECLARE @COMENTARIOD VARCHAR(100),@COMENTARIOH VARCHAR(100) " & vbCrLf
        sql = sql & " DECLARE @IMPORTESIVA NUMERIC(18,5), @IMPUESTO NUMERIC(18,5), @CUENTADEBE NUMERIC(18) " & vbCrLf
        sql = sql & " DECLARE @CODIVA NUMERIC(18), @CONLINEA INTEGER " & vbCrLf
        sql = sql & " DECLARE @CUENTAVENTADETALLE NUMERIC(18),@IMPORTEEXENTADETALLE NUMERIC(18,5), @IMPORTEGRAVADADETALLE NUMERIC(18,5) " & vbCrLf
        sql = sql & " DECLARE @CLIENTE VARCHAR(80), @TOTALEXE NUMERIC(18,5), @TOTALGRA NUMERIC(18,5), @TOTALIVA NUMERIC(18,5), " & vbCrLf
        sql = sql & " @MODALIDADPAGOVENTA INT, @RUCCLIENTE VARCHAR(30), @CODCLIENTEMOSTRADOR NUMERIC(18), @IMPUTAIVA TINYINT, @IMPUTAIRE TINYINT, @IMPUTAIRP_RSP TINYINT, @NOIMPUTA TINYINT " & vbCrLf
        ' The company, user, cost center and first sale number are written into the batch as
        ' literals, while the rest of the values come from the tables. @CODCLIENTEMOSTRADOR is
        ' read once from VENTASCONFIG and is used for every sale whose client has no RUC.
        sql = sql & " SET @EMPRESA =  " & codEmpresa & " " & " SET @USUARIO = " & "  " & codUsuario & " " & " SET @CONTADOR = 0 "
        sql = sql & " SET @NUMVENTACON = " & " " & codLibVta & " " & " SET @CENTROCOSTO =    " & codCentroCosto & " " & " SET @CODCLIENTEMOSTRADOR = (SELECT CLIENTE FROM VENTASCONFIG WHERE CODEMPRESA = @EMPRESA) " & vbCrLf
        sql = sql & " SET @CANDECIMALESIMPORTE = " & " " & candecimalesimporte & " "
        sql = sql & " SET @CONLINEA = 0 " & vbCrLf
        ' STATIC makes the cursor read from a snapshot taken when it opens. The rows this loop
        ' inserts into CONVENTAS therefore do not change which sales it visits.
        sql = sql & " DECLARE CURSORVENTA CURSOR STATIC FOR " & vbCrLf
        sql = sql & " SELECT V.CODVENTA AS CODVENTA, "
        sql = sql & " V.NUMVENTA AS NUMCOMPROBANTE, " & vbCrLf
        sql = sql & " V.CODMONEDA AS CODMONEDA, " & vbCrLf
        ' A branch that has CODSUCURSALPERTENECE set is posted under that branch instead of the
        ' branch where the sale was made.
        sql = sql & " CASE WHEN S.CODSUCURSALPERTENECE IS NOT NULL THEN  S.CODSUCURSALPERTENECE " & vbCrLf
        sql = sql & " ELSE V.CODSUCURSAL END AS CODSUCURSAL, " & vbCrLf
        sql = sql & " V.CODUSUARIO AS CODUSUARIO,  V.CODCLIENTE AS CODCLIENTE, " & vbCrLf
        sql = sql & " RTRIM(CL.APELLIDO)+ ' ' + RTRIM(CL.NOMBRE) AS CLIENTE, " & vbCrLf
        sql = sql & " V.CODCOMPROBANTE AS CODCOMPROBANTE, V.FECHAVENTA AS FECCOMPROBANTE, " & vbCrLf
        sql = sql & " CL.CODPLANCUENTA AS CUENTADEBECREDITO, T.CODPLANCUENTA AS CUENTADEBECONTADO, " & vbCrLf
        ' ANULADO becomes 1 only when ESTADO is 1, and 0 for every other state that passes the
        ' filters below.
        sql = sql & " CASE WHEN V.ESTADO <> 1 THEN 0 ELSE 1 END AS ANULADO, " & vbCrLf
        sql = sql & " V.COTIZACION1 AS COTIZACION1, V.COTIZACION2 AS COTIZACION2, " & vbCrLf
        sql = sql & " ISNULL(V.TIPOVENTA, 0) AS TIPOIVA, " & vbCrLf
        sql = sql & " V.MODALIDADPAGO AS MODALIDADPAGO, ISNULL(RTRIM(CL.RUC),'') AS RUC, ISNULL(V.IMPUTAIVA,0) AS IMPUTAIVA, ISNULL(V.IMPUTAIRE,0) AS IMPUTAIRE, ISNULL(V.IMPUTAIRP_RSP,0) AS IMPUTAIRP_RSP, ISNULL(V.NOIMPUTA,0) AS NOIMPUTA " & vbCrLf
        sql = sql & " FROM VENTAS V " & vbCrLf
        sql = sql & " INNER JOIN SUCURSAL S ON V.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf
        sql = sql & " INNER JOIN CLIENTES CL ON  V.CODCLIENTE = CL.CODCLIENTE " & vbCrLf
        sql = sql & " INNER JOIN TIPOCOMPROBANTE T ON V.CODCOMPROBANTE = T.CODCOMPROBANTE " & vbCrLf
        sql = sql & " WHERE V.CODEMPRESA = @EMPRESA " & vbCrLf
        ' Besides skipping ESTADO 5, a sale is taken only if its client and its voucher type both
        ' have a ledger account and every product on its lines has CUENTAVENTA. It must also have
        ' no CONVENTAS row yet, so running this again does not integrate the same sale twice.
        sql = sql & " AND V.ESTADO <> 5 " & vbCrLf
        sql = sql & " AND CL.CODPLANCUENTA IS NOT NULL " & vbCrLf
        sql = sql & " AND T.CODPLANCUENTA IS NOT NULL " & vbCrLf
        sql = sql & " AND (SELECT COUNT(VD.CODPRODUCTO) FROM VENTASDETALLE VD INNER JOIN PRODUCTOS P ON " & vbCrLf
        sql = sql & " VD.CODPRODUCTO = P.CODPRODUCTO WHERE P.CUENTAVENTA IS NULL AND VD.CODVENTA = V.CODVENTA) = 0 " & vbCrLf
        sql = sql & " AND (SELECT COUNT(CV.CODVENTA) FROM CONVENTAS CV WHERE CV.CODVENTA = V.CODVENTA ) = 0 " & vbCrLf
        sql = sql & " " & CondicionesVentas & " "
        sql = sql & " ORDER BY FECCOMPROBANTE, NUMCOMPROBANTE " & vbCrLf
        ' The CONVENTAS key is computed once as MAX+1, or 1 when the table is empty, and is then
        ' incremented per sale inside the loop, not re-read.
        sql = sql & " SET @CODCONVENTA = (SELECT ISNULL(MAX(CODCONVENTAS),0) + 1 FROM CONVENTAS) " & vbCrLf
        sql = sql & " OPEN CURSORVENTA " & vbCrLf
        sql = sql & " FETCH NEXT FROM CURSORVENTA INTO @CODVENTA, @NUMVENTA, @CODMONEDA, @CODSUCURSAL, " & vbCrLf
        sql = sql & " @CODUSUARIO, @CODCLIENTE, @CLIENTE, @CODCOMPROBANTE, @FECHACOMPROBANTE, " & vbCrLf
        sql = sql & " @CUENTADEBECREDITO, @CUENTADEBECONTADO, @ANULADO, @COTIZACION1,@COTIZACION2, " & vbCrLf
        sql = sql & " @TIPOIVA,@MODALIDADPAGO, @RUCCLIENTE, @IMPUTAIVA, @IMPUTAIRE, @IMPUTAIRP_RSP, @NOIMPUTA " & vbCrLf
        sql = sql & " WHILE @@FETCH_STATUS = 0 " & vbCrLf
        sql = sql & " BEGIN " & vbCrLf
        ' The debit and credit comments are the same text cut to 80 characters. If the client
        ' surname or name is NULL, the concatenation yields NULL under the default
        ' CONCAT_NULL_YIELDS_NULL setting.
        sql = sql & " SET @COMENTARIOD = SUBSTRING(('FAC.Nº: ' + RTRIM(@NUMVENTA) + ' - ' + @CLIENTE),1,80) " & vbCrLf
        sql = sql & " SET @COMENTARIOH = SUBSTRING(('FAC.Nº: ' + RTRIM(@NUMVENTA) + ' - ' + @CLIENTE),1,80) " & vbCrLf
        sql = sql & " SET @CONTADOR = @CONTADOR + 1 " & vbCrLf
        ' When no MONEDA row matches, the SELECT assignment leaves @DECIMALES unchanged. It then
        ' keeps the previous sale's value, or NULL on the first sale, and NULL falls to the ELSE
        ' branch.
        sql = sql & " SELECT @DECIMALES = DECIMALES FROM MONEDA WHERE  CODMONEDA = @CODMONEDA AND CODEMPRESA = @EMPRESA " & vbCrLf
        ' A currency with zero decimals rounds every amount to whole units. Any other currency
        ' uses the caller's candecimalesimporte.
        sql = sql & " IF @DECIMALES = 0 " & vbCrLf
        sql = sql & " BEGIN " & vbCrLf
        sql = sql & " SET @CANDECIMALES = 0 " & vbCrLf
        sql = sql & " END " & vbCrLf
        sql = sql & " ELSE " & vbCrLf
        sql = sql & " BEGIN " & vbCrLf
        sql = sql & " SET @CANDECIMALES = @CANDECIMALESIMPORTE " & vbCrLf
        sql = sql & " END " & vbCrLf
        sql = sql & " /* Modalidad de Pago */" & vbCrLf
        ' Payment mode 0 is stored as 10 and any other value as 20. The same test later picks the
        ' cash or credit debit account.
        sql = sql & " IF @MODALIDADPAGO = 0 " & vbCrLf
        sql = sql & " BEGIN " & vbCrLf
        sql = sql & " SET @MODALIDADPAGOVENTA = 10 " & vbCrLf
        sql = sql & " END " & vbCrLf
        sql = sql & " ELSE " & vbCrLf
        sql = sql & " BEGIN " & vbCrLf
        sql = sql & " SET @MODALIDADPAGOVENTA = 20 " & vbCrLf
        sql = sql & " END " & vbCrLf
        sql = sql & "/* Ruc - Cliente Mostrador */" & vbCrLf
        ' RUC was wrapped in ISNULL(...,'') in the cursor query, so this branch covers both a
        ' missing and an empty RUC and then posts the sale to the counter client.
        sql = sql & " IF @RUCCLIENTE = '' " & vbCrLf
        sql = sql & " BEGIN " & vbCrLf
        sql = sql & " SET @CODCLIENTE = @CODCLIENTEMOSTRADOR " & vbCrLf
        sql = sql & " END " & vbCrLf
        sql = sql & " /*ConVentas*/ " & vbCrLf
        ' The header is inserted with zero amounts and NULL accounts. The UPDATE after the detail
        ' loops fills in the totals, because they are only known once both inner cursors have run.
        sql = sql & " INSERT INTO CONVENTAS(CODCONVENTAS, CODVENTA, NUMVENTA, CODUSUARIO, CODEMPRESA, " & vbCrLf
        sql = sql & " CODCOMPROBANTE, CODSUCURSAL, CODMONEDA, CODCLIENTE, CUENTAH, CUENTAD, COMENTARIOD, COMENTARIOH, " & vbCrLf
        sql = sql & " NUMCOMPROBANTE, FECCOMPROBANTE, TIPOIVA, IMPORTEEXENTA, IMPORTERETENCION, " & vbCrLf
        sql = sql & " IMPORTEGRABADA, IMPORTEIVA, COTIZACION1, COTIZACION2, FECGRA, IMPORTEBASEIMPO, " & vbCrLf
        sql = sql & " CODCENTRO, DESDETICKET, HASTATICKET, ANULADO, ACCION, MODALIDADPAGO, TIPODOCUMENTO, TIPOTRANSACCION, IMPUTAIVA, IMPUTAIRE, IMPUTAIRP_RSP, NOIMPUTA) " & vbCrLf
        sql = sql & " VALUES(@CODCONVENTA, @CODVENTA, @NUMVENTACON, @USUARIO, @EMPRESA, @CODCOMPROBANTE, @CODSUCURSAL, " & vbCrLf
        sql = sql & " @CODMONEDA, @CODCLIENTE, NULL, NULL, @COMENTARIOD, @COMENTARIOH, @NUMVENTA, @FECHACOMPROBANTE, " & vbCrLf
        sql = sql & " @TIPOIVA, 0, 0, 0, 0, @COTIZACION1, @COTIZACION2, GETDATE(), 0, @CENTROCOSTO, 0, 0, @ANULADO, 0, @MODALIDADPAGOVENTA, 1, 1, @IMPUTAIVA, @IMPUTAIRE, @IMPUTAIRP_RSP, @NOIMPUTA) " & vbCrLf
        ' The totals are reset for each sale. Without this reset, amounts would carry over from
        ' one sale's header and debit line to the next sale's.
        sql = sql & " SET @TOTALEXE = 0 " & vbCrLf
        sql = sql & " SET @TOTALGRA = 0 " & vbCrLf
        sql = sql & " SET @TOTALIVA = 0 " & vbCrLf
        sql = sql & " SET @IMPORTEBASEIMPONIBLE = 0 " & vbCrLf
        sql = sql & " /*Magic Iva*/ " & vbCrLf
        ' This produces one row per VAT rate of the sale. IMPORTE is the post-discount amount of
        ' the lines at that rate, and IMPUESTO is that amount divided by the rate's COHEFICIENTE,
        ' times the rate, over 100. A line with CANTIDADMINIMA 0 is valued as price×CANTIDADVENTA,
        ' and any other line as price×CANTIDADMINIMA×CANTIDADENVASE. Example: price 100, quantity
        ' 2 and discount 10 give 200-20=180. With COHEFICIENTE 1.1 at rate 10 this gives
        ' 180/1.1×10/100=16.3636, stored as 16.36 with 2 decimals.
        sql = sql & " DECLARE CURSORIVA CURSOR STATIC FOR " & vbCrLf
        ' Lines are grouped by percentage, so MAX picks a single CODIVA when several IVA rows of
        ' the company share that percentage.
        sql = sql & " SELECT MAX(I.CODIVA) AS CODIVA, " & vbCrLf
        sql = sql & " ISNULL((SELECT SUM((VED.PRECIOVENTABRUTO * VED.CANTIDADVENTA)-((VED.PRECIOVENTABRUTO * VED.CANTIDADVENTA * VED.[DESC] / 100))) " & vbCrLf
        sql = sql & " FROM VENTASDETALLE VED " & vbCrLf
        sql = sql & " WHERE VD.IVA <> 0 AND VED.CODVENTA = @CODVENTA " & vbCrLf
        sql = sql & " AND VED.IVA = VD.IVA AND VED.CANTIDADMINIMA = 0),0) " & vbCrLf
        sql = sql & " + ISNULL((SELECT SUM((VED.PRECIOVENTABRUTO * VED.CANTIDADMINIMA * VED.CANTIDADENVASE)-((VED.PRECIOVENTABRUTO * VED.CANTIDADMINIMA  * VED.CANTIDADENVASE * VED.[DESC] / 100))) " & vbCrLf
        sql = sql & " FROM VENTASDETALLE VED " & vbCrLf
        sql = sql & " WHERE VD.IVA <> 0 AND VED.CODVENTA = @CODVENTA " & vbCrLf
        sql = sql & " AND VED.IVA = VD.IVA AND VED.CANTIDADMINIMA > 0),0) AS IMPORTE, " & vbCrLf
        sql = sql & " ISNULL((SELECT SUM(((((VED.PRECIOVENTABRUTO * VED.CANTIDADVENTA)-(VED.PRECIOVENTABRUTO * VED.CANTIDADVENTA * VED.[DESC] / 100)) / II.COHEFICIENTE) * VED.IVA / 100)) " & vbCrLf
        sql = sql & " FROM VENTASDETALLE VED " & vbCrLf
        sql = sql & " INNER JOIN IVA II ON VED.IVA = II.PORCENTAJEIVA AND II.CODEMPRESA = @EMPRESA " & vbCrLf
        sql = sql & " WHERE VED.IVA <> 0 AND VED.CODVENTA = @CODVENTA AND VED.IVA = VD.IVA AND VED.CANTIDADMINIMA = 0),0) " & vbCrLf
        sql = sql & " + ISNULL((SELECT SUM(((((VED.PRECIOVENTABRUTO * VED.CANTIDADMINIMA * VED.CANTIDADENVASE)-(VED.PRECIOVENTABRUTO * VED.CANTIDADMINIMA * VED.CANTIDADENVASE * VED.[DESC] / 100)) / II.COHEFICIENTE) * VED.IVA / 100)) " & vbCrLf
        sql = sql & " FROM VENTASDETALLE VED " & vbCrLf
        sql = sql & " INNER JOIN IVA II ON VED.IVA = II.PORCENTAJEIVA AND II.CODEMPRESA = @EMPRESA " & vbCrLf
        sql = sql & " WHERE VED.IVA <> 0 AND VED.CODVENTA = @CODVENTA AND VED.IVA = VD.IVA AND VED.CANTIDADMINIMA > 0),0) " & vbCrLf
        sql = sql & " AS IMPUESTO " & vbCrLf
        sql = sql & " FROM VENTASDETALLE VD " & vbCrLf
        sql = sql & " INNER JOIN IVA I ON  VD.IVA = I.PORCENTAJEIVA AND I.CODEMPRESA = @EMPRESA " & vbCrLf
        sql = sql & " WHERE VD.IVA <> 0 AND VD.CODVENTA = @CODVENTA " & vbCrLf
        sql = sql & " GROUP BY VD.IVA " & vbCrLf
        sql = sql & " OPEN CURSORIVA " & vbCrLf
        sql = sql & " FETCH NEXT FROM CURSORIVA INTO @CODIVA,@IMPORTESIVA,@IMPUESTO " & vbCrLf
        sql = sql & " WHILE @@FETCH_STATUS = 0 " & vbCrLf
        sql = sql & " BEGIN " & vbCrLf
        sql = sql & " INSERT INTO MAGICIVA(CODIVA, IMPORTE, CODCONVENTAS, IMPUESTO) " & vbCrLf
        sql = sql & " VALUES(@CODIVA,ROUND(@IMPORTESIVA, @CANDECIMALES),@CODCONVENTA,ROUND(@IMPUESTO, @CANDECIMALES)) " & vbCrLf
        ' The rounded tax goes into @TOTALGRA as well as @TOTALIVA. After the detail loop,
        ' @TOTALGRA therefore holds the taxed net plus the tax, while @IMPORTEBASEIMPONIBLE holds
        ' only the net.
        sql = sql & " SET  @TOTALGRA =  @TOTALGRA + ROUND(@IMPUESTO, @CANDECIMALES) " & vbCrLf
        sql = sql & " SET  @TOTALIVA =  @TOTALIVA + ROUND(@IMPUESTO, @CANDECIMALES) " & vbCrLf
        sql = sql & " FETCH NEXT FROM CURSORIVA INTO @CODIVA,@IMPORTESIVA,@IMPUESTO " & vbCrLf
        sql = sql & " END " & vbCrLf
        sql = sql & " CLOSE CURSORIVA " & vbCrLf
        sql = sql & " DEALLOCATE CURSORIVA " & vbCrLf
        ' Line numbers restart for every sale, so each sale's credit lines are numbered from 1.
        sql = sql & " SET @CONLINEA = 0 " & vbCrLf
        sql = sql & " /*Haber*/ " & vbCrLf
        ' This produces one credit row per product sales account. IMPORTEEXENTA sums the
        ' post-discount amounts of the zero-rate lines, and IMPORTEGRAVADA sums the post-discount
        ' amounts of the taxed lines divided by their rate's COHEFICIENTE. Both use the same
        ' CANTIDADMINIMA split as the VAT cursor. In the example above, the taxed line contributes
        ' 180/1.1=163.64.
        sql = sql & " DECLARE CURSORDETALLE CURSOR STATIC FOR " & vbCrLf
        sql = sql & " SELECT MAX(P.CUENTAVENTA) AS CUENTAVENTA, " & vbCrLf
        sql = sql & " ISNULL((SELECT SUM(((VED.PRECIOVENTABRUTO * VED.CANTIDADVENTA)-(VED.PRECIOVENTABRUTO * VED.CANTIDADVENTA * VED.[DESC] / 100))) " & vbCrLf
        sql = sql & " FROM VENTASDETALLE VED " & vbCrLf
        sql = sql & " INNER JOIN PRODUCTOS PR ON VED.CODPRODUCTO = PR.CODPRODUCTO " & vbCrLf
        sql = sql & " WHERE PR.CUENTAVENTA = MAX(P.CUENTAVENTA) AND VED.CODVENTA =  @CODVENTA " & vbCrLf
        sql = sql & " AND VED.IVA = 0 AND VED.CANTIDADMINIMA = 0), 0) " & vbCrLf
        sql = sql & " + " & vbCrLf
        sql = sql & " ISNULL((SELECT SUM(((VED.PRECIOVENTABRUTO * VED.CANTIDADMINIMA * VED.CANTIDADENVASE)-(VED.PRECIOVENTABRUTO * VED.CANTIDADMINIMA * VED.CANTIDADENVASE * VED.[DESC] / 100))) " & vbCrLf
        sql = sql & " FROM VENTASDETALLE VED " & vbCrLf
        sql = sql & " INNER JOIN PRODUCTOS PR ON VED.CODPRODUCTO = PR.CODPRODUCTO " & vbCrLf
        sql = sql & " WHERE PR.CUENTAVENTA = MAX(P.CUENTAVENTA) AND VED.CODVENTA =  @CODVENTA " & vbCrLf
        sql = sql & " AND VED.IVA = 0 AND VED.CANTIDADMINIMA > 0), 0) " & vbCrLf
        sql = sql & " AS IMPORTEEXENTA, " & vbCrLf
        sql = sql & " ISNULL((SELECT SUM((((VED.PRECIOVENTABRUTO * VED.CANTIDADVENTA)-(VED.PRECIOVENTABRUTO * VED.CANTIDADVENTA * VED.[DESC] / 100))  / I.COHEFICIENTE)) " & vbCrLf
        sql = sql & " FROM VENTASDETALLE VED " & vbCrLf
        sql = sql & " INNER JOIN PRODUCTOS PR ON VED.CODPRODUCTO = PR.CODPRODUCTO " & vbCrLf
        sql = sql & " INNER JOIN IVA I ON VED.IVA = I.PORCENTAJEIVA AND I.CODEMPRESA = @EMPRESA " & vbCrLf
        sql = sql & " WHERE PR.CUENTAVENTA = MAX(P.CUENTAVENTA) " & vbCrLf
        sql = sql & " AND VED.CODVENTA =  @CODVENTA  AND VED.IVA <> 0 AND VED.CANTIDADMINIMA = 0), 0) " & vbCrLf
        sql = sql & " + " & vbCrLf
        sql = sql & " ISNULL((SELECT SUM((((VED.PRECIOVENTABRUTO * VED.CANTIDADMINIMA * VED.CANTIDADENVASE )-(VED.PRECIOVENTABRUTO * VED.CANTIDADMINIMA * VED.CANTIDADENVASE * VED.[DESC] / 100))  / I.COHEFICIENTE)) " & vbCrLf
        sql = sql & " FROM VENTASDETALLE VED " & vbCrLf
        sql = sql & " INNER JOIN PRODUCTOS PR ON VED.CODPRODUCTO = PR.CODPRODUCTO " & vbCrLf
        sql = sql & " INNER JOIN IVA I ON VED.IVA = I.PORCENTAJEIVA AND I.CODEMPRESA = @EMPRESA " & vbCrLf
        sql = sql & " WHERE PR.CUENTAVENTA = MAX(P.CUENTAVENTA) " & vbCrLf
        sql = sql & " AND VED.CODVENTA =  @CODVENTA  AND VED.IVA <> 0 AND VED.CANTIDADMINIMA > 0 ), 0) " & vbCrLf
        sql = sql & " AS IMPORTEGRAVADA " & vbCrLf
        sql = sql & " FROM VENTASDETALLE VD " & vbCrLf
        sql = sql & " INNER JOIN PRODUCTOS P ON VD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf
        sql = sql & " WHERE VD.CODVENTA =  @CODVENTA " & vbCrLf
        sql = sql & " GROUP BY VD.CODVENTA, P.CUENTAVENTA " & vbCrLf
        sql = sql & " OPEN CURSORDETALLE " & vbCrLf
        sql = sql & " FETCH NEXT FROM CURSORDETALLE INTO @CUENTAVENTADETALLE, @IMPORTEEXENTADETALLE, @IMPORTEGRAVADADETALLE " & vbCrLf
        sql = sql & " WHILE @@FETCH_STATUS = 0 " & vbCrLf
        sql = sql & " BEGIN " & vbCrLf
        ' CONLINEA is incremented before the insert, so the first credit line of each sale is 1.
        sql = sql & " SET @CONLINEA = @CONLINEA + 1 " & vbCrLf
        sql = sql & " /*ConVentasDetalle*/ " & vbCrLf
        sql = sql & " INSERT INTO CONVENTASDETALLE(CODCONVENTAS, CONLINEA, CODPLANCUENTA,IMPORTEEXENTO, " & vbCrLf
        sql = sql & " IMPORTENETOGRAVADO, TIPOMOVIMIENTO, COMENTARIO) " & vbCrLf
        ' Credit lines are stored with TIPOMOVIMIENTO 1 and the debit line with 0. Each amount is
        ' rounded before it is both stored and added to the totals, so the totals equal the sum of
        ' the stored lines.
        sql = sql & " VALUES (@CODCONVENTA, @CONLINEA, @CUENTAVENTADETALLE, ROUND(@IMPORTEEXENTADETALLE, @CANDECIMALES), " & vbCrLf
        sql = sql & " ROUND(@IMPORTEGRAVADADETALLE, @CANDECIMALES), 1 ,@COMENTARIOH ) " & vbCrLf
        sql = sql & " SET  @TOTALEXE =  @TOTALEXE +  ROUND(@IMPORTEEXENTADETALLE, @CANDECIMALES) " & vbCrLf
        sql = sql & " SET  @TOTALGRA =  @TOTALGRA +  ROUND(@IMPORTEGRAVADADETALLE, @CANDECIMALES) " & vbCrLf
        ' Only taxed nets build the tax base. In the example the base becomes 163.64, while
        ' @TOTALGRA becomes 16.36+163.64=180.00.
        sql = sql & " SET  @IMPORTEBASEIMPONIBLE = @IMPORTEBASEIMPONIBLE + ROUND(@IMPORTEGRAVADADETALLE, @CANDECIMALES) " & vbCrLf
        sql = sql & " FETCH NEXT FROM CURSORDETALLE INTO @CUENTAVENTADETALLE,@IMPORTEEXENTADETALLE,@IMPORTEGRAVADADETALLE " & vbCrLf
        sql = sql & " END " & vbCrLf
        sql = sql & " CLOSE CURSORDETALLE " & vbCrLf
        sql = sql & " DEALLOCATE CURSORDETALLE " & vbCrLf
        sql = sql & " SET @CONLINEA = @CONLINEA + 1 " & vbCrLf
        sql = sql & " IF @MODALIDADPAGO = 0 " & vbCrLf
        sql = sql & " BEGIN " & vbCrLf
        ' Payment mode 0 debits the voucher type's account. Any other mode debits the client's
        ' account.
        sql = sql & " SET @CUENTADEBE = @CUENTADEBECONTADO " & vbCrLf
        sql = sql & " END " & vbCrLf
        sql = sql & " ELSE " & vbCrLf
        sql = sql & " BEGIN " & vbCrLf
        sql = sql & " SET @CUENTADEBE = @CUENTADEBECREDITO " & vbCrLf
        sql = sql & " END " & vbCrLf
        sql = sql & " /*Debe*/ " & vbCrLf
        sql = sql & " INSERT INTO CONVENTASDETALLE(CODCONVENTAS, CONLINEA, CODPLANCUENTA,IMPORTEEXENTO, " & vbCrLf
        sql = sql & " IMPORTENETOGRAVADO, TIPOMOVIMIENTO, COMENTARIO) " & vbCrLf
        ' The single debit line carries the sale's whole exempt total and the taxed total
        ' including VAT. These are the sums of the already rounded amounts.
        sql = sql & " VALUES (@CODCONVENTA,@CONLINEA, @CUENTADEBE, @TOTALEXE,@TOTALGRA , 0 ,@COMENTARIOD) " & vbCrLf
        sql = sql & " /*Update de Conventas*/ " & vbCrLf
        ' This fills the header inserted at the start of the iteration with the final totals,
        ' found through the key that has not been incremented yet.
        sql = sql & " UPDATE CONVENTAS SET IMPORTEEXENTA = @TOTALEXE, IMPORTEGRABADA = @TOTALGRA, " & vbCrLf
        sql = sql & " IMPORTEIVA = @TOTALIVA, IMPORTEBASEIMPO = @IMPORTEBASEIMPONIBLE " & vbCrLf
        sql = sql & " WHERE CODCONVENTAS = @CODCONVENTA " & vbCrLf
        ' The next sale is fetched before the key and sale number are advanced. When the fetch
        ' fails, the increments still run but the loop ends, so nothing uses them.
        sql = sql & " FETCH NEXT FROM CURSORVENTA INTO @CODVENTA, @NUMVENTA, @CODMONEDA, @CODSUCURSAL, " & vbCrLf
        sql = sql & " @CODUSUARIO, @CODCLIENTE, @CLIENTE, @CODCOMPROBANTE, @FECHACOMPROBANTE, " & vbCrLf
        sql = sql & " @CUENTADEBECREDITO, @CUENTADEBECONTADO, @ANULADO, @COTIZACION1,@COTIZACION2, " & vbCrLf
        sql = sql & " @TIPOIVA,@MODALIDADPAGO, @RUCCLIENTE, @IMPUTAIVA, @IMPUTAIRE, @IMPUTAIRP_RSP, @noimputa " & vbCrLf
        sql = sql & " SET @CODCONVENTA = @CODCONVENTA + 1 " & vbCrLf
        sql = sql & " SET @NUMVENTACON = @NUMVENTACON + 1 " & vbCrLf
        sql = sql & " END " & vbCrLf
        sql = sql & " CLOSE CURSORVENTA " & vbCrLf
        sql = sql & " DEALLOCATE CURSORVENTA " & vbCrLf
        ' @CONTADOR counts every sale processed, including annulled ones. This final SELECT is the
        ' only result set the batch returns.
        sql = sql & " SELECT @CONTADOR AS CONTADOR "
        Try
            ser = New BD.ABD
            cnn = New SqlConnection
            cnn = ser.Abrir()
            ' The whole batch and the audit insert share one named transaction. A failure anywhere
            ' rolls back every CONVENTAS, MAGICIVA and CONVENTASDETALLE row written by this call.
            myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "IntegracionContableVentas")
            cmd.Connection = cnn
            cmd.Transaction = myTrans
            cmd.CommandText = sql
            ' CommandTimeout is in seconds, so this lets the batch run for 300000 seconds before
            ' the client gives up.
            cmd.CommandTimeout = 300000
            dr = cmd.ExecuteReader
            Dim mensaje As String = ""
            Try
                ' The batch returns only the CONTADOR row, so one Read is enough.
                dr.Read()
                contador = dr("CONTADOR")
            Catch ex As Exception
                Throw

            Finally
                ' The reader must be closed before cmd is reused for the audit insert, because the
                ' connection cannot run another command while a reader is open on it unless MARS
                ' is enabled.
                dr.Close()
            End Try
            ' A count of 0 is still a success: the transaction is committed and only the message
            ' differs.
            If contador = 0 Then
                mensaje = "No existen comprobantes para la integración!"
            ElseIf contador = 1 Then
                mensaje = "Se ha Integrado 1 Comprobante ..."
            Else
                mensaje = "Se han Integrado " & contador & " Comprobantes..."
            End If
            ' The audit row is written only when at least one sale was integrated. It receives
            ' cmd, so it runs on the same connection and transaction as the postings. Its
            ' description is the DESSUCURSAL looked up for CodSucursal, and its period text is
            ' fechaDesde and fechaHasta joined with " - ".
            If (contador > 0) Then
                auditoria.InsertarMovimiento("INTEGRACION", sentFuncion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", CodSucursal, codEmpresa), "INTEGRACION VENTAS-STOCK", "", "", cotizacion1, cotizacion2, fechaasiento, Date.Now, fechaDesde & " - " & fechaHasta, "", contador, 1, 0, 0, codUsuario, codEmpresa, cmd)
            End If
            ' Commit runs after the audit insert, so the postings and their audit record are saved
            ' together or not at all.
            myTrans.Commit()
            Return mensaje
        Catch ex As System.Exception
            ' The full exception is shown to the user before the rollback is attempted.
            MsgBox(ex.ToString)
            Try
                ' The rollback uses the same name given to BeginTransaction. A failure of the
                ' rollback itself is caught below.
                If myTrans IsNot Nothing Then myTrans.Rollback("IntegracionContableVentas")
            Catch exRoll As Exception
                ' Whether or not the rollback succeeds, the caller receives the same generic error
                ' message.
                If Not myTrans.Connection Is Nothing Then
                    Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                End If
            Finally
            End Try
            Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
        Finally
            ' The Finally also runs on the success path after Return, so the connection opened by
            ' ser.Abrir is closed in every case.
            ser.Cerrar(cnn)
        End Try
    End Function
End Class
End Namespace
