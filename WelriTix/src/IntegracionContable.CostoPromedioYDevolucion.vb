Imports System.Data.SqlClient
Namespace WelriTix
Partial Public Class IntegracionContable

#Region "Variables"

#End Region

#Region "Costo de Venta en Base a Costo Promedio Compras"

    ''' <summary>
    ''' Turns sales not yet linked to any journal entry into a cost-of-sales entry
    ''' (CostoVentasCostoPromedioCompras) and a returns-cost entry (CostoDevolucion), each returning
    ''' a status message instead of throwing. Both follow one path: read debit totals grouped by
    ''' account, then credit totals, then the sales to link, appending INSERTs for the MOVIASIENTO
    ''' header, MOVIASIENTODET lines and MOVIASIENTOMOVI links to one script held in the sql field.
    ''' That script then runs in a single snapshot transaction on a fresh connection. Connections,
    ''' commands, readers, rates and filter texts such as sucursal and condiciones are class fields
    ''' shared by both methods, so two calls on one instance must not run at the same time.
    ''' </summary>
    Public Function CostoVentasCostoPromedioCompras(ByVal codEmpresa As Long, _
                                                    ByVal codSucursal As Long, _
                                                    ByVal codUsuario As Long, _
                                                    ByVal codMonedaPrincipal As Long) As String

        sql = ""
        ' Debit query: the cursor copies each qualifying sale line's average cost times quantity
        ' times the sale's COTIZACION1 into @TABLA, and the final SELECT sums those per
        ' CUENTACOSTO. For example, lines costing 100 and 50 on account 5101 give one row (150,
        ' 5101). sucursal is appended right after S.NUMSUCURSAL, so it must carry its own
        ' comparison, and condiciones is appended after the link check, so it must bring its own
        ' connective. The COUNT(...) = 0 test skips any sale already present in MOVIASIENTOMOVI.
        sql = "/*DEBECOSTO*/" & vbCrLf & _
            " DECLARE @CODVENTA NUMERIC(18) " & vbCrLf & _
            " DECLARE @FECHAVENTA DATETIME " & vbCrLf & _
            " DECLARE @CODPRODUCTO NUMERIC(18) " & vbCrLf & _
            " DECLARE @CANTIDADVENTA NUMERIC(18,5) " & vbCrLf & _
            " DECLARE @COTIZACION1 NUMERIC(18,5) " & vbCrLf & _
            " DECLARE @CUENTACOSTO NUMERIC(25) " & vbCrLf & _
            " DECLARE @COSTOPP NUMERIC(18,5) " & vbCrLf & _
            " DECLARE @IMPORTEDEBE NUMERIC(18,5) " & vbCrLf & _
            " DECLARE @TABLA TABLE( " & vbCrLf & _
            " CODVENTA NUMERIC(18), " & vbCrLf & _
            " IMPORTEDEBE NUMERIC(18,5), " & vbCrLf & _
            " CUENTADEBE NUMERIC(25)) " & vbCrLf & _
            " DECLARE COSTOVENTADEBE CURSOR STATIC FOR " & vbCrLf & _
                " SELECT VD.CODVENTA AS CODVENTA, " & vbCrLf & _
                " V.FECHAVENTA AS FECHAVENTA, " & vbCrLf & _
                " VD.CODPRODUCTO AS CODPRODUCTO, " & vbCrLf & _
                " VD.CANTIDADVENTA AS CANTIDADVENTA, " & vbCrLf & _
                " P.CUENTACOSTO AS CUENTACOSTO, " & vbCrLf & _
                " VD.COSTOPROMEDIO * VD.CANTIDADVENTA * V.COTIZACION1 AS COSTOPP " & vbCrLf & _
                " FROM VENTAS V, SUCURSAL S, VENTASDETALLE VD, PRODUCTOS P " & vbCrLf & _
                " WHERE V.CODVENTA = VD.CODVENTA " & vbCrLf & _
                " AND V.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
                " AND VD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                " AND P.CUENTACOSTO IS NOT NULL " & vbCrLf & _
                " AND P.CUENTAMERCADERIA IS NOT NULL " & vbCrLf & _
                " AND V.CODEMPRESA =  " & codEmpresa & " " & vbCrLf & _
                " AND S.NUMSUCURSAL  " & sucursal & "  " & vbCrLf & _
                " AND V.ESTADO = 0 " & vbCrLf & _
                " AND (SELECT COUNT(M.CODVENTA) FROM MOVIASIENTOMOVI M WHERE M.CODVENTA = V.CODVENTA) = 0  " & condiciones & " " & vbCrLf & _
                " ORDER BY V.CODVENTA " & vbCrLf & _
            " OPEN COSTOVENTADEBE " & vbCrLf & _
            " FETCH NEXT FROM COSTOVENTADEBE INTO @CODVENTA, @FECHAVENTA, @CODPRODUCTO, @CANTIDADVENTA, @CUENTACOSTO, @COSTOPP " & vbCrLf & _
            " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
                " BEGIN " & vbCrLf & _
                    " INSERT @TABLA (CODVENTA, IMPORTEDEBE, CUENTADEBE) " & vbCrLf & _
                    " VALUES(@CODVENTA, @COSTOPP, @CUENTACOSTO) " & vbCrLf & _
                    " FETCH NEXT FROM COSTOVENTADEBE INTO @CODVENTA, @FECHAVENTA, @CODPRODUCTO, @CANTIDADVENTA, @CUENTACOSTO, @COSTOPP " & vbCrLf & _
                " END " & vbCrLf & _
            " CLOSE COSTOVENTADEBE " & vbCrLf & _
            " DEALLOCATE COSTOVENTADEBE " & vbCrLf & _
            " SELECT SUM(IMPORTEDEBE) AS IMPORTEDEBE, MAX(CUENTADEBE) AS CUENTADEBE FROM @TABLA GROUP BY CUENTADEBE "

        Try
            ' Two connections are opened because the credit query's reader is still open on cnn
            ' when the sale-link query has to run.
            ser = New BD.ABD
            cnn = New SqlConnection
            cnn = ser.Abrir

            ser = New BD.ABD
            cnn1 = New SqlConnection
            cnn1 = ser.Abrir

            ' The same codAsiento is written to the header, every detail line and every
            ' MOVIASIENTOMOVI row, which ties them together; numMovimiento is also read from
            ' MOVIASIENTO.
            Dim codAsiento As Long = sentFuncion.MaximoMas1("CODASIENTO", "MOVIASIENTO", cnn)
            ' Detail numbering starts at 1 and carries on through both loops, so credit lines are
            ' numbered after the debit lines: two debit accounts take 1 and 2, and the first
            ' credit account takes 3.
            Dim codDetAsiento As Long = 1
            Dim numMovimiento As Long = sentFuncion.MaximoMas1("NUMMOVIMIENTO", "MOVIASIENTO", cnn)

            dt = New DataTable
            ' Rows(0) needs at least one rate row for today; with none, the indexer throws and the
            ' outer Catch returns the generic error message.
            dt = sentFuncion.Moneda_Cotizacion(codEmpresa, codMonedaPrincipal, Now.ToShortDateString).Tables("Table")
            cotizacion1 = dt.Rows(0)("Cotizacion1venta")
            ' Turns a rate formatted with a comma decimal into a SQL numeric literal, for example
            ' "6.950,00" becomes "6950,00" and then "6950.00". Both rates are later placed
            ' unquoted in the header INSERT.
            cotizacion1 = cotizacion1.Replace(".", "")
            cotizacion1 = cotizacion1.Replace(",", ".")
            cotizacion2 = dt.Rows(0)("Cotizacion2venta")
            cotizacion2 = cotizacion2.Replace(".", "")
            cotizacion2 = cotizacion2.Replace(",", ".")

            cmd.Connection = cnn
            cmd.CommandText = sql
            ' The timeout is in seconds and stays on the shared cmd object, so the credit query
            ' and the final script also run with it.
            cmd.CommandTimeout = 30000
            dr = cmd.ExecuteReader()

            ' Both lookups run before the header is built because their results are embedded in it
            ' as literals.
            Dim codSistema As Long = sentFuncion.Validar_Tabla("CODSISTEMAS", "SISTEMAS", "NUMSISTEMAS", 9, codEmpresa)
            Dim codModulo As Long = sentFuncion.Validar_Tabla("CODMODULO", "MODULOS", "DESMODULO", "COSTOS DE VENTAS", codEmpresa)
            ' The header is queued only when the debit query returns at least one account.
            If dr.HasRows = True Then
                sql = ""
                ' fechaasiento is used as the entry date: Nothing becomes an empty string and
                ' single quotes are doubled so the quoted literal stays intact.
                sql = "INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, " & vbCrLf & _
                    "CODUSUARIO, CODEMPRESA, CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, " & vbCrLf & _
                    "COTIZACION1, COTIZACION2) " & vbCrLf & "VALUES(" & _
                    codAsiento & ", " & codSucursal & ", " & codSistema & ", " & codModulo & ", " & vbCrLf & _
                    codUsuario & ", " & codEmpresa & ", " & cenCosto & ", " & _
                    numMovimiento & ", GETDATE(), " & vbCrLf & codMonedaPrincipal & ", '" & If(fechaasiento, "").Replace("'", "''") & "', " & cotizacion1 & ", " & cotizacion2 & ") " & vbCrLf
            Else
                ' With no debit rows the script starts empty, so no header is queued for this run.
                sql = ""
            End If

            Do While dr.Read()
                ' Each row is one cost account. The total is rounded to whole units before
                ' formatting, so 1234.6 is posted as 1235.
                importeDebe = CStr(Math.Round(dr("IMPORTEDEBE"), 0))
                importeDebe = importeDebe.Replace(".", "")
                importeDebe = importeDebe.Replace(",", ".")
                cuentaD = dr("CUENTADEBE")
                ' The line comment is built from the fechaDesde and fechaHasta fields; doubling
                ' quotes below keeps it a valid string literal.
                comentarioD = "Costo de Venta de Mercaderías " & fechaDesde & " al " & fechaHasta
                sql = sql & "INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, " & vbCrLf & _
                "COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf & _
                "VALUES(" & codDetAsiento & ", " & codAsiento & ", " & cuentaD & ", " & vbCrLf & _
                "'" & comentarioD.Replace("'", "''") & "', " & importeDebe & ", 0) " & vbCrLf

                codDetAsiento = codDetAsiento + 1
            Loop

            ' The debit reader must be closed before cmd runs another reader on the same
            ' connection.
            dr.Close()

            sql1 = ""
            ' Credit query: the same filters and cost formula as the debit query, but each amount
            ' goes to the product's CUENTAMERCADERIA. For matching rows, debit and credit totals
            ' therefore come from the same product lines.
            sql1 = " /*HABERCOSTO*/ " & vbCrLf & _
                    " DECLARE @CODVENTA NUMERIC(18) " & vbCrLf & _
                    " DECLARE @FECHAVENTA DATETIME " & vbCrLf & _
                    " DECLARE @CODPRODUCTO NUMERIC(18) " & vbCrLf & _
                    " DECLARE @CANTIDADVENTA NUMERIC(18,5) " & vbCrLf & _
                    " DECLARE @COTIZACION1 NUMERIC(18,5) " & vbCrLf & _
                    " DECLARE @CUENTAMERCADERIA NUMERIC(25) " & vbCrLf & _
                    " DECLARE @COSTOPP NUMERIC(18,5) " & vbCrLf & _
                    " DECLARE @IMPORTEHABER NUMERIC(18,5) " & vbCrLf & _
                    " DECLARE @TABLA TABLE( " & vbCrLf & _
                    " CODVENTA NUMERIC(18), " & vbCrLf & _
                    " IMPORTEHABER NUMERIC(18,5), " & vbCrLf & _
                    " CUENTAHABER NUMERIC(25)) " & vbCrLf & _
                    " DECLARE COSTOVENTAHABER CURSOR STATIC FOR " & vbCrLf & _
                        " SELECT VD.CODVENTA AS CODVENTA, " & vbCrLf & _
                        " V.FECHAVENTA AS FECHAVENTA, " & vbCrLf & _
                        " VD.CODPRODUCTO AS CODPRODUCTO, " & vbCrLf & _
                        " VD.CANTIDADVENTA AS CANTIDADVENTA, " & vbCrLf & _
                        " P.CUENTAMERCADERIA AS CUENTAMERCADERIA, " & vbCrLf & _
                        " VD.COSTOPROMEDIO * VD.CANTIDADVENTA * V.COTIZACION1 AS COSTOPP " & vbCrLf & _
                        " FROM VENTAS V, SUCURSAL S, VENTASDETALLE VD, PRODUCTOS P " & vbCrLf & _
                        " WHERE V.CODVENTA = VD.CODVENTA " & vbCrLf & _
                        " AND V.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
                        " AND VD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                        " AND P.CUENTACOSTO IS NOT NULL " & vbCrLf & _
                        " AND P.CUENTAMERCADERIA IS NOT NULL " & vbCrLf & _
                        " AND V.CODEMPRESA =  " & codEmpresa & " " & vbCrLf & _
                        " AND S.NUMSUCURSAL  " & sucursal & "  " & vbCrLf & _
                        " AND V.ESTADO = 0 " & vbCrLf & _
                        " AND (SELECT COUNT(M.CODVENTA) FROM MOVIASIENTOMOVI M WHERE M.CODVENTA = V.CODVENTA) = 0  " & condiciones & " ORDER BY V.CODVENTA " & vbCrLf & _
                    " OPEN COSTOVENTAHABER " & vbCrLf & _
                    " FETCH NEXT FROM COSTOVENTAHABER INTO @CODVENTA, @FECHAVENTA, @CODPRODUCTO, @CANTIDADVENTA, @CUENTAMERCADERIA, @COSTOPP " & vbCrLf & _
                    " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
                        " BEGIN " & vbCrLf & _
                            " INSERT @TABLA (CODVENTA, IMPORTEHABER, CUENTAHABER) " & vbCrLf & _
                            " VALUES(@CODVENTA, @COSTOPP, @CUENTAMERCADERIA) " & vbCrLf & _
                            " FETCH NEXT FROM COSTOVENTAHABER INTO @CODVENTA, @FECHAVENTA, @CODPRODUCTO, @CANTIDADVENTA, @CUENTAMERCADERIA, @COSTOPP " & vbCrLf & _
                        " END " & vbCrLf & _
                    " CLOSE COSTOVENTAHABER " & vbCrLf & _
                    " DEALLOCATE COSTOVENTAHABER " & vbCrLf & _
                    " SELECT SUM(IMPORTEHABER) AS IMPORTEHABER, MAX(CUENTAHABER) AS CUENTAHABER FROM @TABLA GROUP BY CUENTAHABER "

            cmd.Connection = cnn
            cmd.CommandText = sql1
            ' This reader is left open on cnn, which is why the following query runs on cnn1.
            dr = cmd.ExecuteReader()
            Do While dr.Read

                ' Same rounding and literal conversion as the debit amounts; the amount goes in
                ' IMPORTEHABER with zero in IMPORTEDEBE.
                importeHaber = CStr(Math.Round(dr("IMPORTEHABER"), 0))
                importeHaber = importeHaber.Replace(".", "")
                importeHaber = importeHaber.Replace(",", ".")
                cuentaH = dr("CUENTAHABER")
                comentarioD = "Costo de Venta de Mercaderías " & fechaDesde & " al " & fechaHasta
                sql = sql & "INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, " & vbCrLf & _
                "COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf & _
                "VALUES(" & codDetAsiento & ", " & codAsiento & ", " & cuentaH & ", " & vbCrLf & _
                "'" & comentarioD.Replace("'", "''") & "' , 0, " & importeHaber & ") " & vbCrLf

                codDetAsiento = codDetAsiento + 1

            Loop

            sql1 = ""
            ' Lists each qualifying sale once, using DISTINCT because a sale can have many detail
            ' lines. Queuing a MOVIASIENTOMOVI row for it makes the COUNT(...) = 0 filter exclude
            ' that sale on later runs, so the same sale is not posted twice.
            sql1 = "SELECT DISTINCT V.CODVENTA AS CODVENTA " & vbCrLf & _
                "FROM VENTAS V, SUCURSAL S, VENTASDETALLE VD, PRODUCTOS P " & vbCrLf & _
                "WHERE V.CODVENTA = VD.CODVENTA " & vbCrLf & _
                "AND V.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
                "AND VD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                "AND P.CUENTACOSTO IS NOT NULL " & vbCrLf & _
                "AND P.CUENTAMERCADERIA IS NOT NULL " & vbCrLf & _
                "AND S.NUMSUCURSAL " & sucursal & " " & vbCrLf & _
                "AND V.ESTADO = 0 " & vbCrLf & _
                "AND (SELECT COUNT(M.CODVENTA) FROM MOVIASIENTOMOVI M WHERE M.CODVENTA = V.CODVENTA) = 0 " & vbCrLf & _
                "AND V.CODEMPRESA = " & codEmpresa & " " & condiciones

            Try
                cmd1.Connection = cnn1
                cmd1.CommandText = sql1
                dr1 = cmd1.ExecuteReader()

                Do While dr1.Read()
                    ' Each link row pairs one sale with this run's codAsiento.
                    sql = sql & "INSERT INTO MOVIASIENTOMOVI(CODVENTA, CODASIENTO) " & vbCrLf & _
                                "VALUES(" & dr1!CODVENTA & ", " & codAsiento & ") " & vbCrLf
                Loop

            Catch ex As Exception
                ' Rethrows to the outer Catch, which returns the error message, while Finally
                ' still closes dr1.
                Throw
            Finally
                If dr1 IsNot Nothing Then dr1.Close()
            End Try

            ' The script stays empty only when none of the three queries added anything; then
            ' nothing is executed.
            If sql = "" Then
                CostoVentasCostoPromedioCompras = "No existen comprobantes para la integración!"
                Exit Function
            End If

        Catch ex As Exception
            ' Any failure while reading shows the full exception and stops before anything is
            ' written, because the script runs only in the block that follows.
            MsgBox(ex.ToString)
            CostoVentasCostoPromedioCompras = "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
            Exit Function

        Finally
            ' Finally runs even after Exit Function, so both read connections are closed on every
            ' path.
            ser.Cerrar(cnn)
            ser.Cerrar(cnn1)
        End Try

        ' Execution phase: the whole queued script goes to the server as one batch inside one
        ' transaction, so header, lines and links commit or roll back together.
        Try
            ser = New BD.ABD
            cnn = New SqlConnection
            cnn = ser.Abrir
            ' The transaction name given here is the one passed to Rollback below.
            myTrans = cnn.BeginTransaction(IsolationLevel.Snapshot, "IntegracionCostoVentasCostoPP")
            cmd.Connection = cnn
            cmd.Transaction = myTrans
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            myTrans.Commit()

        Catch ex As Exception
            MsgBox(ex.ToString)
            ' Rollback can itself fail, for example when the connection is already gone; that
            ' second exception is caught so the method still returns a message.
            Try
                myTrans.Rollback("IntegracionCostoVentasCostoPP")

            Catch ex1 As Exception
                ' The rollback error is shown only while the transaction still has a connection;
                ' otherwise control falls through to the same message below.
                If Not myTrans Is Nothing AndAlso Not myTrans.Connection Is Nothing Then
                    MsgBox(ex1.ToString)
                    CostoVentasCostoPromedioCompras = "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                    Exit Function
                End If
            Finally

            End Try
            ' Every failure in the execution phase ends with the same message as the reading
            ' phase.
            CostoVentasCostoPromedioCompras = "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
            Exit Function

        Finally
            ser.Cerrar(cnn)
        End Try

        ' Reached only when Commit returned without an exception.
        CostoVentasCostoPromedioCompras = "El proceso de integración ha culminado satisfactoriamente!"

    End Function

