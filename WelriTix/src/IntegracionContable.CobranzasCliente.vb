Imports System.Data.SqlClient
Imports System.Math
Imports BD
Imports Funcion

Namespace WelriTix
Partial Public Class IntegracionContable

#Region "COBRANZAS_CLIENTE"

    ''' <summary>
    ''' Builds one T-SQL batch that posts pending customer collections to the ledger, then runs it
    ''' in a single transaction. The first read pass over the debit query emits one MOVIASIENTO
    ''' header per collection date (tipo_detalle True) or per branch (False), plus a MOVIASIENTODET
    ''' debit line for each payment-form account. The second pass over the credit query adds
    ''' client-account credit lines to those same headers. A trailing cursor script then links each
    ''' collection to its header in MOVIASIENTOMOVI. Every path returns a message string.
    ''' </summary>
    Public Function CobranzasCliente(ByVal codEmpresa As Long, _
                                     ByVal codUsuario As Long, _
                                     ByVal codMonedaPrincipal As Long, _
                                     ByVal fecha_asiento As Date, _
                                     ByVal tipo_detalle As Boolean)


        ' sql is a class field. It holds this query text first and is later reused to gather the
        ' posting batch.
        sql = ""
        ' tipo_detalle sets the grouping used everywhere below. True gives one entry per
        ' collection date, dated with that date. False gives one entry per branch, dated with
        ' fecha_asiento. Both read loops and the linking script repeat this choice, and they must
        ' group the same way for entry codes to line up.
        If tipo_detalle = True Then
            ' Debit query, date mode. The cursor groups collection lines by date, collection and
            ' payment-form ledger account, copies each group into @TABLA, then sums @TABLA per
            ' date and account. The tenth cursor column, DIF, is fetched into @IMPORTEREAL, so
            ' IMPORTEREALDEBE is the summed DIF. Only collections of codEmpresa qualify, and only
            ' when both the client and the payment form have a ledger account and no
            ' MOVIASIENTOMOVI row exists yet. The condiciones text is appended to the WHERE clause
            ' as is.
            sql = " /*COBRANZAS*/ " & vbCrLf & _
                   " DECLARE @IMPORTEDEBE NUMERIC(18,5) " & vbCrLf & _
                   " DECLARE @IMPORTERECIBO NUMERIC(18,5) " & vbCrLf & _
                   " DECLARE @SUMATODO NUMERIC(18,5) " & vbCrLf & _
                   " DECLARE @SUMATODOSINCHEQUE NUMERIC(18,5) " & vbCrLf & _
                   " DECLARE @DIFERENCIA NUMERIC(18,5) " & vbCrLf & _
                   " DECLARE @CUENTADEBE NUMERIC(18,5) " & vbCrLf & _
                   " DECLARE @CODCOBRANZA NUMERIC(18) " & vbCrLf & _
                   " DECLARE @NUMCOMPROBANTE CHAR(20) " & vbCrLf & _
                   " DECLARE @FECHACOBRO DATETIME " & vbCrLf & _
                   " DECLARE @IMPORTEREAL NUMERIC(18,5) " & vbCrLf & _
                   " DECLARE @TABLA TABLE( " & vbCrLf & _
                   " IMPORTEDEBE NUMERIC(18,5), " & vbCrLf & _
                   " IMPORTERECIBO NUMERIC(18,5), " & vbCrLf & _
                   " SUMATODO NUMERIC(18,5), " & vbCrLf & _
                   " SUMATODOSINCHEQUE NUMERIC(18,5), " & vbCrLf & _
                   " DIFERENCIA NUMERIC(18,5), " & vbCrLf & _
                   " CUENTADEBE NUMERIC(18), " & vbCrLf & _
                   " CODCOBRANZA NUMERIC(18), " & vbCrLf & _
                   " NUMCOMPROBANTE CHAR(20), " & vbCrLf & _
                   " FECHACOBRO DATETIME, " & vbCrLf & _
                   " IMPORTEREAL NUMERIC(18,5)) " & vbCrLf & _
                   " DECLARE CURSORDEBE CURSOR STATIC FOR " & vbCrLf & _
                   " SELECT SUM(CO.IMPORTECOBRO * CO.COTIZACION1) AS IMPORTEDEBE, " & vbCrLf & _
                   " MAX((CO.IMPORTERECIBO * CO.COTIZACION1MR)) AS IMPORTERECIBO, " & vbCrLf & _
                   " (SELECT SUM((B.IMPORTECOBRO * B.COTIZACION1)) FROM COBRANZAS B WHERE B.CODCOBRANZA = CO.CODCOBRANZA) AS SUMATODO, " & vbCrLf & _
                   " ISNULL((SELECT SUM((B.IMPORTECOBRO  * B.COTIZACION1)) FROM COBRANZAS B " & vbCrLf & _
                   " INNER JOIN TIPOFORMACOBRO TF ON B.CODFORCOBRO = TF.CODFORCOBRO " & vbCrLf & _
                   " WHERE NUMFORCOBRO <> 'CHE' AND B.CODCOBRANZA = CO.CODCOBRANZA ),0) AS SUMATODOSINCHEQUE, " & vbCrLf & _
                   " (MAX((CO.IMPORTERECIBO  * CO.COTIZACION1MR))- (ISNULL((SELECT SUM((B.IMPORTECOBRO  * B.COTIZACION1)) FROM COBRANZAS B " & vbCrLf & _
                   " INNER JOIN TIPOFORMACOBRO TF ON B.CODFORCOBRO = TF.CODFORCOBRO " & vbCrLf & _
                   " WHERE NUMFORCOBRO <> 'CHE' AND B.CODCOBRANZA = CO.CODCOBRANZA ),0))) AS DIFERENCIA, " & vbCrLf & _
                   " MAX(TC.CODPLANCUENTA) AS CUENTADEBE, MAX(CO.CODCOBRANZA) AS CODCOBRANZA, " & vbCrLf & _
                   " MAX(CO.NUMCOMPROBANTE) AS NUMCOMPROBANTE, MAX(CO.FECHACOBRO) AS FECHACOBRO, " & vbCrLf & _
                   " CASE WHEN (SELECT SUM((B.IMPORTECOBRO * B.COTIZACION1)) FROM COBRANZAS B WHERE B.CODCOBRANZA = CO.CODCOBRANZA) >  MAX((CO.IMPORTERECIBO * CO.COTIZACION1MR)) " & vbCrLf & _
                   " AND (SELECT NUMFORCOBRO FROM TIPOFORMACOBRO T WHERE T.CODFORCOBRO = MAX(CO.CODFORCOBRO)) = 'CHE' " & vbCrLf & _
                   " THEN  (MAX((CO.IMPORTERECIBO  * CO.COTIZACION1MR)) - (ISNULL((SELECT SUM((B.IMPORTECOBRO  * B.COTIZACION1)) FROM COBRANZAS B " & vbCrLf & _
                   " INNER JOIN TIPOFORMACOBRO TF ON B.CODFORCOBRO = TF.CODFORCOBRO " & vbCrLf & _
                   " WHERE NUMFORCOBRO <> 'CHE' AND B.CODCOBRANZA = CO.CODCOBRANZA),0))) " & vbCrLf & _
                   " ELSE SUM(CO.IMPORTECOBRO * CO.COTIZACION1) END AS DIF " & vbCrLf & _
                   " FROM COBRANZAS CO, CLIENTES C, TIPOFORMACOBRO TC, SUCURSAL SU " & vbCrLf & _
                   " WHERE CO.CODCLIENTE = C.CODCLIENTE " & vbCrLf & _
                   " AND CO.CODFORCOBRO = TC.CODFORCOBRO " & vbCrLf & _
                   " AND TC.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                   " AND C.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                   " AND CO.CODEMPRESA =  " & codEmpresa & " " & vbCrLf & _
                   " AND CO.CODSUCURSAL = " & " SU.CODSUCURSAL " & vbCrLf & _
                   " AND (SELECT COUNT(M.CODCOBRANZA) " & vbCrLf & _
                   " FROM MOVIASIENTOMOVI M WHERE M.CODCOBRANZA = CO.CODCOBRANZA) = 0 " & condiciones & " " & vbCrLf & _
                   " GROUP BY CO.FECHACOBRO, CO.CODCOBRANZA, TC.CODPLANCUENTA " & vbCrLf & _
                   " ORDER BY FECHACOBRO, CODCOBRANZA, CUENTADEBE " & vbCrLf & _
                   " OPEN CURSORDEBE " & vbCrLf & _
                   " FETCH NEXT FROM CURSORDEBE INTO @IMPORTEDEBE, @IMPORTERECIBO, @SUMATODO, " & vbCrLf & _
                   " @SUMATODOSINCHEQUE, @DIFERENCIA, @CUENTADEBE, @CODCOBRANZA, " & vbCrLf & _
                   " @NUMCOMPROBANTE, @FECHACOBRO, @IMPORTEREAL " & vbCrLf & _
                   " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
                   " BEGIN " & vbCrLf & _
                   " INSERT @TABLA (IMPORTEDEBE, IMPORTERECIBO, SUMATODO, " & vbCrLf & _
                   " SUMATODOSINCHEQUE, DIFERENCIA, CUENTADEBE, CODCOBRANZA, " & vbCrLf & _
                   " NUMCOMPROBANTE, FECHACOBRO, IMPORTEREAL ) " & vbCrLf & _
                   " VALUES(@IMPORTEDEBE, @IMPORTERECIBO, @SUMATODO, " & vbCrLf & _
                   " @SUMATODOSINCHEQUE, @DIFERENCIA, @CUENTADEBE, @CODCOBRANZA, " & vbCrLf & _
                   " @NUMCOMPROBANTE, @FECHACOBRO, @IMPORTEREAL ) " & vbCrLf & _
                   " FETCH NEXT FROM CURSORDEBE INTO @IMPORTEDEBE, @IMPORTERECIBO, @SUMATODO, " & vbCrLf & _
                   " @SUMATODOSINCHEQUE, @DIFERENCIA, @CUENTADEBE, @CODCOBRANZA, " & vbCrLf & _
                   " @NUMCOMPROBANTE, @FECHACOBRO, @IMPORTEREAL " & vbCrLf & _
                   " END " & vbCrLf & _
                   " CLOSE CURSORDEBE " & vbCrLf & _
                   " DEALLOCATE CURSORDEBE " & vbCrLf & _
                   " SELECT SUM(IMPORTEDEBE) AS IMPORTEDEBE, SUM(IMPORTERECIBO) AS IMPORTERECIBO, SUM(SUMATODO) AS SUMATODO, " & vbCrLf & _
                   " SUM(SUMATODOSINCHEQUE) AS SUMATODOSINCHEQUE, SUM(DIFERENCIA) AS DIFERENCIA, MAX(CUENTADEBE) AS CUENTADEBE, MAX(CODCOBRANZA), " & vbCrLf & _
                   " MAX(NUMCOMPROBANTE) AS NUMCOMPROBANTE, MAX(FECHACOBRO) AS FECHACOBRO, SUM(IMPORTEREAL) AS IMPORTEREALDEBE " & vbCrLf & _
                   " FROM @TABLA GROUP BY FECHACOBRO, CUENTADEBE ORDER BY FECHACOBRO "
        Else
            ' Debit query, branch mode: the same columns plus CODSUCURSAL and trimmed NUMSUCURSAL,
            ' summed per branch and account. DIF example: a receipt worth 1000 is paid with 300
            ' cash and 800 by cheque. SUMATODO is 1100, which exceeds IMPORTERECIBO 1000. The
            ' cheque group, whose highest CODFORCOBRO is a 'CHE' form, gets 1000 − 300 = 700, and
            ' the cash group keeps 300, so the debits total 1000.
            sql = " /*COBRANZAS*/ " & vbCrLf & _
                   " DECLARE @IMPORTEDEBE NUMERIC(18,5) " & vbCrLf & _
                   " DECLARE @IMPORTERECIBO NUMERIC(18,5) " & vbCrLf & _
                   " DECLARE @SUMATODO NUMERIC(18,5) " & vbCrLf & _
                   " DECLARE @SUMATODOSINCHEQUE NUMERIC(18,5) " & vbCrLf & _
                   " DECLARE @DIFERENCIA NUMERIC(18,5) " & vbCrLf & _
                   " DECLARE @CUENTADEBE NUMERIC(18,5) " & vbCrLf & _
                   " DECLARE @CODCOBRANZA NUMERIC(18) " & vbCrLf & _
                   " DECLARE @NUMCOMPROBANTE CHAR(20) " & vbCrLf & _
                   " DECLARE @FECHACOBRO DATETIME " & vbCrLf & _
                   " DECLARE @IMPORTEREAL NUMERIC(18,5) " & vbCrLf & _
                   " DECLARE @CODSUCURSAL NUMERIC(9) " & vbCrLf & _
                   " DECLARE @NUMSUCURSAL CHAR(5) " & vbCrLf & _
                   " DECLARE @TABLA TABLE( " & vbCrLf & _
                   " IMPORTEDEBE NUMERIC(18,5), " & vbCrLf & _
                   " IMPORTERECIBO NUMERIC(18,5), " & vbCrLf & _
                   " SUMATODO NUMERIC(18,5), " & vbCrLf & _
                   " SUMATODOSINCHEQUE NUMERIC(18,5), " & vbCrLf & _
                   " DIFERENCIA NUMERIC(18,5), " & vbCrLf & _
                   " CUENTADEBE NUMERIC(18), " & vbCrLf & _
                   " CODCOBRANZA NUMERIC(18), " & vbCrLf & _
                   " NUMCOMPROBANTE CHAR(20), " & vbCrLf & _
                   " FECHACOBRO DATETIME, " & vbCrLf & _
                   " IMPORTEREAL NUMERIC(18,5), " & vbCrLf & _
                   " CODSUCURSAL NUMERIC(9), " & vbCrLf & _
                   " NUMSUCURSAL CHAR(5)) " & vbCrLf & _
                   " DECLARE CURSORDEBE   CURSOR   STATIC  FOR " & vbCrLf & _
                   " SELECT SUM(CO.IMPORTECOBRO * CO.COTIZACION1) AS IMPORTEDEBE, " & vbCrLf & _
                   " MAX((CO.IMPORTERECIBO * CO.COTIZACION1MR)) AS IMPORTERECIBO, " & vbCrLf & _
                   " (SELECT SUM((B.IMPORTECOBRO * B.COTIZACION1)) FROM COBRANZAS B WHERE B.CODCOBRANZA = CO.CODCOBRANZA) AS SUMATODO, " & vbCrLf & _
                   " ISNULL((SELECT SUM((B.IMPORTECOBRO  * B.COTIZACION1)) FROM COBRANZAS B " & vbCrLf & _
                   " INNER JOIN TIPOFORMACOBRO TF ON B.CODFORCOBRO = TF.CODFORCOBRO " & vbCrLf & _
                   " WHERE NUMFORCOBRO <> 'CHE' AND B.CODCOBRANZA = CO.CODCOBRANZA ),0) AS SUMATODOSINCHEQUE, " & vbCrLf & _
                   " (MAX((CO.IMPORTERECIBO  * CO.COTIZACION1MR))- (ISNULL((SELECT SUM((B.IMPORTECOBRO  * B.COTIZACION1)) FROM COBRANZAS B " & vbCrLf & _
                   " INNER JOIN TIPOFORMACOBRO TF ON B.CODFORCOBRO = TF.CODFORCOBRO " & vbCrLf & _
                   " WHERE NUMFORCOBRO <> 'CHE' AND B.CODCOBRANZA = CO.CODCOBRANZA ),0))) AS DIFERENCIA, " & vbCrLf & _
                   " MAX(TC.CODPLANCUENTA) AS CUENTADEBE, MAX(CO.CODCOBRANZA) AS CODCOBRANZA, " & vbCrLf & _
                   " MAX(CO.NUMCOMPROBANTE) AS NUMCOMPROBANTE, MAX(CO.FECHACOBRO) AS FECHACOBRO, " & vbCrLf & _
                   " CASE WHEN (SELECT SUM((B.IMPORTECOBRO * B.COTIZACION1)) FROM COBRANZAS B WHERE B.CODCOBRANZA = CO.CODCOBRANZA) >  MAX((CO.IMPORTERECIBO * CO.COTIZACION1MR)) " & vbCrLf & _
                   " AND (SELECT NUMFORCOBRO FROM TIPOFORMACOBRO T WHERE T.CODFORCOBRO = MAX(CO.CODFORCOBRO)) = 'CHE' " & vbCrLf & _
                   " THEN  (MAX((CO.IMPORTERECIBO  * CO.COTIZACION1MR)) - (ISNULL((SELECT SUM((B.IMPORTECOBRO  * B.COTIZACION1)) FROM COBRANZAS B " & vbCrLf & _
                   " INNER JOIN TIPOFORMACOBRO TF ON B.CODFORCOBRO = TF.CODFORCOBRO " & vbCrLf & _
                   " WHERE NUMFORCOBRO <> 'CHE' AND B.CODCOBRANZA = CO.CODCOBRANZA),0))) " & vbCrLf & _
                   " ELSE SUM(CO.IMPORTECOBRO * CO.COTIZACION1) END AS DIF, " & vbCrLf & _
                   " CO.CODSUCURSAL AS CODSUCURSAL, MAX(RTRIM(SU.NUMSUCURSAL)) AS NUMSUCURSAL " & vbCrLf & _
                   " FROM COBRANZAS CO, CLIENTES C, TIPOFORMACOBRO TC, SUCURSAL SU " & vbCrLf & _
                   " WHERE CO.CODCLIENTE = C.CODCLIENTE " & vbCrLf & _
                   " AND CO.CODFORCOBRO = TC.CODFORCOBRO " & vbCrLf & _
                   " AND TC.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                   " AND C.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                   " AND CO.CODEMPRESA =   " & codEmpresa & "  " & vbCrLf & _
                   " AND CO.CODSUCURSAL = " & " SU.CODSUCURSAL " & vbCrLf & _
                   " AND (SELECT COUNT(M.CODCOBRANZA) " & vbCrLf & _
                   " FROM MOVIASIENTOMOVI M WHERE M.CODCOBRANZA = CO.CODCOBRANZA) = 0  " & condiciones & " " & vbCrLf & _
                   " GROUP BY CO.CODSUCURSAL, CO.CODCOBRANZA, TC.CODPLANCUENTA " & vbCrLf & _
                   " ORDER BY CO.CODSUCURSAL, CO.CODCOBRANZA, CUENTADEBE " & vbCrLf & _
                   " OPEN CURSORDEBE " & vbCrLf & _
                   " FETCH NEXT FROM CURSORDEBE INTO @IMPORTEDEBE, @IMPORTERECIBO, @SUMATODO, " & vbCrLf & _
                   " @SUMATODOSINCHEQUE, @DIFERENCIA, @CUENTADEBE, @CODCOBRANZA, " & vbCrLf & _
                   " @NUMCOMPROBANTE, @FECHACOBRO, @IMPORTEREAL, @CODSUCURSAL, @NUMSUCURSAL " & vbCrLf & _
                   " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
                   " BEGIN " & vbCrLf & _
                   " INSERT @TABLA (IMPORTEDEBE, IMPORTERECIBO, SUMATODO, " & vbCrLf & _
                   " SUMATODOSINCHEQUE, DIFERENCIA, CUENTADEBE, CODCOBRANZA, " & vbCrLf & _
                   " NUMCOMPROBANTE, FECHACOBRO, IMPORTEREAL, CODSUCURSAL, NUMSUCURSAL ) " & vbCrLf & _
                   " VALUES(@IMPORTEDEBE, @IMPORTERECIBO, @SUMATODO, " & vbCrLf & _
                   " @SUMATODOSINCHEQUE, @DIFERENCIA, @CUENTADEBE, @CODCOBRANZA, " & vbCrLf & _
                   " @NUMCOMPROBANTE, @FECHACOBRO, @IMPORTEREAL, @CODSUCURSAL, @NUMSUCURSAL ) " & vbCrLf & _
                   " FETCH NEXT FROM CURSORDEBE INTO @IMPORTEDEBE, @IMPORTERECIBO, @SUMATODO, " & vbCrLf & _
                   " @SUMATODOSINCHEQUE, @DIFERENCIA, @CUENTADEBE, @CODCOBRANZA, " & vbCrLf & _
                   " @NUMCOMPROBANTE, @FECHACOBRO, @IMPORTEREAL, @CODSUCURSAL, @NUMSUCURSAL " & vbCrLf & _
                   " END " & vbCrLf & _
                   " CLOSE CURSORDEBE " & vbCrLf & _
                   " DEALLOCATE CURSORDEBE " & vbCrLf & _
                   " SELECT SUM(IMPORTEDEBE) AS IMPORTEDEBE, SUM(IMPORTERECIBO) AS IMPORTERECIBO, SUM(SUMATODO) AS SUMATODO, " & vbCrLf & _
                   " SUM(SUMATODOSINCHEQUE) AS SUMATODOSINCHEQUE, SUM(DIFERENCIA) AS DIFERENCIA, MAX(CUENTADEBE) AS CUENTADEBE, MAX(CODCOBRANZA) AS CODCOBRANZA, " & vbCrLf & _
                   " MAX(NUMCOMPROBANTE) AS NUMCOMPROBANTE, MAX(FECHACOBRO) AS FECHACOBRO, SUM(IMPORTEREAL) AS IMPORTEREALDEBE, MAX(CODSUCURSAL) AS CODSUCURSAL, MAX(RTRIM(NUMSUCURSAL)) AS NUMSUCURSAL " & vbCrLf & _
                   " FROM @TABLA GROUP BY CODSUCURSAL, CUENTADEBE  ORDER BY CODSUCURSAL "
        End If

        ' This Try only reads data and builds text; nothing is written before the second Try. Any
        ' exception shows its full text and returns the error message, and Finally closes both
        ' connections.
        Try
            ' Each ABD.Abrir call supplies an open connection that the Finally passes to Cerrar.
            ' Both read queries run on cnn.
            ser = New ABD
            cnn = New SqlConnection
            cnn = ser.Abrir
            ser = New ABD

            cnn1 = New SqlConnection
            cnn1 = ser.Abrir

            Dim codAsiento As Long
            ' Entry codes for this run are numbered consecutively, starting from the value
            ' sentFuncion.MaximoMas1 returns for CODASIENTO in MOVIASIENTO.
            codAsiento = sentFuncion.MaximoMas1("CODASIENTO", "MOVIASIENTO", cnn)
            Dim codAsientoAux As Long
            Dim codMovimiento As Long
            Dim num_mov As Long
            ' num_movs is indexed by entry code rather than from zero. num_movs(c) holds the last
            ' debit line number written for entry c, so the credit pass can continue numbering
            ' after it.
            Dim num_movs() As Long
            Dim fec_asiento As Date
            Dim sucursal_aux As Long

            ' codAsientoAux keeps the first code. The credit loop and the linking script both
            ' restart from it, so all three passes hand out the same codes in the same order.
            codAsientoAux = codAsiento
            codMovimiento = 1
            ' num_mov becomes each header's NUMMOVIMIENTO, written as quoted text, and rises by
            ' one per header.
            num_mov = sentFuncion.MaximoMas1("NUMMOVIMIENTO", "MOVIASIENTO", cnn)

            dt = New DataTable
            ' The rates come from today's date (Now), not from the entry dates, and every header
            ' of this run shares them. Rows(0) must exist; an empty result throws into the Catch.
            dt = sentFuncion.Moneda_Cotizacion(codEmpresa, codMonedaPrincipal, Now.ToShortDateString).Tables("Table")
            ' The CStr text becomes a SQL numeric literal by removing dots and then turning commas
            ' into dots, so 1.234,56 becomes 1234.56. This holds only when the value is rendered
            ' with a comma decimal separator.
            cotizacion1 = CStr(dt.Rows(0).Item("Cotizacion1venta"))
            cotizacion1 = cotizacion1.Replace(".", "")
            cotizacion1 = cotizacion1.Replace(",", ".")
            cotizacion2 = CStr(dt.Rows(0).Item("Cotizacion2venta"))
            cotizacion2 = cotizacion2.Replace(".", "")
            cotizacion2 = cotizacion2.Replace(",", ".")
            ' cmd is a class field. It runs the debit query here, then the credit query, and
            ' finally the whole batch.
            cmd.Connection = cnn
            cmd.CommandText = sql
            dr = cmd.ExecuteReader

            Dim correo As String

            Dim codSistema As Long
            ' codSistema is looked up once through sentFuncion.Validar_Tabla over SISTEMAS with
            ' NUMSISTEMAS 3, and every header receives it.
            codSistema = sentFuncion.Validar_Tabla("CODSISTEMAS", "SISTEMAS", "NUMSISTEMAS", 3, codEmpresa)

            ' The reader already holds the debit results, so sql is cleared and from now on
            ' gathers only the posting statements.
            sql = ""
            ' cont counts the rows read, where 1 means the first row. cont_bandera is 1 whenever
            ' the current row opens a new entry, which triggers a header INSERT below.
            Dim cont As Integer = 1
            Dim cont_bandera As Integer = 1
            While dr.Read
                If tipo_detalle = True Then
                    If cont = 1 Then
                        fec_asiento = CDate(dr.Item("FECHACOBRO"))
                        codAsiento = codAsientoAux
                        codMovimiento = 1
                        cont_bandera = 1
                    Else
                        ' When the date changes, the finished entry's last line number is saved
                        ' under its code before codAsiento moves on. Otherwise the row becomes the
                        ' next line of the current entry.
                        If fec_asiento <> dr.Item("FECHACOBRO") Then
                            fec_asiento = CDate(dr.Item("FECHACOBRO"))
                            ' ReDim Preserve enlarges the array up to the current code and keeps
                            ' the counts already stored.
                            ReDim Preserve num_movs(codAsiento)
                            num_movs(codAsiento) = codMovimiento
                            codAsiento += 1
                            cont_bandera = 1
                        Else
                            codMovimiento += 1
                            cont_bandera = 0
                        End If
                    End If
                Else
                    ' Branch mode keeps the same bookkeeping, keyed by CODSUCURSAL instead of the
                    ' date.
                    If cont = 1 Then
                        sucursal_aux = CLng(dr.Item("CODSUCURSAL"))
                        codAsiento = codAsientoAux
                        codMovimiento = 1
                        cont_bandera = 1
                    Else
                        ' A new branch closes the previous entry, stores its line count and opens
                        ' the next code.
                        If sucursal_aux <> dr.Item("CODSUCURSAL") Then
                            sucursal_aux = CLng(dr.Item("CODSUCURSAL"))
                            ReDim Preserve num_movs(codAsiento)
                            num_movs(codAsiento) = codMovimiento
                            codAsiento += 1
                            cont_bandera = 1
                        Else
                            codMovimiento += 1
                            cont_bandera = 0
                        End If
                    End If
                End If
                ' Date-mode header: dated with the row's FECHACOBRO, with branch and centre taken
                ' from the class fields sucursal and cenCosto. codMovimiento is reset to 1 so each
                ' entry's first debit line is number 1.
                If tipo_detalle = True And cont_bandera = 1 Then
                    sql = sql & "INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, " & vbCrLf & _
                            "CODUSUARIO, CODEMPRESA, CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, " & vbCrLf & _
                            "COTIZACION1, COTIZACION2) " & vbCrLf & _
                            "VALUES(" & codAsiento & ", " & sucursal & ", " & codSistema & ", 1, " & vbCrLf & _
                            "" & codUsuario & ", " & codEmpresa & ", " & cenCosto & ", '" & num_mov & "', GETDATE(), " & vbCrLf & _
                            "" & codMonedaPrincipal & ", '" & dr.Item("FECHACOBRO") & "', " & cotizacion1 & ", " & cotizacion2 & ") " & vbCrLf
                    codMovimiento = 1
                    num_mov += 1
                ElseIf tipo_detalle = False And cont_bandera = 1 Then
                    sql = sql & "INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, " & vbCrLf & _
                           "CODUSUARIO, CODEMPRESA, CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, " & vbCrLf & _
                           "COTIZACION1, COTIZACION2) " & vbCrLf & _
                           "VALUES(" & codAsiento & ", " & sucursal_aux & ", " & codSistema & ", 1, " & vbCrLf & _
                           "" & codUsuario & ", " & codEmpresa & ", " & cenCosto & ", '" & num_mov & "', GETDATE(), " & vbCrLf & _
                           "" & codMonedaPrincipal & ", '" & fecha_asiento & "', " & cotizacion1 & ", " & cotizacion2 & ") " & vbCrLf
                    codMovimiento = 1
                    num_mov += 1
                End If
                ' The debit line posts IMPORTEREALDEBE, the summed DIF, to the payment-form
                ' account. IMPORTEHABER is always 0, and the comment text names the date.
                If tipo_detalle = True Then
                    importeDebe = CStr(dr.Item("IMPORTEREALDEBE"))
                    importeDebe = importeDebe.Replace(".", "")
                    importeDebe = importeDebe.Replace(",", ".")
                    cuentaD = CLng(dr("CUENTADEBE"))
                    comentarioD = "Cobros a Clientes del " & dr("FECHACOBRO")
                    sql = sql & "INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, " & vbCrLf & _
                              " COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf & _
                              " VALUES(" & codMovimiento & ", " & codAsiento & ", " & cuentaD & ", " & vbCrLf & _
                              "'" & comentarioD & "', " & importeDebe & ", 0) " & vbCrLf
                Else
                    ' Branch-mode debit line: same amounts, with a comment built from the
                    ' fechaDesde and fechaHasta fields and the branch number.
                    importeDebe = CStr(dr.Item("IMPORTEREALDEBE"))
                    importeDebe = importeDebe.Replace(".", "")
                    importeDebe = importeDebe.Replace(",", ".")
                    cuentaD = CLng(dr("CUENTADEBE"))
                    comentarioD = "Cobros a Clientes " & fechaDesde & " al " & fechaHasta & " Suc. " & dr("NUMSUCURSAL")
                    sql = sql & "INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, " & vbCrLf & _
                              "COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf & _
                              "VALUES(" & codMovimiento & ", " & codAsiento & ", " & cuentaD & ", " & vbCrLf & _
                              "'" & comentarioD & "', " & importeDebe & ", 0) " & vbCrLf
                End If
                ' cont becomes greater than 1 after the first row, so later rows compare their key
                ' with the previous one.
                cont += 1
            End While
            ' The last entry has no key change after it, so its line count is stored here. With no
            ' rows at all, this still stores codMovimiento 1 under the starting code.
            ReDim Preserve num_movs(codAsiento)
            num_movs(codAsiento) = codMovimiento
            ' The reader must be closed before cmd opens another one on cnn, because a
            ' SqlConnection allows only one open reader unless multiple active result sets are
            ' enabled.
            dr.Close()
            Dim comentarioH As String = ""
            Dim fec_asiento_aux As Date
            Dim sucursal_aux1 As Long

            Dim importe As String
            sql1 = ""
            ' The credit query uses the same grouping choice as the debit query, so its rows fall
            ' into the same sequence of entries.
            If tipo_detalle = True Then
                ' Credit query, date mode. It groups by the client's ledger account
                ' (C.CODPLANCUENTA), and its DIF caps each collection at the receipt value: the
                ' receipt value when the lines add up to more, otherwise the lines' own sum. The
                ' 300 cash plus 800 cheque receipt of 1000 therefore credits 1000. FECHACOBRO is
                ' formatted with style 103 as dd/mm/yyyy text before it is stored into the
                ' DATETIME variable.
                sql1 = "/*COBRANZAS*/ " & vbCrLf & _
                        " DECLARE @IMPORTEHABER NUMERIC(18,5) " & vbCrLf & _
                        " DECLARE @IMPORTERECIBO NUMERIC(18,5) " & vbCrLf & _
                        " DECLARE @SUMATODO NUMERIC(18,5) " & vbCrLf & _
                        " DECLARE @SUMATODOSINCHEQUE NUMERIC(18,5) " & vbCrLf & _
                        " DECLARE @DIFERENCIA NUMERIC(18,5) " & vbCrLf & _
                        " DECLARE @CUENTAHABER NUMERIC(18,5) " & vbCrLf & _
                        " DECLARE @CODCOBRANZA NUMERIC(18) " & vbCrLf & _
                        " DECLARE @NUMCOMPROBANTE CHAR(20) " & vbCrLf & _
                        " DECLARE @FECHACOBRO DATETIME " & vbCrLf & _
                        " DECLARE @IMPORTEREAL NUMERIC(18,5) " & vbCrLf & _
                        " DECLARE @TABLA TABLE( " & vbCrLf & _
                        " IMPORTEHABER NUMERIC(18,5), " & vbCrLf & _
                        " IMPORTERECIBO NUMERIC(18,5), " & vbCrLf & _
                        " SUMATODO NUMERIC(18,5), " & vbCrLf & _
                        " SUMATODOSINCHEQUE NUMERIC(18,5), " & vbCrLf & _
                        " DIFERENCIA NUMERIC(18,5), " & vbCrLf & _
                        " CUENTAHABER NUMERIC(18), " & vbCrLf & _
                        " CODCOBRANZA NUMERIC(18), " & vbCrLf & _
                        " NUMCOMPROBANTE CHAR(20), " & vbCrLf & _
                        " FECHACOBRO DATETIME, " & vbCrLf & _
                        " IMPORTEREAL NUMERIC(18,5)) " & vbCrLf & _
                        " DECLARE CURSORHABER CURSOR  STATIC FOR " & vbCrLf & _
                        " SELECT SUM(CO.IMPORTECOBRO * CO.COTIZACION1) AS IMPORTEHABER, " & vbCrLf & _
                        " MAX((CO.IMPORTERECIBO * CO.COTIZACION1MR)) AS IMPORTERECIBO, " & vbCrLf & _
                        " (SELECT SUM((B.IMPORTECOBRO * B.COTIZACION1)) FROM COBRANZAS B WHERE B.CODCOBRANZA = CO.CODCOBRANZA) AS SUMATODO, " & vbCrLf & _
                        " ISNULL((SELECT SUM((B.IMPORTECOBRO  * B.COTIZACION1)) FROM COBRANZAS B " & vbCrLf & _
                        " INNER JOIN TIPOFORMACOBRO TF ON B.CODFORCOBRO = TF.CODFORCOBRO " & vbCrLf & _
                        " WHERE NUMFORCOBRO <> 'CHE' AND B.CODCOBRANZA = CO.CODCOBRANZA ),0) AS SUMATODOSINCHEQUE, " & vbCrLf & _
                        " (MAX((CO.IMPORTERECIBO  * CO.COTIZACION1MR))- (ISNULL((SELECT SUM((B.IMPORTECOBRO  * B.COTIZACION1)) FROM COBRANZAS B " & vbCrLf & _
                        " INNER JOIN TIPOFORMACOBRO TF ON B.CODFORCOBRO = TF.CODFORCOBRO " & vbCrLf & _
                        " WHERE NUMFORCOBRO <> 'CHE' AND B.CODCOBRANZA = CO.CODCOBRANZA ),0))) AS DIFERENCIA, " & vbCrLf & _
                        " MAX(C.CODPLANCUENTA) AS CUENTAHABER, MAX(CO.CODCOBRANZA) AS CODCOBRANZA, " & vbCrLf & _
                        " MAX(CO.NUMCOMPROBANTE) AS NUMCOMPROBANTE,CONVERT(VARCHAR(10),MAX(CO.FECHACOBRO),103) AS FECHACOBRO, " & vbCrLf & _
                        " CASE WHEN (SELECT SUM((B.IMPORTECOBRO * B.COTIZACION1)) FROM COBRANZAS B WHERE B.CODCOBRANZA = CO.CODCOBRANZA) >  MAX((CO.IMPORTERECIBO * CO.COTIZACION1MR)) " & vbCrLf & _
                        " THEN  MAX((CO.IMPORTERECIBO  * CO.COTIZACION1MR)) " & vbCrLf & _
                        " ELSE SUM(CO.IMPORTECOBRO * CO.COTIZACION1) END AS DIF " & vbCrLf & _
                        " FROM COBRANZAS CO, CLIENTES C, TIPOFORMACOBRO TC, SUCURSAL SU " & vbCrLf & _
                        " WHERE CO.CODFORCOBRO = TC.CODFORCOBRO " & vbCrLf & _
                        " AND CO.CODCLIENTE = C.CODCLIENTE " & vbCrLf & _
                        " AND CO.CODEMPRESA =  " & codEmpresa & " " & vbCrLf & _
                        " AND CO.CODSUCURSAL = " & " SU.CODSUCURSAL " & vbCrLf & _
                        " AND (SELECT COUNT(M.CODCOBRANZA) FROM MOVIASIENTOMOVI M WHERE M.CODCOBRANZA = CO.CODCOBRANZA) = 0 " & condiciones & " " & vbCrLf & _
                        " AND C.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                        " AND TC.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                        " GROUP BY CO.FECHACOBRO, CO.CODCOBRANZA, C.CODPLANCUENTA " & vbCrLf & _
                        " ORDER BY FECHACOBRO, CODCOBRANZA, CUENTAHABER " & vbCrLf & _
                        " OPEN CURSORHABER " & vbCrLf & _
                        " FETCH NEXT FROM CURSORHABER INTO @IMPORTEHABER, @IMPORTERECIBO, @SUMATODO, " & vbCrLf & _
                        " @SUMATODOSINCHEQUE, @DIFERENCIA, @CUENTAHABER, @CODCOBRANZA, " & vbCrLf & _
                        " @NUMCOMPROBANTE, @FECHACOBRO, @IMPORTEREAL " & vbCrLf & _
                        " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
                        " BEGIN " & vbCrLf & _
                        " INSERT @TABLA (IMPORTEHABER, IMPORTERECIBO, SUMATODO, " & vbCrLf & _
                        " SUMATODOSINCHEQUE, DIFERENCIA, CUENTAHABER, CODCOBRANZA, " & vbCrLf & _
                        " NUMCOMPROBANTE, FECHACOBRO, IMPORTEREAL ) " & vbCrLf & _
                        " VALUES(@IMPORTEHABER, @IMPORTERECIBO, @SUMATODO, " & vbCrLf & _
                        " @SUMATODOSINCHEQUE, @DIFERENCIA, @CUENTAHABER, @CODCOBRANZA, " & vbCrLf & _
                        " @NUMCOMPROBANTE, @FECHACOBRO, @IMPORTEREAL ) " & vbCrLf & _
                        " FETCH NEXT FROM CURSORHABER INTO @IMPORTEHABER, @IMPORTERECIBO, @SUMATODO, " & vbCrLf & _
                        " @SUMATODOSINCHEQUE, @DIFERENCIA, @CUENTAHABER, @CODCOBRANZA, " & vbCrLf & _
                        " @NUMCOMPROBANTE, @FECHACOBRO, @IMPORTEREAL " & vbCrLf & _
                        " END " & vbCrLf & _
                        " CLOSE CURSORHABER " & vbCrLf & _
                        " DEALLOCATE CURSORHABER " & vbCrLf & _
                        " SELECT SUM(IMPORTEHABER) AS IMPORTEHABER, SUM(IMPORTERECIBO) AS IMPORTERECIBO, SUM(SUMATODO) AS SUMATODO, " & vbCrLf & _
                        " SUM(SUMATODOSINCHEQUE) AS SUMATODOSINCHEQUE, SUM(DIFERENCIA) AS DIFERENCIA, MAX(CUENTAHABER) AS CUENTAHABER, MAX(CODCOBRANZA), " & vbCrLf & _
                        " MAX(NUMCOMPROBANTE) AS NUMCOMPROBANTE, FECHACOBRO AS FECHACOBRO, SUM(IMPORTEREAL) AS IMPORTEREALHABER " & vbCrLf & _
                        " FROM @TABLA GROUP BY FECHACOBRO, CUENTAHABER ORDER BY FECHACOBRO "
            Else
                ' Credit query, branch mode: the same capping rule, grouped per branch, collection
                ' and client account, then summed per branch and client account, with NUMSUCURSAL
                ' for the comment text.
                sql1 = " /*COBRANZAS*/ " & vbCrLf & _
                    " DECLARE @IMPORTEHABER NUMERIC(18,5) " & vbCrLf & _
                    " DECLARE @IMPORTERECIBO NUMERIC(18,5) " & vbCrLf & _
                    " DECLARE @SUMATODO NUMERIC(18,5) " & vbCrLf & _
                    " DECLARE @SUMATODOSINCHEQUE NUMERIC(18,5) " & vbCrLf & _
                    " DECLARE @DIFERENCIA NUMERIC(18,5) " & vbCrLf & _
                    " DECLARE @CUENTAHABER NUMERIC(18,5) " & vbCrLf & _
                    " DECLARE @CODCOBRANZA NUMERIC(18) " & vbCrLf & _
                    " DECLARE @NUMCOMPROBANTE CHAR(20) " & vbCrLf & _
                    " DECLARE @FECHACOBRO DATETIME " & vbCrLf & _
                    " DECLARE @IMPORTEREAL NUMERIC(18,5) " & vbCrLf & _
                    " DECLARE @CODSUCURSAL NUMERIC(9) " & vbCrLf & _
                    " DECLARE @NUMSUCURSAL CHAR(5) " & vbCrLf & _
                    " DECLARE @TABLA TABLE( " & vbCrLf & _
                    " IMPORTEHABER NUMERIC(18,5), " & vbCrLf & _
                    " IMPORTERECIBO NUMERIC(18,5), " & vbCrLf & _
                    " SUMATODO NUMERIC(18,5), " & vbCrLf & _
                    " SUMATODOSINCHEQUE NUMERIC(18,5), " & vbCrLf & _
                    " DIFERENCIA NUMERIC(18,5), " & vbCrLf & _
                    " CUENTAHABER NUMERIC(18), " & vbCrLf & _
                    " CODCOBRANZA NUMERIC(18), " & vbCrLf & _
                    " NUMCOMPROBANTE CHAR(20), " & vbCrLf & _
                    " FECHACOBRO DATETIME, " & vbCrLf & _
                    " IMPORTEREAL NUMERIC(18,5), " & vbCrLf & _
                    " CODSUCURSAL NUMERIC(9), " & vbCrLf & _
                    " NUMSUCURSAL CHAR(5)) " & vbCrLf & _
                    " DECLARE CURSORHABER CURSOR STATIC FOR " & vbCrLf & _
                    " SELECT SUM(CO.IMPORTECOBRO * CO.COTIZACION1) AS IMPORTEHABER, " & vbCrLf & _
                    " MAX((CO.IMPORTERECIBO * CO.COTIZACION1MR)) AS IMPORTERECIBO, " & vbCrLf & _
                    " (SELECT SUM((B.IMPORTECOBRO * B.COTIZACION1)) FROM COBRANZAS B WHERE B.CODCOBRANZA = CO.CODCOBRANZA) AS SUMATODO, " & vbCrLf & _
                    " ISNULL((SELECT SUM((B.IMPORTECOBRO  * B.COTIZACION1)) FROM COBRANZAS B " & vbCrLf & _
                    " INNER JOIN TIPOFORMACOBRO TF ON B.CODFORCOBRO = TF.CODFORCOBRO " & vbCrLf & _
                    " WHERE NUMFORCOBRO <> 'CHE' AND B.CODCOBRANZA = CO.CODCOBRANZA ),0) AS SUMATODOSINCHEQUE, " & vbCrLf & _
                    " (MAX((CO.IMPORTERECIBO  * CO.COTIZACION1MR))- (ISNULL((SELECT SUM((B.IMPORTECOBRO  * B.COTIZACION1)) FROM COBRANZAS B " & vbCrLf & _
                    " INNER JOIN TIPOFORMACOBRO TF ON B.CODFORCOBRO = TF.CODFORCOBRO " & vbCrLf & _
                    " WHERE NUMFORCOBRO <> 'CHE' AND B.CODCOBRANZA = CO.CODCOBRANZA ),0))) AS DIFERENCIA, " & vbCrLf & _
                    " MAX(C.CODPLANCUENTA) AS CUENTAHABER, MAX(CO.CODCOBRANZA) AS CODCOBRANZA, " & vbCrLf & _
                    " MAX(CO.NUMCOMPROBANTE) AS NUMCOMPROBANTE, MAX(CO.FECHACOBRO) AS FECHACOBRO, " & vbCrLf & _
                    " CASE WHEN (SELECT SUM((B.IMPORTECOBRO * B.COTIZACION1)) FROM COBRANZAS B WHERE B.CODCOBRANZA = CO.CODCOBRANZA) >  MAX((CO.IMPORTERECIBO * CO.COTIZACION1MR)) " & vbCrLf & _
                    " THEN  MAX((CO.IMPORTERECIBO  * CO.COTIZACION1MR))  " & vbCrLf & _
                    " ELSE SUM(CO.IMPORTECOBRO * CO.COTIZACION1) END AS DIF, " & vbCrLf & _
                    " CO.CODSUCURSAL AS CODSUCURSAL, MAX(RTRIM(SU.NUMSUCURSAL)) AS NUMSUCURSAL " & vbCrLf & _
                    " FROM COBRANZAS CO, CLIENTES C, TIPOFORMACOBRO TC, SUCURSAL SU " & vbCrLf & _
                    " WHERE CO.CODFORCOBRO = TC.CODFORCOBRO " & vbCrLf & _
                    " AND CO.CODCLIENTE = C.CODCLIENTE " & vbCrLf & _
                    " AND CO.CODEMPRESA =    " & codEmpresa & " " & vbCrLf & _
                    " AND CO.CODSUCURSAL = " & " SU.CODSUCURSAL " & vbCrLf & _
                    " AND (SELECT COUNT(M.CODCOBRANZA) FROM MOVIASIENTOMOVI M WHERE M.CODCOBRANZA = CO.CODCOBRANZA) = 0  " & condiciones & " " & vbCrLf & _
                    " AND C.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                    " AND TC.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                    " GROUP BY CO.CODSUCURSAL, CO.CODCOBRANZA, C.CODPLANCUENTA " & vbCrLf & _
                    " ORDER BY CO.CODSUCURSAL, CO.CODCOBRANZA, CUENTAHABER " & vbCrLf & _
                    " OPEN CURSORHABER " & vbCrLf & _
                    " FETCH NEXT FROM CURSORHABER INTO @IMPORTEHABER, @IMPORTERECIBO, @SUMATODO, " & vbCrLf & _
                    " @SUMATODOSINCHEQUE, @DIFERENCIA, @CUENTAHABER, @CODCOBRANZA, " & vbCrLf & _
                    " @NUMCOMPROBANTE, @FECHACOBRO, @IMPORTEREAL, @CODSUCURSAL, @NUMSUCURSAL " & vbCrLf & _
                    " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
                    " BEGIN " & vbCrLf & _
                    " INSERT @TABLA (IMPORTEHABER, IMPORTERECIBO, SUMATODO, " & vbCrLf & _
                    " SUMATODOSINCHEQUE, DIFERENCIA, CUENTAHABER, CODCOBRANZA, " & vbCrLf & _
                    " NUMCOMPROBANTE, FECHACOBRO, IMPORTEREAL, CODSUCURSAL, NUMSUCURSAL ) " & vbCrLf & _
                    " VALUES(@IMPORTEHABER, @IMPORTERECIBO, @SUMATODO, " & vbCrLf & _
                    " @SUMATODOSINCHEQUE, @DIFERENCIA, @CUENTAHABER, @CODCOBRANZA, " & vbCrLf & _
                    " @NUMCOMPROBANTE, @FECHACOBRO, @IMPORTEREAL, @CODSUCURSAL, @NUMSUCURSAL ) " & vbCrLf & _
                    " FETCH NEXT FROM CURSORHABER INTO @IMPORTEHABER, @IMPORTERECIBO, @SUMATODO, " & vbCrLf & _
                    " @SUMATODOSINCHEQUE, @DIFERENCIA, @CUENTAHABER, @CODCOBRANZA, " & vbCrLf & _
                    " @NUMCOMPROBANTE, @FECHACOBRO, @IMPORTEREAL, @CODSUCURSAL, @NUMSUCURSAL " & vbCrLf & _
                    " END " & vbCrLf & _
                    " CLOSE CURSORHABER " & vbCrLf & _
                    " DEALLOCATE CURSORHABER " & vbCrLf & _
                    " SELECT SUM(IMPORTEHABER) AS IMPORTEHABER, SUM(IMPORTERECIBO) AS IMPORTERECIBO, SUM(SUMATODO) AS SUMATODO, " & vbCrLf & _
                    " SUM(SUMATODOSINCHEQUE) AS SUMATODOSINCHEQUE, SUM(DIFERENCIA) AS DIFERENCIA, MAX(CUENTAHABER) AS CUENTAHABER, MAX(CODCOBRANZA) AS CODCOBRANZA, " & vbCrLf & _
                    " MAX(NUMCOMPROBANTE) AS NUMCOMPROBANTE, MAX(FECHACOBRO) AS FECHACOBRO, SUM(IMPORTEREAL) AS IMPORTEREALHABER, MAX(CODSUCURSAL) AS CODSUCURSAL, MAX(RTRIM(NUMSUCURSAL)) AS NUMSUCURSAL " & vbCrLf & _
                    " FROM @TABLA GROUP BY CODSUCURSAL, CUENTAHABER ORDER BY CODSUCURSAL "

            End If
            ' The credit query runs on the same command and connection now that the debit reader
            ' is closed.
            cmd.Connection = cnn
            cmd.CommandText = sql1
            dr = cmd.ExecuteReader
            ' cont_aux1 marks the first credit row, which restarts numbering at codAsientoAux.
            Dim cont_aux1 As Integer = 1
            While dr.Read
                ' Credit lines carry the same comment text as the debit lines of their entry.
                If tipo_detalle = True Then
                    comentarioD = "Cobros a Clientes del " & dr("FECHACOBRO")
                Else
                    comentarioD = "Cobros a Clientes " & fechaDesde & " al " & fechaHasta & " Suc. " & dr("NUMSUCURSAL")
                End If
                If tipo_detalle = True Then
                    ' importeHaber (the summed DIF) and importe (the summed IMPORTERECIBO) both
                    ' become SQL literals. The comparison below picks which one is credited.
                    importeHaber = CStr(dr.Item("IMPORTEREALHABER"))
                    importeHaber = importeHaber.Replace(".", "")
                    importeHaber = importeHaber.Replace(",", ".")
                    cuentaH = CLng(dr("CUENTAHABER"))
                    importe = CStr(dr.Item("IMPORTERECIBO"))
                    importe = importe.Replace(".", "")
                    importe = importe.Replace(",", ".")
                    If cont_aux1 = 1 Then
                        fec_asiento_aux = CDate(dr("FECHACOBRO"))
                        codAsiento = codAsientoAux
                        codMovimiento = num_movs(codAsiento) + 1
                    Else
                        ' Each date change moves to the next code, so the credit rows must produce
                        ' the same ordered dates as the debit rows. num_movs must hold that code;
                        ' a code past the last debit entry lies outside the array and throws.
                        If fec_asiento_aux <> dr("FECHACOBRO") Then
                            fec_asiento_aux = CDate(dr("FECHACOBRO"))
                            codAsiento = codAsiento + 1
                            codMovimiento = num_movs(codAsiento) + 1
                        Else
                            codMovimiento += 1
                        End If
                    End If
                    ' The smaller total is credited. For example, IMPORTEREALHABER 1100 against
                    ' IMPORTERECIBO 1000 credits 1000, while 900 against 1000 credits 900. Both
                    ' values are compared as Objects by late binding.
                    If dr("IMPORTEREALHABER") > dr("IMPORTERECIBO") Then
                        sql = sql & "INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, " & vbCrLf & _
                                  "COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf & _
                                  "VALUES(" & codMovimiento & ", " & codAsiento & ", " & cuentaH & ", " & vbCrLf & _
                                  "'" & comentarioD & "' , 0, " & importe & ") " & vbCrLf
                    Else
                        sql = sql & "INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, " & vbCrLf & _
                                  "COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf & _
                                  "VALUES(" & codMovimiento & ", " & codAsiento & ", " & cuentaH & ", " & vbCrLf & _
                                  "'" & comentarioD & "' , 0, " & importeHaber & ") " & vbCrLf
                    End If
                Else
                    ' Branch mode converts the same two amounts the same way.
                    importeHaber = CStr(dr.Item("IMPORTEREALHABER"))
                    importeHaber = importeHaber.Replace(".", "")
                    importeHaber = importeHaber.Replace(",", ".")
                    cuentaH = CLng(dr("CUENTAHABER"))
                    importe = CStr(dr.Item("IMPORTERECIBO"))
                    importe = importe.Replace(".", "")
                    importe = importe.Replace(",", ".")
                    ' Numbering mirrors the date mode, keyed by CODSUCURSAL from the credit rows.
                    ' Each new branch moves to the next code and continues after that entry's
                    ' debit lines.
                    If cont_aux1 = 1 Then
                        sucursal_aux1 = CLng(dr("CODSUCURSAL"))
                        codAsiento = codAsientoAux
                        codMovimiento = num_movs(codAsiento) + 1
                    Else
                        If sucursal_aux1 <> dr("CODSUCURSAL") Then
                            sucursal_aux1 = CLng(dr("CODSUCURSAL"))
                            codAsiento = codAsiento + 1
                            codMovimiento = num_movs(codAsiento) + 1
                        Else
                            codMovimiento += 1
                        End If
                    End If
                    ' This comparison reads IMPORTEHABER, the plain sum of collection lines, while
                    ' the Else branch credits the capped importeHaber.
                    If dr("IMPORTEHABER") > dr("IMPORTERECIBO") Then
                        sql = sql & "INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, " & vbCrLf & _
                                  "COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf & _
                                  "VALUES(" & codMovimiento & ", " & codAsiento & ", " & cuentaH & ", " & vbCrLf & _
                                  "'" & comentarioD & "' , 0, " & importe & ") " & vbCrLf
                    Else
                        sql = sql & "INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, " & vbCrLf & _
                                  "COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf & _
                                  "VALUES(" & codMovimiento & ", " & codAsiento & ", " & cuentaH & ", " & vbCrLf & _
                                  "'" & comentarioD & "' , 0, " & importeHaber & ") " & vbCrLf
                    End If
                End If
                ' cont_aux1 advances so that later rows compare their key with the previous one.
                cont_aux1 += 1
            End While
            ' The linking script is appended only when there is something to post. It reruns the
            ' same selection as a STATIC cursor ordered by date. @CODASIENTOINI starts at
            ' codAsientoAux and rises by one on each date change, so every collection is linked to
            ' the code its date received. These links make later runs skip the collections through
            ' the COUNT(...) = 0 test.
            If tipo_detalle = True And sql <> "" Then
                sql = sql & " DECLARE @CODASIENTO NUMERIC(25) " & vbCrLf & _
                                   " DECLARE @CODCOBRANZA NUMERIC(18) " & vbCrLf & _
                                   " DECLARE @FECHACOBRO DATETIME " & vbCrLf & _
                                   " DECLARE @FECHA DATETIME " & vbCrLf & _
                                   " DECLARE @ORDENFECHA DATETIME " & vbCrLf & _
                                   " DECLARE @AUX INT " & vbCrLf & _
                                   " DECLARE @CODASIENTOINI NUMERIC(25) " & vbCrLf & _
                                   " SET @CODASIENTOINI = " & codAsientoAux & "  " & vbCrLf & _
                                   " SET @AUX = 0 " & vbCrLf & _
                                   " DECLARE CURSORMOVIASIENTOMOVI CURSOR STATIC FOR " & vbCrLf & _
                                   " SELECT MAX(CO.CODCOBRANZA) AS CODCOBRANZA, MAX(CO.FECHACOBRO) AS FECHACOBRO, " & vbCrLf & _
                                   " CAST(MAX(CO.FECHACOBRO) AS DATETIME) AS ORDENFECHA " & vbCrLf & _
                                   " FROM COBRANZAS CO, CLIENTES C,  TIPOFORMACOBRO TC, SUCURSAL SU " & vbCrLf & _
                                   " WHERE CO.CODFORCOBRO = TC.CODFORCOBRO " & vbCrLf & _
                                   " AND CO.CODCLIENTE = C.CODCLIENTE " & vbCrLf & _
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
                ' Branch-mode linking: collections are ordered by CODSUCURSAL, and each change of
                ' branch advances @CODASIENTOINI, matching one entry per branch.
                sql = sql & " DECLARE @CODASIENTO NUMERIC(25) " & vbCrLf & _
                                        " DECLARE @CODCOBRANZA NUMERIC(18) " & vbCrLf & _
                                        " DECLARE @CODSUCURSAL NUMERIC(9) " & vbCrLf & _
                                        " DECLARE @SUCURSAL NUMERIC(9) " & vbCrLf & _
                                        " DECLARE @AUX INT " & vbCrLf & _
                                        " DECLARE @CODASIENTOINI NUMERIC(25) " & vbCrLf & _
                                        " SET @CODASIENTOINI = " & codAsientoAux & " " & vbCrLf & _
                                        " SET @AUX = 0 " & vbCrLf & _
                                        " DECLARE CURSORMOVIASIENTOMOVI CURSOR STATIC FOR " & vbCrLf & _
                                        " SELECT CO.CODCOBRANZA AS CODCOBRANZA, MAX(CO.CODSUCURSAL) AS CODSUCURSAL " & vbCrLf & _
                                        " FROM COBRANZAS CO, CLIENTES C,  TIPOFORMACOBRO TC, SUCURSAL SU " & vbCrLf & _
                                        " WHERE  CO.CODFORCOBRO = TC.CODFORCOBRO " & vbCrLf & _
                                        " AND CO.CODCLIENTE = C.CODCLIENTE " & vbCrLf & _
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
            ' sql is empty only when both readers returned no rows. Then nothing is written, and
            ' the Finally still closes the connections after this Return.
            If sql = "" Then
                Return "No existen comprobantes para la integración!"
            End If
        Catch exc As Exception
            ' The full exception text is shown before the generic message is returned.
            MsgBox(exc.ToString)
            Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
        Finally
            ' Cerrar runs on every exit from the read phase, including the early Returns.
            ser.Cerrar(cnn)
            ser.Cerrar(cnn1)
        End Try
        ' Write phase: a new connection runs the whole batch (headers, lines and links) as one
        ' command inside one transaction, so either all of it is posted or, on failure, all of it
        ' is rolled back.
        Try
            ' myTrans is cleared so the Catch can tell whether a transaction was ever begun.
            myTrans = Nothing
            ser = New ABD
            cnn = New SqlConnection
            ' The transaction begun next uses Snapshot isolation. SQL Server accepts this only
            ' when snapshot isolation is enabled for the database, and a refusal ends up in the
            ' Catch below.
            cnn = ser.Abrir

            'ENVIAMOS EL COMANDO
            myTrans = cnn.BeginTransaction(IsolationLevel.Snapshot, "IntegracionContableCobranzas")

            ' The command must carry the pending transaction; SqlCommand will not execute on a
            ' connection with an open local transaction unless its Transaction is set.
            cmd.Connection = cnn
            cmd.Transaction = myTrans
            cmd.CommandText = sql
            ' All statements run as a single batch. A failure in any of them raises here, before
            ' Commit.
            cmd.ExecuteNonQuery()
            myTrans.Commit()

        Catch exc As Exception
            MsgBox(exc.ToString)
            Try

                ' Rollback uses the transaction's name. If it raises a SqlException while
                ' myTrans.Connection is Nothing, the transaction has already completed, so the
                ' error is ignored and the Return below supplies the message.
                If myTrans IsNot Nothing Then myTrans.Rollback("IntegracionContableCobranzas")
            Catch ex As SqlException
                If myTrans.Connection Is Nothing Then

                Else
                    MsgBox(ex.ToString)
                    Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                End If
            Finally

            End Try

            ' Every failure in the write phase ends here; only a Commit that succeeds reaches the
            ' success message.
            Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
        Finally
            ' The write connection is closed on every path, including after a Return.
            ser.Cerrar(cnn)
        End Try
        ' Reached only when both Try blocks finished without returning, that is, after a
        ' successful Commit.
        Return "El proceso de integración ha culminado satisfactoriamente!"
    End Function
#End Region
End Class
End Namespace
