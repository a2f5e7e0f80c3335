Option Strict Off
Option Explicit On

Imports System.Data.SqlClient
Imports BD.ABD
Imports Funcion.Funcion
Imports Funcion.Cadenas

Namespace WelriTix
Partial Public Class IntegracionContable

    'Instancia de Funcion
    Public condiciones_notacredito As String

    ' Variables
    'para la moneda

    'Pagos
    Public Function Pagos(ByVal codEmpresa As Long, ByVal codUsuario As Long, ByVal codMonedaPrincipal As Long, ByVal fecha_asiento As Date, ByVal tipo_detalle As Boolean)
        ' Holds the payment of the credit row being processed in detailed mode, so the credit loop
        ' can tell when the rows move on to the next payment and the next entry.
        Dim codPagoAnza As Long

        'Importe con impuesto INCLUIDO
        sql = ""
        ' Builds the debit-side query. It takes payments of the company that have no
        ' MOVIASIENTOMOVI link yet and whose supplier and payment type both have an account.
        ' Non-check payments sum IMPORTE times COTIZACION1 per payment. Check payments ('CHE')
        ' must also match an issued check and a bank debit, and use MAX instead of SUM because
        ' that join can repeat a payment's row once per matching check or debit. A cursor copies
        ' both branches into @TABLA so one final SELECT can regroup them.
        sql = " DECLARE @CODPAGANZA NUMERIC(18) " & vbCrLf _
            & " DECLARE @IMPORTEDEBE NUMERIC(18,5) " & vbCrLf _
            & " DECLARE @CUENTADEBE NUMERIC(18) " & vbCrLf _
            & " DECLARE @NUMCOMPROBANTE CHAR(20) " & vbCrLf _
            & " DECLARE @FECHA DATETIME " & vbCrLf _
            & " DECLARE @CODSUCURSAL NUMERIC(9) " & vbCrLf _
            & " DECLARE @TABLA TABLE( " & vbCrLf _
            & " CODPAGANZA NUMERIC(18), " & vbCrLf _
            & " IMPORTEDEBE NUMERIC(18,5), " & vbCrLf _
            & " CUENTADEBE NUMERIC(18), " & vbCrLf _
            & " NUMCOMPROBANTE CHAR(20), " & vbCrLf _
            & " FECHA DATETIME, " & vbCrLf _
            & " CODSUCURSAL NUMERIC(9)) " & vbCrLf _
            & " DECLARE CURSORPAGODEBE CURSOR  FOR " & vbCrLf _
            & " /*PAGOS*/ " & vbCrLf _
            & " SELECT P.CODPAGANZAS AS CODPAGANZAS, SUM(P.IMPORTE * P.COTIZACION1) AS IMPORTEDEBE, " & vbCrLf _
            & " MAX(PR.CODPLANCUENTA) AS CUENTADEBE, " & vbCrLf _
            & " MAX(P.NUMCOMPROBANTE) AS NUMCOMPROBANTE, MAX(P.FECHAPAGO) AS FECHAPAGO, MAX(P.CODSUCURSAL) AS CODSUCURSAL " & vbCrLf _
            & " FROM PAGANZAS P, PROVEEDOR PR, TIPOPAGO TP, SUCURSAL SU " & vbCrLf _
            & " WHERE P.CODPROVEEDOR = PR.CODPROVEEDOR " & vbCrLf _
            & " AND P.CODTIPOPAGO = TP.CODTIPOPAGO " & vbCrLf _
            & " AND P.CODSUCURSAL = SU.CODSUCURSAL " & vbCrLf _
            & " AND PR.CODPLANCUENTA IS NOT NULL " & vbCrLf _
            & " AND TP.CODPLANCUENTA IS NOT NULL " & vbCrLf _
            & " AND TP.NUMTIPOPAGO <> 'CHE' " & vbCrLf _
            & " AND P.CODEMPRESA =  " & codEmpresa & " " & vbCrLf _
            & " AND (SELECT COUNT(M.CODPAGANZAS) FROM MOVIASIENTOMOVI M WHERE M.CODPAGANZAS = P.CODPAGANZAS) = 0  " & condiciones & " " & vbCrLf _
            & " GROUP BY P.CODPAGANZAS " & vbCrLf _
            & " UNION ALL " & vbCrLf _
            & " SELECT P.CODPAGANZAS AS CODPAGANZAS, MAX(P.IMPORTE * P.COTIZACION1) AS IMPORTEDEBE, " & vbCrLf _
            & " MAX(PR.CODPLANCUENTA) AS CUENTADEBE, " & vbCrLf _
            & " MAX(P.NUMCOMPROBANTE) AS NUMCOMPROBANTE, MAX(P.FECHAPAGO) AS FECHAPAGO, MAX(P.CODSUCURSAL) AS CODSUCURSAL " & vbCrLf _
            & " FROM PAGANZAS P, PROVEEDOR PR, TIPOPAGO TP, SUCURSAL SU, CHEQUEEMITIDO CH, DEBITOS D " & vbCrLf _
            & " WHERE P.CODPROVEEDOR = PR.CODPROVEEDOR " & vbCrLf _
            & " AND P.CODTIPOPAGO = TP.CODTIPOPAGO " & vbCrLf _
            & " AND P.CODSUCURSAL = SU.CODSUCURSAL " & vbCrLf _
            & " AND CH.CODPAGANZAS = P.CODPAGANZAS " & vbCrLf _
            & " AND CH.NUMEROCHEQUE = D.NUMBOLETA AND CH.CODBANCO = D.CODBANCO " & vbCrLf _
            & " AND PR.CODPLANCUENTA IS NOT NULL " & vbCrLf _
            & " AND TP.CODPLANCUENTA IS NOT NULL " & vbCrLf _
            & " AND TP.NUMTIPOPAGO = 'CHE' " & vbCrLf _
            & " AND P.CODEMPRESA =  " & codEmpresa & " " & vbCrLf _
            & " AND (SELECT COUNT(M.CODPAGANZAS) FROM MOVIASIENTOMOVI M WHERE M.CODPAGANZAS = P.CODPAGANZAS) = 0  " & condiciones & " " & vbCrLf _
            & " GROUP BY P.CODPAGANZAS " & vbCrLf _
            & " OPEN CURSORPAGODEBE " & vbCrLf _
            & " FETCH NEXT FROM CURSORPAGODEBE INTO @CODPAGANZA, @IMPORTEDEBE, @CUENTADEBE, @NUMCOMPROBANTE, @FECHA, @CODSUCURSAL " & vbCrLf _
            & " WHILE @@FETCH_STATUS = 0 " & vbCrLf _
            & " BEGIN " & vbCrLf _
            & " INSERT INTO @TABLA (CODPAGANZA, IMPORTEDEBE, CUENTADEBE, NUMCOMPROBANTE, FECHA, CODSUCURSAL ) " & vbCrLf _
            & " VALUES(@CODPAGANZA, @IMPORTEDEBE, @CUENTADEBE, @NUMCOMPROBANTE, @FECHA, @CODSUCURSAL ) " & vbCrLf _
            & " FETCH NEXT FROM CURSORPAGODEBE INTO @CODPAGANZA, @IMPORTEDEBE, @CUENTADEBE, @NUMCOMPROBANTE, @FECHA, @CODSUCURSAL " & vbCrLf _
            & " END " & vbCrLf _
            & " CLOSE CURSORPAGODEBE " & vbCrLf _
            & " DEALLOCATE CURSORPAGODEBE " & vbCrLf _
            & " SELECT MAX(CODPAGANZA) AS CODPAGANZA, SUM(IMPORTEDEBE) AS IMPORTEDEBE, " & vbCrLf _
            & " MAX(CUENTADEBE) AS CUENTADEBE, MAX(NUMCOMPROBANTE) AS NUMCOMPROBANTE, " & vbCrLf _
            & " MAX(FECHA) AS FECHAPAGO, MAX(CODSUCURSAL) AS CODSUCURSAL FROM @TABLA "
        ' Detailed mode yields one debit row per payment in ascending payment order; the credit
        ' and link loops below count through payments in that same order to find each entry.
        ' Summary mode merges payments per supplier account, so three payments to two accounts
        ' give two rows.
        If tipo_detalle Then 'DETALLADO
            sql += "GROUP BY CODPAGANZA  ORDER BY CODPAGANZA "
        Else 'RESUMIDO
            sql += "GROUP BY CUENTADEBE ORDER BY CUENTADEBE "
        End If

        ' fExito and fExito1 record whether the debit and credit queries returned rows; the final
        ' check treats the run as empty only when both are False.
        Dim fExito As Boolean
        Dim fExito1 As Boolean
        Dim codAsiento As Long
        Dim codAsientoInicio As Long
        Dim codDetalleAsiento As Long
        Dim numMovimiento As Long
        Dim codSistema As Long

        Try

            ' Two connections are opened. cnn runs the debit and credit readers, and cnn1 runs the
            ' payment list, because the credit reader is still open on cnn when that list is read.
            ser = New BD.ABD
            cnn = New SqlConnection
            cnn = ser.Abrir

            ser = New BD.ABD
            cnn1 = New SqlConnection
            cnn1 = ser.Abrir

            ' First entry number used by this run. In detailed mode each payment takes the next
            ' number from here; in summary mode every line shares this one.
            codAsiento = sentFuncion.MaximoMas1("CODASIENTO", "MOVIASIENTO", cnn)
            ' Kept so the credit loop and the link loop can restart numbering from the first entry
            ' of the run.
            codAsientoInicio = codAsiento
            codDetalleAsiento = 1
            ' Movement number written on the header; only detailed mode advances it, once per
            ' header.
            numMovimiento = sentFuncion.MaximoMas1("NUMMOVIMIENTO", "MOVIASIENTO", cnn)

            dt = New DataTable
            ' Sale rates of the main currency are read for today's date, not for fecha_asiento,
            ' and are stored on every header.
            dt = sentFuncion.Moneda_Cotizacion(codEmpresa, codMonedaPrincipal, Now.ToShortDateString).Tables("Table")
            cotizacion1 = dt.Rows(0)("Cotizacion1venta")
            ' Turns text with dot thousands and comma decimals into a SQL numeric literal:
            ' "1.250,75" becomes "1250,75" and then "1250.75". The order matters, since doing the
            ' comma first would make the decimal point disappear in the second step.
            cotizacion1 = cotizacion1.Replace(".", "")
            cotizacion1 = cotizacion1.Replace(",", ".")
            cotizacion2 = dt.Rows(0)("Cotizacion2venta")
            cotizacion2 = cotizacion2.Replace(".", "")
            cotizacion2 = cotizacion2.Replace(",", ".")

            cmd.Connection = cnn
            cmd.CommandText = sql
            ' Statements built from here on are only appended to sql; nothing is written until the
            ' transaction at the end.
            dr = cmd.ExecuteReader()
            fExito = dr.HasRows

            ' System code from Validar_Tabla for this company, written into CODSISTEMAS of each
            ' header.
            codSistema = sentFuncion.Validar_Tabla("CODSISTEMAS", "SISTEMAS", "NUMSISTEMAS", 7, codEmpresa)

            ' Summary mode writes a single header up front, with the shared sucursal and the
            ' caller's fecha_asiento, and only when there are debit rows; every line below then
            ' attaches to codAsiento.
            If tipo_detalle = False Then
                If dr.HasRows Then
                    sql = ""
                    sql = "INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, " & vbCrLf _
                        & "CODUSUARIO, CODEMPRESA, CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, " & vbCrLf _
                        & "COTIZACION1, COTIZACION2) " & vbCrLf _
                        & "VALUES(" & codAsiento & ", " & sucursal & ", " & codSistema & ", 1, " & vbCrLf _
                        & codUsuario & ", " & codEmpresa & ", " & cenCosto & ", " & numMovimiento & ", GETDATE(), " & vbCrLf _
                        & codMonedaPrincipal & ", '" & fecha_asiento & "', " & cotizacion1 & ", " & cotizacion2 & ") " & vbCrLf

                Else
                    ' With no debit rows the batch starts empty, and any credit lines are appended
                    ' from scratch.
                    sql = ""
                End If
            End If

            Do While dr.Read()

                If tipo_detalle Then
                    ' Detailed mode writes one header per payment, carrying that payment's branch
                    ' and payment date instead of fecha_asiento.
                    sql = sql & "INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, " & vbCrLf _
                        & "CODUSUARIO, CODEMPRESA, CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, " & vbCrLf _
                        & "COTIZACION1, COTIZACION2) " & vbCrLf _
                        & "VALUES(" & codAsiento & ", " & dr("CODSUCURSAL") & ", " & codSistema & ", 1, " & vbCrLf _
                        & codUsuario & ", " & codEmpresa & ", " & cenCosto & ", " & numMovimiento & ", GETDATE(), " & vbCrLf _
                        & codMonedaPrincipal & ", '" & dr("FECHAPAGO") & "', " & cotizacion1 & ", " & cotizacion2 & ") " & vbCrLf
                    codDetalleAsiento = 1
                    numMovimiento = numMovimiento + 1
                End If

                ' The amount is converted to text under the current culture and then normalised
                ' the same way as the rates.
                importeDebe = dr("IMPORTEDEBE")
                importeDebe = importeDebe.Replace(".", "")
                importeDebe = importeDebe.Replace(",", ".")

                cuentaD = dr("CUENTADEBE")
                If tipo_detalle Then
                    ' Detailed lines cite the voucher number and payment date; summary lines cite
                    ' the fechaDesde to fechaHasta range.
                    comentarioD = "Pago s/ Doc.Nº: " & AllTrim(dr("NUMCOMPROBANTE")) & " del " & dr("FECHAPAGO")
                Else
                    comentarioD = "Pagos a Proveedores " & fechaDesde & " al " & fechaHasta
                End If


                ' Single quotes in the comment are doubled so the text stays inside the SQL
                ' literal; a comment holding one ' is written with ''.
                sql = sql & "INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, " & vbCrLf _
                        & "COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf _
                        & "VALUES(" & codDetalleAsiento & ", " & codAsiento & ", " & cuentaD & ", " & vbCrLf _
                        & "'" & comentarioD.Replace("'", "''") & "', " & importeDebe & ", 0) " & vbCrLf

                If tipo_detalle Then
                    codAsiento = codAsiento + 1
                Else
                    codDetalleAsiento = codDetalleAsiento + 1
                End If
            Loop
            dr.Close()

            ' Grouping for the credit query: detailed splits by payment and account, summary by
            ' account only. sqlDetallado groups the IVA part, orden1 the check part and orden2 the
            ' two payment-type parts.
            Dim sqlDetallado As String = ""
            Dim sqlDetallado_orden1 As String = ""
            Dim sqlDetallado_orden2 As String = ""
            If tipo_detalle Then 'mostrar detallado
                sqlDetallado = "GROUP BY P.CODPAGANZAS, I.CUENTAHABER "
                sqlDetallado_orden1 = "GROUP BY P.CODPAGANZAS, TD.CODPLANCUENTA  "
                sqlDetallado_orden2 = "GROUP BY P.CODPAGANZAS, TP.CODPLANCUENTA  "
            Else 'mostrar resumido
                sqlDetallado = "GROUP BY I.CUENTAHABER "
                sqlDetallado_orden1 = "GROUP BY TD.CODPLANCUENTA "
                sqlDetallado_orden2 = "GROUP BY TP.CODPLANCUENTA "
            End If

            sql1 = ""
            ' Four credit sources tagged ORDEN 1 to 4: checks booked to the account of the debit
            ' type, non-check payments without a credit note, payments settled by credit notes,
            ' and the IVA of those notes on the tax account. A credit note with exempt 100, taxed
            ' 1000, discount 50 and rate 1 gives 1050. All parts keep the unlinked-payment filter
            ' of the debit query, and ordering by payment then ORDEN keeps each payment's lines
            ' together.
            sql1 = " /*HABER TIPO PAGO = 'CHE'*/ " & vbCrLf _
            & " SELECT 1 AS ORDEN, SUM(CH.IMPORTE * P.COTIZACION1) AS IMPORTEHABER, " & vbCrLf _
            & " MAX(TD.CODPLANCUENTA) AS CUENTAHABER, MAX(P.CODPAGANZAS) AS CODPAGANZAS, " & vbCrLf _
            & " MAX(P.NUMCOMPROBANTE) AS NUMCOMPROBANTE, MAX(P.FECHAPAGO) AS FECHAPAGO " & vbCrLf _
            & " FROM PAGANZAS P, PROVEEDOR PR, DEBITOS D, TIPODEBITO TD, CHEQUEEMITIDO CH, SUCURSAL SU " & vbCrLf _
            & " WHERE(P.CODPROVEEDOR = PR.CODPROVEEDOR) " & vbCrLf _
            & " AND P.CODSUCURSAL = SU.CODSUCURSAL " & vbCrLf _
            & " AND P.CODEMPRESA =  " & codEmpresa & "  " & vbCrLf _
            & " AND P.CODPAGANZAS =  CH.CODPAGANZAS " & vbCrLf _
            & " AND CH.CODBANCO = D.CODBANCO " & vbCrLf _
            & " AND CH.NUMEROCHEQUE = D.NUMBOLETA " & vbCrLf _
            & " AND D.CODTIPODEBITO = TD.CODTIPODEBITO " & vbCrLf _
            & " AND P.CODTIPOPAGO = CH.CODTIPOPAGO " & vbCrLf _
            & " AND PR.CODPLANCUENTA IS NOT NULL " & vbCrLf _
            & " AND TD.CODPLANCUENTA IS NOT NULL " & vbCrLf _
            & " AND (SELECT COUNT(M.CODPAGANZAS) FROM MOVIASIENTOMOVI M WHERE M.CODPAGANZAS = P.CODPAGANZAS) = 0  " & condiciones & " " & vbCrLf _
            & sqlDetallado_orden1 & " UNION ALL " & vbCrLf _
            & " /*HABER TIPO PAGO <> 'CHE' <> Nota de Credito*/ " & vbCrLf _
            & " SELECT 2 AS ORDEN, SUM(P.IMPORTE * P.COTIZACION1) AS IMPORTEHABER, " & vbCrLf _
            & " MAX(TP.CODPLANCUENTA) AS CUENTAHABER, MAX(P.CODPAGANZAS) AS CODPAGANZAS, " & vbCrLf _
            & " MAX(P.NUMCOMPROBANTE) AS NUMCOMPROBANTE, MAX(P.FECHAPAGO) AS FECHAPAGO " & vbCrLf _
            & " FROM PAGANZAS P, PROVEEDOR PR, TIPOPAGO TP, SUCURSAL SU " & vbCrLf _
            & " WHERE(P.CODTIPOPAGO = TP.CODTIPOPAGO) " & vbCrLf _
            & " AND P.CODPROVEEDOR = PR.CODPROVEEDOR " & vbCrLf _
            & "AND P.CODSUCURSAL = SU.CODSUCURSAL " & vbCrLf _
            & " AND P.CODEMPRESA =   " & codEmpresa & " " & vbCrLf _
            & " AND (SELECT COUNT(M.CODPAGANZAS) FROM MOVIASIENTOMOVI M WHERE M.CODPAGANZAS = P.CODPAGANZAS) = 0 " & condiciones & " " & vbCrLf _
            & " AND TP.NUMTIPOPAGO <> 'CHE' " & vbCrLf _
            & " AND PR.CODPLANCUENTA IS NOT NULL " & vbCrLf _
            & " AND TP.CODPLANCUENTA IS NOT NULL " & vbCrLf _
            & " AND P.CODPAGANZAS NOT IN(SELECT NC.CODPAGANZAS FROM PAGONOTACREDITO NC " & condiciones_notacredito & " ) " & vbCrLf _
            & sqlDetallado_orden2 & " UNION ALL " & vbCrLf _
            & " /*HABER - TIPO PAGO = Nota de Credito */ " & vbCrLf _
            & " SELECT 3 AS ORDEN, SUM(PNC.TOTALEXENTA * PNC.COTIZACION1) + SUM(PNC.TOTALGRAVADA * PNC.COTIZACION1) - SUM(PNC.TOTALDESCUENTO * PNC.COTIZACION1) AS IMPORTEHABER, " & vbCrLf _
            & " MAX(TP.CODPLANCUENTA) AS CUENTAHABER, MAX(P.CODPAGANZAS) AS CODPAGANZAS, " & vbCrLf _
            & " MAX(P.NUMCOMPROBANTE) AS NUMCOMPROBANTE, MAX(P.FECHAPAGO) AS FECHAPAGO " & vbCrLf _
            & " FROM PAGANZAS P, PROVEEDOR PR, TIPOPAGO TP, PAGONOTACREDITO PNC, SUCURSAL SU " & vbCrLf _
            & " WHERE P.CODTIPOPAGO = TP.CODTIPOPAGO " & vbCrLf _
            & " AND P.CODPROVEEDOR = PR.CODPROVEEDOR " & vbCrLf _
            & " AND P.CODPAGANZAS = PNC.CODPAGANZAS " & vbCrLf _
            & " AND P.CODSUCURSAL = SU.CODSUCURSAL " & vbCrLf _
            & " AND P.CODEMPRESA =   " & codEmpresa & " " & vbCrLf _
            & " AND PR.CODPLANCUENTA IS NOT NULL " & vbCrLf _
            & " AND TP.CODPLANCUENTA IS NOT NULL " & vbCrLf _
            & " AND (SELECT COUNT(M.CODPAGANZAS) FROM MOVIASIENTOMOVI M WHERE M.CODPAGANZAS = P.CODPAGANZAS) = 0  " & condiciones & " " & vbCrLf _
            & " AND TP.NUMTIPOPAGO <> 'CHE' " & vbCrLf _
            & sqlDetallado_orden2 & " UNION ALL " & vbCrLf _
            & " /*HABER - Desglose de IVA de Nota de Credito */ " & vbCrLf _
            & " SELECT 4 AS ORDEN, SUM(MI.IMPUESTO) AS IMPORTEHABER, " & vbCrLf _
            & " MAX(I.CUENTAHABER) AS CUENTAHABER, MAX(P.CODPAGANZAS) AS CODPAGANZAS, " & vbCrLf _
            & " MAX(P.NUMCOMPROBANTE) AS NUMCOMPROBANTE, MAX(P.FECHAPAGO) AS FECHAPAGO " & vbCrLf _
            & " FROM PAGANZAS P, PROVEEDOR PR, TIPOPAGO TP, PAGONOTACREDITO PNC, MAGICIVA MI, IVA I, SUCURSAL SU " & vbCrLf _
            & " WHERE P.CODTIPOPAGO = TP.CODTIPOPAGO " & vbCrLf _
            & " AND P.CODPROVEEDOR = PR.CODPROVEEDOR " & vbCrLf _
            & " AND P.CODPAGANZAS = PNC.CODPAGANZAS " & vbCrLf _
            & " AND PNC.CODNCREDITO = MI.CODNCREDITO " & vbCrLf _
            & " AND MI.CODIVA = I.CODIVA " & vbCrLf _
            & " AND P.CODSUCURSAL = SU.CODSUCURSAL " & vbCrLf _
            & " AND P.CODEMPRESA =  " & codEmpresa & " " & vbCrLf _
            & " AND PR.CODPLANCUENTA IS NOT NULL " & vbCrLf _
            & " AND I.CUENTAHABER IS NOT NULL " & vbCrLf _
            & " AND (SELECT COUNT(M.CODPAGANZAS) FROM MOVIASIENTOMOVI M WHERE M.CODPAGANZAS = P.CODPAGANZAS) = 0  " & condiciones & " " & vbCrLf _
            & " AND TP.NUMTIPOPAGO <> 'CHE' " & vbCrLf _
            & sqlDetallado & " ORDER BY CODPAGANZAS, ORDEN "

            ' This reader is left open on cnn after the loop, which is why the payment list uses
            ' cnn1.
            cmd.Connection = cnn
            cmd.CommandText = sql1
            dr = cmd.ExecuteReader()
            fExito1 = dr.HasRows

            ' Counts credit rows so the first row can reset the entry numbering.
            Dim cta As Integer = 1

            Do While dr.Read()

                importeHaber = dr("IMPORTEHABER")
                importeHaber = importeHaber.Replace(".", "")
                importeHaber = importeHaber.Replace(",", ".")

                cuentaH = dr("CUENTAHABER")
                If tipo_detalle Then
                    comentarioD = "Pago s/ Doc.Nº: " & AllTrim(dr("NUMCOMPROBANTE")) & " del " & dr("FECHAPAGO")
                Else
                    comentarioD = "Pagos a Proveedores " & fechaDesde & " al " & fechaHasta
                End If


                If tipo_detalle Then
                    If cta = 1 Then
                        codPagoAnza = dr("CODPAGANZAS")
                        codDetalleAsiento = 2
                        codAsiento = codAsientoInicio
                    Else
                        If codPagoAnza <> dr("CODPAGANZAS") Then
                            codPagoAnza = dr("CODPAGANZAS")
                            codDetalleAsiento = 2
                            codAsiento = codAsiento + 1
                        End If
                    End If
                End If


                ' Credit line with zero debit. In summary mode codAsiento never changes, so every
                ' credit line lands on the single header.
                sql = sql & "INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, " & vbCrLf _
                        & "COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf _
                        & "VALUES(" & codDetalleAsiento & ", " & codAsiento & ", " & cuentaH & ", " & vbCrLf _
                        & "'" & comentarioD.Replace("'", "''") & "' , 0, " & importeHaber & ") " & vbCrLf

                ' In summary mode the line number keeps running from the last debit line, so lines
                ' stay unique within the one entry.
                codDetalleAsiento = codDetalleAsiento + 1
                cta = cta + 1
            Loop

            sql1 = ""
            ' Lists the payments being integrated, using the same two branches and filters as the
            ' debit query, so each can be linked to its entry. Those links are what the COUNT(...)
            ' = 0 filters test, so once committed these payments are skipped by later runs.
            sql1 = " DECLARE @CODPAGANZA NUMERIC(18) " & vbCrLf _
            & " DECLARE @TABLA TABLE( " & vbCrLf _
            & " CODPAGANZA NUMERIC(18)) " & vbCrLf _
            & " DECLARE CURSORPAGOS CURSOR  FOR " & vbCrLf _
            & " SELECT P.CODPAGANZAS AS CODPAGANZAS " & vbCrLf _
            & " FROM PAGANZAS P, PROVEEDOR PR, TIPOPAGO TP, SUCURSAL SU " & vbCrLf _
            & " WHERE P.CODPROVEEDOR = PR.CODPROVEEDOR " & vbCrLf _
            & " AND P.CODTIPOPAGO = TP.CODTIPOPAGO " & vbCrLf _
            & " AND P.CODSUCURSAL = SU.CODSUCURSAL " & vbCrLf _
            & " AND PR.CODPLANCUENTA IS NOT NULL " & vbCrLf _
            & " AND TP.CODPLANCUENTA IS NOT NULL " & vbCrLf _
            & " AND TP.NUMTIPOPAGO <> 'CHE' " & vbCrLf _
            & " AND P.CODEMPRESA =  " & codEmpresa & " " & vbCrLf _
            & " AND (SELECT COUNT(M.CODPAGANZAS) FROM MOVIASIENTOMOVI M WHERE M.CODPAGANZAS = P.CODPAGANZAS) = 0  " & condiciones & " " & vbCrLf _
            & " GROUP BY P.CODPAGANZAS " & vbCrLf _
            & " UNION ALL " & vbCrLf _
            & " SELECT P.CODPAGANZAS AS CODPAGANZAS " & vbCrLf _
            & " FROM PAGANZAS P, PROVEEDOR PR, TIPOPAGO TP, SUCURSAL SU, CHEQUEEMITIDO CH, DEBITOS D " & vbCrLf _
            & " WHERE P.CODPROVEEDOR = PR.CODPROVEEDOR " & vbCrLf _
            & " AND P.CODTIPOPAGO = TP.CODTIPOPAGO " & vbCrLf _
            & " AND P.CODSUCURSAL = SU.CODSUCURSAL " & vbCrLf _
            & " AND CH.CODPAGANZAS = P.CODPAGANZAS " & vbCrLf _
            & " AND CH.NUMEROCHEQUE = D.NUMBOLETA AND CH.CODBANCO = D.CODBANCO " & vbCrLf _
            & " AND PR.CODPLANCUENTA IS NOT NULL " & vbCrLf _
            & " AND TP.CODPLANCUENTA IS NOT NULL " & vbCrLf _
            & " AND TP.NUMTIPOPAGO = 'CHE' " & vbCrLf _
            & " AND P.CODEMPRESA = " & codEmpresa & " " & vbCrLf _
            & " AND (SELECT COUNT(M.CODPAGANZAS) FROM MOVIASIENTOMOVI M WHERE M.CODPAGANZAS = P.CODPAGANZAS) = 0  " & condiciones & " " & vbCrLf _
            & " GROUP BY P.CODPAGANZAS " & vbCrLf _
            & " OPEN CURSORPAGOS " & vbCrLf _
            & " FETCH NEXT FROM CURSORPAGOS INTO @CODPAGANZA " & vbCrLf _
            & " WHILE @@FETCH_STATUS = 0 " & vbCrLf _
            & " BEGIN " & vbCrLf _
            & " INSERT INTO @TABLA (CODPAGANZA) " & vbCrLf _
            & " VALUES(@CODPAGANZA) " & vbCrLf _
            & " FETCH NEXT FROM CURSORPAGOS INTO @CODPAGANZA " & vbCrLf _
            & " END " & vbCrLf _
            & " CLOSE CURSORPAGOS " & vbCrLf _
            & " DEALLOCATE CURSORPAGOS " & vbCrLf _
            & " SELECT CODPAGANZA AS CODPAGANZAS FROM @TABLA " & vbCrLf _
            & " GROUP BY CODPAGANZA  ORDER BY CODPAGANZA "

            Dim fdr1 As Boolean
            Try
                cmd1.Connection = cnn1
                cmd1.CommandText = sql1
                dr1 = cmd1.ExecuteReader()

                ' Detailed mode numbers the links from the first entry again, so the n-th payment
                ' in ascending order maps to codAsientoInicio + n - 1, matching its header.
                ' Summary mode links every payment to the one entry.
                If tipo_detalle Then
                    codAsiento = codAsientoInicio
                End If

                Do While dr1.Read()
                    sql = sql & "INSERT INTO MOVIASIENTOMOVI(CODPAGANZAS, CODASIENTO) " & vbCrLf _
                        & "VALUES(" & dr1("CODPAGANZAS") & ", " & codAsiento & ") " & vbCrLf

                    If tipo_detalle Then
                        codAsiento = codAsiento + 1
                    End If
                Loop
                ' There is something to integrate only when payments were listed and at least one
                ' of the debit or credit queries returned rows.
                fdr1 = dr1.HasRows
                If fExito = False And fExito1 = False Then
                    fdr1 = False
                End If

            Catch ex As Exception
                ' Rethrown so the outer handler returns its error message; the Finally below still
                ' closes the reader first.
                Throw
            Finally
                dr1.Close()
            End Try

            ' Returning here skips the write phase, so nothing is inserted; the outer Finally
            ' still closes both connections.
            If fdr1 = False Then
                Return "No existen comprobantes para la integración!"
            End If

        Catch ex As Exception
            ' Any failure while reading or building the batch ends the run with this message
            ' before anything is written.
            Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
        Finally
            ' Both connections are closed on every path, including the early returns above.
            ser.Cerrar(cnn)
            ser.Cerrar(cnn1)
        End Try

        '*** ASIENTOS ***
        Try

            ser = New BD.ABD
            cnn = New SqlConnection
            cnn = ser.Abrir

            ' The whole batch runs as one command inside one snapshot transaction, so headers,
            ' lines and links are committed together or not at all.
            myTrans = cnn.BeginTransaction(IsolationLevel.Snapshot, "IntegracionContableDebitos")

            cmd.Connection = cnn
            cmd.Transaction = myTrans
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            myTrans.Commit()

        Catch ex As Exception
            ' Shows the full exception, then rolls back by the transaction's name. Both outcomes
            ' of the rollback return the same error text.
            MsgBox(ex.ToString)

            Try
                If myTrans IsNot Nothing Then myTrans.Rollback("IntegracionContableDebitos")
            Catch exRollback As Exception
                If Not myTrans.Connection Is Nothing Then
                    Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                End If
            Finally
            End Try
            Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
        Finally
            ' The write connection is closed whether the commit succeeded or not.
            ser.Cerrar(cnn)
        End Try
        ' Reached only after the batch was committed.
        Return "El proceso de integración ha culminado satisfactoriamente!"

    End Function


End Class
End Namespace
