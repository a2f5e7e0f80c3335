Imports System.Data.SqlClient
Imports BD
Imports Funcion
Imports GarnoVio
Imports SentLibroCompra
Imports SentParametros

Namespace WelriTix

Partial Public Class IntegracionContable

#Region "DEVOLUCIONES VENTAS"
#Region "Detallado"
#End Region


    ''' <summary>
    ''' Posts pending customer returns for codEmpresa to the ledger and returns a message for the
    ''' user. Every return or day gets a sales entry and, if cost data exists, a cost entry.
    ''' </summary>
    Public Function DevolucionesVentas(ByVal codEmpresa As Long, ByVal codUsuario As Long, ByVal candecimalesimporte As Integer, _
                                       ByVal codMonedaPrincipal As Long, ByVal fecha_asiento As Date) As String
        ' contador holds the loop count from the batch: returns in the detailed mode, days in the
        ' daily mode.
        Dim contador As Long
        ' dt, sql, cotizacion1, cotizacion2, ser, cnn, cmd, dr and myTrans are not declared in
        ' this method. They live outside it and keep whatever an earlier call left in them. The
        ' DataTable made here is replaced at once by the table that Moneda_Cotizacion returns, so
        ' only that returned table is read below. sentFuncion, cenCosto and the condition strings
        ' spliced into the batch are also read from outside the method, exactly as they stand when
        ' the batch text is built.
        dt = New DataTable
        ' The quote is looked up for the current date, not for fecha_asiento. It is written into
        ' every header as @COTIZACION1P/@COTIZACION2P.
        dt = sentFuncion.Moneda_Cotizacion(codEmpresa, codMonedaPrincipal, Now.ToShortDateString).Tables("Table")
        ' Rows(0) throws if no quote exists for the date. This happens before the Try below, so
        ' the exception goes to the caller and nothing is opened.
        cotizacion1 = dt.Rows(0)("Cotizacion1venta")
        ' The quote arrives as text with dots as thousand separators and a comma as decimal mark,
        ' and it is needed as a SQL numeric literal. "1.234,56" becomes "1234,56" and then
        ' "1234.56".
        cotizacion1 = cotizacion1.Replace(".", "")
        ' The two replacements must run in this order. Reversed, "1.234,56" would first become
        ' "1.234.56" and then lose every dot, giving "123456", a hundred times too large. A quote
        ' with no separators, such as "950", passes through both lines unchanged. The result is
        ' pasted into the batch without quotes, so it must end up as a plain numeric literal for
        ' the SET @COTIZACION1P line to parse.
        cotizacion1 = cotizacion1.Replace(",", ".")
        ' Cotizacion2venta is read from the same row and goes through the same two-step
        ' conversion. Assigning the cell to the string field converts it implicitly, so a DBNull
        ' cell raises an InvalidCastException here, still outside the Try below. Both quotes are
        ' used only in the COTIZACION1 and COTIZACION2 columns of the MOVIASIENTO headers. The
        ' amounts on the detail lines are converted with each return's own COTIZACION1 column
        ' instead.
        cotizacion2 = dt.Rows(0)("Cotizacion2venta")
        ' Dots are stripped first for the same reason as for cotizacion1. If they stayed, the
        ' comma replacement on the next line would turn "1.234,56" into "1.234.56", which has two
        ' decimal points and cannot be parsed as the literal assigned to @COTIZACION2P.
        cotizacion2 = cotizacion2.Replace(".", "")
        ' After this line cotizacion2 holds dot-decimal text, for example "5.75" for an input of
        ' "5,75". CStr applied to it while the batch is built returns the same text, so the value
        ' reaches @COTIZACION2P exactly as converted here.
        cotizacion2 = cotizacion2.Replace(",", ".")
        ' The batch picks up a return only if all of these hold: it belongs to codEmpresa, it has
        ' no row in MOVIASIENTOMOVI, its client and its voucher type both have a CODPLANCUENTA,
        ' and at least one of its detail lines names a product whose CUENTAMERCADERIA and
        ' CUENTACOSTO are both set. The condiciones text is appended after the unposted check,
        ' with the aliases D, S, CL, DD, P and T in scope. Both modes write MOVIASIENTOMOVI rows
        ' for the returns they post, so a later call skips those returns. A return that fails a
        ' test is left out and is not counted in contador.
        Dim ctoDevoluciones, codVentas, codClientes, codIVA As Long
        ' codVentas receives the result of Validar_Tabla for NUMSISTEMAS 3 of this company. The
        ' batch does its own lookup for each header's CODSISTEMAS: it takes MAX(CODSISTEMAS) from
        ' SISTEMAS where NUMSISTEMAS is '3' and CODEMPRESA is @EMPRESA, and it sets CODMODULO to
        ' 1. If no such SISTEMAS row exists, @CODSISTEMAS is NULL and the header inserts receive
        ' that NULL.
        codVentas = sentFuncion.Validar_Tabla("CODSISTEMAS", "SISTEMAS", "NUMSISTEMAS", CStr(3), CStr(codEmpresa))
        ' Each branch below fills sql with one T-SQL batch of the same shape. It declares
        ' variables and sets the caller's values as literals, then opens a STATIC cursor over the
        ' eligible returns and takes the next free CODASIENTO and NUMMOVIMIENTO. For each cursor
        ' row it writes a sales entry (debit, tax debit and credit lines), link rows and, when
        ' cost data exists, a cost entry. It ends with SELECT @CONTADOR. A STATIC cursor fixes its
        ' row set when it is opened, so link rows inserted inside the loop do not change which
        ' rows it visits.
        sql = ""
        ' detalleDevolucion is a class field. True posts each return as its own entry, and false
        ' posts one entry per return date.
        If detalleDevolucion = True Then
            ' The whole per-return posting runs as one T-SQL batch on the connection and
            ' transaction opened below, so every header, detail line and link row commits or rolls
            ' back together.
            sql = " DECLARE @CODDEVOLUCION NUMERIC(18),@NUMDEVOLUCION VARCHAR(10),@CODMONEDA NUMERIC(18) " & vbCrLf & _
                  " DECLARE @CODSUCURSAL NUMERIC(5),@CODUSUARIO NUMERIC(5),@CODEMPRESA NUMERIC(5) " & vbCrLf & _
                  " DECLARE @CODCLIENTE NUMERIC(18) " & vbCrLf & _
                  " DECLARE @CODCOMPROBANTE NUMERIC(18), @FECHADEVOLUCION DATETIME " & vbCrLf & _
                  " DECLARE @CUENTADEBEVENTA NUMERIC(18), @CUENTAHABERVENTA NUMERIC(18) " & vbCrLf & _
                  " DECLARE @CUENTAVENTA NUMERIC(18),@IMPORTEEXENTA NUMERIC(18,5) " & vbCrLf & _
                  " DECLARE @IMPORTEGRAVADA NUMERIC(18,5),@IMPORTEIVA NUMERIC(18,5) " & vbCrLf & _
                  " DECLARE @COTIZACION1 NUMERIC(18,5), @COTIZACION2 NUMERIC(18,5) " & vbCrLf & _
                  " DECLARE @COTIZACION1P NUMERIC(18,5), @COTIZACION2P NUMERIC(18,5),@CODMONEDAP NUMERIC(18) " & vbCrLf & _
                  " DECLARE @PORCENTAJEIVA NUMERIC(18,5) " & vbCrLf & _
                  " DECLARE @CUENTAIVA NUMERIC(18), @CENTROCOSTO NUMERIC(18) " & vbCrLf & _
                  " DECLARE @EMPRESA NUMERIC(18),@USUARIO NUMERIC(18) " & vbCrLf & _
                  " DECLARE @CANDECIMALES INTEGER, @CANDECIMALESIMPORTE INTEGER, @DECIMALES INTEGER " & vbCrLf & _
                  " DECLARE @TOTALDEVOLUCION NUMERIC(18,5) " & vbCrLf & _
                  " DECLARE @CODASIENTO NUMERIC(18) " & vbCrLf & _
                  " DECLARE @COMENTARIOD VARCHAR(100),@COMENTARIOH VARCHAR(100),@COMENTARIOD2 VARCHAR(100),@COMENTARIOH2 VARCHAR(100) " & vbCrLf & _
                  " DECLARE @IMPORTESIVA NUMERIC(18,5) " & vbCrLf & _
                  " DECLARE @IMPUESTO NUMERIC(18,5) " & vbCrLf & _
                  " DECLARE @CODIVA NUMERIC(18) " & vbCrLf & _
                  " DECLARE @CUENTADEVOLUCIONDETALLE NUMERIC(18),@IMPORTEEXENTADETALLE NUMERIC(18), @IMPORTEGRAVADADETALLE NUMERIC(18) " & vbCrLf & _
                  " DECLARE @CUENTAHABER  NUMERIC(18), @CUENTADEBE NUMERIC(18),  @CUENTADEBEIVA NUMERIC(18) " & vbCrLf & _
                  " DECLARE @MONEDAPRINCIPAL NUMERIC(18) " & vbCrLf & _
                  " DECLARE @NUMMOVIMIENTO NUMERIC(18) " & vbCrLf & _
                  " DECLARE @CODSISTEMAS NUMERIC(18) " & vbCrLf & _
                  " DECLARE @CODMODULO NUMERIC(18) " & vbCrLf & _
                  " DECLARE @CODDETASIENTO NUMERIC(18) " & vbCrLf & _
                  " DECLARE @IMPORTEDEBE NUMERIC(18,5), @IMPORTEHABER NUMERIC(18,5) " & vbCrLf & _
                  " DECLARE @CONTADOR NUMERIC(18) " & vbCrLf & _
                  " SET @CONTADOR = 0 " & vbCrLf & _
                  " SET @EMPRESA =   " & CStr(codEmpresa) & " " & vbCrLf & _
                  " SET @USUARIO =    " & CStr(codUsuario) & " " & vbCrLf & _
                  " SET @CENTROCOSTO =  " & CStr(cenCosto) & " " & vbCrLf & _
                  " SET @CANDECIMALESIMPORTE =    " & CStr(candecimalesimporte) & " " & vbCrLf & _
                  " SET @MONEDAPRINCIPAL =     " & CStr(codMonedaPrincipal) & " " & vbCrLf & _
                  " SET @COTIZACION1P =       " & CStr(cotizacion1) & " " & vbCrLf & _
                  " SET @COTIZACION2P =   " & CStr(cotizacion2) & " " & vbCrLf & _
                  " /*DEVOLUCIONES*/ " & vbCrLf & _
                  " DECLARE CURSORDEVOLUCION CURSOR STATIC FOR " & vbCrLf & _
                  " SELECT MAX(D.CODDEVOLUCION) AS CODDEVOLUCION, " & vbCrLf & _
                  " RTRIM(MAX(D.NUMDEVOLUCION)) AS NUMDEVOLUCION, " & vbCrLf & _
                  " MAX(D.CODMONEDA) AS CODMONEDA, " & vbCrLf & _
                  " MAX(D.CODSUCURSAL) AS CODSUCURSAL, " & vbCrLf & _
                  " MAX(D.CODUSUARIO) AS CODUSUARIO, " & vbCrLf & _
                  " MAX(D.CODEMPRESA) AS CODEMPRESA , " & vbCrLf & _
                  " MAX(D.CODCLIENTE ) AS CODCLIENTE, " & vbCrLf & _
                  " MAX(D.CODCOMPROBANTE) AS CODCOMPROBANTE, " & vbCrLf & _
                  " MAX(D.FECHADEVOLUCION) AS FECHADEVOLUCION, " & vbCrLf & _
                  " MAX(CL.CODPLANCUENTA) AS CUENTAHABEREVENTA, " & vbCrLf & _
                  " MAX(T.CODPLANCUENTA) AS CUENTADEBEVENTA, " & vbCrLf & _
                  " MAX(P.CUENTAVENTA) AS CUENTADEBE, " & vbCrLf & _
                  " 0 AS IMPORTEEXENTA, " & vbCrLf & _
                  " 0 AS IMPORTEGRAVADA, " & vbCrLf & _
                  " 0 AS IMPORTEIVA, " & vbCrLf & _
                  " MAX(D.COTIZACION1) AS COTIZACION1, " & vbCrLf & _
                  " MAX(D.COTIZACION2) AS COTIZACION2 " & vbCrLf & _
                  " FROM DEVOLUCION D, SUCURSAL S, CLIENTES CL, DEVOLUCIONDETALLE DD, PRODUCTOS P, TIPOCOMPROBANTE T " & vbCrLf & _
                  " WHERE D.CODCLIENTE = CL.CODCLIENTE " & vbCrLf & _
                  " AND D.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
                  " AND D.CODDEVOLUCION = DD.CODDEVOLUCION " & vbCrLf & _
                  " AND D.CODCOMPROBANTE = T.CODCOMPROBANTE " & vbCrLf & _
                  " AND DD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                  " AND D.CODEMPRESA = @EMPRESA " & vbCrLf & _
                  " AND CL.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                  " AND T.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                  " AND P.CUENTAMERCADERIA IS NOT NULL " & vbCrLf & _
                  " AND P.CUENTACOSTO IS NOT NULL " & vbCrLf & _
                  " AND (SELECT COUNT(M.CODDEVOLUCION) " & vbCrLf & _
                  " FROM MOVIASIENTOMOVI M WHERE M.CODDEVOLUCION = D.CODDEVOLUCION) = 0 " & _
                  " " & condiciones & " " & vbCrLf & _
                  " GROUP BY D.CODDEVOLUCION " & vbCrLf & _
                  " ORDER BY FECHADEVOLUCION, CODCOMPROBANTE " & vbCrLf & _
                  " SET @CODASIENTO = (SELECT ISNULL(MAX(CODASIENTO),0) + 1 FROM MOVIASIENTO) " & vbCrLf & _
                  " SET @NUMMOVIMIENTO = (SELECT ISNULL(MAX(NUMMOVIMIENTO),0) + 1 FROM MOVIASIENTO) " & vbCrLf & _
                  " SET @CODSISTEMAS = (SELECT MAX(CODSISTEMAS) FROM SISTEMAS WHERE NUMSISTEMAS = '3' AND CODEMPRESA = @EMPRESA) " & vbCrLf & _
                  " SET @CODMODULO = 1 " & vbCrLf & _
                  " OPEN CURSORDEVOLUCION " & vbCrLf & _
                  " FETCH NEXT FROM CURSORDEVOLUCION INTO @CODDEVOLUCION,@NUMDEVOLUCION,@CODMONEDA,@CODSUCURSAL, " & vbCrLf & _
                  " @CODUSUARIO,@CODEMPRESA,@CODCLIENTE,@CODCOMPROBANTE, @FECHADEVOLUCION,@CUENTAHABERVENTA, " & vbCrLf & _
                  " @CUENTADEBEVENTA,@CUENTAVENTA,@IMPORTEEXENTA,@IMPORTEGRAVADA,@IMPORTEIVA,@COTIZACION1, " & vbCrLf & _
                  " @COTIZACION2 " & vbCrLf & _
                  " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " SET @CONTADOR = @CONTADOR + 1 " & vbCrLf & _
                  " SELECT @DECIMALES = DECIMALES FROM MONEDA WHERE  CODMONEDA = @CODMONEDA AND CODEMPRESA = @EMPRESA " & vbCrLf & _
                  " IF @DECIMALES = 0 " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " SET @CANDECIMALES = 0 " & vbCrLf & _
                  " END " & vbCrLf & _
                  " ELSE " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " SET @CANDECIMALES = @CANDECIMALESIMPORTE " & vbCrLf & _
                  " END " & vbCrLf & _
                  " /*MOVIASIENTO*/ " & vbCrLf & _
                  " INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, " & vbCrLf & _
                  " CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2) " & vbCrLf & _
                  " VALUES(@CODASIENTO,@CODSUCURSAL,@CODSISTEMAS, @CODMODULO, @USUARIO,@EMPRESA, " & vbCrLf & _
                  " @CENTROCOSTO, @NUMMOVIMIENTO,GETDATE(),@MONEDAPRINCIPAL,@FECHADEVOLUCION,@COTIZACION1P,@COTIZACION2P) " & vbCrLf & _
                  " SET @CODDETASIENTO = 0 " & vbCrLf & _
                  "    /*DEBE IMPORTE*/ " & vbCrLf & _
                  " DECLARE CURSORMOVIASIENTODETDEBE CURSOR  FOR " & vbCrLf & _
                  " SELECT  MAX(T.CODPLANCUENTA) AS CUENTADEBEVENTA, " & vbCrLf & _
                  " ISNULL((SELECT SUM(ROUND(((DDE.PRECIOBRUTO * DDE.CANTIDADDEVUELTA * DE.COTIZACION1)-(DDE.PRECIOBRUTO * DDE.CANTIDADDEVUELTA * DE.COTIZACION1 * DDE.[DESC] / 100)), @CANDECIMALES)) " & vbCrLf & _
                  " FROM DEVOLUCION DE, DEVOLUCIONDETALLE DDE " & vbCrLf & _
                  " WHERE DE.CODDEVOLUCION = DDE.CODDEVOLUCION " & vbCrLf & _
                  " AND DE.CODDEVOLUCION = MAX(D.CODDEVOLUCION) " & vbCrLf & _
                  " AND DDE.IVA = 0 ), 0) AS IMPORTEEXENTA, " & vbCrLf & _
                  " ISNULL((SELECT SUM(ROUND((((DDE.PRECIOBRUTO * DDE.CANTIDADDEVUELTA * DE.COTIZACION1)-(DDE.PRECIOBRUTO * DDE.CANTIDADDEVUELTA * DE.COTIZACION1 * DDE.[DESC] / 100))  / I.COHEFICIENTE),@CANDECIMALES)) " & vbCrLf & _
                  " FROM DEVOLUCION DE, DEVOLUCIONDETALLE DDE, IVA I " & vbCrLf & _
                  " WHERE DE.CODDEVOLUCION = DDE.CODDEVOLUCION " & vbCrLf & _
                  " AND DE.CODDEVOLUCION = MAX(D.CODDEVOLUCION) " & vbCrLf & _
                  " AND DDE.IVA <> 0 AND DDE.IVA = I.PORCENTAJEIVA AND I.CODEMPRESA = @EMPRESA ), 0) AS IMPORTEGRAVADA " & vbCrLf & _
                  " FROM DEVOLUCION D, DEVOLUCIONDETALLE DD, PRODUCTOS P,  TIPOCOMPROBANTE T " & vbCrLf & _
                  " WHERE D.CODDEVOLUCION = DD.CODDEVOLUCION " & vbCrLf & _
                  " AND DD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                  " AND D.CODCOMPROBANTE = T.CODCOMPROBANTE " & vbCrLf & _
                  " AND D.CODDEVOLUCION = @CODDEVOLUCION " & vbCrLf & _
                  " GROUP BY D.CODDEVOLUCION " & vbCrLf & _
                  "    OPEN CURSORMOVIASIENTODETDEBE " & vbCrLf & _
                  " FETCH NEXT FROM CURSORMOVIASIENTODETDEBE INTO @CUENTADEBEVENTA, @IMPORTEEXENTA, @IMPORTEGRAVADA " & vbCrLf & _
                  " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " SET @IMPORTEDEBE = @IMPORTEEXENTA + @IMPORTEGRAVADA " & vbCrLf & _
                  " SET @COMENTARIOD = 'Devolución de Mercadería s/ Doc.Nº: '+ @NUMDEVOLUCION + ' del ' + CONVERT(VARCHAR(10),@FECHADEVOLUCION,103) " & vbCrLf & _
                  " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf & _
                  " /*MOVIASIENTODET*/ " & vbCrLf & _
                  " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, " & vbCrLf & _
                  " COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf & _
                  " VALUES ( @CODDETASIENTO, @CODASIENTO, @CUENTADEBEVENTA, @COMENTARIOD, " & vbCrLf & _
                  " @IMPORTEDEBE, 0) " & vbCrLf & _
                  " FETCH NEXT FROM CURSORMOVIASIENTODETDEBE INTO @CUENTADEBEVENTA, @IMPORTEEXENTA, @IMPORTEGRAVADA " & vbCrLf & _
                  " END " & vbCrLf & _
                  " CLOSE CURSORMOVIASIENTODETDEBE " & vbCrLf & _
                  " DEALLOCATE CURSORMOVIASIENTODETDEBE " & vbCrLf & _
                  " /*DEBE IVA*/ " & vbCrLf & _
                  " DECLARE CURSORMOVIASIENTODETPORIVA CURSOR FOR " & vbCrLf & _
                  " SELECT MAX(I.CUENTADEBE) AS CUENTADEBE, " & vbCrLf & _
                  " SUM(ROUND(((((DDI.PRECIOBRUTO * DDI.CANTIDADDEVUELTA * DI.COTIZACION1)-(DDI.PRECIOBRUTO * DDI.CANTIDADDEVUELTA * DI.COTIZACION1 * DDI.[DESC] / 100)) / I.COHEFICIENTE) * DDI.IVA / 100),@CANDECIMALES)) AS IMPUESTO " & vbCrLf & _
                  " FROM DEVOLUCION DI, DEVOLUCIONDETALLE DDI, PRODUCTOS P, IVA I " & vbCrLf & _
                  " WHERE DI.CODDEVOLUCION = DDI.CODDEVOLUCION " & vbCrLf & _
                  " AND DDI.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                  " AND DDI.IVA <> 0 AND DDI.IVA = I.PORCENTAJEIVA AND I.CODEMPRESA = @EMPRESA " & vbCrLf & _
                  " AND DI.CODDEVOLUCION = @CODDEVOLUCION " & vbCrLf & _
                  " GROUP BY DI.CODDEVOLUCION, I.CUENTADEBE " & vbCrLf & _
                  " OPEN CURSORMOVIASIENTODETPORIVA " & vbCrLf & _
                  " FETCH NEXT FROM CURSORMOVIASIENTODETPORIVA INTO @CUENTADEBEIVA, @IMPORTEDEBE " & vbCrLf & _
                  " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " SET @COMENTARIOD = 'Devolución de Mercadería s/ Doc.Nº: '+ @NUMDEVOLUCION + ' del ' + CONVERT(VARCHAR(10),@FECHADEVOLUCION,103) " & vbCrLf & _
                  " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf & _
                  " /*MOVIASIENTODET*/ " & vbCrLf & _
                  " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, " & vbCrLf & _
                  " COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf & _
                  " VALUES ( @CODDETASIENTO, @CODASIENTO, @CUENTADEBEIVA, @COMENTARIOD, " & vbCrLf & _
                  " @IMPORTEDEBE, 0) " & vbCrLf & _
                  " FETCH NEXT FROM CURSORMOVIASIENTODETPORIVA INTO @CUENTADEBEIVA, @IMPORTEDEBE " & vbCrLf & _
                  " END " & vbCrLf & _
                  " CLOSE CURSORMOVIASIENTODETPORIVA " & vbCrLf & _
                  " DEALLOCATE CURSORMOVIASIENTODETPORIVA " & vbCrLf & _
                  " /*HABER EXENTA + GRAVADA*/ " & vbCrLf & _
                  " DECLARE CURSORMOVIASIENTODETHABER CURSOR  FOR " & vbCrLf & _
                  " SELECT  MAX(CL.CODPLANCUENTA) AS CUENTAHABERVENTA, " & vbCrLf & _
                  " ISNULL((SELECT SUM(((DDE.PRECIOBRUTO * DDE.CANTIDADDEVUELTA * DE.COTIZACION1 )-(DDE.PRECIOBRUTO * DDE.CANTIDADDEVUELTA * DE.COTIZACION1 * DDE.[DESC] / 100))) " & vbCrLf & _
                  " FROM DEVOLUCION DE, DEVOLUCIONDETALLE DDE " & vbCrLf & _
                  " WHERE DE.CODDEVOLUCION = DDE.CODDEVOLUCION " & vbCrLf & _
                  " AND DE.CODDEVOLUCION = MAX(D.CODDEVOLUCION) " & vbCrLf & _
                  " AND DDE.IVA = 0 ), 0) AS IMPORTEEXENTA, " & vbCrLf & _
                  " ISNULL((SELECT SUM(((DDE.PRECIOBRUTO * DDE.CANTIDADDEVUELTA * DE.COTIZACION1 )-(DDE.PRECIOBRUTO * DDE.CANTIDADDEVUELTA * DE.COTIZACION1 * DDE.[DESC] / 100))) " & vbCrLf & _
                  " FROM DEVOLUCION DE, DEVOLUCIONDETALLE DDE, IVA I " & vbCrLf & _
                  " WHERE DE.CODDEVOLUCION = DDE.CODDEVOLUCION " & vbCrLf & _
                  " AND DE.CODDEVOLUCION = MAX(D.CODDEVOLUCION) " & vbCrLf & _
                  " AND DDE.IVA <> 0 AND DDE.IVA = I.PORCENTAJEIVA AND I.CODEMPRESA = @EMPRESA ), 0) AS IMPORTEGRAVADA " & vbCrLf & _
                  " FROM DEVOLUCION D, DEVOLUCIONDETALLE DD, PRODUCTOS P, CLIENTES CL " & vbCrLf & _
                  " WHERE D.CODDEVOLUCION = DD.CODDEVOLUCION " & vbCrLf & _
                  " AND D.CODCLIENTE = CL.CODCLIENTE " & vbCrLf & _
                  " AND D.CODDEVOLUCION = @CODDEVOLUCION " & vbCrLf & _
                  " GROUP BY D.CODDEVOLUCION " & vbCrLf & _
                  " OPEN CURSORMOVIASIENTODETHABER " & vbCrLf & _
                  " FETCH NEXT FROM CURSORMOVIASIENTODETHABER INTO @CUENTAHABERVENTA,@IMPORTEEXENTA, @IMPORTEGRAVADA " & vbCrLf & _
                  " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " SET @COMENTARIOH = 'Devolución de Mercadería s/ Doc.Nº: '+ @NUMDEVOLUCION + ' del ' + CONVERT(VARCHAR(10),@FECHADEVOLUCION,103) " & vbCrLf & _
                  " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf & _
                  " SET @IMPORTEHABER = @IMPORTEEXENTA + @IMPORTEGRAVADA " & vbCrLf & _
                  " /*MOVIASIENTODET*/ " & vbCrLf & _
                  " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, " & vbCrLf & _
                  " COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf & _
                  " VALUES ( @CODDETASIENTO, @CODASIENTO, @CUENTAHABERVENTA, @COMENTARIOH, " & vbCrLf & _
                  " 0, @IMPORTEHABER) " & vbCrLf & _
                  " FETCH NEXT FROM CURSORMOVIASIENTODETHABER INTO @CUENTAHABERVENTA,@IMPORTEEXENTA, @IMPORTEGRAVADA " & vbCrLf & _
                  " END " & vbCrLf & _
                  " CLOSE CURSORMOVIASIENTODETHABER " & vbCrLf & _
                  " DEALLOCATE CURSORMOVIASIENTODETHABER " & vbCrLf & _
                  " INSERT INTO MOVIASIENTOMOVI(CODDEVOLUCION, CODASIENTO) " & vbCrLf & _
                  " VALUES(@CODDEVOLUCION, @CODASIENTO) " & vbCrLf & _
                  " DECLARE @AUX INT " & vbCrLf & _
                  " SET @AUX = 0 " & vbCrLf & _
                  " /*ASIENTO DE COSTOS*/ " & vbCrLf & _
                  " SET @CODDETASIENTO = 0 " & vbCrLf & _
                  " /*DATOS TABLA2*/ " & vbCrLf & _
                  " DECLARE @CUENTACOSTOPROMEDIO NUMERIC(25) " & vbCrLf & _
                  " DECLARE @COSTOPROMEDIO NUMERIC(18,5) " & vbCrLf & _
                  " DECLARE @TABLA2 TABLE( " & vbCrLf & _
                  " CODDEVOLUCION NUMERIC(18), " & vbCrLf & _
                  " CUENTADEBE NUMERIC(25), " & vbCrLf & _
                  " COSTOPROMEDIO NUMERIC(18,5)) " & vbCrLf & _
                  " /*DEBE COSTO PARTE 1*/ " & vbCrLf & _
                  " DECLARE CURSORCOSTOPROMEDIO CURSOR  FOR " & vbCrLf & _
                  " SELECT MAX(P.CUENTAMERCADERIA) AS CUENTADEBE, " & vbCrLf & _
                  " SUM(DD.COSTOPROMEDIO * DD.CANTIDADDEVUELTA * D.COTIZACION1) AS COSTOPP " & vbCrLf & _
                  " FROM DEVOLUCIONDETALLE DD, DEVOLUCION D, PRODUCTOS P " & vbCrLf & _
                  " WHERE D.CODDEVOLUCION = DD.CODDEVOLUCION " & vbCrLf & _
                  " AND DD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                  " AND P.CUENTACOSTO IS NOT NULL " & vbCrLf & _
                  " AND P.CUENTAMERCADERIA  IS NOT NULL " & vbCrLf & _
                  " AND DD.COSTOPROMEDIO > 0 " & vbCrLf & _
                  " AND DD.CODDEVOLUCION = @CODDEVOLUCION " & vbCrLf & _
                  " GROUP BY DD.CODPRODUCTO " & vbCrLf & _
                  " OPEN CURSORCOSTOPROMEDIO " & vbCrLf & _
                  " FETCH NEXT FROM CURSORCOSTOPROMEDIO INTO @CUENTACOSTOPROMEDIO, @COSTOPROMEDIO " & vbCrLf & _
                  " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " /*TABLA2*/ " & vbCrLf & _
                  " IF @COSTOPROMEDIO > 0 " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " IF @AUX = 0 " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " SET @CODASIENTO = @CODASIENTO + 1 " & vbCrLf & _
                  " SET @NUMMOVIMIENTO = @NUMMOVIMIENTO + 1 " & vbCrLf & _
                  " /*MOVIASIENTO*/ " & vbCrLf & _
                  " INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, " & vbCrLf & _
                  " CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2) " & vbCrLf & _
                  " VALUES(@CODASIENTO,@CODSUCURSAL,@CODSISTEMAS, @CODMODULO, @USUARIO,@EMPRESA, " & vbCrLf & _
                  " @CENTROCOSTO, @NUMMOVIMIENTO,GETDATE(),@MONEDAPRINCIPAL,@FECHADEVOLUCION,@COTIZACION1P,@COTIZACION2P) " & vbCrLf & _
                  " /*MOVIASIENTOMOVI*/ " & vbCrLf & _
                  " INSERT INTO MOVIASIENTOMOVI(CODDEVOLUCION, CODASIENTO) " & vbCrLf & _
                  " VALUES(@CODDEVOLUCION, @CODASIENTO) " & vbCrLf & _
                  " SET @AUX = 1 " & vbCrLf & _
                  " END " & vbCrLf & _
                  " INSERT @TABLA2(CODDEVOLUCION, CUENTADEBE, COSTOPROMEDIO) " & vbCrLf & _
                  " VALUES(@CODDEVOLUCION, @CUENTACOSTOPROMEDIO, @COSTOPROMEDIO) " & vbCrLf & _
                  " END " & vbCrLf & _
                  " FETCH NEXT FROM CURSORCOSTOPROMEDIO INTO @CUENTACOSTOPROMEDIO, @COSTOPROMEDIO " & vbCrLf & _
                  " END " & vbCrLf & _
                  " CLOSE CURSORCOSTOPROMEDIO " & vbCrLf & _
                  " DEALLOCATE CURSORCOSTOPROMEDIO " & vbCrLf & _
                  " /*DEBE COSTO PARTE 2*/ " & vbCrLf & _
                  " DECLARE CURSORMOVIASIENTODETDEBECOSTO CURSOR  FOR " & vbCrLf & _
                  " SELECT MAX(CUENTADEBE) AS CUENTADEBE, " & vbCrLf & _
                  " SUM(ROUND((COSTOPROMEDIO),@CANDECIMALES)) AS  IMPORTEDEBE " & vbCrLf & _
                  " FROM @TABLA2 " & vbCrLf & _
                  " WHERE COSTOPROMEDIO > 0 " & vbCrLf & _
                  " AND CODDEVOLUCION = @CODDEVOLUCION " & vbCrLf & _
                  " GROUP BY CUENTADEBE " & vbCrLf & _
                  " OPEN CURSORMOVIASIENTODETDEBECOSTO " & vbCrLf & _
                  " FETCH NEXT FROM CURSORMOVIASIENTODETDEBECOSTO INTO @CUENTADEBEVENTA,@IMPORTEDEBE " & vbCrLf & _
                  " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " SET @COMENTARIOD = 'Devolución de Mercadería s/ Doc.Nº: '+ @NUMDEVOLUCION + ' del ' + CONVERT(VARCHAR(10),@FECHADEVOLUCION,103) " & vbCrLf & _
                  " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf & _
                  " /*MOVIASIENTO*/ " & vbCrLf & _
                  " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, " & vbCrLf & _
                  " COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf & _
                  " VALUES ( @CODDETASIENTO, @CODASIENTO, @CUENTADEBEVENTA, @COMENTARIOD, " & vbCrLf & _
                  " @IMPORTEDEBE, 0) " & vbCrLf & _
                  " FETCH NEXT FROM CURSORMOVIASIENTODETDEBECOSTO INTO @CUENTADEBEVENTA,@IMPORTEDEBE " & vbCrLf & _
                  " END " & vbCrLf & _
                  " CLOSE CURSORMOVIASIENTODETDEBECOSTO " & vbCrLf & _
                  " DEALLOCATE CURSORMOVIASIENTODETDEBECOSTO " & vbCrLf & _
                  " /*DATOS TABLA3*/ " & vbCrLf & _
                  " DECLARE @TABLA3 TABLE( " & vbCrLf & _
                  " CODDEVOLUCION NUMERIC(18), " & vbCrLf & _
                  " CUENTAHABER NUMERIC(25), " & vbCrLf & _
                  " COSTOPROMEDIO NUMERIC(18,5)) " & vbCrLf & _
                  " /*HABER COSTO PARTE 1*/ " & vbCrLf & _
                  " DECLARE CURSORCOSTOPROMEDIOH CURSOR  FOR " & vbCrLf & _
                  " SELECT MAX(P.CUENTACOSTO) AS CUENTAHABER, " & vbCrLf & _
                  " SUM(DD.COSTOPROMEDIO * DD.CANTIDADDEVUELTA * D.COTIZACION1) AS COSTOPP " & vbCrLf & _
                  " FROM DEVOLUCIONDETALLE DD, DEVOLUCION D, PRODUCTOS P " & vbCrLf & _
                  " WHERE D.CODDEVOLUCION = DD.CODDEVOLUCION " & vbCrLf & _
                  " AND DD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                  " AND P.CUENTACOSTO IS NOT NULL " & vbCrLf & _
                  " AND P.CUENTAMERCADERIA  IS NOT NULL " & vbCrLf & _
                  " AND DD.COSTOPROMEDIO > 0 " & vbCrLf & _
                  " AND DD.CODDEVOLUCION = @CODDEVOLUCION " & vbCrLf & _
                  " GROUP BY DD.CODPRODUCTO " & vbCrLf & _
                  " OPEN CURSORCOSTOPROMEDIOH " & vbCrLf & _
                  " FETCH NEXT FROM CURSORCOSTOPROMEDIOH INTO @CUENTACOSTOPROMEDIO, @COSTOPROMEDIO " & vbCrLf & _
                  " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " /*TABLA3*/ " & vbCrLf & _
                  " IF @COSTOPROMEDIO > 0 " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " INSERT @TABLA3(CODDEVOLUCION, CUENTAHABER, COSTOPROMEDIO) " & vbCrLf & _
                  " VALUES(@CODDEVOLUCION, @CUENTACOSTOPROMEDIO, @COSTOPROMEDIO) " & vbCrLf & _
                  " END " & vbCrLf & _
                  " FETCH NEXT FROM CURSORCOSTOPROMEDIOH INTO @CUENTACOSTOPROMEDIO, @COSTOPROMEDIO " & vbCrLf & _
                  " END " & vbCrLf & _
                  " CLOSE CURSORCOSTOPROMEDIOH " & vbCrLf & _
                  " DEALLOCATE CURSORCOSTOPROMEDIOH " & vbCrLf & _
                  " /*HABER COSTO PARTE 2*/ " & vbCrLf & _
                  " DECLARE CURSORMOVIASIENTODETHABERCOSTO CURSOR  FOR " & vbCrLf & _
                  " SELECT MAX(CUENTAHABER) AS CUENTAHABER, " & vbCrLf & _
                  " SUM(ROUND((COSTOPROMEDIO),@CANDECIMALES)) AS  IMPORTEHABER " & vbCrLf & _
                  " FROM @TABLA3 " & vbCrLf & _
                  " WHERE COSTOPROMEDIO > 0 " & vbCrLf & _
                  " AND CODDEVOLUCION = @CODDEVOLUCION " & vbCrLf & _
                  " GROUP BY CUENTAHABER " & vbCrLf & _
                  " OPEN CURSORMOVIASIENTODETHABERCOSTO " & vbCrLf & _
                  " FETCH NEXT FROM CURSORMOVIASIENTODETHABERCOSTO INTO @CUENTAHABERVENTA, @IMPORTEHABER " & vbCrLf & _
                  " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " SET @COMENTARIOH = 'Devolución de Mercadería s/ Doc.Nº: '+ @NUMDEVOLUCION + ' del ' + CONVERT(VARCHAR(10),@FECHADEVOLUCION,103) " & vbCrLf & _
                  " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf & _
                  " /*MOVIASIENTO*/ " & vbCrLf & _
                  " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, " & vbCrLf & _
                  " COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf & _
                  " VALUES ( @CODDETASIENTO, @CODASIENTO, @CUENTAHABERVENTA, @COMENTARIOH, " & vbCrLf & _
                  " 0, @IMPORTEHABER) " & vbCrLf & _
                  " FETCH NEXT FROM CURSORMOVIASIENTODETHABERCOSTO INTO @CUENTAHABERVENTA, @IMPORTEHABER " & vbCrLf & _
                  " END " & vbCrLf & _
                  " CLOSE CURSORMOVIASIENTODETHABERCOSTO " & vbCrLf & _
                  " DEALLOCATE CURSORMOVIASIENTODETHABERCOSTO " & vbCrLf & _
                  " SET @CODASIENTO = @CODASIENTO + 1 " & vbCrLf & _
                  " FETCH NEXT FROM CURSORDEVOLUCION  INTO @CODDEVOLUCION,@NUMDEVOLUCION,@CODMONEDA,@CODSUCURSAL, " & vbCrLf & _
                  " @CODUSUARIO,@CODEMPRESA,@CODCLIENTE,@CODCOMPROBANTE, @FECHADEVOLUCION,@CUENTAHABERVENTA, " & vbCrLf & _
                  " @CUENTADEBEVENTA,@CUENTAVENTA,@IMPORTEEXENTA,@IMPORTEGRAVADA,@IMPORTEIVA,@COTIZACION1, " & vbCrLf & _
                  " @COTIZACION2 " & vbCrLf & _
                  " SET @NUMMOVIMIENTO = @NUMMOVIMIENTO + 1 " & vbCrLf & _
                  " END " & vbCrLf & _
                  " CLOSE CURSORDEVOLUCION " & vbCrLf & _
                  " DEALLOCATE CURSORDEVOLUCION " & vbCrLf & _
                  " SELECT @CONTADOR AS CONTADOR "
        Else
            ' This variant makes one entry per return date instead of per return. The outer cursor
            ' groups by FECHADEVOLUCION, so branch, currency and the other MAX(...) values are the
            ' largest found among that day's returns.
            sql = " DECLARE @CODDEVOLUCION NUMERIC(18),@NUMDEVOLUCION VARCHAR(10),@CODMONEDA NUMERIC(18), @CODDEV NUMERIC(18), @CODASI NUMERIC(18) " & vbCrLf & _
                  " DECLARE @CODSUCURSAL NUMERIC(5),@CODUSUARIO NUMERIC(5),@CODEMPRESA NUMERIC(5) " & vbCrLf & _
                  " DECLARE @CODCLIENTE NUMERIC(18) " & vbCrLf & _
                  " DECLARE @CODCOMPROBANTE NUMERIC(18),@FECHADEVOLUCION DATETIME " & vbCrLf & _
                  " DECLARE @CUENTADEBEVENTA NUMERIC(18), @CUENTAHABERVENTA NUMERIC(18) " & vbCrLf & _
                  " DECLARE @CUENTAVENTA NUMERIC(18),@IMPORTEEXENTA NUMERIC(18,5) " & vbCrLf & _
                  " DECLARE @IMPORTEGRAVADA NUMERIC(18,5),@IMPORTEIVA NUMERIC(18,5) " & vbCrLf & _
                  " DECLARE @COTIZACION1 NUMERIC(18,5), @COTIZACION2 NUMERIC(18,5) " & vbCrLf & _
                  " DECLARE @COTIZACION1P NUMERIC(18,5), @COTIZACION2P NUMERIC(18,5),@CODMONEDAP NUMERIC(18) " & vbCrLf & _
                  " DECLARE @PORCENTAJEIVA NUMERIC(18,5) " & vbCrLf & _
                  " DECLARE @CUENTAIVA NUMERIC(18), @CENTROCOSTO NUMERIC(18) " & vbCrLf & _
                  " DECLARE @EMPRESA NUMERIC(18),@USUARIO NUMERIC(18) " & vbCrLf & _
                  " DECLARE @CANDECIMALES INTEGER, @CANDECIMALESIMPORTE INTEGER, @DECIMALES INTEGER " & vbCrLf & _
                  " DECLARE @TOTALDEVOLUCION NUMERIC(18,5) " & vbCrLf & _
                  " DECLARE @CODASIENTO NUMERIC(18) " & vbCrLf & _
                  " DECLARE @COMENTARIOD VARCHAR(100),@COMENTARIOH VARCHAR(100),@COMENTARIOD2 VARCHAR(100),@COMENTARIOH2 VARCHAR(100) " & vbCrLf & _
                  " DECLARE @IMPORTESIVA NUMERIC(18,5) " & vbCrLf & _
                  " DECLARE @IMPUESTO NUMERIC(18,5) " & vbCrLf & _
                  " DECLARE @CODIVA NUMERIC(18) " & vbCrLf & _
                  " DECLARE @CUENTADEVOLUCIONDETALLE NUMERIC(18),@IMPORTEEXENTADETALLE NUMERIC(18), @IMPORTEGRAVADADETALLE NUMERIC(18) " & vbCrLf & _
                  " DECLARE @CUENTAHABER  NUMERIC(18), @CUENTADEBE NUMERIC(18),  @CUENTADEBEIVA NUMERIC(18) " & vbCrLf & _
                  " DECLARE @MONEDAPRINCIPAL NUMERIC(18) " & vbCrLf & _
                  " DECLARE @NUMMOVIMIENTO NUMERIC(18) " & vbCrLf & _
                  " DECLARE @CODSISTEMAS NUMERIC(18) " & vbCrLf & _
                  " DECLARE @CODMODULO NUMERIC(18) " & vbCrLf & _
                  " DECLARE @CODDETASIENTO NUMERIC(18) " & vbCrLf & _
                  " DECLARE @IMPORTEDEBE NUMERIC(18,5), @IMPORTEHABER NUMERIC(18,5) " & vbCrLf & _
                  " DECLARE @CONTADOR NUMERIC(18) " & vbCrLf & _
                  " SET @CONTADOR = 0 " & vbCrLf & _
                  " SET @EMPRESA =   " & CStr(codEmpresa) & "  " & vbCrLf & _
                  " SET @USUARIO =   " & CStr(codUsuario) & "  " & vbCrLf & _
                  " SET @CENTROCOSTO =  " & CStr(cenCosto) & " " & vbCrLf & _
                  " SET @CANDECIMALESIMPORTE =   " & CStr(candecimalesimporte) & " " & vbCrLf & _
                  " SET @MONEDAPRINCIPAL =  " & CStr(codMonedaPrincipal) & "  " & vbCrLf & _
                  " SET @COTIZACION1P =  " & CStr(cotizacion1) & "  " & vbCrLf & _
                  " SET @COTIZACION2P =  " & CStr(cotizacion2) & "   " & vbCrLf & _
                  " /*DEVOLUCIONES*/ " & vbCrLf & _
                  " DECLARE CURSORDEVOLUCION CURSOR STATIC FOR " & vbCrLf & _
                  " SELECT MAX(D.CODDEVOLUCION) AS CODDEVOLUCION, " & vbCrLf & _
                  " RTRIM(MAX(D.NUMDEVOLUCION)) AS NUMDEVOLUCION, " & vbCrLf & _
                  " MAX(D.CODMONEDA) AS CODMONEDA, " & vbCrLf & _
                  " MAX(D.CODSUCURSAL) AS CODSUCURSAL, " & vbCrLf & _
                  " MAX(D.CODUSUARIO) AS CODUSUARIO, " & vbCrLf & _
                  " MAX(D.CODEMPRESA) AS CODEMPRESA , " & vbCrLf & _
                  " MAX(D.CODCLIENTE ) AS CODCLIENTE, " & vbCrLf & _
                  " MAX(D.CODCOMPROBANTE) AS CODCOMPROBANTE, " & vbCrLf & _
                  " MAX(D.FECHADEVOLUCION) AS FECHADEVOLUCION, " & vbCrLf & _
                  " MAX(CL.CODPLANCUENTA) AS CUENTAHABEREVENTA, " & vbCrLf & _
                  " MAX(T.CODPLANCUENTA) AS CUENTADEBEVENTA, " & vbCrLf & _
                  " MAX(P.CUENTAVENTA) AS CUENTADEBE, " & vbCrLf & _
                  " 0 AS IMPORTEEXENTA, " & vbCrLf & _
                  " 0 AS IMPORTEGRAVADA, " & vbCrLf & _
                  " 0 AS IMPORTEIVA, " & vbCrLf & _
                  " MAX(D.COTIZACION1) AS COTIZACION1, " & vbCrLf & _
                  " MAX(D.COTIZACION2) AS COTIZACION2 " & vbCrLf & _
                  " FROM DEVOLUCION D, SUCURSAL S, CLIENTES CL, DEVOLUCIONDETALLE DD, PRODUCTOS P, TIPOCOMPROBANTE T " & vbCrLf & _
                  " WHERE D.CODCLIENTE = CL.CODCLIENTE " & vbCrLf & _
                  " AND D.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
                  " AND D.CODDEVOLUCION = DD.CODDEVOLUCION " & vbCrLf & _
                  " AND D.CODCOMPROBANTE = T.CODCOMPROBANTE " & vbCrLf & _
                  " AND DD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                  " AND D.CODEMPRESA = @EMPRESA " & vbCrLf & _
                  " AND CL.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                  " AND T.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                  " AND P.CUENTAMERCADERIA IS NOT NULL " & vbCrLf & _
                  " AND P.CUENTACOSTO IS NOT NULL " & vbCrLf & _
                  " AND (SELECT COUNT(M.CODDEVOLUCION) " & vbCrLf & _
                  " FROM MOVIASIENTOMOVI M WHERE M.CODDEVOLUCION = D.CODDEVOLUCION) = 0 " & _
                  " " & condiciones & "  " & vbCrLf & _
                  " GROUP BY D.FECHADEVOLUCION " & vbCrLf & _
                  " ORDER BY FECHADEVOLUCION, NUMDEVOLUCION " & vbCrLf & _
                  " SET @CODASIENTO = (SELECT ISNULL(MAX(CODASIENTO),0) + 1 FROM MOVIASIENTO) " & vbCrLf & _
                  " SET @NUMMOVIMIENTO = (SELECT ISNULL(MAX(NUMMOVIMIENTO),0) + 1 FROM MOVIASIENTO) " & vbCrLf & _
                  " SET @CODSISTEMAS = (SELECT MAX(CODSISTEMAS) FROM SISTEMAS WHERE NUMSISTEMAS = '3' AND CODEMPRESA = @EMPRESA) " & vbCrLf & _
                  " SET @CODMODULO = 1 " & vbCrLf & _
                  " OPEN CURSORDEVOLUCION " & vbCrLf & _
                  " FETCH NEXT FROM CURSORDEVOLUCION INTO @CODDEVOLUCION,@NUMDEVOLUCION,@CODMONEDA,@CODSUCURSAL, " & vbCrLf & _
                  " @CODUSUARIO,@CODEMPRESA,@CODCLIENTE,@CODCOMPROBANTE, @FECHADEVOLUCION,@CUENTAHABERVENTA, " & vbCrLf & _
                  " @CUENTADEBEVENTA,@CUENTAVENTA,@IMPORTEEXENTA,@IMPORTEGRAVADA,@IMPORTEIVA,@COTIZACION1, " & vbCrLf & _
                  " @COTIZACION2 " & vbCrLf & _
                  " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " SET @CONTADOR = @CONTADOR + 1 " & vbCrLf & _
                  " SELECT @DECIMALES = DECIMALES FROM MONEDA WHERE  CODMONEDA = @CODMONEDA AND CODEMPRESA = @EMPRESA " & vbCrLf & _
                  " IF @DECIMALES = 0 " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " SET @CANDECIMALES = 0 " & vbCrLf & _
                  " END " & vbCrLf & _
                  " ELSE " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " SET @CANDECIMALES = @CANDECIMALESIMPORTE " & vbCrLf & _
                  " END " & vbCrLf & _
                  " /*MOVIASIENTO*/ " & vbCrLf & _
                  " INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, " & vbCrLf & _
                  " CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2) " & vbCrLf & _
                  " VALUES(@CODASIENTO,@CODSUCURSAL,@CODSISTEMAS, @CODMODULO, @USUARIO,@EMPRESA, " & vbCrLf & _
                  " @CENTROCOSTO, @NUMMOVIMIENTO,GETDATE(),@MONEDAPRINCIPAL,@FECHADEVOLUCION,@COTIZACION1P,@COTIZACION2P) " & vbCrLf & _
                  " SET @CODDETASIENTO = 0 " & vbCrLf & _
                  " /*DEBE IMPORTE*/ " & vbCrLf & _
                  " DECLARE CURSORMOVIASIENTODETDEBE CURSOR  FOR " & vbCrLf & _
                  " SELECT  T.CODPLANCUENTA AS CUENTADEBEVENTA, " & vbCrLf & _
                  " ISNULL((SELECT SUM(ROUND(((DDE.PRECIOBRUTO * DDE.CANTIDADDEVUELTA * DE.COTIZACION1)-(DDE.PRECIOBRUTO * DDE.CANTIDADDEVUELTA * DE.COTIZACION1 * DDE.[DESC] / 100)), @CANDECIMALES)) " & vbCrLf & _
                  " FROM DEVOLUCION DE, DEVOLUCIONDETALLE DDE, PRODUCTOS PP,  TIPOCOMPROBANTE TT, SUCURSAL SS, CLIENTES CLL " & vbCrLf & _
                  " WHERE DE.CODDEVOLUCION = DDE.CODDEVOLUCION " & vbCrLf & _
                  " AND TT.CODPLANCUENTA = T.CODPLANCUENTA " & vbCrLf & _
                  " AND DE.FECHADEVOLUCION = D.FECHADEVOLUCION " & vbCrLf & _
                  " AND DDE.CODPRODUCTO = PP.CODPRODUCTO " & vbCrLf & _
                  " AND DE.CODCOMPROBANTE = TT.CODCOMPROBANTE " & vbCrLf & _
                  " AND DE.CODCLIENTE = CLL.CODCLIENTE " & vbCrLf & _
                  " AND DE.CODSUCURSAL = SS.CODSUCURSAL " & vbCrLf & _
                  " AND DE.CODEMPRESA = @EMPRESA " & vbCrLf & _
                  " AND CLL.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                  " AND TT.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                  " AND PP.CUENTAMERCADERIA IS NOT NULL " & vbCrLf & _
                  " AND PP.CUENTACOSTO IS NOT NULL " & vbCrLf & _
                  " AND (SELECT COUNT(M.CODDEVOLUCION) " & vbCrLf & _
                  " FROM MOVIASIENTOMOVI M WHERE M.CODDEVOLUCION = DE.CODDEVOLUCION) = 0 " & vbCrLf & _
                  " " & CStr(condicionSucursal) & " " & vbCrLf & _
                  " AND DDE.IVA = 0 ), 0) AS IMPORTEEXENTA, " & vbCrLf & _
                  " ISNULL((SELECT SUM(ROUND((((DDE.PRECIOBRUTO * DDE.CANTIDADDEVUELTA * DE.COTIZACION1)-(DDE.PRECIOBRUTO * DDE.CANTIDADDEVUELTA * DE.COTIZACION1 * DDE.[DESC] / 100))  / I.COHEFICIENTE),@CANDECIMALES)) " & vbCrLf & _
                  " FROM DEVOLUCION DE, DEVOLUCIONDETALLE DDE, IVA I, PRODUCTOS PP,  TIPOCOMPROBANTE TT, SUCURSAL SS, CLIENTES CLL " & vbCrLf & _
                  " WHERE DE.CODDEVOLUCION = DDE.CODDEVOLUCION " & vbCrLf & _
                  " AND TT.CODPLANCUENTA = T.CODPLANCUENTA " & vbCrLf & _
                  " AND DE.FECHADEVOLUCION = D.FECHADEVOLUCION " & vbCrLf & _
                  " AND DDE.CODPRODUCTO = PP.CODPRODUCTO " & vbCrLf & _
                  " AND DE.CODCOMPROBANTE = TT.CODCOMPROBANTE " & vbCrLf & _
                  " AND DE.CODCLIENTE = CLL.CODCLIENTE " & vbCrLf & _
                  " AND DE.CODSUCURSAL = SS.CODSUCURSAL " & vbCrLf & _
                  " AND DE.CODEMPRESA = @EMPRESA " & vbCrLf & _
                  " AND CLL.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                  " AND TT.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                  " AND PP.CUENTAMERCADERIA IS NOT NULL " & vbCrLf & _
                  " AND PP.CUENTACOSTO IS NOT NULL " & vbCrLf & _
                  " AND (SELECT COUNT(M.CODDEVOLUCION) " & vbCrLf & _
                  " FROM MOVIASIENTOMOVI M WHERE M.CODDEVOLUCION = DE.CODDEVOLUCION) = 0 " & vbCrLf & _
                  " " & CStr(condicionSucursal) & " " & vbCrLf & _
                  " AND DDE.IVA <> 0 AND DDE.IVA = I.PORCENTAJEIVA AND I.CODEMPRESA = @EMPRESA ), 0) AS IMPORTEGRAVADA " & vbCrLf & _
                  " FROM DEVOLUCION D, DEVOLUCIONDETALLE DD, PRODUCTOS P,  TIPOCOMPROBANTE T, SUCURSAL S, CLIENTES CL " & vbCrLf & _
                  " WHERE D.CODDEVOLUCION = DD.CODDEVOLUCION " & vbCrLf & _
                  " AND DD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                  " AND D.CODCOMPROBANTE = T.CODCOMPROBANTE " & vbCrLf & _
                  " AND D.CODCLIENTE = CL.CODCLIENTE " & vbCrLf & _
                  " AND D.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
                  " AND D.CODEMPRESA = @EMPRESA " & vbCrLf & _
                  " AND CL.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                  " AND T.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                  " AND P.CUENTAMERCADERIA IS NOT NULL " & vbCrLf & _
                  " AND P.CUENTACOSTO IS NOT NULL " & vbCrLf & _
                  " AND (SELECT COUNT(M.CODDEVOLUCION) " & vbCrLf & _
                  " FROM MOVIASIENTOMOVI M WHERE M.CODDEVOLUCION = D.CODDEVOLUCION) = 0 " & vbCrLf & _
                  " AND D.FECHADEVOLUCION = @FECHADEVOLUCION " & vbCrLf & _
                  " " & CStr(condicionSuc) & " " & vbCrLf & _
                  " GROUP BY D.FECHADEVOLUCION, T.CODPLANCUENTA " & vbCrLf & _
                  " OPEN CURSORMOVIASIENTODETDEBE " & vbCrLf & _
                  " FETCH NEXT FROM CURSORMOVIASIENTODETDEBE INTO @CUENTADEBEVENTA, @IMPORTEEXENTA, @IMPORTEGRAVADA " & vbCrLf & _
                  " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " SET @IMPORTEDEBE = @IMPORTEEXENTA + @IMPORTEGRAVADA " & vbCrLf & _
                  " SET @COMENTARIOD = 'Devolución de Mercadería del ' + CONVERT(VARCHAR(10),@FECHADEVOLUCION,103) " & vbCrLf & _
                  " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf & _
                  " /*MOVIASIENTODET*/ " & vbCrLf & _
                  " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, " & vbCrLf & _
                  " COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf & _
                  " VALUES ( @CODDETASIENTO, @CODASIENTO, @CUENTADEBEVENTA, @COMENTARIOD, " & vbCrLf & _
                  " @IMPORTEDEBE, 0) " & vbCrLf & _
                  " FETCH NEXT FROM CURSORMOVIASIENTODETDEBE INTO @CUENTADEBEVENTA, @IMPORTEEXENTA, @IMPORTEGRAVADA " & vbCrLf & _
                  " END " & vbCrLf & _
                  " CLOSE CURSORMOVIASIENTODETDEBE " & vbCrLf & _
                  " DEALLOCATE CURSORMOVIASIENTODETDEBE " & vbCrLf & _
                  " /*DEBE IVA*/ " & vbCrLf & _
                  " DECLARE CURSORMOVIASIENTODETPORIVA CURSOR FOR " & vbCrLf & _
                  " SELECT I.CUENTADEBE AS CUENTADEBE, " & vbCrLf & _
                  " SUM(ROUND(((((DDI.PRECIOBRUTO * DDI.CANTIDADDEVUELTA * DI.COTIZACION1)-(DDI.PRECIOBRUTO * DDI.CANTIDADDEVUELTA * DI.COTIZACION1 * DDI.[DESC] / 100)) / I.COHEFICIENTE) * DDI.IVA / 100),@CANDECIMALES)) AS IMPUESTO " & vbCrLf & _
                  " FROM DEVOLUCION DI, DEVOLUCIONDETALLE DDI, PRODUCTOS P, IVA I, TIPOCOMPROBANTE T, SUCURSAL S, CLIENTES CL " & vbCrLf & _
                  " WHERE DI.CODDEVOLUCION = DDI.CODDEVOLUCION " & vbCrLf & _
                  " AND DDI.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                  " AND DDI.IVA <> 0 AND DDI.IVA = I.PORCENTAJEIVA AND I.CODEMPRESA = @EMPRESA " & vbCrLf & _
                  " AND DI.CODCOMPROBANTE = T.CODCOMPROBANTE " & vbCrLf & _
                  " AND DI.CODCLIENTE = CL.CODCLIENTE " & vbCrLf & _
                  " AND DI.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
                  " AND DI.CODEMPRESA = @EMPRESA " & vbCrLf & _
                  " AND CL.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                  " AND T.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                  " AND P.CUENTAMERCADERIA IS NOT NULL " & vbCrLf & _
                  " AND P.CUENTACOSTO IS NOT NULL " & vbCrLf & _
                  " AND (SELECT COUNT(M.CODDEVOLUCION) " & vbCrLf & _
                  " FROM MOVIASIENTOMOVI M WHERE M.CODDEVOLUCION = DI.CODDEVOLUCION) = 0 " & vbCrLf & _
                  " AND DI.FECHADEVOLUCION = @FECHADEVOLUCION " & vbCrLf & _
                  " " & CStr(condicionSuc) & " " & vbCrLf & _
                  " GROUP BY DI.FECHADEVOLUCION, I.CUENTADEBE " & vbCrLf & _
                  " OPEN CURSORMOVIASIENTODETPORIVA " & vbCrLf & _
                  " FETCH NEXT FROM CURSORMOVIASIENTODETPORIVA INTO @CUENTADEBEIVA, @IMPORTEDEBE " & vbCrLf & _
                  " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " SET @COMENTARIOD = 'Devolución de Mercadería del ' + CONVERT(VARCHAR(10),@FECHADEVOLUCION,103) " & vbCrLf & _
                  " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf & _
                  " /*MOVIASIENTODET*/ " & vbCrLf & _
                  " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, " & vbCrLf & _
                  " COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf & _
                  " VALUES ( @CODDETASIENTO, @CODASIENTO, @CUENTADEBEIVA, @COMENTARIOD, " & vbCrLf & _
                  " @IMPORTEDEBE, 0) " & vbCrLf & _
                  " FETCH NEXT FROM CURSORMOVIASIENTODETPORIVA INTO @CUENTADEBEIVA, @IMPORTEDEBE " & vbCrLf & _
                  " END " & vbCrLf & _
                  " CLOSE CURSORMOVIASIENTODETPORIVA " & vbCrLf & _
                  " DEALLOCATE CURSORMOVIASIENTODETPORIVA " & vbCrLf & _
                  " /*HABER EXENTA + GRAVADA*/ " & vbCrLf & _
                  " DECLARE CURSORMOVIASIENTODETHABER CURSOR  FOR " & vbCrLf & _
                  " SELECT  CL.CODPLANCUENTA AS CUENTAHABERVENTA, " & vbCrLf & _
                  " ISNULL((SELECT SUM(((DDE.PRECIOBRUTO * DDE.CANTIDADDEVUELTA * DE.COTIZACION1 )-(DDE.PRECIOBRUTO * DDE.CANTIDADDEVUELTA * DE.COTIZACION1 * DDE.[DESC] / 100))) " & vbCrLf & _
                  " FROM DEVOLUCION DE, DEVOLUCIONDETALLE DDE, PRODUCTOS PP, CLIENTES CLL, TIPOCOMPROBANTE TT, SUCURSAL SS " & vbCrLf & _
                  " WHERE DE.CODDEVOLUCION = DDE.CODDEVOLUCION " & vbCrLf & _
                  " AND CLL.CODPLANCUENTA = CL.CODPLANCUENTA " & vbCrLf & _
                  " AND DE.FECHADEVOLUCION = D.FECHADEVOLUCION " & vbCrLf & _
                  " AND DDE.CODPRODUCTO = PP.CODPRODUCTO " & vbCrLf & _
                  " AND DE.CODCLIENTE = CLL.CODCLIENTE " & vbCrLf & _
                  " AND DE.CODSUCURSAL = SS.CODSUCURSAL " & vbCrLf & _
                  " AND DE.CODCOMPROBANTE = TT.CODCOMPROBANTE " & vbCrLf & _
                  " AND DE.CODEMPRESA = @EMPRESA " & vbCrLf & _
                  " AND CLL.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                  " AND TT.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                  " AND PP.CUENTAMERCADERIA IS NOT NULL " & vbCrLf & _
                  " AND PP.CUENTACOSTO IS NOT NULL " & vbCrLf & _
                  " AND (SELECT COUNT(M.CODDEVOLUCION) " & vbCrLf & _
                  " FROM MOVIASIENTOMOVI M WHERE M.CODDEVOLUCION = DE.CODDEVOLUCION) = 0 " & vbCrLf & _
                  " " & CStr(condicionSucursal) & " " & vbCrLf & _
                  " AND DDE.IVA = 0 ), 0) AS IMPORTEEXENTA, " & vbCrLf & _
                  " ISNULL((SELECT SUM(((DDE.PRECIOBRUTO * DDE.CANTIDADDEVUELTA * DE.COTIZACION1 )-(DDE.PRECIOBRUTO * DDE.CANTIDADDEVUELTA * DE.COTIZACION1 * DDE.[DESC] / 100))) " & vbCrLf & _
                  " FROM DEVOLUCION DE, DEVOLUCIONDETALLE DDE, IVA I, PRODUCTOS PP, CLIENTES CLL, TIPOCOMPROBANTE TT, SUCURSAL SS " & vbCrLf & _
                  " WHERE DE.CODDEVOLUCION = DDE.CODDEVOLUCION " & vbCrLf & _
                  " AND CLL.CODPLANCUENTA = CL.CODPLANCUENTA " & vbCrLf & _
                  " AND DE.FECHADEVOLUCION = D.FECHADEVOLUCION " & vbCrLf & _
                  " AND DDE.CODPRODUCTO = PP.CODPRODUCTO " & vbCrLf & _
                  " AND DE.CODCLIENTE = CLL.CODCLIENTE " & vbCrLf & _
                  " AND DE.CODSUCURSAL = SS.CODSUCURSAL " & vbCrLf & _
                  " AND DE.CODCOMPROBANTE = TT.CODCOMPROBANTE " & vbCrLf & _
                  " AND DE.CODEMPRESA = @EMPRESA " & vbCrLf & _
                  " AND CLL.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                  " AND TT.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                  " AND PP.CUENTAMERCADERIA IS NOT NULL " & vbCrLf & _
                  " AND PP.CUENTACOSTO IS NOT NULL " & vbCrLf & _
                  " AND (SELECT COUNT(M.CODDEVOLUCION) " & vbCrLf & _
                  " FROM MOVIASIENTOMOVI M WHERE M.CODDEVOLUCION = DE.CODDEVOLUCION) = 0 " & vbCrLf & _
                  " " & CStr(condicionSucursal) & " " & vbCrLf & _
                  " AND DDE.IVA <> 0 AND DDE.IVA = I.PORCENTAJEIVA AND I.CODEMPRESA = @EMPRESA ), 0) AS IMPORTEGRAVADA " & vbCrLf & _
                  " FROM DEVOLUCION D, DEVOLUCIONDETALLE DD, PRODUCTOS P, CLIENTES CL, TIPOCOMPROBANTE T, SUCURSAL S " & vbCrLf & _
                  " WHERE D.CODDEVOLUCION = DD.CODDEVOLUCION " & vbCrLf & _
                  " AND DD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                  " AND D.CODCLIENTE = CL.CODCLIENTE " & vbCrLf & _
                  " AND D.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
                  " AND D.CODCOMPROBANTE = T.CODCOMPROBANTE " & vbCrLf & _
                  " AND D.CODEMPRESA = @EMPRESA " & vbCrLf & _
                  " AND CL.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                  " AND T.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                  " AND P.CUENTAMERCADERIA IS NOT NULL " & vbCrLf & _
                  " AND P.CUENTACOSTO IS NOT NULL " & vbCrLf & _
                  " AND (SELECT COUNT(M.CODDEVOLUCION) " & vbCrLf & _
                  " FROM MOVIASIENTOMOVI M WHERE M.CODDEVOLUCION = D.CODDEVOLUCION) = 0 " & vbCrLf & _
                  " AND D.FECHADEVOLUCION = @FECHADEVOLUCION " & vbCrLf & _
                  " " & CStr(condicionSuc) & " " & vbCrLf & _
                  " GROUP BY D.FECHADEVOLUCION, CL.CODPLANCUENTA " & vbCrLf & _
                  " OPEN CURSORMOVIASIENTODETHABER " & vbCrLf & _
                  " FETCH NEXT FROM CURSORMOVIASIENTODETHABER INTO @CUENTAHABERVENTA,@IMPORTEEXENTA, @IMPORTEGRAVADA " & vbCrLf & _
                  " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " SET @COMENTARIOH = 'Devolución de Mercadería del ' + CONVERT(VARCHAR(10),@FECHADEVOLUCION,103) " & vbCrLf & _
                  " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf & _
                  " SET @IMPORTEHABER = @IMPORTEEXENTA + @IMPORTEGRAVADA " & vbCrLf & _
                  " /*MOVIASIENTODET*/ " & vbCrLf & _
                  " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, " & vbCrLf & _
                  " COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf & _
                  " VALUES ( @CODDETASIENTO, @CODASIENTO, @CUENTAHABERVENTA, @COMENTARIOH, " & vbCrLf & _
                  " 0, @IMPORTEHABER) " & vbCrLf & _
                  " FETCH NEXT FROM CURSORMOVIASIENTODETHABER INTO @CUENTAHABERVENTA,@IMPORTEEXENTA, @IMPORTEGRAVADA " & vbCrLf & _
                  " END " & vbCrLf & _
                  " CLOSE CURSORMOVIASIENTODETHABER " & vbCrLf & _
                  " DEALLOCATE CURSORMOVIASIENTODETHABER " & vbCrLf & _
                  " DECLARE @MOVI TABLE( " & vbCrLf & _
                  " CODDEVOLUCION NUMERIC(18), " & vbCrLf & _
                  " CODASIENTO NUMERIC(18)) " & vbCrLf & _
                  " DELETE FROM @MOVI " & vbCrLf & _
                  " /* TABLA PARA MOVIASIENTOMOVI*/ " & vbCrLf & _
                  " INSERT INTO @MOVI " & vbCrLf & _
                  " SELECT D.CODDEVOLUCION, @CODASIENTO " & vbCrLf & _
                  " FROM DEVOLUCION D, SUCURSAL S, CLIENTES CL, DEVOLUCIONDETALLE DD, PRODUCTOS P, TIPOCOMPROBANTE T " & vbCrLf & _
                  " WHERE D.CODCLIENTE = CL.CODCLIENTE " & vbCrLf & _
                  " AND D.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
                  " AND D.CODDEVOLUCION = DD.CODDEVOLUCION " & vbCrLf & _
                  " AND D.CODCOMPROBANTE = T.CODCOMPROBANTE " & vbCrLf & _
                  " AND DD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                  " AND D.CODEMPRESA = @EMPRESA " & vbCrLf & _
                  " AND CL.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                  " AND T.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                  " AND P.CUENTAMERCADERIA IS NOT NULL " & vbCrLf & _
                  " AND P.CUENTACOSTO IS NOT NULL " & vbCrLf & _
                  " AND (SELECT COUNT(M.CODDEVOLUCION) " & vbCrLf & _
                  " FROM MOVIASIENTOMOVI M WHERE M.CODDEVOLUCION = D.CODDEVOLUCION) = 0 " & vbCrLf & _
                  " AND D.FECHADEVOLUCION = @FECHADEVOLUCION " & vbCrLf & _
                  " " & CStr(condicionSuc) & " " & vbCrLf & _
                  " GROUP BY D.CODDEVOLUCION, D.NUMDEVOLUCION " & vbCrLf & _
                  " ORDER BY D.CODDEVOLUCION, D.NUMDEVOLUCION " & vbCrLf & _
                  " DECLARE @AUX INT " & vbCrLf & _
                  " SET @AUX = 0 " & vbCrLf & _
                  " /*ASIENTO DE COSTOS*/ " & vbCrLf & _
                  " SET @CODDETASIENTO = 0 " & vbCrLf & _
                  " /*DATOS TABLA2*/ " & vbCrLf & _
                  " DECLARE @CUENTACOSTOPROMEDIO NUMERIC(25) " & vbCrLf & _
                  " DECLARE @COSTOPROMEDIO NUMERIC(18,5) " & vbCrLf & _
                  " DECLARE @TABLA2 TABLE( " & vbCrLf & _
                  " CODDEVOLUCION NUMERIC(18), " & vbCrLf & _
                  " FECHADEVOLUCION DATETIME, " & vbCrLf & _
                  " CUENTADEBE NUMERIC(25), " & vbCrLf & _
                  " COSTOPROMEDIO NUMERIC(18,5)) " & vbCrLf & _
                  " /*DEBE COSTO PARTE 1*/ " & vbCrLf & _
                  " DECLARE CURSORCOSTOPROMEDIO CURSOR  FOR " & vbCrLf & _
                  " SELECT MAX(P.CUENTAMERCADERIA) AS CUENTADEBE, " & vbCrLf & _
                  " SUM(DD.COSTOPROMEDIO * DD.CANTIDADDEVUELTA * D.COTIZACION1) AS COSTOPP " & vbCrLf & _
                  " FROM DEVOLUCIONDETALLE DD, DEVOLUCION D, PRODUCTOS P, CLIENTES CL, TIPOCOMPROBANTE T, SUCURSAL S " & vbCrLf & _
                  " WHERE D.CODDEVOLUCION = DD.CODDEVOLUCION " & vbCrLf & _
                  " AND DD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                  " AND DD.COSTOPROMEDIO > 0 " & vbCrLf & _
                  " AND D.CODCLIENTE = CL.CODCLIENTE " & vbCrLf & _
                  " AND D.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
                  " AND D.CODCOMPROBANTE = T.CODCOMPROBANTE " & vbCrLf & _
                  " AND D.CODEMPRESA = @EMPRESA " & vbCrLf & _
                  " AND CL.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                  " AND T.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                  " AND P.CUENTAMERCADERIA IS NOT NULL " & vbCrLf & _
                  " AND P.CUENTACOSTO IS NOT NULL " & vbCrLf & _
                  " AND (SELECT COUNT(M.CODDEVOLUCION) " & vbCrLf & _
                  " FROM MOVIASIENTOMOVI M WHERE M.CODDEVOLUCION = D.CODDEVOLUCION) = 0 " & vbCrLf & _
                  " AND D.FECHADEVOLUCION = @FECHADEVOLUCION " & vbCrLf & _
                  " " & CStr(condicionSuc) & " " & vbCrLf & _
                  " GROUP BY D.FECHADEVOLUCION, DD.CODPRODUCTO " & vbCrLf & _
                  " OPEN CURSORCOSTOPROMEDIO " & vbCrLf & _
                  " FETCH NEXT FROM CURSORCOSTOPROMEDIO INTO @CUENTACOSTOPROMEDIO, @COSTOPROMEDIO " & vbCrLf & _
                  " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " /*TABLA2*/ " & vbCrLf & _
                  " IF @COSTOPROMEDIO > 0 " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " IF @AUX = 0 " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " SET @CODASIENTO = @CODASIENTO + 1 " & vbCrLf & _
                  " SET @NUMMOVIMIENTO = @NUMMOVIMIENTO + 1 " & vbCrLf & _
                  " /*MOVIASIENTO*/ " & vbCrLf & _
                  " INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, " & vbCrLf & _
                  " CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2) " & vbCrLf & _
                  " VALUES(@CODASIENTO,@CODSUCURSAL,@CODSISTEMAS, @CODMODULO, @USUARIO,@EMPRESA, " & vbCrLf & _
                  " @CENTROCOSTO, @NUMMOVIMIENTO,GETDATE(),@MONEDAPRINCIPAL,@FECHADEVOLUCION,@COTIZACION1P,@COTIZACION2P) " & vbCrLf & _
                  " /* TABLA PARA MOVIASIENTOMOVI*/ " & vbCrLf & _
                  " INSERT INTO @MOVI " & vbCrLf & _
                  " SELECT D.CODDEVOLUCION, @CODASIENTO " & vbCrLf & _
                  " FROM DEVOLUCION D, SUCURSAL S, CLIENTES CL, DEVOLUCIONDETALLE DD, PRODUCTOS P, TIPOCOMPROBANTE T " & vbCrLf & _
                  " WHERE D.CODCLIENTE = CL.CODCLIENTE " & vbCrLf & _
                  " AND D.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
                  " AND D.CODDEVOLUCION = DD.CODDEVOLUCION " & vbCrLf & _
                  " AND D.CODCOMPROBANTE = T.CODCOMPROBANTE " & vbCrLf & _
                  " AND DD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                  " AND D.CODEMPRESA = @EMPRESA " & vbCrLf & _
                  " AND CL.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                  " AND T.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                  " AND P.CUENTAMERCADERIA IS NOT NULL " & vbCrLf & _
                  " AND P.CUENTACOSTO IS NOT NULL " & vbCrLf & _
                  " AND (SELECT COUNT(M.CODDEVOLUCION) " & vbCrLf & _
                  " FROM MOVIASIENTOMOVI M WHERE M.CODDEVOLUCION = D.CODDEVOLUCION) = 0 " & vbCrLf & _
                  " AND D.FECHADEVOLUCION = @FECHADEVOLUCION " & vbCrLf & _
                  " " & CStr(condicionSuc) & " " & vbCrLf & _
                  " GROUP BY D.CODDEVOLUCION, D.NUMDEVOLUCION " & vbCrLf & _
                  " ORDER BY D.NUMDEVOLUCION " & vbCrLf & _
                  " SET @AUX = 1 " & vbCrLf & _
                  " END " & vbCrLf & _
                  " INSERT @TABLA2(CODDEVOLUCION, FECHADEVOLUCION, CUENTADEBE, COSTOPROMEDIO) " & vbCrLf & _
                  " VALUES(@CODDEVOLUCION, @FECHADEVOLUCION, @CUENTACOSTOPROMEDIO, @COSTOPROMEDIO) " & vbCrLf & _
                  " END " & vbCrLf & _
                  " FETCH NEXT FROM CURSORCOSTOPROMEDIO INTO @CUENTACOSTOPROMEDIO, @COSTOPROMEDIO " & vbCrLf & _
                  " END " & vbCrLf & _
                  " CLOSE CURSORCOSTOPROMEDIO " & vbCrLf & _
                  " DEALLOCATE CURSORCOSTOPROMEDIO " & vbCrLf & _
                  " /*DEBE COSTO PARTE 2*/ " & vbCrLf & _
                  " DECLARE CURSORMOVIASIENTODETDEBECOSTO CURSOR  FOR " & vbCrLf & _
                  " SELECT MAX(CUENTADEBE) AS CUENTADEBE, " & vbCrLf & _
                  " SUM(ROUND((COSTOPROMEDIO),@CANDECIMALES)) AS  IMPORTEDEBE " & vbCrLf & _
                  " FROM @TABLA2 " & vbCrLf & _
                  " WHERE COSTOPROMEDIO > 0 " & vbCrLf & _
                  " AND FECHADEVOLUCION = @FECHADEVOLUCION " & vbCrLf & _
                  " GROUP BY CUENTADEBE " & vbCrLf & _
                  " OPEN CURSORMOVIASIENTODETDEBECOSTO " & vbCrLf & _
                  " FETCH NEXT FROM CURSORMOVIASIENTODETDEBECOSTO INTO @CUENTADEBEVENTA,@IMPORTEDEBE " & vbCrLf & _
                  " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " SET @COMENTARIOD = 'Devolución de Mercadería del ' + CONVERT(VARCHAR(10),@FECHADEVOLUCION,103) " & vbCrLf & _
                  " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf & _
                  " /*MOVIASIENTO*/ " & vbCrLf & _
                  " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, " & vbCrLf & _
                  " COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf & _
                  " VALUES ( @CODDETASIENTO, @CODASIENTO, @CUENTADEBEVENTA, @COMENTARIOD, " & vbCrLf & _
                  " @IMPORTEDEBE, 0) " & vbCrLf & _
                  " FETCH NEXT FROM CURSORMOVIASIENTODETDEBECOSTO INTO @CUENTADEBEVENTA,@IMPORTEDEBE " & vbCrLf & _
                  " END " & vbCrLf & _
                  " CLOSE CURSORMOVIASIENTODETDEBECOSTO " & vbCrLf & _
                  " DEALLOCATE CURSORMOVIASIENTODETDEBECOSTO " & vbCrLf & _
                  " /*DATOS TABLA3*/ " & vbCrLf & _
                  " DECLARE @TABLA3 TABLE( " & vbCrLf & _
                  " CODDEVOLUCION NUMERIC(18), " & vbCrLf & _
                  " FECHADEVOLUCION DATETIME, " & vbCrLf & _
                  " CUENTAHABER NUMERIC(25), " & vbCrLf & _
                  " COSTOPROMEDIO NUMERIC(18,5)) " & vbCrLf & _
                  " /*HABER COSTO PARTE 1*/ " & vbCrLf & _
                  " DECLARE CURSORCOSTOPROMEDIOH CURSOR  FOR " & vbCrLf & _
                  " SELECT MAX(P.CUENTACOSTO) AS CUENTAHABER, " & vbCrLf & _
                  " SUM(DD.COSTOPROMEDIO * DD.CANTIDADDEVUELTA * D.COTIZACION1) AS COSTOPP " & vbCrLf & _
                  " FROM DEVOLUCIONDETALLE DD, DEVOLUCION D, PRODUCTOS P, CLIENTES CL, TIPOCOMPROBANTE T, SUCURSAL S " & vbCrLf & _
                  " WHERE D.CODDEVOLUCION = DD.CODDEVOLUCION " & vbCrLf & _
                  " AND DD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                  " AND DD.COSTOPROMEDIO > 0 " & vbCrLf & _
                  " AND D.CODCLIENTE = CL.CODCLIENTE " & vbCrLf & _
                  " AND D.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
                  " AND D.CODCOMPROBANTE = T.CODCOMPROBANTE " & vbCrLf & _
                  " AND D.CODEMPRESA = @EMPRESA " & vbCrLf & _
                  " AND CL.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                  " AND T.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                  " AND P.CUENTAMERCADERIA IS NOT NULL " & vbCrLf & _
                  " AND P.CUENTACOSTO IS NOT NULL " & vbCrLf & _
                  " AND (SELECT COUNT(M.CODDEVOLUCION) " & vbCrLf & _
                  " FROM MOVIASIENTOMOVI M WHERE M.CODDEVOLUCION = D.CODDEVOLUCION) = 0 " & vbCrLf & _
                  " AND D.FECHADEVOLUCION = @FECHADEVOLUCION " & vbCrLf & _
                  " " & CStr(condicionSuc) & "  " & vbCrLf & _
                  " GROUP BY D.FECHADEVOLUCION, DD.CODPRODUCTO " & vbCrLf & _
                  " OPEN CURSORCOSTOPROMEDIOH " & vbCrLf & _
                  " FETCH NEXT FROM CURSORCOSTOPROMEDIOH INTO @CUENTACOSTOPROMEDIO, @COSTOPROMEDIO " & vbCrLf & _
                  " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " /*TABLA3*/ " & vbCrLf & _
                  " IF @COSTOPROMEDIO > 0 " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " INSERT @TABLA3(CODDEVOLUCION, FECHADEVOLUCION, CUENTAHABER, COSTOPROMEDIO) " & vbCrLf & _
                  " VALUES(@CODDEVOLUCION, @FECHADEVOLUCION, @CUENTACOSTOPROMEDIO, @COSTOPROMEDIO) " & vbCrLf & _
                  " END " & vbCrLf & _
                  " FETCH NEXT FROM CURSORCOSTOPROMEDIOH INTO @CUENTACOSTOPROMEDIO, @COSTOPROMEDIO " & vbCrLf & _
                  " END " & vbCrLf & _
                  " CLOSE CURSORCOSTOPROMEDIOH " & vbCrLf & _
                  " DEALLOCATE CURSORCOSTOPROMEDIOH " & vbCrLf & _
                  " /*HABER COSTO PARTE 2*/ " & vbCrLf & _
                  " DECLARE CURSORMOVIASIENTODETHABERCOSTO CURSOR  FOR " & vbCrLf & _
                  " SELECT MAX(CUENTAHABER) AS CUENTAHABER, " & vbCrLf & _
                  " SUM(ROUND((COSTOPROMEDIO),@CANDECIMALES)) AS  IMPORTEHABER " & vbCrLf & _
                  " FROM @TABLA3 " & vbCrLf & _
                  " WHERE COSTOPROMEDIO > 0 " & vbCrLf & _
                  " AND FECHADEVOLUCION = @FECHADEVOLUCION " & vbCrLf & _
                  " GROUP BY CUENTAHABER " & vbCrLf & _
                  " OPEN CURSORMOVIASIENTODETHABERCOSTO " & vbCrLf & _
                  " FETCH NEXT FROM CURSORMOVIASIENTODETHABERCOSTO INTO @CUENTAHABERVENTA, @IMPORTEHABER " & vbCrLf & _
                  " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " SET @COMENTARIOH = 'Devolución de Mercadería del ' + CONVERT(VARCHAR(10),@FECHADEVOLUCION,103) " & vbCrLf & _
                  " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf & _
                  " /*MOVIASIENTO*/ " & vbCrLf & _
                  " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, " & vbCrLf & _
                  " COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf & _
                  " VALUES ( @CODDETASIENTO, @CODASIENTO, @CUENTAHABERVENTA, @COMENTARIOH, " & vbCrLf & _
                  " 0, @IMPORTEHABER) " & vbCrLf & _
                  " FETCH NEXT FROM CURSORMOVIASIENTODETHABERCOSTO INTO @CUENTAHABERVENTA, @IMPORTEHABER " & vbCrLf & _
                  " END " & vbCrLf & _
                  " CLOSE CURSORMOVIASIENTODETHABERCOSTO " & vbCrLf & _
                  " DEALLOCATE CURSORMOVIASIENTODETHABERCOSTO " & vbCrLf & _
                  " /*MOVIASIENTOMOVI*/ " & vbCrLf & _
                  " DECLARE CURSORMOVIASIENTOMOVI CURSOR  FOR " & vbCrLf & _
                  " SELECT CODDEVOLUCION, CODASIENTO FROM @MOVI " & vbCrLf & _
                  " OPEN CURSORMOVIASIENTOMOVI " & vbCrLf & _
                  " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODDEV, @CODASI " & vbCrLf & _
                  " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " INSERT INTO MOVIASIENTOMOVI(CODDEVOLUCION, CODASIENTO) " & vbCrLf & _
                  " VALUES(@CODDEV, @CODASI) " & vbCrLf & _
                  " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODDEV, @CODASI " & vbCrLf & _
                  " END " & vbCrLf & _
                  " CLOSE CURSORMOVIASIENTOMOVI " & vbCrLf & _
                  " DEALLOCATE CURSORMOVIASIENTOMOVI " & vbCrLf & _
                  " SET @CODASIENTO = @CODASIENTO + 1 " & vbCrLf & _
                  " FETCH NEXT FROM CURSORDEVOLUCION  INTO @CODDEVOLUCION,@NUMDEVOLUCION,@CODMONEDA,@CODSUCURSAL, " & vbCrLf & _
                  " @CODUSUARIO,@CODEMPRESA,@CODCLIENTE,@CODCOMPROBANTE, @FECHADEVOLUCION,@CUENTAHABERVENTA, " & vbCrLf & _
                  " @CUENTADEBEVENTA,@CUENTAVENTA,@IMPORTEEXENTA,@IMPORTEGRAVADA,@IMPORTEIVA,@COTIZACION1, " & vbCrLf & _
                  " @COTIZACION2 " & vbCrLf & _
                  " SET @NUMMOVIMIENTO = @NUMMOVIMIENTO + 1 " & vbCrLf & _
                  " END " & vbCrLf & _
                  " CLOSE CURSORDEVOLUCION " & vbCrLf & _
                  " DEALLOCATE CURSORDEVOLUCION " & vbCrLf & _
                  " SELECT @CONTADOR AS CONTADOR "
        End If
        ' Only the database work is guarded from here on. A failure in the quote lookup, the
        ' string conversions or the building of sql above reaches the caller as an exception, not
        ' as one of the messages this method returns. The outer Finally makes sure ser.Cerrar(cnn)
        ' runs whether this block returns msj, returns the error text or throws.
        Try
            ' A new BD.ABD is created on every call and kept in the ser field. It supplies the
            ' connection through Abrir and takes it back through Cerrar in the outer Finally, so
            ' ser must keep this instance until that Finally has run.
            ser = New BD.ABD
            ' The SqlConnection created here is replaced on the next line by the connection that
            ' ser.Abrir returns, and it is never opened. If Abrir throws, cnn still refers to this
            ' unopened object, and that object is what ser.Cerrar receives in the Finally.
            cnn = New SqlConnection
            ' BeginTransaction on the next line needs an open connection, so Abrir must return one
            ' that is already open. SqlConnection.BeginTransaction throws
            ' InvalidOperationException on a closed connection. The outer Catch turns that
            ' exception into the error message.
            cnn = ser.Abrir
            ' Snapshot isolation works only when the database allows it; otherwise the batch fails
            ' and the catch below rolls back. The transaction name is the one passed to Rollback.
            myTrans = cnn.BeginTransaction(IsolationLevel.Snapshot, "IntegracionVentasDevol")
            ' cmd is a field that is reused across calls. Its Connection, Transaction and
            ' CommandText are all reassigned here, so nothing carries over from an earlier call
            ' except other settings the object may still hold.
            cmd.Connection = cnn
            ' SqlClient requires a command that runs on a connection with a pending local
            ' transaction to have that transaction assigned. Without this line ExecuteReader
            ' throws InvalidOperationException, and none of the batch's inserts would run.
            cmd.Transaction = myTrans
            ' The net amount of each line is PRECIOBRUTO × CANTIDADDEVUELTA × the return's
            ' COTIZACION1, less DESC percent. Taxed lines are divided by the IVA row's
            ' COHEFICIENTE, and only debit figures pass through ROUND(..., @CANDECIMALES).
            ' Example: price 121, quantity 2, quote 1, DESC 10, IVA 21 and a COHEFICIENTE of 1.21.
            ' The net is 242 − 24.2 = 217.8, the sales debit is 217.8 / 1.21 = 180, and the tax
            ' debit is 180 × 21 / 100 = 37.8. The client credit is the unrounded, undivided 217.8.
            ' Exempt lines (IVA 0) are not divided.
            cmd.CommandText = sql
            ' CommandTimeout is in seconds, so 300000 allows about 83 hours for the batch.
            cmd.CommandTimeout = 300000
            ' The whole batch runs here inside the transaction. Entry numbers come from MAX over
            ' all of MOVIASIENTO, with no company filter, read once before the loop. Example with
            ' MAX(CODASIENTO) 40 and MAX(NUMMOVIMIENTO) 12: a first return with cost data gets
            ' sales entry 41/13 and cost entry 42/14, and the counters then move to 43/15. A next
            ' return without cost data gets 43/15 and leaves the counters at 44/16. CODDETASIENTO
            ' restarts at 1 in every entry.
            dr = cmd.ExecuteReader
            ' msj starts empty and is returned only after one of the three branches below has
            ' given it its text.
            Dim msj As String = ""
            ' This inner Try makes sure the reader is closed on every path, whether contador is
            ' read or the read fails. That happens before the commit below, and before the outer
            ' Catch runs the rollback.
            Try
                ' The batch's only result set is the final SELECT @CONTADOR. The INSERTs, FETCHes
                ' and variable assignments do not return rows.
                dr.Read()
                ' @CONTADOR is declared NUMERIC(18) in the batch, so the reader returns it as a
                ' Decimal, and it is converted implicitly to the Long contador. Once the batch
                ' reaches its final SELECT, that SELECT yields exactly one row even when the
                ' cursor loop never ran. Read then returns True, and the value is 0.
                contador = dr("CONTADOR")
            Catch ex As Exception
                ' MsgBox shows the full exception text, stack trace included, and blocks until the
                ' user closes it. The transaction stays open while the box is shown.
                MsgBox(ex.ToString)
                ' Throw with no argument rethrows the same exception and keeps its stack. The
                ' Finally below closes the reader first. Then the outer Catch shows a second
                ' message box, rolls back and returns the error text instead of letting the
                ' exception leave the method.
                Throw
            Finally
                ' The reader must be closed before Commit, because SqlClient will not commit while
                ' a reader is still open on the connection.
                dr.Close()
            End Try

            ' Zero means the outer cursor found no unposted return. Nothing was inserted, and the
            ' empty transaction is still committed.
            If contador = 0 Then
                ' The text tells the user there are no vouchers to integrate. It also appears when
                ' condiciones excludes every return, even if other unposted returns exist for the
                ' company.
                msj = "No existen comprobantes para la integración!"
            Else
                ' Only the detailed mode reports the number, because there it counts documents. In
                ' the daily mode it counts days.
                If detalleDevolucion = True Then
                    ' In the detailed mode each counted return gets its own sales entry and link
                    ' row. It gets a second entry and link row when at least one of its products
                    ' has COSTOPROMEDIO above zero. Cost lines sum COSTOPROMEDIO ×
                    ' CANTIDADDEVUELTA × COTIZACION1 per product; for example cost 30 × 2 × 1
                    ' gives 60. They debit CUENTAMERCADERIA and credit CUENTACOSTO, grouped by
                    ' account. @TABLA2 and @TABLA3 are declared inside the WHILE, but a T-SQL
                    ' table variable lives for the whole batch and is not emptied on each pass.
                    ' For that reason the cost cursors read only rows of the current
                    ' @CODDEVOLUCION.
                    msj = "Se han Integrado " & CStr(contador) & " Comprobantes..."
                Else
                    ' In the daily mode each counted day gets one sales entry built from every
                    ' eligible return of that date. Its debit lines are grouped by voucher account
                    ' and its credit lines by client account. Link rows are first collected in
                    ' @MOVI, pointing to the sales entry and, when there is cost data, also to the
                    ' cost entry. They are written to MOVIASIENTOMOVI only at the end of the pass,
                    ' because every per-day query still filters for returns that have no such row.
                    ' @MOVI is emptied at each pass, while @TABLA2 and @TABLA3 are not and are
                    ' filtered by FECHADEVOLUCION instead.
                    msj = "Registros Generados..."
                End If
            End If
            ' Commit runs only after the reader has been closed and the message has been chosen.
            myTrans.Commit()
            ' Commit has already run when this Return executes, so the caller gets msj only after
            ' the entries are committed. The outer Finally still runs ser.Cerrar(cnn) before the
            ' value reaches the caller. If Commit fails, this line is skipped and control goes to
            ' the outer Catch.
            Return msj
        Catch ex As Exception
            ' Any exception inside the outer Try ends up here: a failed BeginTransaction, a
            ' SqlException from the batch, a read failure rethrown by the inner Catch, or a failed
            ' Commit. The user first sees the exception text. The method then rolls back if it can
            ' and returns the error message instead of throwing.
            MsgBox(ex.ToString)
            ' The rollback has its own Try so that a SqlException from Rollback does not replace
            ' the original error. Any other exception type thrown by Rollback is not caught here;
            ' it leaves the method after the outer Finally has run.
            Try
                ' The rollback names the transaction given to BeginTransaction.
                If myTrans IsNot Nothing AndAlso myTrans.Connection IsNot Nothing Then
                    ' SqlTransaction.Connection returns Nothing once the transaction has been
                    ' committed, rolled back or ended by the server, so in those cases this check
                    ' skips Rollback. myTrans is a field, so a failure before BeginTransaction
                    ' assigned it leaves a finished transaction from an earlier call, or Nothing,
                    ' in it. The check covers that case as well.
                    myTrans.Rollback("IntegracionVentasDevol")
                End If
            Catch ex1 As SqlException
                ' Only a SqlException from the rollback is absorbed here. The same message is
                ' returned whether or not the connection still exists.
                If myTrans.Connection IsNot Nothing Then
                    ' Returning from inside this Catch still runs the inner and the outer Finally,
                    ' so the connection is handed back to ser.Cerrar before the caller gets the
                    ' text.
                    Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                End If
            Finally
            End Try
            ' Reached after a successful rollback. The caller gets the same text as when the
            ' rollback itself fails.
            Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
        Finally
            ' This runs on every path, including the Return statements above, so the connection is
            ' handed back to ser.Cerrar each time.
            ser.Cerrar(cnn)
        End Try
    End Function

#End Region
End Class

End Namespace