#End Region

#Region "Costo Devolución"

    ''' <summary>
    ''' Builds the journal entry for returned goods. It uses the same reading, queuing and
    ''' transactional steps as the sales method, with the accounts reversed: the merchandise account
    ''' is debited and the cost account credited. Amounts come from the product's COSTOPP and the
    ''' quantity returned, converted with a rate factor. The return value is a status message.
    ''' </summary>
    Public Function CostoDevolucion(ByVal codEmpresa As Long, _
                                    ByVal codSucursal As Long, _
                                    ByVal codUsuario As Long, _
                                    ByVal codMonedaPrincipal As Long) As String

        sql = ""
        ' Debit query: for each CUENTAMERCADERIA it sums COSTOPP times CANTIDADDEVUELTA times
        ' CM.FACTORVENTA. For example, cost 10, three units returned and factor 7000 give 210000.
        ' The rate row used is the one at the latest FECHAMOVIMIENTO from the subquery for the
        ' product's currency. Returned lines are matched to sale lines by product.
        sql = "SELECT SUM(P.COSTOPP * DD.CANTIDADDEVUELTA * CM.FACTORVENTA) AS IMPORTEDEBE, " & vbCrLf & _
               "MAX(P.CUENTAMERCADERIA) AS CUENTADEBE " & vbCrLf & _
               "FROM VENTAS V, SUCURSAL S, VENTASDETALLE VD, PRODUCTOS P, MONEDA M, COTIZACION CM, DEVOLUCION D, DEVOLUCIONDETALLE DD " & vbCrLf & _
               "WHERE V.CODVENTA = VD.CODVENTA AND V.CODVENTA = D.CODVENTA AND D.CODDEVOLUCION = DD.CODDEVOLUCION AND DD.CODPRODUCTO = VD.CODPRODUCTO " & vbCrLf & _
               "AND V.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
               "AND VD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
               "AND P.CODMONEDA = M.CODMONEDA " & vbCrLf & _
               "AND M.CODMONEDA = CM.CODMONEDA " & vbCrLf & _
               "AND CM.FECHAMOVIMIENTO = (SELECT MAX(CO.FECHAMOVIMIENTO) " & vbCrLf & _
               "FROM PRODUCTOS PR, MONEDA M, COTIZACION CO " & vbCrLf & _
               "WHERE PR.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
               "AND PR.CODMONEDA = M.CODMONEDA " & vbCrLf & _
               "AND M.CODMONEDA = CO.CODMONEDA AND PR.FECHAPP <= P.FECHAPP) " & vbCrLf & _
               "AND P.CUENTACOSTO IS NOT NULL " & vbCrLf & _
               "AND P.CUENTAMERCADERIA IS NOT NULL " & vbCrLf & _
               "AND V.CODEMPRESA = " & codEmpresa & " " & vbCrLf & _
               "AND S.NUMSUCURSAL " & sucursal & " " & vbCrLf & _
               "AND V.ESTADO = 0 " & vbCrLf & _
               "AND (SELECT COUNT(M.CODVENTA) FROM MOVIASIENTOMOVI M WHERE M.CODVENTA = V.CODVENTA) = 0 " & condiciones & "GROUP BY P.CUENTAMERCADERIA "

        Try
            ser = New BD.ABD
            cnn = New SqlConnection
            ' As in the sales method, a second connection is kept for the link query because the
            ' credit reader stays open on cnn.
            cnn = ser.Abrir

            ser = New BD.ABD
            cnn1 = New SqlConnection
            cnn1 = ser.Abrir

            ' One codAsiento and one numMovimiento serve the header, all lines and all link rows
            ' of this entry.
            Dim codAsiento As Long = sentFuncion.MaximoMas1("CODASIENTO", "MOVIASIENTO", cnn)
            Dim codDetAsiento As Long = 1
            Dim numMovimiento As Long = sentFuncion.MaximoMas1("NUMMOVIMIENTO", "MOVIASIENTO", cnn)

            dt = New DataTable
            dt = sentFuncion.Moneda_Cotizacion(codEmpresa, codMonedaPrincipal, Now.ToShortDateString).Tables("Table")
            ' Same rate conversion as the sales method; it also fails through Rows(0) when no rate
            ' row exists.
            cotizacion1 = dt.Rows(0)("Cotizacion1venta")
            cotizacion1 = cotizacion1.Replace(".", "")
            cotizacion1 = cotizacion1.Replace(",", ".")
            cotizacion2 = dt.Rows(0)("Cotizacion2venta")
            cotizacion2 = cotizacion2.Replace(".", "")
            cotizacion2 = cotizacion2.Replace(",", ".")

            cmd.Connection = cnn
            cmd.CommandText = sql
            dr = cmd.ExecuteReader()

            ' The system code is looked up here, while the module is written as a literal 2 in the
            ' header.
            Dim codSistema As Long = sentFuncion.Validar_Tabla("CODSISTEMAS", "SISTEMAS", "NUMSISTEMAS", 2, codEmpresa)

            ' The header is queued only when the debit query returns rows; unlike the sales
            ' method, its entry date is the current date, not fechaasiento.
            If dr.HasRows = True Then
                sql = ""
                sql = "INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, " & vbCrLf & _
                    "CODUSUARIO, CODEMPRESA, CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, " & vbCrLf & _
                    "COTIZACION1, COTIZACION2) " & vbCrLf & "VALUES(" & _
                    codAsiento & ", " & codSucursal & ", " & codSistema & ", 2, " & vbCrLf & _
                    codUsuario & ", " & codEmpresa & ", " & cenCosto & ", " & _
                    numMovimiento & ", GETDATE(), " & vbCrLf & codMonedaPrincipal & ", '" & Now.ToShortDateString & "', " & cotizacion1 & ", " & cotizacion2 & ") " & vbCrLf
            Else
                sql = ""
            End If

            Do While dr.Read()
                ' Unlike the sales method, amounts are not rounded before the separator
                ' conversion, so decimals from the query reach the literal.
                importeDebe = CStr(dr("IMPORTEDEBE"))
                importeDebe = importeDebe.Replace(".", "")
                importeDebe = importeDebe.Replace(",", ".")
                cuentaD = dr("CUENTADEBE")
                comentarioD = "Costo de Venta de Mercaderías " & fechaDesde & " al " & fechaHasta
                sql = sql & "INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, " & vbCrLf & _
                    "COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf & _
                    "VALUES(" & codDetAsiento & ", " & codAsiento & ", " & cuentaD & ", " & vbCrLf & _
                    "'" & comentarioD.Replace("'", "''") & "', " & importeDebe & ", 0) " & vbCrLf

                ' Numbering continues into the credit loop, so debit and credit lines never share
                ' a CODDETASIENTO within the entry.
                codDetAsiento = codDetAsiento + 1
            Loop

            ' Closed before cmd is reused on cnn for the credit query.
            dr.Close()

            sql1 = ""
            ' Credit query: the same joins, rate choice and filters, but grouped by CUENTACOSTO,
            ' so the same returned lines produce the matching credit totals.
            sql1 = "SELECT SUM(P.COSTOPP * DD.CANTIDADDEVUELTA * CM.FACTORVENTA) AS IMPORTEHABER, " & vbCrLf & _
                    "MAX(P.CUENTACOSTO) AS CUENTAHABER " & vbCrLf & _
                    "FROM VENTAS V, SUCURSAL S, VENTASDETALLE VD, PRODUCTOS P, MONEDA M, COTIZACION CM, DEVOLUCION D, DEVOLUCIONDETALLE DD " & vbCrLf & _
                    "WHERE V.CODVENTA = VD.CODVENTA AND V.CODVENTA = D.CODVENTA AND D.CODDEVOLUCION = DD.CODDEVOLUCION AND DD.CODPRODUCTO = VD.CODPRODUCTO " & vbCrLf & _
                    "AND V.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
                    "AND VD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                    "AND P.CODMONEDA = M.CODMONEDA " & vbCrLf & _
                    "AND M.CODMONEDA = CM.CODMONEDA " & vbCrLf & _
                    "AND CM.FECHAMOVIMIENTO = (SELECT MAX(CO.FECHAMOVIMIENTO) " & vbCrLf & _
                    "FROM PRODUCTOS PR, MONEDA M, COTIZACION CO " & vbCrLf & _
                    "WHERE PR.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                    "AND PR.CODMONEDA = M.CODMONEDA " & vbCrLf & _
                    "AND M.CODMONEDA = CO.CODMONEDA AND PR.FECHAPP <= P.FECHAPP) " & vbCrLf & _
                    "AND P.CUENTACOSTO IS NOT NULL " & vbCrLf & _
                    "AND P.CUENTAMERCADERIA IS NOT NULL " & vbCrLf & _
                    "AND V.CODEMPRESA = " & codEmpresa & " " & vbCrLf & _
                    "AND S.NUMSUCURSAL " & sucursal & " " & vbCrLf & _
                    "AND V.ESTADO = 0 " & vbCrLf & _
                    "AND (SELECT COUNT(M.CODVENTA) FROM MOVIASIENTOMOVI M WHERE M.CODVENTA = V.CODVENTA) = 0 " & condiciones & "GROUP BY P.CUENTACOSTO "

            cmd.Connection = cnn
            cmd.CommandText = sql1
            dr = cmd.ExecuteReader()

            Do While dr.Read()
                ' Amount is placed in IMPORTEHABER with zero debit, after the same separator
                ' conversion.
                importeHaber = CStr(dr("IMPORTEHABER"))
                importeHaber = importeHaber.Replace(".", "")
                importeHaber = importeHaber.Replace(",", ".")
                cuentaH = dr("CUENTAHABER")
                comentarioD = "Costo de Venta de Mercaderías " & fechaDesde & " al " & fechaHasta
                sql = sql & "INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, " & vbCrLf & _
                "COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf & _
                "VALUES(" & codDetAsiento & ", " & codAsiento & ", " & cuentaH & ", " & vbCrLf & _
                "'" & comentarioD.Replace("'", "''") & "' , 0, " & importeHaber & ") " & vbCrLf

                codDetAsiento = codDetAsiento + 1
            Loop

            sql1 = ""
            ' Lists each sale with returns that passed the filters once, and queues a link to this
            ' entry so later runs skip it through the COUNT(...) = 0 test.
            sql1 = "SELECT DISTINCT V.CODVENTA AS CODVENTA " & vbCrLf & _
                "FROM VENTAS V, SUCURSAL S, VENTASDETALLE VD, PRODUCTOS P, DEVOLUCION D, DEVOLUCIONDETALLE DD " & vbCrLf & _
                "WHERE V.CODVENTA = VD.CODVENTA AND V.CODVENTA = D.CODVENTA AND D.CODDEVOLUCION = DD.CODDEVOLUCION AND DD.CODPRODUCTO = VD.CODPRODUCTO " & vbCrLf & _
                "AND V.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
                "AND VD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                "AND P.CUENTACOSTO IS NOT NULL " & vbCrLf & _
                "AND P.CUENTAMERCADERIA IS NOT NULL " & vbCrLf & _
                "AND S.NUMSUCURSAL " & sucursal & " " & vbCrLf & _
                "AND V.ESTADO = 0 " & vbCrLf & _
                "AND (SELECT COUNT(M.CODVENTA) FROM MOVIASIENTOMOVI M WHERE M.CODVENTA = V.CODVENTA) = 0 " & vbCrLf & _
                "AND V.CODEMPRESA = " & codEmpresa & " " & condiciones

            Try
                cmd1.Connection = cnn1
                cmd1.CommandText = sql1
                dr1 = cmd1.ExecuteReader()

                Do While dr1.Read()
                    sql = sql & "INSERT INTO MOVIASIENTOMOVI(CODVENTA, CODASIENTO) " & vbCrLf & _
                                "VALUES(" & dr1!CODVENTA & ", " & codAsiento & ") " & vbCrLf
                Loop

            Catch ex As Exception
                ' Rethrows so the outer Catch turns the failure into the error message after
                ' Finally closes dr1.
                Throw
            Finally
                If dr1 IsNot Nothing Then dr1.Close()
            End Try

            ' An empty script means no header, lines or links were queued, so nothing is written.
            If sql = "" Then
                CostoDevolucion = "No existen comprobantes para la integración!"
                Exit Function
            End If

        Catch ex As Exception
            ' A read-phase failure aborts before any database change, since writing happens only
            ' in the next block.
            MsgBox(ex.ToString)
            CostoDevolucion = "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
            Exit Function

        Finally
            ' Closes both read connections on every exit path, including Exit Function.
            ser.Cerrar(cnn)
            ser.Cerrar(cnn1)
        End Try

        Try
            ser = New BD.ABD
            cnn = New SqlConnection
            cnn = ser.Abrir
            ' The whole script runs in one named snapshot transaction, so a failing statement
            ' rolls back the entire entry.
            myTrans = cnn.BeginTransaction(IsolationLevel.Snapshot, "IntegracionContableDevolucion")
            cmd.Connection = cnn
            cmd.Transaction = myTrans
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            myTrans.Commit()

        Catch ex As Exception
            ' This path shows no message box, unlike the sales method; the caller only receives
            ' the returned text.
            Try
                myTrans.Rollback("IntegracionContableDevolucion")

            Catch ex1 As Exception
                ' When the transaction no longer has a connection, control falls through to the
                ' generic message below.
                If Not myTrans Is Nothing AndAlso Not myTrans.Connection Is Nothing Then
                    CostoDevolucion = "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                    Exit Function
                End If
            Finally

            End Try
            CostoDevolucion = "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
            Exit Function

        Finally
            ' The write connection is closed whether the commit succeeded or not.
            ser.Cerrar(cnn)
        End Try

        ' Returned only after a successful commit.
        CostoDevolucion = "El proceso de integración ha culminado satisfactoriamente!"

    End Function

#End Region

End Class
End Namespace
