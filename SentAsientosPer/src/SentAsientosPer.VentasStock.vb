Partial Public Class SentAsientosPer

    ''' <summary>
    ''' Posts accounting entries for every pending sale of the company in one server-side T-SQL
    ''' batch inside one transaction, and returns a status text: either the number of integrated
    ''' documents or an error text. candecimalesimporte is the rounding precision for currencies
    ''' whose DECIMALES is not zero. codCentroCosto is written on each generated header.
    ''' CondicionesVentas is extra WHERE text spliced into the sale selection. Failures are shown in
    ''' a message box and turned into the returned text instead of being rethrown, so callers must
    ''' inspect the string to tell success from failure.
    ''' </summary>
    Public Function VentasStock(ByVal codEmpresa As Long, ByVal codUsuario As Long, _
    ByVal candecimalesimporte As Integer, ByVal codCentroCosto As Long, ByVal CondicionesVentas As String) As String
        '''''''''''''''''''''' NUMERO DE VENTA CONTABLE '''''''''''''''''''''''''
        Dim obVentas As New GarnoVio.LibroVenta
        ' Used only to obtain the starting accounting sale number below.
        Dim numVenta As Long
        ' numVenta becomes NUMVENTA of the first CONVENTAS header written, and the batch adds 1
        ' after each sale: with 500 and three sales the headers get 500, 501 and 502. The call
        ' runs before the transaction below is begun.
        numVenta = obVentas.NuevaVenta(codEmpresa)
        '''''''''''''''''''''' FIN '''''''''''''''''''''''''
        Dim contador As Long
        ' Set only on the success path; the error paths return their own literal text.
        Dim mensaje As String
        ' sql is a field declared outside this method. The whole batch text is built before any
        ' connection is opened, and the runtime values are embedded in it as literals rather than
        ' passed as parameters.
        sql = ""
        ' The batch selects sales of @EMPRESA, oldest date first and then by number. A sale
        ' qualifies if its ESTADO is not 5, its client and document type both have an account,
        ' every detail concept has an account, it has no CONVENTAS row yet, and gravada plus IVA
        ' plus exenta minus discount is above zero. CondicionesVentas sits verbatim between two
        ' AND conditions, so it must be empty or start with AND/OR, and it may use the aliases V,
        ' S, CL and T. The branch is S.CODSUCURSALPERTENECE when set, else the sale's own. ANULADO
        ' is 1 only when ESTADO is 1.
        sql = " DECLARE @CODVENTA NUMERIC(18),@NUMVENTA CHAR(20),@CODMONEDA NUMERIC(18) " + vbCrLf + _
        " DECLARE @CODSUCURSAL NUMERIC(5),@CODUSUARIO NUMERIC(5),@CODEMPRESA NUMERIC(5) " + vbCrLf + _
        " DECLARE @CODCLIENTE NUMERIC(18),@CODCOMPROBANTE NUMERIC(18),@FECHACOMPROBANTE DATETIME " + vbCrLf + _
        " DECLARE @CUENTADEBECREDITO NUMERIC(18), @CUENTADEBECONTADO NUMERIC(18) " + vbCrLf + _
        " DECLARE @CUENTAVENTA NUMERIC(18),@IMPORTEEXENTA NUMERIC(18,5) " + vbCrLf + _
        " DECLARE @IMPORTEGRAVADA NUMERIC(18,5),@IMPORTEIVA NUMERIC(18,5) " + vbCrLf + _
        " DECLARE @IMPORTEBASEIMPONIBLE NUMERIC(18,5), @IMPORTERETENCION  NUMERIC(18,5) " + vbCrLf + _
        " DECLARE @ANULADO INTEGER, @COTIZACION1 NUMERIC(18,5), @COTIZACION2 NUMERIC(18,5) " + vbCrLf + _
        " DECLARE @TIPOIVA INTEGER, @MODALIDADPAGO INTEGER, @PORCENTAJEIVA NUMERIC(18,5) " + vbCrLf + _
        " DECLARE @CUENTAIVA NUMERIC(18), @CENTROCOSTO NUMERIC(18) " + vbCrLf + _
        " DECLARE @EMPRESA NUMERIC(18), @USUARIO NUMERIC(18) " + vbCrLf + _
        " DECLARE @CONTADOR NUMERIC(18), @CANDECIMALES INTEGER, @CANDECIMALESIMPORTE INTEGER, @DECIMALES INTEGER " + vbCrLf + _
        " DECLARE @TOTALFACTURA NUMERIC(18,5), @CODCONVENTA NUMERIC(18), @NUMVENTACON NUMERIC(18) " + vbCrLf + _
        " DECLARE @COMENTARIOD VARCHAR(100),@COMENTARIOH VARCHAR(100) " + vbCrLf + _
        " DECLARE @IMPORTESIVA NUMERIC(18,5), @IMPUESTO NUMERIC(18,5), @CUENTADEBE NUMERIC(18) " + vbCrLf + _
        " DECLARE @CODIVA NUMERIC(18), @CONLINEA INTEGER " + vbCrLf + _
        " DECLARE @CUENTAVENTADETALLE NUMERIC(18),@IMPORTEEXENTADETALLE NUMERIC(18,5), @IMPORTEGRAVADADETALLE NUMERIC(18,5) " + vbCrLf + _
        " DECLARE @CLIENTE VARCHAR(80), @TOTALEXE NUMERIC(18,5), @TOTALGRA NUMERIC(18,5), @TOTALIVA NUMERIC(18,5), " + vbCrLf + _
        " @MODALIDADPAGOVENTA INT, @RUCCLIENTE VARCHAR(30), @CODCLIENTEMOSTRADOR NUMERIC(18) " + vbCrLf + _
        " SET @EMPRESA =  " & codEmpresa & " " + vbCrLf + _
        " SET @USUARIO =   " & codUsuario & " " + vbCrLf + _
        " SET @CONTADOR = 0 " + vbCrLf + _
        " SET @NUMVENTACON =  " & numVenta & " " + vbCrLf + _
        " SET @CENTROCOSTO =    " & codCentroCosto & " " + vbCrLf + _
        " SET @CODCLIENTEMOSTRADOR = (SELECT CODCLIENTE FROM CONFIGURACION WHERE CODEMPRESA = @EMPRESA) " + vbCrLf + _
        " SET @CANDECIMALESIMPORTE =  " & candecimalesimporte & " " + vbCrLf + _
        " SET @CONLINEA = 0 " + vbCrLf + _
        " DECLARE CURSORVENTA CURSOR STATIC FOR " + vbCrLf + _
        vbCrLf + _
        "  SELECT V.CODVENTA AS CODVENTA,  V.NUMVENTA AS NUMCOMPROBANTE,  V.CODMONEDA AS CODMONEDA,   " + vbCrLf + _
        " CASE WHEN S.CODSUCURSALPERTENECE IS NOT NULL THEN  S.CODSUCURSALPERTENECE  ELSE V.CODSUCURSAL END AS CODSUCURSAL, " + vbCrLf + _
        " V.CODUSUARIO AS CODUSUARIO, V.CODCLIENTE AS CODCLIENTE,  RTRIM(CL.APELLIDO)+ ' ' + RTRIM(CL.NOMBRE) AS CLIENTE,   " + vbCrLf + _
        " V.CODCOMPROBANTE AS CODCOMPROBANTE, V.FECHAVENTA AS FECCOMPROBANTE,  CL.CODPLANCUENTA AS CUENTADEBECREDITO,  " + vbCrLf + _
        " T.CODPLANCUENTA AS CUENTADEBECONTADO,  CASE WHEN V.ESTADO <> 1 THEN 0 ELSE 1 END AS ANULADO,   " + vbCrLf + _
        " V.COTIZACION1 AS COTIZACION1, V.COTIZACION2 AS COTIZACION2,  ISNULL(V.TIPOVENTA, 0) AS TIPOIVA,   " + vbCrLf + _
        " V.MODALIDADPAGO AS MODALIDADPAGO, ISNULL(RTRIM(CL.RUC),'') AS RUC   " + vbCrLf + _
        "  FROM PRESTAMOVENTAS V   " + vbCrLf + _
        " inner JOIN SUCURSAL S ON V.CODSUCURSAL = S.CODSUCURSAL   " + vbCrLf + _
        " inner JOIN PRESTAMOCLIENTE CL ON  V.CODCLIENTE = CL.CODCLIENTE   " + vbCrLf + _
        " inner JOIN TIPOCOMPROBANTE T ON V.CODCOMPROBANTE = T.CODCOMPROBANTE   " + vbCrLf + _
        "  WHERE(V.CODEMPRESA = @EMPRESA And V.ESTADO <> 5) " + vbCrLf + _
        "  AND CL.CODPLANCUENTA IS NOT NULL   " + vbCrLf + _
        "  AND T.CODPLANCUENTA IS NOT NULL   " + vbCrLf + _
        "  AND (SELECT COUNT(VD.CODCONCEPTO) FROM PRESTAMOVENTASDETALLE VD INNER JOIN PRESTAMOCAJACONCEPTO P  " + vbCrLf + _
        "      ON  VD.CODCONCEPTO = P.CODCONCEPTO WHERE P.CODPLANCUENTA IS NULL AND VD.CODVENTA = V.CODVENTA) = 0   " + vbCrLf + _
        "  AND (SELECT COUNT(CV.CODVENTA) FROM CONVENTAS CV WHERE CV.CODVENTA = V.CODVENTA ) = 0  " + vbCrLf + _
        " " & CondicionesVentas & " " + vbCrLf + _
        " AND V.TOTALGRAVADA+V.TOTALIVA+V.TOTALEXENTA-V.TOTALDESCUENTO>0 " + vbCrLf + _
        " ORDER BY FECCOMPROBANTE, NUMCOMPROBANTE " + vbCrLf + _
        vbCrLf + _
            " SET @CODCONVENTA = (SELECT ISNULL(MAX(CODCONVENTAS),0) + 1 FROM CONVENTAS) " + vbCrLf + _
            " OPEN CURSORVENTA " + vbCrLf + _
            " FETCH NEXT FROM CURSORVENTA INTO @CODVENTA, @NUMVENTA, @CODMONEDA, @CODSUCURSAL, " + vbCrLf + _
            " @CODUSUARIO, @CODCLIENTE, @CLIENTE, @CODCOMPROBANTE, @FECHACOMPROBANTE, " + vbCrLf + _
            " @CUENTADEBECREDITO, @CUENTADEBECONTADO, @ANULADO, @COTIZACION1,@COTIZACION2, " + vbCrLf + _
            " @TIPOIVA,@MODALIDADPAGO, @RUCCLIENTE " + vbCrLf + _
            " WHILE @@FETCH_STATUS = 0 " + vbCrLf + _
            " BEGIN " + vbCrLf + _
            " SET @COMENTARIOD = SUBSTRING(('FAC.Nº: ' + RTRIM(@NUMVENTA) + ' - ' + @CLIENTE),1,80) " + vbCrLf + _
            " SET @COMENTARIOH = SUBSTRING(('FAC.Nº: ' + RTRIM(@NUMVENTA) + ' - ' + @CLIENTE),1,80) " + vbCrLf + _
            " SET @CONTADOR = @CONTADOR + 1 " + vbCrLf + _
            " SELECT @DECIMALES = DECIMALES FROM MONEDA WHERE  CODMONEDA = @CODMONEDA AND CODEMPRESA = @EMPRESA " + vbCrLf + _
            " IF @DECIMALES = 0 " + vbCrLf + _
            " BEGIN " + vbCrLf + _
            " SET @CANDECIMALES = 0 " + vbCrLf + _
            " END " + vbCrLf + _
            " ELSE " + vbCrLf + _
            " BEGIN " + vbCrLf + _
            " SET @CANDECIMALES = @CANDECIMALESIMPORTE " + vbCrLf + _
            " END " + vbCrLf + _
            " /* Modalidad de Pago */" + vbCrLf + _
            " IF @MODALIDADPAGO = 0 " + vbCrLf + _
            " BEGIN " + vbCrLf + _
            " SET @MODALIDADPAGOVENTA = 10 " + vbCrLf + _
            " END " + vbCrLf + _
            " ELSE " + vbCrLf + _
            " BEGIN " + vbCrLf + _
            " SET @MODALIDADPAGOVENTA = 20 " + vbCrLf + _
            " END " + vbCrLf + _
            "/* Ruc - Cliente Mostrador */" + vbCrLf + _
            " IF @RUCCLIENTE = '' " + vbCrLf + _
            " BEGIN " + vbCrLf + _
            " SET @CODCLIENTE = @CODCLIENTEMOSTRADOR " + vbCrLf + _
            " END " + vbCrLf + _
            " /*ConVentas*/ " + vbCrLf + _
            " INSERT INTO CONVENTAS(CODCONVENTAS, CODVENTA, NUMVENTA, CODUSUARIO, CODEMPRESA, " + vbCrLf + _
            " CODCOMPROBANTE, CODSUCURSAL, CODMONEDA, CODCLIENTE, CUENTAH, CUENTAD, COMENTARIOD, COMENTARIOH, " + vbCrLf + _
            " NUMCOMPROBANTE, FECCOMPROBANTE, TIPOIVA, IMPORTEEXENTA, IMPORTERETENCION, " + vbCrLf + _
            " IMPORTEGRABADA, IMPORTEIVA, COTIZACION1, COTIZACION2, FECGRA, IMPORTEBASEIMPO, " + vbCrLf + _
            " CODCENTRO, DESDETICKET, HASTATICKET, ANULADO, ACCION, MODALIDADPAGO, TIPODOCUMENTO, TIPOTRANSACCION) " + vbCrLf + _
            " VALUES(@CODCONVENTA, @CODVENTA, @NUMVENTACON, @USUARIO, @EMPRESA, @CODCOMPROBANTE, @CODSUCURSAL, " + vbCrLf + _
            " @CODMONEDA, @CODCLIENTE, NULL, NULL, @COMENTARIOD, @COMENTARIOH, @NUMVENTA, @FECHACOMPROBANTE, " + vbCrLf + _
            " @TIPOIVA, 0, 0, 0, 0, @COTIZACION1, @COTIZACION2, GETDATE(), 0, @CENTROCOSTO, 0, 0, @ANULADO, 0, @MODALIDADPAGOVENTA, 1, 1) " + vbCrLf + _
            " SET @TOTALEXE = 0 " + vbCrLf + _
            " SET @TOTALGRA = 0 " + vbCrLf + _
            " SET @TOTALIVA = 0 " + vbCrLf + _
            " SET @IMPORTEBASEIMPONIBLE = 0 " + vbCrLf + _
            " /*Magic Iva*/ " + vbCrLf + _
            " DECLARE CURSORIVA CURSOR STATIC FOR " + vbCrLf + _
            vbCrLf + _
            " SELECT MAX(I.CODIVA) AS CODIVA, " + vbCrLf + _
            " ISNULL((SELECT SUM((VED.PRECIOVENTABRUTO * VED.CANTIDADVENTA)-((VED.PRECIOVENTABRUTO * VED.CANTIDADVENTA * VED.[DESC] / 100))) " + vbCrLf + _
            " FROM PRESTAMOVENTASDETALLE VED " + vbCrLf + _
            " WHERE VD.IVA <> 0 AND VED.CODVENTA = @CODVENTA " + vbCrLf + _
            " AND VED.IVA = VD.IVA /*AND ((SELECT COUNT(DISTINCT CODCONCEPTO) FROM PRESTAMOVENTASDETALLE WHERE CODVENTA = VED.CODVENTA) > 1 AND VED.CODCONCEPTO <> 93 OR " + _
            " (SELECT COUNT(DISTINCT CODCONCEPTO) FROM PRESTAMOVENTASDETALLE WHERE CODVENTA = VED.CODVENTA) = 1)*/),0) AS IMPORTE, " + vbCrLf + _
            " ISNULL((SELECT SUM(((((VED.PRECIOVENTABRUTO * VED.CANTIDADVENTA)-(VED.PRECIOVENTABRUTO * VED.CANTIDADVENTA * VED.[DESC] / 100)) / II.COHEFICIENTE) * VED.IVA / 100)) " + vbCrLf + _
            " FROM PRESTAMOVENTASDETALLE VED " + vbCrLf + _
            " INNER JOIN IVA II ON VED.IVA = II.PORCENTAJEIVA AND II.CODEMPRESA = @EMPRESA " + vbCrLf + _
            " WHERE VED.IVA <> 0 AND VED.CODVENTA = @CODVENTA AND VED.IVA = VD.IVA /*AND ((SELECT COUNT(DISTINCT CODCONCEPTO) FROM PRESTAMOVENTASDETALLE WHERE CODVENTA = VED.CODVENTA) > 1 AND VED.CODCONCEPTO <> 93 OR" + _
            " (SELECT COUNT(DISTINCT CODCONCEPTO) FROM PRESTAMOVENTASDETALLE WHERE CODVENTA = VED.CODVENTA) = 1)*/),0) AS IMPUESTO " + vbCrLf + _
            " FROM PRESTAMOVENTASDETALLE VD " + vbCrLf + _
            " INNER JOIN IVA I ON  VD.IVA = I.PORCENTAJEIVA AND I.CODEMPRESA = @EMPRESA " + vbCrLf + _
            " WHERE VD.IVA <> 0 AND VD.CODVENTA = @CODVENTA " + vbCrLf + _
            " GROUP BY VD.IVA " + vbCrLf + _
            " OPEN CURSORIVA " + vbCrLf + _
            " FETCH NEXT FROM CURSORIVA INTO @CODIVA,@IMPORTESIVA,@IMPUESTO " + vbCrLf + _
            " WHILE @@FETCH_STATUS = 0 " + vbCrLf + _
            " BEGIN " + vbCrLf + _
            " INSERT INTO MAGICIVA(CODIVA, IMPORTE, CODCONVENTAS, IMPUESTO) " + vbCrLf + _
            " VALUES(@CODIVA,ROUND(@IMPORTESIVA, @CANDECIMALES),@CODCONVENTA,ROUND(@IMPUESTO, @CANDECIMALES)) " + vbCrLf + _
            " SET  @TOTALGRA =  @TOTALGRA + ROUND(@IMPUESTO, @CANDECIMALES) " + vbCrLf + _
            " SET  @TOTALIVA =  @TOTALIVA + ROUND(@IMPUESTO, @CANDECIMALES) " + vbCrLf + _
            " FETCH NEXT FROM CURSORIVA INTO @CODIVA,@IMPORTESIVA,@IMPUESTO " + vbCrLf + _
            " END " + vbCrLf + _
            " CLOSE CURSORIVA " + vbCrLf + _
            " DEALLOCATE CURSORIVA " + vbCrLf + _
            " SET @CONLINEA = 0 " + vbCrLf + _
            " /*Haber*/ " + vbCrLf + _
            " DECLARE CURSORDETALLE CURSOR STATIC FOR " + vbCrLf + _
            " SELECT MAX(P.CODPLANCUENTA) AS CUENTAVENTA, " + vbCrLf + _
            " ISNULL((SELECT SUM(((VED.PRECIOVENTABRUTO * VED.CANTIDADVENTA)-(VED.PRECIOVENTABRUTO * VED.CANTIDADVENTA * VED.[DESC] / 100))) " + vbCrLf + _
            " FROM PRESTAMOVENTASDETALLE VED " + vbCrLf + _
            " INNER JOIN PRESTAMOCAJACONCEPTO PR ON VED.CODCONCEPTO = PR.CODCONCEPTO " + vbCrLf + _
            " WHERE PR.CODPLANCUENTA = MAX(P.CODPLANCUENTA) AND VED.CODVENTA =  @CODVENTA " + vbCrLf + _
            " AND VED.IVA = 0 ), 0)  AS IMPORTEEXENTA, " + vbCrLf + _
            " ISNULL((SELECT SUM((((VED.PRECIOVENTABRUTO * VED.CANTIDADVENTA)-(VED.PRECIOVENTABRUTO * VED.CANTIDADVENTA * VED.[DESC] / 100))  / I.COHEFICIENTE)) " + vbCrLf + _
            " FROM PRESTAMOVENTASDETALLE VED " + vbCrLf + _
            " INNER JOIN PRESTAMOCAJACONCEPTO PR ON VED.CODCONCEPTO = PR.CODCONCEPTO " + vbCrLf + _
            " INNER JOIN IVA I ON VED.IVA = I.PORCENTAJEIVA AND I.CODEMPRESA = @EMPRESA " + vbCrLf + _
            " WHERE PR.CODPLANCUENTA = MAX(P.CODPLANCUENTA) " + vbCrLf + _
            " AND VED.CODVENTA =  @CODVENTA  AND VED.IVA <> 0 ), 0) AS IMPORTEGRAVADA " + vbCrLf + _
            " FROM PRESTAMOVENTASDETALLE VD " + vbCrLf + _
            " INNER JOIN PRESTAMOCAJACONCEPTO P ON VD.CODCONCEPTO = P.CODCONCEPTO " + vbCrLf + _
            " WHERE VD.CODVENTA =  @CODVENTA " + vbCrLf + _
            " GROUP BY VD.CODVENTA, P.CODPLANCUENTA " + vbCrLf + _
            " OPEN CURSORDETALLE " + vbCrLf + _
            " FETCH NEXT FROM CURSORDETALLE INTO @CUENTAVENTADETALLE, @IMPORTEEXENTADETALLE, @IMPORTEGRAVADADETALLE " + vbCrLf + _
            " WHILE @@FETCH_STATUS = 0 " + vbCrLf + _
            " BEGIN " + vbCrLf + _
           " SET @CONLINEA = @CONLINEA + 1 " + vbCrLf + _
            " /*ConVentasDetalle*/ " + vbCrLf + _
            " INSERT INTO CONVENTASDETALLE(CODCONVENTAS, CONLINEA, CODPLANCUENTA,IMPORTEEXENTO, " + vbCrLf + _
            " IMPORTENETOGRAVADO, TIPOMOVIMIENTO, COMENTARIO) " + vbCrLf + _
            " VALUES (@CODCONVENTA, @CONLINEA, @CUENTAVENTADETALLE, ROUND(@IMPORTEEXENTADETALLE, @CANDECIMALES), " + vbCrLf + _
            " ROUND(@IMPORTEGRAVADADETALLE, @CANDECIMALES), 1 ,@COMENTARIOH ) " + vbCrLf + _
            " SET  @TOTALEXE =  @TOTALEXE +  ROUND(@IMPORTEEXENTADETALLE, @CANDECIMALES) " + vbCrLf + _
            " SET  @TOTALGRA =  @TOTALGRA +  ROUND(@IMPORTEGRAVADADETALLE, @CANDECIMALES) " + vbCrLf + _
            " SET  @IMPORTEBASEIMPONIBLE = @IMPORTEBASEIMPONIBLE + ROUND(@IMPORTEGRAVADADETALLE, @CANDECIMALES) " + vbCrLf + _
            " FETCH NEXT FROM CURSORDETALLE INTO @CUENTAVENTADETALLE,@IMPORTEEXENTADETALLE,@IMPORTEGRAVADADETALLE " + vbCrLf + _
            " END " + vbCrLf + _
            " CLOSE CURSORDETALLE " + vbCrLf + _
            " DEALLOCATE CURSORDETALLE " + vbCrLf + _
            " SET @CONLINEA = @CONLINEA + 1 " + vbCrLf + _
            " IF @MODALIDADPAGO = 0 " + vbCrLf + _
            " BEGIN " + vbCrLf + _
            " SET @CUENTADEBE = @CUENTADEBECONTADO " + vbCrLf + _
            " END " + vbCrLf + _
            " ELSE " + vbCrLf + _
            " BEGIN " + vbCrLf + _
            " SET @CUENTADEBE = @CUENTADEBECREDITO " + vbCrLf + _
            " END " + vbCrLf + _
            " /*Debe*/ " + vbCrLf + _
            " INSERT INTO CONVENTASDETALLE(CODCONVENTAS, CONLINEA, CODPLANCUENTA,IMPORTEEXENTO, " + vbCrLf + _
            " IMPORTENETOGRAVADO, TIPOMOVIMIENTO, COMENTARIO) " + vbCrLf + _
            " VALUES (@CODCONVENTA,@CONLINEA, @CUENTADEBE, @TOTALEXE,@TOTALGRA , 0 ,@COMENTARIOD) " + vbCrLf + _
            " /*Update de Conventas*/ " + vbCrLf + _
            " UPDATE CONVENTAS SET IMPORTEEXENTA = @TOTALEXE, IMPORTEGRABADA = @TOTALGRA, " + vbCrLf + _
            " IMPORTEIVA = @TOTALIVA, IMPORTEBASEIMPO = @IMPORTEBASEIMPONIBLE " + vbCrLf + _
            " WHERE CODCONVENTAS = @CODCONVENTA " + vbCrLf + _
            " FETCH NEXT FROM CURSORVENTA INTO @CODVENTA, @NUMVENTA, @CODMONEDA, @CODSUCURSAL, " + vbCrLf + _
            " @CODUSUARIO, @CODCLIENTE, @CLIENTE, @CODCOMPROBANTE, @FECHACOMPROBANTE, " + vbCrLf + _
            " @CUENTADEBECREDITO, @CUENTADEBECONTADO, @ANULADO, @COTIZACION1,@COTIZACION2, " + vbCrLf + _
            " @TIPOIVA,@MODALIDADPAGO, @RUCCLIENTE " + vbCrLf + _
            " SET @CODCONVENTA = @CODCONVENTA + 1 " + vbCrLf + _
            " SET @NUMVENTACON = @NUMVENTACON + 1 " + vbCrLf + _
            " END " + vbCrLf + _
            " CLOSE CURSORVENTA " + vbCrLf + _
            " DEALLOCATE CURSORVENTA " + vbCrLf + _
            " SELECT @CONTADOR AS CONTADOR "
        ' Any failure from here on, including errors raised by the batch itself, reaches the outer
        ' Catch, which attempts the rollback.
        Try
            ser = New BD.ABD
            cnn = New SqlClient.SqlConnection
            ' BeginTransaction needs an open connection, so Abrir must return one that is already
            ' open; its result replaces the connection assigned on the previous line.
            cnn = ser.Abrir()
            ' All inserts and updates of the batch share this ReadCommitted transaction, so a
            ' failure in any sale undoes every sale of the run. The same name is passed to
            ' Rollback below.
            myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "IntegracionContableVentas")
            cmd.Connection = cnn
            ' cmd is a field. It must be enlisted in the transaction, or SqlClient rejects the
            ' command on a connection that has a pending transaction.
            cmd.Transaction = myTrans
            ' For each selected sale the batch uses 0 decimals when the currency's DECIMALES is 0
            ' and candecimalesimporte otherwise. It maps MODALIDADPAGO 0 to 10 and any other value
            ' to 20, and replaces the client with CONFIGURACION.CODCLIENTE when the RUC is blank.
            ' It then inserts a CONVENTAS header whose CODCONVENTAS starts at MAX+1 and rises by 1
            ' per sale, with comments cut to 80 characters and zero amounts that are filled in
            ' after the lines are written.
            cmd.CommandText = sql
            ' CommandTimeout is in seconds, so the batch gets a very long time before the client
            ' cancels it.
            cmd.CommandTimeout = 300000
            ' Per sale, detail lines with a non-zero rate are grouped by rate into MAGICIVA.
            ' IMPORTE is price times quantity less the DESC percent, and IMPUESTO divides that by
            ' the rate's COHEFICIENTE and applies the rate; a rate with no IVA row for the company
            ' is left out. Then one credit line (TIPOMOVIMIENTO 1) is written per concept account,
            ' with zero-rate amounts as exento and COHEFICIENTE-divided amounts as gravado.
            ' Example: price 50, quantity 2, DESC 10 gives 100 - 10 = 90 for the line.
            dr = cmd.ExecuteReader
            mensaje = ""
            Try
                ' The row read is the final SELECT @CONTADOR. Before it, the batch writes one
                ' debit line per sale (TIPOMOVIMIENTO 0), numbered after the credit lines. The
                ' debit goes to the document-type account when MODALIDADPAGO is 0 and to the
                ' client account otherwise. It carries the exento total and a gravado total that
                ' adds the rounded taxes to the rounded credit gravado, and the header is updated
                ' with the same totals.
                dr.Read()
                ' contador equals the number of sales the cursor visited, because @CONTADOR rises
                ' once per fetched sale.
                contador = dr.Item("CONTADOR")
            Catch ex As Exception
                ' Rethrown so the outer Catch reports the error and rolls back; Finally still
                ' closes the reader first.
                Throw
            Finally
                ' The reader must be closed before Commit or Rollback, since the connection cannot
                ' run other work while a reader is open on it.
                dr.Close()
            End Try
            ' Example: a contador of 3 gives the plural text with 3 embedded. A contador of 0
            ' means the selection found nothing and no rows were written.
            If contador = 0 Then
                mensaje = "No existen comprobantes para la integración!"
            ElseIf contador = 1 Then
                mensaje = "Se ha Integrado 1 Comprobante ..."
            Else
                mensaje = "Se han Integrado " & contador & " Comprobantes..."
            End If
            ' Commit happens only after the count was read, so nothing is kept unless the whole
            ' batch ran through.
            myTrans.Commit()

            Return mensaje

        Catch ex As Exception
            ' The full exception, stack trace included, is shown to the user before the rollback
            ' is attempted.
            MsgBox(ex.ToString)
            Try
                ' Rolls back with the name given at BeginTransaction. If myTrans was never created
                ' or its connection is already gone, this throws and the inner Catch handles it.
                myTrans.Rollback("IntegracionContableVentas")
            Catch exRoll As Exception
                ' This branch and the fallthrough below return the same text, so the caller sees
                ' one error message whether or not the rollback succeeded.
                If myTrans IsNot Nothing AndAlso myTrans.Connection IsNot Nothing Then
                    Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                End If
            Finally
            End Try

            Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
        Finally
            ' Runs on every path, including the returns above, so the connection always goes back
            ' through ser.Cerrar.
            ser.Cerrar(cnn)
        End Try
    End Function

End Class
