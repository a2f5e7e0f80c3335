Imports System.Data.SqlClient

Namespace WelriTix
Partial Public Class IntegracionContable

#Region "Debitos"

    ''' <summary>
    ''' Builds a single accounting entry from every pending bank debit of the company and reports
    ''' the outcome as a status message string rather than throwing. Three reads on two connections
    ''' put the header, the debit-side lines, the credit-side lines and one MOVIASIENTOMOVI link per
    ''' debit into the sql string. The read connections are then closed, and the whole string runs
    ''' as one batch in its own transaction, so either every row of the entry is written or none is.
    ''' </summary>
    Public Function DebitosBancarios(ByVal codEmpresa As Long, ByVal codUsuario As Long, ByVal codMonedaPrincipal As Long, ByVal fecha_asiento As String)

        sql1 = ""
        sql = ""

        ' Debit side of the entry. It selects debits that have no link row in MOVIASIENTOMOVI and
        ' whose bank account and debit type both carry a chart account. Each debit is converted
        ' with its own rate (IMPORTE * COTIZACION1) and the results are summed per debit-type
        ' account, giving one row per account. condiciones is spliced in just before GROUP BY, so
        ' it must be empty or start with AND and end with a space.
        sql = "/*DEBITOS*/ " & vbCrLf & _
        "SELECT SUM(D.IMPORTE * D.COTIZACION1) AS IMPORTEDEBE, " & vbCrLf & _
        "MAX(TD.CODPLANCUENTA) AS CUENTADEBE " & vbCrLf & _
        "FROM DEBITOS D, CUENTABANCARIA CB, TIPODEBITO TD " & vbCrLf & _
        "WHERE D.CODBANCO = CB.CODBANCO AND D.NUMCUENTA = CB.NUMCUENTA " & vbCrLf & _
        "AND D.CODTIPODEBITO = TD.CODTIPODEBITO " & vbCrLf & _
        "AND CB.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
        "AND TD.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
        "AND D.CODEMPRESA = " & codEmpresa & " " & vbCrLf & _
        "AND (SELECT COUNT(M.CODDEBITO) FROM MOVIASIENTOMOVI M WHERE M.CODDEBITO = D.CODDEBITO) = 0 " & condiciones & _
        "GROUP BY TD.CODPLANCUENTA "

        Try

            ' cnn serves the two grouped readers. cnn1 is opened as well because the debit-id
            ' reader further down runs while the credit-side reader on cnn is still open.
            ser = New BD.ABD()
            cnn = New SqlConnection()
            cnn = ser.Abrir()

            ser = New BD.ABD()
            cnn1 = New SqlConnection()
            cnn1 = ser.Abrir()

            Dim codAsiento As Long
            ' The entry id and movement number are fetched once, before any statement is built,
            ' and are reused in the header, every detail line and every link row of this batch.
            codAsiento = sentFuncion.MaximoMas1("CODASIENTO", "MOVIASIENTO", cnn)

            Dim codDetAsiento As Long
            ' Detail numbers run 1, 2, 3 and so on across both the debit loop and the credit loop,
            ' so the two sides never share a CODDETASIENTO.
            codDetAsiento = 1

            Dim numMovimiento As Long
            numMovimiento = sentFuncion.MaximoMas1("NUMMOVIMIENTO", "MOVIASIENTO", cnn)

            dt = New DataTable

            ' The header rates are taken for today's date, not for fecha_asiento. Rows(0) needs at
            ' least one rate row; if there is none, the failure lands in the outer Catch. The two
            ' Replace calls turn a formatted value such as 1.234,56 into 1234.56 so it can be
            ' written into the SQL as a numeric literal.
            dt = sentFuncion.Moneda_Cotizacion(codEmpresa, codMonedaPrincipal, Now().ToShortDateString()).Tables("Table")
            cotizacion1 = dt.Rows(0)("Cotizacion1venta")
            cotizacion1 = cotizacion1.Replace(".", "")
            cotizacion1 = cotizacion1.Replace(",", ".")
            cotizacion2 = dt.Rows(0)("Cotizacion2venta")
            cotizacion2 = cotizacion2.Replace(".", "")
            cotizacion2 = cotizacion2.Replace(",", ".")

            cmd.Connection = cnn
            cmd.CommandText = sql

            dr = cmd.ExecuteReader

            Dim codSistema As Long
            ' The CODSISTEMAS value for the header is resolved once here, using NUMSISTEMAS 4 for
            ' this company.
            codSistema = sentFuncion.Validar_Tabla("CODSISTEMAS", "SISTEMAS", "NUMSISTEMAS", 4, codEmpresa)

            ' The header is built only when the debit query returned rows. The credit and id
            ' queries below use the same WHERE clause, so in the other case they find nothing
            ' either, sql stays empty, and the caller gets the no-vouchers message.
            If dr.HasRows Then

                sql = ""

                ' CODMODULO is fixed at 1. The entry date is the caller's fecha_asiento with any
                ' single quotes doubled so it stays inside the SQL string literal.
                sql = "INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, " & vbCrLf & _
                "CODUSUARIO, CODEMPRESA, CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, " & vbCrLf & _
                "COTIZACION1, COTIZACION2) " & vbCrLf & _
                "VALUES(" & codAsiento & ", " & sucursal & ", " & codSistema & ", 1, " & vbCrLf & _
                "" & codUsuario & ", " & codEmpresa & ", " & cenCosto & ", " & numMovimiento & ", GETDATE(), " & vbCrLf & _
                "" & codMonedaPrincipal & ", '" & Replace(fecha_asiento, "'", "''") & "', " & cotizacion1 & ", " & cotizacion2 & ") " & vbCrLf

            Else
                sql = ""
            End If

            While dr.Read()

                ' The summed amount goes through the same dot/comma swap as the rates, so
                ' 15.000,50 is written as 15000.50 in the INSERT.
                importeDebe = dr.Item("IMPORTEDEBE")
                importeDebe = importeDebe.Replace(".", "")
                importeDebe = importeDebe.Replace(",", ".")
                cuentaD = dr.Item("CUENTADEBE")

                ' The line comment names the fechaDesde to fechaHasta range, not fecha_asiento.
                comentarioD = "Débitos Bancarios " & fechaDesde & " al " & fechaHasta

                sql = sql & "INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, " & vbCrLf & _
                "COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf & _
                "VALUES(" & codDetAsiento & ", " & codAsiento & ", " & cuentaD & ", " & vbCrLf & _
                "'" & Replace(comentarioD, "'", "''") & "', " & importeDebe & ", 0) " & vbCrLf

                codDetAsiento = codDetAsiento + 1

            End While

            ' Closing the reader frees cnn so that cmd can run the credit-side query on it.
            dr.Close()

            ' Credit side of the entry: the same set of debits, summed per bank account chart
            ' account. Both queries cover the same rows, so the entry balances. For example,
            ' debits of 100 (type A, bank X) and 50 (type B, bank X) give debit lines A 100 and B
            ' 50 and a single credit line X 150.
            sql1 = "/*DEBITOS*/ " & vbCrLf & _
            "SELECT SUM(D.IMPORTE * D.COTIZACION1) AS IMPORTEHABER, " & vbCrLf & _
            "MAX(CB.CODPLANCUENTA) AS CUENTAHABER " & vbCrLf & _
            "FROM DEBITOS D, CUENTABANCARIA CB, TIPODEBITO TD " & vbCrLf & _
            "WHERE D.CODBANCO = CB.CODBANCO AND D.NUMCUENTA = CB.NUMCUENTA " & vbCrLf & _
            "AND D.CODTIPODEBITO = TD.CODTIPODEBITO " & vbCrLf & _
            "AND CB.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
            "AND TD.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
            "AND D.CODEMPRESA = " & codEmpresa & " " & vbCrLf & _
            "AND (SELECT COUNT(M.CODDEBITO) FROM MOVIASIENTOMOVI M WHERE M.CODDEBITO = D.CODDEBITO) = 0 " & condiciones & _
            "GROUP BY CB.CODPLANCUENTA "

            cmd.Connection = cnn
            cmd.CommandText = sql1

            dr = cmd.ExecuteReader

            While dr.Read()

                importeHaber = dr.Item("IMPORTEHABER")
                importeHaber = importeHaber.Replace(".", "")
                importeHaber = importeHaber.Replace(",", ".")
                cuentaH = dr.Item("CUENTAHABER")

                comentarioD = "Débitos Bancarios " & fechaDesde & " al " & fechaHasta

                ' Credit lines carry 0 in IMPORTEDEBE and continue the detail numbering after the
                ' last debit line.
                sql = sql & "INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, " & vbCrLf & _
                "COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf & _
                "VALUES(" & codDetAsiento & ", " & codAsiento & ", " & cuentaH & ", " & vbCrLf & _
                "'" & Replace(comentarioD, "'", "''") & "' , 0, " & importeHaber & ") " & vbCrLf

                codDetAsiento = codDetAsiento + 1

            End While

            sql1 = ""

            ' Lists each pending debit id, ungrouped and with the same filters, so every debit
            ' summed into the entry gets its own MOVIASIENTOMOVI row. Once those rows are written,
            ' the COUNT(...) = 0 test keeps these debits out of any later run.
            sql1 = "SELECT D.CODDEBITO AS CODDEBITO " & vbCrLf & _
            "FROM DEBITOS D, CUENTABANCARIA CB, TIPODEBITO TD " & vbCrLf & _
            "WHERE (D.CODBANCO = CB.CODBANCO AND D.NUMCUENTA = CB.NUMCUENTA) " & vbCrLf & _
            "AND D.CODTIPODEBITO = TD.CODTIPODEBITO " & vbCrLf & _
            "AND CB.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
            "AND TD.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
            "AND (SELECT COUNT(M.CODDEBITO) FROM MOVIASIENTOMOVI M WHERE M.CODDEBITO = D.CODDEBITO) = 0 " & vbCrLf & _
            "AND D.CODEMPRESA = " & codEmpresa & " " & condiciones

            Try
                ' This query runs on cnn1 because the credit-side reader dr is still open on cnn.
                cmd1.Connection = cnn1
                cmd1.CommandText = sql1

                dr1 = cmd1.ExecuteReader

                While dr1.Read()

                    sql = sql & "INSERT INTO MOVIASIENTOMOVI(CODDEBITO, CODASIENTO) " & vbCrLf & _
                    "VALUES(" & dr1.Item("CODDEBITO") & ", " & codAsiento & ") " & vbCrLf

                End While

            Catch ex As Exception

                ' The exception is rethrown so the outer Catch turns it into the error message;
                ' the Finally still closes dr1 first.
                Throw

            Finally
                dr1.Close()
            End Try

            ' Returning here still runs the outer Finally, which closes both read connections.
            If sql = "" Then

                DebitosBancarios = "No existen comprobantes para la integración!"
                Exit Function

            End If

        Catch ex As Exception

            ' Any failure while reading ends here with the generic error message. Nothing has been
            ' written yet, because the batch only runs in the next block.
            DebitosBancarios = "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
            Exit Function

        Finally

            ' Both read connections are closed before the write connection is opened.
            ser.Cerrar(cnn)
            ser.Cerrar(cnn1)

        End Try

        Try

            ser = New BD.ABD()
            cnn = New SqlConnection()
            cnn = ser.Abrir()

            ' The whole batch runs as one command inside a snapshot transaction. SQL Server only
            ' accepts this isolation level when snapshot isolation is allowed on the database.
            myTrans = cnn.BeginTransaction(IsolationLevel.Snapshot, "IntegracionContableDebitos")

            cmd.Connection = cnn
            cmd.Transaction = myTrans
            cmd.CommandText = sql

            cmd.ExecuteNonQuery()

            myTrans.Commit()

        Catch ex As Exception

            Try

                ' Rolls back using the transaction name passed to BeginTransaction.
                myTrans.Rollback("IntegracionContableDebitos")

            Catch sqlError As Exception

                ' If the rollback fails as well, the caller gets the same error message either
                ' way.
                If myTrans IsNot Nothing AndAlso Not myTrans.Connection Is Nothing Then

                    DebitosBancarios = "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                    Exit Function

                End If

            Finally

            End Try

            DebitosBancarios = "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
            Exit Function

        Finally

            ' Closes the write connection on both the success path and the failure path.
            ser.Cerrar(cnn)

        End Try

        DebitosBancarios = "El proceso de integración ha culminado satisfactoriamente!"

    End Function

    ''' <summary>
    ''' Writes one entry per pair of due date and bank account chart account, instead of a single
    ''' entry for all pending debits. The outer query lists the pairs. For each pair, the inner
    ''' queries on cnn1 add the debit lines per debit-type account and the link rows, while the
    ''' outer row itself supplies the credit line. Every statement goes into sql and runs in one
    ''' transaction at the end.
    ''' </summary>
    Public Function DebitosBancariosUnAsiento(ByVal codEmpresa As Long, ByVal codUsuario As Long, ByVal codMonedaPrincipal As Long, ByVal fecha_asiento As String)

        sql1 = ""

        ' Each row is one pair, with its total converted amount and its due date formatted as
        ' dd/mm/yyyy (style 103). That text becomes the header date when fecha_asiento is empty,
        ' and it is cast back to DATETIME to restrict the inner queries to the same pair. The
        ' ORDER BY makes entry ids follow due date first, then account.
        sql1 = "/*DEBITOS*/ " & vbCrLf & _
        "SELECT SUM(D.IMPORTE * D.COTIZACION1) AS IMPORTEHABER, " & vbCrLf & _
        "MAX(CB.CODPLANCUENTA) AS CUENTAHABER, " & vbCrLf & _
        "CONVERT(VARCHAR(10), MAX(D.FECHAVENCIMIENTO), 103) AS FECHADEBITO " & vbCrLf & _
        "FROM DEBITOS D, CUENTABANCARIA CB, TIPODEBITO TD " & vbCrLf & _
        "WHERE D.CODBANCO = CB.CODBANCO AND D.NUMCUENTA = CB.NUMCUENTA " & vbCrLf & _
        "AND D.CODTIPODEBITO = TD.CODTIPODEBITO " & vbCrLf & _
        "AND CB.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
        "AND TD.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
        "AND D.CODEMPRESA = " & codEmpresa & " " & vbCrLf & _
        "AND (SELECT COUNT(M.CODDEBITO) FROM MOVIASIENTOMOVI M WHERE M.CODDEBITO = D.CODDEBITO) = 0 " & condiciones & "GROUP BY D.FECHAVENCIMIENTO, " & _
        "CB.CODPLANCUENTA " & vbCrLf & _
        "ORDER BY D.FECHAVENCIMIENTO, CB.CODPLANCUENTA "

        Try

            ser = New BD.ABD()
            cnn = New SqlConnection()
            cnn = ser.Abrir()

            ' The outer reader stays open on cnn for the whole loop, so every inner query and both
            ' id lookups use cnn1.
            ser = New BD.ABD()
            cnn1 = New SqlConnection()
            cnn1 = ser.Abrir()

            dt = New DataTable

            dt = sentFuncion.Moneda_Cotizacion(codEmpresa, codMonedaPrincipal, Now().ToShortDateString()).Tables("Table")
            cotizacion1 = dt.Rows(0)("Cotizacion1venta")
            cotizacion1 = cotizacion1.Replace(".", "")
            cotizacion1 = cotizacion1.Replace(",", ".")
            cotizacion2 = dt.Rows(0)("Cotizacion2venta")
            cotizacion2 = cotizacion2.Replace(".", "")
            cotizacion2 = cotizacion2.Replace(",", ".")

            Dim codAsiento As Long
            ' These are the starting ids, and they are advanced at the end of each group. With a
            ' starting id of 501, the first pair gets 501, the second 502, and so on, all within
            ' one batch.
            codAsiento = sentFuncion.MaximoMas1("CODASIENTO", "MOVIASIENTO", cnn1)

            Dim codDetAsiento As Long
            codDetAsiento = 1

            Dim numMovimiento As Long
            numMovimiento = sentFuncion.MaximoMas1("NUMMOVIMIENTO", "MOVIASIENTO", cnn1)

            cmd.Connection = cnn
            cmd.CommandText = sql1

            dr = cmd.ExecuteReader

            Dim codSistema As Long
            codSistema = sentFuncion.Validar_Tabla("CODSISTEMAS", "SISTEMAS", "NUMSISTEMAS", 4, codEmpresa)

            sql = ""

            While dr.Read()

                ' Each group opens its own header with the current codAsiento. The VALUES list is
                ' left open after the currency so the date branch below can complete it.
                sql = sql & "INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, " & vbCrLf & _
                "CODUSUARIO, CODEMPRESA, CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, " & vbCrLf & _
                "COTIZACION1, COTIZACION2) " & vbCrLf & _
                "VALUES(" & codAsiento & ", " & sucursal & ", " & codSistema & ", 1, " & vbCrLf & _
                "" & codUsuario & ", " & codEmpresa & ", " & cenCosto & ", " & numMovimiento & ", GETDATE(), " & vbCrLf & _
                "" & codMonedaPrincipal & ", "

                ' When fecha_asiento is empty, each entry is dated on its group's due date;
                ' otherwise every entry gets the same caller-supplied date.
                If fecha_asiento = "" Then

                    sql = sql & "'" & dr.Item("FECHADEBITO") & "', " & cotizacion1 & ", " & cotizacion2 & ") " & vbCrLf

                Else

                    sql = sql & "'" & Replace(fecha_asiento, "'", "''") & "', " & cotizacion1 & ", " & cotizacion2 & ") " & vbCrLf

                End If

                sql1 = ""

                ' Debit lines for this pair only. The query uses the same pending-debit filters
                ' plus the outer row's due date and bank account, and sums the amounts per
                ' debit-type account.
                sql1 = "/*DEBITOS*/ " & vbCrLf & _
                "SELECT SUM(D.IMPORTE * D.COTIZACION1) AS IMPORTEDEBE, " & vbCrLf & _
                "MAX(TD.CODPLANCUENTA) AS CUENTADEBE, " & vbCrLf & _
                "MAX(CB.CODPLANCUENTA) AS CUENTAHABER " & vbCrLf & _
                "FROM DEBITOS D, CUENTABANCARIA CB, TIPODEBITO TD " & vbCrLf & _
                "WHERE D.CODBANCO = CB.CODBANCO AND D.NUMCUENTA = CB.NUMCUENTA " & vbCrLf & _
                "AND D.CODTIPODEBITO = TD.CODTIPODEBITO " & vbCrLf & _
                "AND CB.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                "AND TD.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                "AND D.CODEMPRESA = " & codEmpresa & " " & vbCrLf & _
                "AND D.FECHAVENCIMIENTO = CAST('" & dr.Item("FECHADEBITO") & "' AS DATETIME) " & vbCrLf & _
                "AND CB.CODPLANCUENTA = " & dr.Item("CUENTAHABER") & " " & vbCrLf & _
                "AND (SELECT COUNT(M.CODDEBITO) FROM MOVIASIENTOMOVI M WHERE M.CODDEBITO = D.CODDEBITO) = 0 " & condiciones & _
                "GROUP BY TD.CODPLANCUENTA "

                cmd1.Connection = cnn1
                cmd1.CommandText = sql1

                dr1 = cmd1.ExecuteReader

                While dr1.Read()

                    importeDebe = dr1.Item("IMPORTEDEBE")
                    importeDebe = importeDebe.Replace(".", "")
                    importeDebe = importeDebe.Replace(",", ".")
                    cuentaD = dr1.Item("CUENTADEBE")

                    ' The line comment names the due date when entries are dated per group, and
                    ' the fechaDesde to fechaHasta range otherwise.
                    If fecha_asiento = "" Then

                        comentarioD = "Débitos Bancarios del " & dr.Item("FECHADEBITO")

                    Else

                        comentarioD = "Débitos Bancarios " & fechaDesde & " al " & fechaHasta

                    End If

                    sql = sql & "INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, " & vbCrLf & _
                    "COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf & _
                    "VALUES(" & codDetAsiento & ", " & codAsiento & ", " & cuentaD & ", " & vbCrLf & _
                    "'" & Replace(comentarioD, "'", "''") & "', " & importeDebe & ", 0) " & vbCrLf

                    codDetAsiento = codDetAsiento + 1

                End While

                ' cmd1 and cnn1 are reused for the id query below, so this reader has to be closed
                ' first.
                dr1.Close()

                ' The credit line comes straight from the outer row: one line on the bank
                ' account's chart account for the group total.
                importeHaber = dr.Item("IMPORTEHABER")
                importeHaber = importeHaber.Replace(".", "")
                importeHaber = importeHaber.Replace(",", ".")
                cuentaH = dr.Item("CUENTAHABER")

                If fecha_asiento = "" Then

                    comentarioD = "Débitos Bancarios del " & dr.Item("FECHADEBITO")

                Else

                    comentarioD = "Débitos Bancarios " & fechaDesde & " al " & fechaHasta

                End If

                sql = sql & "INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, " & vbCrLf & _
                "COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf & _
                "VALUES(" & codDetAsiento & ", " & codAsiento & ", " & cuentaH & ", " & vbCrLf & _
                "'" & Replace(comentarioD, "'", "''") & "' , 0, " & importeHaber & ") " & vbCrLf

                sql1 = ""

                ' Lists the debit ids of this pair so that each one gets a link row to this
                ' entry's id.
                sql1 = "SELECT D.CODDEBITO AS CODDEBITO " & vbCrLf & _
                "FROM DEBITOS D, CUENTABANCARIA CB, TIPODEBITO TD " & vbCrLf & _
                "WHERE (D.CODBANCO = CB.CODBANCO AND D.NUMCUENTA = CB.NUMCUENTA) " & vbCrLf & _
                "AND D.CODTIPODEBITO = TD.CODTIPODEBITO " & vbCrLf & _
                "AND CB.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                "AND TD.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                "AND D.FECHAVENCIMIENTO = CAST('" & dr.Item("FECHADEBITO") & "' AS DATETIME) " & vbCrLf & _
                "AND CB.CODPLANCUENTA = " & dr.Item("CUENTAHABER") & " " & vbCrLf & _
                "AND (SELECT COUNT(M.CODDEBITO) FROM MOVIASIENTOMOVI M WHERE M.CODDEBITO = D.CODDEBITO) = 0 " & vbCrLf & _
                "AND D.CODEMPRESA = " & codEmpresa & " " & condiciones

                Try

                    cmd1.Connection = cnn1
                    cmd1.CommandText = sql1

                    dr1 = cmd1.ExecuteReader

                    While dr1.Read()

                        sql = sql & "INSERT INTO MOVIASIENTOMOVI(CODDEBITO, CODASIENTO) " & vbCrLf & _
                        "VALUES(" & dr1.Item("CODDEBITO") & ", " & codAsiento & ") " & vbCrLf

                    End While

                Catch ex As Exception

                    ' The error is shown in a message box and the method returns without executing
                    ' anything. dr1 is closed by this Finally and both connections by the outer
                    ' Finally.
                    MsgBox(ex.ToString)

                    DebitosBancariosUnAsiento = "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                    Exit Function

                Finally

                    dr1.Close()

                End Try

                ' The next group gets the next entry id and movement number, and its detail lines
                ' restart at 1.
                codAsiento = codAsiento + 1
                codDetAsiento = 1
                numMovimiento = numMovimiento + 1

            End While

            dr.Close()

            ' An empty sql means the outer query returned no pairs.
            If sql = "" Then

                DebitosBancariosUnAsiento = "No existen comprobantes para la integración!"
                Exit Function

            Else

                Try

                    ' The outer reader is closed by this point, so cnn can carry the write
                    ' transaction. All entries of all groups commit or roll back together.
                    myTrans = cnn.BeginTransaction(IsolationLevel.Snapshot, "IntegracionDebitos")

                    cmd.Connection = cnn
                    cmd.Transaction = myTrans
                    cmd.CommandText = sql

                    cmd.ExecuteNonQuery()

                    myTrans.Commit()

                Catch ex As Exception

                    MsgBox(ex.ToString)

                    Try

                        ' A rollback is only attempted when myTrans is set.
                        If myTrans IsNot Nothing Then myTrans.Rollback("IntegracionDebitos")

                    Catch sqlError As Exception

                        If Not myTrans.Connection Is Nothing Then

                            MsgBox(sqlError.ToString)
                            DebitosBancariosUnAsiento = "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                            Exit Function

                        End If

                    Finally

                    End Try

                    ' After a failed write, the error message is returned whether or not the
                    ' rollback succeeded.
                    DebitosBancariosUnAsiento = "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                    Exit Function

                Finally

                    ser.Cerrar(cnn)

                End Try

            End If

        Catch ex As Exception

            MsgBox(ex.ToString)

            DebitosBancariosUnAsiento = "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
            Exit Function

        Finally

            ser.Cerrar(cnn)
            ser.Cerrar(cnn1)

        End Try

        ' This line is reached only after the batch has committed.
        DebitosBancariosUnAsiento = "El proceso de integración ha culminado satisfactoriamente!"

    End Function

#End Region

End Class
End Namespace
