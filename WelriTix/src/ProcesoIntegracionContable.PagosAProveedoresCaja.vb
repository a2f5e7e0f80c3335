Imports System.Data.SqlClient

Namespace WelriTix
Partial Public Class ProcesoIntegracionContable

    ''' <summary>
    ''' Posts a company's unposted supplier payments as balanced journal entries through one SQL
    ''' Server batch and returns a message for the user. It first reads today's selling rates for
    ''' the main currency and turns them into numeric literals. It then splices those rates, the
    ''' company, user, cost centre, module and the caller's filter fragments into a single T-SQL
    ''' script and runs it inside a named ReadCommitted transaction. The script's closing CONTADOR
    ''' value selects the message and, when it is positive, leads to an audit record written through
    ''' the same command before commit. Any failure shows the exception, rolls back and returns a
    ''' generic error text.
    ''' </summary>
    Public Function PagosAProveedoresCaja(ByVal codEmpresa As Int64,
                                            ByVal codUsuario As Int64,
                                            ByVal CodModulo As Int64,
                                            ByVal candecimalesimporte As Integer,
                                            ByVal codMonedaPrincipal As Int64,
                                            ByVal CodSucursal As Int64,
                                            ByVal CodCentroCosto As Int64,
                                            ByVal condicionesPagos As String,
                                            ByVal condicionesNotaCredito As String,
                                            ByVal Tipo As Byte) As String

        ' Number of journal entry headers the batch created, read from its closing CONTADOR
        ' column. Zero means no payment passed the filters, and no entries were written.
        Dim conta As Int64
        ' The rate lookup on the next step replaces this instance at once, so the empty table
        ' created here never holds data.
        dt = New DataTable

        ' Asks for the main currency's rates on today's date, formatted with the current culture's
        ' short date pattern, and keeps the table named Table. Row 0 is read directly below,
        ' outside any Try. If no rate exists for today, the exception reaches the caller before a
        ' connection or transaction is opened.
        dt = sentFuncion.Moneda_Cotizacion(codEmpresa, codMonedaPrincipal, Now.ToShortDateString()).Tables("Table")
        ' The selling rate is handled as text, with dots as group separators and a comma as the
        ' decimal mark, because it is pasted into the script as a literal rather than passed as a
        ' parameter.
        cotizacion1 = dt.Rows(0).Item("Cotizacion1venta")
        ' Every dot has to be removed before the comma is swapped. Otherwise the new decimal dot
        ' would be stripped as well. For example, "1.234,56" becomes "1234,56" at this step.
        cotizacion1 = cotizacion1.Replace(".", "")
        ' Turns the decimal comma into the dot that T-SQL numeric literals need, so "1234,56"
        ' reaches SET @COTIZACION1P as 1234.56. A value without a comma passes through unchanged.
        ' A value with more than one comma would produce an unparsable literal, and the whole
        ' batch would fail to compile.
        cotizacion1 = cotizacion1.Replace(",", ".")
        ' The second selling rate goes through the same two replacements. Both rates are stored on
        ' every new MOVIASIENTO header and passed to the audit record.
        cotizacion2 = dt.Rows(0).Item("Cotizacion2venta")
        ' The same order applies here: strip the group dots first, then convert the comma.
        cotizacion2 = cotizacion2.Replace(".", "")
        ' After this step the text must be a plain dot-decimal number, because SET @COTIZACION2P
        ' takes it verbatim.
        cotizacion2 = cotizacion2.Replace(",", ".")

        ' The third debit branch joins CHEQUEEMITIDO, so it takes MAX of amount times rate instead
        ' of SUM. A payment made with three cheques therefore contributes its amount once, not
        ' three times. Debit rows go into @TABLA with ORDEN 1 and the supplier name cut to 70
        ' characters. Numbering continues from the highest CODASIENTO and NUMMOVIMIENTO in
        ' MOVIASIENTO, or from 0 when that table is empty, so with a maximum of 120 the first new
        ' entry is 121.
        sql = ""
        ' Builds the whole T-SQL batch as one string. Its first cursor collects one debit row per
        ' payment: the amount times the payment's rate, posted to the supplier account when
        ' TIPPAGO is '1' or to the advance account when it is '0'. There are three branches:
        ' payment types not starting with CHE, cheque payments with a matched bank debit, and
        ' cheque payments none of whose cheques is debited. A cheque counts as debited when a
        ' DEBITOS row matches its number, bank, due date and amount with a debit type other than
        ' 8. FECHA in condicionesPagos is rewritten to P.FECHAPAGO.
        sql = " DECLARE @CODPAGANZA NUMERIC(18), @IMPORTE NUMERIC(18,5), @CUENTACONTABLE NUMERIC(25), " & vbCrLf & _
              " @NUMCOMPROBANTE VARCHAR(30), @FECHA DATETIME, @CODSUCURSAL NUMERIC(9), @ORDEN INT " & vbCrLf & _
              " DECLARE @TABLA TABLE(ORDEN INT, CODPAGANZA NUMERIC(18), IMPORTE NUMERIC(18,5), CUENTADEBE NUMERIC(25), " & vbCrLf & _
              " NUMCOMPROBANTE VARCHAR(30) COLLATE MODERN_SPANISH_CI_AS , FECHA DATETIME, CODSUCURSAL NUMERIC(9), PROV VARCHAR(90) COLLATE MODERN_SPANISH_CI_AS, " & vbCrLf & _
              " COMENTAINFORME VARCHAR(180)COLLATE MODERN_SPANISH_CI_AS, RETNRO VARCHAR(180)COLLATE MODERN_SPANISH_CI_AS  ) " & vbCrLf & _
              " DECLARE @CODEMPRESA NUMERIC(9), @COLUMNA INT, @CODANTERIOR NUMERIC(18), " & vbCrLf & _
              " @CODMONEDAP NUMERIC(9), @COTIZACION1P NUMERIC(18,5), @COTIZACION2P NUMERIC(18,5), " & vbCrLf & _
              " @CENTROCOSTO NUMERIC(9), @CODASIENTO NUMERIC(18), @NUMMOVIMIENTO NUMERIC(18), @CONTADOR NUMERIC(18), " & vbCrLf & _
              " @CODSISTEMAS NUMERIC(9), @CODMODULO NUMERIC(9), @CODUSUARIO NUMERIC(9), @CODDETASIENTO INT, @COMENTARIO VARCHAR(80) " & vbCrLf & _
              " DECLARE @SUMADEBE NUMERIC(18,5), @SUMAHABER NUMERIC(18,5), @DIFERENCIA NUMERIC(18,5), @PROV VARCHAR(90)  " & vbCrLf & _
              " DECLARE @COMENTAINFORME VARCHAR(180), @RETNRO VARCHAR (100), @CUEDIFCAMPOSITIVA NUMERIC(25), @CUEDIFCAMNEGATIVA NUMERIC(25)  " & vbCrLf & _
              " SET @CODEMPRESA = " & codEmpresa & " " & vbCrLf & _
              " SET @CODUSUARIO = " & codUsuario & " " & vbCrLf & _
              " SET @CENTROCOSTO = " & CodCentroCosto & " " & vbCrLf & _
              " SET @CODMONEDAP = " & codMonedaPrincipal & " " & vbCrLf & _
              " SET @COTIZACION1P =  " & cotizacion1 & "  " & vbCrLf & _
              " SET @COTIZACION2P = " & cotizacion2 & " " & vbCrLf & _
              " SET @CONTADOR = 0 " & vbCrLf & _
              " SET @CODANTERIOR = 0 " & vbCrLf & _
              " /*DEBE*/ " & vbCrLf & _
              " DECLARE CURSORPAGODEBE CURSOR  FOR " & vbCrLf & _
              " SELECT P.CODPAGANZAS AS CODPAGANZAS, SUM(P.IMPORTE * P.COTIZACION1) AS IMPORTE, " & vbCrLf & _
              " case (p.tippago) when '1' then MAX(PR.CODPLANCUENTA)  " & vbCrLf & _
              " when '0' then MAX(PR.CODPLANCTAanticipo)  end  AS CUENTADEBE, " & vbCrLf & _
              " MAX(P.NUMCOMPROBANTE) AS NUMCOMPROBANTE, MAX(P.FECHAPAGO) AS FECHAPAGO, MAX(P.CODSUCURSAL) AS CODSUCURSAL, " & vbCrLf & _
              " RTRIM(MAX(PR.APELLIDO)) + ' ' + RTRIM(MAX(PR.NOMBRE)) AS PROVEEDOR, " & vbCrLf & _
              " 'Rec.Nº:' +   RTRIM(LTRIM(STR(MAX(P.NUMCOMPROBANTE)))) + '- ' + RTRIM(RTRIM(MAX(PR.APELLIDO))) + ' ' + RTRIM(LTRIM(MAX(PR.NOMBRE))) AS COMENTAINFORME, " & vbCrLf & _
              " ISNULL((SELECT CASE MAX(TP.NUMTIPOPAGO)  WHEN 'RET' THEN  " & vbCrLf & _
              " (SELECT 'Ret Nº ' + MAX(LTRIM(RTRIM(PRET.NUMRETEN))) FROM PAGORETENCION PRET  " & vbCrLf & _
              " INNER JOIN PAGORETENFACTURA PRF ON PRF.CODRETEN = PRET.CODRETEN " & vbCrLf & _
              " INNER JOIN FACTURAPAGOAFECTADA FPA ON FPA.CODCOMPRA = PRF.CODCOMPRA " & vbCrLf & _
              " WHERE FPA.CODPAGANZAS = P.CODPAGANZAS)END),'') AS RETNRO " & vbCrLf & _
              " FROM PAGANZAS P " & vbCrLf & _
              " INNER JOIN PROVEEDOR PR ON P.CODPROVEEDOR = PR.CODPROVEEDOR " & vbCrLf & _
              " INNER JOIN TIPOPAGO TP ON  P.CODTIPOPAGO = TP.CODTIPOPAGO " & vbCrLf & _
              " INNER JOIN SUCURSAL SU ON P.CODSUCURSAL = SU.CODSUCURSAL " & vbCrLf & _
              " INNER JOIN TIPOCOMPROBANTE TC ON P.CODCOMPROBANTE = TC.CODCOMPROBANTE " & vbCrLf & _
              " WHERE PR.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
              " AND PR.CODPLANCTAanticipo IS NOT NULL " & vbCrLf & _
              " AND TP.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
              " AND SUBSTRING(LTRIM(RTRIM(TP.NUMTIPOPAGO)), 1, 3) <> 'CHE' " & vbCrLf & _
              " AND TC.NCREDITO = 0 " & vbCrLf & _
              " AND P.CODEMPRESA =  @CODEMPRESA " & vbCrLf & _
              " AND (SELECT COUNT(M.CODPAGANZAS) FROM MOVIASIENTOMOVI M WHERE M.CODPAGANZAS = P.CODPAGANZAS) = 0 " & vbCrLf & _
              " AND (SELECT COUNT(TD.CODTIPODEBITO) FROM PAGANZAS PA " & vbCrLf & _
              " INNER JOIN CHEQUEEMITIDO CH ON CH.CODPAGANZAS = PA.CODPAGANZAS " & vbCrLf & _
              " INNER JOIN DEBITOS D ON CH.NUMEROCHEQUE = D.NUMBOLETA AND CH.CODBANCO = D.CODBANCO AND CH.FECHAVCTO = D.FECHAVENCIMIENTO AND CH.IMPORTE = D.IMPORTE AND D.CODTIPODEBITO <> 8 " & vbCrLf & _
              " INNER JOIN TIPODEBITO TD ON D.CODTIPODEBITO = TD.CODTIPODEBITO " & vbCrLf & _
              " WHERE PA.CODPAGANZAS = P.CODPAGANZAS AND TD.CODPLANCUENTA IS NULL) = 0 " & vbCrLf & _
              " AND (SELECT COUNT(I.CODIVA) FROM PAGANZAS PA " & vbCrLf & _
              " INNER JOIN PAGONOTACREDITO PNC ON PA.CODPAGANZAS = PNC.CODPAGANZAS " & vbCrLf & _
              " INNER JOIN MAGICIVA MI ON PNC.CODNCREDITO = MI.CODNCREDITO " & vbCrLf & _
              " INNER JOIN IVA I ON  MI.CODIVA = I.CODIVA " & vbCrLf & _
              " WHERE PA.CODPAGANZAS = P.CODPAGANZAS AND I.CUENTAHABER IS NULL) = 0 " & vbCrLf & _
              " " & condicionesPagos.Replace("FECHA", "P.FECHAPAGO") & " " & vbCrLf & _
              " GROUP BY P.CODPAGANZAS, P.TIPPAGO " & vbCrLf & _
              " UNION ALL " & vbCrLf & _
              " /*Forma de Pago = CHE y fue debitado */ " & vbCrLf & _
              " SELECT P.CODPAGANZAS AS CODPAGANZAS, SUM(P.IMPORTE * P.COTIZACION1) AS IMPORTE, " & vbCrLf & _
              " case (p.tippago) when '1' then MAX(PR.CODPLANCUENTA)  " & vbCrLf & _
              " when '0' then MAX(PR.CODPLANCTAanticipo)  end  AS CUENTADEBE, " & vbCrLf & _
              " MAX(P.NUMCOMPROBANTE) AS NUMCOMPROBANTE, MAX(P.FECHAPAGO) AS FECHAPAGO, MAX(P.CODSUCURSAL) AS CODSUCURSAL, " & vbCrLf & _
              " RTRIM(MAX(PR.APELLIDO)) + ' ' + RTRIM(MAX(PR.NOMBRE)) AS PROVEEDOR, " & vbCrLf & _
              " 'Ch.Nº' + LTRIM(RTRIM(STR(( " & vbCrLf & _
              "  ( " & vbCrLf & _
              " select max(d.numboleta) from CHEQUEEMITIDO CH   " & vbCrLf & _
              " INNER JOIN DEBITOS D ON CH.NUMEROCHEQUE = D.NUMBOLETA AND CH.CODBANCO = D.CODBANCO  AND CH.FECHAVCTO = D.FECHAVENCIMIENTO AND CH.IMPORTE = D.IMPORTE  AND D.CODTIPODEBITO <> 8    " & vbCrLf & _
              " INNER JOIN TIPODEBITO TD ON D.CODTIPODEBITO = TD.CODTIPODEBITO and ch.codpaganzas = p.codpaganzas        " & vbCrLf & _
              " )        " & vbCrLf & _
              ")))) + ' -' + 'Rec.Nº:' + RTRIM(LTRIM(STR(MAX(P.NUMCOMPROBANTE)))) + '- ' + RTRIM( RTRIM(MAX(PR.APELLIDO))) + ' ' + RTRIM(LTRIM(MAX(PR.NOMBRE))) AS COMENTAINFORME, " & vbCrLf & _
              " ISNULL((SELECT CASE MAX(TP.NUMTIPOPAGO)  WHEN 'RET' THEN  " & vbCrLf & _
              " (SELECT 'Ret.Nº ' + MAX(LTRIM(RTRIM(PRET.NUMRETEN))) FROM PAGORETENCION PRET  " & vbCrLf & _
              " INNER JOIN PAGORETENFACTURA PRF ON PRF.CODRETEN = PRET.CODRETEN " & vbCrLf & _
              " INNER JOIN FACTURAPAGOAFECTADA FPA ON FPA.CODCOMPRA = PRF.CODCOMPRA " & vbCrLf & _
              " WHERE FPA.CODPAGANZAS = P.CODPAGANZAS)END),'') AS RETNRO " & vbCrLf & _
              " FROM PAGANZAS P " & vbCrLf & _
              " INNER JOIN PROVEEDOR PR ON P.CODPROVEEDOR = PR.CODPROVEEDOR " & vbCrLf & _
              " INNER JOIN TIPOPAGO TP ON P.CODTIPOPAGO = TP.CODTIPOPAGO " & vbCrLf & _
              " INNER JOIN SUCURSAL SU ON  P.CODSUCURSAL = SU.CODSUCURSAL " & vbCrLf & _
              " INNER JOIN TIPOCOMPROBANTE TC ON P.CODCOMPROBANTE = TC.CODCOMPROBANTE " & vbCrLf & _
              " WHERE PR.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
              " AND PR.CODPLANCTAanticipo IS NOT NULL " & vbCrLf & _
              " AND TP.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
              " /*AND TD.CODPLANCUENTA IS NOT NULL */" & vbCrLf & _
              " AND SUBSTRING(LTRIM(RTRIM(TP.NUMTIPOPAGO)), 1, 3) = 'CHE' " & vbCrLf & _
              " AND TC.NCREDITO = 0 " & vbCrLf & _
              " AND P.CODEMPRESA =  @CODEMPRESA " & vbCrLf & _
              " AND (SELECT COUNT(M.CODPAGANZAS) FROM MOVIASIENTOMOVI M WHERE M.CODPAGANZAS = P.CODPAGANZAS) = 0 " & vbCrLf & _
              " AND (SELECT COUNT(I.CODIVA) FROM PAGANZAS PA " & vbCrLf & _
              " INNER JOIN PAGONOTACREDITO PNC ON PA.CODPAGANZAS = PNC.CODPAGANZAS " & vbCrLf & _
              " INNER JOIN MAGICIVA MI ON PNC.CODNCREDITO = MI.CODNCREDITO " & vbCrLf & _
              " INNER JOIN IVA I ON  MI.CODIVA = I.CODIVA " & vbCrLf & _
              " WHERE PA.CODPAGANZAS = P.CODPAGANZAS AND I.CUENTAHABER IS NULL) = 0 " & vbCrLf & _
              " " & condicionesPagos.Replace("FECHA", "P.FECHAPAGO") & " " & vbCrLf & _
              " and p.codpaganzas in ( " & vbCrLf & _
              " select codpaganzas from CHEQUEEMITIDO CH   " & vbCrLf & _
              " INNER JOIN DEBITOS D ON CH.NUMEROCHEQUE = D.NUMBOLETA AND CH.CODBANCO = D.CODBANCO  AND CH.FECHAVCTO = D.FECHAVENCIMIENTO AND CH.IMPORTE = D.IMPORTE  AND D.CODTIPODEBITO <> 8    " & vbCrLf & _
              " INNER JOIN TIPODEBITO TD ON D.CODTIPODEBITO = TD.CODTIPODEBITO         " & vbCrLf & _
              " )        " & vbCrLf & _
              " GROUP BY P.CODPAGANZAS, P.TIPPAGO " & vbCrLf & _
              " UNION ALL " & vbCrLf & _
              " /*Forma de Pago = CHE y NO fue debitado -MODIFICADO 16/04/2014 RAMIREZ- los no debitados cuya paganza no tenga algun otro cheque SI debitado para el mismo recibo */ " & vbCrLf & _
              " SELECT P.CODPAGANZAS AS CODPAGANZAS, MAX(P.IMPORTE * P.COTIZACION1) AS IMPORTE, " & vbCrLf & _
              " case (p.tippago) when '1' then MAX(PR.CODPLANCUENTA)  " & vbCrLf & _
              " when '0' then MAX(PR.CODPLANCTAanticipo)  end  AS CUENTADEBE, " & vbCrLf & _
              " MAX(P.NUMCOMPROBANTE) AS NUMCOMPROBANTE, MAX(P.FECHAPAGO) AS FECHAPAGO, MAX(P.CODSUCURSAL) AS CODSUCURSAL, " & vbCrLf & _
              " RTRIM(MAX(PR.APELLIDO)) + ' ' + RTRIM(MAX(PR.NOMBRE)) AS PROVEEDOR, " & vbCrLf & _
              " 'Rec.Nº:' +  RTRIM(LTRIM(STR(MAX(P.NUMCOMPROBANTE)))) + '- ' + RTRIM( RTRIM(MAX(PR.APELLIDO))) + ' ' + RTRIM(LTRIM(MAX(PR.NOMBRE))) AS COMENTAINFORME, " & vbCrLf & _
              " ISNULL((SELECT CASE MAX(TP.NUMTIPOPAGO)  WHEN 'RET' THEN  " & vbCrLf & _
              " (SELECT 'Ret.Nº ' + MAX(LTRIM(RTRIM(PRET.NUMRETEN))) FROM PAGORETENCION PRET  " & vbCrLf & _
              " INNER JOIN PAGORETENFACTURA PRF ON PRF.CODRETEN = PRET.CODRETEN " & vbCrLf & _
              " INNER JOIN FACTURAPAGOAFECTADA FPA ON FPA.CODCOMPRA = PRF.CODCOMPRA " & vbCrLf & _
              " WHERE FPA.CODPAGANZAS = P.CODPAGANZAS)END),'') AS RETNRO " & vbCrLf & _
              " FROM PAGANZAS P " & vbCrLf & _
              " INNER JOIN PROVEEDOR PR ON P.CODPROVEEDOR = PR.CODPROVEEDOR " & vbCrLf & _
              " INNER JOIN TIPOPAGO TP ON P.CODTIPOPAGO = TP.CODTIPOPAGO " & vbCrLf & _
              " INNER JOIN SUCURSAL SU ON  P.CODSUCURSAL = SU.CODSUCURSAL " & vbCrLf & _
              " INNER JOIN CHEQUEEMITIDO CH ON CH.CODPAGANZAS = P.CODPAGANZAS AND P.CODTIPOPAGO = CH.CODTIPOPAGO " & vbCrLf & _
              " INNER JOIN TIPOCOMPROBANTE TC ON P.CODCOMPROBANTE = TC.CODCOMPROBANTE " & vbCrLf & _
              " WHERE PR.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
              " AND PR.CODPLANCTAanticipo IS NOT NULL " & vbCrLf & _
              " AND TP.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
              " AND SUBSTRING(LTRIM(RTRIM(TP.NUMTIPOPAGO)), 1, 3) = 'CHE' " & vbCrLf & _
              " AND TC.NCREDITO = 0 " & vbCrLf & _
              " AND P.CODEMPRESA =  @CODEMPRESA " & vbCrLf & _
              " AND (SELECT COUNT(M.CODPAGANZAS) FROM MOVIASIENTOMOVI M WHERE M.CODPAGANZAS = P.CODPAGANZAS) = 0 " & vbCrLf & _
              " AND (SELECT COUNT(I.CODIVA) FROM PAGANZAS PA " & vbCrLf & _
              " INNER JOIN PAGONOTACREDITO PNC ON PA.CODPAGANZAS = PNC.CODPAGANZAS " & vbCrLf & _
              " INNER JOIN MAGICIVA MI ON PNC.CODNCREDITO = MI.CODNCREDITO " & vbCrLf & _
              " INNER JOIN IVA I ON  MI.CODIVA = I.CODIVA " & vbCrLf & _
              " WHERE PA.CODPAGANZAS = P.CODPAGANZAS AND I.CUENTAHABER IS NULL) = 0 " & vbCrLf & _
              " AND (SELECT COUNT(CODDEBITO) FROM DEBITOS D WHERE  CH.CODBANCO = D.CODBANCO AND CH.NUMEROCHEQUE = D.NUMBOLETA AND CH.FECHAVCTO = D.FECHAVENCIMIENTO AND CH.IMPORTE = D.IMPORTE  AND D.CODTIPODEBITO <> 8 ) = 0 " & vbCrLf & _
              "" & vbCrLf & _
              " AND (SELECT COUNT(D.CODDEBITO) FROM CHEQUEEMITIDO CH1 " & vbCrLf & _
              " INNER JOIN DEBITOS D ON D.NUMBOLETA = CH1.NUMEROCHEQUE AND D.CODBANCO = CH1.CODBANCO  AND CH1.FECHAVCTO = D.FECHAVENCIMIENTO AND CH1.IMPORTE = D.IMPORTE  AND D.CODTIPODEBITO <> 8 " & vbCrLf & _
              " WHERE CH1.CODPAGANZAS = P.CODPAGANZAS) = 0 " & vbCrLf & _
              " " & condicionesPagos.Replace("FECHA", "P.FECHAPAGO") & " " & vbCrLf & _
              " GROUP BY P.CODPAGANZAS, P.TIPPAGO " & vbCrLf & _
              " OPEN CURSORPAGODEBE " & vbCrLf & _
              " FETCH NEXT FROM CURSORPAGODEBE INTO @CODPAGANZA, @IMPORTE, @CUENTACONTABLE, @NUMCOMPROBANTE, @FECHA, @CODSUCURSAL, @PROV, @COMENTAINFORME, @RETNRO " & vbCrLf & _
              " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
              " BEGIN " & vbCrLf & _
              " INSERT INTO @TABLA (ORDEN, CODPAGANZA, IMPORTE, CUENTADEBE, NUMCOMPROBANTE, FECHA, CODSUCURSAL, PROV, COMENTAINFORME, RETNRO) " & vbCrLf & _
              " VALUES(1, @CODPAGANZA, @IMPORTE, @CUENTACONTABLE, @NUMCOMPROBANTE, @FECHA, @CODSUCURSAL, SUBSTRING(@PROV,1,70), @COMENTAINFORME, @RETNRO) " & vbCrLf & _
              " FETCH NEXT FROM CURSORPAGODEBE INTO @CODPAGANZA, @IMPORTE, @CUENTACONTABLE, @NUMCOMPROBANTE, @FECHA, @CODSUCURSAL, @PROV, @COMENTAINFORME, @RETNRO " & vbCrLf & _
              " END " & vbCrLf & _
              " CLOSE CURSORPAGODEBE " & vbCrLf & _
              " DEALLOCATE CURSORPAGODEBE " & vbCrLf & _
              " /*MOVIASIENTO*/ " & vbCrLf & _
              " SET @CODASIENTO = (SELECT ISNULL(MAX(CODASIENTO),0) FROM MOVIASIENTO) " & vbCrLf & _
              " SET @NUMMOVIMIENTO = (SELECT ISNULL(MAX(NUMMOVIMIENTO),0) FROM MOVIASIENTO) " & vbCrLf & _
              " SET @CODSISTEMAS = (SELECT MAX(CODSISTEMAS) FROM SISTEMAS WHERE NUMSISTEMAS = '7' AND CODEMPRESA = @CODEMPRESA) " & vbCrLf & _
              " SET @CODMODULO = " & CodModulo & " " & vbCrLf & _
              " DECLARE CURSORMOVIASIENTO CURSOR STATIC FOR " & vbCrLf & _
              " SELECT MAX(ORDEN) AS ORDEN, 1 AS COLUMNA,  SUM(IMPORTE) AS IMPORTE, " & vbCrLf & _
              " MAX(CUENTADEBE) AS CUENTADEBE, MAX(CODPAGANZA) AS CODPAGANZAS, " & vbCrLf & _
              " MAX(rtrim(NUMCOMPROBANTE)) AS NUMCOMPROBANTE,  MAX(FECHA) AS FECHAPAGO, " & vbCrLf & _
              " MAX(CODSUCURSAL) AS CODSUCURSAL, MAX(RTRIM(PROV)) AS PROVEEDOR, RTRIM(LTRIM(MAX(COMENTAINFORME))) AS COMENTAINFORME, RTRIM(LTRIM(MAX(RETNRO))) AS RETNRO  " & vbCrLf & _
              " FROM @TABLA WHERE ORDEN = 1 GROUP BY CODPAGANZA " & vbCrLf & _
              " UNION ALL " & vbCrLf & _
              " /*HABER */ " & vbCrLf & _
              " /*TIPO PAGO = 'CHE' y el cheque fue debitado*/ " & vbCrLf & _
              " SELECT 2 AS ORDEN, 1 AS COLUMNA, SUM(CH.IMPORTE * D.COTIZACION1) AS IMPORTEHABER, " & vbCrLf & _
              " MAX(TD.CODPLANCUENTA) AS CUENTAHABER, MAX(P.CODPAGANZAS) AS CODPAGANZAS, " & vbCrLf & _
              " MAX(P.NUMCOMPROBANTE) AS NUMCOMPROBANTE, MAX(P.FECHAPAGO) AS FECHAPAGO, " & vbCrLf & _
              " MAX(P.CODSUCURSAL) AS CODSUCURSAL,  RTRIM(MAX(PR.APELLIDO)) + ' - ' + RTRIM(MAX(PR.NOMBRE)) AS PROVEEDOR, " & vbCrLf & _
              " 'Ch.Nº' + LTRIM(RTRIM(STR(MAX(D.NUMBOLETA))))  + '-' + 'Rec.Nº:' +  RTRIM(LTRIM(STR(MAX(P.NUMCOMPROBANTE)))) + '- ' + RTRIM( RTRIM(MAX(PR.APELLIDO))) + ' ' + RTRIM(LTRIM(MAX(PR.NOMBRE))) AS COMENTAINFORME, " & vbCrLf & _
              " ISNULL((SELECT CASE MAX(TP.NUMTIPOPAGO)  WHEN 'RET' THEN  " & vbCrLf & _
              " (SELECT 'Ret.Nº ' + MAX(LTRIM(RTRIM(PRET.NUMRETEN))) FROM PAGORETENCION PRET  " & vbCrLf & _
              " INNER JOIN PAGORETENFACTURA PRF ON PRF.CODRETEN = PRET.CODRETEN " & vbCrLf & _
              " INNER JOIN FACTURAPAGOAFECTADA FPA ON FPA.CODCOMPRA = PRF.CODCOMPRA " & vbCrLf & _
              " WHERE FPA.CODPAGANZAS = P.CODPAGANZAS)END),'') AS RETNRO " & vbCrLf & _
              " FROM PAGANZAS P " & vbCrLf & _
              " INNER JOIN PROVEEDOR PR ON P.CODPROVEEDOR = PR.CODPROVEEDOR " & vbCrLf & _
              " INNER JOIN CHEQUEEMITIDO CH ON P.CODPAGANZAS =  CH.CODPAGANZAS  AND P.CODTIPOPAGO = CH.CODTIPOPAGO " & vbCrLf & _
              " INNER JOIN DEBITOS D ON  CH.CODBANCO = D.CODBANCO AND CH.NUMEROCHEQUE = D.NUMBOLETA  AND CH.FECHAVCTO = D.FECHAVENCIMIENTO AND CH.IMPORTE = D.IMPORTE  AND D.CODTIPODEBITO <> 8 " & vbCrLf & _
              " INNER JOIN TIPODEBITO TD ON D.CODTIPODEBITO = TD.CODTIPODEBITO " & vbCrLf & _
              " INNER JOIN SUCURSAL SU ON P.CODSUCURSAL = SU.CODSUCURSAL " & vbCrLf & _
              " INNER JOIN TIPOPAGO TP ON P.CODTIPOPAGO = TP.CODTIPOPAGO " & vbCrLf & _
              " INNER JOIN TIPOCOMPROBANTE TC ON P.CODCOMPROBANTE = TC.CODCOMPROBANTE " & vbCrLf & _
              " WHERE P.CODEMPRESA =   @CODEMPRESA " & vbCrLf & _
              " AND PR.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
              " AND PR.CODPLANCTAanticipo IS NOT NULL " & vbCrLf & _
              " AND TD.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
              " AND TP.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
              " AND TC.NCREDITO = 0 " & vbCrLf & _
              " AND (SELECT COUNT(M.CODPAGANZAS) FROM MOVIASIENTOMOVI M WHERE M.CODPAGANZAS = P.CODPAGANZAS) = 0 " & vbCrLf & _
              " AND (SELECT COUNT(I.CODIVA) FROM PAGANZAS PA " & vbCrLf & _
              " INNER JOIN PAGONOTACREDITO PNC ON PA.CODPAGANZAS = PNC.CODPAGANZAS " & vbCrLf & _
              " INNER JOIN MAGICIVA MI ON PNC.CODNCREDITO = MI.CODNCREDITO " & vbCrLf & _
              " INNER JOIN IVA I ON  MI.CODIVA = I.CODIVA " & vbCrLf & _
              " WHERE PA.CODPAGANZAS = P.CODPAGANZAS AND I.CUENTAHABER IS NULL) = 0 " & vbCrLf & _
              " " & condicionesPagos.Replace("FECHA", "P.FECHAPAGO") & " " & vbCrLf & _
              " GROUP BY P.CODPAGANZAS, TD.CODPLANCUENTA " & vbCrLf & _
              " UNION ALL " & vbCrLf & _
              " /*TIPO PAGO = 'CHE' y el cheque no fue debitado*/ " & vbCrLf & _
              " SELECT 2 AS ORDEN, 2 AS COLUMNA, SUM(CH.IMPORTE * P.COTIZACION1) AS IMPORTEHABER, " & vbCrLf & _
              " MAX(TP.CODPLANCUENTA) AS CUENTAHABER, MAX(P.CODPAGANZAS) AS CODPAGANZAS, " & vbCrLf & _
              " MAX(P.NUMCOMPROBANTE) AS NUMCOMPROBANTE, MAX(P.FECHAPAGO) AS FECHAPAGO, " & vbCrLf & _
              " MAX(P.CODSUCURSAL) AS CODSUCURSAL, RTRIM(MAX(PR.APELLIDO)) + ' - ' + RTRIM(MAX(PR.NOMBRE)) AS PROVEEDOR, " & vbCrLf & _
              " 'Rec.Nº: ' +  RTRIM(LTRIM(STR(MAX(P.NUMCOMPROBANTE)))) + '- ' + RTRIM(RTRIM(MAX(PR.APELLIDO))) + ' ' + RTRIM(LTRIM(MAX(PR.NOMBRE))) AS COMENTAINFORME, " & vbCrLf & _
              " ISNULL((SELECT CASE MAX(TP.NUMTIPOPAGO)  WHEN 'RET' THEN  " & vbCrLf & _
              " (SELECT 'Ret.Nº ' + MAX(LTRIM(RTRIM(PRET.NUMRETEN))) FROM PAGORETENCION PRET  " & vbCrLf & _
              " INNER JOIN PAGORETENFACTURA PRF ON PRF.CODRETEN = PRET.CODRETEN " & vbCrLf & _
              " INNER JOIN FACTURAPAGOAFECTADA FPA ON FPA.CODCOMPRA = PRF.CODCOMPRA " & vbCrLf & _
              " WHERE FPA.CODPAGANZAS = P.CODPAGANZAS)END),'') AS RETNRO " & vbCrLf & _
              " FROM PAGANZAS P " & vbCrLf & _
              " INNER JOIN PROVEEDOR PR ON P.CODPROVEEDOR = PR.CODPROVEEDOR " & vbCrLf & _
              " INNER JOIN CHEQUEEMITIDO CH ON P.CODPAGANZAS =  CH.CODPAGANZAS  AND P.CODTIPOPAGO = CH.CODTIPOPAGO " & vbCrLf & _
              " INNER JOIN SUCURSAL SU ON P.CODSUCURSAL = SU.CODSUCURSAL " & vbCrLf & _
              " INNER JOIN TIPOPAGO TP ON P.CODTIPOPAGO = TP.CODTIPOPAGO " & vbCrLf & _
              " INNER JOIN TIPOCOMPROBANTE TC ON P.CODCOMPROBANTE = TC.CODCOMPROBANTE " & vbCrLf & _
              " WHERE P.CODEMPRESA = @CODEMPRESA " & vbCrLf & _
              " AND PR.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
              " AND PR.CODPLANCTAanticipo IS NOT NULL " & vbCrLf & _
              " AND TP.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
              " AND TC.NCREDITO = 0  " & vbCrLf & _
              " AND (SELECT COUNT(M.CODPAGANZAS) FROM MOVIASIENTOMOVI M WHERE M.CODPAGANZAS = P.CODPAGANZAS) = 0 " & vbCrLf & _
              " AND (SELECT COUNT(I.CODIVA) FROM PAGANZAS PA " & vbCrLf & _
              " INNER JOIN PAGONOTACREDITO PNC ON PA.CODPAGANZAS = PNC.CODPAGANZAS " & vbCrLf & _
              " INNER JOIN MAGICIVA MI ON PNC.CODNCREDITO = MI.CODNCREDITO " & vbCrLf & _
              " INNER JOIN IVA I ON  MI.CODIVA = I.CODIVA " & vbCrLf & _
              " WHERE PA.CODPAGANZAS = P.CODPAGANZAS AND I.CUENTAHABER IS NULL) = 0 " & vbCrLf & _
              " AND (SELECT COUNT(TD.CODTIPODEBITO) FROM PAGANZAS PA " & vbCrLf & _
              " INNER JOIN CHEQUEEMITIDO CH ON CH.CODPAGANZAS = PA.CODPAGANZAS " & vbCrLf & _
              " INNER JOIN DEBITOS D ON CH.NUMEROCHEQUE = D.NUMBOLETA AND CH.CODBANCO = D.CODBANCO  AND CH.FECHAVCTO = D.FECHAVENCIMIENTO AND CH.IMPORTE = D.IMPORTE  AND D.CODTIPODEBITO <> 8 " & vbCrLf & _
              " INNER JOIN TIPODEBITO TD ON D.CODTIPODEBITO = TD.CODTIPODEBITO " & vbCrLf & _
              " WHERE PA.CODPAGANZAS = P.CODPAGANZAS AND TD.CODPLANCUENTA IS NULL)  = 0 " & vbCrLf & _
              " AND (SELECT COUNT(CODDEBITO) FROM DEBITOS D WHERE  CH.CODBANCO = D.CODBANCO AND CH.NUMEROCHEQUE = D.NUMBOLETA AND CH.FECHAVCTO = D.FECHAVENCIMIENTO AND CH.IMPORTE = D.IMPORTE AND D.CODTIPODEBITO <> 8  ) = 0 " & vbCrLf & _
              " " & condicionesPagos.Replace("FECHA", "P.FECHAPAGO") & " " & vbCrLf & _
              " GROUP BY P.CODPAGANZAS, TP.CODPLANCUENTA " & vbCrLf & _
              " UNION ALL " & vbCrLf & _
              " /*TIPO PAGO <> 'CHE' <> Nota de Credito*/ " & vbCrLf & _
              " SELECT 2 AS ORDEN, 3 AS COLUMNA, /*SUM(P.IMPORTE * P.COTIZACION1) AS IMPORTEHABER, */" & vbCrLf & _
              " SUM(P.IMPORTE) *   ISNULL((SELECT CASE MAX(TP.NUMTIPOPAGO)  WHEN 'RET' THEN  " & vbCrLf & _
              " (SELECT max(PRET.COTIZACION1) FROM PAGORETENCION PRET  " & vbCrLf & _
              " INNER JOIN PAGORETENFACTURA PRF ON PRF.CODRETEN = PRET.CODRETEN " & vbCrLf & _
              " INNER JOIN FACTURAPAGOAFECTADA FPA ON FPA.CODCOMPRA = PRF.CODCOMPRA " & vbCrLf & _
              " WHERE FPA.CODPAGANZAS = P.CODPAGANZAS)END),MAX(P.COTIZACION1))   AS IMPORTEHABER, " & _
              " MAX(TP.CODPLANCUENTA) AS CUENTAHABER, MAX(P.CODPAGANZAS) AS CODPAGANZAS, " & vbCrLf & _
              " MAX(P.NUMCOMPROBANTE) AS NUMCOMPROBANTE, MAX(P.FECHAPAGO) AS FECHAPAGO, " & vbCrLf & _
              " MAX(P.CODSUCURSAL) AS CODSUCURSAL,  RTRIM(MAX(PR.APELLIDO)) + ' - ' + RTRIM(MAX(PR.NOMBRE)) AS PROVEEDOR, " & vbCrLf & _
              " 'Rec.Nº:' +  RTRIM(LTRIM(STR(MAX(P.NUMCOMPROBANTE)))) + '- ' + RTRIM(RTRIM(MAX(PR.APELLIDO))) + ' ' + RTRIM(LTRIM(MAX(PR.NOMBRE))) AS COMENTAINFORME, " & vbCrLf & _
              " ISNULL((SELECT CASE MAX(TP.NUMTIPOPAGO)  WHEN 'RET' THEN  " & vbCrLf & _
              " (SELECT 'Ret.Nº ' + MAX(LTRIM(RTRIM(PRET.NUMRETEN))) FROM PAGORETENCION PRET  " & vbCrLf & _
              " INNER JOIN PAGORETENFACTURA PRF ON PRF.CODRETEN = PRET.CODRETEN " & vbCrLf & _
              " INNER JOIN FACTURAPAGOAFECTADA FPA ON FPA.CODCOMPRA = PRF.CODCOMPRA " & vbCrLf & _
              " WHERE FPA.CODPAGANZAS = P.CODPAGANZAS)END),'') AS RETNRO " & vbCrLf & _
              " FROM PAGANZAS P " & vbCrLf & _
              " INNER JOIN PROVEEDOR PR ON P.CODPROVEEDOR = PR.CODPROVEEDOR " & vbCrLf & _
              " INNER JOIN TIPOPAGO TP ON P.CODTIPOPAGO = TP.CODTIPOPAGO " & vbCrLf & _
              " INNER JOIN SUCURSAL SU ON P.CODSUCURSAL = SU.CODSUCURSAL " & vbCrLf & _
              " INNER JOIN TIPOCOMPROBANTE TC ON P.CODCOMPROBANTE = TC.CODCOMPROBANTE " & vbCrLf & _
              " WHERE P.CODEMPRESA = @CODEMPRESA " & vbCrLf & _
              " AND (SELECT COUNT(M.CODPAGANZAS) FROM MOVIASIENTOMOVI M WHERE M.CODPAGANZAS = P.CODPAGANZAS) = 0 " & vbCrLf & _
              "" & condicionesPagos.Replace("FECHA", "P.FECHAPAGO") & " " & vbCrLf & _
              " AND SUBSTRING(LTRIM(RTRIM(TP.NUMTIPOPAGO)), 1, 3) <> 'CHE' " & vbCrLf & _
              " AND PR.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
              " AND PR.CODPLANCTAanticipo IS NOT NULL " & vbCrLf & _
              " AND TP.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
              " AND TC.NCREDITO = 0 " & vbCrLf & _
              " AND P.CODPAGANZAS NOT IN(SELECT NC.CODPAGANZAS FROM PAGONOTACREDITO NC  " & condicionesNotaCredito & " ) " & vbCrLf & _
              " AND (SELECT COUNT(TD.CODTIPODEBITO) FROM PAGANZAS PA " & vbCrLf & _
              " INNER JOIN CHEQUEEMITIDO CH ON CH.CODPAGANZAS = PA.CODPAGANZAS " & vbCrLf & _
              " INNER JOIN DEBITOS D ON CH.NUMEROCHEQUE = D.NUMBOLETA AND CH.CODBANCO = D.CODBANCO  AND CH.FECHAVCTO = D.FECHAVENCIMIENTO AND CH.IMPORTE = D.IMPORTE  AND D.CODTIPODEBITO <> 8 " & vbCrLf & _
              " INNER JOIN TIPODEBITO TD ON D.CODTIPODEBITO = TD.CODTIPODEBITO " & vbCrLf & _
              " WHERE PA.CODPAGANZAS = P.CODPAGANZAS AND TD.CODPLANCUENTA IS NULL)  = 0 " & vbCrLf & _
              " AND (SELECT COUNT(I.CODIVA) FROM PAGANZAS PA " & vbCrLf & _
              " INNER JOIN PAGONOTACREDITO PNC ON PA.CODPAGANZAS = PNC.CODPAGANZAS " & vbCrLf & _
              " INNER JOIN MAGICIVA MI ON PNC.CODNCREDITO = MI.CODNCREDITO " & vbCrLf & _
              " INNER JOIN IVA I ON  MI.CODIVA = I.CODIVA " & vbCrLf & _
              " WHERE PA.CODPAGANZAS = P.CODPAGANZAS AND I.CUENTAHABER IS NULL) = 0 " & vbCrLf & _
              " GROUP BY P.CODPAGANZAS, TP.CODPLANCUENTA " & vbCrLf & _
              " UNION ALL " & vbCrLf & _
              " /*TIPO PAGO = Nota de Credito */ " & vbCrLf & _
              " SELECT 2 AS ORDEN, 4 AS COLUMNA, SUM(PNC.TOTALEXENTA * PNC.COTIZACION1) + SUM(PNC.TOTALGRAVADA * PNC.COTIZACION1) - SUM(PNC.TOTALDESCUENTO * PNC.COTIZACION1) AS IMPORTEHABER, " & vbCrLf & _
              " MAX(TP.CODPLANCUENTA) AS CUENTAHABER, MAX(P.CODPAGANZAS) AS CODPAGANZAS, " & vbCrLf & _
              " MAX(P.NUMCOMPROBANTE) AS NUMCOMPROBANTE, MAX(P.FECHAPAGO) AS FECHAPAGO, " & vbCrLf & _
              " MAX(P.CODSUCURSAL) AS CODSUCURSAL, RTRIM(MAX(PR.APELLIDO)) + ' - ' + RTRIM(MAX(PR.NOMBRE)) AS PROVEEDOR, " & vbCrLf & _
              " 'Rec.Nº:' +  RTRIM(LTRIM(STR(MAX(P.NUMCOMPROBANTE)))) + '- ' + RTRIM(RTRIM(MAX(PR.APELLIDO))) + ' ' + RTRIM(LTRIM(MAX(PR.NOMBRE))) AS COMENTAINFORME, " & vbCrLf & _
              " ISNULL((SELECT CASE MAX(TP.NUMTIPOPAGO)  WHEN 'RET' THEN  " & vbCrLf & _
              " (SELECT 'Ret.Nº ' + MAX(LTRIM(RTRIM(PRET.NUMRETEN))) FROM PAGORETENCION PRET  " & vbCrLf & _
              " INNER JOIN PAGORETENFACTURA PRF ON PRF.CODRETEN = PRET.CODRETEN " & vbCrLf & _
              " INNER JOIN FACTURAPAGOAFECTADA FPA ON FPA.CODCOMPRA = PRF.CODCOMPRA " & vbCrLf & _
              " WHERE FPA.CODPAGANZAS = P.CODPAGANZAS)END),'') AS RETNRO " & vbCrLf & _
              " FROM PAGANZAS P " & vbCrLf & _
              " INNER JOIN PROVEEDOR PR ON P.CODPROVEEDOR = PR.CODPROVEEDOR " & vbCrLf & _
              " INNER JOIN TIPOPAGO TP ON P.CODTIPOPAGO = TP.CODTIPOPAGO " & vbCrLf & _
              " INNER JOIN PAGONOTACREDITO PNC ON P.CODPAGANZAS = PNC.CODPAGANZAS " & vbCrLf & _
              " INNER JOIN SUCURSAL SU ON P.CODSUCURSAL = SU.CODSUCURSAL " & vbCrLf & _
              " INNER JOIN TIPOCOMPROBANTE TC ON P.CODCOMPROBANTE = TC.CODCOMPROBANTE " & vbCrLf & _
              " WHERE P.CODEMPRESA =  @CODEMPRESA " & vbCrLf & _
              " AND PR.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
              " AND PR.CODPLANCTAanticipo IS NOT NULL " & vbCrLf & _
              " AND TP.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
              " AND TC.NCREDITO  = 0 " & vbCrLf & _
              " AND (SELECT COUNT(M.CODPAGANZAS) FROM MOVIASIENTOMOVI M WHERE M.CODPAGANZAS = P.CODPAGANZAS) = 0 " & vbCrLf & _
              " AND (SELECT COUNT(TD.CODTIPODEBITO) FROM PAGANZAS PA " & vbCrLf & _
              " INNER JOIN CHEQUEEMITIDO CH ON CH.CODPAGANZAS = PA.CODPAGANZAS " & vbCrLf & _
              " INNER JOIN DEBITOS D ON CH.NUMEROCHEQUE = D.NUMBOLETA AND CH.CODBANCO = D.CODBANCO  AND CH.FECHAVCTO = D.FECHAVENCIMIENTO AND CH.IMPORTE = D.IMPORTE  AND D.CODTIPODEBITO <> 8 " & vbCrLf & _
              " INNER JOIN TIPODEBITO TD ON D.CODTIPODEBITO = TD.CODTIPODEBITO " & vbCrLf & _
              " WHERE PA.CODPAGANZAS = P.CODPAGANZAS AND TD.CODPLANCUENTA IS NULL)  = 0 " & vbCrLf & _
              " AND (SELECT COUNT(I.CODIVA) FROM PAGANZAS PA " & vbCrLf & _
              " INNER JOIN PAGONOTACREDITO PNC ON PA.CODPAGANZAS = PNC.CODPAGANZAS " & vbCrLf & _
              " INNER JOIN MAGICIVA MI ON PNC.CODNCREDITO = MI.CODNCREDITO " & vbCrLf & _
              " INNER JOIN IVA I ON  MI.CODIVA = I.CODIVA " & vbCrLf & _
              " WHERE PA.CODPAGANZAS = P.CODPAGANZAS AND I.CUENTAHABER IS NULL) = 0 " & vbCrLf & _
              " " & condicionesPagos.Replace("FECHA", "P.FECHAPAGO") & " " & vbCrLf & _
              " AND SUBSTRING(LTRIM(RTRIM(TP.NUMTIPOPAGO)), 1, 3) <> 'CHE' " & vbCrLf & _
              " GROUP BY P.CODPAGANZAS, TP.CODPLANCUENTA " & vbCrLf & _
              " UNION ALL " & vbCrLf & _
              " /*HABER - Desglose de IVA de Nota de Credito */ " & vbCrLf & _
              " SELECT 2 AS ORDEN, 5 AS COLUMNA, SUM(MI.IMPUESTO * P.COTIZACION1) AS IMPORTEHABER, " & vbCrLf & _
              " MAX(I.CUENTAHABER) AS CUENTAHABER, MAX(P.CODPAGANZAS) AS CODPAGANZAS, " & vbCrLf & _
              " MAX(P.NUMCOMPROBANTE) AS NUMCOMPROBANTE, MAX(P.FECHAPAGO) AS FECHAPAGO, " & vbCrLf & _
              " MAX(P.CODSUCURSAL) AS CODSUCURSAL,  RTRIM(MAX(PR.APELLIDO)) + ' - ' + RTRIM(MAX(PR.NOMBRE)) AS PROVEEDOR, " & vbCrLf & _
              " 'Rec.Nº:' +  RTRIM(LTRIM(STR(MAX(P.NUMCOMPROBANTE)))) + '- ' + RTRIM( RTRIM(MAX(PR.APELLIDO))) + ' ' + RTRIM(LTRIM(MAX(PR.NOMBRE))) AS COMENTAINFORME, " & vbCrLf & _
              " ISNULL((SELECT CASE MAX(TP.NUMTIPOPAGO)  WHEN 'RET' THEN  " & vbCrLf & _
              " (SELECT 'Ret.Nº ' + MAX(LTRIM(RTRIM(PRET.NUMRETEN))) FROM PAGORETENCION PRET  " & vbCrLf & _
              " INNER JOIN PAGORETENFACTURA PRF ON PRF.CODRETEN = PRET.CODRETEN " & vbCrLf & _
              " INNER JOIN FACTURAPAGOAFECTADA FPA ON FPA.CODCOMPRA = PRF.CODCOMPRA " & vbCrLf & _
              " WHERE FPA.CODPAGANZAS = P.CODPAGANZAS)END),'') AS RETNRO " & vbCrLf & _
              " FROM PAGANZAS P " & vbCrLf & _
              " INNER JOIN PROVEEDOR PR ON P.CODPROVEEDOR = PR.CODPROVEEDOR " & vbCrLf & _
              " INNER JOIN TIPOPAGO TP ON P.CODTIPOPAGO = TP.CODTIPOPAGO " & vbCrLf & _
              " INNER JOIN PAGONOTACREDITO PNC ON P.CODPAGANZAS = PNC.CODPAGANZAS " & vbCrLf & _
              " INNER JOIN MAGICIVA MI ON PNC.CODNCREDITO = MI.CODNCREDITO " & vbCrLf & _
              " INNER JOIN IVA I ON  MI.CODIVA = I.CODIVA " & vbCrLf & _
              " INNER JOIN SUCURSAL SU ON P.CODSUCURSAL = SU.CODSUCURSAL " & vbCrLf & _
              " INNER JOIN TIPOCOMPROBANTE TC ON P.CODCOMPROBANTE = TC.CODCOMPROBANTE " & vbCrLf & _
              " WHERE P.CODEMPRESA =  @CODEMPRESA " & vbCrLf & _
              " AND PR.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
              " AND PR.CODPLANCTAanticipo IS NOT NULL " & vbCrLf & _
              " AND TP.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
              " AND TC.NCREDITO = 0 " & vbCrLf & _
              " AND I.CUENTAHABER IS NOT NULL " & vbCrLf & _
              " AND (SELECT COUNT(M.CODPAGANZAS) FROM MOVIASIENTOMOVI M WHERE M.CODPAGANZAS = P.CODPAGANZAS) = 0 " & vbCrLf & _
              " AND (SELECT COUNT(TD.CODTIPODEBITO) FROM PAGANZAS PA " & vbCrLf & _
              " INNER JOIN CHEQUEEMITIDO CH ON CH.CODPAGANZAS = PA.CODPAGANZAS " & vbCrLf & _
              " INNER JOIN DEBITOS D ON CH.NUMEROCHEQUE = D.NUMBOLETA AND CH.CODBANCO = D.CODBANCO  AND CH.FECHAVCTO = D.FECHAVENCIMIENTO AND CH.IMPORTE = D.IMPORTE  AND D.CODTIPODEBITO <> 8 " & vbCrLf & _
              " INNER JOIN TIPODEBITO TD ON D.CODTIPODEBITO = TD.CODTIPODEBITO " & vbCrLf & _
              " WHERE PA.CODPAGANZAS = P.CODPAGANZAS AND TD.CODPLANCUENTA IS NULL)  = 0 " & vbCrLf & _
              " " & condicionesPagos.Replace("FECHA", "P.FECHAPAGO") & " " & vbCrLf & _
              " AND SUBSTRING(LTRIM(RTRIM(TP.NUMTIPOPAGO)), 1, 3) <> 'CHE' " & vbCrLf & _
              " GROUP BY P.CODPAGANZAS, I.CUENTAHABER " & vbCrLf & _
              " ORDER BY FECHAPAGO, NUMCOMPROBANTE, CODPAGANZAS, ORDEN, COLUMNA " & vbCrLf & _
              " OPEN CURSORMOVIASIENTO " & vbCrLf & _
              " FETCH NEXT FROM CURSORMOVIASIENTO INTO @ORDEN, @COLUMNA, @IMPORTE, @CUENTACONTABLE, @CODPAGANZA, " & vbCrLf & _
              " @NUMCOMPROBANTE, @FECHA, @CODSUCURSAL, @PROV, @COMENTAINFORME, @RETNRO  " & vbCrLf & _
              " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
              " BEGIN " & vbCrLf & _
              " IF  @CODANTERIOR <> @CODPAGANZA " & vbCrLf & _
              " BEGIN " & vbCrLf & _
              " SET @CODASIENTO = @CODASIENTO + 1 " & vbCrLf & _
              " SET @NUMMOVIMIENTO = @NUMMOVIMIENTO + 1 " & vbCrLf & _
              " SET @CODDETASIENTO = 0 " & vbCrLf & _
              " SET @CONTADOR = @CONTADOR + 1 " & vbCrLf & _
              " /*SET @COMENTARIO = SUBSTRING('Rec.Nº: ' + RTRIM(@NUMCOMPROBANTE) + ' - ' +  RTRIM(@PROV),1,80) */ " & vbCrLf & _
              " SET @CODANTERIOR = @CODPAGANZA " & vbCrLf & _
              " SET @SUMADEBE = 0 " & vbCrLf & _
              " SET @SUMAHABER = 0 " & vbCrLf & _
              " SET @DIFERENCIA = 0 " & vbCrLf & _
              " /*MOVIASIENTO*/ " & vbCrLf & _
              " INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, " & vbCrLf & _
              " CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2) " & vbCrLf & _
              " VALUES(@CODASIENTO, @CODSUCURSAL, @CODSISTEMAS, @CODMODULO, @CODUSUARIO, @CODEMPRESA, " & vbCrLf & _
              " @CENTROCOSTO, @NUMMOVIMIENTO, GETDATE(), @CODMONEDAP, @FECHA, @COTIZACION1P, @COTIZACION2P) " & vbCrLf & _
              " /*MOVIASIENTOMOVI*/ " & vbCrLf & _
              " INSERT INTO MOVIASIENTOMOVI(CODPAGANZAS, CODASIENTO) " & vbCrLf & _
              " VALUES (@CODPAGANZA, @CODASIENTO) " & vbCrLf & _
              " END " & vbCrLf & _
              " IF  @ORDEN = 1 " & vbCrLf & _
              " BEGIN " & vbCrLf & _
              " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf & _
              " /*SET @COMENTARIO =  SUBSTRING(@COMENTAINFORME,1,80)*/ " & vbCrLf & _
              " SET @COMENTARIO =  SUBSTRING(@COMENTAINFORME,1,80) " & vbCrLf & _
              " /*MOVIASIENTODET*/ " & vbCrLf & _
              " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf & _
              " VALUES(@CODDETASIENTO, @CODASIENTO, @CUENTACONTABLE, @COMENTARIO, ROUND(@IMPORTE,0), 0) " & vbCrLf & _
              " SET @SUMADEBE = @SUMADEBE + ROUND(@IMPORTE,0) " & vbCrLf & _
              " END " & vbCrLf & _
              " ELSE " & vbCrLf & _
              " BEGIN " & vbCrLf & _
              " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf & _
              " IF @RETNRO <> ''  " & vbCrLf & _
              " BEGIN SET @COMENTARIO = SUBSTRING(@RETNRO + ' Rec.Nº: ' + RTRIM(@NUMCOMPROBANTE) + ' - ' + RTRIM(@PROV),1,80)  END " & vbCrLf & _
              " ELSE " & vbCrLf & _
              " BEGIN  SET @COMENTARIO =  SUBSTRING(@COMENTAINFORME,1,80)   END " & vbCrLf & _
              " /*MOVIASIENTODET*/ " & vbCrLf & _
              " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf & _
              " VALUES(@CODDETASIENTO, @CODASIENTO, @CUENTACONTABLE, @COMENTARIO, 0,  ROUND(@IMPORTE,0)) " & vbCrLf & _
              " SET @SUMAHABER = @SUMAHABER + ROUND(@IMPORTE,0) " & vbCrLf & _
              " END " & vbCrLf & _
              " FETCH NEXT FROM CURSORMOVIASIENTO INTO @ORDEN, @COLUMNA, @IMPORTE, @CUENTACONTABLE, @CODPAGANZA, " & vbCrLf & _
              " @NUMCOMPROBANTE, @FECHA, @CODSUCURSAL, @PROV, @COMENTAINFORME, @RETNRO " & vbCrLf & _
              "    IF  @CODANTERIOR <> @CODPAGANZA OR @@FETCH_STATUS <> 0 " & vbCrLf & _
              " BEGIN " & vbCrLf & _
              " SET @DIFERENCIA = ABS(@SUMADEBE - @SUMAHABER) " & vbCrLf & _
              " SET @CUEDIFCAMNEGATIVA = ISNULL((SELECT CODPLANCUENTA FROM TIPOGASTODET WHERE NUMTIPOGASTODET = 'DCN' AND CODEMPRESA = @CODEMPRESA),0) " & vbCrLf & _
              " SET @CUEDIFCAMPOSITIVA = ISNULL((SELECT CODPLANCUENTA FROM TIPOGASTODET WHERE NUMTIPOGASTODET = 'DCP' AND CODEMPRESA = @CODEMPRESA),0) " & vbCrLf & _
              " IF @SUMADEBE > @SUMAHABER " & vbCrLf & _
              " BEGIN " & vbCrLf & _
              "     If (select max(CODMONEDA) from paganzas where codpaganzas = @CODANTERIOR) = @CODMONEDAP " & vbCrLf & _
              "     BEGIN " & vbCrLf & _
              "       UPDATE MOVIASIENTODET SET IMPORTEHABER = IMPORTEHABER + @DIFERENCIA " & vbCrLf & _
              "       WHERE CODASIENTO = @CODASIENTO AND CODDETASIENTO = @CODDETASIENTO " & vbCrLf & _
              "     End " & vbCrLf & _
              "     ELSE " & vbCrLf & _
              "     BEGIN " & vbCrLf & _
              "       SET @COMENTARIO =  SUBSTRING('Diferencia de Cambio',1,80)    " & vbCrLf & _
              "       SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf & _
              "       /*MOVIASIENTODET*/ " & vbCrLf & _
              "       INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf & _
              "       VALUES(@CODDETASIENTO, @CODASIENTO, @CUEDIFCAMNEGATIVA, @COMENTARIO, 0,  ROUND(@DIFERENCIA,0)) " & vbCrLf & _
              "     End" & vbCrLf & _
              " END " & vbCrLf & _
              " IF @SUMAHABER > @SUMADEBE " & vbCrLf & _
              " BEGIN " & vbCrLf & _
              "     If (select max(CODMONEDA) from paganzas where codpaganzas = @CODANTERIOR)  = @CODMONEDAP " & vbCrLf & _
              "     BEGIN " & vbCrLf & _
              "       UPDATE MOVIASIENTODET SET IMPORTEDEBE = IMPORTEDEBE + @DIFERENCIA " & vbCrLf & _
              "       WHERE CODASIENTO = @CODASIENTO AND CODDETASIENTO = @CODDETASIENTO " & vbCrLf & _
              "     End " & vbCrLf & _
              "     ELSE " & vbCrLf & _
              "     BEGIN " & vbCrLf & _
              "       SET @COMENTARIO =  SUBSTRING('Diferencia de Cambio',1,80)    " & vbCrLf & _
              "       SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf & _
              "       /*MOVIASIENTODET*/ " & vbCrLf & _
              "       INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf & _
              "       VALUES(@CODDETASIENTO, @CODASIENTO, @CUEDIFCAMPOSITIVA, @COMENTARIO, ROUND(@DIFERENCIA,0), 0) " & vbCrLf & _
              "     End" & vbCrLf & _
              " END " & vbCrLf & _
              " END " & vbCrLf & _
              " END " & vbCrLf & _
              " CLOSE CURSORMOVIASIENTO " & vbCrLf & _
              " DEALLOCATE CURSORMOVIASIENTO " & vbCrLf & _
              " SELECT @CONTADOR AS CONTADOR "
        ' Opening the connection, running the script, reading the count, auditing and committing
        ' all share one handler. A failure at any of these points rolls back the whole run, and
        ' the Finally hands the connection back to Cerrar.
        Try

            ' Data-access helper whose Abrir supplies the connection and whose Cerrar releases it
            ' in the Finally below.
            ser = New BD.ABD
            ' The connection object created here is replaced on the next step by the one Abrir
            ' returns. Only that returned connection is used and later closed.
            cnn = New SqlClient.SqlConnection
            ' Abrir has to return an already open connection, because BeginTransaction is called
            ' on it immediately.
            cnn = ser.Abrir()
            ' Starts a named transaction, and the same name is passed to Rollback in the handler.
            ' Every INSERT and UPDATE in the script runs inside it, so headers, links and detail
            ' lines are kept only if Commit is reached. With ReadCommitted, the MAX and COUNT
            ' checks in the script read only committed rows.
            myTrans = cnn.BeginTransaction(Data.IsolationLevel.ReadCommitted, "IntegracionPagos")
            ' The command member is reused for this call. SqlClient refuses to run a command on a
            ' connection that has a pending local transaction unless the command's Transaction
            ' property points to that transaction.
            cmd.Connection = cnn
            ' Binds the command to the transaction just opened, so the script and the later audit
            ' call share it.
            cmd.Transaction = myTrans
            ' Every union branch, in both cursors, keeps only payments of @CODEMPRESA with
            ' TC.NCREDITO 0, the required accounts set, and no row yet in MOVIASIENTOMOVI. The
            ' entry cursor adds credit rows, split by COLUMNA, to the debit totals from @TABLA.
            ' COLUMNA 1 holds debited cheques at the debit's rate on the debit type's account, and
            ' 2 holds undebited cheques on the payment type's account. COLUMNA 3 holds other
            ' payment types outside the credit-note filter, at a retention's rate for RET. COLUMNA
            ' 4 holds credit notes net of discount, and 5 holds their VAT per tax account.
            cmd.CommandText = sql
            ' CommandTimeout is measured in seconds, so 5 * 60000 gives 300000 seconds for a
            ' script that processes every pending payment row by row through cursors.
            cmd.CommandTimeout = 5 * 60000
            ' Executes the batch. Rows arrive ordered by date, receipt number, payment, ORDEN and
            ' COLUMNA, so each payment's rows come together with its debit first. For each new
            ' payment code the loop takes the next CODASIENTO and NUMMOVIMIENTO, inserts a
            ' MOVIASIENTO header dated with the payment date and today's rates, and links the
            ' payment in MOVIASIENTOMOVI, which excludes it from later runs. ORDEN 1 rows become
            ' debit lines and the rest become credit lines, with the retention number in the
            ' comment when one exists. Amounts are rounded to whole units, so 1234.5 posts as
            ' 1235.
            dr = cmd.ExecuteReader
            ' Filled only after the reader is closed. When an exception occurs, control leaves
            ' through the outer Catch and this value is never returned.
            Dim mensaje As String = ""
            ' The inserts, updates and cursor fetches return no result sets, so the only rows the
            ' reader sees come from the closing SELECT @CONTADOR. This inner Try guarantees the
            ' reader is closed even if reading fails, because no other command can run on the
            ' connection while a reader is open.
            Try
                ' Before the SELECT read here, the script balances each entry whenever the next
                ' fetch brings a new payment or no more rows. The gap |debits - credits| is added
                ' to the last detail line when the payment's currency is the main currency.
                ' Otherwise it is posted as a new 'Diferencia de Cambio' line on the DCN or DCP
                ' account, or on account 0 if that account is not set up. For example, debits of
                ' 1000 against credits of 998 add 2 to that line's credit or post 2 on DCN. The
                ' balancing uses @CODANTERIOR because the fetch has already loaded the next row.
                dr.Read()
                ' CONTADOR grows by one each time the entry cursor meets a payment code different
                ' from the previous one. Three payments that produce eleven detail lines therefore
                ' give 3.
                conta = dr("CONTADOR")
            Catch ex As Exception
                ' Rethrowing keeps the original exception, so the outer Catch shows it and rolls
                ' back. The Finally below still closes the reader first.
                Throw
            Finally
                ' Closing the reader here frees the connection for the audit call, which runs on
                ' this same command.
                dr.Close()
            End Try
            ' A count of zero means the entry cursor produced no rows, so nothing was inserted.
            ' The transaction is still committed below, with no changes to keep.
            If conta = 0 Then
                ' Returned as an ordinary result rather than an error, so the caller sees a normal
                ' completion with nothing posted.
                mensaje = "No existen comprobantes para la integración!"
            ElseIf detalleDevolucion Then
                ' detalleDevolucion selects the message that reports the count. Three new entries
                ' give "Se han Integrado 3 Comprobantes...".
                mensaje = "Se han Integrado " & conta & " Comprobantes..."
            Else
                ' Without the detail flag, a positive count yields only this generic confirmation.
                mensaje = "Registros Generados..."
            End If
            ' The audit is written only when at least one entry was created, and before Commit, so
            ' a failure while auditing also undoes the postings through the outer handler.
            If conta > 0 Then

                ' Records the run with both rates, today's date twice, the branch description
                ' looked up in SUCURSAL for CodSucursal, the fechaDesde to fechaHasta range and
                ' the count. cmd is passed while it is still bound to the open connection and
                ' transaction.
                auditoria.InsertarMovimiento("Integracion Pagos a Proveedores Caja", "", "", "", "", cotizacion1, cotizacion2, Now.ToShortDateString, Now.ToShortDateString, "Sucursal " & sentFuncion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", CodSucursal, codEmpresa) & " / Desde Fecha " & fechaDesde & " - Hasta Fecha " & fechaHasta,
                                                0, conta, 1, 0, 0, codUsuario, codEmpresa, cmd)
            End If
            ' Reached only after the count has been read, the reader closed and the audit written.
            ' Until this point every header, link and detail row from the batch can still be
            ' rolled back.
            myTrans.Commit()
            ' Returns one of the three messages chosen above.
            Return mensaje

        Catch ex As Exception
            ' MsgBox is modal, so rollback waits until the user dismisses the dialog showing the
            ' full exception text.
            MsgBox(ex.ToString)
            ' Rollback has its own Try because it can fail too, for instance when the transaction
            ' was never started because opening the connection failed, or when it is no longer
            ' usable.
            Try
                ' Undoes every MOVIASIENTO, MOVIASIENTOMOVI and MOVIASIENTODET change from this
                ' run, so the payments stay unlinked and qualify again on the next integration.
                myTrans.Rollback("IntegracionPagos")
            Catch exe As Exception
                ' Both paths return the same text. This check only decides whether to leave from
                ' inside the Catch or fall through to the return after the Try.
                If myTrans IsNot Nothing AndAlso myTrans.Connection IsNot Nothing Then
                    ' Returned when rollback failed while the transaction still had a connection.
                    Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                End If
            Finally
            End Try
            ' Reached after a successful rollback or a failed one with no usable transaction. The
            ' caller receives this text instead of an exception.
            Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
        Finally
            ' Runs on every exit, including the returns inside the Catch, so the connection from
            ' Abrir is handed back to Cerrar on each path.
            ser.Cerrar(cnn)
        End Try
    End Function

End Class
End Namespace
