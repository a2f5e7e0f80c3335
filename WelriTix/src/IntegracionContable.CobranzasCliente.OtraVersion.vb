Imports System.Data.SqlClient
Imports BD.ABD
Imports Funcion.sentFuncion

Namespace WelriTix
Partial Public Class IntegracionContable


    ''' <summary>
    ''' Posts accounting entries for customer collections in COBRANZAS that have no row yet in
    ''' MOVIASIENTOMOVI, and returns a status message instead of throwing. With tipo_detalle True it
    ''' makes one entry per collection date; with False, one entry per branch dated fecha_asiento. A
    ''' debit read writes a MOVIASIENTO header at each group change and a debit line per row, and
    ''' codMov counts each entry's lines. A credit read in the same group order numbers its lines
    ''' after those counts. A linking batch is appended, and the whole script then runs in one
    ''' transaction.
    ''' </summary>
    Public Function CobranzasCliente(ByVal codEmpresa As Long, ByVal codUsuario As Long, ByVal codMonedaPrincipal As Long, ByVal fecha_asiento As Date, ByVal tipo_detalle As Boolean) As Object
        ' Indexed by the entry code itself, not from zero: codMov(codAsiento) holds how many debit
        ' lines that entry received, so the credit pass can number its lines after them. Each
        ' ReDim Preserve grows it to codAsiento + 1 elements, and slots below the first code ii
        ' stay at zero.
        Dim codMov() As Long
        ' sql first holds the debit query text. It is cleared at 210 and then collects the insert
        ' script, so its content here says nothing about rows found.
        sql = ""

        ' The detail mode groups by collection date and the summary mode by branch. Both debit
        ' queries apply the same filters, so only the grouping columns, the ordering and the extra
        ' branch fields differ.
        If tipo_detalle = True Then
            ' The cursor query returns one row per collection date, collection and payment-form
            ' account (TC.CODPLANCUENTA, the debit account). Its tenth column, the CASE named DIF,
            ' is fetched into @IMPORTEREAL. When the collection's lines exceed the receipt and the
            ' form is 'CHE', DIF is the receipt minus the non-'CHE' lines; otherwise it is the
            ' line sum. For example, with a receipt of 1000, cash 300 and a cheque 800, the total
            ' 1100 exceeds 1000, so the cheque row gives 700 and the cash row 300. The final
            ' SELECT sums these by date and account.
            sql = " /*COBRANZAS*/ " & _
                        " DECLARE @IMPORTEDEBE NUMERIC(18,5) " & _
                        " DECLARE @IMPORTERECIBO NUMERIC(18,5) " & _
                        " DECLARE @SUMATODO NUMERIC(18,5) " & _
                        " DECLARE @SUMATODOSINCHEQUE NUMERIC(18,5) " & _
                        " DECLARE @DIFERENCIA NUMERIC(18,5) " & _
                        " DECLARE @CUENTADEBE NUMERIC(18,5) " & _
                        " DECLARE @CODCOBRANZA NUMERIC(18) " & _
                        " DECLARE @NUMCOMPROBANTE CHAR(20) " & _
                        " DECLARE @FECHACOBRO DATETIME " & _
                        " DECLARE @IMPORTEREAL NUMERIC(18,5) " & _
                        " DECLARE @TABLA TABLE( " & _
                        " IMPORTEDEBE NUMERIC(18,5), " & _
                        " IMPORTERECIBO NUMERIC(18,5), " & _
                        " SUMATODO NUMERIC(18,5), " & _
                        " SUMATODOSINCHEQUE NUMERIC(18,5), " & _
                        " DIFERENCIA NUMERIC(18,5), " & _
                        " CUENTADEBE NUMERIC(18), " & _
                        " CODCOBRANZA NUMERIC(18), " & _
                        " NUMCOMPROBANTE CHAR(20), " & _
                        " FECHACOBRO DATETIME, " & _
                        " IMPORTEREAL NUMERIC(18,5)) " & _
                        " DECLARE CURSORDEBE CURSOR STATIC FOR " & _
                        " SELECT SUM(CO.IMPORTECOBRO * CO.COTIZACION1) AS IMPORTEDEBE, " & _
                        " MAX((CO.IMPORTERECIBO * CO.COTIZACION1MR)) AS IMPORTERECIBO, " & _
                        " (SELECT SUM((B.IMPORTECOBRO * B.COTIZACION1)) FROM COBRANZAS B WHERE B.CODCOBRANZA = CO.CODCOBRANZA) AS SUMATODO, " & _
                        " ISNULL((SELECT SUM((B.IMPORTECOBRO  * B.COTIZACION1)) FROM COBRANZAS B " & _
                        " INNER JOIN TIPOFORMACOBRO TF ON B.CODFORCOBRO = TF.CODFORCOBRO " & _
                        " WHERE NUMFORCOBRO <> 'CHE' AND B.CODCOBRANZA = CO.CODCOBRANZA ),0) AS SUMATODOSINCHEQUE, " & _
                        " (MAX((CO.IMPORTERECIBO  * CO.COTIZACION1MR))- (ISNULL((SELECT SUM((B.IMPORTECOBRO  * B.COTIZACION1)) FROM COBRANZAS B " & _
                        " INNER JOIN TIPOFORMACOBRO TF ON B.CODFORCOBRO = TF.CODFORCOBRO " & _
                        " WHERE NUMFORCOBRO <> 'CHE' AND B.CODCOBRANZA = CO.CODCOBRANZA ),0))) AS DIFERENCIA, " & _
                        " MAX(TC.CODPLANCUENTA) AS CUENTADEBE, MAX(CO.CODCOBRANZA) AS CODCOBRANZA, " & _
                        " MAX(CO.NUMCOMPROBANTE) AS NUMCOMPROBANTE, CAST(MAX(CO.FECHACOBRO) AS DATETIME) AS FECHACOBRO, " & _
                        " CASE WHEN (SELECT SUM((B.IMPORTECOBRO * B.COTIZACION1)) FROM COBRANZAS B WHERE B.CODCOBRANZA = CO.CODCOBRANZA) > " & _
                        " MAX((CO.IMPORTERECIBO * CO.COTIZACION1MR)) " & _
                        " AND (SELECT NUMFORCOBRO FROM TIPOFORMACOBRO T WHERE T.CODFORCOBRO = MAX(CO.CODFORCOBRO)) = 'CHE' " & _
                        " THEN " & _
                        " (MAX((CO.IMPORTERECIBO  * CO.COTIZACION1MR)) - (ISNULL((SELECT SUM((B.IMPORTECOBRO  * B.COTIZACION1)) FROM COBRANZAS B " & _
                        " INNER JOIN TIPOFORMACOBRO TF ON B.CODFORCOBRO = TF.CODFORCOBRO " & _
                        " WHERE NUMFORCOBRO <> 'CHE' AND B.CODCOBRANZA = CO.CODCOBRANZA),0))) " & _
                        " ELSE SUM(CO.IMPORTECOBRO * CO.COTIZACION1) END AS DIF " & _
                        " FROM COBRANZAS CO, CLIENTES C, TIPOFORMACOBRO TC, SUCURSAL SU " & _
                        " WHERE CO.CODCLIENTE = C.CODCLIENTE " & _
                        " AND CO.CODFORCOBRO = TC.CODFORCOBRO " & _
                        " AND TC.CODPLANCUENTA IS NOT NULL " & _
                        " AND C.CODPLANCUENTA IS NOT NULL " & _
                        " AND CO.CODEMPRESA =  " & codEmpresa & " " & _
                        " AND CO.CODSUCURSAL =  SU.CODSUCURSAL " & _
                        " AND (SELECT COUNT(M.CODCOBRANZA) " & _
                        " FROM MOVIASIENTOMOVI M WHERE M.CODCOBRANZA = CO.CODCOBRANZA) = 0 " & condiciones & " " & _
                        " GROUP BY CO.FECHACOBRO, CO.CODCOBRANZA, TC.CODPLANCUENTA " & _
                        " ORDER BY FECHACOBRO, CODCOBRANZA, CUENTADEBE " & _
                        " OPEN CURSORDEBE " & _
                        " FETCH NEXT FROM CURSORDEBE INTO @IMPORTEDEBE, @IMPORTERECIBO, @SUMATODO, " & _
                        " @SUMATODOSINCHEQUE, @DIFERENCIA, @CUENTADEBE, @CODCOBRANZA, " & _
                        " @NUMCOMPROBANTE, @FECHACOBRO, @IMPORTEREAL " & _
                        " WHILE @@FETCH_STATUS = 0 " & _
                        " BEGIN " & _
                        " INSERT @TABLA (IMPORTEDEBE, IMPORTERECIBO, SUMATODO, " & _
                        " SUMATODOSINCHEQUE, DIFERENCIA, CUENTADEBE, CODCOBRANZA, " & _
                        " NUMCOMPROBANTE, FECHACOBRO, IMPORTEREAL ) " & _
                        " VALUES(@IMPORTEDEBE, @IMPORTERECIBO, @SUMATODO, " & _
                        " @SUMATODOSINCHEQUE, @DIFERENCIA, @CUENTADEBE, @CODCOBRANZA, " & _
                        " @NUMCOMPROBANTE, @FECHACOBRO, @IMPORTEREAL ) " & _
                        " FETCH NEXT FROM CURSORDEBE INTO @IMPORTEDEBE, @IMPORTERECIBO, @SUMATODO, " & _
                        " @SUMATODOSINCHEQUE, @DIFERENCIA, @CUENTADEBE, @CODCOBRANZA, " & _
                        " @NUMCOMPROBANTE, @FECHACOBRO, @IMPORTEREAL " & _
                        " END " & _
                        " CLOSE CURSORDEBE " & _
                        " DEALLOCATE CURSORDEBE " & _
                        " SELECT SUM(IMPORTEDEBE) AS IMPORTEDEBE, SUM(IMPORTERECIBO) AS IMPORTERECIBO, SUM(SUMATODO) AS SUMATODO, " & _
                        " SUM(SUMATODOSINCHEQUE) AS SUMATODOSINCHEQUE, SUM(DIFERENCIA) AS DIFERENCIA, MAX(CUENTADEBE) AS CUENTADEBE, MAX(CODCOBRANZA), " & _
                        " MAX(NUMCOMPROBANTE) AS NUMCOMPROBANTE, MAX(FECHACOBRO) AS FECHACOBRO, SUM(IMPORTEREAL) AS IMPORTEREALDEBE " & _
                        " FROM @TABLA GROUP BY FECHACOBRO, CUENTADEBE ORDER BY FECHACOBRO "
        Else
            ' In this variant the cursor groups by branch, collection and debit account. The final
            ' SELECT folds the rows into one per branch and account, ordered by branch. The loop
            ' below relies on that order, because it starts a new entry whenever CODSUCURSAL
            ' changes. NUMSUCURSAL is trimmed for use in the line comment text. The CASE that
            ' picks the amount is the same one used in the detail query.
            sql = " /*COBRANZAS*/ " & _
                        " DECLARE @IMPORTEDEBE NUMERIC(18,5) " & _
                        " DECLARE @IMPORTERECIBO NUMERIC(18,5) " & _
                        " DECLARE @SUMATODO NUMERIC(18,5) " & _
                        " DECLARE @SUMATODOSINCHEQUE NUMERIC(18,5) " & _
                        " DECLARE @DIFERENCIA NUMERIC(18,5) " & _
                        " DECLARE @CUENTADEBE NUMERIC(18,5) " & _
                        " DECLARE @CODCOBRANZA NUMERIC(18) " & _
                        " DECLARE @NUMCOMPROBANTE CHAR(20) " & _
                        " DECLARE @FECHACOBRO DATETIME " & _
                        " DECLARE @IMPORTEREAL NUMERIC(18,5) " & _
                        " DECLARE @CODSUCURSAL NUMERIC(9) " & _
                        " DECLARE @NUMSUCURSAL CHAR(5) " & _
                        " DECLARE @TABLA TABLE( " & _
                        " IMPORTEDEBE NUMERIC(18,5), " & _
                        " IMPORTERECIBO NUMERIC(18,5), " & _
                        " SUMATODO NUMERIC(18,5), " & _
                        " SUMATODOSINCHEQUE NUMERIC(18,5), " & _
                        " DIFERENCIA NUMERIC(18,5), " & _
                        " CUENTADEBE NUMERIC(18), " & _
                        " CODCOBRANZA NUMERIC(18), " & _
                        " NUMCOMPROBANTE CHAR(20), " & _
                        " FECHACOBRO DATETIME, " & _
                        " IMPORTEREAL NUMERIC(18,5), " & _
                        " CODSUCURSAL NUMERIC(9), " & _
                        " NUMSUCURSAL CHAR(5)) " & _
                        " DECLARE CURSORDEBE   CURSOR   STATIC " & _
                        " FOR " & _
                        " SELECT SUM(CO.IMPORTECOBRO * CO.COTIZACION1) AS IMPORTEDEBE, " & _
                        " MAX((CO.IMPORTERECIBO * CO.COTIZACION1MR)) AS IMPORTERECIBO, " & _
                        " (SELECT SUM((B.IMPORTECOBRO * B.COTIZACION1)) FROM COBRANZAS B WHERE B.CODCOBRANZA = CO.CODCOBRANZA) AS SUMATODO, " & _
                        " ISNULL((SELECT SUM((B.IMPORTECOBRO  * B.COTIZACION1)) FROM COBRANZAS B " & _
                        " INNER JOIN TIPOFORMACOBRO TF ON B.CODFORCOBRO = TF.CODFORCOBRO " & _
                        " WHERE NUMFORCOBRO <> 'CHE' AND B.CODCOBRANZA = CO.CODCOBRANZA ),0) AS SUMATODOSINCHEQUE, " & _
                        " (MAX((CO.IMPORTERECIBO  * CO.COTIZACION1MR))- (ISNULL((SELECT SUM((B.IMPORTECOBRO  * B.COTIZACION1)) FROM COBRANZAS B " & _
                        " INNER JOIN TIPOFORMACOBRO TF ON B.CODFORCOBRO = TF.CODFORCOBRO " & _
                        " WHERE NUMFORCOBRO <> 'CHE' AND B.CODCOBRANZA = CO.CODCOBRANZA ),0))) AS DIFERENCIA, " & _
                        " MAX(TC.CODPLANCUENTA) AS CUENTADEBE, MAX(CO.CODCOBRANZA) AS CODCOBRANZA, " & _
                        " MAX(CO.NUMCOMPROBANTE) AS NUMCOMPROBANTE, MAX(CO.FECHACOBRO) AS FECHACOBRO, " & _
                        " CASE WHEN (SELECT SUM((B.IMPORTECOBRO * B.COTIZACION1)) FROM COBRANZAS B WHERE B.CODCOBRANZA = CO.CODCOBRANZA) > " & _
                        " MAX((CO.IMPORTERECIBO * CO.COTIZACION1MR)) " & _
                        " AND (SELECT NUMFORCOBRO FROM TIPOFORMACOBRO T WHERE T.CODFORCOBRO = MAX(CO.CODFORCOBRO)) = 'CHE' " & _
                        " THEN " & _
                        " (MAX((CO.IMPORTERECIBO  * CO.COTIZACION1MR)) - (ISNULL((SELECT SUM((B.IMPORTECOBRO  * B.COTIZACION1)) FROM COBRANZAS B " & _
                        " INNER JOIN TIPOFORMACOBRO TF ON B.CODFORCOBRO = TF.CODFORCOBRO " & _
                        " WHERE NUMFORCOBRO <> 'CHE' AND B.CODCOBRANZA = CO.CODCOBRANZA),0))) " & _
                        " ELSE SUM(CO.IMPORTECOBRO * CO.COTIZACION1) END AS DIF, " & _
                        " CO.CODSUCURSAL AS CODSUCURSAL, MAX(RTRIM(SU.NUMSUCURSAL)) AS NUMSUCURSAL " & _
                        " FROM COBRANZAS CO, CLIENTES C, TIPOFORMACOBRO TC, SUCURSAL SU " & _
                        " WHERE CO.CODCLIENTE = C.CODCLIENTE " & _
                        " AND CO.CODFORCOBRO = TC.CODFORCOBRO " & _
                        " AND TC.CODPLANCUENTA IS NOT NULL " & _
                        " AND C.CODPLANCUENTA IS NOT NULL " & _
                        " AND CO.CODEMPRESA =   " & codEmpresa & "  " & _
                        " AND CO.CODSUCURSAL =  SU.CODSUCURSAL " & _
                        " AND (SELECT COUNT(M.CODCOBRANZA) " & _
                        " FROM MOVIASIENTOMOVI M WHERE M.CODCOBRANZA = CO.CODCOBRANZA) = 0 " & _
                        " " & condiciones & " " & _
                        " GROUP BY CO.CODSUCURSAL, CO.CODCOBRANZA, TC.CODPLANCUENTA " & _
                        " ORDER BY CO.CODSUCURSAL, CO.CODCOBRANZA, CUENTADEBE " & _
                        " OPEN CURSORDEBE " & _
                        " FETCH NEXT FROM CURSORDEBE INTO @IMPORTEDEBE, @IMPORTERECIBO, @SUMATODO, " & _
                        " @SUMATODOSINCHEQUE, @DIFERENCIA, @CUENTADEBE, @CODCOBRANZA, " & _
                        " @NUMCOMPROBANTE, @FECHACOBRO, @IMPORTEREAL, @CODSUCURSAL, @NUMSUCURSAL " & _
                        " WHILE @@FETCH_STATUS = 0 " & _
                        " BEGIN " & _
                        " INSERT @TABLA (IMPORTEDEBE, IMPORTERECIBO, SUMATODO, " & _
                        " SUMATODOSINCHEQUE, DIFERENCIA, CUENTADEBE, CODCOBRANZA, " & _
                        " NUMCOMPROBANTE, FECHACOBRO, IMPORTEREAL, CODSUCURSAL, NUMSUCURSAL ) " & _
                        " VALUES(@IMPORTEDEBE, @IMPORTERECIBO, @SUMATODO, " & _
                        " @SUMATODOSINCHEQUE, @DIFERENCIA, @CUENTADEBE, @CODCOBRANZA, " & _
                        " @NUMCOMPROBANTE, @FECHACOBRO, @IMPORTEREAL, @CODSUCURSAL, @NUMSUCURSAL ) " & _
                        " FETCH NEXT FROM CURSORDEBE INTO @IMPORTEDEBE, @IMPORTERECIBO, @SUMATODO, " & _
                        " @SUMATODOSINCHEQUE, @DIFERENCIA, @CUENTADEBE, @CODCOBRANZA, " & _
                        " @NUMCOMPROBANTE, @FECHACOBRO, @IMPORTEREAL, @CODSUCURSAL, @NUMSUCURSAL " & _
                        " END " & _
                        " CLOSE CURSORDEBE " & _
                        " DEALLOCATE CURSORDEBE " & _
                        " SELECT SUM(IMPORTEDEBE) AS IMPORTEDEBE, SUM(IMPORTERECIBO) AS IMPORTERECIBO, SUM(SUMATODO) AS SUMATODO, " & _
                        " SUM(SUMATODOSINCHEQUE) AS SUMATODOSINCHEQUE, SUM(DIFERENCIA) AS DIFERENCIA, MAX(CUENTADEBE) AS CUENTADEBE, MAX(CODCOBRANZA) AS CODCOBRANZA, " & _
                        " MAX(NUMCOMPROBANTE) AS NUMCOMPROBANTE, MAX(FECHACOBRO) AS FECHACOBRO, SUM(IMPORTEREAL) AS IMPORTEREALDEBE, MAX(CODSUCURSAL) AS CODSUCURSAL, MAX(RTRIM(NUMSUCURSAL)) AS NUMSUCURSAL " & _
                        " FROM @TABLA GROUP BY CODSUCURSAL, CUENTADEBE " & _
                        " ORDER BY CODSUCURSAL "
        End If

        '*******************************************************************************************************
        Try
            ' cnn serves both read queries. The write script later runs on a new connection opened
            ' at 675. Both connections opened here are closed in the Finally block, even on the
            ' early Exit Function.
            ser = New BD.ABD
            cnn = New SqlConnection
            cnn = ser.Abrir

            ser = New BD.ABD
            cnn1 = New SqlConnection
            cnn1 = ser.Abrir

            ' codAsiento starts at the value MaximoMas1 returns for CODASIENTO in MOVIASIENTO. ii
            ' keeps that first code, because the credit pass restarts from it and the linking
            ' batch seeds @CODASIENTOINI with it. The header codes and the linking codes only
            ' agree while both start from ii and advance on the same group changes.
            Dim codAsiento As Long = MaximoMas1("CODASIENTO", "MOVIASIENTO", cnn)
            Dim ii As Long = codAsiento
            ' numMov is the line number (CODDETASIENTO) inside the current entry. It restarts at 1
            ' for each new header.
            Dim numMov As Long = 1
            ' num_movimiento is given to each header in turn and raised by one after each header
            ' is written.
            Dim num_movimiento As Long = MaximoMas1("NUMMOVIMIENTO", "MOVIASIENTO", cnn)

            Dim j As Date
            Dim k As Long
            dt = New DataTable
            ' The rates are read for today's date, not for fecha_asiento or the collection dates.
            ' Rows(0) requires at least one rate row; if there is none, the exception goes to the
            ' Catch below and the method returns the generic error message.
            dt = Moneda_Cotizacion(codEmpresa, codMonedaPrincipal, Now.ToShortDateString).Tables("Table")
            ' The text is turned into an SQL numeric literal by dropping '.' and then replacing
            ' ',' with '.'. For example, "1.234,50" becomes "1234,50" and then "1234.50". This
            ' only gives the right number when the value is written with ',' for decimals and '.'
            ' for thousands.
            cotizacion1 = CStr(dt.Rows(0).Item("Cotizacion1venta"))
            cotizacion1 = cotizacion1.Replace(".", "")
            cotizacion1 = cotizacion1.Replace(",", ".")

            cotizacion2 = CStr(dt.Rows(0).Item("Cotizacion2venta"))
            cotizacion2 = cotizacion2.Replace(".", "")
            cotizacion2 = cotizacion2.Replace(",", ".")

            ' The reader stays open on cnn until 319. Nothing else may run a reader through cmd on
            ' this connection until then.
            cmd.Connection = cnn
            cmd.CommandText = sql
            dr = cmd.ExecuteReader
            ''BEGIN MODIFICACIONES
            Dim sistema As Long = Validar_Tabla("CODSISTEMAS", "SISTEMAS", "NUMSISTEMAS", CStr(3), CStr(codEmpresa))

            ' concepto holds the receipt total of a credit row, reformatted like the rates. It is
            ' used when that total is the smaller amount.
            Dim concepto As String
            ' From here on, sql accumulates the whole write script. It stays empty only when the
            ' debit query returns no rows, and 660 tests exactly that.
            sql = ""
            ' m counts debit rows read, so m = 1 marks the first row. aux is 1 when the current
            ' row opens a new entry and needs a header, and 0 when it only adds a line.
            Dim m As Integer = 1
            Dim aux As Integer = 1


            ' Each row either opens a new entry, when its date or branch differs from the previous
            ' row, or continues the current one. In both cases it then contributes one debit line.
            ' This relies on the query's ORDER BY keeping all rows of one group together.
            While dr.Read
                If tipo_detalle = True Then
                    If m = 1 Then
                        j = dr.Item("FECHACOBRO")
                        codAsiento = ii
                        numMov = 1
                        aux = 1
                    Else
                        If j <> dr.Item("FECHACOBRO") Then
                            j = dr.Item("FECHACOBRO")
                            ReDim Preserve codMov(codAsiento)
                            codMov(codAsiento) = numMov
                            codAsiento = codAsiento + 1
                            aux = 1
                        Else
                            ' On the same date the row becomes the next line of the current entry,
                            ' and no header is written.
                            numMov = numMov + 1
                            aux = 0
                        End If
                    End If
                Else
                    ' This is the same grouping as the date branch above, keyed on CODSUCURSAL. k
                    ' also supplies the header's branch at 268.
                    If m = 1 Then
                        k = dr.Item("CODSUCURSAL")
                        codAsiento = ii
                        numMov = 1
                        aux = 1
                    Else
                        ' When the branch changes, the finished entry's line count is stored in
                        ' codMov before codAsiento moves to the next code.
                        If k <> dr.Item("CODSUCURSAL") Then
                            k = dr.Item("CODSUCURSAL")
                            ReDim Preserve codMov(codAsiento)
                            codMov(codAsiento) = numMov
                            codAsiento = codAsiento + 1
                            aux = 1
                        Else
                            numMov = numMov + 1
                            aux = 0
                        End If
                    End If
                End If

                ' In the detail header, the branch comes from the variable sucursal rather than
                ' the row, and FECHAASIENTO is the row's collection date written as a quoted
                ' string. NUMMOVIMIENTO is also quoted. The date literal depends on how the Date
                ' object turns into text, and SQL Server has to read it back.
                If tipo_detalle = True And aux = 1 Then
                    sql = sql & _
                            "INSERT INTO MOVIASIENTO" & _
                            "(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO," & _
                            " CODEMPRESA, CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA," & _
                            " FECHAASIENTO, COTIZACION1, COTIZACION2)" & _
                            " VALUES(" & codAsiento & ", " & sucursal & ", " & sistema & ", 1, " & _
                            "" & codUsuario & ", " & codEmpresa & ", " & cenCosto & ", '" & num_movimiento & "', GETDATE(), " & _
                            "" & codMonedaPrincipal & ", '" & dr.Item("FECHACOBRO") & "', " & _
                            "" & cotizacion1 & ", " & cotizacion2 & ") " & _
                            vbCrLf
                    ' This restarts the line numbering for the new entry. On a group change numMov
                    ' still holds the previous entry's count, already saved in codMov, until this
                    ' line.
                    numMov = 1
                    num_movimiento = num_movimiento + 1
                ElseIf tipo_detalle = False And aux = 1 Then
                    ' In the summary header, the branch is the row's CODSUCURSAL (k) and every
                    ' entry gets the same date, fecha_asiento. The remaining columns match the
                    ' detail header.
                    sql = sql & _
                            "INSERT INTO MOVIASIENTO" & _
                            "(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO," & _
                            " CODEMPRESA, CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA," & _
                            " FECHAASIENTO, COTIZACION1, COTIZACION2)" & _
                            " VALUES(" & codAsiento & ", " & k & ", " & sistema & ", 1, " & _
                            "" & codUsuario & ", " & codEmpresa & ", " & cenCosto & ", '" & num_movimiento & "', GETDATE(), " & _
                            "" & codMonedaPrincipal & ", '" & fecha_asiento & "', " & _
                            "" & cotizacion1 & ", " & cotizacion2 & ") " & _
                            vbCrLf
                    numMov = 1
                    num_movimiento = num_movimiento + 1
                End If


                'END MODIFICACIONES
                If tipo_detalle = True Then
                    ' IMPORTEREALDEBE is the summed DIF amount from the debit query, not the plain
                    ' collected sum. It is converted to text and reformatted to a '.'-decimal
                    ' literal in the same way as the rates.
                    importeDebe = dr.Item("IMPORTEREALDEBE")
                    importeDebe = importeDebe.Replace(".", "")
                    importeDebe = importeDebe.Replace(",", ".")
                    ' The debit account is the payment form's plan account. The query already
                    ' excludes forms without one.
                    cuentaD = dr.Item("CUENTADEBE")
                    ' The text goes inside single quotes in the generated SQL. The date part
                    ' follows the current culture's text form of the value.
                    comentarioD = "Cobros a Clientes del " & dr.Item("FECHACOBRO")
                    '*********************************************************************************

                    sql = sql & _
                        "INSERT INTO MOVIASIENTODET" & _
                        "(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, " & _
                        " COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & _
                        " VALUES(" & numMov & ", " & codAsiento & ", " & cuentaD & ", " & _
                        "'" & comentarioD & "', " & _
                        "" & importeDebe & ", 0) " & vbCrLf
                Else
                    ' This is the same conversion as in the detail branch. The amount is already
                    ' summed per branch and debit account by the query.
                    importeDebe = dr.Item("IMPORTEREALDEBE")
                    importeDebe = importeDebe.Replace(".", "")
                    importeDebe = importeDebe.Replace(",", ".")
                    cuentaD = dr.Item("CUENTADEBE")
                    ' The summary line comment names the period from fechaDesde to fechaHasta and
                    ' the branch number, which the query has already trimmed.
                    comentarioD = "Cobros a Clientes " & fechaDesde & " al " & fechaHasta & " Suc. " & dr.Item("NUMSUCURSAL")

                    sql = sql & _
                        "INSERT INTO MOVIASIENTODET" & _
                        "(CODDETASIENTO, CODASIENTO, CODPLANCUENTA," & _
                        " COMENTARIO, IMPORTEDEBE, IMPORTEHABER)" & _
                        " VALUES(" & numMov & ", " & codAsiento & ", " & cuentaD & ", " & _
                        "'" & comentarioD & "', " & _
                        "" & importeDebe & ", 0) " & vbCrLf
                End If
                ' m only distinguishes the first row from later ones.
                m = m + 1
            End While
            ' The loop stores a count only when a group changes, so the last entry's line count is
            ' stored here. With no rows this still writes codMov(ii) = 1, but sql stays empty and
            ' the method returns at 662.
            ReDim Preserve codMov(codAsiento) 'MODIFICACIONES
            'MODIFICADO
            codMov(codAsiento) = numMov
            ' The reader must be closed before cmd runs the credit query on the same connection. A
            ' connection serves one open reader at a time unless multiple active result sets are
            ' enabled.
            dr.Close()
            sql1 = ""
            If tipo_detalle = True Then
                ' The credit query groups by date, collection and customer account
                ' (C.CODPLANCUENTA). Its CASE caps each collection at its receipt amount. For
                ' example, with lines totalling 1100 and a receipt of 1000, DIF is 1000, which
                ' balances the 700 + 300 debit lines traced above. The final SELECT groups by date
                ' and customer account. Its filters match the debit query, so the same dates come
                ' back in the same order.
                sql1 = "/*COBRANZAS*/ " & _
                        " DECLARE @IMPORTEHABER NUMERIC(18,5) " & _
                        " DECLARE @IMPORTERECIBO NUMERIC(18,5) " & _
                        " DECLARE @SUMATODO NUMERIC(18,5) " & _
                        " DECLARE @SUMATODOSINCHEQUE NUMERIC(18,5) " & _
                        " DECLARE @DIFERENCIA NUMERIC(18,5) " & _
                        " DECLARE @CUENTAHABER NUMERIC(18,5) " & _
                        " DECLARE @CODCOBRANZA NUMERIC(18) " & _
                        " DECLARE @NUMCOMPROBANTE CHAR(20) " & _
                        " DECLARE @FECHACOBRO DATETIME " & _
                        " DECLARE @IMPORTEREAL NUMERIC(18,5) " & _
                        " DECLARE @TABLA TABLE( " & _
                        " IMPORTEHABER NUMERIC(18,5), " & _
                        " IMPORTERECIBO NUMERIC(18,5), " & _
                        " SUMATODO NUMERIC(18,5), " & _
                        " SUMATODOSINCHEQUE NUMERIC(18,5), " & _
                        " DIFERENCIA NUMERIC(18,5), " & _
                        " CUENTAHABER NUMERIC(18), " & _
                        " CODCOBRANZA NUMERIC(18), " & _
                        " NUMCOMPROBANTE CHAR(20), " & _
                        " FECHACOBRO DATETIME, " & _
                        " IMPORTEREAL NUMERIC(18,5)) " & _
                        " DECLARE CURSORHABER CURSOR " & _
                        " STATIC FOR " & _
                        " SELECT SUM(CO.IMPORTECOBRO * CO.COTIZACION1) AS IMPORTEHABER, " & _
                        " MAX((CO.IMPORTERECIBO * CO.COTIZACION1MR)) AS IMPORTERECIBO, " & _
                        " (SELECT SUM((B.IMPORTECOBRO * B.COTIZACION1)) FROM COBRANZAS B WHERE B.CODCOBRANZA = CO.CODCOBRANZA) AS SUMATODO, " & _
                        " ISNULL((SELECT SUM((B.IMPORTECOBRO  * B.COTIZACION1)) FROM COBRANZAS B " & _
                        " INNER JOIN TIPOFORMACOBRO TF ON B.CODFORCOBRO = TF.CODFORCOBRO " & _
                        " WHERE NUMFORCOBRO <> 'CHE' AND B.CODCOBRANZA = CO.CODCOBRANZA ),0) AS SUMATODOSINCHEQUE, " & _
                        " (MAX((CO.IMPORTERECIBO  * CO.COTIZACION1MR))- (ISNULL((SELECT SUM((B.IMPORTECOBRO  * B.COTIZACION1)) FROM COBRANZAS B " & _
                        " INNER JOIN TIPOFORMACOBRO TF ON B.CODFORCOBRO = TF.CODFORCOBRO " & _
                        " WHERE NUMFORCOBRO <> 'CHE' AND B.CODCOBRANZA = CO.CODCOBRANZA ),0))) AS DIFERENCIA, " & _
                        " MAX(C.CODPLANCUENTA) AS CUENTAHABER, MAX(CO.CODCOBRANZA) AS CODCOBRANZA, " & _
                        " MAX(CO.NUMCOMPROBANTE) AS NUMCOMPROBANTE, CAST(MAX(CO.FECHACOBRO) AS DATETIME) AS FECHACOBRO, " & _
                        " CASE WHEN (SELECT SUM((B.IMPORTECOBRO * B.COTIZACION1)) FROM COBRANZAS B WHERE B.CODCOBRANZA = CO.CODCOBRANZA) > " & _
                        " MAX((CO.IMPORTERECIBO * CO.COTIZACION1MR)) " & _
                        " THEN " & _
                        " MAX((CO.IMPORTERECIBO  * CO.COTIZACION1MR)) " & _
                        " ELSE SUM(CO.IMPORTECOBRO * CO.COTIZACION1) END AS DIF " & _
                        " FROM COBRANZAS CO, CLIENTES C, TIPOFORMACOBRO TC, SUCURSAL SU " & _
                        " WHERE CO.CODFORCOBRO = TC.CODFORCOBRO " & _
                        " AND CO.CODCLIENTE = C.CODCLIENTE " & _
                        " AND CO.CODEMPRESA =  " & codEmpresa & " " & _
                        " AND CO.CODSUCURSAL =  SU.CODSUCURSAL " & _
                        " AND (SELECT COUNT(M.CODCOBRANZA) FROM MOVIASIENTOMOVI M WHERE M.CODCOBRANZA = CO.CODCOBRANZA) = 0 " & condiciones & " " & _
                        " AND C.CODPLANCUENTA IS NOT NULL " & _
                        " AND TC.CODPLANCUENTA IS NOT NULL " & _
                        " GROUP BY CO.FECHACOBRO, CO.CODCOBRANZA, C.CODPLANCUENTA " & _
                        " ORDER BY FECHACOBRO, CODCOBRANZA, CUENTAHABER " & _
                        " OPEN CURSORHABER " & _
                        " FETCH NEXT FROM CURSORHABER INTO @IMPORTEHABER, @IMPORTERECIBO, @SUMATODO, " & _
                        " @SUMATODOSINCHEQUE, @DIFERENCIA, @CUENTAHABER, @CODCOBRANZA, " & _
                        " @NUMCOMPROBANTE, @FECHACOBRO, @IMPORTEREAL " & _
                        " WHILE @@FETCH_STATUS = 0 " & _
                        " BEGIN " & _
                        " INSERT @TABLA (IMPORTEHABER, IMPORTERECIBO, SUMATODO, " & _
                        " SUMATODOSINCHEQUE, DIFERENCIA, CUENTAHABER, CODCOBRANZA, " & _
                        " NUMCOMPROBANTE, FECHACOBRO, IMPORTEREAL ) " & _
                        " VALUES(@IMPORTEHABER, @IMPORTERECIBO, @SUMATODO, " & _
                        " @SUMATODOSINCHEQUE, @DIFERENCIA, @CUENTAHABER, @CODCOBRANZA, " & _
                        " @NUMCOMPROBANTE, @FECHACOBRO, @IMPORTEREAL ) " & _
                        " FETCH NEXT FROM CURSORHABER INTO @IMPORTEHABER, @IMPORTERECIBO, @SUMATODO, " & _
                        " @SUMATODOSINCHEQUE, @DIFERENCIA, @CUENTAHABER, @CODCOBRANZA, " & _
                        " @NUMCOMPROBANTE, @FECHACOBRO, @IMPORTEREAL " & _
                        " END " & _
                        " CLOSE CURSORHABER " & _
                        " DEALLOCATE CURSORHABER " & _
                        " SELECT SUM(IMPORTEHABER) AS IMPORTEHABER, SUM(IMPORTERECIBO) AS IMPORTERECIBO, SUM(SUMATODO) AS SUMATODO, " & _
                        " SUM(SUMATODOSINCHEQUE) AS SUMATODOSINCHEQUE, SUM(DIFERENCIA) AS DIFERENCIA, MAX(CUENTAHABER) AS CUENTAHABER, MAX(CODCOBRANZA), " & _
                        " MAX(NUMCOMPROBANTE) AS NUMCOMPROBANTE, FECHACOBRO AS FECHACOBRO, SUM(IMPORTEREAL) AS IMPORTEREALHABER " & _
                        " FROM @TABLA GROUP BY FECHACOBRO, CUENTAHABER ORDER BY FECHACOBRO "
            Else


                ' In the branch variant the groups are ordered by branch, so the entries line up
                ' with the headers written by the summary debit pass. The CASE caps each
                ' collection at its receipt amount, as in the detail credit query.
                sql1 = " /*COBRANZAS*/ " & _
                        " DECLARE @IMPORTEHABER NUMERIC(18,5) " & _
                        " DECLARE @IMPORTERECIBO NUMERIC(18,5) " & _
                        " DECLARE @SUMATODO NUMERIC(18,5) " & _
                        " DECLARE @SUMATODOSINCHEQUE NUMERIC(18,5) " & _
                        " DECLARE @DIFERENCIA NUMERIC(18,5) " & _
                        " DECLARE @CUENTAHABER NUMERIC(18,5) " & _
                        " DECLARE @CODCOBRANZA NUMERIC(18) " & _
                        " DECLARE @NUMCOMPROBANTE CHAR(20) " & _
                        " DECLARE @FECHACOBRO DATETIME " & _
                        " DECLARE @IMPORTEREAL NUMERIC(18,5) " & _
                        " DECLARE @CODSUCURSAL NUMERIC(9) " & _
                        " DECLARE @NUMSUCURSAL CHAR(5) " & _
                        " DECLARE @TABLA TABLE( " & _
                        " IMPORTEHABER NUMERIC(18,5), " & _
                        " IMPORTERECIBO NUMERIC(18,5), " & _
                        " SUMATODO NUMERIC(18,5), " & _
                        " SUMATODOSINCHEQUE NUMERIC(18,5), " & _
                        " DIFERENCIA NUMERIC(18,5), " & _
                        " CUENTAHABER NUMERIC(18), " & _
                        " CODCOBRANZA NUMERIC(18), " & _
                        " NUMCOMPROBANTE CHAR(20), " & _
                        " FECHACOBRO DATETIME, " & _
                        " IMPORTEREAL NUMERIC(18,5), " & _
                        " CODSUCURSAL NUMERIC(9), " & _
                        " NUMSUCURSAL CHAR(5)) " & _
                        " DECLARE CURSORHABER CURSOR STATIC FOR " & _
                        " SELECT SUM(CO.IMPORTECOBRO * CO.COTIZACION1) AS IMPORTEHABER, " & _
                        " MAX((CO.IMPORTERECIBO * CO.COTIZACION1MR)) AS IMPORTERECIBO, " & _
                        " (SELECT SUM((B.IMPORTECOBRO * B.COTIZACION1)) FROM COBRANZAS B WHERE B.CODCOBRANZA = CO.CODCOBRANZA) AS SUMATODO, " & _
                        " ISNULL((SELECT SUM((B.IMPORTECOBRO  * B.COTIZACION1)) FROM COBRANZAS B " & _
                        " INNER JOIN TIPOFORMACOBRO TF ON B.CODFORCOBRO = TF.CODFORCOBRO " & _
                        " WHERE NUMFORCOBRO <> 'CHE' AND B.CODCOBRANZA = CO.CODCOBRANZA ),0) AS SUMATODOSINCHEQUE, " & _
                        " (MAX((CO.IMPORTERECIBO  * CO.COTIZACION1MR))- (ISNULL((SELECT SUM((B.IMPORTECOBRO  * B.COTIZACION1)) FROM COBRANZAS B " & _
                        " INNER JOIN TIPOFORMACOBRO TF ON B.CODFORCOBRO = TF.CODFORCOBRO " & _
                        " WHERE NUMFORCOBRO <> 'CHE' AND B.CODCOBRANZA = CO.CODCOBRANZA ),0))) AS DIFERENCIA, " & _
                        " MAX(C.CODPLANCUENTA) AS CUENTAHABER, MAX(CO.CODCOBRANZA) AS CODCOBRANZA, " & _
                        " MAX(CO.NUMCOMPROBANTE) AS NUMCOMPROBANTE, MAX(CO.FECHACOBRO) AS FECHACOBRO, " & _
                        " CASE WHEN (SELECT SUM((B.IMPORTECOBRO * B.COTIZACION1)) FROM COBRANZAS B WHERE B.CODCOBRANZA = CO.CODCOBRANZA) > " & _
                        " MAX((CO.IMPORTERECIBO * CO.COTIZACION1MR)) " & _
                        " THEN " & _
                        " MAX((CO.IMPORTERECIBO  * CO.COTIZACION1MR))  " & _
                        " ELSE SUM(CO.IMPORTECOBRO * CO.COTIZACION1) END AS DIF, " & _
                        " CO.CODSUCURSAL AS CODSUCURSAL, MAX(RTRIM(SU.NUMSUCURSAL)) AS NUMSUCURSAL " & _
                        " FROM COBRANZAS CO, CLIENTES C, TIPOFORMACOBRO TC, SUCURSAL SU " & _
                        " WHERE CO.CODFORCOBRO = TC.CODFORCOBRO " & _
                        " AND CO.CODCLIENTE = C.CODCLIENTE " & _
                        " AND CO.CODEMPRESA =    " & codEmpresa & " " & _
                        " AND CO.CODSUCURSAL =  SU.CODSUCURSAL " & _
                        " AND (SELECT COUNT(M.CODCOBRANZA) FROM MOVIASIENTOMOVI M WHERE M.CODCOBRANZA = CO.CODCOBRANZA) = 0 " & _
                        " " & condiciones & " " & _
                        " AND C.CODPLANCUENTA IS NOT NULL " & _
                        " AND TC.CODPLANCUENTA IS NOT NULL " & _
                        " GROUP BY CO.CODSUCURSAL, CO.CODCOBRANZA, C.CODPLANCUENTA " & _
                        " ORDER BY CO.CODSUCURSAL, CO.CODCOBRANZA, CUENTAHABER " & _
                        " OPEN CURSORHABER " & _
                        " FETCH NEXT FROM CURSORHABER INTO @IMPORTEHABER, @IMPORTERECIBO, @SUMATODO, " & _
                        " @SUMATODOSINCHEQUE, @DIFERENCIA, @CUENTAHABER, @CODCOBRANZA, " & _
                        " @NUMCOMPROBANTE, @FECHACOBRO, @IMPORTEREAL, @CODSUCURSAL, @NUMSUCURSAL " & _
                        " WHILE @@FETCH_STATUS = 0 " & _
                        " BEGIN " & _
                        " INSERT @TABLA (IMPORTEHABER, IMPORTERECIBO, SUMATODO, " & _
                        " SUMATODOSINCHEQUE, DIFERENCIA, CUENTAHABER, CODCOBRANZA, " & _
                        " NUMCOMPROBANTE, FECHACOBRO, IMPORTEREAL, CODSUCURSAL, NUMSUCURSAL ) " & _
                        " VALUES(@IMPORTEHABER, @IMPORTERECIBO, @SUMATODO, " & _
                        " @SUMATODOSINCHEQUE, @DIFERENCIA, @CUENTAHABER, @CODCOBRANZA, " & _
                        " @NUMCOMPROBANTE, @FECHACOBRO, @IMPORTEREAL, @CODSUCURSAL, @NUMSUCURSAL ) " & _
                        " FETCH NEXT FROM CURSORHABER INTO @IMPORTEHABER, @IMPORTERECIBO, @SUMATODO, " & _
                        " @SUMATODOSINCHEQUE, @DIFERENCIA, @CUENTAHABER, @CODCOBRANZA, " & _
                        " @NUMCOMPROBANTE, @FECHACOBRO, @IMPORTEREAL, @CODSUCURSAL, @NUMSUCURSAL " & _
                        " END " & _
                        " CLOSE CURSORHABER " & _
                        " DEALLOCATE CURSORHABER " & _
                        " SELECT SUM(IMPORTEHABER) AS IMPORTEHABER, SUM(IMPORTERECIBO) AS IMPORTERECIBO, SUM(SUMATODO) AS SUMATODO, " & _
                        " SUM(SUMATODOSINCHEQUE) AS SUMATODOSINCHEQUE, SUM(DIFERENCIA) AS DIFERENCIA, MAX(CUENTAHABER) AS CUENTAHABER, MAX(CODCOBRANZA) AS CODCOBRANZA, " & _
                        " MAX(NUMCOMPROBANTE) AS NUMCOMPROBANTE, MAX(FECHACOBRO) AS FECHACOBRO, SUM(IMPORTEREAL) AS IMPORTEREALHABER, MAX(CODSUCURSAL) AS CODSUCURSAL, MAX(RTRIM(NUMSUCURSAL)) AS NUMSUCURSAL " & _
                        " FROM @TABLA GROUP BY CODSUCURSAL, CUENTAHABER" & _
                        " ORDER BY CODSUCURSAL "
            End If

            ' cmd still holds the connection and any earlier settings. Only the command text
            ' changes before the second read.
            cmd.Connection = cnn
            cmd.CommandText = sql1
            dr = cmd.ExecuteReader
            ' cont, z and codSucursalHaber do for the credit rows what m, j and k did for the
            ' debit rows.
            Dim cont As Integer = 1
            Dim z As Date
            Dim codSucursalHaber As Long
            ' Each credit row adds one line to an entry whose header was written in the debit
            ' pass. codAsiento is recomputed from ii and the group changes, and numMov continues
            ' after the entry's debit lines.
            While dr.Read
                If tipo_detalle = True Then
                    ' The comment text is built the same way as for the debit lines, so both sides
                    ' of an entry share the same description.
                    comentarioD = "Cobros a Clientes del " & dr.Item("FECHACOBRO")
                Else
                    comentarioD = "Cobros a Clientes " & fechaDesde & " al " & fechaHasta & " Suc. " & dr.Item("NUMSUCURSAL")
                End If

                If tipo_detalle = True Then
                    importeHaber = dr.Item("IMPORTEREALHABER")
                    importeHaber = importeHaber.Replace(".", "")
                    importeHaber = importeHaber.Replace(",", ".")
                    cuentaH = dr.Item("CUENTAHABER")
                    ' IMPORTERECIBO is the sum over the group of each collection's largest
                    ' converted receipt value. It is kept as a ready literal in case it is the
                    ' smaller amount.
                    concepto = dr.Item("IMPORTERECIBO")
                    concepto = concepto.Replace(".", "")
                    concepto = concepto.Replace(",", ".")
                    If cont = 1 Then
                        z = dr.Item("FECHACOBRO")
                        codAsiento = ii
                        numMov = codMov(codAsiento) + 1
                    Else
                        ' A new date moves to the next entry code. This assumes the dates come
                        ' back in the same sequence as in the debit pass. A date missing there
                        ' would shift entries, and an index past codMov's end raises an exception
                        ' that the Catch turns into the error message.
                        If z <> dr.Item("FECHACOBRO") Then
                            z = dr.Item("FECHACOBRO")
                            codAsiento = codAsiento + 1
                            numMov = codMov(codAsiento) + 1
                        Else
                            ' Further credit lines of the same entry simply take the next number.
                            numMov = numMov + 1
                        End If
                    End If
                    ' The credit amount is the smaller of the two totals. For example, with
                    ' IMPORTEREALHABER 1100 and IMPORTERECIBO 1000, the line credits 1000
                    ' (concepto); with 900 and 1000, it credits 900. The comparison is between the
                    ' row's values themselves, not the reformatted strings.
                    If dr.Item("IMPORTEREALHABER") > dr.Item("IMPORTERECIBO") Then
                        sql = sql & _
                            "INSERT INTO MOVIASIENTODET" & _
                            "(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER)" & _
                            " VALUES(" & numMov & ", " & codAsiento & ", " & _
                            "" & cuentaH & ", '" & comentarioD & "' , " & _
                            "" & 0 & ", " & concepto & ") " & vbCrLf
                    Else
                        sql = sql & _
                            "INSERT INTO MOVIASIENTODET" & _
                            "(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER)" & _
                            " VALUES(" & numMov & ", " & codAsiento & ", " & _
                            "" & cuentaH & ", '" & comentarioD & "' , " & _
                            "" & 0 & ", " & importeHaber & ") " & vbCrLf
                    End If
                Else
                    'modificacion
                    importeHaber = dr.Item("IMPORTEREALHABER")
                    ' The credit values are reformatted in the same way as in the detail branch,
                    ' before the entry line is numbered.
                    importeHaber = importeHaber.Replace(".", "")
                    importeHaber = importeHaber.Replace(",", ".")
                    cuentaH = dr.Item("CUENTAHABER")
                    concepto = dr.Item("IMPORTERECIBO")
                    concepto = concepto.Replace(".", "")
                    concepto = concepto.Replace(",", ".")

                    ' The branch-mode credit numbering mirrors the debit pass: it starts from ii
                    ' and moves to the next code on each branch change.
                    If cont = 1 Then
                        codSucursalHaber = dr.Item("CODSUCURSAL")
                        codAsiento = ii
                        numMov = codMov(codAsiento) + 1
                    Else
                        ' This relies on the credit rows coming back in the same order of branches
                        ' as the debit rows, so that codAsiento points at the header written for
                        ' that branch.
                        If codSucursalHaber <> dr.Item("CODSUCURSAL") Then
                            codSucursalHaber = dr.Item("CODSUCURSAL")
                            codAsiento = codAsiento + 1
                            numMov = codMov(codAsiento) + 1
                        Else
                            numMov = numMov + 1
                        End If
                    End If
                    ' Here the test uses IMPORTEHABER, the plain sum of collected amounts, rather
                    ' than IMPORTEREALHABER. The line written is still either the receipt total or
                    ' IMPORTEREALHABER.
                    If dr.Item("IMPORTEHABER") > dr.Item("IMPORTERECIBO") Then
                        sql = sql & _
                            "INSERT INTO MOVIASIENTODET" & _
                            "(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER)" & _
                            " VALUES(" & numMov & ", " & codAsiento & ", " & _
                            "" & cuentaH & ", '" & comentarioD & "' , " & _
                            "" & 0 & ", " & concepto & ") " & vbCrLf
                    Else
                        sql = sql & _
                            "INSERT INTO MOVIASIENTODET" & _
                            "(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER)" & _
                            " VALUES(" & numMov & ", " & codAsiento & ", " & _
                            "" & cuentaH & ", '" & comentarioD & "' , " & _
                            "" & 0 & ", " & importeHaber & ") " & vbCrLf
                    End If
                    'end modificacion
                End If
                ' cont only marks whether the current row is the first.
                cont = cont + 1
            End While
            '*********************************************************************************
            If tipo_detalle = True And sql <> "" Then
                ' The collections are ordered by date, and a new date gets the next code. For
                ' example, with collections on D1, D1 and D2, the first two link to ii and the
                ' third to ii + 1. condiciones must be the same text used in the read queries.
                sql = sql & _
                                    " DECLARE @CODASIENTO NUMERIC(25) " & _
                                    " DECLARE @CODCOBRANZA NUMERIC(18) " & _
                                    " DECLARE @FECHACOBRO DATETIME " & _
                                    " DECLARE @FECHA DATETIME " & _
                                    " DECLARE @ORDENFECHA DATETIME " & _
                                    " DECLARE @AUX INT " & _
                                    " DECLARE @CODASIENTOINI NUMERIC(25) " & _
                                    " SET @CODASIENTOINI = " & ii & "  " & _
                                    " SET @AUX = 0 " & _
                                    " DECLARE CURSORMOVIASIENTOMOVI CURSOR STATIC FOR " & _
                                    " SELECT MAX(CO.CODCOBRANZA) AS CODCOBRANZA, MAX(CO.FECHACOBRO) AS FECHACOBRO, " & _
                                    " CAST(MAX(CO.FECHACOBRO) AS DATETIME) AS ORDENFECHA " & _
                                    " FROM COBRANZAS CO, CLIENTES C, " & _
                                    " TIPOFORMACOBRO TC, SUCURSAL SU " & _
                                    " WHERE CO.CODFORCOBRO = TC.CODFORCOBRO " & _
                                    " AND CO.CODCLIENTE = C.CODCLIENTE " & _
                                    " AND CO.CODEMPRESA =     " & codEmpresa & " " & _
                                    " AND CO.CODSUCURSAL = SU.CODSUCURSAL " & _
                                    " AND C.CODPLANCUENTA IS NOT NULL " & _
                                    " AND TC.CODPLANCUENTA IS NOT NULL " & _
                                    " AND (SELECT COUNT(M.CODCOBRANZA) FROM MOVIASIENTOMOVI M WHERE M.CODCOBRANZA = CO.CODCOBRANZA) = 0  " & condiciones & " " & _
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

                ' The summary variant walks collections ordered by branch and raises
                ' @CODASIENTOINI whenever the branch changes. This matches the
                ' one-header-per-branch numbering. @CODASIENTO is declared but the loop only uses
                ' @CODASIENTOINI.
                sql = sql & " DECLARE @CODASIENTO NUMERIC(25) " & _
                                    " DECLARE @CODCOBRANZA NUMERIC(18) " & _
                                    " DECLARE @CODSUCURSAL NUMERIC(9) " & _
                                    " DECLARE @SUCURSAL NUMERIC(9) " & _
                                    " DECLARE @AUX INT " & _
                                    " DECLARE @CODASIENTOINI NUMERIC(25) " & _
                                    " SET @CODASIENTOINI = " & ii & " " & _
                                    " SET @AUX = 0 " & _
                                    " DECLARE CURSORMOVIASIENTOMOVI CURSOR STATIC FOR " & _
                                    " SELECT CO.CODCOBRANZA AS CODCOBRANZA, MAX(CO.CODSUCURSAL) AS CODSUCURSAL " & _
                                    " FROM COBRANZAS CO, CLIENTES C, " & _
                                    " TIPOFORMACOBRO TC, SUCURSAL SU " & _
                                    " WHERE  CO.CODFORCOBRO = TC.CODFORCOBRO " & _
                                    " AND CO.CODCLIENTE = C.CODCLIENTE " & _
                                    " AND CO.CODEMPRESA =   " & codEmpresa & " " & _
                                    " AND CO.CODSUCURSAL = SU.CODSUCURSAL " & _
                                    " AND C.CODPLANCUENTA IS NOT NULL " & _
                                    " AND TC.CODPLANCUENTA IS NOT NULL " & _
                                    " AND (SELECT COUNT(M.CODCOBRANZA) FROM MOVIASIENTOMOVI M WHERE M.CODCOBRANZA = CO.CODCOBRANZA) = 0  " & condiciones & " " & _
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
            ' An empty script means the debit query found no rows. The method returns this message
            ' without opening a transaction, and Finally still closes both connections.
            If sql = "" Then
                CobranzasCliente = "No existen comprobantes para la integración!"
                Exit Function
            End If
        Catch ex As Exception
            ' Any failure while reading or building the script shows the full exception in a
            ' dialog and returns the generic message. Nothing has been written to the database at
            ' this point.
            MsgBox(ex.ToString)
            CobranzasCliente = "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
            Exit Function
        Finally
            ser.Cerrar(cnn)
            ser.Cerrar(cnn1)
        End Try
        Try
            ' The script runs on a new connection inside one named transaction. Headers, lines and
            ' links are therefore committed together or not at all. If nothing is committed, no
            ' collection is linked, so a later run selects the same collections again.
            ser = New BD.ABD
            cnn = New SqlConnection
            cnn = ser.Abrir

            myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "IntegracionContableCobranzas")
            cmd.Connection = cnn
            cmd.Transaction = myTrans
            cmd.CommandText = sql
            ' The whole accumulated script is sent as a single command. Any statement that fails
            ' raises here, before Commit.
            cmd.ExecuteNonQuery()
            myTrans.Commit()

        Catch ex As Exception
            MsgBox(ex.ToString)
            ' The rollback is attempted by the transaction's name. If it fails because the
            ' transaction or its connection is already gone, the error is ignored and the generic
            ' message is returned at 697. Otherwise the rollback error is shown as well.
            Try
                myTrans.Rollback("IntegracionContableCobranzas")
            Catch ex1 As Exception
                If myTrans Is Nothing OrElse myTrans.Connection Is Nothing Then
                Else
                    MsgBox(ex1.ToString)
                    CobranzasCliente = "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                    Exit Function
                End If
            Finally
            End Try
            CobranzasCliente = "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
            Exit Function
        Finally
            ' The connection is closed whether the transaction committed or not.
            ser.Cerrar(cnn)
        End Try
        ' This message is returned only after Commit succeeded.
        CobranzasCliente = "El proceso de integración ha culminado satisfactoriamente!"

    End Function

End Class
End Namespace
