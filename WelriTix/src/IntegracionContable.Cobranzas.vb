Imports System.Data.SqlClient
Imports BD
Imports Funcion.Cadenas
Namespace WelriTix
Partial Public Class IntegracionContable

    ''' <summary>
    ''' Pulls pending collections in two reads (debits by payment-form account, credits by client
    ''' account), builds one SQL batch of MOVIASIENTO, MOVIASIENTODET and MOVIASIENTOMOVI inserts,
    ''' and executes it in one transaction. With tipo_detalle each collection gets its own entry
    ''' dated on its collection date; without it a single entry dated fecha_asiento holds one line
    ''' per account. The result is always a message string, and exceptions are shown with MsgBox
    ''' rather than thrown.
    ''' </summary>
    Public Function Cobranzas(ByVal codEmpresa As Long, ByVal codUsuario As Long, ByVal codMonedaPrincipal As Long, _
                  ByVal fecha_asiento As Date, ByVal tipo_detalle As Boolean)
        ' codAV keeps the first entry number so the credit pass and the link loop can restart from
        ' it. codAsiento is the current entry, codDetAsiento the line inside it, j the
        ' NUMMOVIMIENTO value per header, and codSistemas the CODSISTEMAS column value.
        Dim codAV, codAsiento, j, codDetAsiento, codSistemas As Long
        ' MuestraDetalle is indexed by entry number and keeps each entry's last debit line, so
        ' that entry's credit lines continue after it. Indices below codAV stay unused.
        Dim MuestraDetalle() As Long
        ' codCobranza holds the previous row's collection in both loops, so a change in it marks
        ' the start of another entry.
        Dim codCobranza As Long

        ' sql is first the debit query and is then reused as the INSERT batch, so it is cleared
        ' before either use.
        sql = ""
        ' Detail debit query: one row per collection and payment-form account. DIF is the receipt
        ' minus the non-'CHE' payments when the payments exceed the receipt (amounts times
        ' COTIZACION1, receipt times COTIZACION1MR) and the group's form is 'CHE'; otherwise it is
        ' the group's own sum. Example: receipt 1000, cash 300, check 900 gives check 700 and cash
        ' 300. Collections with a MOVIASIENTOMOVI row are excluded.
        If tipo_detalle Then
            sql = " /*COBRANZAS*/ " + vbCrLf + _
            " SELECT SUM(CO.IMPORTECOBRO * CO.COTIZACION1) AS IMPORTEDEBE, " + vbCrLf + _
            " SUM((CO.IMPORTERECIBO * CO.COTIZACION1MR)) AS IMPORTERECIBO, " + vbCrLf + _
            " (SELECT SUM((B.IMPORTECOBRO * B.COTIZACION1)) FROM COBRANZAS B WHERE B.CODCOBRANZA = CO.CODCOBRANZA) AS SUMATODO, " + vbCrLf + _
            " ISNULL((SELECT SUM((B.IMPORTECOBRO  * B.COTIZACION1)) FROM COBRANZAS B " + vbCrLf + _
            " INNER JOIN TIPOFORMACOBRO TF ON B.CODFORCOBRO = TF.CODFORCOBRO " + vbCrLf + _
            " WHERE NUMFORCOBRO <> 'CHE' AND B.CODCOBRANZA = CO.CODCOBRANZA ),0) AS SUMATODOSINCHEQUE, " + vbCrLf + _
            " (SUM((CO.IMPORTERECIBO  * CO.COTIZACION1MR))- (ISNULL((SELECT SUM((B.IMPORTECOBRO  * B.COTIZACION1)) FROM COBRANZAS B " + vbCrLf + _
            " INNER JOIN TIPOFORMACOBRO TF ON B.CODFORCOBRO = TF.CODFORCOBRO " + vbCrLf + _
            " WHERE NUMFORCOBRO <> 'CHE' AND B.CODCOBRANZA = CO.CODCOBRANZA ),0))) AS DIFERENCIA, " + vbCrLf + _
            " MAX(TC.CODPLANCUENTA) AS CUENTADEBE, MAX(CO.CODCOBRANZA) AS CODCOBRANZA, " + vbCrLf + _
            " MAX(CO.NUMCOMPROBANTE) AS NUMCOMPROBANTE, MAX(CO.FECHACOBRO) AS FECHACOBRO, " + vbCrLf + _
            " CASE WHEN ((SELECT SUM((B.IMPORTECOBRO * B.COTIZACION1)) FROM COBRANZAS B WHERE B.CODCOBRANZA = CO.CODCOBRANZA) >  MAX((CO.IMPORTERECIBO * CO.COTIZACION1MR))) " + vbCrLf + _
            " AND (SELECT NUMFORCOBRO FROM TIPOFORMACOBRO T WHERE T.CODFORCOBRO = MAX(CO.CODFORCOBRO)) = 'CHE' " + vbCrLf + _
            " THEN  (MAX((CO.IMPORTERECIBO  * CO.COTIZACION1MR)) - (ISNULL((SELECT SUM((B.IMPORTECOBRO  * B.COTIZACION1)) FROM COBRANZAS B " + vbCrLf + _
            " INNER JOIN TIPOFORMACOBRO TF ON B.CODFORCOBRO = TF.CODFORCOBRO " + vbCrLf + _
            " WHERE NUMFORCOBRO <> 'CHE' AND B.CODCOBRANZA = CO.CODCOBRANZA),0))) " + vbCrLf + _
            " ELSE SUM(CO.IMPORTECOBRO * CO.COTIZACION1) END AS DIF " + vbCrLf + _
            " FROM COBRANZAS CO, CLIENTES C, TIPOFORMACOBRO TC " + vbCrLf + _
            " WHERE CO.CODCLIENTE = C.CODCLIENTE " + vbCrLf + _
            " AND CO.CODFORCOBRO = TC.CODFORCOBRO " + vbCrLf + _
            " AND TC.CODPLANCUENTA IS NOT NULL " + vbCrLf + _
            " AND C.CODPLANCUENTA IS NOT NULL " + vbCrLf + _
            " AND CO.CODEMPRESA =  " & codEmpresa & " " + vbCrLf + _
            " AND CO.CODSUCURSAL =  " & sucursal & " " + vbCrLf + _
            " AND (SELECT COUNT(M.CODCOBRANZA) " + vbCrLf + _
            " FROM MOVIASIENTOMOVI M WHERE M.CODCOBRANZA = CO.CODCOBRANZA) = 0  " & condiciones & " " + vbCrLf + _
            " GROUP BY CO.CODCOBRANZA, TC.CODPLANCUENTA ORDER BY FECHACOBRO, CO.CODCOBRANZA, CUENTADEBE "
        Else
            ' Summary debit query. The cursor copies the per-collection-and-account rows into
            ' @TABLA, and its ten SELECT columns are fetched by position, so DIF ends up in
            ' @IMPORTEREAL. The closing SELECT groups by CUENTADEBE and returns one row per
            ' account, with IMPORTEREALDEBE as the summed DIF. The cursor SELECT, both FETCH lists
            ' and @TABLA must change together.
            sql = " /*COBRANZAS*/ " + vbCrLf + _
            " DECLARE @IMPORTEDEBE NUMERIC(18,5) " + vbCrLf + _
            " DECLARE @IMPORTERECIBO NUMERIC(18,5) " + vbCrLf + _
            " DECLARE @SUMATODO NUMERIC(18,5) " + vbCrLf + _
            " DECLARE @SUMATODOSINCHEQUE NUMERIC(18,5) " + vbCrLf + _
            " DECLARE @DIFERENCIA NUMERIC(18,5) " + vbCrLf + _
            " DECLARE @CUENTADEBE NUMERIC(18,5) " + vbCrLf + _
            " DECLARE @CODCOBRANZA NUMERIC(18) " + vbCrLf + _
            " DECLARE @NUMCOMPROBANTE CHAR(20) " + vbCrLf + _
            " DECLARE @FECHACOBRO DATETIME " + vbCrLf + _
            " DECLARE @IMPORTEREAL NUMERIC(18,5) " + vbCrLf + _
            " DECLARE @TABLA TABLE( " + vbCrLf + _
            " IMPORTEDEBE NUMERIC(18,5), " + vbCrLf + _
            " IMPORTERECIBO NUMERIC(18,5), " + vbCrLf + _
            " SUMATODO NUMERIC(18,5), " + vbCrLf + _
            " SUMATODOSINCHEQUE NUMERIC(18,5), " + vbCrLf + _
            " DIFERENCIA NUMERIC(18,5), " + vbCrLf + _
            " CUENTADEBE NUMERIC(18), " + vbCrLf + _
            " CODCOBRANZA NUMERIC(18), " + vbCrLf + _
            " NUMCOMPROBANTE CHAR(20), " + vbCrLf + _
            " FECHACOBRO DATETIME, " + vbCrLf + _
            " IMPORTEREAL NUMERIC(18,5)) " + vbCrLf + _
            " DECLARE CURSORDEBE CURSOR " + vbCrLf + _
            " FOR " + vbCrLf + _
            " SELECT SUM(CO.IMPORTECOBRO * CO.COTIZACION1) AS IMPORTEDEBE, " + vbCrLf + _
            " MAX((CO.IMPORTERECIBO * CO.COTIZACION1MR)) AS IMPORTERECIBO, " + vbCrLf + _
            " (SELECT SUM((B.IMPORTECOBRO * B.COTIZACION1)) FROM COBRANZAS B WHERE B.CODCOBRANZA = CO.CODCOBRANZA) AS SUMATODO, " + vbCrLf + _
            " ISNULL((SELECT SUM((B.IMPORTECOBRO  * B.COTIZACION1)) FROM COBRANZAS B " + vbCrLf + _
            " INNER JOIN TIPOFORMACOBRO TF ON B.CODFORCOBRO = TF.CODFORCOBRO " + vbCrLf + _
            " WHERE NUMFORCOBRO <> 'CHE' AND B.CODCOBRANZA = CO.CODCOBRANZA ),0) AS SUMATODOSINCHEQUE, " + vbCrLf + _
            " (MAX((CO.IMPORTERECIBO  * CO.COTIZACION1MR))- (ISNULL((SELECT SUM((B.IMPORTECOBRO  * B.COTIZACION1)) FROM COBRANZAS B " + vbCrLf + _
            " INNER JOIN TIPOFORMACOBRO TF ON B.CODFORCOBRO = TF.CODFORCOBRO " + vbCrLf + _
            " WHERE NUMFORCOBRO <> 'CHE' AND B.CODCOBRANZA = CO.CODCOBRANZA ),0))) AS DIFERENCIA, " + vbCrLf + _
            " MAX(TC.CODPLANCUENTA) AS CUENTADEBE, MAX(CO.CODCOBRANZA) AS CODCOBRANZA, " + vbCrLf + _
            " MAX(CO.NUMCOMPROBANTE) AS NUMCOMPROBANTE,MAX(CO.FECHACOBRO) AS FECHACOBRO, " + vbCrLf + _
            " CASE WHEN (SELECT SUM((B.IMPORTECOBRO * B.COTIZACION1)) FROM COBRANZAS B WHERE B.CODCOBRANZA = CO.CODCOBRANZA) >  MAX((CO.IMPORTERECIBO * CO.COTIZACION1MR)) " + vbCrLf + _
            " AND (SELECT NUMFORCOBRO FROM TIPOFORMACOBRO T WHERE T.CODFORCOBRO = MAX(CO.CODFORCOBRO)) = 'CHE' " + vbCrLf + _
            " THEN  (MAX((CO.IMPORTERECIBO  * CO.COTIZACION1MR)) - (ISNULL((SELECT SUM((B.IMPORTECOBRO  * B.COTIZACION1)) FROM COBRANZAS B " + vbCrLf + _
            " INNER JOIN TIPOFORMACOBRO TF ON B.CODFORCOBRO = TF.CODFORCOBRO " + vbCrLf + _
            " WHERE NUMFORCOBRO <> 'CHE' AND B.CODCOBRANZA = CO.CODCOBRANZA),0))) " + vbCrLf + _
            " ELSE SUM(CO.IMPORTECOBRO * CO.COTIZACION1) END AS DIF " + vbCrLf + _
            " FROM COBRANZAS CO, CLIENTES C, TIPOFORMACOBRO TC " + vbCrLf + _
            " WHERE CO.CODCLIENTE = C.CODCLIENTE " + vbCrLf + _
            " AND CO.CODFORCOBRO = TC.CODFORCOBRO " + vbCrLf + _
            " AND TC.CODPLANCUENTA IS NOT NULL " + vbCrLf + _
            " AND C.CODPLANCUENTA IS NOT NULL " + vbCrLf + _
            " AND CO.CODEMPRESA =    " & codEmpresa & " " + vbCrLf + _
            " AND CO.CODSUCURSAL =   " & sucursal & " " + vbCrLf + _
            " AND (SELECT COUNT(M.CODCOBRANZA) " + vbCrLf + _
            " FROM MOVIASIENTOMOVI M WHERE M.CODCOBRANZA = CO.CODCOBRANZA) = 0 " & condiciones & " " + vbCrLf + _
            " GROUP BY CO.CODCOBRANZA, TC.CODPLANCUENTA ORDER BY FECHACOBRO, CO.CODCOBRANZA, CUENTADEBE " + vbCrLf + _
            " OPEN CURSORDEBE " + vbCrLf + _
            " FETCH NEXT FROM CURSORDEBE INTO @IMPORTEDEBE, @IMPORTERECIBO, @SUMATODO, " + vbCrLf + _
            " @SUMATODOSINCHEQUE, @DIFERENCIA, @CUENTADEBE, @CODCOBRANZA, " + vbCrLf + _
            " @NUMCOMPROBANTE, @FECHACOBRO, @IMPORTEREAL " + vbCrLf + _
            " WHILE @@FETCH_STATUS = 0 " + vbCrLf + _
            " BEGIN " + vbCrLf + _
            " INSERT @TABLA (IMPORTEDEBE, IMPORTERECIBO, SUMATODO, " + vbCrLf + _
            " SUMATODOSINCHEQUE, DIFERENCIA, CUENTADEBE, CODCOBRANZA, " + vbCrLf + _
            " NUMCOMPROBANTE, FECHACOBRO, IMPORTEREAL ) " + vbCrLf + _
            " VALUES(@IMPORTEDEBE, @IMPORTERECIBO, @SUMATODO, " + vbCrLf + _
            " @SUMATODOSINCHEQUE, @DIFERENCIA, @CUENTADEBE, @CODCOBRANZA, " + vbCrLf + _
            " @NUMCOMPROBANTE, @FECHACOBRO, @IMPORTEREAL ) " + vbCrLf + _
            " FETCH NEXT FROM CURSORDEBE INTO @IMPORTEDEBE, @IMPORTERECIBO, @SUMATODO, " + vbCrLf + _
            " @SUMATODOSINCHEQUE, @DIFERENCIA, @CUENTADEBE, @CODCOBRANZA, " + vbCrLf + _
            " @NUMCOMPROBANTE, @FECHACOBRO, @IMPORTEREAL " + vbCrLf + _
            " END " + vbCrLf + _
            " CLOSE CURSORDEBE " + vbCrLf + _
            " DEALLOCATE CURSORDEBE " + vbCrLf + _
            " SELECT SUM(IMPORTEDEBE) AS IMPORTEDEBE, SUM(IMPORTERECIBO) AS IMPORTERECIBO, SUM(SUMATODO) AS SUMATODO, " + vbCrLf + _
            " SUM(SUMATODOSINCHEQUE) AS SUMATODOSINCHEQUE, SUM(DIFERENCIA) AS DIFERENCIA, MAX(CUENTADEBE) AS CUENTADEBE, MAX(CODCOBRANZA), " + vbCrLf + _
            " MAX(NUMCOMPROBANTE) AS NUMCOMPROBANTE, MAX(FECHACOBRO) AS FECHACOBRO, SUM(IMPORTEREAL) AS IMPORTEREALDEBE FROM @TABLA " + _
            "GROUP BY CUENTADEBE "
        End If
        ' This block only reads and builds text. The second connection is needed because the
        ' credit reader on cnn is still open while the link query runs.
        Try

            ser = New ABD
            cnn = New SqlClient.SqlConnection
            cnn = ser.Abrir

            ser = New ABD
            cnn1 = New SqlClient.SqlConnection
            cnn1 = ser.Abrir

            'aqui obtenemos el maximo codigo de asiento
            codAsiento = sentFuncion.MaximoMas1("CODASIENTO", "MOVIASIENTO", cnn)
            ' codAV remembers the first entry number, and line numbering starts at 1.
            codAV = codAsiento
            codDetAsiento = 1
            'aqui obtenemos el numero de movimiento
            j = sentFuncion.MaximoMas1("NUMMOVIMIENTO", "MOVIASIENTO", cnn)

            dt = New DataTable
            ' Rates are taken from the first row of the rate table for the current date, not
            ' fecha_asiento; with no row, Rows(0) throws and the generic error message is
            ' returned.
            dt = sentFuncion.Moneda_Cotizacion(codEmpresa, codMonedaPrincipal, Now.ToShortDateString).Tables("Table")

            cotizacion1 = dt.Rows(0).Item("Cotizacion1venta")
            ' Converts a locale-formatted amount into an SQL literal: thousands dots are removed
            ' and the decimal comma becomes a dot, so "1.234,50" turns into "1234.50". Every
            ' amount below gets the same treatment and assumes a decimal comma.
            cotizacion1 = cotizacion1.Replace(".", "")
            cotizacion1 = cotizacion1.Replace(",", ".")
            cotizacion2 = dt.Rows(0).Item("Cotizacion2venta")
            cotizacion2 = cotizacion2.Replace(".", "")
            cotizacion2 = cotizacion2.Replace(",", ".")

            cmd.Connection = cnn
            cmd.CommandText = sql
            ' The debit reader stays open for the loop and is closed after it.
            dr = cmd.ExecuteReader

            Dim Halinea As String
            ' codSistemas goes into CODSISTEMAS of every header written here.
            codSistemas = sentFuncion.Validar_Tabla("CODSISTEMAS", "SISTEMAS", "NUMSISTEMAS", 3, codEmpresa)
            sql = ""
            ' The summary header is added only when the debit query has rows, so an empty result
            ' leaves sql empty for the check near the end.
            If Not tipo_detalle Then
                If dr.HasRows Then
                    sql = ""
                    sql = "INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, " + vbCrLf + _
                    "CODUSUARIO, CODEMPRESA, CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, " + vbCrLf + _
                    "COTIZACION1, COTIZACION2) " + vbCrLf + _
                    "VALUES(" & codAsiento & ", " & sucursal & ", " & codSistemas & ", 1, " + vbCrLf + _
                    codUsuario & ", " & codEmpresa & ", " & cenCosto & ", " & j & ", GETDATE(), " + vbCrLf + _
                    codMonedaPrincipal & ", '" & fecha_asiento & "', " & cotizacion1 & ", " & cotizacion2 & ") " + vbCrLf
                Else
                    sql = ""
                End If

            End If
            ' cont marks the first debit row; flag says whether the current row opens a new entry
            ' and therefore needs a header.
            Dim cont As Integer = 1
            Dim flag As Integer = 1
            Do While dr.Read
                If tipo_detalle Then
                    If cont = 1 Then
                        codCobranza = dr("CODCOBRANZA")
                        codAsiento = codAV
                        codDetAsiento = 1
                        flag = 1
                    Else
                        ' A new collection saves the finished entry's last line in MuestraDetalle
                        ' before moving to the next entry number, which assumes rows of one
                        ' collection come together. In the trace, MuestraDetalle(100) becomes 2.
                        If codCobranza <> dr("CODCOBRANZA") Then
                            codCobranza = dr("CODCOBRANZA")
                            ReDim Preserve MuestraDetalle(codAsiento)
                            MuestraDetalle(codAsiento) = codDetAsiento
                            codAsiento = codAsiento + 1
                            flag = 1
                        Else
                            codDetAsiento = codDetAsiento + 1
                            flag = 0
                        End If
                    End If
                End If

                ' Each detail entry gets its own header, dated with the row's FECHACOBRO as it
                ' converts to text. Line numbering then restarts and j moves on for the next
                ' header.
                If tipo_detalle And flag = 1 Then
                    sql = sql + "INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, " + vbCrLf + _
                    "CODUSUARIO, CODEMPRESA, CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, " + vbCrLf + _
                    "COTIZACION1, COTIZACION2) " + vbCrLf + _
                    "VALUES(" & codAsiento & ", " & sucursal & ", " & codSistemas & ", 1, " + vbCrLf + _
                    codUsuario & ", " & codEmpresa & ", " & cenCosto & ", '" & j & "', GETDATE(), " + vbCrLf + _
                    codMonedaPrincipal & ", '" & dr("FECHACOBRO") & "', " & cotizacion1 & ", " & cotizacion2 & ") " & vbCrLf
                    codDetAsiento = 1
                    j = j + 1
                End If
                If tipo_detalle Then
                    ' Detail lines debit DIF, the check-adjusted amount.
                    importeDebe = dr("DIF")
                    importeDebe = importeDebe.Replace(".", "")
                    importeDebe = importeDebe.Replace(",", ".")
                    cuentaD = dr("CUENTADEBE")
                    ' The comment text has its quotes doubled before insertion so it stays a valid
                    ' SQL literal.
                    comentarioD = "Cobro s/ Doc.Nº: " + AllTrim(dr("NUMCOMPROBANTE")) + " del " & dr("FECHACOBRO")
                    sql = sql + "INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, " + vbCrLf + _
                    " COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " + vbCrLf + _
                    " VALUES(" & codDetAsiento & ", " & codAsiento & ", " & cuentaD & ", " + vbCrLf + _
                    "'" & comentarioD.Replace("'", "''") & "', " & importeDebe & ", 0) " + vbCrLf
                Else
                    ' Summary mode writes one debit line per account into the single entry, with
                    ' the summed IMPORTEREALDEBE and a comment built from fechaDesde and
                    ' fechaHasta.
                    importeDebe = dr("IMPORTEREALDEBE")
                    importeDebe = importeDebe.Replace(".", "")
                    importeDebe = importeDebe.Replace(",", ".")
                    cuentaD = dr("CUENTADEBE")
                    comentarioD = "Cobros a Clientes " & fechaDesde & " al " & fechaHasta
                    sql = sql + "INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, " + vbCrLf + _
                    "COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " + vbCrLf + _
                    "VALUES(" & codDetAsiento & ", " & codAsiento & ", " & cuentaD & ", " + vbCrLf + _
                    "'" & comentarioD.Replace("'", "''") & "', " & importeDebe & ", 0) " + vbCrLf
                End If

                ' Only summary mode advances the line here; detail mode does it when the same
                ' collection repeats.
                If Not tipo_detalle Then
                    codDetAsiento = codDetAsiento + 1
                End If
                cont = cont + 1
            Loop
            ' Saves the last entry's line count, which the loop stores only on a change of
            ' collection. In summary mode it holds the next free line, while the credit loop there
            ' simply continues from codDetAsiento.
            ReDim Preserve MuestraDetalle(codAsiento)
            MuestraDetalle(codAsiento) = codDetAsiento
            dr.Close()
            ' GroupBy makes the detail credit query return one row per collection.
            Dim GroupBy As String = ""
            sql1 = ""
            ' Detail credit query: one row per collection, credited to the client account, with
            ' IMPORTEHABER as the payment sum and IMPORTERECIBO as the receipt. It is ordered like
            ' the debit query because the loop below pairs the collections with the entries in
            ' sequence.
            If tipo_detalle Then
                GroupBy = "GROUP BY CO.CODCOBRANZA "
                sql1 = "/*COBRANZAS*/ " + vbCrLf + _
                  " SELECT SUM(CO.IMPORTECOBRO * CO.COTIZACION1) AS IMPORTEHABER, " + vbCrLf + _
                  " MAX((CO.IMPORTERECIBO * CO.COTIZACION1MR)) AS IMPORTERECIBO, " + vbCrLf + _
                  " (SELECT SUM((B.IMPORTECOBRO * B.COTIZACION1)) FROM COBRANZAS B WHERE B.CODCOBRANZA = CO.CODCOBRANZA) AS SUMATODO, " + vbCrLf + _
                  " ISNULL((SELECT SUM((B.IMPORTECOBRO  * B.COTIZACION1)) FROM COBRANZAS B " + vbCrLf + _
                  " INNER JOIN TIPOFORMACOBRO TF ON B.CODFORCOBRO = TF.CODFORCOBRO " + vbCrLf + _
                  " WHERE NUMFORCOBRO <> 'CHE' AND B.CODCOBRANZA = CO.CODCOBRANZA ),0) AS SUMATODOSINCHEQUE, " + vbCrLf + _
                  " (MAX((CO.IMPORTERECIBO  * CO.COTIZACION1MR))- (ISNULL((SELECT SUM((B.IMPORTECOBRO  * B.COTIZACION1)) FROM COBRANZAS B  " + vbCrLf + _
                  " INNER JOIN TIPOFORMACOBRO TF ON B.CODFORCOBRO = TF.CODFORCOBRO " + vbCrLf + _
                  " WHERE NUMFORCOBRO <> 'CHE' AND B.CODCOBRANZA = CO.CODCOBRANZA ),0))) AS DIFERENCIA, " + vbCrLf + _
                  " MAX(C.CODPLANCUENTA) AS CUENTAHABER, MAX(CO.CODCOBRANZA) AS CODCOBRANZA, " + vbCrLf + _
                  " MAX(CO.NUMCOMPROBANTE) AS NUMCOMPROBANTE, MAX(CO.FECHACOBRO) AS FECHACOBRO " + vbCrLf + _
                  " FROM COBRANZAS CO, CLIENTES C, TIPOFORMACOBRO TC " + vbCrLf + _
                  " WHERE CO.CODFORCOBRO = TC.CODFORCOBRO " + vbCrLf + _
                  " AND CO.CODCLIENTE = C.CODCLIENTE " + vbCrLf + _
                  " AND CO.CODEMPRESA =  " & codEmpresa & " " + vbCrLf + _
                  " AND CO.CODSUCURSAL =  " & sucursal & " " + vbCrLf + _
                  " AND (SELECT COUNT(M.CODCOBRANZA) FROM MOVIASIENTOMOVI M WHERE M.CODCOBRANZA = CO.CODCOBRANZA) = 0  " & condiciones & " " + vbCrLf + _
                  " AND C.CODPLANCUENTA IS NOT NULL " + vbCrLf + _
                  " AND TC.CODPLANCUENTA IS NOT NULL " + vbCrLf + _
                  " " & GroupBy & " " + vbCrLf + _
                  " ORDER BY FECHACOBRO, CO.CODCOBRANZA, CUENTAHABER"
            Else
                ' Summary credit query. Per collection, DIF (fetched into @IMPORTEREAL) takes the
                ' receipt when the payments exceed it, so 1200 paid against a receipt of 1000
                ' contributes 1000; otherwise it takes the payment sum. These amounts are summed
                ' per CUENTAHABER.
                sql1 = "/*COBRANZAS*/ " + vbCrLf + _
                " DECLARE @IMPORTEHABER NUMERIC(18,5) " + vbCrLf + _
                " DECLARE @IMPORTERECIBO NUMERIC(18,5) " + vbCrLf + _
                " DECLARE @SUMATODO NUMERIC(18,5) " + vbCrLf + _
                " DECLARE @SUMATODOSINCHEQUE NUMERIC(18,5) " + vbCrLf + _
                " DECLARE @DIFERENCIA NUMERIC(18,5) " + vbCrLf + _
                " DECLARE @CUENTAHABER NUMERIC(18,5) " + vbCrLf + _
                " DECLARE @CODCOBRANZA NUMERIC(18) " + vbCrLf + _
                " DECLARE @NUMCOMPROBANTE CHAR(20) " + vbCrLf + _
                " DECLARE @FECHACOBRO DATETIME " + vbCrLf + _
                " DECLARE @IMPORTEREAL NUMERIC(18,5) " + vbCrLf + _
                " DECLARE @TABLA TABLE( " + vbCrLf + _
                " IMPORTEHABER NUMERIC(18,5), " + vbCrLf + _
                " IMPORTERECIBO NUMERIC(18,5), " + vbCrLf + _
                " SUMATODO NUMERIC(18,5), " + vbCrLf + _
                " SUMATODOSINCHEQUE NUMERIC(18,5), " + vbCrLf + _
                " DIFERENCIA NUMERIC(18,5), " + vbCrLf + _
                " CUENTAHABER NUMERIC(18), " + vbCrLf + _
                " CODCOBRANZA NUMERIC(18), " + vbCrLf + _
                " NUMCOMPROBANTE CHAR(20), " + vbCrLf + _
                " FECHACOBRO DATETIME, " + vbCrLf + _
                " IMPORTEREAL NUMERIC(18,5)) " + vbCrLf + _
                " DECLARE CURSORHABER CURSOR " + vbCrLf + _
                " FOR " + vbCrLf + _
                " SELECT SUM(CO.IMPORTECOBRO * CO.COTIZACION1) AS IMPORTEHABER, " + vbCrLf + _
                " MAX((CO.IMPORTERECIBO * CO.COTIZACION1MR)) AS IMPORTERECIBO, " + vbCrLf + _
                " (SELECT SUM((B.IMPORTECOBRO * B.COTIZACION1)) FROM COBRANZAS B WHERE B.CODCOBRANZA = CO.CODCOBRANZA) AS SUMATODO, " + vbCrLf + _
                " ISNULL((SELECT SUM((B.IMPORTECOBRO  * B.COTIZACION1)) FROM COBRANZAS B " + vbCrLf + _
                " INNER JOIN TIPOFORMACOBRO TF ON B.CODFORCOBRO = TF.CODFORCOBRO " + vbCrLf + _
                " WHERE NUMFORCOBRO <> 'CHE' AND B.CODCOBRANZA = CO.CODCOBRANZA ),0) AS SUMATODOSINCHEQUE, " + vbCrLf + _
                " (MAX((CO.IMPORTERECIBO  * CO.COTIZACION1MR))- (ISNULL((SELECT SUM((B.IMPORTECOBRO  * B.COTIZACION1)) FROM COBRANZAS B " + vbCrLf + _
                " INNER JOIN TIPOFORMACOBRO TF ON B.CODFORCOBRO = TF.CODFORCOBRO " + vbCrLf + _
                " WHERE NUMFORCOBRO <> 'CHE' AND B.CODCOBRANZA = CO.CODCOBRANZA ),0))) AS DIFERENCIA, " + vbCrLf + _
                " MAX(C.CODPLANCUENTA) AS CUENTAHABER, MAX(CO.CODCOBRANZA) AS CODCOBRANZA, " + vbCrLf + _
                " MAX(CO.NUMCOMPROBANTE) AS NUMCOMPROBANTE, MAX(CO.FECHACOBRO) AS FECHACOBRO, " + vbCrLf + _
                " CASE WHEN (SELECT SUM((B.IMPORTECOBRO * B.COTIZACION1)) FROM COBRANZAS B WHERE B.CODCOBRANZA = CO.CODCOBRANZA) >  MAX((CO.IMPORTERECIBO * CO.COTIZACION1MR)) " + vbCrLf + _
                " THEN  MAX((CO.IMPORTERECIBO  * CO.COTIZACION1MR)) ELSE SUM(CO.IMPORTECOBRO * CO.COTIZACION1) END AS DIF " + vbCrLf + _
                " FROM COBRANZAS CO, CLIENTES C, TIPOFORMACOBRO TC " + vbCrLf + _
                " WHERE CO.CODFORCOBRO = TC.CODFORCOBRO " + vbCrLf + _
                " AND CO.CODCLIENTE = C.CODCLIENTE " + vbCrLf + _
                " AND CO.CODEMPRESA =  " & codEmpresa & " " + vbCrLf + _
                " AND CO.CODSUCURSAL =  " & sucursal & " " + vbCrLf + _
                " AND (SELECT COUNT(M.CODCOBRANZA) FROM MOVIASIENTOMOVI M WHERE M.CODCOBRANZA = CO.CODCOBRANZA) = 0 " & condiciones & " " + vbCrLf + _
                " AND C.CODPLANCUENTA IS NOT NULL " + vbCrLf + _
                " AND TC.CODPLANCUENTA IS NOT NULL " + vbCrLf + _
                " GROUP BY CO.CODCOBRANZA " + vbCrLf + _
                " ORDER BY FECHACOBRO, CO.CODCOBRANZA, CUENTAHABER " + vbCrLf + _
                " OPEN CURSORHABER " + vbCrLf + _
                " FETCH NEXT FROM CURSORHABER INTO @IMPORTEHABER, @IMPORTERECIBO, @SUMATODO, " + vbCrLf + _
                " @SUMATODOSINCHEQUE, @DIFERENCIA, @CUENTAHABER, @CODCOBRANZA, " + vbCrLf + _
                " @NUMCOMPROBANTE, @FECHACOBRO, @IMPORTEREAL " + vbCrLf + _
                " WHILE @@FETCH_STATUS = 0 " + vbCrLf + _
                " BEGIN " + vbCrLf + _
                " INSERT @TABLA (IMPORTEHABER, IMPORTERECIBO, SUMATODO, " + vbCrLf + _
                " SUMATODOSINCHEQUE, DIFERENCIA, CUENTAHABER, CODCOBRANZA, " + vbCrLf + _
                " NUMCOMPROBANTE, FECHACOBRO, IMPORTEREAL ) " + vbCrLf + _
                " VALUES(@IMPORTEHABER, @IMPORTERECIBO, @SUMATODO, " + vbCrLf + _
                " @SUMATODOSINCHEQUE, @DIFERENCIA, @CUENTAHABER, @CODCOBRANZA, " + vbCrLf + _
                " @NUMCOMPROBANTE, @FECHACOBRO, @IMPORTEREAL ) " + vbCrLf + _
                " FETCH NEXT FROM CURSORHABER INTO @IMPORTEHABER, @IMPORTERECIBO, @SUMATODO, " + vbCrLf + _
                " @SUMATODOSINCHEQUE, @DIFERENCIA, @CUENTAHABER, @CODCOBRANZA, " + vbCrLf + _
                " @NUMCOMPROBANTE, @FECHACOBRO, @IMPORTEREAL " + vbCrLf + _
                " END " + vbCrLf + _
                " CLOSE CURSORHABER " + vbCrLf + _
                " DEALLOCATE CURSORHABER " + vbCrLf + _
                " SELECT SUM(IMPORTEHABER) AS IMPORTEHABER, SUM(IMPORTERECIBO) AS IMPORTERECIBO, SUM(SUMATODO) AS SUMATODO, " + vbCrLf + _
                " SUM(SUMATODOSINCHEQUE) AS SUMATODOSINCHEQUE, SUM(DIFERENCIA) AS DIFERENCIA, MAX(CUENTAHABER) AS CUENTAHABER, MAX(CODCOBRANZA), " + vbCrLf + _
                " MAX(NUMCOMPROBANTE) AS NUMCOMPROBANTE, MAX(FECHACOBRO) AS FECHACOBRO, SUM(IMPORTEREAL) AS IMPORTEREALHABER FROM @TABLA " + _
                "GROUP BY CUENTAHABER "
            End If

            ' cnn is free again because the debit reader was closed.
            cmd.Connection = cnn
            cmd.CommandText = sql1
            dr = cmd.ExecuteReader

            ' flagCobranza marks the first credit row.
            Dim flagCobranza As Integer = 1
            Do While dr.Read
                If tipo_detalle Then
                    comentarioD = "Cobro s/ Doc.Nº: " + AllTrim(dr("NUMCOMPROBANTE")) + " del " & dr("FECHACOBRO")
                Else
                    comentarioD = "Cobros a Clientes " & fechaDesde & " al " & fechaHasta
                End If


                ' Detail mode reads both candidate credit amounts, importeHaber and Halinea,
                ' converted to SQL literals.
                If tipo_detalle Then
                    importeHaber = dr("IMPORTEHABER")
                    importeHaber = importeHaber.Replace(".", "")
                    importeHaber = importeHaber.Replace(",", ".")
                    cuentaH = dr("CUENTAHABER")
                    Halinea = dr("IMPORTERECIBO")
                    Halinea = Halinea.Replace(".", "")
                    Halinea = Halinea.Replace(",", ".")
                    If flagCobranza = 1 Then
                        codCobranza = dr("CODCOBRANZA")
                        codAsiento = codAV
                        codDetAsiento = MuestraDetalle(codAsiento) + 1
                    Else
                        ' Since each credit row is a separate collection, a change moves to the
                        ' next entry and reads its debit count from MuestraDetalle.
                        If codCobranza <> dr("CODCOBRANZA") Then
                            codCobranza = dr("CODCOBRANZA")
                            codAsiento = codAsiento + 1
                            codDetAsiento = MuestraDetalle(codAsiento) + 1
                        End If
                    End If
                    ' When the payments exceed the receipt (1200 against 1000), the receipt amount
                    ' in Halinea is credited, balancing the debits built from DIF; otherwise the
                    ' payment sum is credited. The raw reader values are compared, not the
                    ' strings.
                    If dr("IMPORTEHABER") > dr("IMPORTERECIBO") Then
                        sql = sql + "INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, " + vbCrLf + _
                        "COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " + vbCrLf + _
                        "VALUES(" & codDetAsiento & ", " & codAsiento & ", " & cuentaH & ", " + vbCrLf + _
                        "'" & comentarioD.Replace("'", "''") & "' , 0, " & Halinea & ") " + vbCrLf
                    Else
                        sql = sql + "INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, " + vbCrLf + _
                        "COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " + vbCrLf + _
                        "VALUES(" & codDetAsiento & ", " & codAsiento & ", " & cuentaH & ", " + vbCrLf + _
                        "'" & comentarioD.Replace("'", "''") & "' , 0, " & importeHaber & ") " + vbCrLf
                    End If
                Else
                    importeHaber = dr("IMPORTEREALHABER")
                    importeHaber = importeHaber.Replace(".", "")
                    importeHaber = importeHaber.Replace(",", ".")
                    cuentaH = dr("CUENTAHABER")
                    sql = sql + "INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, " + vbCrLf + _
                    "COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " + vbCrLf + _
                    "VALUES(" & codDetAsiento & ", " & codAsiento & ", " & cuentaH & ", " + vbCrLf + _
                    "'" & comentarioD.Replace("'", "''") & "' , 0, " & importeHaber & ") " + vbCrLf
                    ' Summary mode gives each client account its own line number.
                    codDetAsiento = codDetAsiento + 1
                End If
                flagCobranza = flagCobranza + 1
            Loop
            sql1 = ""
            ' Lists the pending collections under the same filters, so each can be linked to its
            ' entry in MOVIASIENTOMOVI. Those links make the COUNT = 0 filters skip these
            ' collections on later runs.
            sql1 = "SELECT SUM(CO.IMPORTECOBRO * CO.COTIZACION1) AS IMPORTEHABER,  " + vbCrLf + _
               "MAX(CO.CODCOBRANZA) AS CODCOBRANZA " + vbCrLf + _
               "FROM COBRANZAS CO, CLIENTES C,  TIPOFORMACOBRO TC " + vbCrLf + _
               "WHERE CO.CODCLIENTE = C.CODCLIENTE  " + vbCrLf + _
               "AND CO.CODEMPRESA = " & codEmpresa & " " + vbCrLf + _
               "AND CO.CODSUCURSAL = " & sucursal & " " + vbCrLf + _
               "AND C.CODPLANCUENTA IS NOT NULL  " + vbCrLf + _
               "AND CO.CODFORCOBRO = TC.CODFORCOBRO " + vbCrLf + _
               "AND TC.CODPLANCUENTA IS NOT NULL " + vbCrLf + _
               "AND (SELECT COUNT(M.CODCOBRANZA) FROM MOVIASIENTOMOVI M WHERE M.CODCOBRANZA = CO.CODCOBRANZA) = 0  " & condiciones & "GROUP BY CO.CODCOBRANZA ORDER BY MAX(CO.FECHACOBRO), CO.CODCOBRANZA "

            ' Uses cmd1 on cnn1 because the credit reader still occupies cnn.
            Try
                cmd1.Connection = cnn1
                cmd1.CommandText = sql1
                dr1 = cmd1.ExecuteReader
                ' Detail links start again at codAV and advance one entry per collection, matching
                ' the entries when both queries list collections in the same order. In summary
                ' mode every link goes to the single entry.
                If tipo_detalle Then
                    codAsiento = codAV
                End If
                Do While dr1.Read
                    sql = sql + "INSERT INTO MOVIASIENTOMOVI(CODCOBRANZA, CODASIENTO) " + vbCrLf + _
                    "VALUES(" & dr1("CODCOBRANZA") & ", " & codAsiento & ") " & vbCrLf
                    If tipo_detalle Then
                        codAsiento = codAsiento + 1
                    End If
                Loop
            Catch ex As Exception
                ' The failure goes to the outer handler, which shows it and returns the generic
                ' message.
                Throw
            Finally
                dr1.Close()
            End Try

            ' Nothing was generated, so there is nothing to integrate.
            If sql = "" Then
                Return "No existen comprobantes para la integración!"
            End If
        Catch ex As Exception
            ' Nothing has reached the database yet, since the batch exists only as text.
            MsgBox(ex.ToString)

            Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
        Finally
            ' Runs on every exit, including the early returns above.
            ser.Cerrar(cnn)
            ser.Cerrar(cnn1)
        End Try

        ' All headers, lines and links run as one batch in one transaction, so either all of them
        ' are stored or none are.
        Try
            ser = New ABD
            cnn = New SqlClient.SqlConnection
            cnn = ser.Abrir

            ' Snapshot isolation works only when the database allows it; otherwise the failure
            ' lands in the handler below and returns the generic message.
            myTrans = cnn.BeginTransaction(IsolationLevel.Snapshot, "IntegracionContableCobranzas")
            cmd.Connection = cnn
            cmd.Transaction = myTrans
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            myTrans.Commit()
        Catch ex As Exception
            MsgBox(ex.ToString)
            ' Rolls back by name. If the rollback fails while the transaction still has a
            ' connection, the error is shown and the function returns at once; otherwise it falls
            ' through to the same message.
            Try
                If myTrans IsNot Nothing Then myTrans.Rollback("IntegracionContableCobranzas")
            Catch ex2 As Exception
                If myTrans.Connection IsNot Nothing Then

                    MsgBox(ex2.ToString)

                    Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                End If
            Finally

            End Try
            ' Any failure of the write phase ends with the generic message.
            Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
        Finally
            ser.Cerrar(cnn)
        End Try

        ' Reached only after the commit succeeded.
        Return "El proceso de integración ha culminado satisfactoriamente!"

    End Function
End Class
End Namespace
