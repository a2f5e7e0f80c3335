Imports System.Data.SqlClient

Namespace WelriTix
Partial Public Class IntegracionContable
    ''' <summary>
    ''' Builds one T-SQL batch that turns sales returns with no MOVIASIENTOMOVI link yet into
    ''' journal entries (MOVIASIENTO headers and MOVIASIENTODET lines). It runs that batch inside
    ''' one transaction and returns a message for the user. The batch posts either one entry per
    ''' return or one per return date, depending on detalleDevolucion. Its final SELECT reports how
    ''' many returns or dates it processed. The company, user, amount decimals and main currency
    ''' come in as parameters. cenCosto and the condition fragments spliced into the SQL are read
    ''' from class members, which must be set before the call.
    ''' </summary>
    Public Function DevolucionesVentas(ByVal codEmpresa As Long, ByVal codUsuario As Long, ByVal candecimalesimporte As Integer, ByVal codMonedaPrincipal As Long, ByVal fecha_asiento As Date) As String
        ' Receives the CONTADOR value read back from the batch: the number of returns processed in
        ' detail mode, or the number of distinct return dates in summary mode. Zero means the main
        ' cursor found nothing and nothing was written.
        Dim cont As Long

        dt = New DataTable
        ' Fetches the main currency's rates for the current date (Now), not for any return's date.
        ' These rates only fill the COTIZACION1/COTIZACION2 columns of the MOVIASIENTO headers.
        ' Line amounts inside the SQL are converted with each return's own COTIZACION1 instead.
        dt = sentFuncion.Moneda_Cotizacion(codEmpresa, codMonedaPrincipal, Now.ToShortDateString).Tables("Table")

        ' Only the first row of the "Table" result is read. If the lookup returns no rows, this
        ' indexing throws before the Try below, so the error reaches the caller with no message
        ' box and no transaction started.
        cotizacion1 = dt.Rows(0)("Cotizacion1venta")
        ' Removing every dot first and then turning the comma into a dot converts text written
        ' with dot thousands and comma decimals into a literal T-SQL can parse: "1.234,56" becomes
        ' "1234,56" and then "1234.56". The order matters, because doing the comma first would let
        ' the dot removal delete the decimal point just created.
        cotizacion1 = cotizacion1.Replace(".", "")
        ' The result is spliced unquoted into SET @COTIZACION1P. After these two steps it must
        ' therefore read as a numeric literal, or executing the batch fails and the Catch below
        ' rolls back.
        cotizacion1 = cotizacion1.Replace(",", ".")

        ' The second rate gets the same conversion and fills @COTIZACION2P. Every MOVIASIENTO
        ' header the batch writes carries both values, together with @MONEDAPRINCIPAL as
        ' CODMONEDA, cenCosto as CODCENTRO, codUsuario as CODUSUARIO and the return's
        ' FECHADEVOLUCION as FECHAASIENTO.
        cotizacion2 = dt.Rows(0)("Cotizacion2venta")
        cotizacion2 = cotizacion2.Replace(".", "")
        cotizacion2 = cotizacion2.Replace(",", ".")

        Dim codSistema As Long
        codSistema = sentFuncion.Validar_Tabla("CODSISTEMAS", "SISTEMAS", "NUMSISTEMAS", 3, codEmpresa)
        ' Each branch below builds a single T-SQL batch, and in T-SQL variables and table
        ' variables declared inside the cursor loops are scoped to the whole batch. Re-running a
        ' DECLARE on a later pass does not empty a table variable. The cost steps therefore read
        ' @TABLA2 and @TABLA3 only for the current return (detail) or date (summary), and summary
        ' mode empties @MOVI with a DELETE each pass. @AUX, by contrast, is reset with SET on
        ' every pass, so each return or date gets at most one cost header.
        Sql = ""

        ' detalleDevolucion chooses the batch. Both batches use one eligibility rule: client,
        ' voucher-type, product merchandise and product cost accounts all set, and no
        ' MOVIASIENTOMOVI link. Both write a sales entry that debits the voucher-type account and
        ' VAT accounts against a credit to the client account. When some product has a positive
        ' COSTOPROMEDIO, they add a cost entry that debits CUENTAMERCADERIA and credits
        ' CUENTACOSTO with COSTOPROMEDIO × CANTIDADDEVUELTA × the return's COTIZACION1, rounded
        ' per product and summed per account. The detail batch makes these entries per return; the
        ' summary batch makes them per return date.
        If detalleDevolucion = True Then
            ' Detail mode: the STATIC cursor yields one row per return (GROUP BY D.CODDEVOLUCION),
            ' ordered by date and voucher. Being static, it reads a snapshot, so the
            ' MOVIASIENTOMOVI links inserted inside the loop don't alter its rows. A return
            ' qualifies when at least one of its detail lines joins to a product with both
            ' accounts set, and the MAX columns are computed over those lines only. condiciones is
            ' pasted after the last WHERE condition, so it must be a fragment that continues that
            ' clause. @CODASIENTO and @NUMMOVIMIENTO start at MAX+1 over MOVIASIENTO and then
            ' advance locally.
            Sql = " DECLARE @CODDEVOLUCION NUMERIC(18),@NUMDEVOLUCION VARCHAR(10),@CODMONEDA NUMERIC(18) " & _
                  " DECLARE @CODSUCURSAL NUMERIC(5),@CODUSUARIO NUMERIC(5),@CODEMPRESA NUMERIC(5) " & _
                  " DECLARE @CODCLIENTE NUMERIC(18) " & _
                  " DECLARE @CODCOMPROBANTE NUMERIC(18), @FECHADEVOLUCION DATETIME " & _
                  " DECLARE @CUENTADEBEVENTA NUMERIC(18), @CUENTAHABERVENTA NUMERIC(18) " & _
                  " DECLARE @CUENTAVENTA NUMERIC(18),@IMPORTEEXENTA NUMERIC(18,5) " & _
                  " DECLARE @IMPORTEGRAVADA NUMERIC(18,5),@IMPORTEIVA NUMERIC(18,5) " & _
                  " DECLARE @COTIZACION1 NUMERIC(18,5), @COTIZACION2 NUMERIC(18,5) " & _
                  " DECLARE @COTIZACION1P NUMERIC(18,5), @COTIZACION2P NUMERIC(18,5),@CODMONEDAP NUMERIC(18) " & _
                  " DECLARE @PORCENTAJEIVA NUMERIC(18,5) " & _
                  " DECLARE @CUENTAIVA NUMERIC(18), @CENTROCOSTO NUMERIC(18) " & _
                  " DECLARE @EMPRESA NUMERIC(18),@USUARIO NUMERIC(18) " & _
                  " DECLARE @CANDECIMALES INTEGER, @CANDECIMALESIMPORTE INTEGER, @DECIMALES INTEGER " & _
                  " DECLARE @TOTALDEVOLUCION NUMERIC(18,5) " & _
                  " DECLARE @CODASIENTO NUMERIC(18) " & _
                  " DECLARE @COMENTARIOD VARCHAR(100),@COMENTARIOH VARCHAR(100),@COMENTARIOD2 VARCHAR(100),@COMENTARIOH2 VARCHAR(100) " & _
                  " DECLARE @IMPORTESIVA NUMERIC(18,5) " & _
                  " DECLARE @IMPUESTO NUMERIC(18,5) " & _
                  " DECLARE @CODIVA NUMERIC(18) " & _
                  " DECLARE @CUENTADEVOLUCIONDETALLE NUMERIC(18),@IMPORTEEXENTADETALLE NUMERIC(18), @IMPORTEGRAVADADETALLE NUMERIC(18) " & _
                  " DECLARE @CUENTAHABER  NUMERIC(18), @CUENTADEBE NUMERIC(18),  @CUENTADEBEIVA NUMERIC(18) " & _
                  " DECLARE @MONEDAPRINCIPAL NUMERIC(18) " & _
                  " DECLARE @NUMMOVIMIENTO NUMERIC(18) " & _
                  " DECLARE @CODSISTEMAS NUMERIC(18) " & _
                  " DECLARE @CODMODULO NUMERIC(18) " & _
                  " DECLARE @CODDETASIENTO NUMERIC(18) " & _
                  " DECLARE @IMPORTEDEBE NUMERIC(18,5), @IMPORTEHABER NUMERIC(18,5) " & _
                  " DECLARE @CONTADOR NUMERIC(18) " & _
                  " SET @CONTADOR = 0 " & _
                  " SET @EMPRESA =   " & codEmpresa & " " & _
                  " SET @USUARIO =    " & codUsuario & " " & _
                  " SET @CENTROCOSTO =  " & cenCosto & " " & _
                  " SET @CANDECIMALESIMPORTE =    " & candecimalesimporte & " " & _
                  " SET @MONEDAPRINCIPAL =     " & codMonedaPrincipal & " " & _
                  " SET @COTIZACION1P =       " & cotizacion1 & " " & _
                  " SET @COTIZACION2P =   " & cotizacion2 & " " & _
                  " /*DEVOLUCIONES*/ " & _
                  " DECLARE CURSORDEVOLUCION CURSOR STATIC FOR " & _
                  " SELECT MAX(D.CODDEVOLUCION) AS CODDEVOLUCION, " & _
                  " RTRIM(MAX(D.NUMDEVOLUCION)) AS NUMDEVOLUCION, " & _
                  " MAX(D.CODMONEDA) AS CODMONEDA, " & _
                  " MAX(D.CODSUCURSAL) AS CODSUCURSAL, " & _
                  " MAX(D.CODUSUARIO) AS CODUSUARIO, " & _
                  " MAX(D.CODEMPRESA) AS CODEMPRESA , " & _
                  " MAX(D.CODCLIENTE ) AS CODCLIENTE, " & _
                  " MAX(D.CODCOMPROBANTE) AS CODCOMPROBANTE, " & _
                  " MAX(D.FECHADEVOLUCION) AS FECHADEVOLUCION, " & _
                  " MAX(CL.CODPLANCUENTA) AS CUENTAHABEREVENTA, " & _
                  " MAX(T.CODPLANCUENTA) AS CUENTADEBEVENTA, " & _
                  " MAX(P.CUENTAVENTA) AS CUENTADEBE, " & _
                  " 0 AS IMPORTEEXENTA, " & _
                  " 0 AS IMPORTEGRAVADA, " & _
                  " 0 AS IMPORTEIVA, " & _
                  " MAX(D.COTIZACION1) AS COTIZACION1, " & _
                  " MAX(D.COTIZACION2) AS COTIZACION2 " & _
                  " FROM DEVOLUCION D, SUCURSAL S, CLIENTES CL, DEVOLUCIONDETALLE DD, PRODUCTOS P, TIPOCOMPROBANTE T " & _
                  " WHERE D.CODCLIENTE = CL.CODCLIENTE " & _
                  " AND D.CODSUCURSAL = S.CODSUCURSAL " & _
                  " AND D.CODDEVOLUCION = DD.CODDEVOLUCION " & _
                  " AND D.CODCOMPROBANTE = T.CODCOMPROBANTE " & _
                  " AND DD.CODPRODUCTO = P.CODPRODUCTO " & _
                  " AND D.CODEMPRESA = @EMPRESA " & _
                  " AND CL.CODPLANCUENTA IS NOT NULL " & _
                  " AND T.CODPLANCUENTA IS NOT NULL " & _
                  " AND P.CUENTAMERCADERIA IS NOT NULL " & _
                  " AND P.CUENTACOSTO IS NOT NULL " & _
                  " AND (SELECT COUNT(M.CODDEVOLUCION) " & _
                  " FROM MOVIASIENTOMOVI M WHERE M.CODDEVOLUCION = D.CODDEVOLUCION) = 0 " & _
                  " " & condiciones & " " & _
                  " GROUP BY D.CODDEVOLUCION " & _
                  " ORDER BY FECHADEVOLUCION, CODCOMPROBANTE " & _
                  " SET @CODASIENTO = (SELECT ISNULL(MAX(CODASIENTO),0) + 1 FROM MOVIASIENTO) " & _
                  " SET @NUMMOVIMIENTO = (SELECT ISNULL(MAX(NUMMOVIMIENTO),0) + 1 FROM MOVIASIENTO) " & _
                  " SET @CODSISTEMAS = (SELECT MAX(CODSISTEMAS) FROM SISTEMAS WHERE NUMSISTEMAS = '3' AND CODEMPRESA = @EMPRESA) " & _
                  " SET @CODMODULO = 1 " & _
                  " OPEN CURSORDEVOLUCION " & _
                  " FETCH NEXT FROM CURSORDEVOLUCION INTO @CODDEVOLUCION,@NUMDEVOLUCION,@CODMONEDA,@CODSUCURSAL, " & _
                  " @CODUSUARIO,@CODEMPRESA,@CODCLIENTE,@CODCOMPROBANTE, @FECHADEVOLUCION,@CUENTAHABERVENTA, " & _
                  " @CUENTADEBEVENTA,@CUENTAVENTA,@IMPORTEEXENTA,@IMPORTEGRAVADA,@IMPORTEIVA,@COTIZACION1, " & _
                  " @COTIZACION2 " & _
                  " WHILE @@FETCH_STATUS = 0 " & _
                  " BEGIN " & _
                  " SET @CONTADOR = @CONTADOR + 1 " & _
                  " SELECT @DECIMALES = DECIMALES FROM MONEDA WHERE  CODMONEDA = @CODMONEDA AND CODEMPRESA = @EMPRESA " & _
                  " IF @DECIMALES = 0 " & _
                  " BEGIN " & _
                  " SET @CANDECIMALES = 0 " & _
                  " END " & _
                  " ELSE " & _
                  " BEGIN " & _
                  " SET @CANDECIMALES = @CANDECIMALESIMPORTE " & _
                  " END " & _
                  " /*MOVIASIENTO*/ " & _
                  " INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, " & _
                  " CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2) " & _
                  " VALUES(@CODASIENTO,@CODSUCURSAL,@CODSISTEMAS, @CODMODULO, @USUARIO,@EMPRESA, " & _
                  " @CENTROCOSTO, @NUMMOVIMIENTO,GETDATE(),@MONEDAPRINCIPAL,@FECHADEVOLUCION,@COTIZACION1P,@COTIZACION2P) " & _
                  " SET @CODDETASIENTO = 0 " & _
                  " /*DEBE IMPORTE*/ " & _
                  " DECLARE CURSORMOVIASIENTODETDEBE CURSOR " & _
                  " FOR " & _
                  " SELECT " & _
                  " MAX(T.CODPLANCUENTA) AS CUENTADEBEVENTA, " & _
                  " ISNULL((SELECT SUM(ROUND(((DDE.PRECIOBRUTO * DDE.CANTIDADDEVUELTA * DE.COTIZACION1)-(DDE.PRECIOBRUTO * DDE.CANTIDADDEVUELTA * DE.COTIZACION1 * DDE.[DESC] / 100)), @CANDECIMALES)) " & _
                  " FROM DEVOLUCION DE, DEVOLUCIONDETALLE DDE " & _
                  " WHERE DE.CODDEVOLUCION = DDE.CODDEVOLUCION " & _
                  " AND DE.CODDEVOLUCION = MAX(D.CODDEVOLUCION) " & _
                  " AND DDE.IVA = 0 ), 0) AS IMPORTEEXENTA, " & _
                  " ISNULL((SELECT SUM(ROUND((((DDE.PRECIOBRUTO * DDE.CANTIDADDEVUELTA * DE.COTIZACION1)-(DDE.PRECIOBRUTO * DDE.CANTIDADDEVUELTA * DE.COTIZACION1 * DDE.[DESC] / 100))  / I.COHEFICIENTE),@CANDECIMALES)) " & _
                  " FROM DEVOLUCION DE, DEVOLUCIONDETALLE DDE, IVA I " & _
                  " WHERE DE.CODDEVOLUCION = DDE.CODDEVOLUCION " & _
                  " AND DE.CODDEVOLUCION = MAX(D.CODDEVOLUCION) " & _
                  " AND DDE.IVA <> 0 AND DDE.IVA = I.PORCENTAJEIVA AND I.CODEMPRESA = @EMPRESA ), 0) AS IMPORTEGRAVADA " & _
                  " FROM DEVOLUCION D, DEVOLUCIONDETALLE DD, PRODUCTOS P, " & _
                  " TIPOCOMPROBANTE T " & _
                  " WHERE D.CODDEVOLUCION = DD.CODDEVOLUCION " & _
                  " AND DD.CODPRODUCTO = P.CODPRODUCTO " & _
                  " AND D.CODCOMPROBANTE = T.CODCOMPROBANTE " & _
                  " AND D.CODDEVOLUCION = @CODDEVOLUCION " & _
                  " GROUP BY D.CODDEVOLUCION " & _
                  " OPEN CURSORMOVIASIENTODETDEBE " & _
                  " FETCH NEXT FROM CURSORMOVIASIENTODETDEBE INTO @CUENTADEBEVENTA, @IMPORTEEXENTA, @IMPORTEGRAVADA " & _
                  " WHILE @@FETCH_STATUS = 0 " & _
                  " BEGIN " & _
                  " SET @IMPORTEDEBE = @IMPORTEEXENTA + @IMPORTEGRAVADA " & _
                  " SET @COMENTARIOD = 'Devolución de Mercadería s/ Doc.Nº: '+ @NUMDEVOLUCION + ' del ' + CONVERT(VARCHAR(10),@FECHADEVOLUCION,103) " & _
                  " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & _
                  " /*MOVIASIENTODET*/ " & _
                  " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, " & _
                  " COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & _
                  " VALUES ( @CODDETASIENTO, @CODASIENTO, @CUENTADEBEVENTA, @COMENTARIOD, " & _
                  " @IMPORTEDEBE, 0) " & _
                  " FETCH NEXT FROM CURSORMOVIASIENTODETDEBE INTO @CUENTADEBEVENTA, @IMPORTEEXENTA, @IMPORTEGRAVADA " & _
                  " END " & _
                  " CLOSE CURSORMOVIASIENTODETDEBE " & _
                  " DEALLOCATE CURSORMOVIASIENTODETDEBE " & _
                  " /*DEBE IVA*/ " & _
                  " DECLARE CURSORMOVIASIENTODETPORIVA CURSOR FOR " & _
                  " SELECT MAX(I.CUENTADEBE) AS CUENTADEBE, " & _
                  " SUM(ROUND(((((DDI.PRECIOBRUTO * DDI.CANTIDADDEVUELTA * DI.COTIZACION1)-(DDI.PRECIOBRUTO * DDI.CANTIDADDEVUELTA * DI.COTIZACION1 * DDI.[DESC] / 100)) / I.COHEFICIENTE) * DDI.IVA / 100),@CANDECIMALES)) AS IMPUESTO " & _
                  " FROM DEVOLUCION DI, DEVOLUCIONDETALLE DDI, PRODUCTOS P, IVA I " & _
                  " WHERE DI.CODDEVOLUCION = DDI.CODDEVOLUCION " & _
                  " AND DDI.CODPRODUCTO = P.CODPRODUCTO " & _
                  " AND DDI.IVA <> 0 AND DDI.IVA = I.PORCENTAJEIVA AND I.CODEMPRESA = @EMPRESA " & _
                  " AND DI.CODDEVOLUCION = @CODDEVOLUCION " & _
                  " GROUP BY DI.CODDEVOLUCION, I.CUENTADEBE " & _
                  " OPEN CURSORMOVIASIENTODETPORIVA " & _
                  " FETCH NEXT FROM CURSORMOVIASIENTODETPORIVA INTO @CUENTADEBEIVA, @IMPORTEDEBE " & _
                  " WHILE @@FETCH_STATUS = 0 " & _
                  " BEGIN " & _
                  " SET @COMENTARIOD = 'Devolución de Mercadería s/ Doc.Nº: '+ @NUMDEVOLUCION + ' del ' + CONVERT(VARCHAR(10),@FECHADEVOLUCION,103) " & _
                  " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & _
                  " /*MOVIASIENTODET*/ " & _
                  " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, " & _
                  " COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & _
                  " VALUES ( @CODDETASIENTO, @CODASIENTO, @CUENTADEBEIVA, @COMENTARIOD, " & _
                  " @IMPORTEDEBE, 0) " & _
                  " FETCH NEXT FROM CURSORMOVIASIENTODETPORIVA INTO @CUENTADEBEIVA, @IMPORTEDEBE " & _
                  " END " & _
                  " CLOSE CURSORMOVIASIENTODETPORIVA " & _
                  " DEALLOCATE CURSORMOVIASIENTODETPORIVA " & _
                  " /*HABER EXENTA + GRAVADA*/ " & _
                  " DECLARE CURSORMOVIASIENTODETHABER CURSOR " & _
                  " FOR " & _
                  " SELECT " & _
                  " MAX(CL.CODPLANCUENTA) AS CUENTAHABERVENTA, " & _
                  " ISNULL((SELECT SUM(((DDE.PRECIOBRUTO * DDE.CANTIDADDEVUELTA * DE.COTIZACION1 )-(DDE.PRECIOBRUTO * DDE.CANTIDADDEVUELTA * DE.COTIZACION1 * DDE.[DESC] / 100))) " & _
                  " FROM DEVOLUCION DE, DEVOLUCIONDETALLE DDE " & _
                  " WHERE DE.CODDEVOLUCION = DDE.CODDEVOLUCION " & _
                  " AND DE.CODDEVOLUCION = MAX(D.CODDEVOLUCION) " & _
                  " AND DDE.IVA = 0 ), 0) AS IMPORTEEXENTA, " & _
                  " ISNULL((SELECT SUM(((DDE.PRECIOBRUTO * DDE.CANTIDADDEVUELTA * DE.COTIZACION1 )-(DDE.PRECIOBRUTO * DDE.CANTIDADDEVUELTA * DE.COTIZACION1 * DDE.[DESC] / 100))) " & _
                  " FROM DEVOLUCION DE, DEVOLUCIONDETALLE DDE, IVA I " & _
                  " WHERE DE.CODDEVOLUCION = DDE.CODDEVOLUCION " & _
                  " AND DE.CODDEVOLUCION = MAX(D.CODDEVOLUCION) " & _
                  " AND DDE.IVA <> 0 AND DDE.IVA = I.PORCENTAJEIVA AND I.CODEMPRESA = @EMPRESA ), 0) AS IMPORTEGRAVADA " & _
                  " FROM DEVOLUCION D, DEVOLUCIONDETALLE DD, PRODUCTOS P, CLIENTES CL " & _
                  " WHERE D.CODDEVOLUCION = DD.CODDEVOLUCION " & _
                  " AND D.CODCLIENTE = CL.CODCLIENTE " & _
                  " AND D.CODDEVOLUCION = @CODDEVOLUCION " & _
                  " GROUP BY D.CODDEVOLUCION " & _
                  " OPEN CURSORMOVIASIENTODETHABER " & _
                  " FETCH NEXT FROM CURSORMOVIASIENTODETHABER INTO @CUENTAHABERVENTA,@IMPORTEEXENTA, @IMPORTEGRAVADA " & _
                  " WHILE @@FETCH_STATUS = 0 " & _
                  " BEGIN " & _
                  " SET @COMENTARIOH = 'Devolución de Mercadería s/ Doc.Nº: '+ @NUMDEVOLUCION + ' del ' + CONVERT(VARCHAR(10),@FECHADEVOLUCION,103) " & _
                  " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & _
                  " SET @IMPORTEHABER = @IMPORTEEXENTA + @IMPORTEGRAVADA " & _
                  " /*MOVIASIENTODET*/ " & _
                  " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, " & _
                  " COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & _
                  " VALUES ( @CODDETASIENTO, @CODASIENTO, @CUENTAHABERVENTA, @COMENTARIOH, " & _
                  " 0, @IMPORTEHABER) " & _
                  " FETCH NEXT FROM CURSORMOVIASIENTODETHABER INTO @CUENTAHABERVENTA,@IMPORTEEXENTA, @IMPORTEGRAVADA " & _
                  " END " & _
                  " CLOSE CURSORMOVIASIENTODETHABER " & _
                  " DEALLOCATE CURSORMOVIASIENTODETHABER " & _
                  " INSERT INTO MOVIASIENTOMOVI(CODDEVOLUCION, CODASIENTO) " & _
                  " VALUES(@CODDEVOLUCION, @CODASIENTO) " & _
                  " DECLARE @AUX INT " & _
                  " SET @AUX = 0 " & _
                  " /*ASIENTO DE COSTOS*/ " & _
                  " SET @CODDETASIENTO = 0 " & _
                  " /*DATOS TABLA2*/ " & _
                  " DECLARE @CUENTACOSTOPROMEDIO NUMERIC(25) " & _
                  " DECLARE @COSTOPROMEDIO NUMERIC(18,5) " & _
                  " DECLARE @TABLA2 TABLE( " & _
                  " CODDEVOLUCION NUMERIC(18), " & _
                  " CUENTADEBE NUMERIC(25), " & _
                  " COSTOPROMEDIO NUMERIC(18,5)) " & _
                  " /*DEBE COSTO PARTE 1*/ " & _
                  " DECLARE CURSORCOSTOPROMEDIO CURSOR " & _
                  " FOR " & _
                  " SELECT MAX(P.CUENTAMERCADERIA) AS CUENTADEBE, " & _
                  " SUM(DD.COSTOPROMEDIO * DD.CANTIDADDEVUELTA * D.COTIZACION1) AS COSTOPP " & _
                  " FROM DEVOLUCIONDETALLE DD, DEVOLUCION D, PRODUCTOS P " & _
                  " WHERE D.CODDEVOLUCION = DD.CODDEVOLUCION " & _
                  " AND DD.CODPRODUCTO = P.CODPRODUCTO " & _
                  " AND P.CUENTACOSTO IS NOT NULL " & _
                  " AND P.CUENTAMERCADERIA  IS NOT NULL " & _
                  " AND DD.COSTOPROMEDIO > 0 " & _
                  " AND DD.CODDEVOLUCION = @CODDEVOLUCION " & _
                  " GROUP BY DD.CODPRODUCTO " & _
                  " OPEN CURSORCOSTOPROMEDIO " & _
                  " FETCH NEXT FROM CURSORCOSTOPROMEDIO INTO @CUENTACOSTOPROMEDIO, @COSTOPROMEDIO " & _
                  " WHILE @@FETCH_STATUS = 0 " & _
                  " BEGIN " & _
                  " /*TABLA2*/ " & _
                  " IF @COSTOPROMEDIO > 0 " & _
                  " BEGIN " & _
                  " IF @AUX = 0 " & _
                  " BEGIN " & _
                  " SET @CODASIENTO = @CODASIENTO + 1 " & _
                  " SET @NUMMOVIMIENTO = @NUMMOVIMIENTO + 1 " & _
                  " /*MOVIASIENTO*/ " & _
                  " INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, " & _
                  " CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2) " & _
                  " VALUES(@CODASIENTO,@CODSUCURSAL,@CODSISTEMAS, @CODMODULO, @USUARIO,@EMPRESA, " & _
                  " @CENTROCOSTO, @NUMMOVIMIENTO,GETDATE(),@MONEDAPRINCIPAL,@FECHADEVOLUCION,@COTIZACION1P,@COTIZACION2P) " & _
                  " /*MOVIASIENTOMOVI*/ " & _
                  " INSERT INTO MOVIASIENTOMOVI(CODDEVOLUCION, CODASIENTO) " & _
                  " VALUES(@CODDEVOLUCION, @CODASIENTO) " & _
                  " SET @AUX = 1 " & _
                  " END " & _
                  " INSERT @TABLA2(CODDEVOLUCION, CUENTADEBE, COSTOPROMEDIO) " & _
                  " VALUES(@CODDEVOLUCION, @CUENTACOSTOPROMEDIO, @COSTOPROMEDIO) " & _
                  " END " & _
                  " FETCH NEXT FROM CURSORCOSTOPROMEDIO INTO @CUENTACOSTOPROMEDIO, @COSTOPROMEDIO " & _
                  " END " & _
                  " CLOSE CURSORCOSTOPROMEDIO " & _
                  " DEALLOCATE CURSORCOSTOPROMEDIO " & _
                  " /*DEBE COSTO PARTE 2*/ " & _
                  " DECLARE CURSORMOVIASIENTODETDEBECOSTO CURSOR " & _
                  " FOR " & _
                  " SELECT MAX(CUENTADEBE) AS CUENTADEBE, " & _
                  " SUM(ROUND((COSTOPROMEDIO),@CANDECIMALES)) AS  IMPORTEDEBE " & _
                  " FROM @TABLA2 " & _
                  " WHERE COSTOPROMEDIO > 0 " & _
                  " AND CODDEVOLUCION = @CODDEVOLUCION " & _
                  " GROUP BY CUENTADEBE " & _
                  " OPEN CURSORMOVIASIENTODETDEBECOSTO " & _
                  " FETCH NEXT FROM CURSORMOVIASIENTODETDEBECOSTO INTO @CUENTADEBEVENTA,@IMPORTEDEBE " & _
                  " WHILE @@FETCH_STATUS = 0 " & _
                  " BEGIN " & _
                  " SET @COMENTARIOD = 'Devolución de Mercadería s/ Doc.Nº: '+ @NUMDEVOLUCION + ' del ' + CONVERT(VARCHAR(10),@FECHADEVOLUCION,103) " & _
                  " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & _
                  " /*MOVIASIENTO*/ " & _
                  " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, " & _
                  " COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & _
                  " VALUES ( @CODDETASIENTO, @CODASIENTO, @CUENTADEBEVENTA, @COMENTARIOD, " & _
                  " @IMPORTEDEBE, 0) " & _
                  " FETCH NEXT FROM CURSORMOVIASIENTODETDEBECOSTO INTO @CUENTADEBEVENTA,@IMPORTEDEBE " & _
                  " END " & _
                  " CLOSE CURSORMOVIASIENTODETDEBECOSTO " & _
                  " DEALLOCATE CURSORMOVIASIENTODETDEBECOSTO " & _
                  " /*DATOS TABLA3*/ " & _
                  " DECLARE @TABLA3 TABLE( " & _
                  " CODDEVOLUCION NUMERIC(18), " & _
                  " CUENTAHABER NUMERIC(25), " & _
                  " COSTOPROMEDIO NUMERIC(18,5)) " & _
                  " /*HABER COSTO PARTE 1*/ " & _
                  " DECLARE CURSORCOSTOPROMEDIOH CURSOR " & _
                  " FOR " & _
                  " SELECT MAX(P.CUENTACOSTO) AS CUENTAHABER, " & _
                  " SUM(DD.COSTOPROMEDIO * DD.CANTIDADDEVUELTA * D.COTIZACION1) AS COSTOPP " & _
                  " FROM DEVOLUCIONDETALLE DD, DEVOLUCION D, PRODUCTOS P " & _
                  " WHERE D.CODDEVOLUCION = DD.CODDEVOLUCION " & _
                  " AND DD.CODPRODUCTO = P.CODPRODUCTO " & _
                  " AND P.CUENTACOSTO IS NOT NULL " & _
                  " AND P.CUENTAMERCADERIA  IS NOT NULL " & _
                  " AND DD.COSTOPROMEDIO > 0 " & _
                  " AND DD.CODDEVOLUCION = @CODDEVOLUCION " & _
                  " GROUP BY DD.CODPRODUCTO " & _
                  " OPEN CURSORCOSTOPROMEDIOH " & _
                  " FETCH NEXT FROM CURSORCOSTOPROMEDIOH INTO @CUENTACOSTOPROMEDIO, @COSTOPROMEDIO " & _
                  " WHILE @@FETCH_STATUS = 0 " & _
                  " BEGIN " & _
                  " /*TABLA3*/ " & _
                  " IF @COSTOPROMEDIO > 0 " & _
                  " BEGIN " & _
                  " INSERT @TABLA3(CODDEVOLUCION, CUENTAHABER, COSTOPROMEDIO) " & _
                  " VALUES(@CODDEVOLUCION, @CUENTACOSTOPROMEDIO, @COSTOPROMEDIO) " & _
                  " END " & _
                  " FETCH NEXT FROM CURSORCOSTOPROMEDIOH INTO @CUENTACOSTOPROMEDIO, @COSTOPROMEDIO " & _
                  " END " & _
                  " CLOSE CURSORCOSTOPROMEDIOH " & _
                  " DEALLOCATE CURSORCOSTOPROMEDIOH " & _
                  " /*HABER COSTO PARTE 2*/ " & _
                  " DECLARE CURSORMOVIASIENTODETHABERCOSTO CURSOR " & _
                  " FOR " & _
                  " SELECT MAX(CUENTAHABER) AS CUENTAHABER, " & _
                  " SUM(ROUND((COSTOPROMEDIO),@CANDECIMALES)) AS  IMPORTEHABER " & _
                  " FROM @TABLA3 " & _
                  " WHERE COSTOPROMEDIO > 0 " & _
                  " AND CODDEVOLUCION = @CODDEVOLUCION " & _
                  " GROUP BY CUENTAHABER " & _
                  " OPEN CURSORMOVIASIENTODETHABERCOSTO " & _
                  " FETCH NEXT FROM CURSORMOVIASIENTODETHABERCOSTO INTO @CUENTAHABERVENTA, @IMPORTEHABER " & _
                  " WHILE @@FETCH_STATUS = 0 " & _
                  " BEGIN " & _
                  " SET @COMENTARIOH = 'Devolución de Mercadería s/ Doc.Nº: '+ @NUMDEVOLUCION + ' del ' + CONVERT(VARCHAR(10),@FECHADEVOLUCION,103) " & _
                  " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & _
                  " /*MOVIASIENTO*/ " & _
                  " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, " & _
                  " COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & _
                  " VALUES ( @CODDETASIENTO, @CODASIENTO, @CUENTAHABERVENTA, @COMENTARIOH, " & _
                  " 0, @IMPORTEHABER) " & _
                  " FETCH NEXT FROM CURSORMOVIASIENTODETHABERCOSTO INTO @CUENTAHABERVENTA, @IMPORTEHABER " & _
                  " END " & _
                  " CLOSE CURSORMOVIASIENTODETHABERCOSTO " & _
                  " DEALLOCATE CURSORMOVIASIENTODETHABERCOSTO " & _
                  " SET @CODASIENTO = @CODASIENTO + 1 " & _
                  " FETCH NEXT FROM CURSORDEVOLUCION " & _
                  " INTO @CODDEVOLUCION,@NUMDEVOLUCION,@CODMONEDA,@CODSUCURSAL, " & _
                  " @CODUSUARIO,@CODEMPRESA,@CODCLIENTE,@CODCOMPROBANTE, @FECHADEVOLUCION,@CUENTAHABERVENTA, " & _
                  " @CUENTADEBEVENTA,@CUENTAVENTA,@IMPORTEEXENTA,@IMPORTEGRAVADA,@IMPORTEIVA,@COTIZACION1, " & _
                  " @COTIZACION2 " & _
                  " SET @NUMMOVIMIENTO = @NUMMOVIMIENTO + 1 " & _
                  " END " & _
                  " CLOSE CURSORDEVOLUCION " & _
                  " DEALLOCATE CURSORDEVOLUCION " & _
                  " SELECT @CONTADOR AS CONTADOR "

        Else 'sin detalle diaria

            ' Summary mode: the STATIC cursor groups by FECHADEVOLUCION, so one pass handles all
            ' eligible returns sharing that exact datetime value, and differing time parts would
            ' split a day into several passes. Each MAX column is taken independently across that
            ' date's returns, so the header branch, @NUMDEVOLUCION, @CODDEVOLUCION and the
            ' currency behind @CANDECIMALES may come from different returns. Within a date, debits
            ' are grouped per voucher-type account, VAT per I.CUENTADEBE and credits per client
            ' account. Each total is computed by scalar subqueries over that date, which use
            ' condicionSucursal, while the outer queries use condicionSuc.
            Sql = " DECLARE @CODDEVOLUCION NUMERIC(18),@NUMDEVOLUCION VARCHAR(10),@CODMONEDA NUMERIC(18), @CODDEV NUMERIC(18), @CODASI NUMERIC(18) " & _
                  " DECLARE @CODSUCURSAL NUMERIC(5),@CODUSUARIO NUMERIC(5),@CODEMPRESA NUMERIC(5) " & _
                  " DECLARE @CODCLIENTE NUMERIC(18) " & _
                  " DECLARE @CODCOMPROBANTE NUMERIC(18),@FECHADEVOLUCION DATETIME " & _
                  " DECLARE @CUENTADEBEVENTA NUMERIC(18), @CUENTAHABERVENTA NUMERIC(18) " & _
                  " DECLARE @CUENTAVENTA NUMERIC(18),@IMPORTEEXENTA NUMERIC(18,5) " & _
                  " DECLARE @IMPORTEGRAVADA NUMERIC(18,5),@IMPORTEIVA NUMERIC(18,5) " & _
                  " DECLARE @COTIZACION1 NUMERIC(18,5), @COTIZACION2 NUMERIC(18,5) " & _
                  " DECLARE @COTIZACION1P NUMERIC(18,5), @COTIZACION2P NUMERIC(18,5),@CODMONEDAP NUMERIC(18) " & _
                  " DECLARE @PORCENTAJEIVA NUMERIC(18,5) " & _
                  " DECLARE @CUENTAIVA NUMERIC(18), @CENTROCOSTO NUMERIC(18) " & _
                  " DECLARE @EMPRESA NUMERIC(18),@USUARIO NUMERIC(18) " & _
                  " DECLARE @CANDECIMALES INTEGER, @CANDECIMALESIMPORTE INTEGER, @DECIMALES INTEGER " & _
                  " DECLARE @TOTALDEVOLUCION NUMERIC(18,5) " & _
                  " DECLARE @CODASIENTO NUMERIC(18) " & _
                  " DECLARE @COMENTARIOD VARCHAR(100),@COMENTARIOH VARCHAR(100),@COMENTARIOD2 VARCHAR(100),@COMENTARIOH2 VARCHAR(100) " & _
                  " DECLARE @IMPORTESIVA NUMERIC(18,5) " & _
                  " DECLARE @IMPUESTO NUMERIC(18,5) " & _
                  " DECLARE @CODIVA NUMERIC(18) " & _
                  " DECLARE @CUENTADEVOLUCIONDETALLE NUMERIC(18),@IMPORTEEXENTADETALLE NUMERIC(18), @IMPORTEGRAVADADETALLE NUMERIC(18) " & _
                  " DECLARE @CUENTAHABER  NUMERIC(18), @CUENTADEBE NUMERIC(18),  @CUENTADEBEIVA NUMERIC(18) " & _
                  " DECLARE @MONEDAPRINCIPAL NUMERIC(18) " & _
                  " DECLARE @NUMMOVIMIENTO NUMERIC(18) " & _
                  " DECLARE @CODSISTEMAS NUMERIC(18) " & _
                  " DECLARE @CODMODULO NUMERIC(18) " & _
                  " DECLARE @CODDETASIENTO NUMERIC(18) " & _
                  " DECLARE @IMPORTEDEBE NUMERIC(18,5), @IMPORTEHABER NUMERIC(18,5) " & _
                  " DECLARE @CONTADOR NUMERIC(18) " & _
                  " SET @CONTADOR = 0 " & _
                  " SET @EMPRESA =   " & codEmpresa & "  " & _
                  " SET @USUARIO =   " & codUsuario & "  " & _
                  " SET @CENTROCOSTO =  " & cenCosto & " " & _
                  " SET @CANDECIMALESIMPORTE =   " & candecimalesimporte & " " & _
                  " SET @MONEDAPRINCIPAL =  " & codMonedaPrincipal & "  " & _
                  " SET @COTIZACION1P =  " & cotizacion1 & "  " & _
                  " SET @COTIZACION2P =  " & cotizacion2 & "   " & _
                  " /*DEVOLUCIONES*/ " & _
                  " DECLARE CURSORDEVOLUCION CURSOR STATIC FOR " & _
                  " SELECT MAX(D.CODDEVOLUCION) AS CODDEVOLUCION, " & _
                  " RTRIM(MAX(D.NUMDEVOLUCION)) AS NUMDEVOLUCION, " & _
                  " MAX(D.CODMONEDA) AS CODMONEDA, " & _
                  " MAX(D.CODSUCURSAL) AS CODSUCURSAL, " & _
                  " MAX(D.CODUSUARIO) AS CODUSUARIO, " & _
                  " MAX(D.CODEMPRESA) AS CODEMPRESA , " & _
                  " MAX(D.CODCLIENTE ) AS CODCLIENTE, " & _
                  " MAX(D.CODCOMPROBANTE) AS CODCOMPROBANTE, " & _
                  " MAX(D.FECHADEVOLUCION) AS FECHADEVOLUCION, " & _
                  " MAX(CL.CODPLANCUENTA) AS CUENTAHABEREVENTA, " & _
                  " MAX(T.CODPLANCUENTA) AS CUENTADEBEVENTA, " & _
                  " MAX(P.CUENTAVENTA) AS CUENTADEBE, " & _
                  " 0 AS IMPORTEEXENTA, " & _
                  " 0 AS IMPORTEGRAVADA, " & _
                  " 0 AS IMPORTEIVA, " & _
                  " MAX(D.COTIZACION1) AS COTIZACION1, " & _
                  " MAX(D.COTIZACION2) AS COTIZACION2 " & _
                  " FROM DEVOLUCION D, SUCURSAL S, CLIENTES CL, DEVOLUCIONDETALLE DD, PRODUCTOS P, TIPOCOMPROBANTE T " & _
                  " WHERE D.CODCLIENTE = CL.CODCLIENTE " & _
                  " AND D.CODSUCURSAL = S.CODSUCURSAL " & _
                  " AND D.CODDEVOLUCION = DD.CODDEVOLUCION " & _
                  " AND D.CODCOMPROBANTE = T.CODCOMPROBANTE " & _
                  " AND DD.CODPRODUCTO = P.CODPRODUCTO " & _
                  " AND D.CODEMPRESA = @EMPRESA " & _
                  " AND CL.CODPLANCUENTA IS NOT NULL " & _
                  " AND T.CODPLANCUENTA IS NOT NULL " & _
                  " AND P.CUENTAMERCADERIA IS NOT NULL " & _
                  " AND P.CUENTACOSTO IS NOT NULL " & _
                  " AND (SELECT COUNT(M.CODDEVOLUCION) " & _
                  " FROM MOVIASIENTOMOVI M WHERE M.CODDEVOLUCION = D.CODDEVOLUCION) = 0 " & _
                  " " & condiciones & "  " & _
                  " GROUP BY D.FECHADEVOLUCION " & _
                  " ORDER BY FECHADEVOLUCION, NUMDEVOLUCION " & _
                  " SET @CODASIENTO = (SELECT ISNULL(MAX(CODASIENTO),0) + 1 FROM MOVIASIENTO) " & _
                  " SET @NUMMOVIMIENTO = (SELECT ISNULL(MAX(NUMMOVIMIENTO),0) + 1 FROM MOVIASIENTO) " & _
                  " SET @CODSISTEMAS = (SELECT MAX(CODSISTEMAS) FROM SISTEMAS WHERE NUMSISTEMAS = '3' AND CODEMPRESA = @EMPRESA) " & _
                  " SET @CODMODULO = 1 " & _
                  " OPEN CURSORDEVOLUCION " & _
                  " FETCH NEXT FROM CURSORDEVOLUCION INTO @CODDEVOLUCION,@NUMDEVOLUCION,@CODMONEDA,@CODSUCURSAL, " & _
                  " @CODUSUARIO,@CODEMPRESA,@CODCLIENTE,@CODCOMPROBANTE, @FECHADEVOLUCION,@CUENTAHABERVENTA, " & _
                  " @CUENTADEBEVENTA,@CUENTAVENTA,@IMPORTEEXENTA,@IMPORTEGRAVADA,@IMPORTEIVA,@COTIZACION1, " & _
                  " @COTIZACION2 " & _
                  " WHILE @@FETCH_STATUS = 0 " & _
                  " BEGIN " & _
                  " SET @CONTADOR = @CONTADOR + 1 " & _
                  " SELECT @DECIMALES = DECIMALES FROM MONEDA WHERE  CODMONEDA = @CODMONEDA AND CODEMPRESA = @EMPRESA " & _
                  " IF @DECIMALES = 0 " & _
                  " BEGIN " & _
                  " SET @CANDECIMALES = 0 " & _
                  " END " & _
                  " ELSE " & _
                  " BEGIN " & _
                  " SET @CANDECIMALES = @CANDECIMALESIMPORTE " & _
                  " END " & _
                  " /*MOVIASIENTO*/ " & _
                  " INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, " & _
                  " CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2) " & _
                  " VALUES(@CODASIENTO,@CODSUCURSAL,@CODSISTEMAS, @CODMODULO, @USUARIO,@EMPRESA, " & _
                  " @CENTROCOSTO, @NUMMOVIMIENTO,GETDATE(),@MONEDAPRINCIPAL,@FECHADEVOLUCION,@COTIZACION1P,@COTIZACION2P) " & _
                  " SET @CODDETASIENTO = 0 " & _
                  " /*DEBE IMPORTE*/ " & _
                  " DECLARE CURSORMOVIASIENTODETDEBE CURSOR " & _
                  " FOR " & _
                  " SELECT " & _
                  " T.CODPLANCUENTA AS CUENTADEBEVENTA, " & _
                  " ISNULL((SELECT SUM(ROUND(((DDE.PRECIOBRUTO * DDE.CANTIDADDEVUELTA * DE.COTIZACION1)-(DDE.PRECIOBRUTO * DDE.CANTIDADDEVUELTA * DE.COTIZACION1 * DDE.[DESC] / 100)), @CANDECIMALES)) " & _
                  " FROM DEVOLUCION DE, DEVOLUCIONDETALLE DDE, PRODUCTOS PP, " & _
                  " TIPOCOMPROBANTE TT, SUCURSAL SS, CLIENTES CLL " & _
                  " WHERE DE.CODDEVOLUCION = DDE.CODDEVOLUCION " & _
                  " AND DE.FECHADEVOLUCION = D.FECHADEVOLUCION " & _
                  " AND TT.CODPLANCUENTA = T.CODPLANCUENTA " & _
                  " AND DDE.CODPRODUCTO = PP.CODPRODUCTO " & _
                  " AND DE.CODCOMPROBANTE = TT.CODCOMPROBANTE " & _
                  " AND DE.CODCLIENTE = CLL.CODCLIENTE " & _
                  " AND DE.CODSUCURSAL = SS.CODSUCURSAL " & _
                  " AND DE.CODEMPRESA = @EMPRESA " & _
                  " AND CLL.CODPLANCUENTA IS NOT NULL " & _
                  " AND TT.CODPLANCUENTA IS NOT NULL " & _
                  " AND PP.CUENTAMERCADERIA IS NOT NULL " & _
                  " AND PP.CUENTACOSTO IS NOT NULL " & _
                  " AND (SELECT COUNT(M.CODDEVOLUCION) " & _
                  " FROM MOVIASIENTOMOVI M WHERE M.CODDEVOLUCION = DE.CODDEVOLUCION) = 0 " & _
                  " " & condicionSucursal & " " & _
                  " AND DDE.IVA = 0 ), 0) AS IMPORTEEXENTA, " & _
                  " ISNULL((SELECT SUM(ROUND((((DDE.PRECIOBRUTO * DDE.CANTIDADDEVUELTA * DE.COTIZACION1)-(DDE.PRECIOBRUTO * DDE.CANTIDADDEVUELTA * DE.COTIZACION1 * DDE.[DESC] / 100))  / I.COHEFICIENTE),@CANDECIMALES)) " & _
                  " FROM DEVOLUCION DE, DEVOLUCIONDETALLE DDE, IVA I, PRODUCTOS PP, " & _
                  " TIPOCOMPROBANTE TT, SUCURSAL SS, CLIENTES CLL " & _
                  " WHERE DE.CODDEVOLUCION = DDE.CODDEVOLUCION " & _
                  " AND DE.FECHADEVOLUCION = D.FECHADEVOLUCION " & _
                  " AND TT.CODPLANCUENTA = T.CODPLANCUENTA " & _
                  " AND DDE.CODPRODUCTO = PP.CODPRODUCTO " & _
                  " AND DE.CODCOMPROBANTE = TT.CODCOMPROBANTE " & _
                  " AND DE.CODCLIENTE = CLL.CODCLIENTE " & _
                  " AND DE.CODSUCURSAL = SS.CODSUCURSAL " & _
                  " AND DE.CODEMPRESA = @EMPRESA " & _
                  " AND CLL.CODPLANCUENTA IS NOT NULL " & _
                  " AND TT.CODPLANCUENTA IS NOT NULL " & _
                  " AND PP.CUENTAMERCADERIA IS NOT NULL " & _
                  " AND PP.CUENTACOSTO IS NOT NULL " & _
                  " AND (SELECT COUNT(M.CODDEVOLUCION) " & _
                  " FROM MOVIASIENTOMOVI M WHERE M.CODDEVOLUCION = DE.CODDEVOLUCION) = 0 " & _
                  " " & condicionSucursal & " " & _
                  " AND DDE.IVA <> 0 AND DDE.IVA = I.PORCENTAJEIVA AND I.CODEMPRESA = @EMPRESA ), 0) AS IMPORTEGRAVADA " & _
                  " FROM DEVOLUCION D, DEVOLUCIONDETALLE DD, PRODUCTOS P, " & _
                  " TIPOCOMPROBANTE T, SUCURSAL S, CLIENTES CL " & _
                  " WHERE D.CODDEVOLUCION = DD.CODDEVOLUCION " & _
                  " AND DD.CODPRODUCTO = P.CODPRODUCTO " & _
                  " AND D.CODCOMPROBANTE = T.CODCOMPROBANTE " & _
                  " AND D.CODCLIENTE = CL.CODCLIENTE " & _
                  " AND D.CODSUCURSAL = S.CODSUCURSAL " & _
                  " AND D.CODEMPRESA = @EMPRESA " & _
                  " AND CL.CODPLANCUENTA IS NOT NULL " & _
                  " AND T.CODPLANCUENTA IS NOT NULL " & _
                  " AND P.CUENTAMERCADERIA IS NOT NULL " & _
                  " AND P.CUENTACOSTO IS NOT NULL " & _
                  " AND (SELECT COUNT(M.CODDEVOLUCION) " & _
                  " FROM MOVIASIENTOMOVI M WHERE M.CODDEVOLUCION = D.CODDEVOLUCION) = 0 " & _
                  " AND D.FECHADEVOLUCION = @FECHADEVOLUCION " & _
                  " " & condicionSuc & " " & _
                  " GROUP BY D.FECHADEVOLUCION, T.CODPLANCUENTA " & _
                  " OPEN CURSORMOVIASIENTODETDEBE " & _
                  " FETCH NEXT FROM CURSORMOVIASIENTODETDEBE INTO @CUENTADEBEVENTA, @IMPORTEEXENTA, @IMPORTEGRAVADA " & _
                  " WHILE @@FETCH_STATUS = 0 " & _
                  " BEGIN " & _
                  " SET @IMPORTEDEBE = @IMPORTEEXENTA + @IMPORTEGRAVADA " & _
                  " SET @COMENTARIOD = 'Devolución de Mercadería del ' + CONVERT(VARCHAR(10),@FECHADEVOLUCION,103) " & _
                  " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & _
                  " /*MOVIASIENTODET*/ " & _
                  " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, " & _
                  " COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & _
                  " VALUES ( @CODDETASIENTO, @CODASIENTO, @CUENTADEBEVENTA, @COMENTARIOD, " & _
                  " @IMPORTEDEBE, 0) " & _
                  " FETCH NEXT FROM CURSORMOVIASIENTODETDEBE INTO @CUENTADEBEVENTA, @IMPORTEEXENTA, @IMPORTEGRAVADA " & _
                  " END " & _
                  " CLOSE CURSORMOVIASIENTODETDEBE " & _
                  " DEALLOCATE CURSORMOVIASIENTODETDEBE " & _
                  " /*DEBE IVA*/ " & _
                  " DECLARE CURSORMOVIASIENTODETPORIVA CURSOR FOR " & _
                  " SELECT I.CUENTADEBE AS CUENTADEBE, " & _
                  " SUM(ROUND(((((DDI.PRECIOBRUTO * DDI.CANTIDADDEVUELTA * DI.COTIZACION1)-(DDI.PRECIOBRUTO * DDI.CANTIDADDEVUELTA * DI.COTIZACION1 * DDI.[DESC] / 100)) / I.COHEFICIENTE) * DDI.IVA / 100),@CANDECIMALES)) AS IMPUESTO " & _
                  " FROM DEVOLUCION DI, DEVOLUCIONDETALLE DDI, PRODUCTOS P, IVA I, TIPOCOMPROBANTE T, SUCURSAL S, CLIENTES CL " & _
                  " WHERE DI.CODDEVOLUCION = DDI.CODDEVOLUCION " & _
                  " AND DDI.CODPRODUCTO = P.CODPRODUCTO " & _
                  " AND DDI.IVA <> 0 AND DDI.IVA = I.PORCENTAJEIVA AND I.CODEMPRESA = @EMPRESA " & _
                  " AND DI.CODCOMPROBANTE = T.CODCOMPROBANTE " & _
                  " AND DI.CODCLIENTE = CL.CODCLIENTE " & _
                  " AND DI.CODSUCURSAL = S.CODSUCURSAL " & _
                  " AND DI.CODEMPRESA = @EMPRESA " & _
                  " AND CL.CODPLANCUENTA IS NOT NULL " & _
                  " AND T.CODPLANCUENTA IS NOT NULL " & _
                  " AND P.CUENTAMERCADERIA IS NOT NULL " & _
                  " AND P.CUENTACOSTO IS NOT NULL " & _
                  " AND (SELECT COUNT(M.CODDEVOLUCION) " & _
                  " FROM MOVIASIENTOMOVI M WHERE M.CODDEVOLUCION = DI.CODDEVOLUCION) = 0 " & _
                  " AND DI.FECHADEVOLUCION = @FECHADEVOLUCION " & _
                  " " & condicionSuc & " " & _
                  " GROUP BY DI.FECHADEVOLUCION, I.CUENTADEBE " & _
                  " OPEN CURSORMOVIASIENTODETPORIVA " & _
                  " FETCH NEXT FROM CURSORMOVIASIENTODETPORIVA INTO @CUENTADEBEIVA, @IMPORTEDEBE " & _
                  " WHILE @@FETCH_STATUS = 0 " & _
                  " BEGIN " & _
                  " SET @COMENTARIOD = 'Devolución de Mercadería del ' + CONVERT(VARCHAR(10),@FECHADEVOLUCION,103) " & _
                  " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & _
                  " /*MOVIASIENTODET*/ " & _
                  " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, " & _
                  " COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & _
                  " VALUES ( @CODDETASIENTO, @CODASIENTO, @CUENTADEBEIVA, @COMENTARIOD, " & _
                  " @IMPORTEDEBE, 0) " & _
                  " FETCH NEXT FROM CURSORMOVIASIENTODETPORIVA INTO @CUENTADEBEIVA, @IMPORTEDEBE " & _
                  " END " & _
                  " CLOSE CURSORMOVIASIENTODETPORIVA " & _
                  " DEALLOCATE CURSORMOVIASIENTODETPORIVA " & _
                  " /*HABER EXENTA + GRAVADA*/ " & _
                  " DECLARE CURSORMOVIASIENTODETHABER CURSOR " & _
                  " FOR " & _
                  " SELECT " & _
                  " CL.CODPLANCUENTA AS CUENTAHABERVENTA, " & _
                  " ISNULL((SELECT SUM(((DDE.PRECIOBRUTO * DDE.CANTIDADDEVUELTA * DE.COTIZACION1 )-(DDE.PRECIOBRUTO * DDE.CANTIDADDEVUELTA * DE.COTIZACION1 * DDE.[DESC] / 100))) " & _
                  " FROM DEVOLUCION DE, DEVOLUCIONDETALLE DDE, PRODUCTOS PP, CLIENTES CLL, TIPOCOMPROBANTE TT, SUCURSAL SS " & _
                  " WHERE DE.CODDEVOLUCION = DDE.CODDEVOLUCION " & _
                  " AND DE.FECHADEVOLUCION = D.FECHADEVOLUCION " & _
                  " AND CLL.CODPLANCUENTA = CL.CODPLANCUENTA " & _
                  " AND DDE.CODPRODUCTO = PP.CODPRODUCTO " & _
                  " AND DE.CODCLIENTE = CLL.CODCLIENTE " & _
                  " AND DE.CODSUCURSAL = SS.CODSUCURSAL " & _
                  " AND DE.CODCOMPROBANTE = TT.CODCOMPROBANTE " & _
                  " AND DE.CODEMPRESA = @EMPRESA " & _
                  " AND CLL.CODPLANCUENTA IS NOT NULL " & _
                  " AND TT.CODPLANCUENTA IS NOT NULL " & _
                  " AND PP.CUENTAMERCADERIA IS NOT NULL " & _
                  " AND PP.CUENTACOSTO IS NOT NULL " & _
                  " AND (SELECT COUNT(M.CODDEVOLUCION) " & _
                  " FROM MOVIASIENTOMOVI M WHERE M.CODDEVOLUCION = DE.CODDEVOLUCION) = 0 " & _
                  " " & condicionSucursal & " " & _
                  " AND DDE.IVA = 0 ), 0) AS IMPORTEEXENTA, " & _
                  " ISNULL((SELECT SUM(((DDE.PRECIOBRUTO * DDE.CANTIDADDEVUELTA * DE.COTIZACION1 )-(DDE.PRECIOBRUTO * DDE.CANTIDADDEVUELTA * DE.COTIZACION1 * DDE.[DESC] / 100))) " & _
                  " FROM DEVOLUCION DE, DEVOLUCIONDETALLE DDE, IVA I, PRODUCTOS PP, CLIENTES CLL, TIPOCOMPROBANTE TT, SUCURSAL SS " & _
                  " WHERE DE.CODDEVOLUCION = DDE.CODDEVOLUCION " & _
                  " AND DE.FECHADEVOLUCION = D.FECHADEVOLUCION " & _
                  " AND CLL.CODPLANCUENTA = CL.CODPLANCUENTA " & _
                  " AND DDE.CODPRODUCTO = PP.CODPRODUCTO " & _
                  " AND DE.CODCLIENTE = CLL.CODCLIENTE " & _
                  " AND DE.CODSUCURSAL = SS.CODSUCURSAL " & _
                  " AND DE.CODCOMPROBANTE = TT.CODCOMPROBANTE " & _
                  " AND DE.CODEMPRESA = @EMPRESA " & _
                  " AND CLL.CODPLANCUENTA IS NOT NULL " & _
                  " AND TT.CODPLANCUENTA IS NOT NULL " & _
                  " AND PP.CUENTAMERCADERIA IS NOT NULL " & _
                  " AND PP.CUENTACOSTO IS NOT NULL " & _
                  " AND (SELECT COUNT(M.CODDEVOLUCION) " & _
                  " FROM MOVIASIENTOMOVI M WHERE M.CODDEVOLUCION = DE.CODDEVOLUCION) = 0 " & _
                  " " & condicionSucursal & " " & _
                  " AND DDE.IVA <> 0 AND DDE.IVA = I.PORCENTAJEIVA AND I.CODEMPRESA = @EMPRESA ), 0) AS IMPORTEGRAVADA " & _
                  " FROM DEVOLUCION D, DEVOLUCIONDETALLE DD, PRODUCTOS P, CLIENTES CL, TIPOCOMPROBANTE T, SUCURSAL S " & _
                  " WHERE D.CODDEVOLUCION = DD.CODDEVOLUCION " & _
                  " AND DD.CODPRODUCTO = P.CODPRODUCTO " & _
                  " AND D.CODCLIENTE = CL.CODCLIENTE " & _
                  " AND D.CODSUCURSAL = S.CODSUCURSAL " & _
                  " AND D.CODCOMPROBANTE = T.CODCOMPROBANTE " & _
                  " AND D.CODEMPRESA = @EMPRESA " & _
                  " AND CL.CODPLANCUENTA IS NOT NULL " & _
                  " AND T.CODPLANCUENTA IS NOT NULL " & _
                  " AND P.CUENTAMERCADERIA IS NOT NULL " & _
                  " AND P.CUENTACOSTO IS NOT NULL " & _
                  " AND (SELECT COUNT(M.CODDEVOLUCION) " & _
                  " FROM MOVIASIENTOMOVI M WHERE M.CODDEVOLUCION = D.CODDEVOLUCION) = 0 " & _
                  " AND D.FECHADEVOLUCION = @FECHADEVOLUCION " & _
                  " " & condicionSuc & " " & _
                  " GROUP BY D.FECHADEVOLUCION, CL.CODPLANCUENTA " & _
                  " OPEN CURSORMOVIASIENTODETHABER " & _
                  " FETCH NEXT FROM CURSORMOVIASIENTODETHABER INTO @CUENTAHABERVENTA,@IMPORTEEXENTA, @IMPORTEGRAVADA " & _
                  " WHILE @@FETCH_STATUS = 0 " & _
                  " BEGIN " & _
                  " SET @COMENTARIOH = 'Devolución de Mercadería del ' + CONVERT(VARCHAR(10),@FECHADEVOLUCION,103) " & _
                  " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & _
                  " SET @IMPORTEHABER = @IMPORTEEXENTA + @IMPORTEGRAVADA " & _
                  " /*MOVIASIENTODET*/ " & _
                  " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, " & _
                  " COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & _
                  " VALUES ( @CODDETASIENTO, @CODASIENTO, @CUENTAHABERVENTA, @COMENTARIOH, " & _
                  " 0, @IMPORTEHABER) " & _
                  " FETCH NEXT FROM CURSORMOVIASIENTODETHABER INTO @CUENTAHABERVENTA,@IMPORTEEXENTA, @IMPORTEGRAVADA " & _
                  " END " & _
                  " CLOSE CURSORMOVIASIENTODETHABER " & _
                  " DEALLOCATE CURSORMOVIASIENTODETHABER " & _
                  " DECLARE @MOVI TABLE( " & _
                  " CODDEVOLUCION NUMERIC(18), " & _
                  " CODASIENTO NUMERIC(18)) " & _
                  " DELETE FROM @MOVI " & _
                  " /* TABLA PARA MOVIASIENTOMOVI*/ " & _
                  " INSERT INTO @MOVI " & _
                  " SELECT D.CODDEVOLUCION, @CODASIENTO " & _
                  " FROM DEVOLUCION D, SUCURSAL S, CLIENTES CL, DEVOLUCIONDETALLE DD, PRODUCTOS P, TIPOCOMPROBANTE T " & _
                  " WHERE D.CODCLIENTE = CL.CODCLIENTE " & _
                  " AND D.CODSUCURSAL = S.CODSUCURSAL " & _
                  " AND D.CODDEVOLUCION = DD.CODDEVOLUCION " & _
                  " AND D.CODCOMPROBANTE = T.CODCOMPROBANTE " & _
                  " AND DD.CODPRODUCTO = P.CODPRODUCTO " & _
                  " AND D.CODEMPRESA = @EMPRESA " & _
                  " AND CL.CODPLANCUENTA IS NOT NULL " & _
                  " AND T.CODPLANCUENTA IS NOT NULL " & _
                  " AND P.CUENTAMERCADERIA IS NOT NULL " & _
                  " AND P.CUENTACOSTO IS NOT NULL " & _
                  " AND (SELECT COUNT(M.CODDEVOLUCION) " & _
                  " FROM MOVIASIENTOMOVI M WHERE M.CODDEVOLUCION = D.CODDEVOLUCION) = 0 " & _
                  " AND D.FECHADEVOLUCION = @FECHADEVOLUCION " & _
                  " " & condicionSuc & " " & _
                  " GROUP BY D.CODDEVOLUCION, D.NUMDEVOLUCION " & _
                  " ORDER BY D.CODDEVOLUCION, D.NUMDEVOLUCION " & _
                  " DECLARE @AUX INT " & _
                  " SET @AUX = 0 " & _
                  " /*ASIENTO DE COSTOS*/ " & _
                  " SET @CODDETASIENTO = 0 " & _
                  " /*DATOS TABLA2*/ " & _
                  " DECLARE @CUENTACOSTOPROMEDIO NUMERIC(25) " & _
                  " DECLARE @COSTOPROMEDIO NUMERIC(18,5) " & _
                  " DECLARE @TABLA2 TABLE( " & _
                  " CODDEVOLUCION NUMERIC(18), " & _
                  " FECHADEVOLUCION DATETIME, " & _
                  " CUENTADEBE NUMERIC(25), " & _
                  " COSTOPROMEDIO NUMERIC(18,5)) " & _
                  " /*DEBE COSTO PARTE 1*/ " & _
                  " DECLARE CURSORCOSTOPROMEDIO CURSOR " & _
                  " FOR " & _
                  " SELECT MAX(P.CUENTAMERCADERIA) AS CUENTADEBE, " & _
                  " SUM(DD.COSTOPROMEDIO * DD.CANTIDADDEVUELTA * D.COTIZACION1) AS COSTOPP " & _
                  " FROM DEVOLUCIONDETALLE DD, DEVOLUCION D, PRODUCTOS P, CLIENTES CL, TIPOCOMPROBANTE T, SUCURSAL S " & _
                  " WHERE D.CODDEVOLUCION = DD.CODDEVOLUCION " & _
                  " AND DD.CODPRODUCTO = P.CODPRODUCTO " & _
                  " AND DD.COSTOPROMEDIO > 0 " & _
                  " AND D.CODCLIENTE = CL.CODCLIENTE " & _
                  " AND D.CODSUCURSAL = S.CODSUCURSAL " & _
                  " AND D.CODCOMPROBANTE = T.CODCOMPROBANTE " & _
                  " AND D.CODEMPRESA = @EMPRESA " & _
                  " AND CL.CODPLANCUENTA IS NOT NULL " & _
                  " AND T.CODPLANCUENTA IS NOT NULL " & _
                  " AND P.CUENTAMERCADERIA IS NOT NULL " & _
                  " AND P.CUENTACOSTO IS NOT NULL " & _
                  " AND (SELECT COUNT(M.CODDEVOLUCION) " & _
                  " FROM MOVIASIENTOMOVI M WHERE M.CODDEVOLUCION = D.CODDEVOLUCION) = 0 " & _
                  " AND D.FECHADEVOLUCION = @FECHADEVOLUCION " & _
                  " " & condicionSuc & " " & _
                  " GROUP BY D.FECHADEVOLUCION, DD.CODPRODUCTO " & _
                  " OPEN CURSORCOSTOPROMEDIO " & _
                  " FETCH NEXT FROM CURSORCOSTOPROMEDIO INTO @CUENTACOSTOPROMEDIO, @COSTOPROMEDIO " & _
                  " WHILE @@FETCH_STATUS = 0 " & _
                  " BEGIN " & _
                  " /*TABLA2*/ " & _
                  " IF @COSTOPROMEDIO > 0 " & _
                  " BEGIN " & _
                  " IF @AUX = 0 " & _
                  " BEGIN " & _
                  " SET @CODASIENTO = @CODASIENTO + 1 " & _
                  " SET @NUMMOVIMIENTO = @NUMMOVIMIENTO + 1 " & _
                  " /*MOVIASIENTO*/ " & _
                  " INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, " & _
                  " CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2) " & _
                  " VALUES(@CODASIENTO,@CODSUCURSAL,@CODSISTEMAS, @CODMODULO, @USUARIO,@EMPRESA, " & _
                  " @CENTROCOSTO, @NUMMOVIMIENTO,GETDATE(),@MONEDAPRINCIPAL,@FECHADEVOLUCION,@COTIZACION1P,@COTIZACION2P) " & _
                  " /* TABLA PARA MOVIASIENTOMOVI*/ " & _
                  " INSERT INTO @MOVI " & _
                  " SELECT D.CODDEVOLUCION, @CODASIENTO " & _
                  " FROM DEVOLUCION D, SUCURSAL S, CLIENTES CL, DEVOLUCIONDETALLE DD, PRODUCTOS P, TIPOCOMPROBANTE T " & _
                  " WHERE D.CODCLIENTE = CL.CODCLIENTE " & _
                  " AND D.CODSUCURSAL = S.CODSUCURSAL " & _
                  " AND D.CODDEVOLUCION = DD.CODDEVOLUCION " & _
                  " AND D.CODCOMPROBANTE = T.CODCOMPROBANTE " & _
                  " AND DD.CODPRODUCTO = P.CODPRODUCTO " & _
                  " AND D.CODEMPRESA = @EMPRESA " & _
                  " AND CL.CODPLANCUENTA IS NOT NULL " & _
                  " AND T.CODPLANCUENTA IS NOT NULL " & _
                  " AND P.CUENTAMERCADERIA IS NOT NULL " & _
                  " AND P.CUENTACOSTO IS NOT NULL " & _
                  " AND (SELECT COUNT(M.CODDEVOLUCION) " & _
                  " FROM MOVIASIENTOMOVI M WHERE M.CODDEVOLUCION = D.CODDEVOLUCION) = 0 " & _
                  " AND D.FECHADEVOLUCION = @FECHADEVOLUCION " & _
                  " " & condicionSuc & " " & _
                  " GROUP BY D.CODDEVOLUCION, D.NUMDEVOLUCION " & _
                  " ORDER BY D.NUMDEVOLUCION " & _
                  " SET @AUX = 1 " & _
                  " END " & _
                  " INSERT @TABLA2(CODDEVOLUCION, FECHADEVOLUCION, CUENTADEBE, COSTOPROMEDIO) " & _
                  " VALUES(@CODDEVOLUCION, @FECHADEVOLUCION, @CUENTACOSTOPROMEDIO, @COSTOPROMEDIO) " & _
                  " END " & _
                  " FETCH NEXT FROM CURSORCOSTOPROMEDIO INTO @CUENTACOSTOPROMEDIO, @COSTOPROMEDIO " & _
                  " END " & _
                  " CLOSE CURSORCOSTOPROMEDIO " & _
                  " DEALLOCATE CURSORCOSTOPROMEDIO " & _
                  " /*DEBE COSTO PARTE 2*/ " & _
                  " DECLARE CURSORMOVIASIENTODETDEBECOSTO CURSOR " & _
                  " FOR " & _
                  " SELECT MAX(CUENTADEBE) AS CUENTADEBE, " & _
                  " SUM(ROUND((COSTOPROMEDIO),@CANDECIMALES)) AS  IMPORTEDEBE " & _
                  " FROM @TABLA2 " & _
                  " WHERE COSTOPROMEDIO > 0 " & _
                  " AND FECHADEVOLUCION = @FECHADEVOLUCION " & _
                  " GROUP BY CUENTADEBE " & _
                  " OPEN CURSORMOVIASIENTODETDEBECOSTO " & _
                  " FETCH NEXT FROM CURSORMOVIASIENTODETDEBECOSTO INTO @CUENTADEBEVENTA,@IMPORTEDEBE " & _
                  " WHILE @@FETCH_STATUS = 0 " & _
                  " BEGIN " & _
                  " SET @COMENTARIOD = 'Devolución de Mercadería del ' + CONVERT(VARCHAR(10),@FECHADEVOLUCION,103) " & _
                  " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & _
                  " /*MOVIASIENTO*/ " & _
                  " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, " & _
                  " COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & _
                  " VALUES ( @CODDETASIENTO, @CODASIENTO, @CUENTADEBEVENTA, @COMENTARIOD, " & _
                  " @IMPORTEDEBE, 0) " & _
                  " FETCH NEXT FROM CURSORMOVIASIENTODETDEBECOSTO INTO @CUENTADEBEVENTA,@IMPORTEDEBE " & _
                  " END " & _
                  " CLOSE CURSORMOVIASIENTODETDEBECOSTO " & _
                  " DEALLOCATE CURSORMOVIASIENTODETDEBECOSTO " & _
                  " /*DATOS TABLA3*/ " & _
                  " DECLARE @TABLA3 TABLE( " & _
                  " CODDEVOLUCION NUMERIC(18), " & _
                  " FECHADEVOLUCION DATETIME, " & _
                  " CUENTAHABER NUMERIC(25), " & _
                  " COSTOPROMEDIO NUMERIC(18,5)) " & _
                  " /*HABER COSTO PARTE 1*/ " & _
                  " DECLARE CURSORCOSTOPROMEDIOH CURSOR " & _
                  " FOR " & _
                  " SELECT MAX(P.CUENTACOSTO) AS CUENTAHABER, " & _
                  " SUM(DD.COSTOPROMEDIO * DD.CANTIDADDEVUELTA * D.COTIZACION1) AS COSTOPP " & _
                  " FROM DEVOLUCIONDETALLE DD, DEVOLUCION D, PRODUCTOS P, CLIENTES CL, TIPOCOMPROBANTE T, SUCURSAL S " & _
                  " WHERE D.CODDEVOLUCION = DD.CODDEVOLUCION " & _
                  " AND DD.CODPRODUCTO = P.CODPRODUCTO " & _
                  " AND DD.COSTOPROMEDIO > 0 " & _
                  " AND D.CODCLIENTE = CL.CODCLIENTE " & _
                  " AND D.CODSUCURSAL = S.CODSUCURSAL " & _
                  " AND D.CODCOMPROBANTE = T.CODCOMPROBANTE " & _
                  " AND D.CODEMPRESA = @EMPRESA " & _
                  " AND CL.CODPLANCUENTA IS NOT NULL " & _
                  " AND T.CODPLANCUENTA IS NOT NULL " & _
                  " AND P.CUENTAMERCADERIA IS NOT NULL " & _
                  " AND P.CUENTACOSTO IS NOT NULL " & _
                  " AND (SELECT COUNT(M.CODDEVOLUCION) " & _
                  " FROM MOVIASIENTOMOVI M WHERE M.CODDEVOLUCION = D.CODDEVOLUCION) = 0 " & _
                  " AND D.FECHADEVOLUCION = @FECHADEVOLUCION " & _
                  " " & condicionSuc & " " & _
                  "  GROUP BY D.FECHADEVOLUCION, DD.CODPRODUCTO " & _
                  " OPEN CURSORCOSTOPROMEDIOH " & _
                  " FETCH NEXT FROM CURSORCOSTOPROMEDIOH INTO @CUENTACOSTOPROMEDIO, @COSTOPROMEDIO " & _
                  " WHILE @@FETCH_STATUS = 0 " & _
                  " BEGIN " & _
                  " /*TABLA3*/ " & _
                  " IF @COSTOPROMEDIO > 0 " & _
                  " BEGIN " & _
                  " INSERT @TABLA3(CODDEVOLUCION, FECHADEVOLUCION, CUENTAHABER, COSTOPROMEDIO) " & _
                  " VALUES(@CODDEVOLUCION, @FECHADEVOLUCION, @CUENTACOSTOPROMEDIO, @COSTOPROMEDIO) " & _
                  " END " & _
                  " FETCH NEXT FROM CURSORCOSTOPROMEDIOH INTO @CUENTACOSTOPROMEDIO, @COSTOPROMEDIO " & _
                  " END " & _
                  " CLOSE CURSORCOSTOPROMEDIOH " & _
                  " DEALLOCATE CURSORCOSTOPROMEDIOH " & _
                  " /*HABER COSTO PARTE 2*/ " & _
                  " DECLARE CURSORMOVIASIENTODETHABERCOSTO CURSOR " & _
                  " FOR " & _
                  " SELECT MAX(CUENTAHABER) AS CUENTAHABER, " & _
                  " SUM(ROUND((COSTOPROMEDIO),@CANDECIMALES)) AS  IMPORTEHABER " & _
                  " FROM @TABLA3 " & _
                  " WHERE COSTOPROMEDIO > 0 " & _
                  " AND FECHADEVOLUCION = @FECHADEVOLUCION " & _
                  " GROUP BY CUENTAHABER " & _
                  " OPEN CURSORMOVIASIENTODETHABERCOSTO " & _
                  " FETCH NEXT FROM CURSORMOVIASIENTODETHABERCOSTO INTO @CUENTAHABERVENTA, @IMPORTEHABER " & _
                  " WHILE @@FETCH_STATUS = 0 " & _
                  " BEGIN " & _
                  " SET @COMENTARIOH = 'Devolución de Mercadería del ' + CONVERT(VARCHAR(10),@FECHADEVOLUCION,103) " & _
                  " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & _
                  " /*MOVIASIENTO*/ " & _
                  " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, " & _
                  " COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & _
                  " VALUES ( @CODDETASIENTO, @CODASIENTO, @CUENTAHABERVENTA, @COMENTARIOH, " & _
                  " 0, @IMPORTEHABER) " & _
                  " FETCH NEXT FROM CURSORMOVIASIENTODETHABERCOSTO INTO @CUENTAHABERVENTA, @IMPORTEHABER " & _
                  " END " & _
                  " CLOSE CURSORMOVIASIENTODETHABERCOSTO " & _
                  " DEALLOCATE CURSORMOVIASIENTODETHABERCOSTO " & _
                  " /*MOVIASIENTOMOVI*/ " & _
                  " DECLARE CURSORMOVIASIENTOMOVI CURSOR " & _
                  " FOR " & _
                  " SELECT CODDEVOLUCION, CODASIENTO FROM @MOVI " & _
                  " OPEN CURSORMOVIASIENTOMOVI " & _
                  " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODDEV, @CODASI " & _
                  " WHILE @@FETCH_STATUS = 0 " & _
                  " BEGIN " & _
                  " INSERT INTO MOVIASIENTOMOVI(CODDEVOLUCION, CODASIENTO) " & _
                  " VALUES(@CODDEV, @CODASI) " & _
                  " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODDEV, @CODASI " & _
                  " END " & _
                  " CLOSE CURSORMOVIASIENTOMOVI " & _
                  " DEALLOCATE CURSORMOVIASIENTOMOVI " & _
                  " SET @CODASIENTO = @CODASIENTO + 1 " & _
                  " FETCH NEXT FROM CURSORDEVOLUCION " & _
                  " INTO @CODDEVOLUCION,@NUMDEVOLUCION,@CODMONEDA,@CODSUCURSAL, " & _
                  " @CODUSUARIO,@CODEMPRESA,@CODCLIENTE,@CODCOMPROBANTE, @FECHADEVOLUCION,@CUENTAHABERVENTA, " & _
                  " @CUENTADEBEVENTA,@CUENTAVENTA,@IMPORTEEXENTA,@IMPORTEGRAVADA,@IMPORTEIVA,@COTIZACION1, " & _
                  " @COTIZACION2 " & _
                  " SET @NUMMOVIMIENTO = @NUMMOVIMIENTO + 1 " & _
                  " END " & _
                  " CLOSE CURSORDEVOLUCION " & _
                  " DEALLOCATE CURSORDEVOLUCION " & _
                  " SELECT @CONTADOR AS CONTADOR "
        End If

        ' This Try covers the connection, the transaction, execution and Commit. Any failure in it
        ' lands in the Catch, which rolls back, so no inserts from a failed batch are kept.
        Try
            ' Cleared first so that, if opening the connection or BeginTransaction fails, the
            ' Catch sees Nothing and skips Rollback. Otherwise it could act on a transaction left
            ' in this field by an earlier call.
            myTrans = Nothing
            ' ser supplies the connection here and closes it in the outer Finally through Cerrar,
            ' so the same instance must serve both calls.
            ser = New BD.ABD
            ' This new object is replaced by whatever Abrir returns. That connection must already
            ' be open, because BeginTransaction on a closed SqlConnection throws.
            cnn = New SqlConnection
            cnn = ser.Abrir()
            'Se inicia la transaccion
            myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "IntegracionVentasDevol")
            ' cmd is a class member reused across calls. Both Connection and Transaction are
            ' reassigned because SqlClient refuses to execute a command on a connection with a
            ' pending local transaction unless the command's Transaction is that transaction.
            cmd.Connection = cnn
            cmd.Transaction = myTrans
            ' Batch amounts start from each detail line's net value: PRECIOBRUTO ×
            ' CANTIDADDEVUELTA × the return's COTIZACION1, less DESC percent. Debits are rounded
            ' per line to @CANDECIMALES: exempt lines (IVA 0) at net, taxed lines at net /
            ' COHEFICIENTE, and VAT at that base × IVA / 100. The client credit sums the unrounded
            ' net of all lines. Example: price 55, quantity 2, COTIZACION1 1, DESC 0, IVA 10,
            ' COHEFICIENTE 1.1 gives net 110, base 100, VAT 10, and credit 110.
            cmd.CommandText = Sql
            ' CommandTimeout is in seconds, so 300000 lets the batch run for about 83 hours before
            ' the client abandons it.
            cmd.CommandTimeout = 300000
            ' The batch produces one result set, the final SELECT @CONTADOR. Cursor fetches,
            ' SELECT assignments and INSERT ... SELECT into table variables send no rows to the
            ' client. So by the time Read returns a row, every insert has already run, still
            ' inside the uncommitted transaction. An error raised by any statement of the batch
            ' surfaces here or at Read.
            dr = cmd.ExecuteReader()
            ' Holds the user-facing text returned on success.
            Dim un As String = ""

            ' This inner Try only guarantees the reader gets closed. The exception is shown and
            ' rethrown to the outer Catch, which does the rollback.
            Try
                ' Read's Boolean result is not checked. If no row came back, the column access
                ' below throws and takes the rethrow path.
                dr.Read()
                ' CONTADOR is NUMERIC(18) in the batch and is converted to Long on assignment.
                cont = dr("CONTADOR")
            Catch ex As Exception
                ' The outer Catch shows a message box too, so a failure while reading shows the
                ' error twice.
                MsgBox(ex.ToString)
                ' Rethrows the original exception, which reaches the outer Catch after the Finally
                ' has closed the reader.
                Throw
            Finally
                ' The reader must be closed before Commit, because the connection cannot commit
                ' while a data reader on it is still open.
                dr.Close()
            End Try
            ' Zero means the main cursor found no eligible return, so nothing was inserted. The
            ' empty transaction is still committed.
            If cont = 0 Then
                ' Also returned when condiciones or the account filters exclude every return.
                un = "No existen comprobantes para la integración!"
            Else
                If detalleDevolucion = True Then
                    ' Detail mode: cont is the number of returns posted. Each return consumed one
                    ' CODASIENTO for its sales entry, plus a second one when any of its products
                    ' had a positive average cost. Asiento numbers therefore advance by one or two
                    ' per counted return.
                    un = "Se han Integrado " & cont & " Comprobantes..."
                Else
                    ' Summary mode: cont counts distinct return dates, so no count is shown.
                    ' Within each pass, links are collected in @MOVI and only inserted into
                    ' MOVIASIENTOMOVI at the end, because every later query of the pass, the cost
                    ' cursors included, selects returns lacking that link. Inserting earlier would
                    ' hide the day's returns from the cost entry. @MOVI gets one row per return
                    ' for the sales entry, and again for the cost entry when one is made.
                    un = "Registros Generados..."
                End If
            End If
            'Se compromete la transaccion
            myTrans.Commit()
            ' Assigning to the function name sets the return value. This line is reached only
            ' after a successful Commit.
            DevolucionesVentas = un
        Catch ex As Exception
            ' Any failure from opening the connection through Commit ends up here. The error is
            ' shown to the user and not rethrown, and the caller gets an error string instead.
            MsgBox(ex.ToString)
            ' This inner Try isolates the rollback, so a rollback that fails still leaves a return
            ' value.
            Try
                ' Rolls back using the name given to BeginTransaction, undoing every insert the
                ' batch made. myTrans is Nothing when the failure happened before
                ' BeginTransaction, and then no rollback is attempted.
                If Not myTrans Is Nothing Then myTrans.Rollback("IntegracionVentasDevol")
            Catch ex1 As SqlException
                ' Only a SqlException from Rollback is caught. This assignment is then overwritten
                ' by the Finally, which sets the same text. Any other exception type from Rollback
                ' propagates to the caller once both Finally blocks have run.
                If Not myTrans.Connection Is Nothing Then
                    DevolucionesVentas = "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                End If
            Finally
                ' Runs on every failure path, so the caller receives this fixed text whatever the
                ' actual error was. The error detail appears only in the message box.
                DevolucionesVentas = "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
            End Try
        Finally
            'se cierra la conexion con la BD
            ser.Cerrar(cnn)
        End Try
    End Function

End Class
End Namespace
