Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports BD.Datos
Imports SentFuncion.Funcion
Imports System.Data
Imports SentParametros.prmUsuario
Imports SentParametros.Utilidad

Namespace WelriTix
Partial Public Class ProcesoIntegracionContable


    ''' <summary>
    ''' Turns pending supplier payment applications into balanced journal entries, choosing the
    ''' credit lines by how each payment was settled: cheques the bank has debited, cheques not yet
    ''' debited, other payment types, and payments tied to credit notes. Today's selling rates and
    ''' the caller's two filter strings are spliced into one T-SQL batch. The batch first collects
    ''' debit amounts into a table variable, then walks debits and credits together. For each
    ''' application and purchase pair it opens one MOVIASIENTO header, writes its lines and adds a
    ''' MOVIASIENTOMOVI link. It runs in a named transaction, and its entry count becomes the
    ''' returned message. Failures are shown, rolled back and reported.
    ''' </summary>
    Public Function PagosAProveedoresAplicacionNoUsar(ByVal codEmpresa As Long, ByVal codUsuario As Long, ByVal CodModulo As Long, ByVal candecimalesimporte As Integer, ByVal codMonedaPrincipal As Long, ByVal CodSucursal As Long, ByVal CodCentroCosto As Long, ByVal condicionesPagos As String, ByVal condicionesNotaCredito As String) As String

        ' Receives CONTADOR from the batch, the number of entries opened, which picks between the
        ' two result messages.
        Dim cantComprobantes As Long

        dt = New System.Data.DataTable
        ' Rates for codMonedaPrincipal on today's short date come from Moneda_Cotizacion, and row
        ' 0 must exist. This precedes the Try, so a missing row or column reaches the caller with
        ' no message box, rollback or connection.
        dt = sentFuncion.Moneda_Cotizacion(codEmpresa, codMonedaPrincipal, Now.ToShortDateString).Tables("Table")
        cotizacion1 = dt.Rows(0)("Cotizacion1venta")
        ' Dots are removed before the comma becomes a dot, so text like 1.234,5678 turns into
        ' 1234.5678 and reads as a SQL numeric literal. Reversing the two calls would erase the
        ' decimal separator.
        cotizacion1 = cotizacion1.Replace(".", "")
        cotizacion1 = cotizacion1.Replace(",", ".")
        cotizacion2 = dt.Rows(0)("Cotizacion2venta")
        ' Cotizacion2venta gets the same treatment. The two rates are stored only on each
        ' MOVIASIENTO header, while line amounts use each payment's own cotizacion1mr.
        cotizacion2 = cotizacion2.Replace(".", "")
        cotizacion2 = cotizacion2.Replace(",", ".")
        ' The first cursor fills @TABLA with ORDEN 1 debit rows, one per CODAPLICACION and
        ' CODCOMPRA within each branch, holding SUM(IMPmonpago * cotizacion1mr) on the supplier's
        ' CODPLANCUENTA. It unions three branches: payment types not starting with CHE; CHE
        ' payments whose cheque number appears in DEBITOS for the same bank; and CHE payments
        ' whose cheque has no DEBITOS row and whose paganza has no debited cheque at all. The
        ' provider text is cut to 70 characters. Debit lines take COMENTAINFORME. Credit lines use
        ' a non-empty RETNRO with receipt and provider instead, cut to 80 characters.
        sql = ""
        ' Every branch that reads the payment tables keeps only the company's applications that
        ' meet all of these: the supplier has CODPLANCUENTA and CODPLANCTAANTICIPO, the payment
        ' type has CODPLANCUENTA, and the voucher type has NCREDITO = 0. The application has no
        ' MOVIASIENTOMOVI row for the same CODAPLICACION and CODPAGOAFECTADA, and the paganza has
        ' no credit note IVA lacking CUENTAHABER. condicionesPagos is pasted into each of those
        ' branches with every FECHA renamed ARP.FECHAAPLICACION, so it must be empty or begin with
        ' AND. condicionesNotaCredito follows FROM PAGONOTACREDITO NC, so it must be empty or
        ' valid there.
        sql = " DECLARE @CODAPLICACION NUMERIC(18), @IMPORTE NUMERIC(18,5), @CUENTACONTABLE NUMERIC(25), " & vbNewLine & _
              " @NUMCOMPROBANTE VARCHAR(30), @FECHA DATETIME, @CODSUCURSAL NUMERIC(9), @ORDEN INT " & vbNewLine & _
              " DECLARE @TABLA TABLE(ORDEN INT, CODAPLICACION NUMERIC(18), IMPORTE NUMERIC(18,5), CUENTADEBE NUMERIC(25), " & vbNewLine & _
              " NUMCOMPROBANTE VARCHAR(30) COLLATE MODERN_SPANISH_CI_AS , FECHA DATETIME, CODSUCURSAL NUMERIC(9), PROV VARCHAR(90) COLLATE MODERN_SPANISH_CI_AS, " & vbNewLine & _
              " COMENTAINFORME VARCHAR(180)COLLATE MODERN_SPANISH_CI_AS, RETNRO VARCHAR(180)COLLATE MODERN_SPANISH_CI_AS , CODCOMPRA NUMERIC(18), CODPAGOAFECTADA NUMERIC(18)  ) " & vbNewLine & _
              " DECLARE @CODEMPRESA NUMERIC(9), @COLUMNA INT, @CODANTERIOR NUMERIC(18), @CODCOMPRAANTERIOR NUMERIC(18), @CODCOMPRA NUMERIC(18), @CODPAGOAFECTADA NUMERIC(18), " & vbNewLine & _
              " @CODMONEDAP NUMERIC(9), @COTIZACION1P NUMERIC(18,5), @COTIZACION2P NUMERIC(18,5), " & vbNewLine & _
              " @CENTROCOSTO NUMERIC(9), @CODASIENTO NUMERIC(18), @NUMMOVIMIENTO NUMERIC(18), @CONTADOR NUMERIC(18), " & vbNewLine & _
              " @CODSISTEMAS NUMERIC(9), @CODMODULO NUMERIC(9), @CODUSUARIO NUMERIC(9), @CODDETASIENTO INT, @COMENTARIO VARCHAR(80) " & vbNewLine & _
              " DECLARE @SUMADEBE NUMERIC(18,5), @SUMAHABER NUMERIC(18,5), @DIFERENCIA NUMERIC(18,5), @PROV VARCHAR(90)  " & vbNewLine & _
              " DECLARE @COMENTAINFORME VARCHAR(180), @RETNRO VARCHAR (100) " & vbNewLine & _
              " SET @CODEMPRESA = " & codEmpresa & " " & vbNewLine & _
              " SET @CODUSUARIO = " & codUsuario & " " & vbNewLine & _
              " SET @CENTROCOSTO = " & CodCentroCosto & " " & vbNewLine & _
              " SET @CODMONEDAP = " & codMonedaPrincipal & " " & vbNewLine & _
              " SET @COTIZACION1P =  " & cotizacion1 & "  " & vbNewLine & _
              " SET @COTIZACION2P = " & cotizacion2 & " " & vbNewLine & _
              " SET @CONTADOR = 0 " & vbNewLine & _
              " SET @CODANTERIOR = 0 " & vbNewLine & _
              " SET @CODCOMPRAANTERIOR = 0 " & vbNewLine & _
              " /*DEBE*/ " & vbNewLine & _
              " DECLARE CURSORPAGODEBE CURSOR  FOR " & vbNewLine & _
              " SELECT ARP.CODAPLICACION AS CODAPLICACION, SUM(ARP.IMPmonpago * p.cotizacion1mr) AS IMPORTE, " & vbNewLine & _
              "  MAX(PR.CODPLANCUENTA) AS CUENTADEBE, " & vbNewLine & _
              " MAX(P.NUMCOMPROBANTE) AS NUMCOMPROBANTE, MAX(ARP.FECHAAPLICACION) AS FECHAPAGO, MAX(P.CODSUCURSAL) AS CODSUCURSAL, " & vbNewLine & _
              " RTRIM(MAX(PR.APELLIDO)) + ' ' + RTRIM(MAX(PR.NOMBRE)) AS PROVEEDOR, " & vbNewLine & _
              " 'Rec.Nº:' +   RTRIM(LTRIM(STR(MAX(P.NUMCOMPROBANTE)))) + '- ' + 'Fac.Nro: ' + (select rtrim(numcompra) from compras where codcompra=arp.codcompra) + '- ' + RTRIM(RTRIM(MAX(PR.APELLIDO))) + ' ' + RTRIM(LTRIM(MAX(PR.NOMBRE))) AS COMENTAINFORME, " & vbNewLine & _
              " ISNULL((SELECT CASE MAX(TP.NUMTIPOPAGO)  WHEN 'RET' THEN  " & vbNewLine & _
              " (SELECT 'Ret Nº ' + MAX(LTRIM(RTRIM(PRET.NUMRETEN))) FROM PAGORETENCION PRET  " & vbNewLine & _
              " INNER JOIN PAGORETENFACTURA PRF ON PRF.CODRETEN = PRET.CODRETEN " & vbNewLine & _
              " INNER JOIN FACTURAPAGOAFECTADA FPA ON FPA.CODCOMPRA = PRF.CODCOMPRA " & vbNewLine & _
              " WHERE FPA.CODPAGANZAS = max(P.CODPAGANZAS) AND max(ARP.CODPAGANZAS) = max(P.CODPAGANZAS))END),'') AS RETNRO, ARP.CODCOMPRA, MAX(ARP.CODPAGOAFECTADA) AS CODPAGOAFECTADA  " & vbNewLine & _
              " FROM PAGANZAS P " & vbNewLine & _
              " INNER JOIN PROVEEDOR PR ON P.CODPROVEEDOR = PR.CODPROVEEDOR " & vbNewLine & _
              " INNER JOIN TIPOPAGO TP ON  P.CODTIPOPAGO = TP.CODTIPOPAGO " & vbNewLine & _
              " INNER JOIN SUCURSAL SU ON P.CODSUCURSAL = SU.CODSUCURSAL " & vbNewLine & _
              " INNER JOIN TIPOCOMPROBANTE TC ON P.CODCOMPROBANTE = TC.CODCOMPROBANTE " & vbNewLine & _
              " INNER JOIN APLICACIONRECIBOPAGO ARP ON ARP.CODPAGANZAS = P.CODPAGANZAS " & vbNewLine & _
              " WHERE PR.CODPLANCUENTA IS NOT NULL AND PR.CODPLANCTAANTICIPO IS NOT NULL " & vbNewLine & _
              " AND TP.CODPLANCUENTA IS NOT NULL " & vbNewLine & _
              " AND SUBSTRING(LTRIM(RTRIM(TP.NUMTIPOPAGO)), 1, 3) <> 'CHE' " & vbNewLine & _
              " AND TC.NCREDITO = 0 " & vbNewLine & _
              " AND P.CODEMPRESA =  @CODEMPRESA " & vbNewLine & _
              " AND (SELECT COUNT(M.CODAPLICACION) FROM MOVIASIENTOMOVI M WHERE M.CODAPLICACION = ARP.CODAPLICACION AND M.CODPAGOAFECTADA = ARP.CODPAGOAFECTADA) = 0 " & vbNewLine & _
              " AND (SELECT COUNT(TD.CODTIPODEBITO) FROM PAGANZAS PA " & vbNewLine & _
              " INNER JOIN CHEQUEEMITIDO CH ON CH.CODPAGANZAS = PA.CODPAGANZAS " & vbNewLine & _
              " INNER JOIN DEBITOS D ON CH.NUMEROCHEQUE = D.NUMBOLETA AND CH.CODBANCO = D.CODBANCO " & vbNewLine & _
              " INNER JOIN TIPODEBITO TD ON D.CODTIPODEBITO = TD.CODTIPODEBITO " & vbNewLine & _
              " WHERE PA.CODPAGANZAS = P.CODPAGANZAS AND TD.CODPLANCUENTA IS NULL) = 0 " & vbNewLine & _
              " AND (SELECT COUNT(I.CODIVA) FROM PAGANZAS PA " & vbNewLine & _
              " INNER JOIN PAGONOTACREDITO PNC ON PA.CODPAGANZAS = PNC.CODPAGANZAS " & vbNewLine & _
              " INNER JOIN MAGICIVA MI ON PNC.CODNCREDITO = MI.CODNCREDITO " & vbNewLine & _
              " INNER JOIN IVA I ON  MI.CODIVA = I.CODIVA " & vbNewLine & _
              " WHERE PA.CODPAGANZAS = P.CODPAGANZAS AND I.CUENTAHABER IS NULL) = 0 " & vbNewLine & _
              " " & condicionesPagos.Replace("FECHA", "ARP.FECHAAPLICACION") & " " & vbNewLine & _
              " GROUP BY ARP.CODAPLICACION, ARP.CODCOMPRA " & vbNewLine & _
              " UNION ALL " & vbNewLine & _
              " /*Forma de Pago = CHE y fue debitado */ " & vbNewLine & _
              " SELECT ARP.CODAPLICACION AS CODAPLICACION, SUM(ARP.IMPmonpago * p.cotizacion1mr) AS IMPORTE, " & vbNewLine & _
              " MAX(PR.CODPLANCUENTA) AS CUENTADEBE, " & vbNewLine & _
              " MAX(P.NUMCOMPROBANTE) AS NUMCOMPROBANTE, MAX(ARP.FECHAAPLICACION) AS FECHAPAGO, MAX(P.CODSUCURSAL) AS CODSUCURSAL, " & vbNewLine & _
              " RTRIM(MAX(PR.APELLIDO)) + ' ' + RTRIM(MAX(PR.NOMBRE)) AS PROVEEDOR, " & vbNewLine & _
              " 'Ch.Nº' + LTRIM(RTRIM(STR(MAX(CH.NUMEROCHEQUE)))) + ' -' + 'Rec.Nº:' + RTRIM(LTRIM(STR(MAX(P.NUMCOMPROBANTE)))) + '- ' + RTRIM( RTRIM(MAX(PR.APELLIDO))) + ' ' + RTRIM(LTRIM(MAX(PR.NOMBRE))) AS COMENTAINFORME, " & vbNewLine & _
              " ISNULL((SELECT CASE MAX(TP.NUMTIPOPAGO)  WHEN 'RET' THEN  " & vbNewLine & _
              " (SELECT 'Ret.Nº ' + MAX(LTRIM(RTRIM(PRET.NUMRETEN))) FROM PAGORETENCION PRET  " & vbNewLine & _
              " INNER JOIN PAGORETENFACTURA PRF ON PRF.CODRETEN = PRET.CODRETEN " & vbNewLine & _
              " INNER JOIN FACTURAPAGOAFECTADA FPA ON FPA.CODCOMPRA = PRF.CODCOMPRA " & vbNewLine & _
              " WHERE FPA.CODPAGANZAS = max(P.CODPAGANZAS) AND max(ARP.CODPAGANZAS) = max(P.CODPAGANZAS))END),'') AS RETNRO, ARP.CODCOMPRA, MAX(ARP.CODPAGOAFECTADA) AS CODPAGOAFECTADA " & vbNewLine & _
              " FROM PAGANZAS P " & vbNewLine & _
              " INNER JOIN PROVEEDOR PR ON P.CODPROVEEDOR = PR.CODPROVEEDOR " & vbNewLine & _
              " INNER JOIN TIPOPAGO TP ON P.CODTIPOPAGO = TP.CODTIPOPAGO " & vbNewLine & _
              " INNER JOIN SUCURSAL SU ON  P.CODSUCURSAL = SU.CODSUCURSAL " & vbNewLine & _
              " INNER JOIN CHEQUEEMITIDO CH ON CH.CODPAGANZAS = P.CODPAGANZAS " & vbNewLine & _
              " /*INNER JOIN DEBITOS D ON CH.NUMEROCHEQUE = D.NUMBOLETA AND CH.CODBANCO = D.CODBANCO " & vbNewLine & _
              " INNER JOIN TIPODEBITO TD ON D.CODTIPODEBITO = TD.CODTIPODEBITO */" & vbNewLine & _
              " INNER JOIN TIPOCOMPROBANTE TC ON P.CODCOMPROBANTE = TC.CODCOMPROBANTE " & vbNewLine & _
              " INNER JOIN APLICACIONRECIBOPAGO ARP ON ARP.CODPAGANZAS = P.CODPAGANZAS " & vbNewLine & _
              " WHERE PR.CODPLANCUENTA IS NOT NULL AND PR.CODPLANCTAANTICIPO IS NOT NULL " & vbNewLine & _
              " AND TP.CODPLANCUENTA IS NOT NULL " & vbNewLine & _
              " /*AND TD.CODPLANCUENTA IS NOT NULL */" & vbNewLine & _
              " AND SUBSTRING(LTRIM(RTRIM(TP.NUMTIPOPAGO)), 1, 3) = 'CHE' " & vbNewLine & _
              " AND TC.NCREDITO = 0 " & vbNewLine & _
              " AND P.CODEMPRESA =  @CODEMPRESA " & vbNewLine & _
              " AND (SELECT COUNT(M.CODAPLICACION) FROM MOVIASIENTOMOVI M WHERE M.CODAPLICACION = ARP.CODAPLICACION AND M.CODPAGOAFECTADA = ARP.CODPAGOAFECTADA) = 0 " & vbNewLine & _
              " AND (SELECT COUNT(I.CODIVA) FROM PAGANZAS PA " & vbNewLine & _
              " INNER JOIN PAGONOTACREDITO PNC ON PA.CODPAGANZAS = PNC.CODPAGANZAS " & vbNewLine & _
              " INNER JOIN MAGICIVA MI ON PNC.CODNCREDITO = MI.CODNCREDITO " & vbNewLine & _
              " INNER JOIN IVA I ON  MI.CODIVA = I.CODIVA " & vbNewLine & _
              " WHERE PA.CODPAGANZAS = P.CODPAGANZAS AND I.CUENTAHABER IS NULL) = 0 " & vbNewLine & _
              " " & condicionesPagos.Replace("FECHA", "ARP.FECHAAPLICACION") & " " & vbNewLine & _
              " AND RTRIM(NUMEROCHEQUE) IN (  SELECT RTRIM(NUMBOLETA) FROM DEBITOS D   WHERE CH.CODBANCO = D.CODBANCO )  GROUP BY ARP.CODAPLICACION, ARP.CODCOMPRA" & vbNewLine & _
              " UNION ALL " & vbNewLine & _
              " /*Forma de Pago = CHE y NO fue debitado -MODIFICADO 16/04/2014 PEREZ- los no debitados cuya paganza no tenga algun otro cheque SI debitado para el mismo recibo */ " & vbNewLine & _
              " SELECT  ARP.CODAPLICACION AS CODAPLICACION, SUM(ARP.IMPmonpago * p.cotizacion1mr) AS IMPORTE, " & vbNewLine & _
              " MAX(PR.CODPLANCUENTA) AS CUENTADEBE, " & vbNewLine & _
              " MAX(P.NUMCOMPROBANTE) AS NUMCOMPROBANTE, MAX(ARP.FECHAAPLICACION) AS FECHAPAGO, MAX(P.CODSUCURSAL) AS CODSUCURSAL, " & vbNewLine & _
              " RTRIM(MAX(PR.APELLIDO)) + ' ' + RTRIM(MAX(PR.NOMBRE)) AS PROVEEDOR, " & vbNewLine & _
              " 'Rec.Nº:' +   RTRIM(LTRIM(STR(MAX(P.NUMCOMPROBANTE)))) + '- ' + 'Fac.Nro: ' + (select rtrim(numcompra) from compras where codcompra=arp.codcompra) + '- ' + RTRIM(RTRIM(MAX(PR.APELLIDO))) + ' ' + RTRIM(LTRIM(MAX(PR.NOMBRE))) AS COMENTAINFORME, " & vbNewLine & _
              " ISNULL((SELECT CASE MAX(TP.NUMTIPOPAGO)  WHEN 'RET' THEN  " & vbNewLine & _
              " (SELECT 'Ret.Nº ' + MAX(LTRIM(RTRIM(PRET.NUMRETEN))) FROM PAGORETENCION PRET  " & vbNewLine & _
              " INNER JOIN PAGORETENFACTURA PRF ON PRF.CODRETEN = PRET.CODRETEN " & vbNewLine & _
              " INNER JOIN FACTURAPAGOAFECTADA FPA ON FPA.CODCOMPRA = PRF.CODCOMPRA " & vbNewLine & _
              " WHERE FPA.CODPAGANZAS = max(P.CODPAGANZAS) AND max(ARP.CODPAGANZAS) = max(P.CODPAGANZAS))END),'') AS RETNRO, ARP.CODCOMPRA, MAX(ARP.CODPAGOAFECTADA) AS CODPAGOAFECTADA  " & vbNewLine & _
              " FROM PAGANZAS P " & vbNewLine & _
              " INNER JOIN PROVEEDOR PR ON P.CODPROVEEDOR = PR.CODPROVEEDOR " & vbNewLine & _
              " INNER JOIN TIPOPAGO TP ON P.CODTIPOPAGO = TP.CODTIPOPAGO " & vbNewLine & _
              " INNER JOIN SUCURSAL SU ON  P.CODSUCURSAL = SU.CODSUCURSAL " & vbNewLine & _
              " INNER JOIN CHEQUEEMITIDO CH ON CH.CODPAGANZAS = P.CODPAGANZAS " & vbNewLine & _
              " INNER JOIN TIPOCOMPROBANTE TC ON P.CODCOMPROBANTE = TC.CODCOMPROBANTE " & vbNewLine & _
              " INNER JOIN APLICACIONRECIBOPAGO ARP ON ARP.CODPAGANZAS = P.CODPAGANZAS " & vbNewLine & _
              " WHERE PR.CODPLANCUENTA IS NOT NULL " & vbNewLine & _
              " AND PR.CODPLANCTAanticipo IS NOT NULL " & vbNewLine & _
              " AND TP.CODPLANCUENTA IS NOT NULL " & vbNewLine & _
              " AND SUBSTRING(LTRIM(RTRIM(TP.NUMTIPOPAGO)), 1, 3) = 'CHE' " & vbNewLine & _
              " AND TC.NCREDITO = 0 " & vbNewLine & _
              " AND P.CODEMPRESA =  @CODEMPRESA " & vbNewLine & _
              " AND (SELECT COUNT(M.CODAPLICACION) FROM MOVIASIENTOMOVI M WHERE M.CODAPLICACION = ARP.CODAPLICACION AND M.CODPAGOAFECTADA = ARP.CODPAGOAFECTADA) = 0 " & vbNewLine & _
              " AND (SELECT COUNT(I.CODIVA) FROM PAGANZAS PA " & vbNewLine & _
              " INNER JOIN PAGONOTACREDITO PNC ON PA.CODPAGANZAS = PNC.CODPAGANZAS " & vbNewLine & _
              " INNER JOIN MAGICIVA MI ON PNC.CODNCREDITO = MI.CODNCREDITO " & vbNewLine & _
              " INNER JOIN IVA I ON  MI.CODIVA = I.CODIVA " & vbNewLine & _
              " WHERE PA.CODPAGANZAS = P.CODPAGANZAS AND I.CUENTAHABER IS NULL) = 0 " & vbNewLine & _
              " AND (SELECT COUNT(CODDEBITO) FROM DEBITOS D WHERE  CH.CODBANCO = D.CODBANCO AND CH.NUMEROCHEQUE = D.NUMBOLETA) = 0 " & vbNewLine & _
              "" & vbNewLine & _
              " AND (SELECT COUNT(D.CODDEBITO) FROM CHEQUEEMITIDO CH1 " & vbNewLine & _
              " INNER JOIN DEBITOS D ON D.NUMBOLETA = CH1.NUMEROCHEQUE AND D.CODBANCO = CH1.CODBANCO " & vbNewLine & _
              " WHERE CH1.CODPAGANZAS = P.CODPAGANZAS) = 0 " & vbNewLine & _
              " " & condicionesPagos.Replace("FECHA", "ARP.FECHAAPLICACION") & " " & vbNewLine & _
              " GROUP BY ARP.CODAPLICACION, ARP.CODCOMPRA " & vbNewLine & _
              " OPEN CURSORPAGODEBE " & vbNewLine & _
              " FETCH NEXT FROM CURSORPAGODEBE INTO @CODAPLICACION, @IMPORTE, @CUENTACONTABLE, @NUMCOMPROBANTE, @FECHA, @CODSUCURSAL, @PROV, @COMENTAINFORME, @RETNRO, @CODCOMPRA, @CODPAGOAFECTADA " & vbNewLine & _
              " WHILE @@FETCH_STATUS = 0 " & vbNewLine & _
              " BEGIN " & vbNewLine & _
              " INSERT INTO @TABLA (ORDEN, CODAPLICACION, IMPORTE, CUENTADEBE, NUMCOMPROBANTE, FECHA, CODSUCURSAL, PROV, COMENTAINFORME, RETNRO, CODCOMPRA, CODPAGOAFECTADA) " & vbNewLine & _
              " VALUES(1, @CODAPLICACION, @IMPORTE, @CUENTACONTABLE, @NUMCOMPROBANTE, @FECHA, @CODSUCURSAL, SUBSTRING(@PROV,1,70), @COMENTAINFORME, @RETNRO, @CODCOMPRA, @CODPAGOAFECTADA) " & vbNewLine & _
              " FETCH NEXT FROM CURSORPAGODEBE INTO @CODAPLICACION, @IMPORTE, @CUENTACONTABLE, @NUMCOMPROBANTE, @FECHA, @CODSUCURSAL, @PROV, @COMENTAINFORME, @RETNRO, @CODCOMPRA, @CODPAGOAFECTADA " & vbNewLine & _
              " END " & vbNewLine & _
              " CLOSE CURSORPAGODEBE " & vbNewLine & _
              " DEALLOCATE CURSORPAGODEBE " & vbNewLine & _
              " /*MOVIASIENTO*/ " & vbNewLine & _
              " SET @CODASIENTO = (SELECT ISNULL(MAX(CODASIENTO),0) FROM MOVIASIENTO) " & vbNewLine & _
              " SET @NUMMOVIMIENTO = (SELECT ISNULL(MAX(NUMMOVIMIENTO),0) FROM MOVIASIENTO) " & vbNewLine & _
              " SET @CODSISTEMAS = (SELECT MAX(CODSISTEMAS) FROM SISTEMAS WHERE NUMSISTEMAS = '7' AND CODEMPRESA = @CODEMPRESA) " & vbNewLine & _
              " SET @CODMODULO = " & CodModulo & " " & vbNewLine & _
              " DECLARE CURSORMOVIASIENTO CURSOR STATIC FOR " & vbNewLine & _
              " SELECT MAX(ORDEN) AS ORDEN, 1 AS COLUMNA,  SUM(IMPORTE) AS IMPORTE, " & vbNewLine & _
              " MAX(CUENTADEBE) AS CUENTADEBE, MAX(CODAPLICACION) AS CODAPLICACION, " & vbNewLine & _
              " MAX(rtrim(NUMCOMPROBANTE)) AS NUMCOMPROBANTE,  MAX(FECHA) AS FECHAPAGO, " & vbNewLine & _
              " MAX(CODSUCURSAL) AS CODSUCURSAL, MAX(RTRIM(PROV)) AS PROVEEDOR, RTRIM(LTRIM(MAX(COMENTAINFORME))) AS COMENTAINFORME, RTRIM(LTRIM(MAX(RETNRO))) AS RETNRO, CODCOMPRA, max(CODPAGOAFECTADA) as CODPAGOAFECTADA   " & vbNewLine & _
              " FROM @TABLA WHERE ORDEN = 1 GROUP BY CODAPLICACION, codcompra " & vbNewLine & _
              " UNION ALL " & vbNewLine & _
              " /*HABER */ " & vbNewLine & _
              " /*TIPO PAGO = 'CHE' y el cheque fue debitado*/ " & vbNewLine & _
              " SELECT 2 AS ORDEN, 1 AS COLUMNA, SUM(ARP.IMPMONPAGO * p.cotizacion1mr) AS IMPORTEHABER, " & vbNewLine & _
              " MAX(PR.CODPLANCTAANTICIPO) AS CUENTAHABER, MAX(ARP.CODAPLICACION) AS CODAPLICACION, " & vbNewLine & _
              " MAX(P.NUMCOMPROBANTE) AS NUMCOMPROBANTE, MAX(ARP.FECHAAPLICACION) AS FECHAPAGO, " & vbNewLine & _
              " MAX(P.CODSUCURSAL) AS CODSUCURSAL,  RTRIM(MAX(PR.APELLIDO)) + ' - ' + RTRIM(MAX(PR.NOMBRE)) AS PROVEEDOR, " & vbNewLine & _
              " 'Ch.Nº' + LTRIM(RTRIM(STR(MAX(CH.NUMEROCHEQUE))))  + '-' + 'Rec.Nº:' +  RTRIM(LTRIM(STR(MAX(P.NUMCOMPROBANTE)))) + '- ' + RTRIM( RTRIM(MAX(PR.APELLIDO))) + ' ' + RTRIM(LTRIM(MAX(PR.NOMBRE))) AS COMENTAINFORME, " & vbNewLine & _
              " ISNULL((SELECT CASE MAX(TP.NUMTIPOPAGO)  WHEN 'RET' THEN  " & vbNewLine & _
              " (SELECT 'Ret.Nº ' + MAX(LTRIM(RTRIM(PRET.NUMRETEN))) FROM PAGORETENCION PRET  " & vbNewLine & _
              " INNER JOIN PAGORETENFACTURA PRF ON PRF.CODRETEN = PRET.CODRETEN " & vbNewLine & _
              " INNER JOIN FACTURAPAGOAFECTADA FPA ON FPA.CODCOMPRA = PRF.CODCOMPRA " & vbNewLine & _
              " WHERE FPA.CODPAGANZAS = max(P.CODPAGANZAS) AND max(ARP.CODPAGANZAS) = max(P.CODPAGANZAS))END),'') AS RETNRO, ARP.CODCOMPRA, MAX(ARP.CODPAGOAFECTADA) AS CODPAGOAFECTADA  " & vbNewLine & _
              " FROM PAGANZAS P " & vbNewLine & _
              " INNER JOIN PROVEEDOR PR ON P.CODPROVEEDOR = PR.CODPROVEEDOR " & vbNewLine & _
              " INNER JOIN CHEQUEEMITIDO CH ON P.CODPAGANZAS =  CH.CODPAGANZAS  AND P.CODTIPOPAGO = CH.CODTIPOPAGO " & vbNewLine & _
              " /*INNER JOIN DEBITOS D ON  CH.CODBANCO = D.CODBANCO AND CH.NUMEROCHEQUE = D.NUMBOLETA " & vbNewLine & _
              " INNER JOIN TIPODEBITO TD ON D.CODTIPODEBITO = TD.CODTIPODEBITO */" & vbNewLine & _
              " INNER JOIN SUCURSAL SU ON P.CODSUCURSAL = SU.CODSUCURSAL " & vbNewLine & _
              " INNER JOIN TIPOPAGO TP ON P.CODTIPOPAGO = TP.CODTIPOPAGO " & vbNewLine & _
              " INNER JOIN APLICACIONRECIBOPAGO ARP ON ARP.CODPAGANZAS = P.CODPAGANZAS " & vbNewLine & _
              " INNER JOIN TIPOCOMPROBANTE TC ON P.CODCOMPROBANTE = TC.CODCOMPROBANTE " & vbNewLine & _
              " WHERE P.CODEMPRESA =   @CODEMPRESA " & vbNewLine & _
              " AND PR.CODPLANCUENTA IS NOT NULL " & vbNewLine & _
              " AND PR.CODPLANCTAanticipo IS NOT NULL " & vbNewLine & _
              " /*AND TD.CODPLANCUENTA IS NOT NULL */" & vbNewLine & _
              " AND TP.CODPLANCUENTA IS NOT NULL " & vbNewLine & _
              " AND TC.NCREDITO = 0 " & vbNewLine & _
              " AND (SELECT COUNT(M.CODAPLICACION) FROM MOVIASIENTOMOVI M WHERE M.CODAPLICACION = ARP.CODAPLICACION AND M.CODPAGOAFECTADA = ARP.CODPAGOAFECTADA) = 0 " & vbNewLine & _
              " AND (SELECT COUNT(I.CODIVA) FROM PAGANZAS PA " & vbNewLine & _
              " INNER JOIN PAGONOTACREDITO PNC ON PA.CODPAGANZAS = PNC.CODPAGANZAS " & vbNewLine & _
              " INNER JOIN MAGICIVA MI ON PNC.CODNCREDITO = MI.CODNCREDITO " & vbNewLine & _
              " INNER JOIN IVA I ON  MI.CODIVA = I.CODIVA " & vbNewLine & _
              " WHERE PA.CODPAGANZAS = P.CODPAGANZAS AND I.CUENTAHABER IS NULL) = 0 " & vbNewLine & _
              " " & condicionesPagos.Replace("FECHA", "ARP.FECHAAPLICACION") & " " & vbNewLine & _
              " AND RTRIM(NUMEROCHEQUE) IN (  SELECT RTRIM(NUMBOLETA) FROM DEBITOS D   WHERE CH.CODBANCO = D.CODBANCO )  GROUP BY ARP.CODAPLICACION, ARP.CODCOMPRA " & vbNewLine & _
              " UNION ALL " & vbNewLine & _
              " /*TIPO PAGO = 'CHE' y el cheque no fue debitado*/ " & vbNewLine & _
              " SELECT 2 AS ORDEN, 2 AS COLUMNA, SUM(ARP.IMPMONPAGO * p.cotizacion1mr) AS IMPORTEHABER, " & vbNewLine & _
              " MAX(PR.CODPLANCTAANTICIPO) AS CUENTAHABER, MAX(ARP.CODAPLICACION) AS CODAPLICACION, " & vbNewLine & _
              " MAX(P.NUMCOMPROBANTE) AS NUMCOMPROBANTE, MAX(ARP.FECHAAPLICACION) AS FECHAPAGO, " & vbNewLine & _
              " MAX(P.CODSUCURSAL) AS CODSUCURSAL, RTRIM(MAX(PR.APELLIDO)) + ' - ' + RTRIM(MAX(PR.NOMBRE)) AS PROVEEDOR, " & vbNewLine & _
              " 'Rec.Nº:' +   RTRIM(LTRIM(STR(MAX(P.NUMCOMPROBANTE)))) + '- ' + 'Fac.Nro: ' + (select rtrim(numcompra) from compras where codcompra=arp.codcompra) + '- ' + RTRIM(RTRIM(MAX(PR.APELLIDO))) + ' ' + RTRIM(LTRIM(MAX(PR.NOMBRE))) AS COMENTAINFORME, " & vbNewLine & _
              " ISNULL((SELECT CASE MAX(TP.NUMTIPOPAGO)  WHEN 'RET' THEN  " & vbNewLine & _
              " (SELECT 'Ret.Nº ' + MAX(LTRIM(RTRIM(PRET.NUMRETEN))) FROM PAGORETENCION PRET  " & vbNewLine & _
              " INNER JOIN PAGORETENFACTURA PRF ON PRF.CODRETEN = PRET.CODRETEN " & vbNewLine & _
              " INNER JOIN FACTURAPAGOAFECTADA FPA ON FPA.CODCOMPRA = PRF.CODCOMPRA " & vbNewLine & _
              " WHERE FPA.CODPAGANZAS = max(P.CODPAGANZAS) AND max(ARP.CODPAGANZAS) = max(P.CODPAGANZAS))END),'') AS RETNRO, ARP.CODCOMPRA, MAX(ARP.CODPAGOAFECTADA) AS CODPAGOAFECTADA " & vbNewLine & _
              " FROM PAGANZAS P " & vbNewLine & _
              " INNER JOIN PROVEEDOR PR ON P.CODPROVEEDOR = PR.CODPROVEEDOR " & vbNewLine & _
              " INNER JOIN CHEQUEEMITIDO CH ON P.CODPAGANZAS =  CH.CODPAGANZAS  AND P.CODTIPOPAGO = CH.CODTIPOPAGO " & vbNewLine & _
              " INNER JOIN SUCURSAL SU ON P.CODSUCURSAL = SU.CODSUCURSAL " & vbNewLine & _
              " INNER JOIN TIPOPAGO TP ON P.CODTIPOPAGO = TP.CODTIPOPAGO " & vbNewLine & _
              " INNER JOIN TIPOCOMPROBANTE TC ON P.CODCOMPROBANTE = TC.CODCOMPROBANTE " & vbNewLine & _
              " INNER JOIN APLICACIONRECIBOPAGO ARP ON ARP.CODPAGANZAS = P.CODPAGANZAS " & vbNewLine & _
              " WHERE P.CODEMPRESA = @CODEMPRESA " & vbNewLine & _
              " AND PR.CODPLANCUENTA IS NOT NULL " & vbNewLine & _
              " AND PR.CODPLANCTAanticipo IS NOT NULL " & vbNewLine & _
              " AND PR.CODPLANCTAANTICIPO IS NOT NULL " & vbNewLine & _
              " AND TP.CODPLANCUENTA IS NOT NULL " & vbNewLine & _
              " AND TC.NCREDITO = 0  " & vbNewLine & _
              " AND (SELECT COUNT(M.CODAPLICACION) FROM MOVIASIENTOMOVI M WHERE M.CODAPLICACION = ARP.CODAPLICACION AND M.CODPAGOAFECTADA = ARP.CODPAGOAFECTADA) = 0 " & vbNewLine & _
              " AND (SELECT COUNT(I.CODIVA) FROM PAGANZAS PA " & vbNewLine & _
              " INNER JOIN PAGONOTACREDITO PNC ON PA.CODPAGANZAS = PNC.CODPAGANZAS " & vbNewLine & _
              " INNER JOIN MAGICIVA MI ON PNC.CODNCREDITO = MI.CODNCREDITO " & vbNewLine & _
              " INNER JOIN IVA I ON  MI.CODIVA = I.CODIVA " & vbNewLine & _
              " WHERE PA.CODPAGANZAS = P.CODPAGANZAS AND I.CUENTAHABER IS NULL) = 0 " & vbNewLine & _
              " /*AND (SELECT COUNT(TD.CODTIPODEBITO) FROM PAGANZAS PA " & vbNewLine & _
              " INNER JOIN CHEQUEEMITIDO CH ON CH.CODPAGANZAS = PA.CODPAGANZAS " & vbNewLine & _
              " INNER JOIN DEBITOS D ON CH.NUMEROCHEQUE = D.NUMBOLETA AND CH.CODBANCO = D.CODBANCO " & vbNewLine & _
              " INNER JOIN TIPODEBITO TD ON D.CODTIPODEBITO = TD.CODTIPODEBITO " & vbNewLine & _
              " WHERE PA.CODPAGANZAS = P.CODPAGANZAS AND TD.CODPLANCUENTA IS NULL)  = 0 */" & vbNewLine & _
              " AND (SELECT COUNT(CODDEBITO) FROM DEBITOS D WHERE  CH.CODBANCO = D.CODBANCO AND CH.NUMEROCHEQUE = D.NUMBOLETA) = 0 " & vbNewLine & _
              " " & condicionesPagos.Replace("FECHA", "ARP.FECHAAPLICACION") & " " & vbNewLine & _
              " GROUP BY ARP.CODAPLICACION, arp.codcompra, TP.CODPLANCUENTA   " & vbNewLine & _
              " UNION ALL " & vbNewLine & _
              " /*TIPO PAGO <> 'CHE' <> Nota de Credito*/ " & vbNewLine & _
              " SELECT 2 AS ORDEN, 3 AS COLUMNA,  SUM(ARP.IMPMONPAGO * p.cotizacion1mr) AS IMPORTEHABER, " & vbNewLine & _
              " MAX(PR.CODPLANCTAANTICIPO) AS CUENTAHABER, MAX(ARP.CODAPLICACION) AS CODAPLICACION, " & vbNewLine & _
              " MAX(P.NUMCOMPROBANTE) AS NUMCOMPROBANTE, MAX(ARP.FECHAAPLICACION) AS FECHAPAGO, " & vbNewLine & _
              " MAX(P.CODSUCURSAL) AS CODSUCURSAL,  RTRIM(MAX(PR.APELLIDO)) + ' - ' + RTRIM(MAX(PR.NOMBRE)) AS PROVEEDOR, " & vbNewLine & _
              " 'Rec.Nº:' +   RTRIM(LTRIM(STR(MAX(P.NUMCOMPROBANTE)))) + '- ' + 'Fac.Nro: ' + (select rtrim(numcompra) from compras where codcompra=arp.codcompra) + '- ' + RTRIM(RTRIM(MAX(PR.APELLIDO))) + ' ' + RTRIM(LTRIM(MAX(PR.NOMBRE))) AS COMENTAINFORME, " & vbNewLine & _
              " ISNULL((SELECT CASE MAX(TP.NUMTIPOPAGO)  WHEN 'RET' THEN  " & vbNewLine & _
              " (SELECT 'Ret.Nº ' + MAX(LTRIM(RTRIM(PRET.NUMRETEN))) FROM PAGORETENCION PRET  " & vbNewLine & _
              " INNER JOIN PAGORETENFACTURA PRF ON PRF.CODRETEN = PRET.CODRETEN " & vbNewLine & _
              " INNER JOIN FACTURAPAGOAFECTADA FPA ON FPA.CODCOMPRA = PRF.CODCOMPRA " & vbNewLine & _
              " WHERE FPA.CODPAGANZAS = max(P.CODPAGANZAS) AND max(ARP.CODPAGANZAS) = max(P.CODPAGANZAS))END),'') AS RETNRO, ARP.CODCOMPRA, MAX(ARP.CODPAGOAFECTADA) AS CODPAGOAFECTADA  " & vbNewLine & _
              " FROM PAGANZAS P " & vbNewLine & _
              " INNER JOIN PROVEEDOR PR ON P.CODPROVEEDOR = PR.CODPROVEEDOR " & vbNewLine & _
              " INNER JOIN TIPOPAGO TP ON P.CODTIPOPAGO = TP.CODTIPOPAGO " & vbNewLine & _
              " INNER JOIN SUCURSAL SU ON P.CODSUCURSAL = SU.CODSUCURSAL " & vbNewLine & _
              " INNER JOIN TIPOCOMPROBANTE TC ON P.CODCOMPROBANTE = TC.CODCOMPROBANTE " & vbNewLine & _
              " INNER JOIN APLICACIONRECIBOPAGO ARP ON ARP.CODPAGANZAS = P.CODPAGANZAS " & vbNewLine & _
              " WHERE P.CODEMPRESA = @CODEMPRESA " & vbNewLine & _
              " AND (SELECT COUNT(M.CODAPLICACION) FROM MOVIASIENTOMOVI M WHERE M.CODAPLICACION = ARP.CODAPLICACION AND M.CODPAGOAFECTADA = ARP.CODPAGOAFECTADA) = 0 " & vbNewLine & _
              " " & condicionesPagos.Replace("FECHA", "ARP.FECHAAPLICACION") & " " & vbNewLine & _
              " AND SUBSTRING(LTRIM(RTRIM(TP.NUMTIPOPAGO)), 1, 3) <> 'CHE' " & vbNewLine & _
              " AND PR.CODPLANCUENTA IS NOT NULL " & vbNewLine & _
              " AND PR.CODPLANCTAanticipo IS NOT NULL " & vbNewLine & _
              " AND TP.CODPLANCUENTA IS NOT NULL " & vbNewLine & _
              " AND TC.NCREDITO = 0 " & vbNewLine & _
              " AND P.CODPAGANZAS NOT IN(SELECT NC.CODPAGANZAS FROM PAGONOTACREDITO NC  " & condicionesNotaCredito & " ) " & vbNewLine & _
              " AND (SELECT COUNT(TD.CODTIPODEBITO) FROM PAGANZAS PA " & vbNewLine & _
              " INNER JOIN CHEQUEEMITIDO CH ON CH.CODPAGANZAS = PA.CODPAGANZAS " & vbNewLine & _
              " INNER JOIN DEBITOS D ON CH.NUMEROCHEQUE = D.NUMBOLETA AND CH.CODBANCO = D.CODBANCO " & vbNewLine & _
              " INNER JOIN TIPODEBITO TD ON D.CODTIPODEBITO = TD.CODTIPODEBITO " & vbNewLine & _
              " WHERE PA.CODPAGANZAS = P.CODPAGANZAS AND TD.CODPLANCUENTA IS NULL)  = 0 " & vbNewLine & _
              " AND (SELECT COUNT(I.CODIVA) FROM PAGANZAS PA " & vbNewLine & _
              " INNER JOIN PAGONOTACREDITO PNC ON PA.CODPAGANZAS = PNC.CODPAGANZAS " & vbNewLine & _
              " INNER JOIN MAGICIVA MI ON PNC.CODNCREDITO = MI.CODNCREDITO " & vbNewLine & _
              " INNER JOIN IVA I ON  MI.CODIVA = I.CODIVA " & vbNewLine & _
              " WHERE PA.CODPAGANZAS = P.CODPAGANZAS AND I.CUENTAHABER IS NULL) = 0 " & vbNewLine & _
              " GROUP BY ARP.CODAPLICACION, ARP.CODCOMPRA, TP.CODPLANCUENTA " & vbNewLine & _
              " UNION ALL " & vbNewLine & _
              " /*TIPO PAGO = Nota de Credito */ " & vbNewLine & _
              " SELECT 2 AS ORDEN, 4 AS COLUMNA, SUM(ARP.IMPMONPAGO * p.cotizacion1mr) AS IMPORTEHABER, " & vbNewLine & _
              " MAX(PR.CODPLANCTAANTICIPO) AS CUENTAHABER, MAX(ARP.CODAPLICACION) AS CODAPLICACION, " & vbNewLine & _
              " MAX(P.NUMCOMPROBANTE) AS NUMCOMPROBANTE, MAX(ARP.FECHAAPLICACION) AS FECHAPAGO, " & vbNewLine & _
              " MAX(P.CODSUCURSAL) AS CODSUCURSAL, RTRIM(MAX(PR.APELLIDO)) + ' - ' + RTRIM(MAX(PR.NOMBRE)) AS PROVEEDOR, " & vbNewLine & _
              " 'Rec.Nº:' +  RTRIM(LTRIM(STR(MAX(P.NUMCOMPROBANTE)))) + '- ' + RTRIM(RTRIM(MAX(PR.APELLIDO))) + ' ' + RTRIM(LTRIM(MAX(PR.NOMBRE))) AS COMENTAINFORME, " & vbNewLine & _
              " ISNULL((SELECT CASE MAX(TP.NUMTIPOPAGO)  WHEN 'RET' THEN  " & vbNewLine & _
              " (SELECT 'Ret.Nº ' + MAX(LTRIM(RTRIM(PRET.NUMRETEN))) FROM PAGORETENCION PRET  " & vbNewLine & _
              " INNER JOIN PAGORETENFACTURA PRF ON PRF.CODRETEN = PRET.CODRETEN " & vbNewLine & _
              " INNER JOIN FACTURAPAGOAFECTADA FPA ON FPA.CODCOMPRA = PRF.CODCOMPRA " & vbNewLine & _
              " WHERE FPA.CODPAGANZAS = max(P.CODPAGANZAS) AND max(ARP.CODPAGANZAS) = max(P.CODPAGANZAS))END),'') AS RETNRO, ARP.CODCOMPRA, MAX(ARP.CODPAGOAFECTADA) AS CODPAGOAFECTADA  " & vbNewLine & _
              " FROM PAGANZAS P " & vbNewLine & _
              " INNER JOIN PROVEEDOR PR ON P.CODPROVEEDOR = PR.CODPROVEEDOR " & vbNewLine & _
              " INNER JOIN TIPOPAGO TP ON P.CODTIPOPAGO = TP.CODTIPOPAGO " & vbNewLine & _
              " INNER JOIN PAGONOTACREDITO PNC ON P.CODPAGANZAS = PNC.CODPAGANZAS " & vbNewLine & _
              " INNER JOIN SUCURSAL SU ON P.CODSUCURSAL = SU.CODSUCURSAL " & vbNewLine & _
              " INNER JOIN TIPOCOMPROBANTE TC ON P.CODCOMPROBANTE = TC.CODCOMPROBANTE " & vbNewLine & _
              " INNER JOIN APLICACIONRECIBOPAGO ARP ON ARP.CODPAGANZAS = P.CODPAGANZAS " & vbNewLine & _
              " WHERE P.CODEMPRESA =  @CODEMPRESA " & vbNewLine & _
              " AND PR.CODPLANCUENTA IS NOT NULL " & vbNewLine & _
              " AND PR.CODPLANCTAanticipo IS NOT NULL " & vbNewLine & _
              " AND TP.CODPLANCUENTA IS NOT NULL " & vbNewLine & _
              " AND TC.NCREDITO  = 0 " & vbNewLine & _
              " AND (SELECT COUNT(M.CODAPLICACION) FROM MOVIASIENTOMOVI M WHERE M.CODAPLICACION = ARP.CODAPLICACION AND M.CODPAGOAFECTADA = ARP.CODPAGOAFECTADA) = 0 " & vbNewLine & _
              " AND (SELECT COUNT(TD.CODTIPODEBITO) FROM PAGANZAS PA " & vbNewLine & _
              " INNER JOIN CHEQUEEMITIDO CH ON CH.CODPAGANZAS = PA.CODPAGANZAS " & vbNewLine & _
              " INNER JOIN DEBITOS D ON CH.NUMEROCHEQUE = D.NUMBOLETA AND CH.CODBANCO = D.CODBANCO " & vbNewLine & _
              " INNER JOIN TIPODEBITO TD ON D.CODTIPODEBITO = TD.CODTIPODEBITO " & vbNewLine & _
              " WHERE PA.CODPAGANZAS = P.CODPAGANZAS AND TD.CODPLANCUENTA IS NULL)  = 0 " & vbNewLine & _
              " AND (SELECT COUNT(I.CODIVA) FROM PAGANZAS PA " & vbNewLine & _
              " INNER JOIN PAGONOTACREDITO PNC ON PA.CODPAGANZAS = PNC.CODPAGANZAS " & vbNewLine & _
              " INNER JOIN MAGICIVA MI ON PNC.CODNCREDITO = MI.CODNCREDITO " & vbNewLine & _
              " INNER JOIN IVA I ON  MI.CODIVA = I.CODIVA " & vbNewLine & _
              " WHERE PA.CODPAGANZAS = P.CODPAGANZAS AND I.CUENTAHABER IS NULL) = 0 " & vbNewLine & _
              " " & condicionesPagos.Replace("FECHA", "ARP.FECHAAPLICACION") & " " & vbNewLine & _
              " AND SUBSTRING(LTRIM(RTRIM(TP.NUMTIPOPAGO)), 1, 3) <> 'CHE' " & vbNewLine & _
              " GROUP BY ARP.CODAPLICACION, ARP.CODCOMPRA " & vbNewLine & _
              " ORDER BY FECHAPAGO, NUMCOMPROBANTE, CODAPLICACION, ORDEN, COLUMNA " & vbNewLine & _
              " OPEN CURSORMOVIASIENTO " & vbNewLine & _
              " FETCH NEXT FROM CURSORMOVIASIENTO INTO @ORDEN, @COLUMNA, @IMPORTE, @CUENTACONTABLE, @CODAPLICACION, " & vbNewLine & _
              " @NUMCOMPROBANTE, @FECHA, @CODSUCURSAL, @PROV, @COMENTAINFORME, @RETNRO, @CODCOMPRA, @CODPAGOAFECTADA  " & vbNewLine & _
              " WHILE @@FETCH_STATUS = 0 " & vbNewLine & _
              " BEGIN " & vbNewLine & _
              " IF  @CODANTERIOR <> @CODAPLICACION OR @CODCOMPRAANTERIOR <> @CODCOMPRA  " & vbNewLine & _
              " BEGIN " & vbNewLine & _
              " SET @CODASIENTO = @CODASIENTO + 1 " & vbNewLine & _
              " SET @NUMMOVIMIENTO = @NUMMOVIMIENTO + 1 " & vbNewLine & _
              " SET @CODDETASIENTO = 0 " & vbNewLine & _
              " SET @CONTADOR = @CONTADOR + 1 " & vbNewLine & _
              " /*SET @COMENTARIO = SUBSTRING('Aplicacion de Pago Rec.Nº: ' + RTRIM(@NUMCOMPROBANTE) + ' - ' +  RTRIM(@PROV),1,80) */ " & vbNewLine & _
              " SET @CODANTERIOR = @CODAPLICACION " & vbNewLine & _
              " SET @CODCOMPRAANTERIOR = @CODCOMPRA " & vbNewLine & _
              " SET @SUMADEBE = 0 " & vbNewLine & _
              " SET @SUMAHABER = 0 " & vbNewLine & _
              " SET @DIFERENCIA = 0 " & vbNewLine & _
              " /*MOVIASIENTO*/ " & vbNewLine & _
              " INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, " & vbNewLine & _
              " CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2) " & vbNewLine & _
              " VALUES(@CODASIENTO, @CODSUCURSAL, @CODSISTEMAS, @CODMODULO, @CODUSUARIO, @CODEMPRESA, " & vbNewLine & _
              " @CENTROCOSTO, @NUMMOVIMIENTO, GETDATE(), @CODMONEDAP, @FECHA, @COTIZACION1P, @COTIZACION2P) " & vbNewLine & _
              " /*MOVIASIENTOMOVI*/ " & vbNewLine & _
              " INSERT INTO MOVIASIENTOMOVI(CODAPLICACION, CODASIENTO, CODPAGOAFECTADA) " & vbNewLine & _
              " VALUES (@CODAPLICACION, @CODASIENTO, @CODPAGOAFECTADA) " & vbNewLine & _
              " END " & vbNewLine & _
              " IF  @ORDEN = 1 " & vbNewLine & _
              " BEGIN " & vbNewLine & _
              " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbNewLine & _
              " /*SET @COMENTARIO =  SUBSTRING(@COMENTAINFORME,1,80)*/ " & vbNewLine & _
              " SET @COMENTARIO =  SUBSTRING(@COMENTAINFORME,1,80) " & vbNewLine & _
              " /*MOVIASIENTODET*/ " & vbNewLine & _
              " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbNewLine & _
              " VALUES(@CODDETASIENTO, @CODASIENTO, @CUENTACONTABLE, @COMENTARIO, ROUND(@IMPORTE,0), 0) " & vbNewLine & _
              " SET @SUMADEBE = @SUMADEBE + ROUND(@IMPORTE,0) " & vbNewLine & _
              " END " & vbNewLine & _
              " ELSE " & vbNewLine & _
              " BEGIN " & vbNewLine & _
              " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbNewLine & _
              " IF @RETNRO <> ''  " & vbNewLine & _
              " BEGIN SET @COMENTARIO = SUBSTRING(@RETNRO + ' Rec.Nº: ' + RTRIM(@NUMCOMPROBANTE) + ' - ' + RTRIM(@PROV),1,80)  END " & vbNewLine & _
              " ELSE " & vbNewLine & _
              " BEGIN  SET @COMENTARIO =  SUBSTRING(@COMENTAINFORME,1,80)   END " & vbNewLine & _
              " /*MOVIASIENTODET*/ " & vbNewLine & _
              " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbNewLine & _
              " VALUES(@CODDETASIENTO, @CODASIENTO, @CUENTACONTABLE, @COMENTARIO, 0,  ROUND(@IMPORTE,0)) " & vbNewLine & _
              " SET @SUMAHABER = @SUMAHABER + ROUND(@IMPORTE,0) " & vbNewLine & _
              " END " & vbNewLine & _
              " FETCH NEXT FROM CURSORMOVIASIENTO INTO @ORDEN, @COLUMNA, @IMPORTE, @CUENTACONTABLE, @CODAPLICACION, " & vbNewLine & _
              " @NUMCOMPROBANTE, @FECHA, @CODSUCURSAL, @PROV, @COMENTAINFORME, @RETNRO, @CODCOMPRA, @CODPAGOAFECTADA " & vbNewLine & _
              " IF  @CODANTERIOR <> @CODAPLICACION  OR @CODCOMPRAANTERIOR <> @CODCOMPRA OR @@FETCH_STATUS <> 0 " & vbNewLine & _
              " BEGIN " & vbNewLine & _
              " SET @DIFERENCIA = ABS(@SUMADEBE - @SUMAHABER) " & vbNewLine & _
              " IF @SUMADEBE > @SUMAHABER " & vbNewLine & _
              " BEGIN " & vbNewLine & _
              " UPDATE MOVIASIENTODET SET IMPORTEHABER = IMPORTEHABER + @DIFERENCIA " & vbNewLine & _
              " WHERE CODASIENTO = @CODASIENTO AND CODDETASIENTO = @CODDETASIENTO " & vbNewLine & _
              " END " & vbNewLine & _
              " IF @SUMAHABER > @SUMADEBE " & vbNewLine & _
              " BEGIN " & vbNewLine & _
              " UPDATE MOVIASIENTODET SET IMPORTEDEBE = IMPORTEDEBE + @DIFERENCIA " & vbNewLine & _
              " WHERE CODASIENTO = @CODASIENTO AND CODDETASIENTO = @CODDETASIENTO " & vbNewLine & _
              " END " & vbNewLine & _
              " END " & vbNewLine & _
              " END " & vbNewLine & _
              " CLOSE CURSORMOVIASIENTO " & vbNewLine & _
              " DEALLOCATE CURSORMOVIASIENTO " & vbNewLine & _
              " SELECT @CONTADOR AS CONTADOR "

        Try
            ser = New BD.ABD
            cnn = New SqlConnection
            cnn = ser.Abrir
            ' The headers, lines and MOVIASIENTOMOVI links of the batch all run under this named
            ' transaction. A rollback therefore leaves none of them behind, and Rollback reuses
            ' the name.
            myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "IntegracionPagos")


            cmd.Connection = cnn
            cmd.Transaction = myTrans
            ' The second, static cursor unions the @TABLA rows with four ORDEN 2 credit branches,
            ' all on the supplier's CODPLANCTAANTICIPO and told apart by COLUMNA. The @TABLA rows
            ' are regrouped, so a pair found in two debit branches yields one summed debit.
            ' COLUMNA 1 is debited cheques, and 2 is cheques with no DEBITOS row. COLUMNA 3 is
            ' non-CHE payments whose paganza is outside the filtered PAGONOTACREDITO set, and 4 is
            ' non-CHE payments joined to PAGONOTACREDITO. When NUMTIPOPAGO is RET, RETNRO holds
            ' the retention number reached through PAGORETENFACTURA and FACTURAPAGOAFECTADA;
            ' otherwise ISNULL leaves it empty.
            cmd.CommandText = sql

            ' CommandTimeout is in seconds, so 300000 allows about 83 hours. The loops insert one
            ' row at a time.
            cmd.CommandTimeout = 300000
            ' Rows arrive sorted by FECHAPAGO, NUMCOMPROBANTE, CODAPLICACION, ORDEN and COLUMNA,
            ' so an application's debit rows precede its credit rows. Whenever CODAPLICACION or
            ' CODCOMPRA differs from the previous row, a new entry starts. CODASIENTO and
            ' NUMMOVIMIENTO continue from the maxima of the whole MOVIASIENTO table, CODDETASIENTO
            ' restarts and CONTADOR grows. The header is inserted with its MOVIASIENTOMOVI link,
            ' dated with the row's FECHA and carrying today's rates. Both previous-key variables
            ' start at 0, so the first row opens an entry. Rows of one pair must stay adjacent,
            ' since each change of pair opens another entry.
            dr = cmd.ExecuteReader()
            Dim msg As String = ""
            ' The inner Try ensures the reader is closed even when the read fails, before control
            ' leaves for the rollback.
            Try
                ' By the time this row is read, the batch has balanced each entry. Lines are
                ' rounded to whole units, debit rows on IMPORTEDEBE and credit rows on
                ' IMPORTEHABER. After each FETCH, on end or a change of pair, the gap is added to
                ' the short side of the last line written. For example, a 1500.6 debit against
                ' credits of 1000.4 and 500.2 rounds to 1501 against 1000 and 500, so the 500 line
                ' becomes 501. The check follows the FETCH because only then is the change known,
                ' while @CODASIENTO still names the current entry.
                dr.Read()
                ' CONTADOR counts entries, one per change of application and purchase pair, not
                ' detail lines. If Read found no row, this access throws, and the Throw below
                ' sends it to the rollback.
                cantComprobantes = dr.Item("CONTADOR")
            Catch ex As Exception
                ' Rethrowing lets the outer Catch roll back the whole batch instead of committing
                ' after a failed read.
                Throw

            Finally
                ' The reader is closed on every path, because an open reader keeps the connection
                ' busy and Commit follows on the same connection.
                dr.Close()
            End Try
            ' Zero means no application passed the filters: nothing was written, and the empty
            ' transaction is still committed.
            If cantComprobantes = 0 Then
                msg = "No existen comprobantes para la integración!"
            Else
                msg = "Se han Integrado " & cantComprobantes & " Comprobantes..."
            End If

            ' Commit is reached only after the count was read without error. From then on, the
            ' MOVIASIENTOMOVI links keep these applications out of later runs.
            myTrans.Commit()

            Return msg
        Catch ex As Exception
            ' MsgBox shows the full exception, stack included, before the rollback is attempted.
            MsgBox(ex.ToString)
            Try

                ' Rollback by name discards every header, line and link of this run, so the same
                ' applications are picked up again next time.
                myTrans.Rollback("IntegracionPagos")
            Catch ex2 As Exception
                ' When myTrans is Nothing or already finished, Rollback throws. That error is
                ' swallowed, and the same failure text is returned whether or not a connection
                ' remains.
                If myTrans IsNot Nothing AndAlso myTrans.Connection IsNot Nothing Then
                    Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                End If
            Finally

            End Try

            ' Every caught failure returns this one text, so a caller cannot tell a batch error
            ' from a connection error by the result.
            Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"

        Finally
            ' Cerrar closes cnn on success and on failure, after the returned text has been
            ' chosen.
            ser.Cerrar(cnn)
        End Try

    End Function

End Class
End Namespace
