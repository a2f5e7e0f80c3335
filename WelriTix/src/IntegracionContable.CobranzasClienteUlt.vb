Namespace WelriTix
Partial Public Class IntegracionContable

        ''' <summary>
        ''' Builds and posts the journal entries for customer collections that have no
        ''' MOVIASIENTOMOVI link yet, in two phases. The read phase runs a debit query and then a
        ''' credit query on one connection. It walks their rows and appends INSERT statements for
        ''' MOVIASIENTO headers and MOVIASIENTODET lines to sql, then appends a block that links
        ''' each collection to its asiento. The write phase runs that whole batch in one snapshot
        ''' transaction on a fresh connection. Callers get back one of three message strings, and
        ''' failures are also shown with MsgBox.
        ''' </summary>
        Public Function CobranzasClienteUlt(ByVal codEmpresa As Long, ByVal codUsuario As Long, ByVal codMonedaPrincipal As Long, ByVal fecha_asiento As Date, ByVal tipo_detalle As Boolean)

            ' Indexed by the asiento code itself, not from zero. Each entry holds the last debit
            ' line number written for that asiento, so the credit pass can number its lines right
            ' after the debit lines of the same asiento.
            Dim arrayNumMov() As Long
            ' Grouping key of the asiento currently open during the debit walk in detail mode: the
            ' FECHACOBRO of the row that opened it.
            Dim fechaIni As Date
            ' Grouping key of the asiento currently open during the debit walk in summary mode. It
            ' is also written as CODSUCURSAL into that asiento's MOVIASIENTO header.
            Dim codSuc As Long
            ' Credit-walk copy of the date key, kept apart from fechaIni because the credit pass
            ' replays the asiento sequence from the start.
            Dim fechaHaber As Date
            ' Credit-walk copy of the sucursal key, replaying the same asiento sequence that
            ' codSuc drove during the debit walk.
            Dim codSucHaber As Long

            ' sql first holds the debit query text. After that query is sent it is cleared and
            ' reused to accumulate the write batch, so its final content is what the write phase
            ' executes.
            sql = ""
            ' tipo_detalle sets the grouping for the whole run: True builds one asiento per
            ' collection date (FECHACOBRO), False builds one per sucursal. Each debit batch works
            ' in three stages inside SQL Server. A cursor copies one row per collection and
            ' payment form into @TABLAPORFORMA. A second cursor folds those into @TABLA, one row
            ' per collection and debit account. A final SELECT sums @TABLA per date (or sucursal)
            ' and debit account. The client loop below opens a new asiento whenever the leading
            ' key of that final ORDER BY changes, so the ordering must not change.
            If tipo_detalle = True Then
                ' In the first cursor, S is this form's rate-converted collected amount and R the
                ' converted receipt amount. If S > R and S is the collection's whole total, R is
                ' booked. Else if S >= R and the form's NUMFORCOBRO is 'CHE', R minus the
                ' collection's non-'CHE' total is booked. Otherwise S is booked. Example: a
                ' receipt of 1000 paid with 1200 under 'CHE' plus 300 under another form books 700
                ' and 300, totalling 1000. A single form of 1100 books 1000. Because condiciones
                ' is pasted verbatim after the link test, it must be empty or start with AND.
                sql = " DECLARE @TABLA TABLE( " & vbCrLf & _
                " IMPORTECOBRO NUMERIC(18,5), " & vbCrLf & _
                " IMPORTERECIBO NUMERIC(18,5), " & vbCrLf & _
                " COBROMENOSRECIBO NUMERIC(18,5), " & vbCrLf & _
                " RECIBOMENOSCOBRO NUMERIC(18,5), " & vbCrLf & _
                " SUMATODO NUMERIC(18,5), " & vbCrLf & _
                " SUMATODOSINCHEQUE NUMERIC(18,5), " & vbCrLf & _
                " SUMACHEQUE NUMERIC(18,5), " & vbCrLf & _
                " CUENTAFORMA NUMERIC(25), " & vbCrLf & _
                " CODCOBRANZA NUMERIC(18), " & vbCrLf & _
                " NUMCOMPROBANTE CHAR(20), " & vbCrLf & _
                " FECHACOBRO DATETIME, " & vbCrLf & _
                " CODSUCURSAL NUMERIC(9), " & vbCrLf & _
                " NUMSUCURSAL CHAR(5), " & vbCrLf & _
                " CUENTADEBE NUMERIC(25)) " & vbCrLf & _
                " DECLARE @IMPORTECOBRO NUMERIC(18,5) " & vbCrLf & _
                " DECLARE @IMPORTERECIBO NUMERIC(18,5) " & vbCrLf & _
                " DECLARE @COBROMENOSRECIBO NUMERIC(18,5) " & vbCrLf & _
                " DECLARE @RECIBOMENOSCOBRO NUMERIC(18,5) " & vbCrLf & _
                " DECLARE @SUMATODO NUMERIC(18,5) " & vbCrLf & _
                " DECLARE @SUMATODOSINCHEQUE NUMERIC(18,5) " & vbCrLf & _
                " DECLARE @SUMACHEQUE NUMERIC(18,5) " & vbCrLf & _
                " DECLARE @CUENTAFORMA NUMERIC(25) " & vbCrLf & _
                " DECLARE @CODCOBRANZA NUMERIC(18) " & vbCrLf & _
                " DECLARE @NUMCOMPROBANTE CHAR(20) " & vbCrLf & _
                " DECLARE @FECHACOBRO DATETIME " & vbCrLf & _
                " DECLARE @CODSUCURSAL NUMERIC(9) " & vbCrLf & _
                " DECLARE @NUMSUCURSAL CHAR(5) " & vbCrLf & _
                " DECLARE @CUENTADEBE NUMERIC(25) " & vbCrLf & _
                " DECLARE @NUMFORCOBRO CHAR(5) " & vbCrLf & _
                " DECLARE @TABLAPORFORMA TABLE( " & vbCrLf & _
                " IMPORTECOBRO NUMERIC(18,5), " & vbCrLf & _
                " IMPORTERECIBO NUMERIC(18,5), " & vbCrLf & _
                " COBROMENOSRECIBO NUMERIC(18,5), " & vbCrLf & _
                " RECIBOMENOSCOBRO NUMERIC(18,5), " & vbCrLf & _
                " SUMATODO NUMERIC(18,5), " & vbCrLf & _
                " SUMATODOSINCHEQUE NUMERIC(18,5), " & vbCrLf & _
                " SUMACHEQUE NUMERIC(18,5), " & vbCrLf & _
                " CUENTAFORMA NUMERIC(25), " & vbCrLf & _
                " CODCOBRANZA NUMERIC(18), " & vbCrLf & _
                " NUMCOMPROBANTE CHAR(20), " & vbCrLf & _
                " FECHACOBRO DATETIME, " & vbCrLf & _
                " CODSUCURSAL NUMERIC(9), " & vbCrLf & _
                " NUMSUCURSAL CHAR(5), " & vbCrLf & _
                " CUENTADEBE NUMERIC(25), " & vbCrLf & _
                " NUMFORCOBRO CHAR(5)) " & vbCrLf & _
                " DECLARE CURSORDEBE CURSOR STATIC FOR " & vbCrLf & _
                " SELECT " & vbCrLf & _
                " CASE WHEN SUM(CO.IMPORTECOBRO * CO.COTIZACION1) > MAX(CO.IMPORTERECIBO *  CO.COTIZACION1MR) " & vbCrLf & _
                " AND (SELECT SUM(IMPORTECOBRO * COTIZACION1) FROM COBRANZAS WHERE CODCOBRANZA = CO.CODCOBRANZA) =  SUM(CO.IMPORTECOBRO * CO.COTIZACION1) " & vbCrLf & _
                " THEN MAX(CO.IMPORTERECIBO * COTIZACION1MR) " & vbCrLf & _
                " WHEN SUM(CO.IMPORTECOBRO * CO.COTIZACION1) >= MAX(CO.IMPORTERECIBO  *  CO.COTIZACION1MR) " & vbCrLf & _
                " AND MAX(TC.NUMFORCOBRO) = 'CHE' " & vbCrLf & _
                " THEN  MAX(CO.IMPORTERECIBO  *  CO.COTIZACION1MR) - " & vbCrLf & _
                " ISNULL((SELECT SUM((B.IMPORTECOBRO  * B.COTIZACION1)) FROM COBRANZAS B " & vbCrLf & _
                " INNER JOIN TIPOFORMACOBRO TF ON B.CODFORCOBRO = TF.CODFORCOBRO " & vbCrLf & _
                " WHERE TF.NUMFORCOBRO <> 'CHE' AND B.CODCOBRANZA = CO.CODCOBRANZA ),0) " & vbCrLf & _
                " ELSE  SUM(CO.IMPORTECOBRO * CO.COTIZACION1) END AS IMPORTECOBRO, " & vbCrLf & _
                " MAX(CO.IMPORTERECIBO *  CO.COTIZACION1MR) AS IMPORTERECIBO, " & vbCrLf & _
                " SUM(CO.IMPORTECOBRO * CO.COTIZACION1) - MAX(CO.IMPORTERECIBO * CO.COTIZACION1MR) AS COBROMENOSRECIBO, " & vbCrLf & _
                " MAX(CO.IMPORTERECIBO * CO.COTIZACION1MR ) - SUM(CO.IMPORTECOBRO * CO.COTIZACION1) AS RECIBOMENOSCOBRO, " & vbCrLf & _
                " (SELECT SUM((B.IMPORTECOBRO * B.COTIZACION1)) FROM COBRANZAS B WHERE B.CODCOBRANZA = CO.CODCOBRANZA) AS SUMATODO, " & vbCrLf & _
                " ISNULL((SELECT SUM((B.IMPORTECOBRO  * B.COTIZACION1)) FROM COBRANZAS B " & vbCrLf & _
                " INNER JOIN TIPOFORMACOBRO TF ON B.CODFORCOBRO = TF.CODFORCOBRO " & vbCrLf & _
                " WHERE NUMFORCOBRO <> 'CHE' AND B.CODCOBRANZA = CO.CODCOBRANZA ),0) AS SUMATODOSINCHEQUE, " & vbCrLf & _
                " ISNULL((SELECT SUM((B.IMPORTECOBRO  * B.COTIZACION1)) FROM COBRANZAS B " & vbCrLf & _
                " INNER JOIN TIPOFORMACOBRO TF ON B.CODFORCOBRO = TF.CODFORCOBRO " & vbCrLf & _
                " WHERE NUMFORCOBRO = 'CHE' AND B.CODCOBRANZA = CO.CODCOBRANZA ),0) AS SUMACHEQUE, " & vbCrLf & _
                " MAX(C.CODPLANCUENTA) AS CUENTAFORMA, MAX(CO.CODCOBRANZA) AS CODCOBRANZA, " & vbCrLf & _
                " MAX(CO.NUMCOMPROBANTE) AS NUMCOMPROBANTE, CAST(MAX(CO.FECHACOBRO) AS DATETIME)  AS FECHACOBRO, " & vbCrLf & _
                " MAX(CO.CODSUCURSAL) AS CODSUCURSAL, MAX(RTRIM(SU.NUMSUCURSAL)) AS NUMSUCURSAL, " & vbCrLf & _
                " MAX(TC.CODPLANCUENTA) AS CUENTADEBE, " & vbCrLf & _
                " MAX(TC.NUMFORCOBRO) AS  NUNFORCOBRO " & vbCrLf & _
                " FROM COBRANZAS CO, CLIENTES C, TIPOFORMACOBRO TC, SUCURSAL SU " & vbCrLf & _
                " WHERE CO.CODFORCOBRO = TC.CODFORCOBRO " & vbCrLf & _
                " AND CO.CODCLIENTE = C.CODCLIENTE " & vbCrLf & _
                " AND C.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                " AND TC.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                " AND CO.CODCOMPROBANTE IS NOT NULL " & vbCrLf & _
                " AND CO.NUMCOMPROBANTE IS NOT NULL " & vbCrLf & _
                " AND CO.CODEMPRESA =  " & codEmpresa & " " & vbCrLf & _
                " AND CO.CODSUCURSAL =  SU.CODSUCURSAL " & vbCrLf & _
                " AND (SELECT COUNT(M.CODCOBRANZA) FROM MOVIASIENTOMOVI M WHERE M.CODCOBRANZA = CO.CODCOBRANZA) = 0 " & condiciones & " " & vbCrLf & _
                " GROUP BY CO.CODCOBRANZA, CO.CODFORCOBRO " & vbCrLf & _
                " ORDER BY CO.CODCOBRANZA, CO.CODFORCOBRO " & vbCrLf & _
                " OPEN CURSORDEBE " & vbCrLf & _
                " FETCH NEXT FROM CURSORDEBE INTO @IMPORTECOBRO, @IMPORTERECIBO, @COBROMENOSRECIBO, " & vbCrLf & _
                " @RECIBOMENOSCOBRO, @SUMATODO, @SUMATODOSINCHEQUE, @SUMACHEQUE, @CUENTAFORMA, " & vbCrLf & _
                " @CODCOBRANZA, @NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTADEBE, @NUMFORCOBRO " & vbCrLf & _
                " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
                " BEGIN " & vbCrLf & _
                " INSERT @TABLAPORFORMA (IMPORTECOBRO, IMPORTERECIBO, COBROMENOSRECIBO, " & vbCrLf & _
                " RECIBOMENOSCOBRO, SUMATODO, SUMATODOSINCHEQUE, SUMACHEQUE, CUENTAFORMA, " & vbCrLf & _
                " CODCOBRANZA, NUMCOMPROBANTE, FECHACOBRO, CODSUCURSAL, NUMSUCURSAL, CUENTADEBE, NUMFORCOBRO ) " & vbCrLf & _
                " VALUES(@IMPORTECOBRO, @IMPORTERECIBO, @COBROMENOSRECIBO, " & vbCrLf & _
                " @RECIBOMENOSCOBRO, @SUMATODO, @SUMATODOSINCHEQUE, @SUMACHEQUE, @CUENTAFORMA, " & vbCrLf & _
                " @CODCOBRANZA,@NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTADEBE, @NUMFORCOBRO) " & vbCrLf & _
                " FETCH NEXT FROM CURSORDEBE INTO @IMPORTECOBRO, @IMPORTERECIBO, @COBROMENOSRECIBO, " & vbCrLf & _
                " @RECIBOMENOSCOBRO, @SUMATODO, @SUMATODOSINCHEQUE, @SUMACHEQUE, @CUENTAFORMA, " & vbCrLf & _
                " @CODCOBRANZA,@NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTADEBE, @NUMFORCOBRO " & vbCrLf & _
                " END " & vbCrLf & _
                " CLOSE CURSORDEBE " & vbCrLf & _
                " DEALLOCATE CURSORDEBE " & vbCrLf & _
                " /* */ " & vbCrLf & _
                " DECLARE CURSORDEBEFECHA CURSOR STATIC FOR " & vbCrLf & _
                " SELECT SUM(IMPORTECOBRO), MAX(IMPORTERECIBO), MAX(COBROMENOSRECIBO), " & vbCrLf & _
                " MAX(RECIBOMENOSCOBRO), MAX(SUMATODO), MAX(SUMATODOSINCHEQUE), MAX(SUMACHEQUE), MAX(CUENTAFORMA), " & vbCrLf & _
                " MAX(CODCOBRANZA), MAX(NUMCOMPROBANTE), MAX(FECHACOBRO), MAX(CODSUCURSAL), MAX(NUMSUCURSAL), CUENTADEBE " & vbCrLf & _
                " FROM @TABLAPORFORMA " & vbCrLf & _
                " GROUP BY CODCOBRANZA, CUENTADEBE " & vbCrLf & _
                " ORDER BY CODCOBRANZA, CUENTADEBE " & vbCrLf & _
                " OPEN CURSORDEBEFECHA " & vbCrLf & _
                " FETCH NEXT FROM CURSORDEBEFECHA INTO @IMPORTECOBRO, @IMPORTERECIBO, @COBROMENOSRECIBO, " & vbCrLf & _
                " @RECIBOMENOSCOBRO,@SUMATODO, @SUMATODOSINCHEQUE, @SUMACHEQUE, @CUENTAFORMA, " & vbCrLf & _
                " @CODCOBRANZA,@NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTADEBE " & vbCrLf & _
                " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
                " BEGIN " & vbCrLf & _
                " INSERT @TABLA (IMPORTECOBRO, IMPORTERECIBO, COBROMENOSRECIBO, " & vbCrLf & _
                " RECIBOMENOSCOBRO, SUMATODO, SUMATODOSINCHEQUE, SUMACHEQUE, CUENTAFORMA, " & vbCrLf & _
                " CODCOBRANZA, NUMCOMPROBANTE, FECHACOBRO, CODSUCURSAL, NUMSUCURSAL, CUENTADEBE  ) " & vbCrLf & _
                " VALUES(@IMPORTECOBRO, @IMPORTERECIBO, @COBROMENOSRECIBO, " & vbCrLf & _
                " @RECIBOMENOSCOBRO, @SUMATODO, @SUMATODOSINCHEQUE, @SUMACHEQUE, @CUENTAFORMA, " & vbCrLf & _
                " @CODCOBRANZA,@NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTADEBE  ) " & vbCrLf & _
                " FETCH NEXT FROM CURSORDEBEFECHA INTO @IMPORTECOBRO, @IMPORTERECIBO, @COBROMENOSRECIBO, " & vbCrLf & _
                " @RECIBOMENOSCOBRO, @SUMATODO, @SUMATODOSINCHEQUE, @SUMACHEQUE, @CUENTAFORMA, " & vbCrLf & _
                " @CODCOBRANZA,@NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTADEBE " & vbCrLf & _
                " END " & vbCrLf & _
                " CLOSE CURSORDEBEFECHA " & vbCrLf & _
                " DEALLOCATE CURSORDEBEFECHA " & vbCrLf & _
                " SELECT  SUM(ROUND(IMPORTECOBRO,0)) AS IMPORTEREALDEBE, SUM(IMPORTERECIBO) AS IMPORTERECIBO, SUM(COBROMENOSRECIBO) AS COBROMENOSRECIBO, " & vbCrLf & _
                " SUM(RECIBOMENOSCOBRO) AS RECIBOMENOSCOBRO, SUM(SUMATODO) AS SUMATODO, SUM(SUMATODOSINCHEQUE) AS SUMATODOSINCHEQUE, SUM(SUMACHEQUE) AS SUMACHEQUE, MAX(CUENTAFORMA) AS CUENTAFORMA, " & vbCrLf & _
                " MAX(CODCOBRANZA) AS CODCOBRANZA, MAX(NUMCOMPROBANTE) AS NUMCOMPROBANTE, FECHACOBRO AS FECHACOBRO, MAX(CODSUCURSAL) AS CODSUCURSAL, MAX(NUMSUCURSAL) AS NUMSUCURSAL, CUENTADEBE  AS CUENTADEBE " & vbCrLf & _
                " FROM @TABLA GROUP BY FECHACOBRO, CUENTADEBE ORDER BY FECHACOBRO, CUENTADEBE "
            Else
                ' Summary variant of the same debit batch. FECHACOBRO is taken without the CAST,
                ' and the final SELECT groups @TABLA by CODSUCURSAL and CUENTADEBE, ordered by
                ' sucursal. Each @TABLA amount is rounded to whole units before summing, so
                ' fractions are dropped per collection rather than carried. For example, rows of
                ' 10.4 and 20.4 on one account give 10 + 20 = 30, not 31. The loop reads
                ' IMPORTEREALDEBE, CUENTADEBE, CODSUCURSAL and NUMSUCURSAL by name, so those
                ' aliases must stay.
                sql = " DECLARE @TABLA TABLE( " & vbCrLf & _
                " IMPORTECOBRO NUMERIC(18,5), " & vbCrLf & _
                " IMPORTERECIBO NUMERIC(18,5), " & vbCrLf & _
                " COBROMENOSRECIBO NUMERIC(18,5), " & vbCrLf & _
                " RECIBOMENOSCOBRO NUMERIC(18,5), " & vbCrLf & _
                " SUMATODO NUMERIC(18,5), " & vbCrLf & _
                " SUMATODOSINCHEQUE NUMERIC(18,5), " & vbCrLf & _
                " SUMACHEQUE NUMERIC(18,5), " & vbCrLf & _
                " CUENTAFORMA NUMERIC(25), " & vbCrLf & _
                " CODCOBRANZA NUMERIC(18), " & vbCrLf & _
                " NUMCOMPROBANTE CHAR(20), " & vbCrLf & _
                " FECHACOBRO DATETIME, " & vbCrLf & _
                " CODSUCURSAL NUMERIC(9), " & vbCrLf & _
                " NUMSUCURSAL CHAR(5), " & vbCrLf & _
                " CUENTADEBE NUMERIC(25)) " & vbCrLf & _
                " DECLARE @IMPORTECOBRO NUMERIC(18,5) " & vbCrLf & _
                " DECLARE @IMPORTERECIBO NUMERIC(18,5) " & vbCrLf & _
                " DECLARE @COBROMENOSRECIBO NUMERIC(18,5) " & vbCrLf & _
                " DECLARE @RECIBOMENOSCOBRO NUMERIC(18,5) " & vbCrLf & _
                " DECLARE @SUMATODO NUMERIC(18,5) " & vbCrLf & _
                " DECLARE @SUMATODOSINCHEQUE NUMERIC(18,5) " & vbCrLf & _
                " DECLARE @SUMACHEQUE NUMERIC(18,5) " & vbCrLf & _
                " DECLARE @CUENTAFORMA NUMERIC(25) " & vbCrLf & _
                " DECLARE @CODCOBRANZA NUMERIC(18) " & vbCrLf & _
                " DECLARE @NUMCOMPROBANTE CHAR(20) " & vbCrLf & _
                " DECLARE @FECHACOBRO DATETIME " & vbCrLf & _
                " DECLARE @CODSUCURSAL NUMERIC(9) " & vbCrLf & _
                " DECLARE @NUMSUCURSAL CHAR(5) " & vbCrLf & _
                " DECLARE @CUENTADEBE NUMERIC(25) " & vbCrLf & _
                " DECLARE @NUMFORCOBRO CHAR(5) " & vbCrLf & _
                " DECLARE @TABLAPORFORMA TABLE( " & vbCrLf & _
                " IMPORTECOBRO NUMERIC(18,5), " & vbCrLf & _
                " IMPORTERECIBO NUMERIC(18,5), " & vbCrLf & _
                " COBROMENOSRECIBO NUMERIC(18,5), " & vbCrLf & _
                " RECIBOMENOSCOBRO NUMERIC(18,5), " & vbCrLf & _
                " SUMATODO NUMERIC(18,5), " & vbCrLf & _
                " SUMATODOSINCHEQUE NUMERIC(18,5), " & vbCrLf & _
                " SUMACHEQUE NUMERIC(18,5), " & vbCrLf & _
                " CUENTAFORMA NUMERIC(25), " & vbCrLf & _
                " CODCOBRANZA NUMERIC(18), " & vbCrLf & _
                " NUMCOMPROBANTE CHAR(20), " & vbCrLf & _
                " FECHACOBRO DATETIME, " & vbCrLf & _
                " CODSUCURSAL NUMERIC(9), " & vbCrLf & _
                " NUMSUCURSAL CHAR(5), " & vbCrLf & _
                " CUENTADEBE NUMERIC(25), " & vbCrLf & _
                " NUMFORCOBRO CHAR(5)) " & vbCrLf & _
                " DECLARE CURSORHABER CURSOR STATIC FOR " & vbCrLf & _
                " SELECT " & vbCrLf & _
                " CASE WHEN SUM(CO.IMPORTECOBRO * CO.COTIZACION1) > MAX(CO.IMPORTERECIBO *  CO.COTIZACION1MR) " & vbCrLf & _
                " AND (SELECT SUM(IMPORTECOBRO * COTIZACION1) FROM COBRANZAS WHERE CODCOBRANZA = CO.CODCOBRANZA) =  SUM(CO.IMPORTECOBRO * CO.COTIZACION1) " & vbCrLf & _
                " THEN MAX(CO.IMPORTERECIBO * COTIZACION1MR) " & vbCrLf & _
                " WHEN SUM(CO.IMPORTECOBRO * CO.COTIZACION1) >= MAX(CO.IMPORTERECIBO  *  CO.COTIZACION1MR) " & vbCrLf & _
                " AND MAX(TC.NUMFORCOBRO) = 'CHE' " & vbCrLf & _
                " THEN  MAX(CO.IMPORTERECIBO  *  CO.COTIZACION1MR) - " & vbCrLf & _
                " ISNULL((SELECT SUM((B.IMPORTECOBRO  * B.COTIZACION1)) FROM COBRANZAS B " & vbCrLf & _
                " INNER JOIN TIPOFORMACOBRO TF ON B.CODFORCOBRO = TF.CODFORCOBRO " & vbCrLf & _
                " WHERE NUMFORCOBRO <> 'CHE' AND B.CODCOBRANZA = CO.CODCOBRANZA ),0) " & vbCrLf & _
                " ELSE  SUM(CO.IMPORTECOBRO * CO.COTIZACION1) END AS IMPORTECOBRO, " & vbCrLf & _
                " MAX(CO.IMPORTERECIBO *  CO.COTIZACION1MR) AS IMPORTERECIBO, " & vbCrLf & _
                " SUM(CO.IMPORTECOBRO * CO.COTIZACION1) - MAX(CO.IMPORTERECIBO * CO.COTIZACION1MR) AS COBROMENOSRECIBO, " & vbCrLf & _
                " MAX(CO.IMPORTERECIBO * CO.COTIZACION1MR ) - SUM(CO.IMPORTECOBRO * CO.COTIZACION1) AS RECIBOMENOSCOBRO, " & vbCrLf & _
                " (SELECT SUM((B.IMPORTECOBRO * B.COTIZACION1)) FROM COBRANZAS B WHERE B.CODCOBRANZA = CO.CODCOBRANZA) AS SUMATODO, " & vbCrLf & _
                " ISNULL((SELECT SUM((B.IMPORTECOBRO  * B.COTIZACION1)) FROM COBRANZAS B " & vbCrLf & _
                " INNER JOIN TIPOFORMACOBRO TF ON B.CODFORCOBRO = TF.CODFORCOBRO " & vbCrLf & _
                " WHERE NUMFORCOBRO <> 'CHE' AND B.CODCOBRANZA = CO.CODCOBRANZA ),0) AS SUMATODOSINCHEQUE, " & vbCrLf & _
                " ISNULL((SELECT SUM((B.IMPORTECOBRO  * B.COTIZACION1)) FROM COBRANZAS B " & vbCrLf & _
                " INNER JOIN TIPOFORMACOBRO TF ON B.CODFORCOBRO = TF.CODFORCOBRO " & vbCrLf & _
                " WHERE NUMFORCOBRO = 'CHE' AND B.CODCOBRANZA = CO.CODCOBRANZA ),0) AS SUMACHEQUE, " & vbCrLf & _
                " MAX(C.CODPLANCUENTA) AS CUENTAFORMA, MAX(CO.CODCOBRANZA) AS CODCOBRANZA, " & vbCrLf & _
                " MAX(CO.NUMCOMPROBANTE) AS NUMCOMPROBANTE, MAX(CO.FECHACOBRO) AS FECHACOBRO, " & vbCrLf & _
                " MAX(CO.CODSUCURSAL) AS CODSUCURSAL, MAX(RTRIM(SU.NUMSUCURSAL)) AS NUMSUCURSAL, " & vbCrLf & _
                " MAX(TC.CODPLANCUENTA) AS CUENTADEBE, " & vbCrLf & _
                " MAX(TC.NUMFORCOBRO) AS  NUNFORCOBRO " & vbCrLf & _
                " FROM COBRANZAS CO, CLIENTES C, TIPOFORMACOBRO TC, SUCURSAL SU " & vbCrLf & _
                " WHERE CO.CODFORCOBRO = TC.CODFORCOBRO " & vbCrLf & _
                " AND CO.CODCLIENTE = C.CODCLIENTE " & vbCrLf & _
                " AND C.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                " AND TC.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                " AND CO.CODCOMPROBANTE IS NOT NULL " & vbCrLf & _
                " AND CO.NUMCOMPROBANTE IS NOT NULL " & vbCrLf & _
                " AND CO.CODEMPRESA =  " & codEmpresa & "  " & vbCrLf & _
                " AND CO.CODSUCURSAL =  SU.CODSUCURSAL " & vbCrLf & _
                " AND (SELECT COUNT(M.CODCOBRANZA) FROM MOVIASIENTOMOVI M WHERE M.CODCOBRANZA = CO.CODCOBRANZA) = 0  " & condiciones & " " & vbCrLf & _
                " GROUP BY CO.CODCOBRANZA, CO.CODFORCOBRO " & vbCrLf & _
                " ORDER BY CO.CODCOBRANZA, CO.CODFORCOBRO " & vbCrLf & _
                " OPEN CURSORHABER " & vbCrLf & _
                " FETCH NEXT FROM CURSORHABER INTO @IMPORTECOBRO, @IMPORTERECIBO, @COBROMENOSRECIBO, " & vbCrLf & _
                " @RECIBOMENOSCOBRO, @SUMATODO, @SUMATODOSINCHEQUE, @SUMACHEQUE, @CUENTAFORMA, " & vbCrLf & _
                " @CODCOBRANZA, @NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTADEBE, @NUMFORCOBRO " & vbCrLf & _
                " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
                " BEGIN " & vbCrLf & _
                " INSERT @TABLAPORFORMA (IMPORTECOBRO, IMPORTERECIBO, COBROMENOSRECIBO, " & vbCrLf & _
                " RECIBOMENOSCOBRO, SUMATODO, SUMATODOSINCHEQUE, SUMACHEQUE, CUENTAFORMA, " & vbCrLf & _
                " CODCOBRANZA, NUMCOMPROBANTE, FECHACOBRO, CODSUCURSAL, NUMSUCURSAL, CUENTADEBE, NUMFORCOBRO ) " & vbCrLf & _
                " VALUES(@IMPORTECOBRO, @IMPORTERECIBO, @COBROMENOSRECIBO, " & vbCrLf & _
                " @RECIBOMENOSCOBRO, @SUMATODO, @SUMATODOSINCHEQUE, @SUMACHEQUE, @CUENTAFORMA, " & vbCrLf & _
                " @CODCOBRANZA,@NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTADEBE, @NUMFORCOBRO) " & vbCrLf & _
                " FETCH NEXT FROM CURSORHABER INTO @IMPORTECOBRO, @IMPORTERECIBO, @COBROMENOSRECIBO, " & vbCrLf & _
                " @RECIBOMENOSCOBRO, @SUMATODO, @SUMATODOSINCHEQUE, @SUMACHEQUE, @CUENTAFORMA, " & vbCrLf & _
                " @CODCOBRANZA,@NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTADEBE, @NUMFORCOBRO " & vbCrLf & _
                " END " & vbCrLf & _
                " CLOSE CURSORHABER " & vbCrLf & _
                " DEALLOCATE CURSORHABER " & vbCrLf & _
                " /* */ " & vbCrLf & _
                " DECLARE CURSORHABERSUCURSAL CURSOR STATIC FOR " & vbCrLf & _
                " SELECT SUM(IMPORTECOBRO), MAX(IMPORTERECIBO), MAX(COBROMENOSRECIBO), " & vbCrLf & _
                " MAX(RECIBOMENOSCOBRO), MAX(SUMATODO), MAX(SUMATODOSINCHEQUE), MAX(SUMACHEQUE), MAX(CUENTAFORMA), " & vbCrLf & _
                " MAX(CODCOBRANZA), MAX(NUMCOMPROBANTE), MAX(FECHACOBRO), MAX(CODSUCURSAL), MAX(NUMSUCURSAL), CUENTADEBE " & vbCrLf & _
                " FROM @TABLAPORFORMA " & vbCrLf & _
                " GROUP BY CODCOBRANZA, CUENTADEBE " & vbCrLf & _
                " ORDER BY CODCOBRANZA, CUENTADEBE " & vbCrLf & _
                " OPEN CURSORHABERSUCURSAL " & vbCrLf & _
                " FETCH NEXT FROM CURSORHABERSUCURSAL INTO @IMPORTECOBRO, @IMPORTERECIBO, @COBROMENOSRECIBO, " & vbCrLf & _
                " @RECIBOMENOSCOBRO,@SUMATODO, @SUMATODOSINCHEQUE, @SUMACHEQUE, @CUENTAFORMA, " & vbCrLf & _
                " @CODCOBRANZA,@NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTADEBE " & vbCrLf & _
                " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
                " BEGIN " & vbCrLf & _
                " INSERT @TABLA (IMPORTECOBRO, IMPORTERECIBO, COBROMENOSRECIBO, " & vbCrLf & _
                " RECIBOMENOSCOBRO, SUMATODO, SUMATODOSINCHEQUE, SUMACHEQUE, CUENTAFORMA, " & vbCrLf & _
                " CODCOBRANZA, NUMCOMPROBANTE, FECHACOBRO, CODSUCURSAL, NUMSUCURSAL, CUENTADEBE  ) " & vbCrLf & _
                " VALUES(@IMPORTECOBRO, @IMPORTERECIBO, @COBROMENOSRECIBO, " & vbCrLf & _
                " @RECIBOMENOSCOBRO, @SUMATODO, @SUMATODOSINCHEQUE, @SUMACHEQUE, @CUENTAFORMA, " & vbCrLf & _
                " @CODCOBRANZA,@NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTADEBE  ) " & vbCrLf & _
                " FETCH NEXT FROM CURSORHABERSUCURSAL INTO @IMPORTECOBRO, @IMPORTERECIBO, @COBROMENOSRECIBO, " & vbCrLf & _
                " @RECIBOMENOSCOBRO, @SUMATODO, @SUMATODOSINCHEQUE, @SUMACHEQUE, @CUENTAFORMA, " & vbCrLf & _
                " @CODCOBRANZA,@NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTADEBE " & vbCrLf & _
                " END " & vbCrLf & _
                " CLOSE CURSORHABERSUCURSAL " & vbCrLf & _
                " DEALLOCATE CURSORHABERSUCURSAL " & vbCrLf & _
                " SELECT  SUM(ROUND(IMPORTECOBRO,0)) AS IMPORTEREALDEBE, SUM(IMPORTERECIBO) AS IMPORTERECIBO, SUM(COBROMENOSRECIBO) AS COBROMENOSRECIBO, " & vbCrLf & _
                " SUM(RECIBOMENOSCOBRO) AS RECIBOMENOSCOBRO, SUM(SUMATODO) AS SUMATODO, SUM(SUMATODOSINCHEQUE) AS SUMATODOSINCHEQUE, SUM(SUMACHEQUE) AS SUMACHEQUE, MAX(CUENTAFORMA) AS CUENTAFORMA,  " & vbCrLf & _
                " MAX(CODCOBRANZA) AS CODCOBRANZA, MAX(NUMCOMPROBANTE) AS NUMCOMPROBANTE, MAX(FECHACOBRO) AS FECHACOBRO, CODSUCURSAL AS CODSUCURSAL, MAX(NUMSUCURSAL) AS NUMSUCURSAL, CUENTADEBE  AS CUENTADEBE " & vbCrLf & _
                " FROM @TABLA GROUP BY CODSUCURSAL, CUENTADEBE ORDER BY CODSUCURSAL, CUENTADEBE "
            End If

                ' codAsiento is the asiento being filled and codAsientoIni the first code of this
                ' run. nummovimiento is the CODDETASIENTO line number inside the current asiento,
                ' and NumMovimientoIni is the NUMMOVIMIENTO value for the next header. Asientos of
                ' one run get consecutive codes starting at codAsientoIni, and the debit walk, the
                ' credit walk and the link block all rely on that.
                Dim codAsiento, codAsientoIni, nummovimiento, NumMovimientoIni As Long
                ' Read phase: the SQL sent here only reads real tables; its inserts go to table
                ' variables. Any exception is shown in a MsgBox and turned into the error text.
                ' Finally closes both connections, including on the early Return for an empty
                ' batch.
                Try
                    ser = New BD.ABD
                    cnn = New SqlClient.SqlConnection
                    cnn = ser.Abrir()

                    ' ser is replaced here, so the ser.Cerrar calls in Finally go through this
                    ' second instance for both connections.
                    ser = New BD.ABD
                    cnn1 = New SqlClient.SqlConnection
                    cnn1 = ser.Abrir()

                    'ASIENTO
                    codAsiento = sentFuncion.MaximoMas1("CODASIENTO", "MOVIASIENTO", cnn)
                    ' Kept because both later walks restart from it: the credit loop resets
                    ' codAsiento to it on its first row, and the link block seeds @CODASIENTOINI
                    ' with it.
                    codAsientoIni = codAsiento
                    ' Line numbering starts at 1 for the first asiento; each new header resets it
                    ' to 1 again.
                    nummovimiento = 1
                    ' NUMMOVIMIENTO has its own counter, seeded from MOVIASIENTO and bumped once
                    ' per header written. Headers in one run therefore get consecutive values, and
                    ' each is written as a quoted literal.
                    NumMovimientoIni = sentFuncion.MaximoMas1("NUMMOVIMIENTO", "MOVIASIENTO", cnn)
                    dt = New DataTable
                    ' The rate is looked up for today's date (Now), not for fecha_asiento or the
                    ' collection dates, and only the first returned row is used. If no row comes
                    ' back, Rows(0) throws and the Catch returns the error text. The same two
                    ' rates go into every header of the run.
                    dt = sentFuncion.Moneda_Cotizacion(codEmpresa, codMonedaPrincipal, Now.ToShortDateString()).Tables("Table")
                    cotizacion1 = dt.Rows(0)("Cotizacion1venta")
                    ' Turns locale text into a SQL numeric literal by dropping dots, then turning
                    ' commas into dots: "1.234,56" becomes "1234.56". The order matters, because
                    ' swapping the two replacements would delete the decimal point just created.
                    ' The text must use a comma as its decimal separator.
                    cotizacion1 = cotizacion1.Replace(".", "")
                    cotizacion1 = cotizacion1.Replace(",", ".")
                    ' The second rate column gets the same dot/comma conversion before it is
                    ' concatenated into every header.
                    cotizacion2 = dt.Rows(0)("Cotizacion2venta")
                    cotizacion2 = cotizacion2.Replace(".", "")
                    cotizacion2 = cotizacion2.Replace(",", ".")
                    cmd.Connection = cnn
                    cmd.CommandText = sql
                    ' Executes the debit batch. Its table variables and cursors live only inside
                    ' this batch, so the only result set the reader sees is the final SELECT.
                    dr = cmd.ExecuteReader()

                    ' Looked up once and written as CODSISTEMAS into every MOVIASIENTO header of
                    ' this run.
                    Dim codSistema As Long = sentFuncion.Validar_Tabla("CODSISTEMAS", "SISTEMAS", "NUMSISTEMAS", 3, codEmpresa)
                    ' The query text has already been sent, so sql now starts empty and
                    ' accumulates the write batch. If it is still empty after both walks, the run
                    ' reports that nothing was found.
                    sql = ""
                    Dim I As Integer = 1
                    Dim J As Integer = 1

                    ' Rows arrive ordered by date (or sucursal) and then debit account. Each run
                    ' of equal leading keys therefore becomes one asiento, with one debit line per
                    ' account.
                    While dr.Read()
                    If tipo_detalle = True Then
                        If I = 1 Then
                            fechaIni = dr("FECHACOBRO")
                            codAsiento = codAsientoIni
                            nummovimiento = 1
                                J = 1
                        Else
                            If fechaIni <> dr("FECHACOBRO") Then
                                    fechaIni = dr("FECHACOBRO")
                                ' ReDim Preserve grows the array so the asiento code itself is a
                                ' valid index. Earlier entries survive for the credit walk.
                                ReDim Preserve arrayNumMov(codAsiento)
                                arrayNumMov(codAsiento) = nummovimiento
                                codAsiento = codAsiento + 1
                                J = 1
                            Else
                                ' Same date as the previous row: next line number in the same
                                ' asiento, and no new header.
                                nummovimiento = nummovimiento + 1
                                J = 0
                            End If
                        End If
                        Else
                            ' Summary mode repeats the date logic with CODSUCURSAL as the key.
                            If I = 1 Then
                                codSuc = dr("CODSUCURSAL")
                                codAsiento = codAsientoIni
                                nummovimiento = 1
                                J = 1
                            Else
                                ' A different sucursal closes the current asiento the same way:
                                ' its line count is saved and codAsiento advances by one.
                                If codSuc <> dr("CODSUCURSAL") Then
                                    codSuc = dr("CODSUCURSAL")
                                ReDim Preserve arrayNumMov(codAsiento)
                                arrayNumMov(codAsiento) = nummovimiento
                                codAsiento = codAsiento + 1
                                J = 1
                                Else
                                        ' Same sucursal: another debit line in the open asiento.
                                        nummovimiento = nummovimiento + 1
                                    J = 0
                                End If
                            End If
                        End If

                        ' A header is written only when J = 1, that is, on the first row and on
                        ' each key change. Detail headers take their sucursal from the sucursal
                        ' variable, not from the row, and use the collection date as FECHAASIENTO.
                        ' That date is concatenated as the DateTime's text.
                        If tipo_detalle = True And J = 1 Then
                            sql = sql & "INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, " & vbCrLf &
                        "CODUSUARIO, CODEMPRESA, CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, " & vbCrLf &
                        "COTIZACION1, COTIZACION2) " & vbCrLf &
                        "VALUES(" & codAsiento & ", " & sucursal & ", " & codSistema & ", 1, " & vbCrLf &
                        "" & codUsuario & ", " & codEmpresa & ", " & cenCosto & ", '" & NumMovimientoIni & "', GETDATE(), " & vbCrLf &
                        "" & codMonedaPrincipal & ", '" & dr("FECHACOBRO") & "', " & cotizacion1 & ", " & cotizacion2 & ") " & "" & vbCrLf
                            ' The key-change branch above does not reset nummovimiento. Without
                            ' this reset, the first line of a new asiento would continue the
                            ' previous asiento's numbering.
                            nummovimiento = 1
                            NumMovimientoIni = NumMovimientoIni + 1
                            ElseIf tipo_detalle = False And J = 1 Then
                            ' Summary headers take codSuc as their sucursal and the fecha_asiento
                            ' argument as the asiento date, since one asiento here spans many
                            ' collection dates.
                            sql = sql & "INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, " & vbCrLf &
                        "CODUSUARIO, CODEMPRESA, CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, " & vbCrLf &
                        "COTIZACION1, COTIZACION2) " & vbCrLf &
                        "VALUES(" & codAsiento & ", " & codSuc & ", " & codSistema & ", 1, " & vbCrLf &
                        "" & codUsuario & ", " & codEmpresa & ", " & cenCosto & ", '" & NumMovimientoIni & "', GETDATE(), " & vbCrLf &
                        "" & codMonedaPrincipal & ", '" & fecha_asiento & "', " & cotizacion1 & ", " & cotizacion2 & ") " & vbCrLf
                                ' Same reset as in detail mode, so each summary asiento's lines
                                ' start at 1.
                                nummovimiento = 1
                                NumMovimientoIni = NumMovimientoIni + 1
                        End If


                        If tipo_detalle = True Then
                            ' IMPORTEREALDEBE is already rounded to whole units by the query. The
                            ' text conversion below follows the same dot/comma rule as the rates.
                            importeDebe = dr("IMPORTEREALDEBE")
                            importeDebe = importeDebe.Replace(".", "")
                            importeDebe = importeDebe.Replace(",", ".")

                            'PARA EL DEBE
                            cuentaD = dr("CUENTADEBE")
                            ' The comment text is escaped by doubling single quotes before it goes
                            ' inside the SQL literal.
                            comentarioD = "Cobros a Clientes del " & dr("FECHACOBRO")
                            ' Each debit row becomes one MOVIASIENTODET line, with CODDETASIENTO =
                            ' nummovimiento, the amount in IMPORTEDEBE and 0 in IMPORTEHABER.
                            sql = sql & "INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, " & vbCrLf & _
                            " COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf & _
                            " VALUES(" & nummovimiento & ", " & codAsiento & ", " & cuentaD & ", " & vbCrLf & _
                            "'" & comentarioD.Replace("'", "''") & "', " & importeDebe & ", 0) " & vbCrLf


                        Else
                            ' Same amount conversion as in detail mode. The value is a
                            ' per-sucursal, per-account total.
                            importeDebe = dr("IMPORTEREALDEBE")
                            importeDebe = importeDebe.Replace(".", "")
                            importeDebe = importeDebe.Replace(",", ".")

                            'PARA EL DEBE
                            cuentaD = dr("CUENTADEBE")
                            ' The summary comment names the period from fechaDesde and fechaHasta
                            ' plus the sucursal number, so every line of one asiento carries the
                            ' same text.
                            comentarioD = "Cobros a Clientes " & fechaDesde & " al " & fechaHasta & " Suc. " & dr("NUMSUCURSAL")
                            sql = sql & "INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, " & vbCrLf & _
                            "COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf & _
                            "VALUES(" & nummovimiento & ", " & codAsiento & ", " & cuentaD & ", " & vbCrLf & _
                            "'" & comentarioD.Replace("'", "''") & "', " & importeDebe & ", 0) " & vbCrLf
                        End If

                        ' Only the first-row test reads I, so any increment past 1 is enough.
                        I = I + 1
                    End While

                    ' Records the line count of the last asiento, which no key change ever closes.
                    ' With no debit rows this still stores entry codAsientoIni = 1, because
                    ' nummovimiento keeps its starting value.
                    ReDim Preserve arrayNumMov(codAsiento)
                    arrayNumMov(codAsiento) = nummovimiento
                    ' The reader must be closed before the same command and connection run the
                    ' credit query. SqlClient allows only one open reader per connection unless
                    ' multiple active result sets are enabled.
                    dr.Close()

                Dim fechaCopia As String = ""


                'HABER
                sql1 = ""
                ' Credit batch for detail mode. The first cursor is keyed by FECHACOBRO,
                ' collection and form, and takes the client's account (CUENTACLIENTE) instead of
                ' the form's. The second cursor folds each collection into one row with the amount
                ' capped at the receipt. Forms of 600 and 500 on a receipt of 1000 sum to 1100, so
                ' 1000 is booked. Forms of 300 and 400 reach the second branch, which reduces to
                ' their sum, 700. The final SELECT rounds and sums per date and client account.
                If tipo_detalle = True Then
                    sql1 = " DECLARE @TABLA TABLE( " & vbCrLf & _
                    " IMPORTECOBRO NUMERIC(18,5), " & vbCrLf & _
                    " IMPORTERECIBO NUMERIC(18,5), " & vbCrLf & _
                    " COBROMENOSRECIBO NUMERIC(18,5), " & vbCrLf & _
                    " RECIBOMENOSCOBRO NUMERIC(18,5), " & vbCrLf & _
                    " SUMATODO NUMERIC(18,5), " & vbCrLf & _
                    " SUMATODOSINCHEQUE NUMERIC(18,5), " & vbCrLf & _
                    " SUMACHEQUE NUMERIC(18,5), " & vbCrLf & _
                    " CUENTAFORMA NUMERIC(25), " & vbCrLf & _
                    " CODCOBRANZA NUMERIC(18), " & vbCrLf & _
                    " NUMCOMPROBANTE CHAR(20), " & vbCrLf & _
                    " FECHACOBRO DATETIME, " & vbCrLf & _
                    " CODSUCURSAL NUMERIC(9), " & vbCrLf & _
                    " NUMSUCURSAL CHAR(5), " & vbCrLf & _
                    " CUENTACLIENTE NUMERIC(25)) " & vbCrLf & _
                    " DECLARE @IMPORTECOBRO NUMERIC(18,5) " & vbCrLf & _
                    " DECLARE @IMPORTERECIBO NUMERIC(18,5) " & vbCrLf & _
                    " DECLARE @COBROMENOSRECIBO NUMERIC(18,5) " & vbCrLf & _
                    " DECLARE @RECIBOMENOSCOBRO NUMERIC(18,5) " & vbCrLf & _
                    " DECLARE @SUMATODO NUMERIC(18,5) " & vbCrLf & _
                    " DECLARE @SUMATODOSINCHEQUE NUMERIC(18,5) " & vbCrLf & _
                    " DECLARE @SUMACHEQUE NUMERIC(18,5) " & vbCrLf & _
                    " DECLARE @CUENTAFORMA NUMERIC(25) " & vbCrLf & _
                    " DECLARE @CODCOBRANZA NUMERIC(18) " & vbCrLf & _
                    " DECLARE @NUMCOMPROBANTE CHAR(20) " & vbCrLf & _
                    " DECLARE @FECHACOBRO DATETIME " & vbCrLf & _
                    " DECLARE @CODSUCURSAL NUMERIC(9) " & vbCrLf & _
                    " DECLARE @NUMSUCURSAL CHAR(5) " & vbCrLf & _
                    " DECLARE @CUENTACLIENTE NUMERIC(25) " & vbCrLf & _
                    " DECLARE @TABLAPORFORMA TABLE( " & vbCrLf & _
                    " IMPORTECOBRO NUMERIC(18,5), " & vbCrLf & _
                    " IMPORTERECIBO NUMERIC(18,5), " & vbCrLf & _
                    " COBROMENOSRECIBO NUMERIC(18,5), " & vbCrLf & _
                    " RECIBOMENOSCOBRO NUMERIC(18,5), " & vbCrLf & _
                    " SUMATODO NUMERIC(18,5), " & vbCrLf & _
                    " SUMATODOSINCHEQUE NUMERIC(18,5), " & vbCrLf & _
                    " SUMACHEQUE NUMERIC(18,5), " & vbCrLf & _
                    " CUENTAFORMA NUMERIC(25), " & vbCrLf & _
                    " CODCOBRANZA NUMERIC(18), " & vbCrLf & _
                    " NUMCOMPROBANTE CHAR(20), " & vbCrLf & _
                    " FECHACOBRO DATETIME, " & vbCrLf & _
                    " CODSUCURSAL NUMERIC(9), " & vbCrLf & _
                    " NUMSUCURSAL CHAR(5), " & vbCrLf & _
                    " CUENTACLIENTE NUMERIC(25)) " & vbCrLf & _
                    " DECLARE CURSORHABER CURSOR STATIC FOR " & vbCrLf & _
                    " SELECT " & vbCrLf & _
                    " SUM(CO.IMPORTECOBRO * CO.COTIZACION1) AS IMPORTECOBRO, " & vbCrLf & _
                    " MAX(CO.IMPORTERECIBO *  CO.COTIZACION1MR) AS IMPORTERECIBO, " & vbCrLf & _
                    " SUM(CO.IMPORTECOBRO * CO.COTIZACION1) - MAX(CO.IMPORTERECIBO * CO.COTIZACION1MR) AS COBROMENOSRECIBO, " & vbCrLf & _
                    " MAX(CO.IMPORTERECIBO * CO.COTIZACION1MR ) - SUM(CO.IMPORTECOBRO * CO.COTIZACION1) AS RECIBOMENOSCOBRO, " & vbCrLf & _
                    " (SELECT SUM((B.IMPORTECOBRO * B.COTIZACION1)) FROM COBRANZAS B WHERE B.CODCOBRANZA = CO.CODCOBRANZA) AS SUMATODO, " & vbCrLf & _
                    " ISNULL((SELECT SUM((B.IMPORTECOBRO  * B.COTIZACION1)) FROM COBRANZAS B " & vbCrLf & _
                    " INNER JOIN TIPOFORMACOBRO TF ON B.CODFORCOBRO = TF.CODFORCOBRO " & vbCrLf & _
                    " WHERE NUMFORCOBRO <> 'CHE' AND B.CODCOBRANZA = CO.CODCOBRANZA ),0) AS SUMATODOSINCHEQUE, " & vbCrLf & _
                    " ISNULL((SELECT SUM((B.IMPORTECOBRO  * B.COTIZACION1)) FROM COBRANZAS B " & vbCrLf & _
                    " INNER JOIN TIPOFORMACOBRO TF ON B.CODFORCOBRO = TF.CODFORCOBRO " & vbCrLf & _
                    " WHERE NUMFORCOBRO = 'CHE' AND B.CODCOBRANZA = CO.CODCOBRANZA ),0) AS SUMACHEQUE, " & vbCrLf & _
                    " MAX(C.CODPLANCUENTA) AS CUENTAFORMA, MAX(CO.CODCOBRANZA) AS CODCOBRANZA, " & vbCrLf & _
                    " MAX(CO.NUMCOMPROBANTE) AS NUMCOMPROBANTE, CAST(MAX(CO.FECHACOBRO)  AS DATETIME) AS FECHACOBRO, " & vbCrLf & _
                    " MAX(CO.CODSUCURSAL) AS CODSUCURSAL, MAX(RTRIM(SU.NUMSUCURSAL)) AS NUMSUCURSAL, " & vbCrLf & _
                    " MAX(C.CODPLANCUENTA) AS CUENTACLIENTE " & vbCrLf & _
                    " FROM COBRANZAS CO, CLIENTES C, TIPOFORMACOBRO TC, SUCURSAL SU " & vbCrLf & _
                    " WHERE CO.CODFORCOBRO = TC.CODFORCOBRO " & vbCrLf & _
                    " AND CO.CODCLIENTE = C.CODCLIENTE " & vbCrLf & _
                    " AND C.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                    " AND TC.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                    " AND CO.CODCOMPROBANTE IS NOT NULL " & vbCrLf & _
                    " AND CO.NUMCOMPROBANTE IS NOT NULL " & vbCrLf & _
                    " AND CO.CODEMPRESA =   " & codEmpresa & " " & vbCrLf & _
                    " AND CO.CODSUCURSAL =  SU.CODSUCURSAL " & vbCrLf & _
                    " AND (SELECT COUNT(M.CODCOBRANZA) FROM MOVIASIENTOMOVI M WHERE M.CODCOBRANZA = CO.CODCOBRANZA) = 0  " & condiciones & " " & vbCrLf & _
                    " GROUP BY CO.FECHACOBRO, CO.CODCOBRANZA, CO.CODFORCOBRO " & vbCrLf & _
                    " ORDER BY FECHACOBRO, CODCOBRANZA, CO.CODFORCOBRO  " & vbCrLf & _
                    " OPEN CURSORHABER " & vbCrLf & _
                    " FETCH NEXT FROM CURSORHABER INTO @IMPORTECOBRO, @IMPORTERECIBO, @COBROMENOSRECIBO, " & vbCrLf & _
                    " @RECIBOMENOSCOBRO,@SUMATODO, @SUMATODOSINCHEQUE, @SUMACHEQUE, @CUENTAFORMA, " & vbCrLf & _
                    " @CODCOBRANZA,@NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTACLIENTE " & vbCrLf & _
                    " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
                    " BEGIN " & vbCrLf & _
                    " INSERT @TABLAPORFORMA (IMPORTECOBRO, IMPORTERECIBO, COBROMENOSRECIBO, " & vbCrLf & _
                    " RECIBOMENOSCOBRO, SUMATODO, SUMATODOSINCHEQUE, SUMACHEQUE, CUENTAFORMA, " & vbCrLf & _
                    " CODCOBRANZA, NUMCOMPROBANTE, FECHACOBRO, CODSUCURSAL, NUMSUCURSAL, CUENTACLIENTE ) " & vbCrLf & _
                    " VALUES(@IMPORTECOBRO, @IMPORTERECIBO, @COBROMENOSRECIBO, " & vbCrLf & _
                    " @RECIBOMENOSCOBRO, @SUMATODO, @SUMATODOSINCHEQUE, @SUMACHEQUE, @CUENTAFORMA, " & vbCrLf & _
                    " @CODCOBRANZA,@NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTACLIENTE) " & vbCrLf & _
                    " FETCH NEXT FROM CURSORHABER INTO @IMPORTECOBRO, @IMPORTERECIBO, @COBROMENOSRECIBO, " & vbCrLf & _
                    " @RECIBOMENOSCOBRO, @SUMATODO, @SUMATODOSINCHEQUE, @SUMACHEQUE, @CUENTAFORMA, " & vbCrLf & _
                    " @CODCOBRANZA,@NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTACLIENTE " & vbCrLf & _
                    " END " & vbCrLf & _
                    " CLOSE CURSORHABER " & vbCrLf & _
                    " DEALLOCATE CURSORHABER " & vbCrLf & _
                    " /* */ " & vbCrLf & _
                    " DECLARE CURSORHABERFECHA CURSOR STATIC FOR " & vbCrLf & _
                    " SELECT " & vbCrLf & _
                    " CASE WHEN SUM(IMPORTECOBRO) > MAX(IMPORTERECIBO) " & vbCrLf & _
                    " THEN MAX(IMPORTERECIBO) " & vbCrLf & _
                    " WHEN SUM(IMPORTERECIBO) > MAX(IMPORTECOBRO) " & vbCrLf & _
                    " THEN MAX(IMPORTERECIBO) -  (MAX(IMPORTERECIBO) - SUM(IMPORTECOBRO)) " & vbCrLf & _
                    " ELSE MAX(IMPORTERECIBO) END AS IMPORTECOBRO, MAX(IMPORTERECIBO), MAX(COBROMENOSRECIBO), " & vbCrLf & _
                    " MAX(RECIBOMENOSCOBRO), MAX(SUMATODO), MAX(SUMATODOSINCHEQUE), MAX(SUMACHEQUE), MAX(CUENTAFORMA), " & vbCrLf & _
                    " MAX(CODCOBRANZA), MAX(NUMCOMPROBANTE), MAX(FECHACOBRO), MAX(CODSUCURSAL), MAX(NUMSUCURSAL), MAX(CUENTACLIENTE) " & vbCrLf & _
                    " FROM @TABLAPORFORMA " & vbCrLf & _
                    " GROUP BY CODCOBRANZA " & vbCrLf & _
                    " OPEN CURSORHABERFECHA " & vbCrLf & _
                    " FETCH NEXT FROM CURSORHABERFECHA INTO @IMPORTECOBRO, @IMPORTERECIBO, @COBROMENOSRECIBO, " & vbCrLf & _
                    " @RECIBOMENOSCOBRO,@SUMATODO, @SUMATODOSINCHEQUE, @SUMACHEQUE, @CUENTAFORMA, " & vbCrLf & _
                    " @CODCOBRANZA,@NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTACLIENTE " & vbCrLf & _
                    " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
                    " BEGIN " & vbCrLf & _
                    " INSERT @TABLA (IMPORTECOBRO, IMPORTERECIBO, COBROMENOSRECIBO, " & vbCrLf & _
                    " RECIBOMENOSCOBRO, SUMATODO, SUMATODOSINCHEQUE, SUMACHEQUE, CUENTAFORMA, " & vbCrLf & _
                    " CODCOBRANZA, NUMCOMPROBANTE, FECHACOBRO, CODSUCURSAL, NUMSUCURSAL, CUENTACLIENTE  ) " & vbCrLf & _
                    " VALUES(@IMPORTECOBRO, @IMPORTERECIBO, @COBROMENOSRECIBO, " & vbCrLf & _
                    " @RECIBOMENOSCOBRO, @SUMATODO, @SUMATODOSINCHEQUE, @SUMACHEQUE, @CUENTAFORMA, " & vbCrLf & _
                    " @CODCOBRANZA,@NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTACLIENTE  ) " & vbCrLf & _
                    " FETCH NEXT FROM CURSORHABERFECHA INTO @IMPORTECOBRO, @IMPORTERECIBO, @COBROMENOSRECIBO, " & vbCrLf & _
                    " @RECIBOMENOSCOBRO, @SUMATODO, @SUMATODOSINCHEQUE, @SUMACHEQUE, @CUENTAFORMA, " & vbCrLf & _
                    " @CODCOBRANZA,@NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTACLIENTE " & vbCrLf & _
                    " END " & vbCrLf & _
                    " CLOSE CURSORHABERFECHA " & vbCrLf & _
                    " DEALLOCATE CURSORHABERFECHA " & vbCrLf & _
                    " SELECT  SUM(ROUND(IMPORTECOBRO,0)) AS IMPORTEREALHABER, SUM(IMPORTERECIBO) AS IMPORTERECIBO, SUM(COBROMENOSRECIBO) AS COBROMENOSRECIBO, " & vbCrLf & _
                    " SUM(RECIBOMENOSCOBRO) AS RECIBOMENOSCOBRO, SUM(SUMATODO) AS SUMATODO, SUM(SUMATODOSINCHEQUE) AS SUMATODOSINCHEQUE, SUM(SUMACHEQUE) AS SUMACHEQUE, MAX(CUENTAFORMA) AS CUENTAFORMA, " & vbCrLf & _
                    " MAX(CODCOBRANZA) AS CODCOBRANZA, MAX(NUMCOMPROBANTE) AS MAXCOMPROBANTE, FECHACOBRO AS FECHACOBRO, MAX(CODSUCURSAL) AS CODSUCURSAL, MAX(NUMSUCURSAL) AS NUMSUCURSAL, CUENTACLIENTE AS CUENTAHABER " & vbCrLf & _
                    " FROM @TABLA GROUP BY FECHACOBRO, CUENTACLIENTE ORDER BY FECHACOBRO, CUENTAHABER "
                Else
                    ' Summary variant of the credit batch. The per-collection folding is the same;
                    ' the final SELECT then groups by CODSUCURSAL and client account, ordered by
                    ' sucursal, and exposes the account as CUENTAHABER. The credit loop reads
                    ' IMPORTEREALHABER, CUENTAHABER, CODSUCURSAL and NUMSUCURSAL by these names.
                    sql1 = " DECLARE @TABLA TABLE( " & vbCrLf & _
                    " IMPORTECOBRO NUMERIC(18,5), " & vbCrLf & _
                    " IMPORTERECIBO NUMERIC(18,5), " & vbCrLf & _
                    " COBROMENOSRECIBO NUMERIC(18,5), " & vbCrLf & _
                    " RECIBOMENOSCOBRO NUMERIC(18,5), " & vbCrLf & _
                    " SUMATODO NUMERIC(18,5), " & vbCrLf & _
                    " SUMATODOSINCHEQUE NUMERIC(18,5), " & vbCrLf & _
                    " SUMACHEQUE NUMERIC(18,5), " & vbCrLf & _
                    " CUENTAFORMA NUMERIC(25), " & vbCrLf & _
                    " CODCOBRANZA NUMERIC(18), " & vbCrLf & _
                    " NUMCOMPROBANTE CHAR(20), " & vbCrLf & _
                    " FECHACOBRO DATETIME, " & vbCrLf & _
                    " CODSUCURSAL NUMERIC(9), " & vbCrLf & _
                    " NUMSUCURSAL CHAR(5), " & vbCrLf & _
                    " CUENTACLIENTE NUMERIC(25)) " & vbCrLf & _
                    " DECLARE @IMPORTECOBRO NUMERIC(18,5) " & vbCrLf & _
                    " DECLARE @IMPORTERECIBO NUMERIC(18,5) " & vbCrLf & _
                    " DECLARE @COBROMENOSRECIBO NUMERIC(18,5) " & vbCrLf & _
                    " DECLARE @RECIBOMENOSCOBRO NUMERIC(18,5) " & vbCrLf & _
                    " DECLARE @SUMATODO NUMERIC(18,5) " & vbCrLf & _
                    " DECLARE @SUMATODOSINCHEQUE NUMERIC(18,5) " & vbCrLf & _
                    " DECLARE @SUMACHEQUE NUMERIC(18,5) " & vbCrLf & _
                    " DECLARE @CUENTAFORMA NUMERIC(25) " & vbCrLf & _
                    " DECLARE @CODCOBRANZA NUMERIC(18) " & vbCrLf & _
                    " DECLARE @NUMCOMPROBANTE CHAR(20) " & vbCrLf & _
                    " DECLARE @FECHACOBRO DATETIME " & vbCrLf & _
                    " DECLARE @CODSUCURSAL NUMERIC(9) " & vbCrLf & _
                    " DECLARE @NUMSUCURSAL CHAR(5) " & vbCrLf & _
                    " DECLARE @CUENTACLIENTE NUMERIC(25) " & vbCrLf & _
                    " DECLARE @TABLAPORFORMA TABLE( " & vbCrLf & _
                    " IMPORTECOBRO NUMERIC(18,5), " & vbCrLf & _
                    " IMPORTERECIBO NUMERIC(18,5), " & vbCrLf & _
                    " COBROMENOSRECIBO NUMERIC(18,5), " & vbCrLf & _
                    " RECIBOMENOSCOBRO NUMERIC(18,5), " & vbCrLf & _
                    " SUMATODO NUMERIC(18,5), " & vbCrLf & _
                    " SUMATODOSINCHEQUE NUMERIC(18,5), " & vbCrLf & _
                    " SUMACHEQUE NUMERIC(18,5), " & vbCrLf & _
                    " CUENTAFORMA NUMERIC(25), " & vbCrLf & _
                    " CODCOBRANZA NUMERIC(18), " & vbCrLf & _
                    " NUMCOMPROBANTE CHAR(20), " & vbCrLf & _
                    " FECHACOBRO DATETIME, " & vbCrLf & _
                    " CODSUCURSAL NUMERIC(9), " & vbCrLf & _
                    " NUMSUCURSAL CHAR(5), " & vbCrLf & _
                    " CUENTACLIENTE NUMERIC(25)) " & vbCrLf & _
                    " DECLARE CURSORHABER CURSOR STATIC FOR " & vbCrLf & _
                    " SELECT " & vbCrLf & _
                    " SUM(CO.IMPORTECOBRO * CO.COTIZACION1) AS IMPORTECOBRO, " & vbCrLf & _
                    " MAX(CO.IMPORTERECIBO *  CO.COTIZACION1MR) AS IMPORTERECIBO, " & vbCrLf & _
                    " SUM(CO.IMPORTECOBRO * CO.COTIZACION1) - MAX(CO.IMPORTERECIBO * CO.COTIZACION1MR) AS COBROMENOSRECIBO, " & vbCrLf & _
                    " MAX(CO.IMPORTERECIBO * CO.COTIZACION1MR ) - SUM(CO.IMPORTECOBRO * CO.COTIZACION1) AS RECIBOMENOSCOBRO, " & vbCrLf & _
                    " (SELECT SUM((B.IMPORTECOBRO * B.COTIZACION1)) FROM COBRANZAS B WHERE B.CODCOBRANZA = CO.CODCOBRANZA) AS SUMATODO, " & vbCrLf & _
                    " ISNULL((SELECT SUM((B.IMPORTECOBRO  * B.COTIZACION1)) FROM COBRANZAS B " & vbCrLf & _
                    " INNER JOIN TIPOFORMACOBRO TF ON B.CODFORCOBRO = TF.CODFORCOBRO " & vbCrLf & _
                    " WHERE NUMFORCOBRO <> 'CHE' AND B.CODCOBRANZA = CO.CODCOBRANZA ),0) AS SUMATODOSINCHEQUE, " & vbCrLf & _
                    " ISNULL((SELECT SUM((B.IMPORTECOBRO  * B.COTIZACION1)) FROM COBRANZAS B " & vbCrLf & _
                    " INNER JOIN TIPOFORMACOBRO TF ON B.CODFORCOBRO = TF.CODFORCOBRO " & vbCrLf & _
                    " WHERE NUMFORCOBRO = 'CHE' AND B.CODCOBRANZA = CO.CODCOBRANZA ),0) AS SUMACHEQUE, " & vbCrLf & _
                    " MAX(C.CODPLANCUENTA) AS CUENTAFORMA, MAX(CO.CODCOBRANZA) AS CODCOBRANZA, " & vbCrLf & _
                    " MAX(CO.NUMCOMPROBANTE) AS NUMCOMPROBANTE, MAX(CO.FECHACOBRO) AS FECHACOBRO, " & vbCrLf & _
                    " MAX(CO.CODSUCURSAL) AS CODSUCURSAL, MAX(RTRIM(SU.NUMSUCURSAL)) AS NUMSUCURSAL, " & vbCrLf & _
                    " MAX(C.CODPLANCUENTA) AS CUENTACLIENTE " & vbCrLf & _
                    " FROM COBRANZAS CO, CLIENTES C, TIPOFORMACOBRO TC, SUCURSAL SU " & vbCrLf & _
                    " WHERE CO.CODFORCOBRO = TC.CODFORCOBRO " & vbCrLf & _
                    " AND CO.CODCLIENTE = C.CODCLIENTE " & vbCrLf & _
                    " AND C.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                    " AND TC.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                    " AND CO.CODCOMPROBANTE IS NOT NULL " & vbCrLf & _
                    " AND CO.NUMCOMPROBANTE IS NOT NULL " & vbCrLf & _
                    " AND CO.CODEMPRESA =  " & codEmpresa & "  " & vbCrLf & _
                    " AND CO.CODSUCURSAL =  SU.CODSUCURSAL " & vbCrLf & _
                    " AND (SELECT COUNT(M.CODCOBRANZA) FROM MOVIASIENTOMOVI M WHERE M.CODCOBRANZA = CO.CODCOBRANZA) = 0  " & condiciones & " " & vbCrLf & _
                    " GROUP BY CO.FECHACOBRO, CO.CODCOBRANZA, CO.CODFORCOBRO " & vbCrLf & _
                    " ORDER BY CO.FECHACOBRO, CO.CODCOBRANZA, CO.CODFORCOBRO " & vbCrLf & _
                    " OPEN CURSORHABER " & vbCrLf & _
                    " FETCH NEXT FROM CURSORHABER INTO @IMPORTECOBRO, @IMPORTERECIBO, @COBROMENOSRECIBO, " & vbCrLf & _
                    " @RECIBOMENOSCOBRO,@SUMATODO, @SUMATODOSINCHEQUE, @SUMACHEQUE, @CUENTAFORMA, " & vbCrLf & _
                    " @CODCOBRANZA,@NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTACLIENTE " & vbCrLf & _
                    " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
                    " BEGIN " & vbCrLf & _
                    " INSERT @TABLAPORFORMA (IMPORTECOBRO, IMPORTERECIBO, COBROMENOSRECIBO, " & vbCrLf & _
                    " RECIBOMENOSCOBRO, SUMATODO, SUMATODOSINCHEQUE, SUMACHEQUE, CUENTAFORMA, " & vbCrLf & _
                    " CODCOBRANZA, NUMCOMPROBANTE, FECHACOBRO, CODSUCURSAL, NUMSUCURSAL, CUENTACLIENTE ) " & vbCrLf & _
                    " VALUES(@IMPORTECOBRO, @IMPORTERECIBO, @COBROMENOSRECIBO, " & vbCrLf & _
                    " @RECIBOMENOSCOBRO, @SUMATODO, @SUMATODOSINCHEQUE, @SUMACHEQUE, @CUENTAFORMA, " & vbCrLf & _
                    " @CODCOBRANZA,@NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTACLIENTE) " & vbCrLf & _
                    " FETCH NEXT FROM CURSORHABER INTO @IMPORTECOBRO, @IMPORTERECIBO, @COBROMENOSRECIBO, " & vbCrLf & _
                    " @RECIBOMENOSCOBRO, @SUMATODO, @SUMATODOSINCHEQUE, @SUMACHEQUE, @CUENTAFORMA, " & vbCrLf & _
                    " @CODCOBRANZA,@NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTACLIENTE " & vbCrLf & _
                    " END " & vbCrLf & _
                    " CLOSE CURSORHABER " & vbCrLf & _
                    " DEALLOCATE CURSORHABER " & vbCrLf & _
                    " /* */ " & vbCrLf & _
                    " DECLARE CURSORHABERSUCURSAL CURSOR STATIC FOR " & vbCrLf & _
                    " SELECT " & vbCrLf & _
                    " CASE WHEN SUM(IMPORTECOBRO) > MAX(IMPORTERECIBO) " & vbCrLf & _
                    " THEN MAX(IMPORTERECIBO) " & vbCrLf & _
                    " WHEN SUM(IMPORTERECIBO) > MAX(IMPORTECOBRO) " & vbCrLf & _
                    " THEN MAX(IMPORTERECIBO) -  (MAX(IMPORTERECIBO) - SUM(IMPORTECOBRO)) " & vbCrLf & _
                    " ELSE MAX(IMPORTERECIBO) END AS IMPORTECOBRO, MAX(IMPORTERECIBO), MAX(COBROMENOSRECIBO), " & vbCrLf & _
                    " MAX(RECIBOMENOSCOBRO), MAX(SUMATODO), MAX(SUMATODOSINCHEQUE), MAX(SUMACHEQUE), MAX(CUENTAFORMA), " & vbCrLf & _
                    " MAX(CODCOBRANZA), MAX(NUMCOMPROBANTE), MAX(FECHACOBRO), MAX(CODSUCURSAL), MAX(NUMSUCURSAL), MAX(CUENTACLIENTE) " & vbCrLf & _
                    " FROM @TABLAPORFORMA " & vbCrLf & _
                    " GROUP BY CODCOBRANZA " & vbCrLf & _
                    " ORDER BY CODCOBRANZA " & vbCrLf & _
                    " OPEN CURSORHABERSUCURSAL " & vbCrLf & _
                    " FETCH NEXT FROM CURSORHABERSUCURSAL INTO @IMPORTECOBRO, @IMPORTERECIBO, @COBROMENOSRECIBO, " & vbCrLf & _
                    " @RECIBOMENOSCOBRO,@SUMATODO, @SUMATODOSINCHEQUE, @SUMACHEQUE, @CUENTAFORMA, " & vbCrLf & _
                    " @CODCOBRANZA,@NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTACLIENTE " & vbCrLf & _
                    " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
                    " BEGIN " & vbCrLf & _
                    " INSERT @TABLA (IMPORTECOBRO, IMPORTERECIBO, COBROMENOSRECIBO, " & vbCrLf & _
                    " RECIBOMENOSCOBRO, SUMATODO, SUMATODOSINCHEQUE, SUMACHEQUE, CUENTAFORMA, " & vbCrLf & _
                    " CODCOBRANZA, NUMCOMPROBANTE, FECHACOBRO, CODSUCURSAL, NUMSUCURSAL, CUENTACLIENTE  ) " & vbCrLf & _
                    " VALUES(@IMPORTECOBRO, @IMPORTERECIBO, @COBROMENOSRECIBO, " & vbCrLf & _
                    " @RECIBOMENOSCOBRO, @SUMATODO, @SUMATODOSINCHEQUE, @SUMACHEQUE, @CUENTAFORMA, " & vbCrLf & _
                    " @CODCOBRANZA,@NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTACLIENTE  ) " & vbCrLf & _
                    " FETCH NEXT FROM CURSORHABERSUCURSAL INTO @IMPORTECOBRO, @IMPORTERECIBO, @COBROMENOSRECIBO, " & vbCrLf & _
                    " @RECIBOMENOSCOBRO, @SUMATODO, @SUMATODOSINCHEQUE, @SUMACHEQUE, @CUENTAFORMA, " & vbCrLf & _
                    " @CODCOBRANZA,@NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTACLIENTE " & vbCrLf & _
                    " END " & vbCrLf & _
                    " CLOSE CURSORHABERSUCURSAL " & vbCrLf & _
                    " DEALLOCATE CURSORHABERSUCURSAL " & vbCrLf & _
                    " SELECT  SUM(ROUND(IMPORTECOBRO,0)) AS IMPORTEREALHABER, SUM(IMPORTERECIBO) AS IMPORTERECIBO, SUM(COBROMENOSRECIBO) AS COBROMENOSRECIBO,  " & vbCrLf & _
                    " SUM(RECIBOMENOSCOBRO) AS RECIBOMENOSCOBRO, SUM(SUMATODO) AS SUMATODO, SUM(SUMATODOSINCHEQUE) AS SUMATODOSINCHEQUE, SUM(SUMACHEQUE) AS SUMACHEQUE, MAX(CUENTAFORMA) AS CUENTAFORMA, " & vbCrLf & _
                    " MAX(CODCOBRANZA) AS CODCOBRANZA, MAX(NUMCOMPROBANTE) AS NUMCOMPROBANTE, MAX(FECHACOBRO) AS FECHACOBRO, CODSUCURSAL AS CODSUCURSAL, MAX(NUMSUCURSAL) AS NUMSUCURSAL, CUENTACLIENTE  AS CUENTAHABER " & vbCrLf & _
                    " FROM @TABLA GROUP BY CODSUCURSAL, CUENTACLIENTE  ORDER BY CODSUCURSAL, CUENTAHABER  "
                    End If

                    cmd.Connection = cnn
                    cmd.CommandText = sql1
                    ' Runs on the same connection and command as the debit query, which works only
                    ' because that reader was closed first.
                    dr = cmd.ExecuteReader()

                    Dim K As Integer = 1
                    While dr.Read()
                    If tipo_detalle = True Then
                        ' The comment is built exactly like the debit one, so both sides of an
                        ' asiento carry the same text.
                        comentarioD = "Cobros a Clientes del " & dr("FECHACOBRO")
                    Else
                        comentarioD = "Cobros a Clientes " & fechaDesde & " al " & fechaHasta & " Suc. " & dr("NUMSUCURSAL")
                    End If


                    'para el haber

                        If tipo_detalle = True Then
                            ' Credit amount converted with the same dot/comma rule as the debit
                            ' amount and the rates.
                            importeHaber = dr("IMPORTEREALHABER")
                            importeHaber = importeHaber.Replace(".", "")
                            importeHaber = importeHaber.Replace(",", ".")
                            ' Client account from CUENTAHABER, the client's plan account grouped
                            ' in the final SELECT.
                            cuentaH = dr("CUENTAHABER")
                            ' The first credit row goes back to the run's first asiento and is
                            ' numbered after that asiento's last debit line, read from
                            ' arrayNumMov. In the example above, the first credit line of asiento
                            ' 100 gets number 3.
                            If K = 1 Then
                                fechaHaber = dr("FECHACOBRO")
                                codAsiento = codAsientoIni
                            nummovimiento = arrayNumMov(codAsiento) + 1
                            Else
                                ' A date change moves to the next asiento code and again continues
                                ' after its debit lines. The credit result must therefore yield
                                ' the same ordered sequence of dates as the debit result, because
                                ' codAsiento is advanced by one rather than looked up by date.
                                If fechaHaber <> dr("FECHACOBRO") Then
                                    fechaHaber = dr("FECHACOBRO")
                                    codAsiento = codAsiento + 1
                                nummovimiento = arrayNumMov(codAsiento) + 1
                                Else
                                    ' Same date: another credit line in the same asiento.
                                    nummovimiento = nummovimiento + 1
                                End If
                            End If
                            ' Credit lines are appended after all debit lines in the same batch,
                            ' with the amount in IMPORTEHABER and 0 in IMPORTEDEBE. This walk
                            ' writes no headers.
                            sql = sql & "INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, " & vbCrLf & _
                            "COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf & _
                            "VALUES(" & nummovimiento & ", " & codAsiento & ", " & cuentaH & ", " & vbCrLf & _
                            "'" & comentarioD.Replace("'", "''") & "' , 0, " & importeHaber & ") " & vbCrLf
                        Else
                            ' Summary credit amount, converted like every other amount in this
                            ' method.
                            importeHaber = dr("IMPORTEREALHABER")
                            importeHaber = importeHaber.Replace(".", "")
                            importeHaber = importeHaber.Replace(",", ".")
                            cuentaH = dr("CUENTAHABER")
                            ' Summary mode follows the same pattern with the sucursal as key,
                            ' restarting at codAsientoIni.
                            If K = 1 Then
                                codSucHaber = dr("CODSUCURSAL")
                                codAsiento = codAsientoIni
                            ' Numbering continues after the debit lines stored for the first
                            ' summary asiento.
                            nummovimiento = arrayNumMov(codAsiento) + 1
                            Else
                                If codSucHaber <> dr("CODSUCURSAL") Then
                                    codSucHaber = dr("CODSUCURSAL")
                                    codAsiento = codAsiento + 1
                                ' A new sucursal maps to the next asiento code, so the credit
                                ' result must list sucursales in the same order as the debit
                                ' result.
                                nummovimiento = arrayNumMov(codAsiento) + 1
                                Else
                                    nummovimiento = nummovimiento + 1
                                End If
                            End If
                            ' Summary credit line in the current asiento: amount on the credit
                            ' side, zero on the debit side.
                            sql = sql & "INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, " & vbCrLf & _
                            "COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf & _
                            "VALUES(" & nummovimiento & ", " & codAsiento & ", " & cuentaH & ", " & vbCrLf & _
                            "'" & comentarioD.Replace("'", "''") & "' , 0, " & importeHaber & ") " & vbCrLf
                        End If

                    ' Only the first-row test reads K.
                    K = K + 1
                    End While

                    ' The link block is appended only when something was generated. It walks the
                    ' pending collections by date and increments @CODASIENTOINI on each date
                    ' change, mirroring the client loop, so each collection is tied to the asiento
                    ' built for its date. The STATIC cursor snapshots its rows at OPEN, so the
                    ' MOVIASIENTOMOVI inserts made inside the loop do not change what it iterates.
                    ' Once committed, those rows make the COUNT(...) = 0 filter skip these
                    ' collections in later runs.
                    If tipo_detalle = True And sql <> "" Then
                        sql = sql & " DECLARE @CODASIENTO NUMERIC(25) " & vbCrLf & _
                        " DECLARE @CODCOBRANZA NUMERIC(18) " & vbCrLf & _
                        " DECLARE @FECHACOBRO DATETIME " & vbCrLf & _
                        " DECLARE @FECHA DATETIME " & vbCrLf & _
                        " DECLARE @ORDENFECHA DATETIME " & vbCrLf & _
                        " DECLARE @AUX INT " & vbCrLf & _
                        " DECLARE @CODASIENTOINI NUMERIC(25) " & vbCrLf & _
                        " SET @CODASIENTOINI = " & codAsientoIni & "  " & vbCrLf & _
                        " SET @AUX = 0 " & vbCrLf & _
                        " DECLARE CURSORMOVIASIENTOMOVI CURSOR STATIC FOR " & vbCrLf & _
                        " SELECT MAX(CO.CODCOBRANZA) AS CODCOBRANZA, MAX(CO.FECHACOBRO) AS FECHACOBRO, " & vbCrLf & _
                        " CAST(MAX(CO.FECHACOBRO) AS DATETIME) AS ORDENFECHA " & vbCrLf & _
                        " FROM COBRANZAS CO, CLIENTES C,  TIPOFORMACOBRO TC, SUCURSAL SU " & vbCrLf & _
                        " WHERE CO.CODFORCOBRO = TC.CODFORCOBRO " & vbCrLf & _
                        " AND CO.CODCLIENTE = C.CODCLIENTE " & vbCrLf & _
                        " AND CO.CODCOMPROBANTE IS NOT NULL " & vbCrLf & _
                        " AND CO.NUMCOMPROBANTE IS NOT NULL " & vbCrLf & _
                        " AND CO.CODEMPRESA =     " & codEmpresa & " " & vbCrLf & _
                        " AND CO.CODSUCURSAL = SU.CODSUCURSAL " & vbCrLf & _
                        " AND C.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                        " AND TC.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                        " AND (SELECT COUNT(M.CODCOBRANZA) FROM MOVIASIENTOMOVI M WHERE M.CODCOBRANZA = CO.CODCOBRANZA) = 0  " & condiciones & " " & vbCrLf & _
                        " GROUP BY CO.CODCOBRANZA " & vbCrLf & _
                        " ORDER BY ORDENFECHA " & vbCrLf & _
                        " OPEN CURSORMOVIASIENTOMOVI " & vbCrLf & _
                        " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODCOBRANZA, @FECHACOBRO, @ORDENFECHA " & vbCrLf & _
                        " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
                        " BEGIN " & vbCrLf & _
                        " IF @AUX = 0 " & vbCrLf & _
                        " BEGIN " & vbCrLf & _
                        " SET @FECHA = @FECHACOBRO " & vbCrLf & _
                        " SET @AUX = 1 " & vbCrLf & _
                        " END " & vbCrLf & _
                        " IF @FECHA <> @FECHACOBRO " & vbCrLf & _
                        " BEGIN " & vbCrLf & _
                        " SET @CODASIENTOINI = @CODASIENTOINI + 1 " & vbCrLf & _
                        " SET @FECHA = @FECHACOBRO " & vbCrLf & _
                        " END " & vbCrLf & _
                        " /*MOVIASIENTOMOVI*/ " & vbCrLf & _
                        " INSERT INTO MOVIASIENTOMOVI(CODCOBRANZA, CODASIENTO) " & vbCrLf & _
                        " VALUES (@CODCOBRANZA, @CODASIENTOINI) " & vbCrLf & _
                        " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODCOBRANZA, @FECHACOBRO, @ORDENFECHA " & vbCrLf & _
                        " END " & vbCrLf & _
                        " CLOSE CURSORMOVIASIENTOMOVI " & vbCrLf & _
                        " DEALLOCATE CURSORMOVIASIENTOMOVI "
                    ElseIf tipo_detalle = False And sql <> "" Then
                    ' Summary link block: the same walk keyed by sucursal and ordered by
                    ' CODSUCURSAL, starting at codAsientoIni. The n-th distinct sucursal links to
                    ' codAsientoIni + n - 1. Example: collections in sucursales 2, 2 and 5 link to
                    ' 100, 100 and 101.
                    sql = sql & " DECLARE @CODASIENTO NUMERIC(25) " & vbCrLf & _
                        " DECLARE @CODCOBRANZA NUMERIC(18) " & vbCrLf & _
                        " DECLARE @CODSUCURSAL NUMERIC(9) " & vbCrLf & _
                        " DECLARE @SUCURSAL NUMERIC(9) " & vbCrLf & _
                        " DECLARE @AUX INT " & vbCrLf & _
                        " DECLARE @CODASIENTOINI NUMERIC(25) " & vbCrLf & _
                        " SET @CODASIENTOINI = " & codAsientoIni & " " & vbCrLf & _
                        " SET @AUX = 0 " & vbCrLf & _
                        " DECLARE CURSORMOVIASIENTOMOVI CURSOR STATIC FOR " & vbCrLf & _
                        " SELECT CO.CODCOBRANZA AS CODCOBRANZA, MAX(CO.CODSUCURSAL) AS CODSUCURSAL " & vbCrLf & _
                        " FROM COBRANZAS CO, CLIENTES C,  TIPOFORMACOBRO TC, SUCURSAL SU " & vbCrLf & _
                        " WHERE  CO.CODFORCOBRO = TC.CODFORCOBRO " & vbCrLf & _
                        " AND CO.CODCLIENTE = C.CODCLIENTE " & vbCrLf & _
                        " AND CO.CODCOMPROBANTE IS NOT NULL " & vbCrLf & _
                        " AND CO.NUMCOMPROBANTE IS NOT NULL " & vbCrLf & _
                        " AND CO.CODEMPRESA =   " & codEmpresa & " " & vbCrLf & _
                        " AND CO.CODSUCURSAL = SU.CODSUCURSAL " & vbCrLf & _
                        " AND C.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                        " AND TC.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                        " AND (SELECT COUNT(M.CODCOBRANZA) FROM MOVIASIENTOMOVI M WHERE M.CODCOBRANZA = CO.CODCOBRANZA) = 0  " & condiciones & " " & vbCrLf & _
                        " GROUP BY CO.CODCOBRANZA " & vbCrLf & _
                        " ORDER BY CODSUCURSAL " & vbCrLf & _
                        " OPEN CURSORMOVIASIENTOMOVI " & vbCrLf & _
                        " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODCOBRANZA, @CODSUCURSAL " & vbCrLf & _
                        " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
                        " BEGIN " & vbCrLf & _
                        " IF @AUX = 0 " & vbCrLf & _
                        " BEGIN " & vbCrLf & _
                        " SET @SUCURSAL = @CODSUCURSAL " & vbCrLf & _
                        " SET @AUX = 1 " & vbCrLf & _
                        " END " & vbCrLf & _
                        " IF @SUCURSAL <> @CODSUCURSAL " & vbCrLf & _
                        " BEGIN " & vbCrLf & _
                        " SET @CODASIENTOINI = @CODASIENTOINI + 1 " & vbCrLf & _
                        " SET @SUCURSAL = @CODSUCURSAL " & vbCrLf & _
                        " END " & vbCrLf & _
                        " /*MOVIASIENTOMOVI*/ " & vbCrLf & _
                        " INSERT INTO MOVIASIENTOMOVI(CODCOBRANZA, CODASIENTO) " & vbCrLf & _
                        " VALUES (@CODCOBRANZA, @CODASIENTOINI) " & vbCrLf & _
                        " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODCOBRANZA, @CODSUCURSAL " & vbCrLf & _
                        " END " & vbCrLf & _
                        " CLOSE CURSORMOVIASIENTOMOVI " & vbCrLf & _
                        " DEALLOCATE CURSORMOVIASIENTOMOVI "
                    End If

                    ' Neither walk produced a statement, so there is nothing to post. Finally
                    ' still closes both connections before this message is returned.
                    If sql = "" Then
                        Return "No existen comprobantes para la integración!"
                    End If

                Catch ex As Exception
                    ' Any failure in the read phase is shown and reported, for example a missing
                    ' rate row or a wrong column name. The Return skips the write phase, so
                    ' nothing is posted.
                    MsgBox(ex.ToString)
                    Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                Finally
                    ser.Cerrar(cnn)
                    ser.Cerrar(cnn1)
                End Try

                ' Write phase: the whole batch (headers, debit lines, credit lines and link rows)
                ' runs as one command in one transaction, so it is committed or rolled back as a
                ' unit.
                Try
                    myTrans = Nothing
                    ser = New BD.ABD
                    cnn = New SqlClient.SqlConnection
                    cnn = ser.Abrir()

                    ' Snapshot isolation works only when the database allows it; otherwise the
                    ' command fails and the Catch path rolls back and returns the error text. The
                    ' transaction name given here is reused in the rollback.
                    myTrans = cnn.BeginTransaction(IsolationLevel.Snapshot, "IntegracionContableCobranzas")
                    cmd.Connection = cnn
                    cmd.Transaction = myTrans
                    cmd.CommandText = sql
                    ' Executes every accumulated statement in a single round trip. Any failing
                    ' statement raises here, before Commit.
                    cmd.ExecuteNonQuery()
                    ' Commit is reached only after the batch ran without error.
                    myTrans.Commit()
                Catch ex As Exception
                    MsgBox(ex.ToString)
                    Try
                        ' Rolls back only when a transaction exists and is still attached to a
                        ' connection. After some server errors SQL Server has already ended the
                        ' transaction, and its Connection is then Nothing.
                        If Not myTrans Is Nothing AndAlso Not myTrans.Connection Is Nothing Then
                            myTrans.Rollback("IntegracionContableCobranzas")
                        End If
                    Catch ex1 As SqlClient.SqlException
                        ' If the rollback itself fails while the connection is still set, that
                        ' error is shown and the error text returned. Otherwise control falls
                        ' through to the Return below.
                        If Not myTrans.Connection Is Nothing Then
                            MsgBox(ex1.ToString)
                            Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                        End If
                    Finally

                    End Try
                    ' Reached after a failed write whose rollback succeeded or was skipped. The
                    ' caller gets the same text as for a read-phase failure.
                    Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                Finally
                    ' Closes the write connection on every path, including both Returns in the
                    ' Catch.
                    ser.Cerrar(cnn)
                End Try
                ' Reached only after a commit, because every Catch path above returns first.
                Return "El proceso de integración ha culminado satisfactoriamente!"

        End Function

End Class
End Namespace
