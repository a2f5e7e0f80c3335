Imports System.Data.SqlClient
Namespace WelriTix
Partial Public Class IntegracionContable

    'SERVICIOS BASE DE DATOS

    Function CostoCompras(ByVal codEmpresa As Long, ByVal codSucursal As Long, _
                                   ByVal codUsuario As Long, ByVal codMonedaPrincipal As Long) As String
        ' Builds the debit query, which returns one row per cost account (CUENTACOSTO) with the
        ' summed cost of purchase lines not yet linked in MOVIASIENTOMOVI. For example, COSTOPP
        ' 10, quantity 5 and FACTORVENTA 2 give 100 for that line. CM is the quote row with the
        ' latest FECHAMOVIMIENTO for the product's currency. The field sucursal follows
        ' S.NUMSUCURSAL directly, so it must carry its own operator, such as "= 3". condiciones
        ' sits before GROUP BY with no space, so when set it must begin with AND and end with a
        ' space.
        sql = ""
        sql = "SELECT SUM(P.COSTOPP * CD.CANTIDADCOMPRA * CM.FACTORVENTA) AS IMPORTEDEBE, MAX(P.CUENTACOSTO) AS CUENTADEBE " + _
        "FROM COMPRAS C, SUCURSAL S, COMPRASDETALLE CD, PRODUCTOS P, MONEDA M, COTIZACION CM " + _
        "WHERE C.CODCOMPRA = CD.CODCOMPRA " + _
        "AND C.CODSUCURSAL = S.CODSUCURSAL " + _
        "AND CD.CODPRODUCTO = P.CODPRODUCTO " + _
        "AND P.CODMONEDA = M.CODMONEDA " + _
        "AND M.CODMONEDA = CM.CODMONEDA " + _
        "AND CM.FECHAMOVIMIENTO = (SELECT MAX(CO.FECHAMOVIMIENTO) FROM PRODUCTOS PR, MONEDA M, COTIZACION CO WHERE PR.CODPRODUCTO = P.CODPRODUCTO AND PR.CODMONEDA = M.CODMONEDA AND M.CODMONEDA = CO.CODMONEDA AND PR.FECHAPP <= P.FECHAPP) " + _
        "AND P.CUENTACOSTO IS NOT NULL " + _
        "AND P.CUENTAMERCADERIA IS NOT NULL " + _
        "AND C.CODEMPRESA = " & codEmpresa & " " + _
        "AND S.NUMSUCURSAL " & sucursal + _
        " AND C.ESTADO IS NULL " + _
        "AND (SELECT COUNT(M.CODCOMPRA) FROM MOVIASIENTOMOVI M WHERE M.CODCOMPRA = C.CODCOMPRA) = 0 " & condiciones & _
        "GROUP BY P.CUENTACOSTO "

        ' Two connections are opened. cnn carries the numbering lookups and the two aggregate
        ' readers. cnn1 runs the purchase-list reader, because the credit-query reader is still
        ' open on cnn at that point.
        Try
            ser = New BD.ABD
            cnn = New SqlConnection
            cnn = ser.Abrir

            ser = New BD.ABD
            cnn1 = New SqlConnection
            cnn1 = ser.Abrir

            ' codAsiento ties together the header, every detail line and every MOVIASIENTOMOVI row
            ' built in this run.
            Dim codAsiento As Long = sentFuncion.MaximoMas1("CODASIENTO", "MOVIASIENTO", cnn)
            ' Detail numbering starts at 1 and keeps counting through the debit loop and then the
            ' credit loop. So two debit groups get 1 and 2, and three credit groups then get 3, 4
            ' and 5.
            Dim numDetalle As Long = 1
            Dim numMovi As Long = sentFuncion.MaximoMas1("NUMMOVIMIENTO", "MOVIASIENTO", cnn)

            dt = New DataTable
            ' Takes today's quote for the main currency. Only row 0 is read, so an empty result
            ' throws and ends in the outer Catch with the generic error text.
            dt = sentFuncion.Moneda_Cotizacion(codEmpresa, codMonedaPrincipal, Now.ToShortDateString).Tables("Table")

            ' The quote arrives as text with '.' for thousands and ',' for decimals. Removing the
            ' dots first and then turning the comma into a dot gives SQL literal syntax:
            ' "1.234,56" becomes "1234,56" and then "1234.56". Swapping the two Replace calls
            ' would delete the decimal point as well.
            cotizacion1 = dt.Rows(0).Item("Cotizacion1venta")
            cotizacion1 = cotizacion1.Replace(".", "")
            cotizacion1 = cotizacion1.Replace(",", ".")
            cotizacion2 = dt.Rows(0).Item("Cotizacion2venta")
            cotizacion2 = cotizacion2.Replace(".", "")
            cotizacion2 = cotizacion2.Replace(",", ".")

            ' cmd and dr are not declared in this method, so each query rebinds Connection and
            ' CommandText before executing.
            cmd.Connection = cnn
            cmd.CommandText = sql
            dr = cmd.ExecuteReader

            Dim codSistema As Long
            codSistema = sentFuncion.Validar_Tabla("CODSISTEMAS", "SISTEMAS", _
                                                         "NUMSISTEMAS", 2, codEmpresa)

            ' A header row is written only when the debit query found at least one account. This
            ' text starts the batch that is executed later in one transaction. CODMODULO 1 sets
            ' these entries apart from CostoVentas, which writes 2. fechaasiento has its single
            ' quotes doubled so it stays inside the SQL string literal.
            If dr.HasRows = True Then
                sql = ""
                sql = "INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, " & _
                "CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2) VALUES(" & codAsiento & ", " & codSucursal & _
                             ", " & codSistema & ", 1, " & codUsuario & ", " & codEmpresa & ", " & cenCosto & ", " & numMovi & _
                             ", GETDATE(), " & codMonedaPrincipal & ", '" & fechaasiento.Replace("'", "''") & "', " & cotizacion1 & ", " & cotizacion2 & ") " & vbCrLf
            Else
                ' Without debit rows, sql starts empty. It stays empty only if the credit and
                ' purchase-list queries add nothing either, which is what the check before the
                ' transaction tests.
                sql = ""
            End If

            ' Each debit row becomes a detail line of codAsiento, with the amount in IMPORTEDEBE
            ' and 0 in IMPORTEHABER. The amount goes through the same text conversion as the
            ' quote.
            Do While dr.Read
                importeDebe = dr.Item("IMPORTEDEBE")
                importeDebe = importeDebe.Replace(".", "")
                importeDebe = importeDebe.Replace(",", ".")
                ' CUENTADEBE is the grouped account itself, since MAX over a GROUP BY CUENTACOSTO
                ' group sees one value. It is concatenated unquoted, so it must be valid as a bare
                ' numeric literal.
                cuentaD = dr.Item("CUENTADEBE")
                comentarioD = "Costo de Compra de Mercaderías " & fechaDesde & " al " & fechaHasta
                sql = sql & "INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, " & _
                "COMENTARIO, IMPORTEDEBE, IMPORTEHABER) VALUES(" & numDetalle & ", " & codAsiento & ", " & _
                 cuentaD & ", '" & comentarioD.Replace("'", "''") & "', " & importeDebe & ", 0) " & vbCrLf

                numDetalle = numDetalle + 1

            Loop
            ' The reader must be closed before cmd runs the credit query on the same connection.
            ' SqlClient allows only one open reader per connection unless multiple active result
            ' sets are enabled.
            dr.Close()

            sql1 = ""
            ' The credit query uses the same filters and the same summed expression as the debit
            ' query, but groups by merchandise account, so total credits equal total debits and
            ' the entry balances. For example, purchases of 100 and 50 on two cost accounts that
            ' share one merchandise account give debits of 100 and 50 against one credit of 150.
            sql1 = "SELECT SUM(P.COSTOPP * CD.CANTIDADCOMPRA * CM.FACTORVENTA) AS IMPORTEHABER, MAX(P.CUENTAMERCADERIA) AS CUENTAHABER " + _
            "FROM COMPRAS C, SUCURSAL S, COMPRASDETALLE CD, PRODUCTOS P, MONEDA M, COTIZACION CM " + _
            "WHERE C.CODCOMPRA = CD.CODCOMPRA " + _
            "AND C.CODSUCURSAL = S.CODSUCURSAL " + _
            "AND CD.CODPRODUCTO = P.CODPRODUCTO " + _
            "AND P.CODMONEDA = M.CODMONEDA " + _
            "AND M.CODMONEDA = CM.CODMONEDA " + _
            "AND CM.FECHAMOVIMIENTO = (SELECT MAX(CO.FECHAMOVIMIENTO) FROM PRODUCTOS PR, MONEDA M, COTIZACION CO WHERE PR.CODPRODUCTO = P.CODPRODUCTO AND PR.CODMONEDA = M.CODMONEDA AND M.CODMONEDA = CO.CODMONEDA AND PR.FECHAPP <= P.FECHAPP) " + _
            "AND P.CUENTACOSTO IS NOT NULL " + _
            "AND P.CUENTAMERCADERIA IS NOT NULL " + _
            "AND C.CODEMPRESA = " & codEmpresa & " " + _
            "AND S.NUMSUCURSAL " & sucursal + _
            " AND C.ESTADO IS NULL " + _
            "AND (SELECT COUNT(M.CODCOMPRA) FROM MOVIASIENTOMOVI M WHERE M.CODCOMPRA = C.CODCOMPRA) = 0 " & condiciones & _
            "GROUP BY P.CUENTAMERCADERIA "

            cmd.Connection = cnn
            cmd.CommandText = sql1
            dr = cmd.ExecuteReader

            ' Credit rows continue the detail numbering and put the amount in IMPORTEHABER, with 0
            ' in IMPORTEDEBE.
            Do While dr.Read
                importeHaber = dr.Item("IMPORTEHABER")
                importeHaber = importeHaber.Replace(".", "")
                importeHaber = importeHaber.Replace(",", ".")
                cuentaH = dr.Item("CUENTAHABER")
                comentarioD = "Costo de Compra de Mercaderías " & fechaDesde & " al " & fechaHasta

                sql = sql & "INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, " & _
                "COMENTARIO, IMPORTEDEBE, IMPORTEHABER) VALUES(" & numDetalle & ", " & codAsiento & ", " & _
                cuentaH & ", '" & comentarioD.Replace("'", "''") & "' , 0, " & importeHaber & ") " & vbCrLf

                numDetalle = numDetalle + 1
            Loop

            sql1 = ""
            ' Lists, under the same filters, each purchase that fed the sums, so each one gets a
            ' MOVIASIENTOMOVI link to codAsiento. Once committed, the COUNT subquery in every
            ' filter leaves those purchases out of later runs, so a purchase is not posted twice.
            sql1 = "SELECT DISTINCT C.CODCOMPRA AS CODCOMPRA " & _
                    "FROM COMPRAS C, SUCURSAL S, COMPRASDETALLE CD, PRODUCTOS P, MONEDA M, COTIZACION CM " & _
                    "WHERE C.CODCOMPRA = CD.CODCOMPRA " & _
                    "AND C.CODSUCURSAL = S.CODSUCURSAL " & _
                    "AND CD.CODPRODUCTO = P.CODPRODUCTO " & _
                    "AND P.CODMONEDA = M.CODMONEDA " & _
                    "AND M.CODMONEDA = CM.CODMONEDA " & _
                    "AND CM.FECHAMOVIMIENTO = (SELECT MAX(CO.FECHAMOVIMIENTO) FROM PRODUCTOS PR, MONEDA M, COTIZACION CO WHERE PR.CODPRODUCTO = P.CODPRODUCTO AND PR.CODMONEDA = M.CODMONEDA AND M.CODMONEDA = CO.CODMONEDA AND PR.FECHAPP <= P.FECHAPP) " & _
                    "AND P.CUENTACOSTO IS NOT NULL " & _
                    "AND P.CUENTAMERCADERIA IS NOT NULL " & _
                    "AND S.NUMSUCURSAL " & sucursal & _
                    " AND C.ESTADO IS NULL " & _
                    "AND (SELECT COUNT(M.CODCOMPRA) FROM MOVIASIENTOMOVI M WHERE M.CODCOMPRA = C.CODCOMPRA) = 0 " & _
                    "AND C.CODEMPRESA = " & codEmpresa & " " & condiciones
            ' This reader runs on cnn1 while dr is still open on cnn.
            Try
                cmd1.Connection = cnn1
                cmd1.CommandText = sql1
                dr1 = cmd1.ExecuteReader

                Do While dr1.Read
                    sql = sql & "INSERT INTO MOVIASIENTOMOVI(CODCOMPRA, CODASIENTO) VALUES(" & dr1.Item("CODCOMPRA") & _
                    ", " & codAsiento & ") " & vbCrLf
                Loop

            Catch ex As Exception
                ' Rethrows to the outer Catch, which reports the generic error. This Finally
                ' closes dr1 first.
                Throw
            Finally
                If dr1 IsNot Nothing Then dr1.Close()
            End Try

            ' Empty text means there is nothing to post. The Finally below still closes both
            ' connections, and no transaction is started.
            If sql = "" Then
                Return "No existen comprobantes para la integración!"
            Else

            End If

        Catch ex As Exception
            ' Any failure while reading shows the full exception in a message box and returns the
            ' error text, with nothing written.
            MsgBox(ex.ToString)
            Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
        Finally
            ' Both read connections are closed on every path, including the early returns above.
            ser.Cerrar(cnn)
            ser.Cerrar(cnn1)
        End Try

        ' The reads above ran outside any transaction. The whole batch (header, detail lines and
        ' purchase links) now runs on a fresh connection in one ReadCommitted transaction, so all
        ' of it is stored or none.
        Try
            ser = New BD.ABD
            cnn = New SqlConnection
            cnn = ser.Abrir
            myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "IntegracionCostoCompras")
            cmd.Connection = cnn
            cmd.Transaction = myTrans

            ' sql holds several INSERT statements separated by line breaks, and one
            ' ExecuteNonQuery sends them as a single batch.
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            myTrans.Commit()

        Catch ex As Exception
            ' If the rollback itself fails, for example because opening the connection threw
            ' before BeginTransaction, both branches return the same text. The caller gets one
            ' message for every failure in this block.
            Try
                myTrans.Rollback("IntegracionCostoCompras")
            Catch ex2 As Exception
                If Not myTrans Is Nothing AndAlso Not myTrans.Connection Is Nothing Then
                    Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                End If
            Finally
            End Try
            Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
        Finally
            ser.Cerrar(cnn)
        End Try

        Return "El proceso de integración ha culminado satisfactoriamente!"

    End Function

    ''' <summary>
    ''' Posts the cost of sales for sales with ESTADO = 0 that are not yet linked in
    ''' MOVIASIENTOMOVI, following the same steps as CostoCompras. It uses module 2, and the rate
    ''' stored on each sale instead of a quote-table lookup.
    ''' </summary>
    Function CostoVentas(ByVal codEmpresa As Long, ByVal codSucursal As Long, _
                                          ByVal codUsuario As Long, ByVal codMonedaPrincipal As Long) As String

        sql = ""
        ' Debit query: for each cost account, sums average cost times quantity times the sale's
        ' own COTIZACION1. For example, COSTOPROMEDIO 8, quantity 3 and COTIZACION1 5 give 120.
        ' sucursal must begin with its comparison operator, and condiciones, when set, must begin
        ' with AND.
        sql = " SELECT SUM(VD.COSTOPROMEDIO * VD.CANTIDADVENTA * V.COTIZACION1) AS IMPORTEDEBE, " & _
              " MAX(P.CUENTACOSTO) AS CUENTADEBE " & _
              " FROM VENTAS V, SUCURSAL S, VENTASDETALLE VD, PRODUCTOS P " & _
              " WHERE V.CODVENTA = VD.CODVENTA " & _
              " AND V.CODSUCURSAL = S.CODSUCURSAL " & _
              " AND VD.CODPRODUCTO = P.CODPRODUCTO " & _
              " AND P.CUENTACOSTO IS NOT NULL " & _
              " AND P.CUENTAMERCADERIA IS NOT NULL " & _
              " AND V.CODEMPRESA =  " & codEmpresa & _
              "  AND S.NUMSUCURSAL " & sucursal & _
              "  AND V.ESTADO = 0 " & _
              " AND (SELECT COUNT(M.CODVENTA) FROM MOVIASIENTOMOVI M WHERE M.CODVENTA = V.CODVENTA) = 0 " & condiciones & _
              " GROUP BY P.CUENTACOSTO "

        ' cnn serves the lookups and both aggregate readers. cnn1 is kept for the sale-list
        ' reader, which runs while the credit reader is still open on cnn.
        Try
            ser = New BD.ABD
            cnn = New SqlConnection
            cnn = ser.Abrir

            ser = New BD.ABD
            cnn1 = New SqlConnection
            cnn1 = ser.Abrir

            Dim codAsiento As Long = sentFuncion.MaximoMas1("CODASIENTO", "MOVIASIENTO", cnn)
            Dim numDetalle As Long = 1
            Dim numMovi As Long = sentFuncion.MaximoMas1("NUMMOVIMIENTO", "MOVIASIENTO", cnn)

            dt = New DataTable
            dt = sentFuncion.Moneda_Cotizacion(codEmpresa, codMonedaPrincipal, Now.ToShortDateString).Tables("Table")

            ' Converts the quote from '.'-thousands and ','-decimal text into a SQL literal, e.g.
            ' "7.500,25" becomes "7500.25".
            cotizacion1 = dt.Rows(0).Item("Cotizacion1venta")
            cotizacion1 = cotizacion1.Replace(".", "")
            cotizacion1 = cotizacion1.Replace(",", ".")
            cotizacion2 = dt.Rows(0).Item("Cotizacion2venta")
            cotizacion2 = cotizacion2.Replace(".", "")
            cotizacion2 = cotizacion2.Replace(",", ".")

            cmd.Connection = cnn
            cmd.CommandText = sql
            dr = cmd.ExecuteReader

            Dim codSistema As Long
            codSistema = sentFuncion.Validar_Tabla("CODSISTEMAS", "SISTEMAS", _
                                                         "NUMSISTEMAS", 2, codEmpresa)

            ' The header exists only when there are debit groups. Its CODMODULO is 2, which marks
            ' cost-of-sales entries.
            If dr.HasRows = True Then
                sql = ""
                sql = "INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, " & _
                "CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2) VALUES(" & codAsiento & ", " & codSucursal & _
                             ", " & codSistema & ", 2, " & codUsuario & ", " & codEmpresa & ", " & cenCosto & ", " & numMovi & _
                             ", GETDATE(), " & codMonedaPrincipal & ", '" & fechaasiento.Replace("'", "''") & "', " & cotizacion1 & ", " & cotizacion2 & ") " & vbCrLf
            Else
                sql = ""
            End If

            ' Debit detail lines are numbered from 1 upward, and the credit loop continues from
            ' the last number.
            Do While dr.Read
                importeDebe = dr.Item("IMPORTEDEBE")
                importeDebe = importeDebe.Replace(".", "")
                importeDebe = importeDebe.Replace(",", ".")
                cuentaD = dr.Item("CUENTADEBE")
                comentarioD = "Costo de Venta de Mercaderías " & fechaDesde & " al " & fechaHasta
                sql = sql & "INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, " & _
                "COMENTARIO, IMPORTEDEBE, IMPORTEHABER) VALUES(" & numDetalle & ", " & codAsiento & ", " & _
                 cuentaD & ", '" & comentarioD.Replace("'", "''") & "', " & importeDebe & ", 0) " & vbCrLf

                numDetalle = numDetalle + 1
            Loop
            ' Closed so cmd can run the credit query on cnn.
            dr.Close()

            sql1 = ""
            ' Covers the same rows with the same amount expression as the debit query, grouped by
            ' merchandise account instead, so the credits add up to the debits.
            sql1 = " SELECT SUM(VD.COSTOPROMEDIO * VD.CANTIDADVENTA * V.COTIZACION1) AS IMPORTEHABER, " & _
                    " MAX(P.CUENTAMERCADERIA) AS CUENTAHABER " & _
                    " FROM VENTAS V, SUCURSAL S, VENTASDETALLE VD, PRODUCTOS P " & _
                    " WHERE V.CODVENTA = VD.CODVENTA " & _
                    " AND V.CODSUCURSAL = S.CODSUCURSAL " & _
                    " AND VD.CODPRODUCTO = P.CODPRODUCTO " & _
                    " AND P.CUENTACOSTO IS NOT NULL " & _
                    " AND P.CUENTAMERCADERIA IS NOT NULL " & _
                    " AND V.CODEMPRESA =   " & codEmpresa & _
                    "  AND S.NUMSUCURSAL  " & sucursal & _
                    "  AND V.ESTADO = 0 " & _
                    " AND (SELECT COUNT(M.CODVENTA) FROM MOVIASIENTOMOVI M WHERE M.CODVENTA = V.CODVENTA) = 0  " & condiciones & _
                    " GROUP BY P.CUENTAMERCADERIA "

            cmd.Connection = cnn
            cmd.CommandText = sql1
            dr = cmd.ExecuteReader

            Do While dr.Read
                importeHaber = dr.Item("IMPORTEHABER")
                importeHaber = importeHaber.Replace(".", "")
                importeHaber = importeHaber.Replace(",", ".")
                cuentaH = dr.Item("CUENTAHABER")
                comentarioD = "Costo de Venta de Mercaderías " & fechaDesde & " al " & fechaHasta

                sql = sql & "INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, " & _
                "COMENTARIO, IMPORTEDEBE, IMPORTEHABER) VALUES(" & numDetalle & ", " & codAsiento & ", " & _
                cuentaH & ", '" & comentarioD.Replace("'", "''") & "' , 0, " & importeHaber & ") " & vbCrLf

                numDetalle = numDetalle + 1
            Loop

            sql1 = ""
            ' Each sale counted above gets a MOVIASIENTOMOVI link to codAsiento. After commit, the
            ' COUNT filter leaves these sales out of later runs.
            sql1 = "SELECT DISTINCT V.CODVENTA AS CODVENTA " & _
                    "FROM VENTAS V, SUCURSAL S, VENTASDETALLE VD, PRODUCTOS P " & _
                    "WHERE V.CODVENTA = VD.CODVENTA " & _
                    "AND V.CODSUCURSAL = S.CODSUCURSAL " & _
                    "AND VD.CODPRODUCTO = P.CODPRODUCTO " & _
                    "AND P.CUENTACOSTO IS NOT NULL " & _
                    "AND P.CUENTAMERCADERIA IS NOT NULL " & _
                    "AND S.NUMSUCURSAL " & sucursal & _
                    " AND V.ESTADO = 0 " & _
                    "AND (SELECT COUNT(M.CODVENTA) FROM MOVIASIENTOMOVI M WHERE M.CODVENTA = V.CODVENTA) = 0 " & _
                    "AND V.CODEMPRESA = " & codEmpresa & " " & condiciones
            ' Runs on cnn1 because the credit reader dr is still open on cnn.
            Try
                cmd1.Connection = cnn1
                cmd1.CommandText = sql1
                dr1 = cmd1.ExecuteReader

                Do While dr1.Read
                    sql = sql & "INSERT INTO MOVIASIENTOMOVI(CODVENTA, CODASIENTO) VALUES(" & dr1.Item("CODVENTA") & _
                    ", " & codAsiento & ") " & vbCrLf
                Loop

            Catch ex As Exception
                Throw
            Finally
                If dr1 IsNot Nothing Then dr1.Close()
            End Try

            ' Nothing to post: returns before any transaction, and the Finally still closes both
            ' connections.
            If sql = "" Then
                Return "No existen comprobantes para la integración!"
            Else

            End If

        Catch ex As Exception
            MsgBox(ex.ToString)
            Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
        Finally
            ser.Cerrar(cnn)
            ser.Cerrar(cnn1)
        End Try

        ' The collected statements run as one ReadCommitted transaction on a new connection, so
        ' the header, lines and sale links are stored together or not at all.
        Try
            ser = New BD.ABD
            cnn = New SqlConnection
            cnn = ser.Abrir
            myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "IntegracionCostoVentas")
            cmd.Connection = cnn
            cmd.Transaction = myTrans

            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            myTrans.Commit()

        Catch ex As Exception
            ' A failed write here also shows the exception in a message box before the rollback is
            ' tried.
            MsgBox(ex.ToString)
            Try
                myTrans.Rollback("IntegracionCostoVentas")
            Catch ex2 As Exception
                If Not myTrans Is Nothing AndAlso Not myTrans.Connection Is Nothing Then
                    Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                End If
            Finally
            End Try
            Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
        Finally
            ser.Cerrar(cnn)
        End Try

        Return "El proceso de integración ha culminado satisfactoriamente!"

    End Function

End Class
End Namespace
