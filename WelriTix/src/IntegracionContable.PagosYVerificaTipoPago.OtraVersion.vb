Imports System.Data.SqlClient
Namespace WelriTix
Partial Public Class IntegracionContable

    ''' <summary>
    ''' Builds one SQL batch of accounting entries for supplier payments that have no
    ''' MOVIASIENTOMOVI row yet, runs that batch in one transaction, and returns a status message.
    ''' The reading is done on two connections, and both are closed before a third connection opens
    ''' for the write phase. Nothing is written unless every query and all of the string building
    ''' succeed. With tipo_detalle True each payment gets its own asiento; otherwise every payment
    ''' shares one asiento whose debit lines are grouped by supplier account.
    ''' </summary>
    Public Function Pagos(ByVal codEmpresa As Long, ByVal codUsuario As Long, ByVal codMonedaPrincipal As Long, ByVal fecha_asiento As Date, ByVal tipo_detalle As Boolean)

        ' sino and hayHaber record whether the debit query and the credit query returned rows;
        ' together they decide whether hayNotas can report anything to post.
        Dim sino As Boolean
        Dim hayHaber As Boolean
        Dim hayNotas As Boolean
        ' Holds the payment code of the previous credit row, so that in detail mode a change of
        ' payment moves the credit lines on to the next asiento.
        Dim codPagAnzaBak As Long
        sql = ""

        ' Debit side, first branch: payment types whose NUMTIPOPAGO does not start with 'CHE' are
        ' summed per payment as IMPORTE times COTIZACION1. Second branch: cheque payments count
        ' only once the issued cheque has a DEBITOS row with the same number and bank, and they
        ' take MAX because the cheque and debit joins can repeat the payment row. Both branches
        ' skip payments already linked in MOVIASIENTOMOVI and payments whose supplier or payment
        ' type has no account. condiciones is spliced in before GROUP BY, so it must be empty or
        ' start with AND.
        sql = " " & _
            "DECLARE @CODPAGANZA NUMERIC(18) " & _
            " DECLARE @IMPORTEDEBE NUMERIC(18,5) " & _
            " DECLARE @CUENTADEBE NUMERIC(18) " & _
            " DECLARE @NUMCOMPROBANTE CHAR(20) " & _
            " DECLARE @FECHA DATETIME " & _
            " DECLARE @CODSUCURSAL NUMERIC(9) " & _
            " DECLARE @TABLA TABLE( " & _
            " CODPAGANZA NUMERIC(18), " & _
            " IMPORTEDEBE NUMERIC(18,5), " & _
            " CUENTADEBE NUMERIC(18), " & _
            " NUMCOMPROBANTE CHAR(20), " & _
            " FECHA DATETIME, " & _
            " CODSUCURSAL NUMERIC(9)) " & _
            " DECLARE CURSORPAGODEBE CURSOR " & _
            " FOR " & _
            " /*PAGOS*/ " & _
            " SELECT P.CODPAGANZAS AS CODPAGANZAS, SUM(P.IMPORTE * P.COTIZACION1) AS IMPORTEDEBE, " & _
            " MAX(PR.CODPLANCUENTA) AS CUENTADEBE, " & _
            " MAX(P.NUMCOMPROBANTE) AS NUMCOMPROBANTE, MAX(P.FECHAPAGO) AS FECHAPAGO, MAX(P.CODSUCURSAL) AS CODSUCURSAL " & _
            " FROM PAGANZAS P, PROVEEDOR PR, TIPOPAGO TP, SUCURSAL SU " & _
            " WHERE P.CODPROVEEDOR = PR.CODPROVEEDOR " & _
            " AND P.CODTIPOPAGO = TP.CODTIPOPAGO " & _
            " AND P.CODSUCURSAL = SU.CODSUCURSAL " & _
            " AND PR.CODPLANCUENTA IS NOT NULL " & _
            " AND TP.CODPLANCUENTA IS NOT NULL " & _
            " AND SUBSTRING(LTRIM(RTRIM(TP.NUMTIPOPAGO)), 1, 3) <> 'CHE' " & _
            " AND P.CODEMPRESA =  " & codEmpresa & " " & _
            " AND (SELECT COUNT(M.CODPAGANZAS) FROM MOVIASIENTOMOVI M WHERE M.CODPAGANZAS = P.CODPAGANZAS) = 0  " & _
            condiciones & _
            "  GROUP BY P.CODPAGANZAS " & _
            " UNION ALL " & _
            " SELECT P.CODPAGANZAS AS CODPAGANZAS, MAX(P.IMPORTE * P.COTIZACION1) AS IMPORTEDEBE, " & _
            " MAX(PR.CODPLANCUENTA) AS CUENTADEBE, " & _
            " MAX(P.NUMCOMPROBANTE) AS NUMCOMPROBANTE, MAX(P.FECHAPAGO) AS FECHAPAGO, MAX(P.CODSUCURSAL) AS CODSUCURSAL " & _
            " FROM PAGANZAS P, PROVEEDOR PR, TIPOPAGO TP, SUCURSAL SU, CHEQUEEMITIDO CH, DEBITOS D " & _
            " WHERE P.CODPROVEEDOR = PR.CODPROVEEDOR " & _
            " AND P.CODTIPOPAGO = TP.CODTIPOPAGO " & _
            " AND P.CODSUCURSAL = SU.CODSUCURSAL " & _
            " AND CH.CODPAGANZAS = P.CODPAGANZAS " & _
            " AND CH.NUMEROCHEQUE = D.NUMBOLETA AND CH.CODBANCO = D.CODBANCO " & _
            " AND PR.CODPLANCUENTA IS NOT NULL " & _
            " AND TP.CODPLANCUENTA IS NOT NULL " & _
            " AND SUBSTRING(LTRIM(RTRIM(TP.NUMTIPOPAGO)), 1, 3) = 'CHE' " & _
            " AND P.CODEMPRESA =  " & codEmpresa & " " & _
            " AND (SELECT COUNT(M.CODPAGANZAS) FROM MOVIASIENTOMOVI M WHERE M.CODPAGANZAS = P.CODPAGANZAS) = 0  " & _
            condiciones & _
            "  GROUP BY P.CODPAGANZAS"

        ' The cursor only copies both union branches into @TABLA, so the final SELECT can regroup
        ' them together; its GROUP BY is appended below.
        sql = sql & " " & _
            " OPEN CURSORPAGODEBE " & _
            " FETCH NEXT FROM CURSORPAGODEBE INTO @CODPAGANZA, @IMPORTEDEBE, @CUENTADEBE, @NUMCOMPROBANTE, @FECHA, @CODSUCURSAL " & _
            " WHILE @@FETCH_STATUS = 0 " & _
            " BEGIN " & _
            " INSERT INTO @TABLA (CODPAGANZA, IMPORTEDEBE, CUENTADEBE, NUMCOMPROBANTE, FECHA, " & _
            "CODSUCURSAL ) " & _
            " VALUES(@CODPAGANZA, @IMPORTEDEBE, @CUENTADEBE, @NUMCOMPROBANTE, @FECHA, " & _
            "@CODSUCURSAL ) " & _
            " FETCH NEXT FROM CURSORPAGODEBE INTO @CODPAGANZA, @IMPORTEDEBE, @CUENTADEBE, @NUMCOMPROBANTE, @FECHA, @CODSUCURSAL " & _
            " END " & _
            " CLOSE CURSORPAGODEBE " & _
            " DEALLOCATE CURSORPAGODEBE " & _
            " SELECT MAX(CODPAGANZA) AS CODPAGANZA, SUM(IMPORTEDEBE) AS IMPORTEDEBE, " & _
            " MAX(CUENTADEBE) AS CUENTADEBE, MAX(NUMCOMPROBANTE) AS NUMCOMPROBANTE, " & _
            " MAX(FECHA) AS FECHAPAGO, MAX(CODSUCURSAL) AS CODSUCURSAL FROM @TABLA "

        ' Detail mode returns one row per payment. Summary mode returns one row per debit account,
        ' summing the payments and keeping the MAX of code, voucher and date. Example: payments 10
        ' (500) and 11 (300), both on account 2100, become one summary row of 800 for 2100 that
        ' carries payment code 11.
        If tipo_detalle Then
            sql = sql & "GROUP BY CODPAGANZA " & _
                " ORDER BY CODPAGANZA "
        Else
            sql = sql & "GROUP BY CUENTADEBE ORDER BY CUENTADEBE "
        End If

        ' Two connections are opened because the link query later runs on cnn1 while cnn serves
        ' the debit and credit readers. ser is replaced by the second New, so both connections are
        ' closed through that last instance in Finally.
        Try
            ser = New BD.ABD
            cnn = New SqlConnection
            cnn = ser.Abrir

            ser = New BD.ABD
            cnn1 = New SqlConnection
            cnn1 = ser.Abrir

            ' codAsiento keeps the first asiento code so the credit loop and the link loop can
            ' rewind to it; maxCodAsiento and numMovimiento advance as asientos are generated.
            Dim maxCodAsiento As Long = sentFuncion.MaximoMas1("CODASIENTO", "MOVIASIENTO", cnn)
            Dim codAsiento As Long = maxCodAsiento
            Dim codDetAsiento As Long = 1
            Dim numMovimiento As Long = sentFuncion.MaximoMas1("NUMMOVIMIENTO", "MOVIASIENTO", cnn)

            dt = New DataTable
            ' Rates are taken for today's date, not for fecha_asiento. Dots are dropped and the
            ' comma becomes the decimal point so the text can sit in the SQL as a number:
            ' "1.234,50" becomes "1234.50".
            dt = sentFuncion.Moneda_Cotizacion(codEmpresa, codMonedaPrincipal, Now.ToShortDateString).Tables("Table")
            cotizacion1 = dt.Rows(0).Item("Cotizacion1venta")
            cotizacion1 = cotizacion1.Replace(".", "") : cotizacion1 = cotizacion1.Replace(",", ".")
            cotizacion2 = dt.Rows(0).Item("Cotizacion2venta")
            cotizacion2 = cotizacion2.Replace(".", "") : cotizacion2 = cotizacion2.Replace(",", ".")

            cmd.Connection = cnn
            cmd.CommandText = sql
            dr = cmd.ExecuteReader
            ' sino is captured before reading so that, after the loop has consumed the reader, it
            ' still tells whether the debit query matched anything.
            sino = dr.HasRows
            ' The system code looked up here is written into every MOVIASIENTO header this method
            ' builds.
            Dim codSistema As Long = sentFuncion.Validar_Tabla("CODSISTEMAS", "SISTEMAS", "NUMSISTEMAS", 7, codEmpresa)
            ' In summary mode the single header is written once, before any detail line, using the
            ' class-level sucursal and the caller's fecha_asiento. With no debit rows, sql is
            ' cleared so the batch starts empty.
            If Not tipo_detalle Then
                If dr.HasRows Then
                    sql = ""
                    sql = "INSERT INTO MOVIASIENTO" & _
                        "(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, CODCENTRO, " & _
                        "NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2) " & _
                        "VALUES(" & maxCodAsiento & ", " & sucursal & ", " & codSistema & ", 1, " & codUsuario & _
                        ", " & codEmpresa & ", " & cenCosto & ", " & numMovimiento & ", GETDATE(), " & codMonedaPrincipal & _
                        ", '" & fecha_asiento & "', " & cotizacion1 & ", " & cotizacion2 & ") " & vbCrLf
                Else
                    sql = ""
                End If

            End If

            ' Each debit row adds one debit line. In detail mode the row first adds its own
            ' header, using that payment's branch and payment date, then restarts the line number
            ' at 1 and advances the movement number.
            While dr.Read()

                If tipo_detalle Then
                    sql = sql & "INSERT INTO MOVIASIENTO" & _
                                "(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, CODCENTRO, " & _
                                "NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2) " & _
                                "VALUES(" & maxCodAsiento & ", " & dr("CODSUCURSAL") & ", " & codSistema & ", 1, " & _
                                codUsuario & ", " & codEmpresa & ", " & cenCosto & ", " & numMovimiento & ", " & _
                                "GETDATE(), " & codMonedaPrincipal & ", '" & dr("FECHAPAGO") & "', " & cotizacion1 & ", " & cotizacion2 & ") " & vbCrLf
                    codDetAsiento = 1
                    numMovimiento = numMovimiento + 1
                End If

                ' The amount text is normalised in the same way as the rates before it is
                ' concatenated into the INSERT.
                importeDebe = dr("IMPORTEDEBE")
                importeDebe = importeDebe.Replace(".", "") : importeDebe = importeDebe.Replace(",", ".")
                cuentaD = dr("CUENTADEBE")

                If tipo_detalle Then
                    ' Detail lines name the payment's voucher number and date; summary lines carry
                    ' the class-level date range instead.
                    comentarioD = "Pago s/ Doc.Nº: " & Funcion.Cadenas.AllTrim(dr("NUMCOMPROBANTE")) & " del " & dr("FECHAPAGO")
                Else
                    comentarioD = "Pagos a Proveedores " & fechaDesde & " al " & fechaHasta
                End If

                ' Quotes in the comment are doubled so the generated string literal stays valid.
                sql = sql & "INSERT INTO MOVIASIENTODET" & _
                            "(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & _
                            "VALUES(" & codDetAsiento & ", " & maxCodAsiento & ", " & cuentaD & ", '" & comentarioD.Replace("'", "''") & "', " & _
                            importeDebe & ", 0) " & vbCrLf

                If tipo_detalle Then
                    maxCodAsiento = maxCodAsiento + 1
                Else
                    codDetAsiento = codDetAsiento + 1
                End If

            End While
            dr.Close()

            Dim group_by As String = ""
            Dim group_by1 As String = ""
            Dim group_by2 As String = ""

            ' The same four credit queries serve both modes. Grouping by payment as well as by
            ' account keeps each payment's credit lines separate in detail mode.
            If tipo_detalle Then
                group_by = "GROUP BY P.CODPAGANZAS, I.CUENTAHABER "
                group_by1 = "GROUP BY P.CODPAGANZAS, TD.CODPLANCUENTA  "
                group_by2 = "GROUP BY P.CODPAGANZAS, TP.CODPLANCUENTA  "
            Else
                group_by = "GROUP BY I.CUENTAHABER "
                group_by1 = "GROUP BY TD.CODPLANCUENTA "
                group_by2 = "GROUP BY TP.CODPLANCUENTA "
            End If

            sql1 = ""
            ' Credit side, tagged by ORDEN. 1: cheque payments, credited to the TIPODEBITO account
            ' of the matching debit. 2: other payments without a credit note, credited to the
            ' payment type account. 3: payments with a credit note, credited with exempt plus
            ' taxed minus discount, each multiplied by its rate. 4: the tax amounts from MAGICIVA,
            ' credited to the IVA CUENTAHABER. Rows are ordered by payment code and then ORDEN,
            ' which the loop below relies on to see where one payment's lines end.
            sql1 = " /*HABER TIPO PAGO = 'CHE'*/ " & _
                " SELECT 1 AS ORDEN, SUM(CH.IMPORTE * P.COTIZACION1) AS IMPORTEHABER, " & _
                " MAX(TD.CODPLANCUENTA) AS CUENTAHABER, MAX(P.CODPAGANZAS) AS CODPAGANZAS, " & _
                " MAX(P.NUMCOMPROBANTE) AS NUMCOMPROBANTE, MAX(P.FECHAPAGO) AS FECHAPAGO " & _
                " FROM PAGANZAS P, PROVEEDOR PR, DEBITOS D, TIPODEBITO TD, CHEQUEEMITIDO CH, SUCURSAL SU " & _
                " WHERE(P.CODPROVEEDOR = PR.CODPROVEEDOR) " & _
                " AND P.CODSUCURSAL = SU.CODSUCURSAL " & _
                " AND P.CODEMPRESA =  " & codEmpresa & _
                "   AND P.CODPAGANZAS =  CH.CODPAGANZAS " & _
                " AND CH.CODBANCO = D.CODBANCO " & _
                " AND CH.NUMEROCHEQUE = D.NUMBOLETA " & _
                " AND D.CODTIPODEBITO = TD.CODTIPODEBITO " & _
                " AND P.CODTIPOPAGO = CH.CODTIPOPAGO " & _
                " AND PR.CODPLANCUENTA IS NOT NULL " & _
                " AND TD.CODPLANCUENTA IS NOT NULL " & _
                " AND (SELECT COUNT(M.CODPAGANZAS) FROM MOVIASIENTOMOVI M WHERE M.CODPAGANZAS = P.CODPAGANZAS) = 0  " & _
                condiciones & " " & _
                group_by1 & _
                " UNION ALL " & _
                " /*HABER TIPO PAGO <> 'CHE' <> Nota de Credito*/ " & _
                " SELECT 2 AS ORDEN, SUM(P.IMPORTE * P.COTIZACION1) AS IMPORTEHABER, " & _
                " MAX(TP.CODPLANCUENTA) AS CUENTAHABER, MAX(P.CODPAGANZAS) AS CODPAGANZAS, " & _
                " MAX(P.NUMCOMPROBANTE) AS NUMCOMPROBANTE, MAX(P.FECHAPAGO) AS FECHAPAGO " & _
                " FROM PAGANZAS P, PROVEEDOR PR, TIPOPAGO TP, SUCURSAL SU " & _
                " WHERE(P.CODTIPOPAGO = TP.CODTIPOPAGO) " & _
                " AND P.CODPROVEEDOR = PR.CODPROVEEDOR AND P.CODSUCURSAL = SU.CODSUCURSAL " & _
                " AND P.CODEMPRESA =   " & codEmpresa & _
                "  AND (SELECT COUNT(M.CODPAGANZAS) FROM MOVIASIENTOMOVI M WHERE M.CODPAGANZAS = P.CODPAGANZAS) = 0 " & _
                condiciones & " " & _
                " AND SUBSTRING(LTRIM(RTRIM(TP.NUMTIPOPAGO)), 1, 3) <> 'CHE' " & _
                " AND PR.CODPLANCUENTA IS NOT NULL " & _
                " AND TP.CODPLANCUENTA IS NOT NULL " & _
                " AND P.CODPAGANZAS NOT IN(SELECT NC.CODPAGANZAS FROM PAGONOTACREDITO NC " & condiciones_notacredito & " ) " & _
                group_by2 & _
                " UNION ALL " & _
                " /*HABER - TIPO PAGO = Nota de Credito */ " & _
                " SELECT 3 AS ORDEN, SUM(PNC.TOTALEXENTA * PNC.COTIZACION1) + SUM(PNC.TOTALGRAVADA * PNC.COTIZACION1) - SUM(PNC.TOTALDESCUENTO * PNC.COTIZACION1) AS IMPORTEHABER, " & _
                " MAX(TP.CODPLANCUENTA) AS CUENTAHABER, MAX(P.CODPAGANZAS) AS CODPAGANZAS, " & _
                " MAX(P.NUMCOMPROBANTE) AS NUMCOMPROBANTE, MAX(P.FECHAPAGO) AS FECHAPAGO " & _
                " FROM PAGANZAS P, PROVEEDOR PR, TIPOPAGO TP, PAGONOTACREDITO PNC, SUCURSAL SU " & _
                " WHERE P.CODTIPOPAGO = TP.CODTIPOPAGO " & _
                " AND P.CODPROVEEDOR = PR.CODPROVEEDOR " & _
                " AND P.CODPAGANZAS = PNC.CODPAGANZAS " & _
                " AND P.CODSUCURSAL = SU.CODSUCURSAL " & _
                " AND P.CODEMPRESA =   " & codEmpresa & _
                "  AND PR.CODPLANCUENTA IS NOT NULL " & _
                " AND TP.CODPLANCUENTA IS NOT NULL " & _
                " AND (SELECT COUNT(M.CODPAGANZAS) FROM MOVIASIENTOMOVI M WHERE M.CODPAGANZAS = P.CODPAGANZAS) = 0 " & _
                " " & condiciones & _
                "  AND SUBSTRING(LTRIM(RTRIM(TP.NUMTIPOPAGO)), 1, 3) <> 'CHE' " & _
                group_by2 & _
                " UNION ALL " & _
                " /*HABER - Desglose de IVA de Nota de Credito */ " & _
                " SELECT 4 AS ORDEN, SUM(MI.IMPUESTO) AS IMPORTEHABER, " & _
                " MAX(I.CUENTAHABER) AS CUENTAHABER, MAX(P.CODPAGANZAS) AS CODPAGANZAS, " & _
                " MAX(P.NUMCOMPROBANTE) AS NUMCOMPROBANTE, MAX(P.FECHAPAGO) AS FECHAPAGO " & _
                " FROM PAGANZAS P, PROVEEDOR PR, TIPOPAGO TP, PAGONOTACREDITO PNC, MAGICIVA MI, IVA I, SUCURSAL SU " & _
                " WHERE P.CODTIPOPAGO = TP.CODTIPOPAGO " & _
                " AND P.CODPROVEEDOR = PR.CODPROVEEDOR " & _
                " AND P.CODPAGANZAS = PNC.CODPAGANZAS " & _
                " AND PNC.CODNCREDITO = MI.CODNCREDITO " & _
                " AND MI.CODIVA = I.CODIVA " & _
                " AND P.CODSUCURSAL = SU.CODSUCURSAL " & _
                " AND P.CODEMPRESA =  " & codEmpresa & _
                "  AND PR.CODPLANCUENTA IS NOT NULL " & _
                " AND I.CUENTAHABER IS NOT NULL " & _
                " AND (SELECT COUNT(M.CODPAGANZAS) FROM MOVIASIENTOMOVI M WHERE M.CODPAGANZAS = P.CODPAGANZAS) = 0 " & _
                " " & condiciones & _
                "  AND SUBSTRING(LTRIM(RTRIM(TP.NUMTIPOPAGO)), 1, 3) <> 'CHE' " & _
                group_by & _
                " ORDER BY CODPAGANZAS, ORDEN "

            cmd.Connection = cnn
            cmd.CommandText = sql1
            dr = cmd.ExecuteReader
            hayHaber = dr.HasRows
            ' nro_registro marks the first credit row, which is where detail mode rewinds to the
            ' first asiento.
            Dim nro_registro As Integer = 1
            While dr.Read()
                ' The credit amount is normalised from text in the same way as the debit amount.
                importeHaber = dr("IMPORTEHABER")
                importeHaber = importeHaber.Replace(".", "") : importeHaber = importeHaber.Replace(",", ".")
                cuentaH = dr("CUENTAHABER")

                If tipo_detalle Then
                    comentarioD = "Pago s/ Doc.Nº: " & Funcion.Cadenas.AllTrim(dr("NUMCOMPROBANTE")) & " del " & dr("FECHAPAGO")
                Else
                    comentarioD = "Pagos a Proveedores " & fechaDesde & " al " & fechaHasta
                End If

                If tipo_detalle Then
                    If nro_registro = 1 Then
                        codPagAnzaBak = dr("CODPAGANZAS")
                        codDetAsiento = 2
                        maxCodAsiento = codAsiento
                    Else
                        If codPagAnzaBak <> dr("CODPAGANZAS") Then
                            codPagAnzaBak = dr("CODPAGANZAS")
                            codDetAsiento = 2
                            maxCodAsiento = maxCodAsiento + 1
                        End If
                    End If
                End If

                sql = sql & "INSERT INTO MOVIASIENTODET" & _
                    "(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & _
                    "VALUES(" & codDetAsiento & ", " & maxCodAsiento & ", " & cuentaH & ", '" & comentarioD.Replace("'", "''") & "' , 0, " & _
                    importeHaber & ") " & vbCrLf

                codDetAsiento = codDetAsiento + 1
                nro_registro = nro_registro + 1

            End While
            ' Selects the same payment set as the debit query, reduced to distinct codes in
            ' ascending order, so its rows line up with the detail-mode asientos.
            sql1 = ""
            'Busqueda de los Pagos para actualizar los codigos
            sql1 = " DECLARE @CODPAGANZA NUMERIC(18) " & _
                " DECLARE @TABLA TABLE( " & _
                " CODPAGANZA NUMERIC(18)) " & _
                " DECLARE CURSORPAGOS CURSOR " & _
                " FOR " & _
                " SELECT P.CODPAGANZAS AS CODPAGANZAS " & _
                " FROM PAGANZAS P, PROVEEDOR PR, TIPOPAGO TP, SUCURSAL SU " & _
                " WHERE P.CODPROVEEDOR = PR.CODPROVEEDOR " & _
                " AND P.CODTIPOPAGO = TP.CODTIPOPAGO " & _
                " AND P.CODSUCURSAL = SU.CODSUCURSAL " & _
                " AND PR.CODPLANCUENTA IS NOT NULL " & _
                " AND TP.CODPLANCUENTA IS NOT NULL " & _
                " AND SUBSTRING(LTRIM(RTRIM(TP.NUMTIPOPAGO)), 1, 3) <> 'CHE' " & _
                " AND P.CODEMPRESA =  " & codEmpresa & _
                "  AND (SELECT COUNT(M.CODPAGANZAS) FROM MOVIASIENTOMOVI M WHERE M.CODPAGANZAS = P.CODPAGANZAS) = 0  " & _
                condiciones & _
                "  GROUP BY P.CODPAGANZAS " & _
           " UNION ALL " & _
           " SELECT P.CODPAGANZAS AS CODPAGANZAS " & _
           " FROM PAGANZAS P, PROVEEDOR PR, TIPOPAGO TP, SUCURSAL SU, CHEQUEEMITIDO CH, DEBITOS D " & _
           " WHERE P.CODPROVEEDOR = PR.CODPROVEEDOR " & _
           " AND P.CODTIPOPAGO = TP.CODTIPOPAGO " & _
           " AND P.CODSUCURSAL = SU.CODSUCURSAL " & _
           " AND CH.CODPAGANZAS = P.CODPAGANZAS " & _
           " AND CH.NUMEROCHEQUE = D.NUMBOLETA AND CH.CODBANCO = D.CODBANCO " & _
           " AND PR.CODPLANCUENTA IS NOT NULL " & _
           " AND TP.CODPLANCUENTA IS NOT NULL " & _
           " AND SUBSTRING(LTRIM(RTRIM(TP.NUMTIPOPAGO)), 1, 3) = 'CHE' " & _
           " AND P.CODEMPRESA = " & codEmpresa & _
           "  AND (SELECT COUNT(M.CODPAGANZAS) FROM MOVIASIENTOMOVI M WHERE M.CODPAGANZAS = P.CODPAGANZAS) = 0  " & _
           condiciones & _
           "  GROUP BY P.CODPAGANZAS " & _
            " OPEN CURSORPAGOS " & _
            " FETCH NEXT FROM CURSORPAGOS INTO @CODPAGANZA " & _
            " WHILE @@FETCH_STATUS = 0 " & _
            " BEGIN " & _
            " INSERT INTO @TABLA (CODPAGANZA) " & _
            " VALUES(@CODPAGANZA) " & _
            " FETCH NEXT FROM CURSORPAGOS INTO @CODPAGANZA " & _
            " END " & _
            " CLOSE CURSORPAGOS " & _
            " DEALLOCATE CURSORPAGOS " & _
            " SELECT CODPAGANZA AS CODPAGANZAS FROM @TABLA " & _
            " GROUP BY CODPAGANZA " & _
            " ORDER BY CODPAGANZA "

            Try
                cmd1.Connection = cnn1
                cmd1.CommandText = sql1
                dr1 = cmd1.ExecuteReader
                ' Detail mode rewinds to the first asiento and gives each payment the next code,
                ' matching the debit loop; summary mode links every payment to the single asiento.
                If tipo_detalle Then
                    maxCodAsiento = codAsiento
                End If
                While dr1.Read()
                    sql = sql & "INSERT INTO MOVIASIENTOMOVI" & _
                                "(CODPAGANZAS, CODASIENTO) " & _
                                "VALUES(" & dr1("CODPAGANZAS") & ", " & maxCodAsiento & ") " & vbCrLf
                    If tipo_detalle Then
                        maxCodAsiento = maxCodAsiento + 1
                    End If

                End While
                ' HasRows stays readable after the reader is consumed. The value is forced False
                ' when neither the debit query nor the credit query had rows, so link rows alone
                ' do not lead to a write.
                hayNotas = dr1.HasRows
                If sino = False And hayHaber = False Then : hayNotas = False : End If
            Catch ex As Exception
                ' Rethrown so the outer Catch returns the generic error; dr1 is still closed
                ' first.
                Throw
            Finally
                dr1.Close()
            End Try

            ' Returning here still runs the outer Finally, so both reading connections are closed
            ' and nothing is written.
            If hayNotas = False Then
                Return "No existen comprobantes para la integración!"
            End If

        Catch ex As Exception
            ' Any failure while reading or building returns this message before the write phase
            ' starts, so nothing has been inserted.
            Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
        Finally
            ser.Cerrar(cnn)
            ser.Cerrar(cnn1)

        End Try

        ' Write phase: the whole accumulated batch runs as one command inside one named
        ' transaction, so headers, lines and links are committed or rolled back together.
        Try
            ser = New BD.ABD
            cnn = New SqlConnection
            cnn = ser.Abrir
            myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "IntegracionContableDebitos")

            cmd.Connection = cnn
            cmd.Transaction = myTrans
            cmd.CommandText = sql

            cmd.ExecuteNonQuery()
            myTrans.Commit()

        Catch ex As Exception
            ' The exception is shown to the user and the named transaction is then rolled back; if
            ' the rollback itself fails, the same message is returned.
            MsgBox(ex.ToString)
            Try
                If myTrans IsNot Nothing Then myTrans.Rollback("IntegracionContableDebitos")
            Catch ex1 As Exception
                If myTrans.Connection IsNot Nothing Then
                    Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                End If
            Finally
            End Try
            Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
        Finally
            ser.Cerrar(cnn)
        End Try

        ' Reached only after the commit has succeeded.
        Return "El proceso de integración ha culminado satisfactoriamente!"

    End Function

    ''' <summary>
    ''' Fills the caller's DataTable with the distinct payment types, with number and description
    ''' trimmed, that this company's payments use (narrowed by condiciones) and that have no
    ''' CODPLANCUENTA. These are the types the Pagos queries leave out through TP.CODPLANCUENTA IS
    ''' NOT NULL. Errors are shown with MsgBox and not rethrown, and the connection is closed either
    ''' way.
    ''' </summary>
    Public Sub VerificaTipoPago(ByVal codEmpresa As Long, ByVal dt As DataTable)
        ser = New BD.ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        sql = "SELECT DISTINCT RTRIM(TP.NUMTIPOPAGO) AS NUMERO, RTRIM(TP.DESTIPOPAGO) AS DESCRIPCION " & _
        "FROM PAGANZAS P, TIPOPAGO TP, SUCURSAL SU " & _
        "WHERE P.CODTIPOPAGO = TP.CODTIPOPAGO AND P.CODSUCURSAL = SU.CODSUCURSAL AND TP.CODPLANCUENTA IS NULL AND P.CODEMPRESA = " & codEmpresa & " " & condiciones

        Try
            da = New SqlDataAdapter(sql, cnn)
            da.Fill(dt)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(cnn)
        End Try
    End Sub
End Class
End Namespace
