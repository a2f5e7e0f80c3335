Imports BD.ABD
Imports System.Data.SqlClient
Imports Funcion.General
Imports System.Math
Imports GarnoVio.LibroVentas
Imports SentAuditoria.Auditoria
Imports SentLibroCompra.LibroCompra
Imports SentParametros.Parametros

Namespace WelriTix
Partial Public Class IntegracionContable

#Region "Cobranzas del Cliente"

    ''' <summary>
    ''' Posts the company's pending customer collections to the ledger, meaning collections with no
    ''' MOVIASIENTOMOVI link. Debits are summed per payment-method account and credits per customer
    ''' account, with one entry per collection date when tipo_detalle is True or one per branch when
    ''' it is False. The debit reader writes each MOVIASIENTO header and the debit lines, and
    ''' records in detalleSucursal how many debit lines each entry received. The credit reader then
    ''' numbers its lines after those counts, so both queries must return entries in the same order.
    ''' A final cursor links each collection to its entry, and the whole accumulated batch runs in
    ''' one transaction.
    ''' </summary>
    Function CobranzasClienteUlt(ByVal codEmpresa As Int64, ByVal codUsuario As Int64, ByVal codMonedaPrincipal As Int64, ByVal fecha_asiento As DateTime, ByVal tipo_detalle As Boolean)
        ' Indexed by absolute entry code, each element holds the number of debit lines written to
        ' that entry. The debit loop fills it and the credit loop reads it to continue the line
        ' numbering.
        Dim detalleSucursal() As Int64
        ' The shared sql field first holds the debit query. After that query is read, it is
        ' emptied and reused to accumulate every INSERT that the second Try executes.
        sql = ""
        ' Both debit branches compute the same amount per collection and payment method, converted
        ' with COTIZACION1 for payments and COTIZACION1MR for the receipt. A group above the
        ' receipt whose sum equals the whole collection's total is cut to the receipt. A cheque
        ' group at or above the receipt gets the receipt minus the non-cheque payments. Any other
        ' group keeps its own sum. Example: receipt 1000, cash 200, cheque 1100. The cheque group
        ' fails the first test because the collection total is 1300, not 1100, so it gets 1000 −
        ' 200 = 800; cash keeps 200, and the debits total 1000.
        If tipo_detalle = True Then
            ' Per-date debit batch. A static cursor copies one row per collection and payment
            ' method into @TABLAPORFORMA. A second cursor merges the rows of a collection that
            ' share a debit account into @TABLA. The closing SELECT sums per collection date and
            ' debit account, ordered by date. Only collections with a customer account, a
            ' payment-method account, a voucher code and number, and no MOVIASIENTOMOVI row are
            ' taken, narrowed further by whatever the condiciones field appends.
            sql = " DECLARE @TABLA TABLE( " & _
                  " IMPORTECOBRO NUMERIC(18,5), " & _
                  " IMPORTERECIBO NUMERIC(18,5), " & _
                  " COBROMENOSRECIBO NUMERIC(18,5), " & _
                  " RECIBOMENOSCOBRO NUMERIC(18,5), " & _
                  " SUMATODO NUMERIC(18,5), " & _
                  " SUMATODOSINCHEQUE NUMERIC(18,5), " & _
                  " SUMACHEQUE NUMERIC(18,5), " & _
                  " CUENTAFORMA NUMERIC(25), " & _
                  " CODCOBRANZA NUMERIC(18), " & _
                  " NUMCOMPROBANTE CHAR(20), " & _
                  " FECHACOBRO DATETIME, " & _
                  " CODSUCURSAL NUMERIC(9), " & _
                  " NUMSUCURSAL CHAR(5), " & _
                  " CUENTADEBE NUMERIC(25)) " & _
                  " DECLARE @IMPORTECOBRO NUMERIC(18,5) " & _
                  " DECLARE @IMPORTERECIBO NUMERIC(18,5) " & _
                  " DECLARE @COBROMENOSRECIBO NUMERIC(18,5) " & _
                  " DECLARE @RECIBOMENOSCOBRO NUMERIC(18,5) " & _
                  " DECLARE @SUMATODO NUMERIC(18,5) " & _
                  " DECLARE @SUMATODOSINCHEQUE NUMERIC(18,5) " & _
                  " DECLARE @SUMACHEQUE NUMERIC(18,5) " & _
                  " DECLARE @CUENTAFORMA NUMERIC(25) " & _
                  " DECLARE @CODCOBRANZA NUMERIC(18) " & _
                  " DECLARE @NUMCOMPROBANTE CHAR(20) " & _
                  " DECLARE @FECHACOBRO DATETIME " & _
                  " DECLARE @CODSUCURSAL NUMERIC(9) " & _
                  " DECLARE @NUMSUCURSAL CHAR(5) " & _
                  " DECLARE @CUENTADEBE NUMERIC(25) " & _
                  " DECLARE @NUMFORCOBRO CHAR(5) " & _
                  " DECLARE @TABLAPORFORMA TABLE( " & _
                  " IMPORTECOBRO NUMERIC(18,5), " & _
                  " IMPORTERECIBO NUMERIC(18,5), " & _
                  " COBROMENOSRECIBO NUMERIC(18,5), " & _
                  " RECIBOMENOSCOBRO NUMERIC(18,5), " & _
                  " SUMATODO NUMERIC(18,5), " & _
                  " SUMATODOSINCHEQUE NUMERIC(18,5), " & _
                  " SUMACHEQUE NUMERIC(18,5), " & _
                  " CUENTAFORMA NUMERIC(25), " & _
                  " CODCOBRANZA NUMERIC(18), " & _
                  " NUMCOMPROBANTE CHAR(20), " & _
                  " FECHACOBRO DATETIME, " & _
                  " CODSUCURSAL NUMERIC(9), " & _
                  " NUMSUCURSAL CHAR(5), " & _
                  " CUENTADEBE NUMERIC(25), " & _
                  " NUMFORCOBRO CHAR(5)) " & _
                  " DECLARE CURSORDEBE CURSOR STATIC FOR " & _
                  " SELECT " & _
                  " CASE WHEN SUM(CO.IMPORTECOBRO * CO.COTIZACION1) > MAX(CO.IMPORTERECIBO * " & _
                  " CO.COTIZACION1MR) " & _
                  " AND (SELECT SUM(IMPORTECOBRO * COTIZACION1) FROM COBRANZAS WHERE CODCOBRANZA = CO.CODCOBRANZA) = " & _
                  " SUM(CO.IMPORTECOBRO * CO.COTIZACION1) " & _
                  " THEN MAX(CO.IMPORTERECIBO * COTIZACION1MR) " & _
                  " WHEN SUM(CO.IMPORTECOBRO * CO.COTIZACION1) >= MAX(CO.IMPORTERECIBO " & _
                  " * " & _
                  " CO.COTIZACION1MR) " & _
                  " AND MAX(TC.NUMFORCOBRO) = 'CHE' " & _
                  " THEN " & _
                  " MAX(CO.IMPORTERECIBO " & _
                  " * " & _
                  " CO.COTIZACION1MR) - " & _
                  " ISNULL((SELECT SUM((B.IMPORTECOBRO " & _
                  " * B.COTIZACION1)) FROM COBRANZAS B " & _
                  " INNER JOIN TIPOFORMACOBRO TF ON B.CODFORCOBRO = TF.CODFORCOBRO " & _
                  " WHERE TF.NUMFORCOBRO <> 'CHE' AND B.CODCOBRANZA = CO.CODCOBRANZA ),0) " & _
                  " ELSE " & _
                  " SUM(CO.IMPORTECOBRO * CO.COTIZACION1) END AS IMPORTECOBRO, " & _
                  " MAX(CO.IMPORTERECIBO * " & _
                  " CO.COTIZACION1MR) AS IMPORTERECIBO, " & _
                  " SUM(CO.IMPORTECOBRO * CO.COTIZACION1) - MAX(CO.IMPORTERECIBO * CO.COTIZACION1MR) AS COBROMENOSRECIBO, " & _
                  " MAX(CO.IMPORTERECIBO * CO.COTIZACION1MR ) - SUM(CO.IMPORTECOBRO * CO.COTIZACION1) AS RECIBOMENOSCOBRO, " & _
                  " (SELECT SUM((B.IMPORTECOBRO * B.COTIZACION1)) FROM COBRANZAS B WHERE B.CODCOBRANZA = CO.CODCOBRANZA) AS SUMATODO, " & _
                  " ISNULL((SELECT SUM((B.IMPORTECOBRO " & _
                  " * B.COTIZACION1)) FROM COBRANZAS B " & _
                  " INNER JOIN TIPOFORMACOBRO TF ON B.CODFORCOBRO = TF.CODFORCOBRO " & _
                  " WHERE NUMFORCOBRO <> 'CHE' AND B.CODCOBRANZA = CO.CODCOBRANZA ),0) AS SUMATODOSINCHEQUE, " & _
                  " ISNULL((SELECT SUM((B.IMPORTECOBRO " & _
                  " * B.COTIZACION1)) FROM COBRANZAS B " & _
                  " INNER JOIN TIPOFORMACOBRO TF ON B.CODFORCOBRO = TF.CODFORCOBRO " & _
                  " WHERE NUMFORCOBRO = 'CHE' AND B.CODCOBRANZA = CO.CODCOBRANZA ),0) AS SUMACHEQUE, " & _
                  " MAX(C.CODPLANCUENTA) AS CUENTAFORMA, MAX(CO.CODCOBRANZA) AS CODCOBRANZA, " & _
                  " MAX(CO.NUMCOMPROBANTE) AS NUMCOMPROBANTE, CAST(MAX(CO.FECHACOBRO) AS DATETIME) " & _
                  " AS FECHACOBRO, " & _
                  " MAX(CO.CODSUCURSAL) AS CODSUCURSAL, MAX(RTRIM(SU.NUMSUCURSAL)) AS NUMSUCURSAL, " & _
                  " MAX(TC.CODPLANCUENTA) AS CUENTADEBE, " & _
                  " MAX(TC.NUMFORCOBRO) AS NUNFORCOBRO " & _
                  " FROM COBRANZAS CO, CLIENTES C, TIPOFORMACOBRO TC, SUCURSAL SU " & _
                  " WHERE CO.CODFORCOBRO = TC.CODFORCOBRO " & _
                  " AND CO.CODCLIENTE = C.CODCLIENTE " & _
                  " AND C.CODPLANCUENTA IS NOT NULL " & _
                  " AND TC.CODPLANCUENTA IS NOT NULL " & _
                  " AND CO.CODCOMPROBANTE IS NOT NULL " & _
                  " AND CO.NUMCOMPROBANTE IS NOT NULL " & _
                  " AND CO.CODEMPRESA = " & codEmpresa & _
                  " AND CO.CODSUCURSAL = " & " SU.CODSUCURSAL " & _
                  " AND (SELECT COUNT(M.CODCOBRANZA) FROM MOVIASIENTOMOVI M WHERE M.CODCOBRANZA = CO.CODCOBRANZA) = 0 " & _
                  condiciones & _
                  " GROUP BY CO.CODCOBRANZA, CO.CODFORCOBRO " & _
                  " ORDER BY CO.CODCOBRANZA, CO.CODFORCOBRO " & _
                  " OPEN CURSORDEBE " & _
                  " FETCH NEXT FROM CURSORDEBE INTO @IMPORTECOBRO, @IMPORTERECIBO, @COBROMENOSRECIBO, " & _
                  " @RECIBOMENOSCOBRO, @SUMATODO, @SUMATODOSINCHEQUE, @SUMACHEQUE, @CUENTAFORMA, " & _
                  " @CODCOBRANZA, @NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTADEBE, @NUMFORCOBRO " & _
                  " WHILE @@FETCH_STATUS = 0 " & _
                  " BEGIN " & _
                  " INSERT @TABLAPORFORMA (IMPORTECOBRO, IMPORTERECIBO, COBROMENOSRECIBO, " & _
                  " RECIBOMENOSCOBRO, SUMATODO, SUMATODOSINCHEQUE, SUMACHEQUE, CUENTAFORMA, " & _
                  " CODCOBRANZA, NUMCOMPROBANTE, FECHACOBRO, CODSUCURSAL, NUMSUCURSAL, CUENTADEBE, NUMFORCOBRO ) " & _
                  " VALUES(@IMPORTECOBRO, @IMPORTERECIBO, @COBROMENOSRECIBO, " & _
                  " @RECIBOMENOSCOBRO, @SUMATODO, @SUMATODOSINCHEQUE, @SUMACHEQUE, @CUENTAFORMA, " & _
                  " @CODCOBRANZA,@NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTADEBE, @NUMFORCOBRO)" & _
                  " FETCH NEXT FROM CURSORDEBE INTO @IMPORTECOBRO, @IMPORTERECIBO, @COBROMENOSRECIBO, " & _
                  " @RECIBOMENOSCOBRO, @SUMATODO, @SUMATODOSINCHEQUE, @SUMACHEQUE, @CUENTAFORMA, " & _
                  " @CODCOBRANZA,@NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTADEBE, @NUMFORCOBRO " & _
                  " END " & _
                  " CLOSE CURSORDEBE " & _
                  " DEALLOCATE CURSORDEBE " & _
                  " /* */ " & _
                  " DECLARE CURSORDEBEFECHA CURSOR STATIC FOR " & _
                  " SELECT SUM(IMPORTECOBRO), MAX(IMPORTERECIBO), MAX(COBROMENOSRECIBO), " & _
                  " MAX(RECIBOMENOSCOBRO), MAX(SUMATODO), MAX(SUMATODOSINCHEQUE), MAX(SUMACHEQUE), MAX(CUENTAFORMA), " & _
                  " MAX(CODCOBRANZA), MAX(NUMCOMPROBANTE), MAX(FECHACOBRO), MAX(CODSUCURSAL), MAX(NUMSUCURSAL), CUENTADEBE " & _
                  " FROM @TABLAPORFORMA " & _
                  " GROUP BY CODCOBRANZA, CUENTADEBE  ORDER BY CODCOBRANZA, CUENTADEBE " & _
                  " OPEN CURSORDEBEFECHA " & _
                  " FETCH NEXT FROM CURSORDEBEFECHA INTO @IMPORTECOBRO, @IMPORTERECIBO, @COBROMENOSRECIBO, " & _
                  " @RECIBOMENOSCOBRO,@SUMATODO, @SUMATODOSINCHEQUE, @SUMACHEQUE, @CUENTAFORMA, " & _
                  " @CODCOBRANZA,@NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTADEBE" & _
                  " WHILE @@FETCH_STATUS = 0 " & _
                  " BEGIN " & _
                  " INSERT @TABLA (IMPORTECOBRO, IMPORTERECIBO, COBROMENOSRECIBO, " & _
                  " RECIBOMENOSCOBRO, SUMATODO, SUMATODOSINCHEQUE, SUMACHEQUE, CUENTAFORMA, " & _
                  " CODCOBRANZA, NUMCOMPROBANTE, FECHACOBRO, CODSUCURSAL, NUMSUCURSAL, CUENTADEBE " & _
                  " ) " & _
                  " VALUES(@IMPORTECOBRO, @IMPORTERECIBO, @COBROMENOSRECIBO, " & _
                  " @RECIBOMENOSCOBRO, @SUMATODO, @SUMATODOSINCHEQUE, @SUMACHEQUE, @CUENTAFORMA, " & _
                  " @CODCOBRANZA,@NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTADEBE " & _
                  " )" & _
                  " FETCH NEXT FROM CURSORDEBEFECHA INTO @IMPORTECOBRO, @IMPORTERECIBO, @COBROMENOSRECIBO, " & _
                  " @RECIBOMENOSCOBRO, @SUMATODO, @SUMATODOSINCHEQUE, @SUMACHEQUE, @CUENTAFORMA, " & _
                  " @CODCOBRANZA,@NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTADEBE" & _
                  " END " & _
                  " CLOSE CURSORDEBEFECHA " & _
                  " DEALLOCATE CURSORDEBEFECHA " & _
                  " SELECT " & _
                  " SUM(ROUND(IMPORTECOBRO,0)) AS IMPORTEREALDEBE, SUM(IMPORTERECIBO) AS IMPORTERECIBO, SUM(COBROMENOSRECIBO) AS COBROMENOSRECIBO, " & _
                  " SUM(RECIBOMENOSCOBRO) AS RECIBOMENOSCOBRO, SUM(SUMATODO) AS SUMATODO, SUM(SUMATODOSINCHEQUE) AS SUMATODOSINCHEQUE, SUM(SUMACHEQUE) AS SUMACHEQUE, MAX(CUENTAFORMA) AS CUENTAFORMA, " & _
                  " MAX(CODCOBRANZA) AS CODCOBRANZA, MAX(NUMCOMPROBANTE) AS NUMCOMPROBANTE, FECHACOBRO AS FECHACOBRO, MAX(CODSUCURSAL) AS CODSUCURSAL, MAX(NUMSUCURSAL) AS NUMSUCURSAL, CUENTADEBE " & _
                  " AS CUENTADEBE " & _
                  " FROM @TABLA GROUP BY FECHACOBRO, CUENTADEBE ORDER BY FECHACOBRO, CUENTADEBE "
        Else
            ' Branch-mode debit batch: it uses the same filters and per-method amounts, but the
            ' closing SELECT groups @TABLA by branch and debit account and orders by branch.
            ' SUM(ROUND(IMPORTECOBRO,0)) rounds each collection-account amount to whole units
            ' before adding, so two amounts of 100.4 give 200 rather than the 201 that rounding
            ' 200.8 would give. The credit queries round the same way.
            sql = " DECLARE @TABLA TABLE( " & _
                  " IMPORTECOBRO NUMERIC(18,5), " & _
                  " IMPORTERECIBO NUMERIC(18,5), " & _
                  " COBROMENOSRECIBO NUMERIC(18,5), " & _
                  " RECIBOMENOSCOBRO NUMERIC(18,5), " & _
                  " SUMATODO NUMERIC(18,5), " & _
                  " SUMATODOSINCHEQUE NUMERIC(18,5), " & _
                  " SUMACHEQUE NUMERIC(18,5), " & _
                  " CUENTAFORMA NUMERIC(25), " & _
                  " CODCOBRANZA NUMERIC(18), " & _
                  " NUMCOMPROBANTE CHAR(20), " & _
                  " FECHACOBRO DATETIME, " & _
                  " CODSUCURSAL NUMERIC(9), " & _
                  " NUMSUCURSAL CHAR(5), " & _
                  " CUENTADEBE NUMERIC(25)) " & _
                  " DECLARE @IMPORTECOBRO NUMERIC(18,5) " & _
                  " DECLARE @IMPORTERECIBO NUMERIC(18,5) " & _
                  " DECLARE @COBROMENOSRECIBO NUMERIC(18,5) " & _
                  " DECLARE @RECIBOMENOSCOBRO NUMERIC(18,5) " & _
                  " DECLARE @SUMATODO NUMERIC(18,5) " & _
                  " DECLARE @SUMATODOSINCHEQUE NUMERIC(18,5) " & _
                  " DECLARE @SUMACHEQUE NUMERIC(18,5) " & _
                  " DECLARE @CUENTAFORMA NUMERIC(25) " & _
                  " DECLARE @CODCOBRANZA NUMERIC(18) " & _
                  " DECLARE @NUMCOMPROBANTE CHAR(20) " & _
                  " DECLARE @FECHACOBRO DATETIME " & _
                  " DECLARE @CODSUCURSAL NUMERIC(9) " & _
                  " DECLARE @NUMSUCURSAL CHAR(5) " & _
                  " DECLARE @CUENTADEBE NUMERIC(25) " & _
                  " DECLARE @NUMFORCOBRO CHAR(5) " & _
                  " DECLARE @TABLAPORFORMA TABLE( " & _
                  " IMPORTECOBRO NUMERIC(18,5), " & _
                  " IMPORTERECIBO NUMERIC(18,5), " & _
                  " COBROMENOSRECIBO NUMERIC(18,5), " & _
                  " RECIBOMENOSCOBRO NUMERIC(18,5), " & _
                  " SUMATODO NUMERIC(18,5), " & _
                  " SUMATODOSINCHEQUE NUMERIC(18,5), " & _
                  " SUMACHEQUE NUMERIC(18,5), " & _
                  " CUENTAFORMA NUMERIC(25), " & _
                  " CODCOBRANZA NUMERIC(18), " & _
                  " NUMCOMPROBANTE CHAR(20), " & _
                  " FECHACOBRO DATETIME, " & _
                  " CODSUCURSAL NUMERIC(9), " & _
                  " NUMSUCURSAL CHAR(5), " & _
                  " CUENTADEBE NUMERIC(25), " & _
                  " NUMFORCOBRO CHAR(5)) " & _
                  " DECLARE CURSORHABER CURSOR STATIC FOR " & _
                  " SELECT " & _
                  " CASE WHEN SUM(CO.IMPORTECOBRO * CO.COTIZACION1) > MAX(CO.IMPORTERECIBO * " & _
                  " CO.COTIZACION1MR) " & _
                  " AND (SELECT SUM(IMPORTECOBRO * COTIZACION1) FROM COBRANZAS WHERE CODCOBRANZA = CO.CODCOBRANZA) = " & _
                  " SUM(CO.IMPORTECOBRO * CO.COTIZACION1) " & _
                  " THEN MAX(CO.IMPORTERECIBO * COTIZACION1MR) " & _
                  " WHEN SUM(CO.IMPORTECOBRO * CO.COTIZACION1) >= MAX(CO.IMPORTERECIBO " & _
                  " * " & _
                  " CO.COTIZACION1MR) " & _
                  " AND MAX(TC.NUMFORCOBRO) = 'CHE' " & _
                  " THEN " & _
                  " MAX(CO.IMPORTERECIBO " & _
                  " * " & _
                  " CO.COTIZACION1MR) - " & _
                  " ISNULL((SELECT SUM((B.IMPORTECOBRO " & _
                  " * B.COTIZACION1)) FROM COBRANZAS B " & _
                  " INNER JOIN TIPOFORMACOBRO TF ON B.CODFORCOBRO = TF.CODFORCOBRO " & _
                  " WHERE NUMFORCOBRO <> 'CHE' AND B.CODCOBRANZA = CO.CODCOBRANZA ),0) " & _
                  " ELSE " & _
                  " SUM(CO.IMPORTECOBRO * CO.COTIZACION1) END AS IMPORTECOBRO, " & _
                  " MAX(CO.IMPORTERECIBO * " & _
                  " CO.COTIZACION1MR) AS IMPORTERECIBO, " & _
                  " SUM(CO.IMPORTECOBRO * CO.COTIZACION1) - MAX(CO.IMPORTERECIBO * CO.COTIZACION1MR) AS COBROMENOSRECIBO, " & _
                  " MAX(CO.IMPORTERECIBO * CO.COTIZACION1MR ) - SUM(CO.IMPORTECOBRO * CO.COTIZACION1) AS RECIBOMENOSCOBRO, " & _
                  " (SELECT SUM((B.IMPORTECOBRO * B.COTIZACION1)) FROM COBRANZAS B WHERE B.CODCOBRANZA = CO.CODCOBRANZA) AS SUMATODO, " & _
                  " ISNULL((SELECT SUM((B.IMPORTECOBRO " & _
                  " * B.COTIZACION1)) FROM COBRANZAS B " & _
                  " INNER JOIN TIPOFORMACOBRO TF ON B.CODFORCOBRO = TF.CODFORCOBRO " & _
                  " WHERE NUMFORCOBRO <> 'CHE' AND B.CODCOBRANZA = CO.CODCOBRANZA ),0) AS SUMATODOSINCHEQUE, " & _
                  " ISNULL((SELECT SUM((B.IMPORTECOBRO " & _
                  " * B.COTIZACION1)) FROM COBRANZAS B " & _
                  " INNER JOIN TIPOFORMACOBRO TF ON B.CODFORCOBRO = TF.CODFORCOBRO " & _
                  " WHERE NUMFORCOBRO = 'CHE' AND B.CODCOBRANZA = CO.CODCOBRANZA ),0) AS SUMACHEQUE, " & _
                  " MAX(C.CODPLANCUENTA) AS CUENTAFORMA, MAX(CO.CODCOBRANZA) AS CODCOBRANZA, " & _
                  " MAX(CO.NUMCOMPROBANTE) AS NUMCOMPROBANTE, MAX(CO.FECHACOBRO) AS FECHACOBRO, " & _
                  " MAX(CO.CODSUCURSAL) AS CODSUCURSAL, MAX(RTRIM(SU.NUMSUCURSAL)) AS NUMSUCURSAL, " & _
                  " MAX(TC.CODPLANCUENTA) AS CUENTADEBE, " & _
                  " MAX(TC.NUMFORCOBRO) AS NUNFORCOBRO " & _
                  " FROM COBRANZAS CO, CLIENTES C, TIPOFORMACOBRO TC, SUCURSAL SU " & _
                  " WHERE CO.CODFORCOBRO = TC.CODFORCOBRO " & _
                  " AND CO.CODCLIENTE = C.CODCLIENTE " & _
                  " AND C.CODPLANCUENTA IS NOT NULL " & _
                  " AND TC.CODPLANCUENTA IS NOT NULL " & _
                  " AND CO.CODCOMPROBANTE IS NOT NULL " & _
                  " AND CO.NUMCOMPROBANTE IS NOT NULL " & _
                  " AND CO.CODEMPRESA = " & codEmpresa & _
                  "  " & _
                  " AND CO.CODSUCURSAL = " & " SU.CODSUCURSAL " & _
                  " AND (SELECT COUNT(M.CODCOBRANZA) FROM MOVIASIENTOMOVI M WHERE M.CODCOBRANZA = CO.CODCOBRANZA) = 0 " & _
                  " " & condiciones & _
                  " GROUP BY CO.CODCOBRANZA, CO.CODFORCOBRO " & _
                  " ORDER BY CO.CODCOBRANZA, CO.CODFORCOBRO " & _
                  " OPEN CURSORHABER " & _
                  " FETCH NEXT FROM CURSORHABER INTO @IMPORTECOBRO, @IMPORTERECIBO, @COBROMENOSRECIBO, " & _
                  " @RECIBOMENOSCOBRO, @SUMATODO, @SUMATODOSINCHEQUE, @SUMACHEQUE, @CUENTAFORMA, " & _
                  " @CODCOBRANZA, @NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTADEBE, @NUMFORCOBRO " & _
                  " WHILE @@FETCH_STATUS = 0 " & _
                  " BEGIN " & _
                  " INSERT @TABLAPORFORMA (IMPORTECOBRO, IMPORTERECIBO, COBROMENOSRECIBO, " & _
                  " RECIBOMENOSCOBRO, SUMATODO, SUMATODOSINCHEQUE, SUMACHEQUE, CUENTAFORMA, " & _
                  " CODCOBRANZA, NUMCOMPROBANTE, FECHACOBRO, CODSUCURSAL, NUMSUCURSAL, CUENTADEBE, NUMFORCOBRO ) " & _
                  " VALUES(@IMPORTECOBRO, @IMPORTERECIBO, @COBROMENOSRECIBO, " & _
                  " @RECIBOMENOSCOBRO, @SUMATODO, @SUMATODOSINCHEQUE, @SUMACHEQUE, @CUENTAFORMA, " & _
                  " @CODCOBRANZA,@NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTADEBE, @NUMFORCOBRO)" & _
                  " FETCH NEXT FROM CURSORHABER INTO @IMPORTECOBRO, @IMPORTERECIBO, @COBROMENOSRECIBO, " & _
                  " @RECIBOMENOSCOBRO, @SUMATODO, @SUMATODOSINCHEQUE, @SUMACHEQUE, @CUENTAFORMA, " & _
                  " @CODCOBRANZA,@NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTADEBE, @NUMFORCOBRO " & _
                  " END " & _
                  " CLOSE CURSORHABER " & _
                  " DEALLOCATE CURSORHABER " & _
                  " /* */ " & _
                  " DECLARE CURSORHABERSUCURSAL CURSOR STATIC FOR " & _
                  " SELECT SUM(IMPORTECOBRO), MAX(IMPORTERECIBO), MAX(COBROMENOSRECIBO), " & _
                  " MAX(RECIBOMENOSCOBRO), MAX(SUMATODO), MAX(SUMATODOSINCHEQUE), MAX(SUMACHEQUE), MAX(CUENTAFORMA), " & _
                  " MAX(CODCOBRANZA), MAX(NUMCOMPROBANTE), MAX(FECHACOBRO), MAX(CODSUCURSAL), MAX(NUMSUCURSAL), CUENTADEBE " & _
                  " FROM @TABLAPORFORMA " & _
                  " GROUP BY CODCOBRANZA, CUENTADEBE  ORDER BY CODCOBRANZA, CUENTADEBE " & _
                  " OPEN CURSORHABERSUCURSAL " & _
                  " FETCH NEXT FROM CURSORHABERSUCURSAL INTO @IMPORTECOBRO, @IMPORTERECIBO, @COBROMENOSRECIBO, " & _
                  " @RECIBOMENOSCOBRO,@SUMATODO, @SUMATODOSINCHEQUE, @SUMACHEQUE, @CUENTAFORMA, " & _
                  " @CODCOBRANZA,@NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTADEBE" & _
                  " WHILE @@FETCH_STATUS = 0 " & _
                  " BEGIN " & _
                  " INSERT @TABLA (IMPORTECOBRO, IMPORTERECIBO, COBROMENOSRECIBO, " & _
                  " RECIBOMENOSCOBRO, SUMATODO, SUMATODOSINCHEQUE, SUMACHEQUE, CUENTAFORMA, " & _
                  " CODCOBRANZA, NUMCOMPROBANTE, FECHACOBRO, CODSUCURSAL, NUMSUCURSAL, CUENTADEBE " & _
                  " ) " & _
                  " VALUES(@IMPORTECOBRO, @IMPORTERECIBO, @COBROMENOSRECIBO, " & _
                  " @RECIBOMENOSCOBRO, @SUMATODO, @SUMATODOSINCHEQUE, @SUMACHEQUE, @CUENTAFORMA, " & _
                  " @CODCOBRANZA,@NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTADEBE " & _
                  " )" & _
                  " FETCH NEXT FROM CURSORHABERSUCURSAL INTO @IMPORTECOBRO, @IMPORTERECIBO, @COBROMENOSRECIBO, " & _
                  " @RECIBOMENOSCOBRO, @SUMATODO, @SUMATODOSINCHEQUE, @SUMACHEQUE, @CUENTAFORMA, " & _
                  " @CODCOBRANZA,@NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTADEBE" & _
                  " END " & _
                  " CLOSE CURSORHABERSUCURSAL " & _
                  " DEALLOCATE CURSORHABERSUCURSAL " & _
                  " SELECT " & _
                  " SUM(ROUND(IMPORTECOBRO,0)) AS IMPORTEREALDEBE, SUM(IMPORTERECIBO) AS IMPORTERECIBO, SUM(COBROMENOSRECIBO) AS COBROMENOSRECIBO, " & _
                  " SUM(RECIBOMENOSCOBRO) AS RECIBOMENOSCOBRO, SUM(SUMATODO) AS SUMATODO, SUM(SUMATODOSINCHEQUE) AS SUMATODOSINCHEQUE, SUM(SUMACHEQUE) AS SUMACHEQUE, MAX(CUENTAFORMA) AS CUENTAFORMA, " & _
                  "  MAX(CODCOBRANZA) AS CODCOBRANZA, MAX(NUMCOMPROBANTE) AS NUMCOMPROBANTE, MAX(FECHACOBRO) AS FECHACOBRO, CODSUCURSAL AS CODSUCURSAL, MAX(NUMSUCURSAL) AS NUMSUCURSAL, CUENTADEBE " & _
                  " AS CUENTADEBE " & _
                  " FROM @TABLA GROUP BY CODSUCURSAL, CUENTADEBE ORDER BY CODSUCURSAL, CUENTADEBE "
        End If

        ' The statements run inside this Try insert only into table variables. Headers, detail
        ' lines and links are only collected as text here and are executed in the second Try.
        Try
            ' ser supplies both connections opened here, and the Finally of this Try closes them
            ' through ser.Cerrar.
            ser = New BD.ABD
            cnn = New SqlConnection
            cnn = ser.Abrir
            ser = New BD.ABD
            cnn1 = New SqlConnection
            cnn1 = ser.Abrir

            ' The number sentFuncion.MaximoMas1 returns for CODASIENTO in MOVIASIENTO becomes the
            ' first entry code, and entries are numbered consecutively from it. The credit loop
            ' and the linking batch both restart from the copy kept in codasiento1, so all three
            ' number entries identically.
            Dim codasiento As Int64 = sentFuncion.MaximoMas1("CODASIENTO", "MOVIASIENTO", cnn)
            ' codasiento is advanced by the debit loop and later reset and advanced again by the
            ' credit loop, so the starting code has to be kept apart.
            Dim codasiento1 As Int64 = codasiento
            ' Line number inside the current entry, restarted at 1 whenever a header is written.
            Dim coddetasiento As Int64 = 1
            ' NUMMOVIMIENTO follows its own sequence, starting from sentFuncion.MaximoMas1 and
            ' advancing by one for each header appended.
            Dim codmovimiento As Int64 = sentFuncion.MaximoMas1("NUMMOVIMIENTO", "MOVIASIENTO", cnn)


            ' fecha in per-date mode and sucursalMandante in branch mode hold the key of the entry
            ' being filled. A row whose key differs starts the next entry.
            Dim fecha As DateTime
            Dim sucursalMandante As Int64

            dt = New DataTable
            ' The rate is looked up for today's date (Now), not fecha_asiento or the collection
            ' dates, and the same pair is written into every header. Rows(0) requires at least one
            ' row; with none, the indexer throws and the Catch returns the error message.
            dt = sentFuncion.Moneda_Cotizacion(codEmpresa, codMonedaPrincipal, Now.ToShortDateString).Tables("Table")
            cotizacion1 = dt.Rows(0)("Cotizacion1venta")
            ' Removing dots and then turning commas into dots converts text such as 1.234,56 into
            ' 1234.56, so the rate can be spliced into the SQL as a numeric literal. This relies
            ' on the value's text using a dot for thousands and a comma for decimals.
            cotizacion1 = cotizacion1.Replace(".", "")
            cotizacion1 = cotizacion1.Replace(",", ".")
            cotizacion2 = dt.Rows(0)("Cotizacion2venta")
            cotizacion2 = cotizacion2.Replace(".", "")
            cotizacion2 = cotizacion2.Replace(",", ".")

            ' The debit batch runs on cnn through the shared cmd. Its reader has to be closed
            ' before the same command and connection can run the credit batch.
            cmd.Connection = cnn
            cmd.CommandText = sql
            dr = cmd.ExecuteReader

            ' codSist, obtained from sentFuncion.Validar_Tabla, is written into the CODSISTEMAS
            ' column of every header.
            Dim codSist As Int64 = sentFuncion.Validar_Tabla("CODSISTEMAS", "SISTEMAS", "NUMSISTEMAS", 3, codEmpresa)
            sql = ""
            ' i only distinguishes the first row from the rest. nuevoasiento is 1 when the current
            ' row opens a new entry and therefore needs a header.
            Dim i As Integer = 1
            Dim nuevoasiento As Integer = 1
            ' Each row is one debit line: one pair of (date or branch, debit account) with its
            ' rounded total.
            While dr.Read
                ' In per-date mode a change of FECHACOBRO closes the current entry. Its line count
                ' is stored at detalleSucursal(codasiento) before the code advances. ReDim
                ' Preserve sizes the array to the absolute code, so if codes start at 500, the
                ' first break leaves 501 elements. The query orders by FECHACOBRO, so rows with
                ' the same date arrive together.
                If tipo_detalle = True Then
                    If i = 1 Then
                        fecha = dr("FECHACOBRO")
                        codasiento = codasiento1
                        coddetasiento = CInt(1)
                        nuevoasiento = 1
                    Else
                        If fecha <> dr("FECHACOBRO") Then
                            fecha = dr("FECHACOBRO")
                            ReDim Preserve detalleSucursal(codasiento)
                            detalleSucursal(codasiento) = coddetasiento
                            codasiento = codasiento + 1
                            nuevoasiento = 1
                        Else
                            ' Same date as the previous row, so this row is one more debit line in
                            ' the open entry and needs no header.
                            coddetasiento = coddetasiento + 1
                            nuevoasiento = 0
                        End If
                    End If

                Else
                    ' Branch mode uses the same break logic keyed on CODSUCURSAL. The branch-mode
                    ' query orders by CODSUCURSAL then CUENTADEBE, so each branch's rows are
                    ' consecutive.
                    If i = 1 Then
                        sucursalMandante = dr("CODSUCURSAL")
                        codasiento = codasiento1
                        coddetasiento = CInt(1)
                        nuevoasiento = 1
                    Else
                        If sucursalMandante <> dr("CODSUCURSAL") Then
                            sucursalMandante = dr("CODSUCURSAL")
                            ReDim Preserve detalleSucursal(codasiento)
                            detalleSucursal(codasiento) = coddetasiento
                            codasiento = codasiento + 1
                            nuevoasiento = 1
                        Else
                            coddetasiento = coddetasiento + 1
                            nuevoasiento = 0
                        End If
                    End If

                End If

                ' A header is appended only for the first row of an entry. In per-date mode it
                ' takes the sucursal field as branch and the row's collection date as entry date;
                ' in branch mode it takes the row's branch and the fecha_asiento argument.
                ' Resetting coddetasiento to 1 here is what starts the new entry's numbering,
                ' because the break branch leaves it at the finished entry's count after storing
                ' it.
                If tipo_detalle = True And nuevoasiento = 1 Then
                    'Insertar Movi Asiento cabecera
                    sql = sql & _
                          "INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2) " & _
                          "VALUES(" & codasiento & ", " & sucursal & ", " & codSist & ", " & 1 & ", " & codUsuario & ", " & codEmpresa & ", " & cenCosto & ", '" & codmovimiento & "', GETDATE(), " & codMonedaPrincipal & ", '" & dr("FECHACOBRO") & "', " & cotizacion1 & ", " & cotizacion2 & ") " & vbCrLf
                    coddetasiento = CInt(1)
                    ' Advancing once per header gives each entry its own NUMMOVIMIENTO.
                    codmovimiento = codmovimiento + 1
                ElseIf tipo_detalle = False And nuevoasiento = 1 Then
                    'Insertar Movi Asiento cabecera
                    sql = sql & _
                          "INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2) " & _
                          "VALUES(" & codasiento & ", " & sucursalMandante & ", " & codSist & ", " & 1 & ", " & codUsuario & ", " & codEmpresa & ", " & cenCosto & ", '" & codmovimiento & "', GETDATE(), " & codMonedaPrincipal & ", '" & fecha_asiento & "', " & cotizacion1 & ", " & cotizacion2 & ") " & vbCrLf
                    coddetasiento = CInt(1)
                    codmovimiento = codmovimiento + 1
                Else
                    'Insertar Movi Asiento cabecera no hace falta

                End If

                'Insertar Movi Asiento detalle Debe
                If tipo_detalle = True Then
                    ' The rounded total gets the same dot and comma swap as the rates, for example
                    ' 15.300,00 becomes 15300.00. It goes into IMPORTEDEBE with IMPORTEHABER set
                    ' to 0. Single quotes in the comment are doubled so the SQL string literal
                    ' stays closed.
                    importeDebe = dr("IMPORTEREALDEBE")
                    importeDebe = importeDebe.Replace(".", "")
                    importeDebe = importeDebe.Replace(",", ".")
                    cuentaD = dr("CUENTADEBE")
                    comentarioD = "Cobros a Clientes del " & dr("FECHACOBRO")
                    sql = sql & _
                          "INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA,  COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & _
                          " VALUES(" & coddetasiento & ", " & codasiento & ", " & cuentaD & ", '" & comentarioD.Replace("'", "''") & "', " & importeDebe & ", 0) " & vbCrLf
                Else
                    ' In branch mode the comment is built from the fechaDesde and fechaHasta
                    ' fields and the branch number, so all lines of one branch entry share the
                    ' same text.
                    importeDebe = dr("IMPORTEREALDEBE")
                    importeDebe = importeDebe.Replace(".", "")
                    importeDebe = importeDebe.Replace(",", ".")
                    cuentaD = dr("CUENTADEBE")
                    comentarioD = "Cobros a Clientes " & fechaDesde & " al " & fechaHasta & " Suc. " & dr("NUMSUCURSAL")
                    sql = sql & _
                          "INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & _
                          "VALUES(" & coddetasiento & ", " & codasiento & ", " & cuentaD & ", '" & comentarioD.Replace("'", "''") & "', " & importeDebe & ", 0) " & vbCrLf
                End If
                ' Only whether i is 1 matters, so the count just has to pass 1 after the first
                ' row.
                i = i + 1
            End While
            ' The last entry is never closed by a break, so its line count is stored here. With no
            ' rows at all, this stores 1 at codasiento1. If the credit batch also returns nothing,
            ' sql stays empty and the method returns the no-vouchers message.
            ReDim Preserve detalleSucursal(codasiento)
            detalleSucursal(codasiento) = coddetasiento
            ' Closing the reader frees cmd and cnn for the credit batch.
            dr.Close()

            Dim sqlHaber As String = ""
            ' sql1 holds the credit batch, separate from sql, which by now holds the accumulated
            ' debit inserts.
            sql1 = ""


            ' Both credit batches first sum each collection per payment method without any cap. A
            ' second cursor then reduces each collection to the total of its methods, capped at
            ' the receipt. Example: receipt 1000 with cash 600 and cheque 500 totals 1100 > 1000,
            ' so the credit is 1000. With cash 300 and cheque 400, the total 700 is not above
            ' 1000; SUM(IMPORTERECIBO) is 2000 because the receipt repeats once per method row, so
            ' the second branch gives 1000 − (1000 − 700) = 700. The credit account is the
            ' customer's CODPLANCUENTA, returned as CUENTAHABER.
            If tipo_detalle = True Then
                ' Per-date credit batch. The first cursor groups by date, collection and method.
                ' The closing SELECT sums the rounded per-collection amounts by collection date
                ' and customer account, ordered by date, which matches the date order the debit
                ' loop used to open entries.
                sql1 = " DECLARE @TABLA TABLE( " & _
                       " IMPORTECOBRO NUMERIC(18,5), " & _
                       " IMPORTERECIBO NUMERIC(18,5), " & _
                       " COBROMENOSRECIBO NUMERIC(18,5), " & _
                       " RECIBOMENOSCOBRO NUMERIC(18,5), " & _
                       " SUMATODO NUMERIC(18,5), " & _
                       " SUMATODOSINCHEQUE NUMERIC(18,5), " & _
                       " SUMACHEQUE NUMERIC(18,5), " & _
                       " CUENTAFORMA NUMERIC(25), " & _
                       " CODCOBRANZA NUMERIC(18), " & _
                       " NUMCOMPROBANTE CHAR(20), " & _
                       " FECHACOBRO DATETIME, " & _
                       " CODSUCURSAL NUMERIC(9), " & _
                       " NUMSUCURSAL CHAR(5), " & _
                       " CUENTACLIENTE NUMERIC(25)) " & _
                       " DECLARE @IMPORTECOBRO NUMERIC(18,5) " & _
                       " DECLARE @IMPORTERECIBO NUMERIC(18,5) " & _
                       " DECLARE @COBROMENOSRECIBO NUMERIC(18,5) " & _
                       " DECLARE @RECIBOMENOSCOBRO NUMERIC(18,5) " & _
                       " DECLARE @SUMATODO NUMERIC(18,5) " & _
                       " DECLARE @SUMATODOSINCHEQUE NUMERIC(18,5) " & _
                       " DECLARE @SUMACHEQUE NUMERIC(18,5) " & _
                       " DECLARE @CUENTAFORMA NUMERIC(25) " & _
                       " DECLARE @CODCOBRANZA NUMERIC(18) " & _
                       " DECLARE @NUMCOMPROBANTE CHAR(20) " & _
                       " DECLARE @FECHACOBRO DATETIME " & _
                       " DECLARE @CODSUCURSAL NUMERIC(9) " & _
                       " DECLARE @NUMSUCURSAL CHAR(5) " & _
                       " DECLARE @CUENTACLIENTE NUMERIC(25) " & _
                       " DECLARE @TABLAPORFORMA TABLE( " & _
                       " IMPORTECOBRO NUMERIC(18,5), " & _
                       " IMPORTERECIBO NUMERIC(18,5), " & _
                       " COBROMENOSRECIBO NUMERIC(18,5), " & _
                       " RECIBOMENOSCOBRO NUMERIC(18,5), " & _
                       " SUMATODO NUMERIC(18,5), " & _
                       " SUMATODOSINCHEQUE NUMERIC(18,5), " & _
                       " SUMACHEQUE NUMERIC(18,5), " & _
                       " CUENTAFORMA NUMERIC(25), " & _
                       " CODCOBRANZA NUMERIC(18), " & _
                       " NUMCOMPROBANTE CHAR(20), " & _
                       " FECHACOBRO DATETIME, " & _
                       " CODSUCURSAL NUMERIC(9), " & _
                       " NUMSUCURSAL CHAR(5), " & _
                       " CUENTACLIENTE NUMERIC(25)) " & _
                       " DECLARE CURSORHABER CURSOR STATIC FOR " & _
                       " SELECT " & _
                       " SUM(CO.IMPORTECOBRO * CO.COTIZACION1) AS IMPORTECOBRO, " & _
                       " MAX(CO.IMPORTERECIBO * " & _
                       " CO.COTIZACION1MR) AS IMPORTERECIBO, " & _
                       " SUM(CO.IMPORTECOBRO * CO.COTIZACION1) - MAX(CO.IMPORTERECIBO * CO.COTIZACION1MR) AS COBROMENOSRECIBO, " & _
                       " MAX(CO.IMPORTERECIBO * CO.COTIZACION1MR ) - SUM(CO.IMPORTECOBRO * CO.COTIZACION1) AS RECIBOMENOSCOBRO, " & _
                       " (SELECT SUM((B.IMPORTECOBRO * B.COTIZACION1)) FROM COBRANZAS B WHERE B.CODCOBRANZA = CO.CODCOBRANZA) AS SUMATODO, " & _
                       " ISNULL((SELECT SUM((B.IMPORTECOBRO " & _
                       " * B.COTIZACION1)) FROM COBRANZAS B " & _
                       " INNER JOIN TIPOFORMACOBRO TF ON B.CODFORCOBRO = TF.CODFORCOBRO " & _
                       " WHERE NUMFORCOBRO <> 'CHE' AND B.CODCOBRANZA = CO.CODCOBRANZA ),0) AS SUMATODOSINCHEQUE, " & _
                       " ISNULL((SELECT SUM((B.IMPORTECOBRO " & _
                       " * B.COTIZACION1)) FROM COBRANZAS B " & _
                       " INNER JOIN TIPOFORMACOBRO TF ON B.CODFORCOBRO = TF.CODFORCOBRO " & _
                       " WHERE NUMFORCOBRO = 'CHE' AND B.CODCOBRANZA = CO.CODCOBRANZA ),0) AS SUMACHEQUE, " & _
                       " MAX(C.CODPLANCUENTA) AS CUENTAFORMA, MAX(CO.CODCOBRANZA) AS CODCOBRANZA, " & _
                       " MAX(CO.NUMCOMPROBANTE) AS NUMCOMPROBANTE, CAST(MAX(CO.FECHACOBRO) " & _
                       " AS DATETIME) AS FECHACOBRO, " & _
                       " MAX(CO.CODSUCURSAL) AS CODSUCURSAL, MAX(RTRIM(SU.NUMSUCURSAL)) AS NUMSUCURSAL, " & _
                       " MAX(C.CODPLANCUENTA) AS CUENTACLIENTE " & _
                       " FROM COBRANZAS CO, CLIENTES C, TIPOFORMACOBRO TC, SUCURSAL SU " & _
                       " WHERE CO.CODFORCOBRO = TC.CODFORCOBRO " & _
                       " AND CO.CODCLIENTE = C.CODCLIENTE " & _
                       " AND C.CODPLANCUENTA IS NOT NULL " & _
                       " AND TC.CODPLANCUENTA IS NOT NULL" & _
                       " AND CO.CODCOMPROBANTE IS NOT NULL " & _
                       " AND CO.NUMCOMPROBANTE IS NOT NULL " & _
                       " AND CO.CODEMPRESA = " & codEmpresa & "  " & _
                       " AND CO.CODSUCURSAL = " & " SU.CODSUCURSAL " & _
                       " AND (SELECT COUNT(M.CODCOBRANZA) FROM MOVIASIENTOMOVI M WHERE M.CODCOBRANZA = CO.CODCOBRANZA) = 0 " & _
                            condiciones & _
                       " GROUP BY CO.FECHACOBRO, CO.CODCOBRANZA, CO.CODFORCOBRO " & _
                       " ORDER BY FECHACOBRO, CODCOBRANZA, CO.CODFORCOBRO " & _
                       "  " & _
                       " OPEN CURSORHABER " & _
                       " FETCH NEXT FROM CURSORHABER INTO @IMPORTECOBRO, @IMPORTERECIBO, @COBROMENOSRECIBO, " & _
                       " @RECIBOMENOSCOBRO,@SUMATODO, @SUMATODOSINCHEQUE, @SUMACHEQUE, @CUENTAFORMA, " & _
                       " @CODCOBRANZA,@NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTACLIENTE" & _
                       " WHILE @@FETCH_STATUS = 0 " & _
                       " BEGIN " & _
                       " INSERT @TABLAPORFORMA (IMPORTECOBRO, IMPORTERECIBO, COBROMENOSRECIBO, " & _
                       " RECIBOMENOSCOBRO, SUMATODO, SUMATODOSINCHEQUE, SUMACHEQUE, CUENTAFORMA, " & _
                       " CODCOBRANZA, NUMCOMPROBANTE, FECHACOBRO, CODSUCURSAL, NUMSUCURSAL, CUENTACLIENTE ) " & _
                       " VALUES(@IMPORTECOBRO, @IMPORTERECIBO, @COBROMENOSRECIBO, " & _
                       " @RECIBOMENOSCOBRO, @SUMATODO, @SUMATODOSINCHEQUE, @SUMACHEQUE, @CUENTAFORMA, " & _
                       " @CODCOBRANZA,@NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTACLIENTE)" & _
                       " FETCH NEXT FROM CURSORHABER INTO @IMPORTECOBRO, @IMPORTERECIBO, @COBROMENOSRECIBO, " & _
                       " @RECIBOMENOSCOBRO, @SUMATODO, @SUMATODOSINCHEQUE, @SUMACHEQUE, @CUENTAFORMA, " & _
                       " @CODCOBRANZA,@NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTACLIENTE" & _
                       " END " & _
                       " CLOSE CURSORHABER " & _
                       " DEALLOCATE CURSORHABER " & _
                       " /* */ " & _
                       " DECLARE CURSORHABERFECHA CURSOR STATIC FOR " & _
                       " SELECT " & _
                       " CASE WHEN SUM(IMPORTECOBRO) > MAX(IMPORTERECIBO) " & _
                       " THEN MAX(IMPORTERECIBO) " & _
                       " WHEN SUM(IMPORTERECIBO) > MAX(IMPORTECOBRO) " & _
                       " THEN MAX(IMPORTERECIBO) - " & _
                       " (MAX(IMPORTERECIBO) - SUM(IMPORTECOBRO)) " & _
                       " ELSE MAX(IMPORTERECIBO) END AS IMPORTECOBRO, MAX(IMPORTERECIBO), MAX(COBROMENOSRECIBO), " & _
                       " MAX(RECIBOMENOSCOBRO), MAX(SUMATODO), MAX(SUMATODOSINCHEQUE), MAX(SUMACHEQUE), MAX(CUENTAFORMA), " & _
                       " MAX(CODCOBRANZA), MAX(NUMCOMPROBANTE), MAX(FECHACOBRO), MAX(CODSUCURSAL), MAX(NUMSUCURSAL), MAX(CUENTACLIENTE) " & _
                       " FROM @TABLAPORFORMA " & _
                       " GROUP BY CODCOBRANZA " & _
                       " OPEN CURSORHABERFECHA " & _
                       " FETCH NEXT FROM CURSORHABERFECHA INTO @IMPORTECOBRO, @IMPORTERECIBO, @COBROMENOSRECIBO, " & _
                       " @RECIBOMENOSCOBRO,@SUMATODO, @SUMATODOSINCHEQUE, @SUMACHEQUE, @CUENTAFORMA, " & _
                       " @CODCOBRANZA,@NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTACLIENTE" & _
                       " WHILE @@FETCH_STATUS = 0 " & _
                       " BEGIN " & _
                       " INSERT @TABLA (IMPORTECOBRO, IMPORTERECIBO, COBROMENOSRECIBO, " & _
                       " RECIBOMENOSCOBRO, SUMATODO, SUMATODOSINCHEQUE, SUMACHEQUE, CUENTAFORMA, " & _
                       " CODCOBRANZA, NUMCOMPROBANTE, FECHACOBRO, CODSUCURSAL, NUMSUCURSAL, CUENTACLIENTE " & _
                       " ) " & _
                       " VALUES(@IMPORTECOBRO, @IMPORTERECIBO, @COBROMENOSRECIBO, " & _
                       " @RECIBOMENOSCOBRO, @SUMATODO, @SUMATODOSINCHEQUE, @SUMACHEQUE, @CUENTAFORMA, " & _
                       " @CODCOBRANZA,@NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTACLIENTE " & _
                       " )" & _
                       " FETCH NEXT FROM CURSORHABERFECHA INTO @IMPORTECOBRO, @IMPORTERECIBO, @COBROMENOSRECIBO, " & _
                       " @RECIBOMENOSCOBRO, @SUMATODO, @SUMATODOSINCHEQUE, @SUMACHEQUE, @CUENTAFORMA, " & _
                       " @CODCOBRANZA,@NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTACLIENTE" & _
                       " END " & _
                       " CLOSE CURSORHABERFECHA " & _
                       " DEALLOCATE CURSORHABERFECHA " & _
                       " SELECT " & _
                       " SUM(ROUND(IMPORTECOBRO,0)) AS IMPORTEREALHABER, SUM(IMPORTERECIBO) AS IMPORTERECIBO, SUM(COBROMENOSRECIBO) AS COBROMENOSRECIBO, " & _
                       " SUM(RECIBOMENOSCOBRO) AS RECIBOMENOSCOBRO, SUM(SUMATODO) AS SUMATODO, SUM(SUMATODOSINCHEQUE) AS SUMATODOSINCHEQUE, SUM(SUMACHEQUE) AS SUMACHEQUE, MAX(CUENTAFORMA) AS CUENTAFORMA, " & _
                       " MAX(CODCOBRANZA) AS CODCOBRANZA, MAX(NUMCOMPROBANTE) AS MAXCOMPROBANTE, FECHACOBRO AS FECHACOBRO, MAX(CODSUCURSAL) AS CODSUCURSAL, MAX(NUMSUCURSAL) AS NUMSUCURSAL, CUENTACLIENTE " & _
                       " AS CUENTAHABER " & _
                       " FROM @TABLA GROUP BY FECHACOBRO, CUENTACLIENTE ORDER BY FECHACOBRO, CUENTAHABER "
            Else
                ' Branch-mode credit batch: it uses the same two cursors, but the closing SELECT
                ' groups by branch and customer account and orders by branch, matching the branch
                ' order of the debit batch.
                sql1 = " DECLARE @TABLA TABLE( " & _
                       " IMPORTECOBRO NUMERIC(18,5), " & _
                       " IMPORTERECIBO NUMERIC(18,5), " & _
                       " COBROMENOSRECIBO NUMERIC(18,5), " & _
                       " RECIBOMENOSCOBRO NUMERIC(18,5), " & _
                       " SUMATODO NUMERIC(18,5), " & _
                       " SUMATODOSINCHEQUE NUMERIC(18,5), " & _
                       " SUMACHEQUE NUMERIC(18,5), " & _
                       " CUENTAFORMA NUMERIC(25), " & _
                       " CODCOBRANZA NUMERIC(18), " & _
                       " NUMCOMPROBANTE CHAR(20), " & _
                       " FECHACOBRO DATETIME, " & _
                       " CODSUCURSAL NUMERIC(9), " & _
                       " NUMSUCURSAL CHAR(5), " & _
                       " CUENTACLIENTE NUMERIC(25)) " & _
                       " DECLARE @IMPORTECOBRO NUMERIC(18,5) " & _
                       " DECLARE @IMPORTERECIBO NUMERIC(18,5) " & _
                       " DECLARE @COBROMENOSRECIBO NUMERIC(18,5) " & _
                       " DECLARE @RECIBOMENOSCOBRO NUMERIC(18,5) " & _
                       " DECLARE @SUMATODO NUMERIC(18,5) " & _
                       " DECLARE @SUMATODOSINCHEQUE NUMERIC(18,5) " & _
                       " DECLARE @SUMACHEQUE NUMERIC(18,5) " & _
                       " DECLARE @CUENTAFORMA NUMERIC(25) " & _
                       " DECLARE @CODCOBRANZA NUMERIC(18) " & _
                       " DECLARE @NUMCOMPROBANTE CHAR(20) " & _
                       " DECLARE @FECHACOBRO DATETIME " & _
                       " DECLARE @CODSUCURSAL NUMERIC(9) " & _
                       " DECLARE @NUMSUCURSAL CHAR(5) " & _
                       " DECLARE @CUENTACLIENTE NUMERIC(25) " & _
                       " DECLARE @TABLAPORFORMA TABLE( " & _
                       " IMPORTECOBRO NUMERIC(18,5), " & _
                       " IMPORTERECIBO NUMERIC(18,5), " & _
                       " COBROMENOSRECIBO NUMERIC(18,5), " & _
                       " RECIBOMENOSCOBRO NUMERIC(18,5), " & _
                       " SUMATODO NUMERIC(18,5), " & _
                       " SUMATODOSINCHEQUE NUMERIC(18,5), " & _
                       " SUMACHEQUE NUMERIC(18,5), " & _
                       " CUENTAFORMA NUMERIC(25), " & _
                       " CODCOBRANZA NUMERIC(18), " & _
                       " NUMCOMPROBANTE CHAR(20), " & _
                       " FECHACOBRO DATETIME, " & _
                       " CODSUCURSAL NUMERIC(9), " & _
                       " NUMSUCURSAL CHAR(5), " & _
                       " CUENTACLIENTE NUMERIC(25)) " & _
                       " DECLARE CURSORHABER CURSOR STATIC FOR " & _
                       " SELECT " & _
                       " SUM(CO.IMPORTECOBRO * CO.COTIZACION1) AS IMPORTECOBRO, " & _
                       " MAX(CO.IMPORTERECIBO * " & _
                       " CO.COTIZACION1MR) AS IMPORTERECIBO, " & _
                       " SUM(CO.IMPORTECOBRO * CO.COTIZACION1) - MAX(CO.IMPORTERECIBO * CO.COTIZACION1MR) AS COBROMENOSRECIBO, " & _
                       " MAX(CO.IMPORTERECIBO * CO.COTIZACION1MR ) - SUM(CO.IMPORTECOBRO * CO.COTIZACION1) AS RECIBOMENOSCOBRO, " & _
                       " (SELECT SUM((B.IMPORTECOBRO * B.COTIZACION1)) FROM COBRANZAS B WHERE B.CODCOBRANZA = CO.CODCOBRANZA) AS SUMATODO, " & _
                       " ISNULL((SELECT SUM((B.IMPORTECOBRO " & _
                       " * B.COTIZACION1)) FROM COBRANZAS B " & _
                       " INNER JOIN TIPOFORMACOBRO TF ON B.CODFORCOBRO = TF.CODFORCOBRO " & _
                       " WHERE NUMFORCOBRO <> 'CHE' AND B.CODCOBRANZA = CO.CODCOBRANZA ),0) AS SUMATODOSINCHEQUE, " & _
                       " ISNULL((SELECT SUM((B.IMPORTECOBRO " & _
                       " * B.COTIZACION1)) FROM COBRANZAS B " & _
                       " INNER JOIN TIPOFORMACOBRO TF ON B.CODFORCOBRO = TF.CODFORCOBRO " & _
                       " WHERE NUMFORCOBRO = 'CHE' AND B.CODCOBRANZA = CO.CODCOBRANZA ),0) AS SUMACHEQUE, " & _
                       " MAX(C.CODPLANCUENTA) AS CUENTAFORMA, MAX(CO.CODCOBRANZA) AS CODCOBRANZA, " & _
                       " MAX(CO.NUMCOMPROBANTE) AS NUMCOMPROBANTE, MAX(CO.FECHACOBRO) AS FECHACOBRO, " & _
                       " MAX(CO.CODSUCURSAL) AS CODSUCURSAL, MAX(RTRIM(SU.NUMSUCURSAL)) AS NUMSUCURSAL, " & _
                       " MAX(C.CODPLANCUENTA) AS CUENTACLIENTE " & _
                       " FROM COBRANZAS CO, CLIENTES C, TIPOFORMACOBRO TC, SUCURSAL SU " & _
                       " WHERE CO.CODFORCOBRO = TC.CODFORCOBRO " & _
                       " AND CO.CODCLIENTE = C.CODCLIENTE " & _
                       " AND C.CODPLANCUENTA IS NOT NULL " & _
                       " AND TC.CODPLANCUENTA IS NOT NULL" & _
                       " AND CO.CODCOMPROBANTE IS NOT NULL " & _
                       " AND CO.NUMCOMPROBANTE IS NOT NULL " & _
                       " AND CO.CODEMPRESA = " & codEmpresa & "  " & _
                       " AND CO.CODSUCURSAL = " & " SU.CODSUCURSAL " & _
                       " AND (SELECT COUNT(M.CODCOBRANZA) FROM MOVIASIENTOMOVI M WHERE M.CODCOBRANZA = CO.CODCOBRANZA) = 0 " & _
                            condiciones & _
                       " GROUP BY CO.FECHACOBRO, CO.CODCOBRANZA, CO.CODFORCOBRO " & _
                       " ORDER BY CO.FECHACOBRO, CO.CODCOBRANZA, CO.CODFORCOBRO " & _
                       " OPEN CURSORHABER " & _
                       " FETCH NEXT FROM CURSORHABER INTO @IMPORTECOBRO, @IMPORTERECIBO, @COBROMENOSRECIBO, " & _
                       " @RECIBOMENOSCOBRO,@SUMATODO, @SUMATODOSINCHEQUE, @SUMACHEQUE, @CUENTAFORMA, " & _
                       " @CODCOBRANZA,@NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTACLIENTE" & _
                       " WHILE @@FETCH_STATUS = 0 " & _
                       " BEGIN " & _
                       " INSERT @TABLAPORFORMA (IMPORTECOBRO, IMPORTERECIBO, COBROMENOSRECIBO, " & _
                       " RECIBOMENOSCOBRO, SUMATODO, SUMATODOSINCHEQUE, SUMACHEQUE, CUENTAFORMA, " & _
                       " CODCOBRANZA, NUMCOMPROBANTE, FECHACOBRO, CODSUCURSAL, NUMSUCURSAL, CUENTACLIENTE ) " & _
                       " VALUES(@IMPORTECOBRO, @IMPORTERECIBO, @COBROMENOSRECIBO, " & _
                       " @RECIBOMENOSCOBRO, @SUMATODO, @SUMATODOSINCHEQUE, @SUMACHEQUE, @CUENTAFORMA, " & _
                       " @CODCOBRANZA,@NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTACLIENTE)" & _
                       " FETCH NEXT FROM CURSORHABER INTO @IMPORTECOBRO, @IMPORTERECIBO, @COBROMENOSRECIBO, " & _
                       " @RECIBOMENOSCOBRO, @SUMATODO, @SUMATODOSINCHEQUE, @SUMACHEQUE, @CUENTAFORMA, " & _
                       " @CODCOBRANZA,@NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTACLIENTE" & _
                       " END " & _
                       " CLOSE CURSORHABER " & _
                       " DEALLOCATE CURSORHABER " & _
                       " /* */ " & _
                       " DECLARE CURSORHABERSUCURSAL CURSOR STATIC FOR " & _
                       " SELECT " & _
                       " CASE WHEN SUM(IMPORTECOBRO) > MAX(IMPORTERECIBO) " & _
                       " THEN MAX(IMPORTERECIBO) " & _
                       " WHEN SUM(IMPORTERECIBO) > MAX(IMPORTECOBRO) " & _
                       " THEN MAX(IMPORTERECIBO) - " & _
                       " (MAX(IMPORTERECIBO) - SUM(IMPORTECOBRO)) " & _
                       " ELSE MAX(IMPORTERECIBO) END AS IMPORTECOBRO, MAX(IMPORTERECIBO), MAX(COBROMENOSRECIBO), " & _
                       " MAX(RECIBOMENOSCOBRO), MAX(SUMATODO), MAX(SUMATODOSINCHEQUE), MAX(SUMACHEQUE), MAX(CUENTAFORMA), " & _
                       " MAX(CODCOBRANZA), MAX(NUMCOMPROBANTE), MAX(FECHACOBRO), MAX(CODSUCURSAL), MAX(NUMSUCURSAL), MAX(CUENTACLIENTE) " & _
                       " FROM @TABLAPORFORMA " & _
                       " GROUP BY CODCOBRANZA " & _
                       " ORDER BY CODCOBRANZA " & _
                       " OPEN CURSORHABERSUCURSAL " & _
                       " FETCH NEXT FROM CURSORHABERSUCURSAL INTO @IMPORTECOBRO, @IMPORTERECIBO, @COBROMENOSRECIBO, " & _
                       " @RECIBOMENOSCOBRO,@SUMATODO, @SUMATODOSINCHEQUE, @SUMACHEQUE, @CUENTAFORMA, " & _
                       " @CODCOBRANZA,@NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTACLIENTE" & _
                       " WHILE @@FETCH_STATUS = 0 " & _
                       " BEGIN " & _
                       " INSERT @TABLA (IMPORTECOBRO, IMPORTERECIBO, COBROMENOSRECIBO, " & _
                       " RECIBOMENOSCOBRO, SUMATODO, SUMATODOSINCHEQUE, SUMACHEQUE, CUENTAFORMA, " & _
                       " CODCOBRANZA, NUMCOMPROBANTE, FECHACOBRO, CODSUCURSAL, NUMSUCURSAL, CUENTACLIENTE " & _
                       " ) " & _
                       " VALUES(@IMPORTECOBRO, @IMPORTERECIBO, @COBROMENOSRECIBO, " & _
                       " @RECIBOMENOSCOBRO, @SUMATODO, @SUMATODOSINCHEQUE, @SUMACHEQUE, @CUENTAFORMA, " & _
                       " @CODCOBRANZA,@NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTACLIENTE " & _
                       " )" & _
                       " FETCH NEXT FROM CURSORHABERSUCURSAL INTO @IMPORTECOBRO, @IMPORTERECIBO, @COBROMENOSRECIBO, " & _
                       " @RECIBOMENOSCOBRO, @SUMATODO, @SUMATODOSINCHEQUE, @SUMACHEQUE, @CUENTAFORMA, " & _
                       " @CODCOBRANZA,@NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTACLIENTE" & _
                       " END " & _
                       " CLOSE CURSORHABERSUCURSAL " & _
                       " DEALLOCATE CURSORHABERSUCURSAL " & _
                       " SELECT " & _
                       " SUM(ROUND(IMPORTECOBRO,0)) AS IMPORTEREALHABER, SUM(IMPORTERECIBO) AS IMPORTERECIBO, SUM(COBROMENOSRECIBO) AS COBROMENOSRECIBO,  " & _
                       " SUM(RECIBOMENOSCOBRO) AS RECIBOMENOSCOBRO, SUM(SUMATODO) AS SUMATODO, SUM(SUMATODOSINCHEQUE) AS SUMATODOSINCHEQUE, SUM(SUMACHEQUE) AS SUMACHEQUE, MAX(CUENTAFORMA) AS CUENTAFORMA, " & _
                       " MAX(CODCOBRANZA) AS CODCOBRANZA, MAX(NUMCOMPROBANTE) AS NUMCOMPROBANTE, MAX(FECHACOBRO) AS FECHACOBRO, CODSUCURSAL AS CODSUCURSAL, MAX(NUMSUCURSAL) AS NUMSUCURSAL, CUENTACLIENTE " & _
                       " AS CUENTAHABER " & _
                       " FROM @TABLA GROUP BY CODSUCURSAL, CUENTACLIENTE " & _
                       " ORDER BY CODSUCURSAL, CUENTAHABER " & _
                       " "
            End If

            ' The credit batch reuses cmd and cnn, which works only because the debit reader was
            ' closed above.
            cmd.Connection = cnn
            cmd.CommandText = sql1
            dr = cmd.ExecuteReader
            ' The credit side keeps its own break keys, so the debit loop's final values do not
            ' affect its first comparison.
            Dim fecha2 As DateTime
            Dim sucursalMandante2 As Int64

            Dim j As Integer = 1
            While dr.Read

                ' Comments are built exactly as on the debit side, so both sides of an entry carry
                ' the same description.
                If tipo_detalle = True Then
                    comentarioD = "Cobros a Clientes del " & dr("FECHACOBRO")
                Else
                    comentarioD = "Cobros a Clientes " & fechaDesde & " al " & fechaHasta & " Suc. " & dr("NUMSUCURSAL")
                End If

                If tipo_detalle = True Then
                    ' The credit amount gets the same dot and comma swap as the debit amount
                    ' before it is spliced in as a literal.
                    importeHaber = dr("IMPORTEREALHABER")
                    importeHaber = importeHaber.Replace(".", "")
                    importeHaber = importeHaber.Replace(",", ".")
                    cuentaH = dr("CUENTAHABER")
                    ' Credit numbering replays the debit loop: it restarts at codasiento1, moves
                    ' to the next code on each date change, and starts each entry's credit lines
                    ' right after its debit lines. Example: if entry 500 got 3 debit lines,
                    ' detalleSucursal(500) is 3 and its credit lines are numbered 4, 5 and so on.
                    ' If the credit batch yields more dates than the debit batch, codasiento
                    ' passes the array's upper bound, the indexer throws, and the Catch returns
                    ' the error message.
                    If j = 1 Then
                        fecha2 = dr("FECHACOBRO")
                        codasiento = codasiento1
                        coddetasiento = detalleSucursal(codasiento) + 1
                    Else
                        If fecha2 <> dr("FECHACOBRO") Then
                            fecha2 = dr("FECHACOBRO")
                            codasiento = codasiento + 1
                            coddetasiento = detalleSucursal(codasiento) + 1
                        Else
                            coddetasiento = coddetasiento + 1
                        End If
                    End If
                    ' Credit lines set IMPORTEDEBE to 0 and carry the amount in IMPORTEHABER, with
                    ' the comment's quotes doubled.
                    sql = sql & _
                          "INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & _
                          "VALUES(" & coddetasiento & ", " & codasiento & ", " & cuentaH & ", '" & comentarioD.Replace("'", "''") & "' , 0, " & importeHaber & ") " & vbCrLf
                Else
                    importeHaber = dr("IMPORTEREALHABER")
                    importeHaber = importeHaber.Replace(".", "")
                    importeHaber = importeHaber.Replace(",", ".")
                    cuentaH = dr("CUENTAHABER")

                    ' The branch-mode replay is keyed on CODSUCURSAL: each branch change moves to
                    ' the next entry code and resumes numbering after that entry's recorded debit
                    ' lines.
                    If j = 1 Then
                        sucursalMandante2 = dr("CODSUCURSAL")
                        codasiento = codasiento1
                        coddetasiento = detalleSucursal(codasiento) + 1
                    Else
                        If sucursalMandante2 <> dr("CODSUCURSAL") Then
                            sucursalMandante2 = dr("CODSUCURSAL")
                            codasiento = codasiento + 1
                            coddetasiento = detalleSucursal(codasiento) + 1
                        Else
                            coddetasiento = coddetasiento + 1
                        End If
                    End If

                    sql = sql & _
                          "INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & _
                          "VALUES(" & coddetasiento & ", " & codasiento & ", " & cuentaH & ", '" & comentarioD.Replace("'", "''") & "' , 0, " & importeHaber & ") " & vbCrLf
                End If
                ' As with i, j only needs to separate the first credit row from the rest.
                j = j + 1
            End While


            '---------Asiento - Movi Asiento------------------------------------------------------------------------
            If tipo_detalle = True And sql <> "" Then
                ' This linking batch is appended after all ledger inserts and runs in the same
                ' batch. A cursor over the pending collections, ordered by collection date,
                ' inserts one MOVIASIENTOMOVI row per collection, starting at codasiento1 and
                ' adding one whenever the date changes, which mirrors how the debit loop numbered
                ' entries. Because the cursor is STATIC, its rows are fixed when it opens, so the
                ' links it inserts do not shrink its own set. After commit, the COUNT = 0 filter
                ' excludes these collections from later runs.
                sql = sql & _
                      " DECLARE @CODASIENTO NUMERIC(25) " & _
                      " DECLARE @CODCOBRANZA NUMERIC(18) " & _
                      " DECLARE @FECHACOBRO DATETIME " & _
                      " DECLARE @FECHA DATETIME " & _
                      " DECLARE @ORDENFECHA DATETIME " & _
                      " DECLARE @AUX INT " & _
                      " DECLARE @CODASIENTOINI NUMERIC(25) " & _
                      " SET @CODASIENTOINI = " & codasiento1 & "  " & _
                      " SET @AUX = 0 " & _
                      " DECLARE CURSORMOVIASIENTOMOVI CURSOR STATIC FOR " & _
                      " SELECT MAX(CO.CODCOBRANZA) AS CODCOBRANZA, MAX(CO.FECHACOBRO) AS FECHACOBRO, " & _
                      " CAST(MAX(CO.FECHACOBRO) AS DATETIME) AS ORDENFECHA " & _
                      " FROM COBRANZAS CO, CLIENTES C, " & _
                      " TIPOFORMACOBRO TC, SUCURSAL SU " & _
                      " WHERE CO.CODFORCOBRO = TC.CODFORCOBRO " & _
                      " AND CO.CODCLIENTE = C.CODCLIENTE " & _
                      " AND CO.CODCOMPROBANTE IS NOT NULL " & _
                      " AND CO.NUMCOMPROBANTE IS NOT NULL " & _
                      " AND CO.CODEMPRESA =     " & codEmpresa & " " & _
                      " AND CO.CODSUCURSAL = SU.CODSUCURSAL " & _
                      " AND C.CODPLANCUENTA IS NOT NULL " & _
                      " AND TC.CODPLANCUENTA IS NOT NULL" & _
                      " AND (SELECT COUNT(M.CODCOBRANZA) FROM MOVIASIENTOMOVI M WHERE M.CODCOBRANZA = CO.CODCOBRANZA) = 0 " & _
                      condiciones & _
                      " GROUP BY CO.CODCOBRANZA " & _
                      " ORDER BY ORDENFECHA " & _
                      " OPEN CURSORMOVIASIENTOMOVI " & _
                      " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODCOBRANZA, @FECHACOBRO, @ORDENFECHA " & _
                      " WHILE @@FETCH_STATUS = 0 " & _
                      " BEGIN " & _
                      " IF @AUX = 0 " & _
                      " BEGIN " & _
                      " SET @FECHA = @FECHACOBRO " & _
                      " SET @AUX = 1 " & _
                      " END " & _
                      " IF @FECHA <> @FECHACOBRO " & _
                      " BEGIN " & _
                      " SET @CODASIENTOINI = @CODASIENTOINI + 1 " & _
                      " SET @FECHA = @FECHACOBRO " & _
                      " END " & _
                      " /*MOVIASIENTOMOVI*/ " & _
                      " INSERT INTO MOVIASIENTOMOVI(CODCOBRANZA, CODASIENTO) " & _
                      " VALUES (@CODCOBRANZA, @CODASIENTOINI) " & _
                      " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODCOBRANZA, @FECHACOBRO, @ORDENFECHA " & _
                      " END " & _
                      " CLOSE CURSORMOVIASIENTOMOVI " & _
                      " DEALLOCATE CURSORMOVIASIENTOMOVI "
            ElseIf tipo_detalle = False And sql <> "" Then
                ' Branch-mode linking orders the pending collections by branch and moves to the
                ' next entry code on each branch change. Collections inside one branch come in no
                ' fixed order, which is harmless because they all share that branch's code.
                sql = sql & _
                      " DECLARE @CODASIENTO NUMERIC(25) " & _
                      " DECLARE @CODCOBRANZA NUMERIC(18) " & _
                      " DECLARE @CODSUCURSAL NUMERIC(9) " & _
                      " DECLARE @SUCURSAL NUMERIC(9) " & _
                      " DECLARE @AUX INT " & _
                      " DECLARE @CODASIENTOINI NUMERIC(25) " & _
                      " SET @CODASIENTOINI = " & codasiento1 & " " & _
                      " SET @AUX = 0 " & _
                      " DECLARE CURSORMOVIASIENTOMOVI CURSOR STATIC FOR " & _
                      " SELECT CO.CODCOBRANZA AS CODCOBRANZA, MAX(CO.CODSUCURSAL) AS CODSUCURSAL " & _
                      " FROM COBRANZAS CO, CLIENTES C, " & _
                      " TIPOFORMACOBRO TC, SUCURSAL SU " & _
                      " WHERE  CO.CODFORCOBRO = TC.CODFORCOBRO " & _
                      " AND CO.CODCOMPROBANTE IS NOT NULL " & _
                      " AND CO.NUMCOMPROBANTE IS NOT NULL " & _
                      " AND CO.CODCLIENTE = C.CODCLIENTE " & _
                      " AND CO.CODEMPRESA =   " & codEmpresa & " " & _
                      " AND CO.CODSUCURSAL = SU.CODSUCURSAL " & _
                      " AND C.CODPLANCUENTA IS NOT NULL " & _
                      " AND TC.CODPLANCUENTA IS NOT NULL" & _
                      " AND (SELECT COUNT(M.CODCOBRANZA) FROM MOVIASIENTOMOVI M WHERE M.CODCOBRANZA = CO.CODCOBRANZA) = 0 " & _
                      condiciones & _
                      " GROUP BY CO.CODCOBRANZA " & _
                      " ORDER BY CODSUCURSAL " & _
                      " OPEN CURSORMOVIASIENTOMOVI " & _
                      " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODCOBRANZA, @CODSUCURSAL " & _
                      " WHILE @@FETCH_STATUS = 0 " & _
                      " BEGIN " & _
                      " IF @AUX = 0 " & _
                      " BEGIN " & _
                      " SET @SUCURSAL = @CODSUCURSAL " & _
                      " SET @AUX = 1 " & _
                      " END " & _
                      " IF @SUCURSAL <> @CODSUCURSAL " & _
                      " BEGIN " & _
                      " SET @CODASIENTOINI = @CODASIENTOINI + 1 " & _
                      " SET @SUCURSAL = @CODSUCURSAL " & _
                      " END " & _
                      " /*MOVIASIENTOMOVI*/ " & _
                      " INSERT INTO MOVIASIENTOMOVI(CODCOBRANZA, CODASIENTO) " & _
                      " VALUES (@CODCOBRANZA, @CODASIENTOINI) " & _
                      " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODCOBRANZA, @CODSUCURSAL " & _
                      " END " & _
                      " CLOSE CURSORMOVIASIENTOMOVI " & _
                      " DEALLOCATE CURSORMOVIASIENTOMOVI "
            End If


            ' sql is still empty only when neither reader returned a row. The Return runs the
            ' Finally, which closes both connections, and the write step is skipped.
            If sql = "" Then
                Return "No existen comprobantes para la integración!"
            End If

        Catch ex As Exception
            ' Any failure while reading or building text is shown in a message box and answered
            ' with a generic message, before anything has been written. Examples are a missing
            ' rate row, a conversion error, or a credit entry beyond the recorded ones.
            MsgBox(ex.ToString)
            Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
        Finally
            ser.Cerrar(cnn)
            ser.Cerrar(cnn1)
        End Try

        ' Headers, debit lines, credit lines and links all go to the server as one command. It
        ' runs inside a named ReadCommitted transaction on a fresh connection, so an exception
        ' from the batch leads to the rollback below instead of a commit.
        Try
            myTrans = Nothing
            ser = New BD.ABD
            cnn = New SqlConnection
            cnn = ser.Abrir
            ' The same transaction name is passed to Rollback in the Catch.
            myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "IntegracionContableCobranzas")
            cmd.Connection = cnn
            cmd.Transaction = myTrans
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            myTrans.Commit()
        Catch ex As Exception
            MsgBox(ex.ToString)
            Try
                ' The rollback is attempted only when a transaction was begun and its Connection
                ' is still set. SqlTransaction.Connection is Nothing once the transaction is no
                ' longer valid, and then there is nothing to undo.
                If myTrans IsNot Nothing AndAlso myTrans.Connection IsNot Nothing Then myTrans.Rollback("IntegracionContableCobranzas")
            Catch ex1 As SqlException
                ' If the rollback itself fails while the connection is still attached, that error
                ' is shown as well. Either way the caller receives the same error message.
                If myTrans.Connection IsNot Nothing Then
                    MsgBox(ex1.ToString)
                    Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                End If
            Finally

            End Try
            Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
        Finally
            ' The write connection is closed on success and on failure alike.
            ser.Cerrar(cnn)
        End Try
        ' This point is reached only after the commit succeeded, so the success message means
        ' every generated statement was applied.
        Return "El proceso de integración ha culminado satisfactoriamente!"
    End Function

#End Region

End Class
End Namespace
