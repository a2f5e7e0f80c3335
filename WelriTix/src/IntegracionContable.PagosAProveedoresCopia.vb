Imports BD.ABD
Imports System.Data.SqlClient
Namespace WelriTix
Partial Public Class IntegracionContable

#Region "Integracion Copia"
    ''' <summary>
    ''' Posts supplier payments that have no accounting entry yet as balanced journal entries inside
    ''' one SQL Server transaction, and returns a message for the user that carries the number of
    ''' entries written. It reads today's sale quotations for the main currency and rewrites them as
    ''' SQL numeric literals. It then builds a single T-SQL batch that embeds those quotations, the
    ''' company, user, cost-centre and module codes, and two filter fragments supplied by the
    ''' caller. The batch collects debit rows per payment, merges them with credit rows from five
    ''' payment kinds, and walks the sorted result with a cursor. Each time the payment code
    ''' changes, it writes an entry header, a payment link and detail lines, and it balances
    ''' rounding or exchange differences when that payment's rows end. The .NET side runs the batch,
    ''' reads the final count and commits; on any exception it shows the error, rolls back and
    ''' returns a fixed error text.
    ''' </summary>
    Function PagosAProveedoresCopia(ByVal codEmpresa As Long, ByVal codUsuario As Long, ByVal CodModulo As Long, ByVal candecimalesimporte As Integer,
                ByVal codMonedaPrincipal As Long, ByVal CodSucursal As Long, ByVal CodCentroCosto As Long, ByVal condicionesPagos As String, ByVal condicionesNotaCredito As String, ByVal Tipo As Byte) As String
        ' Receives the CONTADOR value that the batch selects last. Zero means no entry was written
        ' and leads to the "nothing to integrate" message.
        Dim contadorAsientosGenerados As Long
        ' Dt and the other working variables used below (sentFuncion, cotizacion1, cotizacion2,
        ' sql, ser, cnn, myTrans, cmd, dr) are not declared in this method. The empty table
        ' created here is replaced at once by the quotation query's table.
        Dt = New DataTable()

        ' Asks for the main currency's quotation as of today's short date string. The method needs
        ' row 0 of the returned "Table". If no quotation row comes back, the next line throws
        ' before the Try block, so the exception reaches the caller without the message box or
        ' rollback below.
        Dt = sentFuncion.Moneda_Cotizacion(codEmpresa, codMonedaPrincipal, Now.ToShortDateString()).Tables("Table")
        ' The quotation text is turned into a SQL numeric literal by deleting every "." and then
        ' turning "," into ".". For example, "7.250,50" becomes "7250,50" and then "7250.50",
        ' which SET @COTIZACION1P accepts. The two replacements must stay in this order, because
        ' swapping them would turn the decimal comma into a point and then delete it.
        cotizacion1 = Dt.Rows(0)("Cotizacion1venta")
        cotizacion1 = cotizacion1.Replace(".", "")
        cotizacion1 = cotizacion1.Replace(",", ".")
        ' The second sale quotation gets the same two-step conversion. It is stored as
        ' @COTIZACION2P on every entry header, next to the first quotation.
        cotizacion2 = Dt.Rows(0)("Cotizacion2venta")
        cotizacion2 = cotizacion2.Replace(".", "")
        cotizacion2 = cotizacion2.Replace(",", ".")
        sql = ""

        ' The scalar parameters are concatenated into the batch as literals. condicionesPagos is
        ' spliced into eight WHERE clauses right after the existing conditions, so it must be
        ' empty or begin with AND. It may only use the aliases P, PR, TP, SU and TC, which every
        ' branch joins. condicionesNotaCredito follows "FROM PAGONOTACREDITO NC", so it must be
        ' empty or start with WHERE using alias NC.
        sql = " DECLARE @CODPAGANZA NUMERIC(18), @IMPORTE NUMERIC(18,5), @CUENTACONTABLE NUMERIC(25), " & vbNewLine &
             " @NUMCOMPROBANTE VARCHAR(30), @FECHA DATETIME, @CODSUCURSAL NUMERIC(9), @ORDEN INT " & vbNewLine &
             " DECLARE @TABLA TABLE(ORDEN INT, CODPAGANZA NUMERIC(18), IMPORTE NUMERIC(18,5), CUENTADEBE NUMERIC(25), " & vbNewLine &
             " NUMCOMPROBANTE VARCHAR(30) COLLATE MODERN_SPANISH_CI_AS , FECHA DATETIME, CODSUCURSAL NUMERIC(9), PROV VARCHAR(90) COLLATE MODERN_SPANISH_CI_AS, " & vbNewLine &
             " COMENTAINFORME VARCHAR(180)COLLATE MODERN_SPANISH_CI_AS, RETNRO VARCHAR(180)COLLATE MODERN_SPANISH_CI_AS  ) " & vbNewLine &
             " DECLARE @CODEMPRESA NUMERIC(9), @COLUMNA INT, @CODANTERIOR NUMERIC(18), " & vbNewLine &
             " @CODMONEDAP NUMERIC(9), @COTIZACION1P NUMERIC(18,5), @COTIZACION2P NUMERIC(18,5), " & vbNewLine &
             " @CENTROCOSTO NUMERIC(9), @CODASIENTO NUMERIC(18), @NUMMOVIMIENTO NUMERIC(18), @CONTADOR NUMERIC(18), " & vbNewLine &
             " @CODSISTEMAS NUMERIC(9), @CODMODULO NUMERIC(9), @CODUSUARIO NUMERIC(9), @CODDETASIENTO INT, @COMENTARIO VARCHAR(80) " & vbNewLine &
             " DECLARE @SUMADEBE NUMERIC(18,5), @SUMAHABER NUMERIC(18,5), @DIFERENCIA NUMERIC(18,5), @PROV VARCHAR(90)  " & vbNewLine &
             " DECLARE @COMENTAINFORME VARCHAR(180), @RETNRO VARCHAR (100), @CUEDIFCAMPOSITIVA NUMERIC(25), @CUEDIFCAMNEGATIVA NUMERIC(25)  " & vbNewLine &
             " SET @CODEMPRESA = " & codEmpresa & " " & vbNewLine &
             " SET @CODUSUARIO = " & codUsuario & " " & vbNewLine &
             " SET @CENTROCOSTO = " & CodCentroCosto & " " & vbNewLine &
             " SET @CODMONEDAP = " & codMonedaPrincipal & " " & vbNewLine &
             " SET @COTIZACION1P =  " & cotizacion1 & "  " & vbNewLine &
             " SET @COTIZACION2P = " & cotizacion2 & " " & vbNewLine &
             " SET @CONTADOR = 0 " & vbNewLine &
             " SET @CODANTERIOR = 0 " & vbNewLine &
             " /*DEBE*/ " & vbNewLine &
             " DECLARE CURSORPAGODEBE CURSOR  FOR " & vbNewLine &
             " SELECT P.CODPAGANZAS AS CODPAGANZAS, SUM(P.IMPORTE * P.COTIZACION1) AS IMPORTE, " & vbNewLine &
             " case (p.tippago) when '1' then MAX(PR.CODPLANCUENTA)  " & vbNewLine &
             " when '0' then MAX(PR.CODPLANCTAanticipo)  end  AS CUENTADEBE, " & vbNewLine &
             " MAX(P.NUMCOMPROBANTE) AS NUMCOMPROBANTE, MAX(P.FECHAPAGO) AS FECHAPAGO, MAX(P.CODSUCURSAL) AS CODSUCURSAL, " & vbNewLine &
             " RTRIM(MAX(PR.APELLIDO)) + ' ' + RTRIM(MAX(PR.NOMBRE)) AS PROVEEDOR, " & vbNewLine &
             " 'Rec.Nº:' +   RTRIM(LTRIM(STR(MAX(P.NUMCOMPROBANTE)))) + '- ' + RTRIM(RTRIM(MAX(PR.APELLIDO))) + ' ' + RTRIM(LTRIM(MAX(PR.NOMBRE))) AS COMENTAINFORME, " & vbNewLine &
             " ISNULL((SELECT CASE MAX(TP.NUMTIPOPAGO)  WHEN 'RET' THEN  " & vbNewLine &
             " (SELECT 'Ret Nº ' + MAX(LTRIM(RTRIM(PRET.NUMRETEN))) FROM PAGORETENCION PRET  " & vbNewLine &
             " INNER JOIN PAGORETENFACTURA PRF ON PRF.CODRETEN = PRET.CODRETEN " & vbNewLine &
             " INNER JOIN FACTURAPAGOAFECTADA FPA ON FPA.CODCOMPRA = PRF.CODCOMPRA " & vbNewLine &
             " WHERE FPA.CODPAGANZAS = P.CODPAGANZAS)END),'') AS RETNRO " & vbNewLine &
             " FROM PAGANZAS P " & vbNewLine &
             " INNER JOIN PROVEEDOR PR ON P.CODPROVEEDOR = PR.CODPROVEEDOR " & vbNewLine &
             " INNER JOIN TIPOPAGO TP ON  P.CODTIPOPAGO = TP.CODTIPOPAGO " & vbNewLine &
             " INNER JOIN SUCURSAL SU ON P.CODSUCURSAL = SU.CODSUCURSAL " & vbNewLine &
             " INNER JOIN TIPOCOMPROBANTE TC ON P.CODCOMPROBANTE = TC.CODCOMPROBANTE " & vbNewLine &
             " WHERE PR.CODPLANCUENTA IS NOT NULL " & vbNewLine &
             " AND PR.CODPLANCTAanticipo IS NOT NULL " & vbNewLine &
             " AND TP.CODPLANCUENTA IS NOT NULL " & vbNewLine &
             " AND SUBSTRING(LTRIM(RTRIM(TP.NUMTIPOPAGO)), 1, 3) <> 'CHE' " & vbNewLine &
             " AND TC.NCREDITO = 0 " & vbNewLine &
             " AND P.CODEMPRESA =  @CODEMPRESA " & vbNewLine &
             " AND (SELECT COUNT(M.CODPAGANZAS) FROM MOVIASIENTOMOVI M WHERE M.CODPAGANZAS = P.CODPAGANZAS) = 0 " & vbNewLine &
             " AND (SELECT COUNT(TD.CODTIPODEBITO) FROM PAGANZAS PA " & vbNewLine &
             " INNER JOIN CHEQUEEMITIDO CH ON CH.CODPAGANZAS = PA.CODPAGANZAS " & vbNewLine &
             " INNER JOIN DEBITOS D ON CH.NUMEROCHEQUE = D.NUMBOLETA AND CH.CODBANCO = D.CODBANCO AND CH.FECHAVCTO = D.FECHAVENCIMIENTO AND CH.IMPORTE = D.IMPORTE AND D.CODTIPODEBITO <> 8 " & vbNewLine &
             " INNER JOIN TIPODEBITO TD ON D.CODTIPODEBITO = TD.CODTIPODEBITO " & vbNewLine &
             " WHERE PA.CODPAGANZAS = P.CODPAGANZAS AND TD.CODPLANCUENTA IS NULL) = 0 " & vbNewLine &
             " AND (SELECT COUNT(I.CODIVA) FROM PAGANZAS PA " & vbNewLine &
             " INNER JOIN PAGONOTACREDITO PNC ON PA.CODPAGANZAS = PNC.CODPAGANZAS " & vbNewLine &
             " INNER JOIN MAGICIVA MI ON PNC.CODNCREDITO = MI.CODNCREDITO " & vbNewLine &
             " INNER JOIN IVA I ON  MI.CODIVA = I.CODIVA " & vbNewLine &
             " WHERE PA.CODPAGANZAS = P.CODPAGANZAS AND I.CUENTAHABER IS NULL) = 0 " & vbNewLine &
             " " & condicionesPagos & " " & vbNewLine &
             " GROUP BY P.CODPAGANZAS, P.TIPPAGO " & vbNewLine &
             " UNION ALL " & vbNewLine &
             " /*Forma de Pago = CHE y fue debitado */ " & vbNewLine &
             " SELECT P.CODPAGANZAS AS CODPAGANZAS, SUM(P.IMPORTE * P.COTIZACION1) AS IMPORTE, " & vbNewLine &
             " case (p.tippago) when '1' then MAX(PR.CODPLANCUENTA)  " & vbNewLine &
             " when '0' then MAX(PR.CODPLANCTAanticipo)  end  AS CUENTADEBE, " & vbNewLine &
             " MAX(P.NUMCOMPROBANTE) AS NUMCOMPROBANTE, MAX(P.FECHAPAGO) AS FECHAPAGO, MAX(P.CODSUCURSAL) AS CODSUCURSAL, " & vbNewLine &
             " RTRIM(MAX(PR.APELLIDO)) + ' ' + RTRIM(MAX(PR.NOMBRE)) AS PROVEEDOR, " & vbNewLine &
             " 'Ch.Nº' + LTRIM(RTRIM(STR(( " & vbNewLine &
             "  ( " & vbNewLine &
             " select max(d.numboleta) from CHEQUEEMITIDO CH   " & vbNewLine &
             " INNER JOIN DEBITOS D ON CH.NUMEROCHEQUE = D.NUMBOLETA AND CH.CODBANCO = D.CODBANCO  AND CH.FECHAVCTO = D.FECHAVENCIMIENTO AND CH.IMPORTE = D.IMPORTE  AND D.CODTIPODEBITO <> 8    " & vbNewLine &
             " INNER JOIN TIPODEBITO TD ON D.CODTIPODEBITO = TD.CODTIPODEBITO and ch.codpaganzas = p.codpaganzas        " & vbNewLine &
             " )        " & vbNewLine &
             ")))) + ' -' + 'Rec.Nº:' + RTRIM(LTRIM(STR(MAX(P.NUMCOMPROBANTE)))) + '- ' + RTRIM( RTRIM(MAX(PR.APELLIDO))) + ' ' + RTRIM(LTRIM(MAX(PR.NOMBRE))) AS COMENTAINFORME, " & vbNewLine &
             " ISNULL((SELECT CASE MAX(TP.NUMTIPOPAGO)  WHEN 'RET' THEN  " & vbNewLine &
             " (SELECT 'Ret.Nº ' + MAX(LTRIM(RTRIM(PRET.NUMRETEN))) FROM PAGORETENCION PRET  " & vbNewLine &
             " INNER JOIN PAGORETENFACTURA PRF ON PRF.CODRETEN = PRET.CODRETEN " & vbNewLine &
             " INNER JOIN FACTURAPAGOAFECTADA FPA ON FPA.CODCOMPRA = PRF.CODCOMPRA " & vbNewLine &
             " WHERE FPA.CODPAGANZAS = P.CODPAGANZAS)END),'') AS RETNRO " & vbNewLine &
             " FROM PAGANZAS P " & vbNewLine &
             " INNER JOIN PROVEEDOR PR ON P.CODPROVEEDOR = PR.CODPROVEEDOR " & vbNewLine &
             " INNER JOIN TIPOPAGO TP ON P.CODTIPOPAGO = TP.CODTIPOPAGO " & vbNewLine &
             " INNER JOIN SUCURSAL SU ON  P.CODSUCURSAL = SU.CODSUCURSAL " & vbNewLine &
             " INNER JOIN TIPOCOMPROBANTE TC ON P.CODCOMPROBANTE = TC.CODCOMPROBANTE " & vbNewLine &
             " WHERE PR.CODPLANCUENTA IS NOT NULL " & vbNewLine &
             " AND PR.CODPLANCTAanticipo IS NOT NULL " & vbNewLine &
             " AND TP.CODPLANCUENTA IS NOT NULL " & vbNewLine &
             " /*AND TD.CODPLANCUENTA IS NOT NULL*/ " & vbNewLine &
             " AND SUBSTRING(LTRIM(RTRIM(TP.NUMTIPOPAGO)), 1, 3) = 'CHE' " & vbNewLine &
             " AND TC.NCREDITO = 0 " & vbNewLine &
             " AND P.CODEMPRESA =  @CODEMPRESA " & vbNewLine &
             " AND (SELECT COUNT(M.CODPAGANZAS) FROM MOVIASIENTOMOVI M WHERE M.CODPAGANZAS = P.CODPAGANZAS) = 0 " & vbNewLine &
             " AND (SELECT COUNT(I.CODIVA) FROM PAGANZAS PA " & vbNewLine &
             " INNER JOIN PAGONOTACREDITO PNC ON PA.CODPAGANZAS = PNC.CODPAGANZAS " & vbNewLine &
             " INNER JOIN MAGICIVA MI ON PNC.CODNCREDITO = MI.CODNCREDITO " & vbNewLine &
             " INNER JOIN IVA I ON  MI.CODIVA = I.CODIVA " & vbNewLine &
             " WHERE PA.CODPAGANZAS = P.CODPAGANZAS AND I.CUENTAHABER IS NULL) = 0 " & vbNewLine &
             " " & condicionesPagos & " " & vbNewLine &
             " and p.codpaganzas in ( " & vbNewLine &
             " select codpaganzas from CHEQUEEMITIDO CH   " & vbNewLine &
             " INNER JOIN DEBITOS D ON CH.NUMEROCHEQUE = D.NUMBOLETA AND CH.CODBANCO = D.CODBANCO  AND CH.FECHAVCTO = D.FECHAVENCIMIENTO AND CH.IMPORTE = D.IMPORTE  AND D.CODTIPODEBITO <> 8    " & vbNewLine &
             " INNER JOIN TIPODEBITO TD ON D.CODTIPODEBITO = TD.CODTIPODEBITO         " & vbNewLine &
             " )        " & vbNewLine &
             " GROUP BY P.CODPAGANZAS, P.TIPPAGO " & vbNewLine &
             " UNION ALL " & vbNewLine &
             " /*Forma de Pago = CHE y NO fue debitado -MODIFICADO 16/04/2014 ZENMENO- los no debitados cuya paganza no tenga algun otro cheque SI debitado para el mismo recibo */ " & vbNewLine &
             " SELECT P.CODPAGANZAS AS CODPAGANZAS, MAX(P.IMPORTE * P.COTIZACION1) AS IMPORTE, " & vbNewLine &
             " case (p.tippago) when '1' then MAX(PR.CODPLANCUENTA)  " & vbNewLine &
             " when '0' then MAX(PR.CODPLANCTAanticipo)  end  AS CUENTADEBE, " & vbNewLine &
             " MAX(P.NUMCOMPROBANTE) AS NUMCOMPROBANTE, MAX(P.FECHAPAGO) AS FECHAPAGO, MAX(P.CODSUCURSAL) AS CODSUCURSAL, " & vbNewLine &
             " RTRIM(MAX(PR.APELLIDO)) + ' ' + RTRIM(MAX(PR.NOMBRE)) AS PROVEEDOR, " & vbNewLine &
             " 'Rec.Nº:' +  RTRIM(LTRIM(STR(MAX(P.NUMCOMPROBANTE)))) + '- ' + RTRIM( RTRIM(MAX(PR.APELLIDO))) + ' ' + RTRIM(LTRIM(MAX(PR.NOMBRE))) AS COMENTAINFORME, " & vbNewLine &
             " ISNULL((SELECT CASE MAX(TP.NUMTIPOPAGO)  WHEN 'RET' THEN  " & vbNewLine &
             " (SELECT 'Ret.Nº ' + MAX(LTRIM(RTRIM(PRET.NUMRETEN))) FROM PAGORETENCION PRET  " & vbNewLine &
             " INNER JOIN PAGORETENFACTURA PRF ON PRF.CODRETEN = PRET.CODRETEN " & vbNewLine &
             " INNER JOIN FACTURAPAGOAFECTADA FPA ON FPA.CODCOMPRA = PRF.CODCOMPRA " & vbNewLine &
             " WHERE FPA.CODPAGANZAS = P.CODPAGANZAS)END),'') AS RETNRO " & vbNewLine &
             " FROM PAGANZAS P " & vbNewLine &
             " INNER JOIN PROVEEDOR PR ON P.CODPROVEEDOR = PR.CODPROVEEDOR " & vbNewLine &
             " INNER JOIN TIPOPAGO TP ON P.CODTIPOPAGO = TP.CODTIPOPAGO " & vbNewLine &
             " INNER JOIN SUCURSAL SU ON  P.CODSUCURSAL = SU.CODSUCURSAL " & vbNewLine &
             " INNER JOIN CHEQUEEMITIDO CH ON CH.CODPAGANZAS = P.CODPAGANZAS AND P.CODTIPOPAGO = CH.CODTIPOPAGO " & vbNewLine &
             " INNER JOIN TIPOCOMPROBANTE TC ON P.CODCOMPROBANTE = TC.CODCOMPROBANTE " & vbNewLine &
             " WHERE PR.CODPLANCUENTA IS NOT NULL " & vbNewLine &
             " AND PR.CODPLANCTAanticipo IS NOT NULL " & vbNewLine &
             " AND TP.CODPLANCUENTA IS NOT NULL " & vbNewLine &
             " AND SUBSTRING(LTRIM(RTRIM(TP.NUMTIPOPAGO)), 1, 3) = 'CHE' " & vbNewLine &
             " AND TC.NCREDITO = 0 " & vbNewLine &
             " AND P.CODEMPRESA =  @CODEMPRESA " & vbNewLine &
             " AND (SELECT COUNT(M.CODPAGANZAS) FROM MOVIASIENTOMOVI M WHERE M.CODPAGANZAS = P.CODPAGANZAS) = 0 " & vbNewLine &
             " AND (SELECT COUNT(I.CODIVA) FROM PAGANZAS PA " & vbNewLine &
             " INNER JOIN PAGONOTACREDITO PNC ON PA.CODPAGANZAS = PNC.CODPAGANZAS " & vbNewLine &
             " INNER JOIN MAGICIVA MI ON PNC.CODNCREDITO = MI.CODNCREDITO " & vbNewLine &
             " INNER JOIN IVA I ON  MI.CODIVA = I.CODIVA " & vbNewLine &
             " WHERE PA.CODPAGANZAS = P.CODPAGANZAS AND I.CUENTAHABER IS NULL) = 0 " & vbNewLine &
             " AND (SELECT COUNT(CODDEBITO) FROM DEBITOS D WHERE  CH.CODBANCO = D.CODBANCO AND CH.NUMEROCHEQUE = D.NUMBOLETA AND CH.FECHAVCTO = D.FECHAVENCIMIENTO AND CH.IMPORTE = D.IMPORTE  AND D.CODTIPODEBITO <> 8 ) = 0 " & vbNewLine &
             "" & vbNewLine &
             " AND (SELECT COUNT(D.CODDEBITO) FROM CHEQUEEMITIDO CH1 " & vbNewLine &
             " INNER JOIN DEBITOS D ON D.NUMBOLETA = CH1.NUMEROCHEQUE AND D.CODBANCO = CH1.CODBANCO  AND CH1.FECHAVCTO = D.FECHAVENCIMIENTO AND CH1.IMPORTE = D.IMPORTE  AND D.CODTIPODEBITO <> 8 " & vbNewLine &
             " WHERE CH1.CODPAGANZAS = P.CODPAGANZAS) = 0 " & vbNewLine &
             " " & condicionesPagos & " " & vbNewLine &
             " GROUP BY P.CODPAGANZAS, P.TIPPAGO " & vbNewLine &
             " OPEN CURSORPAGODEBE " & vbNewLine &
             " FETCH NEXT FROM CURSORPAGODEBE INTO @CODPAGANZA, @IMPORTE, @CUENTACONTABLE, @NUMCOMPROBANTE, @FECHA, @CODSUCURSAL, @PROV, @COMENTAINFORME, @RETNRO " & vbNewLine &
             " WHILE @@FETCH_STATUS = 0 " & vbNewLine &
             " BEGIN " & vbNewLine &
             " INSERT INTO @TABLA (ORDEN, CODPAGANZA, IMPORTE, CUENTADEBE, NUMCOMPROBANTE, FECHA, CODSUCURSAL, PROV, COMENTAINFORME, RETNRO) " & vbNewLine &
             " VALUES(1, @CODPAGANZA, @IMPORTE, @CUENTACONTABLE, @NUMCOMPROBANTE, @FECHA, @CODSUCURSAL, SUBSTRING(@PROV,1,70), @COMENTAINFORME, @RETNRO) " & vbNewLine &
             " FETCH NEXT FROM CURSORPAGODEBE INTO @CODPAGANZA, @IMPORTE, @CUENTACONTABLE, @NUMCOMPROBANTE, @FECHA, @CODSUCURSAL, @PROV, @COMENTAINFORME, @RETNRO " & vbNewLine &
             " END " & vbNewLine &
             " CLOSE CURSORPAGODEBE " & vbNewLine &
             " DEALLOCATE CURSORPAGODEBE " & vbNewLine &
             " /*MOVIASIENTO*/ " & vbNewLine &
             " SET @CODASIENTO = (SELECT ISNULL(MAX(CODASIENTO),0) FROM MOVIASIENTO) " & vbNewLine &
             " SET @NUMMOVIMIENTO = (SELECT ISNULL(MAX(NUMMOVIMIENTO),0) FROM MOVIASIENTO) " & vbNewLine &
             " SET @CODSISTEMAS = (SELECT MAX(CODSISTEMAS) FROM SISTEMAS WHERE NUMSISTEMAS = '7' AND CODEMPRESA = @CODEMPRESA) " & vbNewLine &
             " SET @CODMODULO = " & CodModulo & " " & vbNewLine &
             " DECLARE CURSORMOVIASIENTO CURSOR STATIC FOR " & vbNewLine &
             " SELECT MAX(ORDEN) AS ORDEN, 1 AS COLUMNA,  SUM(IMPORTE) AS IMPORTE, " & vbNewLine &
             " MAX(CUENTADEBE) AS CUENTADEBE, MAX(CODPAGANZA) AS CODPAGANZAS, " & vbNewLine &
             " MAX(rtrim(NUMCOMPROBANTE)) AS NUMCOMPROBANTE,  MAX(FECHA) AS FECHAPAGO, " & vbNewLine &
             " MAX(CODSUCURSAL) AS CODSUCURSAL, MAX(RTRIM(PROV)) AS PROVEEDOR, RTRIM(LTRIM(MAX(COMENTAINFORME))) AS COMENTAINFORME, RTRIM(LTRIM(MAX(RETNRO))) AS RETNRO  " & vbNewLine &
             " FROM @TABLA WHERE ORDEN = 1 GROUP BY CODPAGANZA " & vbNewLine &
             " UNION ALL " & vbNewLine &
             " /*HABER */ " & vbNewLine &
             " /*TIPO PAGO = 'CHE' y el cheque fue debitado*/ " & vbNewLine &
             " SELECT 2 AS ORDEN, 1 AS COLUMNA, SUM(CH.IMPORTE * D.COTIZACION1) AS IMPORTEHABER, " & vbNewLine &
             " MAX(TD.CODPLANCUENTA) AS CUENTAHABER, MAX(P.CODPAGANZAS) AS CODPAGANZAS, " & vbNewLine &
             " MAX(P.NUMCOMPROBANTE) AS NUMCOMPROBANTE, MAX(P.FECHAPAGO) AS FECHAPAGO, " & vbNewLine &
             " MAX(P.CODSUCURSAL) AS CODSUCURSAL,  RTRIM(MAX(PR.APELLIDO)) + ' - ' + RTRIM(MAX(PR.NOMBRE)) AS PROVEEDOR, " & vbNewLine &
             " 'Ch.Nº' + LTRIM(RTRIM(STR(MAX(D.NUMBOLETA))))  + '-' + 'Rec.Nº:' +  RTRIM(LTRIM(STR(MAX(P.NUMCOMPROBANTE)))) + '- ' + RTRIM( RTRIM(MAX(PR.APELLIDO))) + ' ' + RTRIM(LTRIM(MAX(PR.NOMBRE))) AS COMENTAINFORME, " & vbNewLine &
             " ISNULL((SELECT CASE MAX(TP.NUMTIPOPAGO)  WHEN 'RET' THEN  " & vbNewLine &
             " (SELECT 'Ret.Nº ' + MAX(LTRIM(RTRIM(PRET.NUMRETEN))) FROM PAGORETENCION PRET  " & vbNewLine &
             " INNER JOIN PAGORETENFACTURA PRF ON PRF.CODRETEN = PRET.CODRETEN " & vbNewLine &
             " INNER JOIN FACTURAPAGOAFECTADA FPA ON FPA.CODCOMPRA = PRF.CODCOMPRA " & vbNewLine &
             " WHERE FPA.CODPAGANZAS = P.CODPAGANZAS)END),'') AS RETNRO " & vbNewLine &
             " FROM PAGANZAS P " & vbNewLine &
             " INNER JOIN PROVEEDOR PR ON P.CODPROVEEDOR = PR.CODPROVEEDOR " & vbNewLine &
             " INNER JOIN CHEQUEEMITIDO CH ON P.CODPAGANZAS =  CH.CODPAGANZAS  AND P.CODTIPOPAGO = CH.CODTIPOPAGO " & vbNewLine &
             " INNER JOIN DEBITOS D ON  CH.CODBANCO = D.CODBANCO AND CH.NUMEROCHEQUE = D.NUMBOLETA  AND CH.FECHAVCTO = D.FECHAVENCIMIENTO AND CH.IMPORTE = D.IMPORTE  AND D.CODTIPODEBITO <> 8 " & vbNewLine &
             " INNER JOIN TIPODEBITO TD ON D.CODTIPODEBITO = TD.CODTIPODEBITO " & vbNewLine &
             " INNER JOIN SUCURSAL SU ON P.CODSUCURSAL = SU.CODSUCURSAL " & vbNewLine &
             " INNER JOIN TIPOPAGO TP ON P.CODTIPOPAGO = TP.CODTIPOPAGO " & vbNewLine &
             " INNER JOIN TIPOCOMPROBANTE TC ON P.CODCOMPROBANTE = TC.CODCOMPROBANTE " & vbNewLine &
             " WHERE P.CODEMPRESA =   @CODEMPRESA " & vbNewLine &
             " AND PR.CODPLANCUENTA IS NOT NULL " & vbNewLine &
             " AND PR.CODPLANCTAanticipo IS NOT NULL " & vbNewLine &
             " AND TD.CODPLANCUENTA IS NOT NULL " & vbNewLine &
             " AND TP.CODPLANCUENTA IS NOT NULL " & vbNewLine &
             " AND TC.NCREDITO = 0 " & vbNewLine &
             " AND (SELECT COUNT(M.CODPAGANZAS) FROM MOVIASIENTOMOVI M WHERE M.CODPAGANZAS = P.CODPAGANZAS) = 0 " & vbNewLine &
             " AND (SELECT COUNT(I.CODIVA) FROM PAGANZAS PA " & vbNewLine &
             " INNER JOIN PAGONOTACREDITO PNC ON PA.CODPAGANZAS = PNC.CODPAGANZAS " & vbNewLine &
             " INNER JOIN MAGICIVA MI ON PNC.CODNCREDITO = MI.CODNCREDITO " & vbNewLine &
             " INNER JOIN IVA I ON  MI.CODIVA = I.CODIVA " & vbNewLine &
             " WHERE PA.CODPAGANZAS = P.CODPAGANZAS AND I.CUENTAHABER IS NULL) = 0 " & vbNewLine &
             " " & condicionesPagos & " " & vbNewLine &
             " GROUP BY P.CODPAGANZAS, TD.CODPLANCUENTA " & vbNewLine &
             " UNION ALL " & vbNewLine &
             " /*TIPO PAGO = 'CHE' y el cheque no fue debitado*/ " & vbNewLine &
             " SELECT 2 AS ORDEN, 2 AS COLUMNA, SUM(CH.IMPORTE * P.COTIZACION1) AS IMPORTEHABER, " & vbNewLine &
             " MAX(TP.CODPLANCUENTA) AS CUENTAHABER, MAX(P.CODPAGANZAS) AS CODPAGANZAS, " & vbNewLine &
             " MAX(P.NUMCOMPROBANTE) AS NUMCOMPROBANTE, MAX(P.FECHAPAGO) AS FECHAPAGO, " & vbNewLine &
             " MAX(P.CODSUCURSAL) AS CODSUCURSAL, RTRIM(MAX(PR.APELLIDO)) + ' - ' + RTRIM(MAX(PR.NOMBRE)) AS PROVEEDOR, " & vbNewLine &
             " 'Rec.Nº: ' +  RTRIM(LTRIM(STR(MAX(P.NUMCOMPROBANTE)))) + '- ' + RTRIM(RTRIM(MAX(PR.APELLIDO))) + ' ' + RTRIM(LTRIM(MAX(PR.NOMBRE))) AS COMENTAINFORME, " & vbNewLine &
             " ISNULL((SELECT CASE MAX(TP.NUMTIPOPAGO)  WHEN 'RET' THEN  " & vbNewLine &
             " (SELECT 'Ret.Nº ' + MAX(LTRIM(RTRIM(PRET.NUMRETEN))) FROM PAGORETENCION PRET  " & vbNewLine &
             " INNER JOIN PAGORETENFACTURA PRF ON PRF.CODRETEN = PRET.CODRETEN " & vbNewLine &
             " INNER JOIN FACTURAPAGOAFECTADA FPA ON FPA.CODCOMPRA = PRF.CODCOMPRA " & vbNewLine &
             " WHERE FPA.CODPAGANZAS = P.CODPAGANZAS)END),'') AS RETNRO " & vbNewLine &
             " FROM PAGANZAS P " & vbNewLine &
             " INNER JOIN PROVEEDOR PR ON P.CODPROVEEDOR = PR.CODPROVEEDOR " & vbNewLine &
             " INNER JOIN CHEQUEEMITIDO CH ON P.CODPAGANZAS =  CH.CODPAGANZAS  AND P.CODTIPOPAGO = CH.CODTIPOPAGO " & vbNewLine &
             " INNER JOIN SUCURSAL SU ON P.CODSUCURSAL = SU.CODSUCURSAL " & vbNewLine &
             " INNER JOIN TIPOPAGO TP ON P.CODTIPOPAGO = TP.CODTIPOPAGO " & vbNewLine &
             " INNER JOIN TIPOCOMPROBANTE TC ON P.CODCOMPROBANTE = TC.CODCOMPROBANTE " & vbNewLine &
             " WHERE P.CODEMPRESA = @CODEMPRESA " & vbNewLine &
             " AND PR.CODPLANCUENTA IS NOT NULL " & vbNewLine &
             " AND PR.CODPLANCTAanticipo IS NOT NULL " & vbNewLine &
             " AND TP.CODPLANCUENTA IS NOT NULL " & vbNewLine &
             " AND TC.NCREDITO = 0  " & vbNewLine &
             " AND (SELECT COUNT(M.CODPAGANZAS) FROM MOVIASIENTOMOVI M WHERE M.CODPAGANZAS = P.CODPAGANZAS) = 0 " & vbNewLine &
             " AND (SELECT COUNT(I.CODIVA) FROM PAGANZAS PA " & vbNewLine &
             " INNER JOIN PAGONOTACREDITO PNC ON PA.CODPAGANZAS = PNC.CODPAGANZAS " & vbNewLine &
             " INNER JOIN MAGICIVA MI ON PNC.CODNCREDITO = MI.CODNCREDITO " & vbNewLine &
             " INNER JOIN IVA I ON  MI.CODIVA = I.CODIVA " & vbNewLine &
             " WHERE PA.CODPAGANZAS = P.CODPAGANZAS AND I.CUENTAHABER IS NULL) = 0 " & vbNewLine &
             " AND (SELECT COUNT(TD.CODTIPODEBITO) FROM PAGANZAS PA " & vbNewLine &
             " INNER JOIN CHEQUEEMITIDO CH ON CH.CODPAGANZAS = PA.CODPAGANZAS " & vbNewLine &
             " INNER JOIN DEBITOS D ON CH.NUMEROCHEQUE = D.NUMBOLETA AND CH.CODBANCO = D.CODBANCO  AND CH.FECHAVCTO = D.FECHAVENCIMIENTO AND CH.IMPORTE = D.IMPORTE  AND D.CODTIPODEBITO <> 8 " & vbNewLine &
             " INNER JOIN TIPODEBITO TD ON D.CODTIPODEBITO = TD.CODTIPODEBITO " & vbNewLine &
             " WHERE PA.CODPAGANZAS = P.CODPAGANZAS AND TD.CODPLANCUENTA IS NULL)  = 0 " & vbNewLine &
             " AND (SELECT COUNT(CODDEBITO) FROM DEBITOS D WHERE  CH.CODBANCO = D.CODBANCO AND CH.NUMEROCHEQUE = D.NUMBOLETA AND CH.FECHAVCTO = D.FECHAVENCIMIENTO AND CH.IMPORTE = D.IMPORTE AND D.CODTIPODEBITO <> 8  ) = 0 " & vbNewLine &
             " " & condicionesPagos & " " & vbNewLine &
             " GROUP BY P.CODPAGANZAS, TP.CODPLANCUENTA " & vbNewLine &
             " UNION ALL " & vbNewLine &
             " /*TIPO PAGO <> 'CHE' <> Nota de Credito*/ " & vbNewLine &
             " SELECT 2 AS ORDEN, 3 AS COLUMNA, /*SUM(P.IMPORTE * P.COTIZACION1) AS IMPORTEHABER, */" & vbNewLine &
             " SUM(P.IMPORTE) *   ISNULL((SELECT CASE MAX(TP.NUMTIPOPAGO)  WHEN 'RET' THEN  " & vbNewLine &
             " (SELECT max(PRET.COTIZACION1) FROM PAGORETENCION PRET  " & vbNewLine &
             " INNER JOIN PAGORETENFACTURA PRF ON PRF.CODRETEN = PRET.CODRETEN " & vbNewLine &
             " INNER JOIN FACTURAPAGOAFECTADA FPA ON FPA.CODCOMPRA = PRF.CODCOMPRA " & vbNewLine &
             " WHERE FPA.CODPAGANZAS = P.CODPAGANZAS)END),MAX(P.COTIZACION1))   AS IMPORTEHABER, " &
             " MAX(TP.CODPLANCUENTA) AS CUENTAHABER, MAX(P.CODPAGANZAS) AS CODPAGANZAS, " & vbNewLine &
             " MAX(P.NUMCOMPROBANTE) AS NUMCOMPROBANTE, MAX(P.FECHAPAGO) AS FECHAPAGO, " & vbNewLine &
             " MAX(P.CODSUCURSAL) AS CODSUCURSAL,  RTRIM(MAX(PR.APELLIDO)) + ' - ' + RTRIM(MAX(PR.NOMBRE)) AS PROVEEDOR, " & vbNewLine &
             " 'Rec.Nº:' +  RTRIM(LTRIM(STR(MAX(P.NUMCOMPROBANTE)))) + '- ' + RTRIM(RTRIM(MAX(PR.APELLIDO))) + ' ' + RTRIM(LTRIM(MAX(PR.NOMBRE))) AS COMENTAINFORME, " & vbNewLine &
             " ISNULL((SELECT CASE MAX(TP.NUMTIPOPAGO)  WHEN 'RET' THEN  " & vbNewLine &
             " (SELECT 'Ret.Nº ' + MAX(LTRIM(RTRIM(PRET.NUMRETEN))) FROM PAGORETENCION PRET  " & vbNewLine &
             " INNER JOIN PAGORETENFACTURA PRF ON PRF.CODRETEN = PRET.CODRETEN " & vbNewLine &
             " INNER JOIN FACTURAPAGOAFECTADA FPA ON FPA.CODCOMPRA = PRF.CODCOMPRA " & vbNewLine &
             " WHERE FPA.CODPAGANZAS = P.CODPAGANZAS)END),'') AS RETNRO " & vbNewLine &
             " FROM PAGANZAS P " & vbNewLine &
             " INNER JOIN PROVEEDOR PR ON P.CODPROVEEDOR = PR.CODPROVEEDOR " & vbNewLine &
             " INNER JOIN TIPOPAGO TP ON P.CODTIPOPAGO = TP.CODTIPOPAGO " & vbNewLine &
             " INNER JOIN SUCURSAL SU ON P.CODSUCURSAL = SU.CODSUCURSAL " & vbNewLine &
             " INNER JOIN TIPOCOMPROBANTE TC ON P.CODCOMPROBANTE = TC.CODCOMPROBANTE " & vbNewLine &
             " WHERE P.CODEMPRESA = @CODEMPRESA " & vbNewLine &
             " AND (SELECT COUNT(M.CODPAGANZAS) FROM MOVIASIENTOMOVI M WHERE M.CODPAGANZAS = P.CODPAGANZAS) = 0 " & vbNewLine &
             " " & condicionesPagos & " " & vbNewLine &
             " AND SUBSTRING(LTRIM(RTRIM(TP.NUMTIPOPAGO)), 1, 3) <> 'CHE' " & vbNewLine &
             " AND PR.CODPLANCUENTA IS NOT NULL " & vbNewLine &
             " AND PR.CODPLANCTAanticipo IS NOT NULL " & vbNewLine &
             " AND TP.CODPLANCUENTA IS NOT NULL " & vbNewLine &
             " AND TC.NCREDITO = 0 " & vbNewLine &
             " AND P.CODPAGANZAS NOT IN(SELECT NC.CODPAGANZAS FROM PAGONOTACREDITO NC  " & condicionesNotaCredito & " ) " & vbNewLine &
             " AND (SELECT COUNT(TD.CODTIPODEBITO) FROM PAGANZAS PA " & vbNewLine &
             " INNER JOIN CHEQUEEMITIDO CH ON CH.CODPAGANZAS = PA.CODPAGANZAS " & vbNewLine &
             " INNER JOIN DEBITOS D ON CH.NUMEROCHEQUE = D.NUMBOLETA AND CH.CODBANCO = D.CODBANCO  AND CH.FECHAVCTO = D.FECHAVENCIMIENTO AND CH.IMPORTE = D.IMPORTE  AND D.CODTIPODEBITO <> 8 " & vbNewLine &
             " INNER JOIN TIPODEBITO TD ON D.CODTIPODEBITO = TD.CODTIPODEBITO " & vbNewLine &
             " WHERE PA.CODPAGANZAS = P.CODPAGANZAS AND TD.CODPLANCUENTA IS NULL)  = 0 " & vbNewLine &
             " AND (SELECT COUNT(I.CODIVA) FROM PAGANZAS PA " & vbNewLine &
             " INNER JOIN PAGONOTACREDITO PNC ON PA.CODPAGANZAS = PNC.CODPAGANZAS " & vbNewLine &
             " INNER JOIN MAGICIVA MI ON PNC.CODNCREDITO = MI.CODNCREDITO " & vbNewLine &
             " INNER JOIN IVA I ON  MI.CODIVA = I.CODIVA " & vbNewLine &
             " WHERE PA.CODPAGANZAS = P.CODPAGANZAS AND I.CUENTAHABER IS NULL) = 0 " & vbNewLine &
             " GROUP BY P.CODPAGANZAS, TP.CODPLANCUENTA " & vbNewLine &
             " UNION ALL " & vbNewLine &
             " /*TIPO PAGO = Nota de Credito */ " & vbNewLine &
             " SELECT 2 AS ORDEN, 4 AS COLUMNA, SUM(PNC.TOTALEXENTA * PNC.COTIZACION1) + SUM(PNC.TOTALGRAVADA * PNC.COTIZACION1) - SUM(PNC.TOTALDESCUENTO * PNC.COTIZACION1) AS IMPORTEHABER, " & vbNewLine &
             " MAX(TP.CODPLANCUENTA) AS CUENTAHABER, MAX(P.CODPAGANZAS) AS CODPAGANZAS, " & vbNewLine &
             " MAX(P.NUMCOMPROBANTE) AS NUMCOMPROBANTE, MAX(P.FECHAPAGO) AS FECHAPAGO, " & vbNewLine &
             " MAX(P.CODSUCURSAL) AS CODSUCURSAL, RTRIM(MAX(PR.APELLIDO)) + ' - ' + RTRIM(MAX(PR.NOMBRE)) AS PROVEEDOR, " & vbNewLine &
             " 'Rec.Nº:' +  RTRIM(LTRIM(STR(MAX(P.NUMCOMPROBANTE)))) + '- ' + RTRIM(RTRIM(MAX(PR.APELLIDO))) + ' ' + RTRIM(LTRIM(MAX(PR.NOMBRE))) AS COMENTAINFORME, " & vbNewLine &
             " ISNULL((SELECT CASE MAX(TP.NUMTIPOPAGO)  WHEN 'RET' THEN  " & vbNewLine &
             " (SELECT 'Ret.Nº ' + MAX(LTRIM(RTRIM(PRET.NUMRETEN))) FROM PAGORETENCION PRET  " & vbNewLine &
             " INNER JOIN PAGORETENFACTURA PRF ON PRF.CODRETEN = PRET.CODRETEN " & vbNewLine &
             " INNER JOIN FACTURAPAGOAFECTADA FPA ON FPA.CODCOMPRA = PRF.CODCOMPRA " & vbNewLine &
             " WHERE FPA.CODPAGANZAS = P.CODPAGANZAS)END),'') AS RETNRO " & vbNewLine &
             " FROM PAGANZAS P " & vbNewLine &
             " INNER JOIN PROVEEDOR PR ON P.CODPROVEEDOR = PR.CODPROVEEDOR " & vbNewLine &
             " INNER JOIN TIPOPAGO TP ON P.CODTIPOPAGO = TP.CODTIPOPAGO " & vbNewLine &
             " INNER JOIN PAGONOTACREDITO PNC ON P.CODPAGANZAS = PNC.CODPAGANZAS " & vbNewLine &
             " INNER JOIN SUCURSAL SU ON P.CODSUCURSAL = SU.CODSUCURSAL " & vbNewLine &
             " INNER JOIN TIPOCOMPROBANTE TC ON P.CODCOMPROBANTE = TC.CODCOMPROBANTE " & vbNewLine &
             " WHERE P.CODEMPRESA =  @CODEMPRESA " & vbNewLine &
             " AND PR.CODPLANCUENTA IS NOT NULL " & vbNewLine &
             " AND PR.CODPLANCTAanticipo IS NOT NULL " & vbNewLine &
             " AND TP.CODPLANCUENTA IS NOT NULL " & vbNewLine &
             " AND TC.NCREDITO  = 0 " & vbNewLine &
             " AND (SELECT COUNT(M.CODPAGANZAS) FROM MOVIASIENTOMOVI M WHERE M.CODPAGANZAS = P.CODPAGANZAS) = 0 " & vbNewLine &
             " AND (SELECT COUNT(TD.CODTIPODEBITO) FROM PAGANZAS PA " & vbNewLine &
             " INNER JOIN CHEQUEEMITIDO CH ON CH.CODPAGANZAS = PA.CODPAGANZAS " & vbNewLine &
             " INNER JOIN DEBITOS D ON CH.NUMEROCHEQUE = D.NUMBOLETA AND CH.CODBANCO = D.CODBANCO  AND CH.FECHAVCTO = D.FECHAVENCIMIENTO AND CH.IMPORTE = D.IMPORTE  AND D.CODTIPODEBITO <> 8 " & vbNewLine &
             " INNER JOIN TIPODEBITO TD ON D.CODTIPODEBITO = TD.CODTIPODEBITO " & vbNewLine &
             " WHERE PA.CODPAGANZAS = P.CODPAGANZAS AND TD.CODPLANCUENTA IS NULL)  = 0 " & vbNewLine &
             " AND (SELECT COUNT(I.CODIVA) FROM PAGANZAS PA " & vbNewLine &
             " INNER JOIN PAGONOTACREDITO PNC ON PA.CODPAGANZAS = PNC.CODPAGANZAS " & vbNewLine &
             " INNER JOIN MAGICIVA MI ON PNC.CODNCREDITO = MI.CODNCREDITO " & vbNewLine &
             " INNER JOIN IVA I ON  MI.CODIVA = I.CODIVA " & vbNewLine &
             " WHERE PA.CODPAGANZAS = P.CODPAGANZAS AND I.CUENTAHABER IS NULL) = 0 " & vbNewLine &
             " " & condicionesPagos & " " & vbNewLine &
             " AND SUBSTRING(LTRIM(RTRIM(TP.NUMTIPOPAGO)), 1, 3) <> 'CHE' " & vbNewLine &
             " GROUP BY P.CODPAGANZAS, TP.CODPLANCUENTA " & vbNewLine &
             " UNION ALL " & vbNewLine &
             " /*HABER - Desglose de IVA de Nota de Credito */ " & vbNewLine &
             " SELECT 2 AS ORDEN, 5 AS COLUMNA, SUM(MI.IMPUESTO * P.COTIZACION1) AS IMPORTEHABER, " & vbNewLine &
             " MAX(I.CUENTAHABER) AS CUENTAHABER, MAX(P.CODPAGANZAS) AS CODPAGANZAS, " & vbNewLine &
             " MAX(P.NUMCOMPROBANTE) AS NUMCOMPROBANTE, MAX(P.FECHAPAGO) AS FECHAPAGO, " & vbNewLine &
             " MAX(P.CODSUCURSAL) AS CODSUCURSAL,  RTRIM(MAX(PR.APELLIDO)) + ' - ' + RTRIM(MAX(PR.NOMBRE)) AS PROVEEDOR, " & vbNewLine &
             " 'Rec.Nº:' +  RTRIM(LTRIM(STR(MAX(P.NUMCOMPROBANTE)))) + '- ' + RTRIM( RTRIM(MAX(PR.APELLIDO))) + ' ' + RTRIM(LTRIM(MAX(PR.NOMBRE))) AS COMENTAINFORME, " & vbNewLine &
             " ISNULL((SELECT CASE MAX(TP.NUMTIPOPAGO)  WHEN 'RET' THEN  " & vbNewLine &
             " (SELECT 'Ret.Nº ' + MAX(LTRIM(RTRIM(PRET.NUMRETEN))) FROM PAGORETENCION PRET  " & vbNewLine &
             " INNER JOIN PAGORETENFACTURA PRF ON PRF.CODRETEN = PRET.CODRETEN " & vbNewLine &
             " INNER JOIN FACTURAPAGOAFECTADA FPA ON FPA.CODCOMPRA = PRF.CODCOMPRA " & vbNewLine &
             " WHERE FPA.CODPAGANZAS = P.CODPAGANZAS)END),'') AS RETNRO " & vbNewLine &
             " FROM PAGANZAS P " & vbNewLine &
             " INNER JOIN PROVEEDOR PR ON P.CODPROVEEDOR = PR.CODPROVEEDOR " & vbNewLine &
             " INNER JOIN TIPOPAGO TP ON P.CODTIPOPAGO = TP.CODTIPOPAGO " & vbNewLine &
             " INNER JOIN PAGONOTACREDITO PNC ON P.CODPAGANZAS = PNC.CODPAGANZAS " & vbNewLine &
             " INNER JOIN MAGICIVA MI ON PNC.CODNCREDITO = MI.CODNCREDITO " & vbNewLine &
             " INNER JOIN IVA I ON  MI.CODIVA = I.CODIVA " & vbNewLine &
             " INNER JOIN SUCURSAL SU ON P.CODSUCURSAL = SU.CODSUCURSAL " & vbNewLine &
             " INNER JOIN TIPOCOMPROBANTE TC ON P.CODCOMPROBANTE = TC.CODCOMPROBANTE " & vbNewLine &
             " WHERE P.CODEMPRESA =  @CODEMPRESA " & vbNewLine &
             " AND PR.CODPLANCUENTA IS NOT NULL " & vbNewLine &
             " AND PR.CODPLANCTAanticipo IS NOT NULL " & vbNewLine &
             " AND TP.CODPLANCUENTA IS NOT NULL " & vbNewLine &
             " AND TC.NCREDITO = 0 " & vbNewLine &
             " AND I.CUENTAHABER IS NOT NULL " & vbNewLine &
             " AND (SELECT COUNT(M.CODPAGANZAS) FROM MOVIASIENTOMOVI M WHERE M.CODPAGANZAS = P.CODPAGANZAS) = 0 " & vbNewLine &
             " AND (SELECT COUNT(TD.CODTIPODEBITO) FROM PAGANZAS PA " & vbNewLine &
             " INNER JOIN CHEQUEEMITIDO CH ON CH.CODPAGANZAS = PA.CODPAGANZAS " & vbNewLine &
             " INNER JOIN DEBITOS D ON CH.NUMEROCHEQUE = D.NUMBOLETA AND CH.CODBANCO = D.CODBANCO  AND CH.FECHAVCTO = D.FECHAVENCIMIENTO AND CH.IMPORTE = D.IMPORTE  AND D.CODTIPODEBITO <> 8 " & vbNewLine &
             " INNER JOIN TIPODEBITO TD ON D.CODTIPODEBITO = TD.CODTIPODEBITO " & vbNewLine &
             " WHERE PA.CODPAGANZAS = P.CODPAGANZAS AND TD.CODPLANCUENTA IS NULL)  = 0 " & vbNewLine &
             " " & condicionesPagos & " " & vbNewLine &
             " AND SUBSTRING(LTRIM(RTRIM(TP.NUMTIPOPAGO)), 1, 3) <> 'CHE' " & vbNewLine &
             " GROUP BY P.CODPAGANZAS, I.CUENTAHABER " & vbNewLine &
             " ORDER BY FECHAPAGO, NUMCOMPROBANTE, CODPAGANZAS, ORDEN, COLUMNA " & vbNewLine &
             " OPEN CURSORMOVIASIENTO " & vbNewLine &
             " FETCH NEXT FROM CURSORMOVIASIENTO INTO @ORDEN, @COLUMNA, @IMPORTE, @CUENTACONTABLE, @CODPAGANZA, " & vbNewLine &
             " @NUMCOMPROBANTE, @FECHA, @CODSUCURSAL, @PROV, @COMENTAINFORME, @RETNRO  " & vbNewLine &
             " WHILE @@FETCH_STATUS = 0 " & vbNewLine &
             " BEGIN " & vbNewLine &
             " IF  @CODANTERIOR <> @CODPAGANZA " & vbNewLine &
             " BEGIN " & vbNewLine &
             " SET @CODASIENTO = @CODASIENTO + 1 " & vbNewLine &
             " SET @NUMMOVIMIENTO = @NUMMOVIMIENTO + 1 " & vbNewLine &
             " SET @CODDETASIENTO = 0 " & vbNewLine &
             " SET @CONTADOR = @CONTADOR + 1 " & vbNewLine &
             " /*SET @COMENTARIO = SUBSTRING('Rec.Nº: ' + RTRIM(@NUMCOMPROBANTE) + ' - ' +  RTRIM(@PROV),1,80) */ " & vbNewLine &
             " SET @CODANTERIOR = @CODPAGANZA " & vbNewLine &
             " SET @SUMADEBE = 0 " & vbNewLine &
             " SET @SUMAHABER = 0 " & vbNewLine &
             " SET @DIFERENCIA = 0 " & vbNewLine &
             " /*MOVIASIENTO*/ " & vbNewLine &
             " INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, " & vbNewLine &
             " CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2) " & vbNewLine &
             " VALUES(@CODASIENTO, @CODSUCURSAL, @CODSISTEMAS, @CODMODULO, @CODUSUARIO, @CODEMPRESA, " & vbNewLine &
             " @CENTROCOSTO, @NUMMOVIMIENTO, GETDATE(), @CODMONEDAP, @FECHA, @COTIZACION1P, @COTIZACION2P) " & vbNewLine &
             " /*MOVIASIENTOMOVI*/ " & vbNewLine &
             " INSERT INTO MOVIASIENTOMOVI(CODPAGANZAS, CODASIENTO) " & vbNewLine &
             " VALUES (@CODPAGANZA, @CODASIENTO) " & vbNewLine &
             " END " & vbNewLine &
             " IF  @ORDEN = 1 " & vbNewLine &
             " BEGIN " & vbNewLine &
             " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbNewLine &
             " /*SET @COMENTARIO =  SUBSTRING(@COMENTAINFORME,1,80)*/ " & vbNewLine &
             " SET @COMENTARIO =  SUBSTRING(@COMENTAINFORME,1,80) " & vbNewLine &
             " /*MOVIASIENTODET*/ " & vbNewLine &
             " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbNewLine &
             " VALUES(@CODDETASIENTO, @CODASIENTO, @CUENTACONTABLE, @COMENTARIO, ROUND(@IMPORTE,0), 0) " & vbNewLine &
             " SET @SUMADEBE = @SUMADEBE + ROUND(@IMPORTE,0) " & vbNewLine &
             " END " & vbNewLine &
             " ELSE " & vbNewLine &
             " BEGIN " & vbNewLine &
             " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbNewLine &
             " IF @RETNRO <> ''  " & vbNewLine &
             " BEGIN SET @COMENTARIO = SUBSTRING(@RETNRO + ' Rec.Nº: ' + RTRIM(@NUMCOMPROBANTE) + ' - ' + RTRIM(@PROV),1,80)  END " & vbNewLine &
             " ELSE " & vbNewLine &
             " BEGIN  SET @COMENTARIO =  SUBSTRING(@COMENTAINFORME,1,80)   END " & vbNewLine &
             " /*MOVIASIENTODET*/ " & vbNewLine &
             " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbNewLine &
             " VALUES(@CODDETASIENTO, @CODASIENTO, @CUENTACONTABLE, @COMENTARIO, 0,  ROUND(@IMPORTE,0)) " & vbNewLine &
             " SET @SUMAHABER = @SUMAHABER + ROUND(@IMPORTE,0) " & vbNewLine &
             " END " & vbNewLine &
             " FETCH NEXT FROM CURSORMOVIASIENTO INTO @ORDEN, @COLUMNA, @IMPORTE, @CUENTACONTABLE, @CODPAGANZA, " & vbNewLine &
             " @NUMCOMPROBANTE, @FECHA, @CODSUCURSAL, @PROV, @COMENTAINFORME, @RETNRO " & vbNewLine &
             "    IF  @@FETCH_STATUS <> 0 OR @CODANTERIOR <> @CODPAGANZA " & vbNewLine &
             " BEGIN " & vbNewLine &
             " SET @DIFERENCIA = ABS(@SUMADEBE - @SUMAHABER) " & vbNewLine &
             " SET @CUEDIFCAMNEGATIVA = ISNULL((SELECT CODPLANCUENTA FROM TIPOGASTODET WHERE NUMTIPOGASTODET = 'DCN' AND CODEMPRESA = @CODEMPRESA),0) " & vbNewLine &
             " SET @CUEDIFCAMPOSITIVA = ISNULL((SELECT CODPLANCUENTA FROM TIPOGASTODET WHERE NUMTIPOGASTODET = 'DCP' AND CODEMPRESA = @CODEMPRESA),0) " & vbNewLine &
             " IF @SUMADEBE > @SUMAHABER " & vbNewLine &
             " BEGIN " & vbNewLine &
             "     If (select max(CODMONEDA) from paganzas where codpaganzas = @CODANTERIOR) = @CODMONEDAP " & vbNewLine &
             "     BEGIN " & vbNewLine &
             "       UPDATE MOVIASIENTODET SET IMPORTEHABER = IMPORTEHABER + @DIFERENCIA " & vbNewLine &
             "       WHERE CODASIENTO = @CODASIENTO AND CODDETASIENTO = @CODDETASIENTO " & vbNewLine &
             "     End " & vbNewLine &
             "     ELSE " & vbNewLine &
             "     BEGIN " & vbNewLine &
             "       SET @COMENTARIO =  SUBSTRING('Diferencia de Cambio',1,80)    " & vbNewLine &
             "       SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbNewLine &
             "       /*MOVIASIENTODET*/ " & vbNewLine &
             "       INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbNewLine &
             "       VALUES(@CODDETASIENTO, @CODASIENTO, @CUEDIFCAMNEGATIVA, @COMENTARIO, 0,  ROUND(@DIFERENCIA,0)) " & vbNewLine &
             "     End" & vbNewLine &
             " END " & vbNewLine &
             " IF @SUMAHABER > @SUMADEBE " & vbNewLine &
             " BEGIN " & vbNewLine &
             "     If (select max(CODMONEDA) from paganzas where codpaganzas = @CODANTERIOR)  = @CODMONEDAP " & vbNewLine &
             "     BEGIN " & vbNewLine &
             "       UPDATE MOVIASIENTODET SET IMPORTEDEBE = IMPORTEDEBE + @DIFERENCIA " & vbNewLine &
             "       WHERE CODASIENTO = @CODASIENTO AND CODDETASIENTO = @CODDETASIENTO " & vbNewLine &
             "     End " & vbNewLine &
             "     ELSE " & vbNewLine &
             "     BEGIN " & vbNewLine &
             "       SET @COMENTARIO =  SUBSTRING('Diferencia de Cambio',1,80)    " & vbNewLine &
             "       SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbNewLine &
             "       /*MOVIASIENTODET*/ " & vbNewLine &
             "       INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbNewLine &
             "       VALUES(@CODDETASIENTO, @CODASIENTO, @CUEDIFCAMPOSITIVA, @COMENTARIO, ROUND(@DIFERENCIA,0), 0) " & vbNewLine &
             "     End" & vbNewLine &
             " END " & vbNewLine &
             " END " & vbNewLine &
             " END " & vbNewLine &
             " CLOSE CURSORMOVIASIENTO " & vbNewLine &
             " DEALLOCATE CURSORMOVIASIENTO " & vbNewLine &
             " SELECT @CONTADOR AS CONTADOR "


        ' Everything from opening the connection to Commit sits inside this Try. A failure
        ' anywhere in the batch therefore ends in a rollback and the fixed error text rather than
        ' an exception thrown to the caller.
        Try
            ser = New BD.ABD
            cnn = New SqlConnection
            ' The connection returned by ser.Abrir is the one the transaction runs on. It is also
            ' the one handed to ser.Cerrar in the outer Finally.
            cnn = ser.Abrir()

            ' The inserts of headers, payment links, detail lines and balancing adjustments are
            ' committed or rolled back together. A payment therefore never stays linked in
            ' MOVIASIENTOMOVI without its detail lines. The transaction name is reused by Rollback
            ' below.
            myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "IntegracionPagos")

            cmd.Connection = cnn
            ' A SqlCommand on a connection with a pending local transaction must have that
            ' transaction set. Without it, ExecuteReader throws instead of running the batch.
            cmd.Transaction = myTrans
            cmd.CommandText = sql
            ' CommandTimeout is in seconds, so 300000 allows roughly 83 hours. This keeps the
            ' cursor batch over many payments from being cut off by the 30-second default.
            cmd.CommandTimeout = 300000

            ' The batch's only result set is the final SELECT @CONTADOR. The DECLARE, SET, INSERT
            ' and UPDATE statements return no rows, so the reader's first row is the count.
            dr = cmd.ExecuteReader()
            Dim msg As String = ""
            Try
                dr.Read()
                ' CONTADOR comes back as a numeric value and is converted to Long on assignment.
                contadorAsientosGenerados = dr.Item("CONTADOR")
            Catch ex As Exception
                ' The exception is rethrown so the outer Catch rolls back. The Finally below still
                ' closes the reader first.
                Throw
            Finally
                ' Closing the reader frees the connection for the Commit or Rollback that follows.
                dr.Close()
            End Try
            ' Zero means no payment passed the batch's filters, so no entry was written and the
            ' commit below has nothing to keep.
            If (contadorAsientosGenerados = 0) Then
                msg = "No existen comprobantes para la integración!"
            Else
                ' detalleDevolucion, not declared here, chooses between a message with the count
                ' and a generic one. For example, a count of 3 gives "Se han Integrado 3
                ' Comprobantes...".
                If (detalleDevolucion) Then
                    msg = "Se han Integrado " & contadorAsientosGenerados & " Comprobantes..."
                Else
                    msg = "Registros Generados..."
                End If
            End If
            ' The commit happens only after the count has been read and the reader closed. Until
            ' then, none of the batch's inserts are visible outside the transaction.
            myTrans.Commit()
            Return msg
        Catch ex As Exception
            ' The full exception text is shown in a message box before any rollback is attempted.
            MsgBox(ex.ToString())
            Try
                ' Rolling back with the name given in BeginTransaction undoes the whole
                ' transaction, not just a savepoint.
                If myTrans IsNot Nothing Then myTrans.Rollback("IntegracionPagos")
            Catch oEx As Exception
                ' If Rollback itself throws, the same error text is returned here whenever the
                ' transaction still reports a connection.
                If Not myTrans.Connection Is Nothing Then
                    Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                End If
            Finally
            End Try
            ' Reached after a successful rollback, or after a failed one whose transaction no
            ' longer has a connection. The caller gets the same text for every failure.
            Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
        Finally
            ' Runs on both success and failure, after the return value is set, so the connection
            ' from ser.Abrir is always passed back to ser.Cerrar.
            ser.Cerrar(cnn)
        End Try
    End Function

#End Region

End Class
End Namespace
