Imports BD
Imports Funcion.Cadenas
Imports System.Data.SqlClient

Namespace WelriTix
Partial Public Class IntegracionContable

#Region "COBRANZAS"

    Public Function Cobranzas(ByVal codEmpresa As Long, _
    ByVal codUsuario As Long, _
    ByVal codMonedaPrincipal As Long, _
    ByVal fecha_asiento As Date, _
    ByVal tipo_detalle As Boolean) As Object

        ' The shared sql field first holds the debit query and is later reused as the text of the
        ' INSERT batch, so it has to start empty before anything is appended to it.
        sql = ""
        ' Detail query: one row per collection and payment-form account (GROUP BY CODCOBRANZA,
        ' TC.CODPLANCUENTA). DIF is the amount to debit. If the collection's payments (each
        ' IMPORTECOBRO times COTIZACION1) add up to more than the receipt (IMPORTERECIBO times
        ' COTIZACION1MR) and this group's form is 'CHE', the group debits the receipt minus the
        ' non-'CHE' total. Otherwise it debits its own sum. Example: a receipt of 1000 paid with
        ' cash 300 and check 900 gives 1200 > 1000, so the check line debits 1000 - 300 = 700 and
        ' the cash line debits 300.
        If tipo_detalle Then
            'cuenta empresa - debe
            sql = " /*COBRANZAS*/ " & _
            " SELECT SUM(CO.IMPORTECOBRO * CO.COTIZACION1) AS IMPORTEDEBE, " & _
            " SUM((CO.IMPORTERECIBO * CO.COTIZACION1MR)) AS IMPORTERECIBO, " & _
            " (SELECT SUM((B.IMPORTECOBRO * B.COTIZACION1)) FROM COBRANZAS B WHERE B.CODCOBRANZA = CO.CODCOBRANZA) AS SUMATODO, " & _
            " ISNULL((SELECT SUM((B.IMPORTECOBRO  * B.COTIZACION1)) FROM COBRANZAS B " & _
            " INNER JOIN TIPOFORMACOBRO TF ON B.CODFORCOBRO = TF.CODFORCOBRO " & _
            " WHERE NUMFORCOBRO <> 'CHE' AND B.CODCOBRANZA = CO.CODCOBRANZA ),0) AS SUMATODOSINCHEQUE, " & _
            " (SUM((CO.IMPORTERECIBO  * CO.COTIZACION1MR))- (ISNULL((SELECT SUM((B.IMPORTECOBRO  * B.COTIZACION1)) FROM COBRANZAS B " & _
            " INNER JOIN TIPOFORMACOBRO TF ON B.CODFORCOBRO = TF.CODFORCOBRO " & _
            " WHERE NUMFORCOBRO <> 'CHE' AND B.CODCOBRANZA = CO.CODCOBRANZA ),0))) AS DIFERENCIA, " & _
            " MAX(TC.CODPLANCUENTA) AS CUENTADEBE, MAX(CO.CODCOBRANZA) AS CODCOBRANZA, " & _
            " MAX(CO.NUMCOMPROBANTE) AS NUMCOMPROBANTE, CONVERT(VARCHAR(10),MAX(CO.FECHACOBRO),103) AS FECHACOBRO, " & _
            " CASE WHEN ((SELECT SUM((B.IMPORTECOBRO * B.COTIZACION1)) FROM COBRANZAS B WHERE B.CODCOBRANZA = CO.CODCOBRANZA) > " & _
            " MAX((CO.IMPORTERECIBO * CO.COTIZACION1MR))) " & _
            " AND (SELECT NUMFORCOBRO FROM TIPOFORMACOBRO T WHERE T.CODFORCOBRO = MAX(CO.CODFORCOBRO)) = 'CHE' " & _
            " THEN " & _
            " (MAX((CO.IMPORTERECIBO  * CO.COTIZACION1MR)) - (ISNULL((SELECT SUM((B.IMPORTECOBRO  * B.COTIZACION1)) FROM COBRANZAS B " & _
            " INNER JOIN TIPOFORMACOBRO TF ON B.CODFORCOBRO = TF.CODFORCOBRO " & _
            " WHERE NUMFORCOBRO <> 'CHE' AND B.CODCOBRANZA = CO.CODCOBRANZA),0))) " & _
            " ELSE SUM(CO.IMPORTECOBRO * CO.COTIZACION1) END AS DIF " & _
            " FROM COBRANZAS CO, CLIENTES C, TIPOFORMACOBRO TC " & _
            " WHERE CO.CODCLIENTE = C.CODCLIENTE " & _
            " AND CO.CODFORCOBRO = TC.CODFORCOBRO " & _
            " AND TC.CODPLANCUENTA IS NOT NULL " & _
            " AND C.CODPLANCUENTA IS NOT NULL " & _
            " AND CO.CODEMPRESA =  " & codEmpresa & " " & _
            " AND CO.CODSUCURSAL =  " & sucursal & " " & _
            " AND (SELECT COUNT(M.CODCOBRANZA) " & _
            " FROM MOVIASIENTOMOVI M WHERE M.CODCOBRANZA = CO.CODCOBRANZA) = 0 " & _
            " " & condiciones & " " & _
            " GROUP BY CO.CODCOBRANZA, TC.CODPLANCUENTA ORDER BY MAX(CO.FECHACOBRO), CO.CODCOBRANZA, CUENTADEBE "
        Else
            ' Summary query. The cursor reads the same per-collection-and-account rows and copies
            ' them into @TABLA. Its SELECT has ten columns, fetched by position into ten
            ' variables, so DIF lands in @IMPORTEREAL. The final SELECT groups @TABLA by
            ' CUENTADEBE, which gives one row per debit account whose IMPORTEREALDEBE is the sum
            ' of those DIF values. Adding or reordering a cursor column means changing both FETCH
            ' lists and the @TABLA definition to match.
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
            " DECLARE CURSORDEBE CURSOR " & _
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
            " ELSE SUM(CO.IMPORTECOBRO * CO.COTIZACION1) END AS DIF " & _
            " FROM COBRANZAS CO, CLIENTES C, TIPOFORMACOBRO TC " & _
            " WHERE CO.CODCLIENTE = C.CODCLIENTE " & _
            " AND CO.CODFORCOBRO = TC.CODFORCOBRO " & _
            " AND TC.CODPLANCUENTA IS NOT NULL " & _
            " AND C.CODPLANCUENTA IS NOT NULL " & _
            " AND CO.CODEMPRESA =    " & codEmpresa & " " & _
            " AND CO.CODSUCURSAL =   " & sucursal & " " & _
            " AND (SELECT COUNT(M.CODCOBRANZA) " & _
            " FROM MOVIASIENTOMOVI M WHERE M.CODCOBRANZA = CO.CODCOBRANZA) = 0" & _
            " " & condiciones & " " & _
            " GROUP BY CO.CODCOBRANZA, TC.CODPLANCUENTA ORDER BY FECHACOBRO, CO.CODCOBRANZA, CUENTADEBE " & _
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
            " MAX(NUMCOMPROBANTE) AS NUMCOMPROBANTE, MAX(FECHACOBRO) AS FECHACOBRO, SUM(IMPORTEREAL) AS IMPORTEREALDEBE FROM @TABLA GROUP BY CUENTADEBE "
        End If

        ' msj carries the message returned to the caller, and every exit path assigns it before
        ' returning.
        Dim msj As Object

        ' This first phase only reads and builds text. Two connections are opened because the
        ' credit reader on cnn is still open when the link query runs, so that query goes through
        ' cmd1 on cnn1.
        Try
            ser = New ABD
            cnn = New SqlConnection
            cnn = ser.Abrir
            ser = New ABD
            cnn1 = New SqlConnection
            cnn1 = ser.Abrir
            ' codigoAsiento starts at the value MaximoMas1 gives for CODASIENTO in MOVIASIENTO.
            ' auxAsiento keeps that first number so the credit pass and the link loop can restart
            ' entry numbering from it.
            Dim codigoAsiento As Long = sentFuncion.MaximoMas1("CODASIENTO", "MOVIASIENTO", cnn)
            Dim auxAsiento As Long = codigoAsiento
            ' codigoMovimiento numbers the detail lines (CODDETASIENTO) inside an entry.
            ' numMovimiento is written to NUMMOVIMIENTO and, in detail mode, grows by one per
            ' header.
            Dim codigoMovimiento As Long = 1
            Dim numMovimiento As Long = sentFuncion.MaximoMas1("NUMMOVIMIENTO", "MOVIASIENTO", cnn)
            dt = New DataTable
            ' The exchange rates come from the first row of the rate table for today's date, not
            ' for fecha_asiento. An empty table makes Rows(0) throw, which ends in the generic
            ' error message.
            dt = sentFuncion.Moneda_Cotizacion(codEmpresa, codMonedaPrincipal, Now.ToShortDateString).Tables("Table")
            cotizacion1 = dt.Rows(0)("Cotizacion1venta")
            ' Turns the locale-formatted value into an SQL numeric literal by dropping the
            ' thousands dots and changing the decimal comma to a dot, so "1.234,50" becomes
            ' "1234.50". The same conversion is applied to every amount below, and all of them
            ' rely on the value being rendered with a decimal comma.
            cotizacion1 = cotizacion1.Replace(".", "")
            cotizacion1 = cotizacion1.Replace(",", ".")
            cotizacion2 = dt.Rows(0)("Cotizacion2venta")
            cotizacion2 = cotizacion2.Replace(".", "")
            cotizacion2 = cotizacion2.Replace(",", ".")
            cmd.Connection = cnn
            cmd.CommandText = sql
            ' This reader stays open through the whole debit loop and is closed right after it.
            dr = cmd.ExecuteReader
            Dim importe As String
            ' codSistema fills CODSISTEMAS in every MOVIASIENTO header this call writes.
            Dim codSistema As Long = sentFuncion.Validar_Tabla("CODSISTEMAS", "SISTEMAS", "NUMSISTEMAS", 3, codEmpresa)
            sql = ""
            ' Summary mode writes its single header up front, and only when the debit query
            ' returned rows. Otherwise sql stays empty, so the later empty check can report that
            ' there is nothing to integrate.
            If Not tipo_detalle Then
                If dr.HasRows Then
                    sql = ""
                    sql = "INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2) " & _
                    "VALUES(" & codigoAsiento & ", " & sucursal & ", " & codSistema & ", 1, " & codUsuario & ", " & codEmpresa & ", " & cenCosto & ", " & numMovimiento & ", GETDATE(), " & codMonedaPrincipal & ", '" & fecha_asiento & "', " & cotizacion1 & ", " & cotizacion2 & ") " & vbCrLf
                Else
                    sql = ""
                End If
            End If

            Dim auto As Integer = 1 ' se usa para saber la primer vez que se ejecuta el while
            Dim detalleAsiento As Integer = 1
            ' vector is indexed by entry number and stores the last debit line number used in each
            ' entry, so the credit lines of that entry continue after it. Indices below the first
            ' entry number stay unused.
            Dim vector() As Long
            ' These hold the collection of the previous row in the debit and credit loops and are
            ' compared with the current row to detect where a new entry begins.
            Dim codigocobranzaD As Long
            Dim codigocobranzaH As Long

            'si el tipo de detalle es por comprobante  empiezo a recorrer el reader
            Do While dr.Read
                If tipo_detalle Then
                    If auto = 1 Then
                        codigocobranzaD = dr("CODCOBRANZA")
                        codigoAsiento = auxAsiento
                        codigoMovimiento = 1
                        detalleAsiento = 1
                    Else
                        ' A change of collection closes the previous entry: its last line number
                        ' is saved before the entry number advances. This relies on all rows of
                        ' one collection arriving together in the reader.
                        If codigocobranzaD <> dr("CODCOBRANZA") Then
                            codigocobranzaD = dr("CODCOBRANZA")
                            ReDim Preserve vector(codigoAsiento)
                            vector(codigoAsiento) = codigoMovimiento
                            codigoAsiento = codigoAsiento + 1
                            detalleAsiento = 1
                        Else
                            codigoMovimiento = codigoMovimiento + 1
                            detalleAsiento = 0
                        End If
                    End If

                End If

                ' In detail mode each new entry gets its own header, dated with the row's
                ' FECHACOBRO, which the query returned as dd/mm/yyyy text. Line numbering then
                ' restarts at 1, and numMovimiento moves on for the next header.
                If tipo_detalle And detalleAsiento = 1 Then
                    sql = sql & "INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2) " & _
                    "VALUES(" & codigoAsiento & ", " & sucursal & ", " & codSistema & ", 1, " & codUsuario & ", " & codEmpresa & ", " & cenCosto & ", '" & numMovimiento & "', GETDATE(), " & codMonedaPrincipal & ", '" & dr("FECHACOBRO") & "', " & cotizacion1 & ", " & cotizacion2 & ") " & vbCrLf
                    codigoMovimiento = 1
                    numMovimiento = numMovimiento + 1
                End If

                If tipo_detalle Then
                    ' Detail mode debits DIF, the check-adjusted amount, not IMPORTEDEBE.
                    importeDebe = dr("DIF") ' Quita los puntos de miles y convierte las comas en puntos..
                    importeDebe = importeDebe.Replace(".", "")
                    importeDebe = importeDebe.Replace(",", ".")
                    cuentaD = dr("CUENTADEBE")
                    ' Single quotes in the comment are doubled so the text stays a valid SQL
                    ' string literal inside the batch.
                    comentarioD = "Cobro s/ Doc.Nº: " & AllTrim(dr("NUMCOMPROBANTE")) & " del " & dr("FECHACOBRO")
                    sql = sql & "INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, " & _
                    " COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & _
                    " VALUES(" & codigoMovimiento & ", " & codigoAsiento & ", " & cuentaD & ", '" & comentarioD.Replace("'", "''") & "', " & importeDebe & ", 0) " & vbCrLf
                Else
                    ' Summary mode adds one debit line per account to the single entry, using the
                    ' IMPORTEREALDEBE total and a fixed comment built from the fechaDesde and
                    ' fechaHasta range.
                    importeDebe = dr("IMPORTEREALDEBE") ' Quita los puntos de miles y convierte las comas en puntos..
                    importeDebe = importeDebe.Replace(".", "")
                    importeDebe = importeDebe.Replace(",", ".")
                    cuentaD = dr("CUENTADEBE")
                    comentarioD = "Cobros a Clientes " & fechaDesde & " al " & fechaHasta
                    sql = sql & "INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & _
                     "VALUES(" & codigoMovimiento & ", " & codigoAsiento & ", " & cuentaD & ", '" & comentarioD.Replace("'", "''") & "', " & importeDebe & ", 0) " & vbCrLf

                End If
                ' Only summary mode advances the line number here; detail mode advances it when
                ' another row of the same collection arrives.
                If Not tipo_detalle Then
                    codigoMovimiento = codigoMovimiento + 1
                End If
                auto = auto + 1
            Loop
            ' Stores the line count of the last entry, which the loop itself records only when the
            ' collection changes. In summary mode this holds the next free line, though the credit
            ' loop there carries on from codigoMovimiento directly.
            ReDim Preserve vector(codigoAsiento)
            vector(codigoAsiento) = codigoMovimiento
            dr.Close()

            'cuenta cliente - haber
            'HABERRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRRR
            Dim filtro As String = ""
            ' sql1 now holds the credit query, while sql keeps accumulating the batch.
            sql1 = ""
            ' Detail credit query: one row per collection (GROUP BY CODCOBRANZA only), credited to
            ' the client's account. IMPORTEHABER is the sum of converted payments and
            ' IMPORTERECIBO the converted receipt. It is ordered by date and CODCOBRANZA like the
            ' debit query, because the loop below pairs the nth collection here with the nth entry
            ' opened there.
            If tipo_detalle Then
                filtro = "GROUP BY CO.CODCOBRANZA "
                sql1 = "/*COBRANZAS*/ " & _
                            " SELECT SUM(CO.IMPORTECOBRO * CO.COTIZACION1) AS IMPORTEHABER, " & _
                            " MAX((CO.IMPORTERECIBO * CO.COTIZACION1MR)) AS IMPORTERECIBO, " & _
                            " (SELECT SUM((B.IMPORTECOBRO * B.COTIZACION1))" & _
                            " FROM COBRANZAS B WHERE B.CODCOBRANZA = CO.CODCOBRANZA) AS SUMATODO, " & _
                            " ISNULL((SELECT SUM((B.IMPORTECOBRO  * B.COTIZACION1))" & _
                            " FROM COBRANZAS B " & _
                            " INNER JOIN TIPOFORMACOBRO TF ON B.CODFORCOBRO = TF.CODFORCOBRO " & _
                            " WHERE NUMFORCOBRO <> 'CHE' AND B.CODCOBRANZA = CO.CODCOBRANZA ),0) AS SUMATODOSINCHEQUE, " & _
                            " (MAX((CO.IMPORTERECIBO  * CO.COTIZACION1MR))- (ISNULL((SELECT SUM((B.IMPORTECOBRO  * B.COTIZACION1))" & _
                            " FROM COBRANZAS B  " & _
                            " INNER JOIN TIPOFORMACOBRO TF ON B.CODFORCOBRO = TF.CODFORCOBRO " & _
                            " WHERE NUMFORCOBRO <> 'CHE' AND B.CODCOBRANZA = CO.CODCOBRANZA ),0)))" & _
                            " AS DIFERENCIA, " & _
                            " MAX(C.CODPLANCUENTA) AS CUENTAHABER, MAX(CO.CODCOBRANZA) AS CODCOBRANZA, " & _
                            " MAX(CO.NUMCOMPROBANTE) AS NUMCOMPROBANTE, MAX(CO.FECHACOBRO) AS FECHACOBRO " & _
                            " FROM COBRANZAS CO, CLIENTES C, TIPOFORMACOBRO TC " & _
                            " WHERE CO.CODFORCOBRO = TC.CODFORCOBRO " & _
                            " AND CO.CODCLIENTE = C.CODCLIENTE " & _
                            " AND CO.CODEMPRESA =  " & codEmpresa & " " & _
                            " AND CO.CODSUCURSAL =  " & sucursal & " " & _
                            " AND (SELECT COUNT(M.CODCOBRANZA) FROM MOVIASIENTOMOVI M WHERE M.CODCOBRANZA = CO.CODCOBRANZA) = 0 " & _
                            " " & condiciones & " " & _
                            " AND C.CODPLANCUENTA IS NOT NULL " & _
                            " AND TC.CODPLANCUENTA IS NOT NULL " & _
                            " " & filtro & " " & _
                            " ORDER BY FECHACOBRO, CO.CODCOBRANZA, CUENTAHABER"
            Else
                ' Summary credit query. Cursor rows are per collection, and DIF, fetched into
                ' @IMPORTEREAL, caps each collection at its receipt amount when its payments
                ' exceed it. For example, payments of 1200 against a receipt of 1000 contribute
                ' 1000. The final SELECT sums those amounts per client account, CUENTAHABER.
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
                " FOR " & _
                " SELECT SUM(CO.IMPORTECOBRO * CO.COTIZACION1) AS IMPORTEHABER, " & _
                " MAX((CO.IMPORTERECIBO * CO.COTIZACION1MR)) AS IMPORTERECIBO, " & _
                " (SELECT SUM((B.IMPORTECOBRO * B.COTIZACION1))" & _
                " FROM COBRANZAS B WHERE B.CODCOBRANZA = CO.CODCOBRANZA) AS SUMATODO, " & _
                " ISNULL((SELECT SUM((B.IMPORTECOBRO  * B.COTIZACION1))" & _
                " FROM COBRANZAS B " & _
                " INNER JOIN TIPOFORMACOBRO TF ON B.CODFORCOBRO = TF.CODFORCOBRO " & _
                " WHERE NUMFORCOBRO <> 'CHE' AND B.CODCOBRANZA = CO.CODCOBRANZA ),0) AS SUMATODOSINCHEQUE, " & _
                " (MAX((CO.IMPORTERECIBO  * CO.COTIZACION1MR))- (ISNULL((SELECT SUM((B.IMPORTECOBRO  * B.COTIZACION1))" & _
                " FROM COBRANZAS B " & _
                " INNER JOIN TIPOFORMACOBRO TF ON B.CODFORCOBRO = TF.CODFORCOBRO " & _
                " WHERE NUMFORCOBRO <> 'CHE' AND B.CODCOBRANZA = CO.CODCOBRANZA ),0)))" & _
                " AS DIFERENCIA, " & _
                " MAX(C.CODPLANCUENTA) AS CUENTAHABER, MAX(CO.CODCOBRANZA) AS CODCOBRANZA, " & _
                " MAX(CO.NUMCOMPROBANTE) AS NUMCOMPROBANTE, MAX(CO.FECHACOBRO) AS FECHACOBRO, " & _
                " CASE WHEN (SELECT SUM((B.IMPORTECOBRO * B.COTIZACION1))" & _
                " FROM COBRANZAS B WHERE B.CODCOBRANZA = CO.CODCOBRANZA) > " & _
                " MAX((CO.IMPORTERECIBO * CO.COTIZACION1MR)) " & _
                " THEN " & _
                " MAX((CO.IMPORTERECIBO  * CO.COTIZACION1MR)) ELSE SUM(CO.IMPORTECOBRO * CO.COTIZACION1) END AS DIF " & _
                " FROM COBRANZAS CO, CLIENTES C, TIPOFORMACOBRO TC " & _
                " WHERE CO.CODFORCOBRO = TC.CODFORCOBRO " & _
                " AND CO.CODCLIENTE = C.CODCLIENTE " & _
                " AND CO.CODEMPRESA =  " & codEmpresa & " " & _
                " AND CO.CODSUCURSAL =  " & sucursal & " " & _
                " AND (SELECT COUNT(M.CODCOBRANZA) FROM MOVIASIENTOMOVI M WHERE M.CODCOBRANZA = CO.CODCOBRANZA) = 0" & _
                " " & condiciones & " " & _
                " AND C.CODPLANCUENTA IS NOT NULL " & _
                " AND TC.CODPLANCUENTA IS NOT NULL " & _
                " GROUP BY CO.CODCOBRANZA  ORDER BY FECHACOBRO, CO.CODCOBRANZA, CUENTAHABER " & _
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
                " MAX(NUMCOMPROBANTE) AS NUMCOMPROBANTE, MAX(FECHACOBRO) AS FECHACOBRO, SUM(IMPORTEREAL) AS IMPORTEREALHABER FROM @TABLA GROUP BY CUENTAHABER "
            End If
            ' The debit reader was closed above, so the credit query can use cnn again.
            cmd.Connection = cnn
            cmd.CommandText = sql1
            dr = cmd.ExecuteReader
            ' auto2 plays the role of auto for the credit loop, marking the first row.
            Dim auto2 As Integer = 1
            Do While dr.Read
                If tipo_detalle Then
                    comentarioD = "Cobro s/ Doc.Nº: " & AllTrim(dr("NUMCOMPROBANTE")) & " del " & dr("FECHACOBRO")
                Else
                    comentarioD = "Cobros a Clientes " & fechaDesde & " al " & fechaHasta
                End If
                ' Detail mode needs two amounts, the payment sum and the receipt, both converted
                ' to SQL literals before one of them is chosen below.
                If tipo_detalle Then
                    importeHaber = dr("IMPORTEHABER")
                    importeHaber = importeHaber.Replace(".", "")
                    importeHaber = importeHaber.Replace(",", ".")
                    cuentaH = dr("CUENTAHABER")
                    importe = dr("IMPORTERECIBO")
                    importe = importe.Replace(".", "")
                    importe = importe.Replace(",", ".")
                    If auto2 = 1 Then
                        codigocobranzaH = dr("CODCOBRANZA")
                        codigoAsiento = auxAsiento
                        codigoMovimiento = vector(codigoAsiento) + 1
                    Else
                        ' Because this query yields one row per collection, each new collection
                        ' moves to the next entry and reads that entry's stored debit count from
                        ' vector.
                        If codigocobranzaH <> dr("CODCOBRANZA") Then
                            codigocobranzaH = dr("CODCOBRANZA")
                            codigoAsiento = codigoAsiento + 1
                            codigoMovimiento = vector(codigoAsiento) + 1
                        End If
                    End If
                    ' Posts the smaller of the two amounts. When payments exceed the receipt (1200
                    ' against 1000), the receipt amount 1000 is credited, which matches the total
                    ' debited through DIF; otherwise the payment sum is credited. The comparison
                    ' uses the raw reader values, not the converted strings.
                    If dr("IMPORTEHABER") > dr("IMPORTERECIBO") Then
                        sql = sql & "INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & _
                        "VALUES(" & codigoMovimiento & ", " & codigoAsiento & ", " & cuentaH & ", '" & comentarioD.Replace("'", "''") & "' , 0, " & importe & ") " & vbCrLf
                    Else
                        sql = sql & "INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & _
                        "VALUES(" & codigoMovimiento & ", " & codigoAsiento & ", " & cuentaH & ", '" & comentarioD.Replace("'", "''") & "' , 0, " & importeHaber & ") " & vbCrLf
                    End If
                Else
                    importeHaber = dr("IMPORTEREALHABER")
                    importeHaber = importeHaber.Replace(".", "")
                    importeHaber = importeHaber.Replace(",", ".")
                    cuentaH = dr("CUENTAHABER")
                    sql = sql & "INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & _
                            "VALUES(" & codigoMovimiento & ", " & codigoAsiento & ", " & cuentaH & ", '" & comentarioD.Replace("'", "''") & "' , 0, " & importeHaber & ") " & vbCrLf
                    codigoMovimiento = codigoMovimiento + 1
                End If
                auto2 = auto2 + 1
            Loop

            'Fin bucle

            sql1 = ""
            ' Lists every pending collection under the same filters, so that one MOVIASIENTOMOVI
            ' link is written per collection. These links are what the COUNT = 0 test checks to
            ' leave already integrated collections out of later runs.
            sql1 = "SELECT SUM(CO.IMPORTECOBRO * CO.COTIZACION1) AS IMPORTEHABER, " & _
                   " MAX(CO.CODCOBRANZA) AS CODCOBRANZA FROM COBRANZAS CO, CLIENTES C, " & _
                   " TIPOFORMACOBRO TC WHERE CO.CODCLIENTE = C.CODCLIENTE AND CO.CODFORCOBRO = TC.CODFORCOBRO " & _
                   " AND CO.CODEMPRESA = " & codEmpresa & " AND CO.CODSUCURSAL = " & sucursal & _
                   " AND C.CODPLANCUENTA IS NOT NULL " & _
                   " AND TC.CODPLANCUENTA IS NOT NULL AND (SELECT COUNT(M.CODCOBRANZA)" & _
                   " FROM MOVIASIENTOMOVI M WHERE M.CODCOBRANZA = CO.CODCOBRANZA) = 0 " & _
                   " " & condiciones & "GROUP BY CO.CODCOBRANZA ORDER BY MAX(CO.FECHACOBRO), CO.CODCOBRANZA "
            ' Runs through cmd1 on cnn1 because the credit reader dr is still open on cnn.
            Try
                cmd1.Connection = cnn1
                cmd1.CommandText = sql1
                dr1 = cmd1.ExecuteReader
                ' In detail mode the links restart at auxAsiento and advance one entry per
                ' collection, which pairs each collection with its entry when both queries return
                ' collections in the same order. In summary mode every link points to the single
                ' entry.
                If tipo_detalle Then
                    codigoAsiento = auxAsiento
                End If
                Do While dr1.Read
                    sql = sql & "INSERT INTO MOVIASIENTOMOVI(CODCOBRANZA, CODASIENTO) VALUES(" & dr1("CODCOBRANZA") & ", " & codigoAsiento & ") " & vbCrLf
                    If tipo_detalle Then
                        codigoAsiento = codigoAsiento + 1
                    End If
                Loop
            Catch ex As Exception
                ' Rethrowing hands the failure to the outer handler, which reports the generic
                ' error after dr1 is closed.
                Throw
            Finally
                dr1.Close()

            End Try

            ' An empty batch means no pending collection produced any row.
            If sql = "" Then
                msj = "No existen comprobantes para la integración!"
                Return msj
            End If
        Catch e As Exception
            ' Any failure while building the batch is shown and turned into the generic message.
            ' Nothing has been written to the database at this point, because the INSERTs exist
            ' only as text.
            MsgBox(e.ToString)
            msj = "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
            Return msj
        Finally
            ' Runs on every exit from the first phase, including the early returns.
            ser.Cerrar(cnn)
            ser.Cerrar(cnn1)
        End Try


        ' Second phase: the whole batch goes through one ExecuteNonQuery under a named
        ' transaction, so headers, lines and links are committed together or rolled back together.
        Try
            ser = New ABD
            cnn = New SqlConnection
            cnn = ser.Abrir
            myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "IntegracionContableCobranzas")
            cmd.Connection = cnn
            cmd.Transaction = myTrans
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            myTrans.Commit()

        Catch e As Exception
            MsgBox(e.ToString)
            ' Rolls back by the same transaction name. If the rollback itself fails while the
            ' transaction still has a connection, the error is shown and the generic message is
            ' returned at once; every other failure reaches the same message below.
            Try
                If myTrans IsNot Nothing Then myTrans.Rollback("IntegracionContableCobranzas")
            Catch ex As Exception

                If Not (myTrans.Connection Is Nothing) Then
                    MsgBox(ex.ToString)
                    msj = "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                    Return msj
                End If
            Finally

            End Try
            msj = "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
            Return msj
        Finally
            ' Closes the write connection whether the commit succeeded or not.
            ser.Cerrar(cnn)
        End Try
        ' Reached only after a successful commit.
        msj = "El proceso de integración ha culminado satisfactoriamente!"

        Return msj
    End Function

#End Region

End Class
End Namespace
