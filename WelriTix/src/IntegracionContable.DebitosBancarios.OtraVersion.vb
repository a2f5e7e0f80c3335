Imports BD
Imports System.Data.SqlClient
Imports Funcion
Imports GarnoVio
Imports SentAuditoria
Imports SentLibroCompra
Imports SentParametros

Namespace WelriTix
Partial Public Class IntegracionContable

    ''' <summary>
    ''' Posts every not-yet-integrated bank debit of the company as one accounting entry: a single
    ''' MOVIASIENTO header, one debit line per debit-type account and one credit line per
    ''' bank-account ledger account, plus a MOVIASIENTOMOVI link per debit. With no declared return
    ''' type it returns Object; every path returns one of the Spanish status strings below.
    ''' </summary>
    Public Function DebitosBancarios(ByVal codEmpresa As Long, ByVal codUsuario As Long, ByVal codMonedaPrincipal As Long, ByVal fecha_asiento As String)

        ' sql and sql1 are class-level fields that both methods reuse, so any text left over from
        ' an earlier call has to be cleared first.
        sql1 = ""
        sql = ""

        ' Groups the pending debits by the ledger account of their debit type. Only debits with no
        ' MOVIASIENTOMOVI row pass the COUNT = 0 filter, so debits linked by an earlier run are
        ' never posted twice. The class-level condiciones text is spliced in before GROUP BY and
        ' must therefore start with AND or be empty.
        sql = "/*DEBITOS*/ " & _
                "SELECT SUM(D.IMPORTE * D.COTIZACION1) AS IMPORTEDEBE, " & _
                "MAX(TD.CODPLANCUENTA) AS CUENTADEBE " & _
                "FROM DEBITOS D, CUENTABANCARIA CB, " & _
                "TIPODEBITO TD " & _
                "WHERE D.CODBANCO = CB.CODBANCO " & _
                "AND D.NUMCUENTA = CB.NUMCUENTA " & _
                "AND D.CODTIPODEBITO = TD.CODTIPODEBITO " & _
                "AND CB.CODPLANCUENTA IS NOT NULL " & _
                "AND TD.CODPLANCUENTA IS NOT NULL " & _
                "AND D.CODEMPRESA = " & codEmpresa & " " & _
                "AND (SELECT COUNT(M.CODDEBITO) FROM MOVIASIENTOMOVI M WHERE M.CODDEBITO = D.CODDEBITO) = 0 " & condiciones & _
                "GROUP BY TD.CODPLANCUENTA "

        Try
            ' Opens two connections. cnn carries the readers on the debit totals, and cnn1 serves
            ' the CODDEBITO query that runs while a reader on cnn is still open.
            ser = New BD.ABD
            cnn = New SqlConnection
            cnn = ser.Abrir()

            ser = New BD.ABD
            cnn1 = New SqlConnection
            cnn1 = ser.Abrir()

            Dim codAsiento, codDetAsiento, numMovimiento As Long

            ' The header key and movement number come from MaximoMas1, read here outside any
            ' transaction. Detail lines are numbered from 1 inside this entry.
            codAsiento = sentFuncion.MaximoMas1("CODASIENTO", "MOVIASIENTO", cnn)
            codDetAsiento = 1
            numMovimiento = sentFuncion.MaximoMas1("NUMMOVIMIENTO", "MOVIASIENTO", cnn)

            '*******Controlando la cotización del dólar de venta**********
            dt = New DataTable
            ' Reads the sale rates for the principal currency at today's date. If the returned
            ' table has no rows, Rows(0) throws, and the outer Catch turns that into the generic
            ' error message.
            dt = sentFuncion.Moneda_Cotizacion(codEmpresa, codMonedaPrincipal, Now.ToShortDateString).Tables("Table")

            cotizacion1 = dt.Rows(0).Item("Cotizacion1venta")
            ' Turns a comma-decimal text into a SQL numeric literal. For example, "1.234,56" loses
            ' its dots to become "1234,56", and the comma then becomes a dot: "1234.56".
            cotizacion1 = cotizacion1.Replace(".", "")
            cotizacion1 = cotizacion1.Replace(",", ".")
            cotizacion2 = dt.Rows(0).Item("Cotizacion2venta")
            cotizacion2 = cotizacion2.Replace(".", "")
            cotizacion2 = cotizacion2.Replace(",", ".")

            cmd.Connection = cnn
            cmd.CommandText = sql
            dr = cmd.ExecuteReader

            Dim codSistema As Long
            ' Looked up once and written into the header's CODSISTEMAS column.
            codSistema = sentFuncion.Validar_Tabla("CODSISTEMAS", "SISTEMAS", "NUMSISTEMAS", 4, codEmpresa)

            ' The header INSERT is only started when at least one debit group exists. Otherwise
            ' sql stays empty, which is later detected as nothing to integrate.
            If dr.HasRows Then
                sql = ""
                sql = "INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2) VALUES(" & codAsiento & ", " & sucursal & ", " & codSistema & ", 1, " & codUsuario & ", " & codEmpresa & ", " & cenCosto & ", " & numMovimiento & ", GETDATE(), " & codMonedaPrincipal & ", '" & fecha_asiento & "', " & cotizacion1 & ", " & cotizacion2 & ") " & vbCrLf

            Else
                sql = ""
            End If

            ' Each group becomes one debit line, so codDetAsiento counts 1, 2, 3 … across those
            ' lines.
            While dr.Read

                importeDebe = dr.Item("IMPORTEDEBE")
                ' The summed amount is converted to text before the same comma-to-dot
                ' normalisation is applied. For example, 1.500,25 becomes 1500.25.
                importeDebe = importeDebe.Replace(".", "")
                importeDebe = importeDebe.Replace(",", ".")
                cuentaD = dr.Item("CUENTADEBE")

                ' fechaDesde and fechaHasta are class-level values set before the call. They only
                ' label the line and do not filter the query; filtering comes from condiciones.
                comentarioD = "Débitos Bancarios " & fechaDesde & " al " & fechaHasta

                sql = sql & "INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) VALUES(" & codDetAsiento & ", " & codAsiento & ", " & cuentaD & ", '" & comentarioD & "', " & importeDebe & ", 0) " & vbCrLf

                codDetAsiento = codDetAsiento + 1

            End While

            ' The first reader must be closed before cmd can run another query on cnn.
            dr.Close()

            ' Uses the same filters as the debit query but groups by the bank account's ledger
            ' account. Both queries therefore sum the same debits, and the credit lines total the
            ' debit lines.
            sql1 = "/*DEBITOS*/ " & _
                    "SELECT SUM(D.IMPORTE * D.COTIZACION1) AS IMPORTEHABER, " & _
                    "MAX(CB.CODPLANCUENTA) AS CUENTAHABER " & _
                    "FROM DEBITOS D, CUENTABANCARIA CB, " & _
                    "TIPODEBITO TD " & _
                    "WHERE D.CODBANCO = CB.CODBANCO " & _
                    "AND D.NUMCUENTA = CB.NUMCUENTA " & _
                    "AND D.CODTIPODEBITO = TD.CODTIPODEBITO " & _
                    "AND CB.CODPLANCUENTA IS NOT NULL " & _
                    "AND TD.CODPLANCUENTA IS NOT NULL " & _
                    "AND D.CODEMPRESA = " & codEmpresa & " " & _
                    "AND (SELECT COUNT(M.CODDEBITO) FROM MOVIASIENTOMOVI M WHERE M.CODDEBITO = D.CODDEBITO) = 0 " & condiciones & _
                    "GROUP BY CB.CODPLANCUENTA "

            cmd.Connection = cnn
            cmd.CommandText = sql1
            dr = cmd.ExecuteReader
            ' Credit lines continue the numbering left by the debit loop. With two debit lines,
            ' for example, the first credit line is number 3.
            While dr.Read

                importeHaber = dr.Item("IMPORTEHABER")
                importeHaber = importeHaber.Replace(".", "")
                importeHaber = importeHaber.Replace(",", ".")
                cuentaH = dr.Item("CUENTAHABER")
                comentarioD = "Débitos Bancarios " & fechaDesde & " al " & fechaHasta

                sql = sql & "INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) VALUES(" & codDetAsiento & ", " & codAsiento & ", " & cuentaH & ", '" & comentarioD & "' , 0, " & importeHaber & ") " & vbCrLf

                codDetAsiento = codDetAsiento + 1

            End While

            '**********Guardando los débitos en la tabla Movimovi***************
            sql1 = ""
            ' Lists each pending debit individually, under the same filters, so that every debit
            ' counted in the totals gets linked to codAsiento and is excluded from later runs.
            sql1 = "SELECT D.CODDEBITO AS CODDEBITO " & _
            "FROM DEBITOS D, CUENTABANCARIA CB, " & _
            "TIPODEBITO TD " & _
            "WHERE (D.CODBANCO = CB.CODBANCO AND D.NUMCUENTA = CB.NUMCUENTA) " & _
            "AND D.CODTIPODEBITO = TD.CODTIPODEBITO " & _
            "AND CB.CODPLANCUENTA IS NOT NULL " & _
            "AND TD.CODPLANCUENTA IS NOT NULL " & _
            "AND (SELECT COUNT(M.CODDEBITO) FROM MOVIASIENTOMOVI M " & _
            "WHERE M.CODDEBITO = D.CODDEBITO) = 0 " & _
            "AND D.CODEMPRESA = " & codEmpresa & " " & condiciones

            Try
                ' The second reader on cnn is still open here, which is why this query goes
                ' through cmd1 on cnn1.
                cmd1.Connection = cnn1
                cmd1.CommandText = sql1
                dr1 = cmd1.ExecuteReader
                While dr1.Read
                    sql = sql & "INSERT INTO MOVIASIENTOMOVI(CODDEBITO, CODASIENTO) " & _
                    "VALUES(" & dr1.Item("CODDEBITO") & ", " & codAsiento & ") " & vbCrLf
                End While
            Catch ex As Exception
                ' Returning from inside the Try still runs both Finally blocks, so the reader and
                ' both connections are closed.
                Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
            Finally
                dr1.Close()
            End Try

            ' An empty batch means the debit query returned no groups, so no header was written.
            If sql = "" Then
                Return "No existen comprobantes para la integración!"
            End If

        Catch ex As Exception
            Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
        Finally
            ' Closes both read connections before the write phase. The built batch survives in the
            ' sql field.
            ser.Cerrar(cnn)
            ser.Cerrar(cnn1)
        End Try

        Try
            ser = New BD.ABD
            cnn = New SqlConnection
            cnn = ser.Abrir()

            ' The whole batch of INSERTs (header, details and links) runs as one command inside
            ' one transaction, so either all of it is stored or none of it.
            myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "IntegracionContableDebitos")

            cmd.Connection = cnn
            cmd.Transaction = myTrans
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            myTrans.Commit()
        Catch ex As Exception

            Try
                ' If the rollback itself throws, the failure is swallowed. The method still ends
                ' with the same error message, either here or at the Return after the block.
                myTrans.Rollback("IntegracionContableDebitos")
            Catch ex1 As Exception
                If Not myTrans Is Nothing AndAlso Not myTrans.Connection Is Nothing Then
                    Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                End If
            Finally
            End Try

            Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
        Finally
            ser.Cerrar(cnn)
        End Try

        ' Reached only after Commit succeeds.
        Return "El proceso de integración ha culminado satisfactoriamente!"

    End Function

    ''' <summary>
    ''' Builds one accounting entry per pair of due date and bank ledger account, rather than a
    ''' single entry. Each entry gets its own header, debit lines per debit-type account, one credit
    ''' line and MOVIASIENTOMOVI links. All INSERTs are run in one transaction at the end.
    ''' </summary>
    Public Function DebitosBancariosUnAsiento(ByVal codEmpresa As Long, ByVal codUsuario As Long, ByVal codMonedaPrincipal As Long, ByVal fecha_asiento As String)
        sql1 = ""
        ' One row per due date and bank ledger account, in date order. Style 103 renders
        ' FECHADEBITO as dd/mm/yyyy; that text is used as the entry date, in comments and in the
        ' nested filters.
        sql1 = "/*DEBITOS*/ " & _
                "SELECT SUM(D.IMPORTE * D.COTIZACION1) AS IMPORTEHABER, " & _
                "MAX(CB.CODPLANCUENTA) AS CUENTAHABER, CONVERT(VARCHAR(10), MAX(D.FECHAVENCIMIENTO), 103) AS FECHADEBITO FROM DEBITOS D, CUENTABANCARIA CB, " & _
                "TIPODEBITO TD " & _
                "WHERE D.CODBANCO = CB.CODBANCO " & _
                "AND D.NUMCUENTA = CB.NUMCUENTA " & _
                "AND D.CODTIPODEBITO = TD.CODTIPODEBITO " & _
                "AND CB.CODPLANCUENTA IS NOT NULL " & _
                "AND TD.CODPLANCUENTA IS NOT NULL " & _
                "AND D.CODEMPRESA = " & codEmpresa & " " & _
                "AND (SELECT COUNT(M.CODDEBITO) FROM MOVIASIENTOMOVI M WHERE M.CODDEBITO = D.CODDEBITO) = 0 " & condiciones & _
                "GROUP BY D.FECHAVENCIMIENTO, CB.CODPLANCUENTA ORDER BY D.FECHAVENCIMIENTO, CB.CODPLANCUENTA "
    

        Try
            ser = New BD.ABD
            cnn = New SqlConnection
            cnn = ser.Abrir()

            ' cnn1 carries the nested queries issued while the outer reader on cnn is still open.
            ser = New BD.ABD
            cnn1 = New SqlConnection
            cnn1 = ser.Abrir()


            '*******Controlando la cotización del dólar de venta**********
            dt = New DataTable
            dt = sentFuncion.Moneda_Cotizacion(codEmpresa, codMonedaPrincipal, Now.ToShortDateString).Tables("Table")

            cotizacion1 = dt.Rows(0).Item("Cotizacion1venta")
            cotizacion1 = cotizacion1.Replace(".", "")
            cotizacion1 = cotizacion1.Replace(",", ".")
            cotizacion2 = dt.Rows(0).Item("Cotizacion2venta")
            cotizacion2 = cotizacion2.Replace(".", "")
            cotizacion2 = cotizacion2.Replace(",", ".")

            Dim codAsiento, codDetAsiento, numMovimiento As Long
            ' Starting values for the first entry. Each outer row increments codAsiento and
            ' numMovimiento and resets codDetAsiento to 1.
            codAsiento = sentFuncion.MaximoMas1("CODASIENTO", "MOVIASIENTO", cnn1)
            codDetAsiento = 1
            numMovimiento = sentFuncion.MaximoMas1("NUMMOVIMIENTO", "MOVIASIENTO", cnn1)

            cmd.Connection = cnn
            cmd.CommandText = sql1
            dr = cmd.ExecuteReader

            Dim codSistema As Long
            codSistema = sentFuncion.Validar_Tabla("CODSISTEMAS", "SISTEMAS", "NUMSISTEMAS", 4, codEmpresa)

            ' The batch starts empty. If the grouping query returns no rows, sql stays empty and
            ' the method reports that there is nothing to integrate.
            sql = ""
            While dr.Read

                ' Writes a header for every outer row. For example, groups for 05/03 and 06/03 on
                ' the same account become entries N and N+1.
                sql = sql & "INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2) VALUES(" & codAsiento & ", " & sucursal & ", " & codSistema & ", 1, " & codUsuario & ", " & codEmpresa & ", " & cenCosto & ", " & numMovimiento & ", GETDATE(), " & codMonedaPrincipal & ", "

                ' An empty fecha_asiento means each entry is dated with its own due date.
                ' Otherwise every entry uses the given date.
                If fecha_asiento = "" Then
                    sql = sql & "'" & dr.Item("FECHADEBITO") & "', " & cotizacion1 & ", " & cotizacion2 & ") " & vbCrLf
                Else
                    sql = sql & "'" & fecha_asiento & "', " & cotizacion1 & ", " & cotizacion2 & ") " & vbCrLf
                End If

                sql1 = ""
                ' Restricts the debit-side totals to the current row's due date and bank ledger
                ' account. This splits the credit row's total across debit-type accounts.
                sql1 = "/*DEBITOS*/ " & _
                        "SELECT SUM(D.IMPORTE * D.COTIZACION1) AS IMPORTEDEBE, " & _
                        "MAX(TD.CODPLANCUENTA) AS CUENTADEBE, MAX(CB.CODPLANCUENTA) AS CUENTAHABER FROM DEBITOS D, CUENTABANCARIA CB, " & _
                        "TIPODEBITO TD " & _
                        "WHERE D.CODBANCO = CB.CODBANCO " & _
                        "AND D.NUMCUENTA = CB.NUMCUENTA " & _
                        "AND D.CODTIPODEBITO = TD.CODTIPODEBITO " & _
                        "AND CB.CODPLANCUENTA IS NOT NULL " & _
                        "AND TD.CODPLANCUENTA IS NOT NULL " & _
                        "AND D.CODEMPRESA = " & codEmpresa & " " & _
                        "AND D.FECHAVENCIMIENTO = CAST('" & dr.Item("FECHADEBITO") & "' AS DATETIME) " & _
                        "AND CB.CODPLANCUENTA = " & dr.Item("CUENTAHABER") & " " & _
                        "AND (SELECT COUNT(M.CODDEBITO) FROM MOVIASIENTOMOVI M WHERE M.CODDEBITO = D.CODDEBITO) = 0 " & condiciones & _
                        "GROUP BY TD.CODPLANCUENTA "

                cmd1.Connection = cnn1
                cmd1.CommandText = sql1
                ' Runs on cnn1, because dr on cnn is still being read. It must be closed before
                ' cmd1 reuses the connection for the link query.
                dr1 = cmd1.ExecuteReader
                While dr1.Read

                    importeDebe = dr1.Item("IMPORTEDEBE")
                    importeDebe = importeDebe.Replace(".", "")
                    importeDebe = importeDebe.Replace(",", ".")
                    cuentaD = dr1.Item("CUENTADEBE")
                    ' The comment text follows the same date rule as the header: the single due
                    ' date when no date was passed, otherwise the range in fechaDesde and
                    ' fechaHasta.
                    If fecha_asiento = "" Then
                        comentarioD = "Débitos Bancarios del " & dr.Item("FECHADEBITO")
                    Else
                        comentarioD = "Débitos Bancarios " & fechaDesde & " al " & fechaHasta
                    End If
                    sql = sql & "INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) VALUES(" & codDetAsiento & ", " & codAsiento & ", " & cuentaD & ", '" & comentarioD & "', " & importeDebe & ", 0) " & vbCrLf
                    codDetAsiento = codDetAsiento + 1

                End While
                dr1.Close()


                ' The credit line comes from the outer row itself and takes the next line number
                ' after the debit lines of this entry.
                importeHaber = dr.Item("IMPORTEHABER")
                importeHaber = importeHaber.Replace(".", "")
                importeHaber = importeHaber.Replace(",", ".")
                cuentaH = dr.Item("CUENTAHABER")
                If fecha_asiento = "" Then
                    comentarioD = "Débitos Bancarios del " & dr.Item("FECHADEBITO")
                Else
                    comentarioD = "Débitos Bancarios " & fechaDesde & " al " & fechaHasta
                End If
                sql = sql & "INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) VALUES(" & codDetAsiento & ", " & codAsiento & ", " & cuentaH & ", '" & comentarioD & "' , 0, " & importeHaber & ") " & vbCrLf

                '**********Guardando los débitos en la tabla Movimovi***************
                sql1 = ""
                ' Links each debit of this date and account to the current codAsiento, so the
                ' COUNT = 0 filter excludes them on later runs.
                sql1 = "SELECT D.CODDEBITO AS CODDEBITO " & _
                "FROM DEBITOS D, CUENTABANCARIA CB, " & _
                "TIPODEBITO TD " & _
                "WHERE (D.CODBANCO = CB.CODBANCO AND D.NUMCUENTA = CB.NUMCUENTA) " & _
                "AND D.CODTIPODEBITO = TD.CODTIPODEBITO " & _
                "AND CB.CODPLANCUENTA IS NOT NULL " & _
                "AND TD.CODPLANCUENTA IS NOT NULL " & _
                "AND D.FECHAVENCIMIENTO = CAST('" & dr.Item("FECHADEBITO") & "' AS DATETIME) " & _
                "AND CB.CODPLANCUENTA = " & dr.Item("CUENTAHABER") & " " & _
                "AND (SELECT COUNT(M.CODDEBITO) FROM MOVIASIENTOMOVI M " & _
                "WHERE M.CODDEBITO = D.CODDEBITO) = 0 " & _
                "AND D.CODEMPRESA = " & codEmpresa & " " & condiciones

                Try
                    cmd1.Connection = cnn1
                    cmd1.CommandText = sql1
                    dr1 = cmd1.ExecuteReader
                    While dr1.Read
                        sql = sql & "INSERT INTO MOVIASIENTOMOVI(CODDEBITO, CODASIENTO) " & _
                        "VALUES(" & dr1.Item("CODDEBITO") & ", " & codAsiento & ") " & vbCrLf
                    End While
                Catch ex As Exception
                    ' Shows the full exception text in a message box before returning the generic
                    ' error.
                    MsgBox(ex.ToString)
                    Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                Finally
                    dr1.Close()
                End Try

                ' Moves on to the next entry's keys. The numbers are assigned locally, so
                ' consecutive entries in one batch never share a header key.
                codAsiento = codAsiento + 1
                codDetAsiento = 1
                numMovimiento = numMovimiento + 1

            End While
            ' The outer reader must be closed before the transaction can run on cnn.
            dr.Close()

            If sql = "" Then
                Return "No existen comprobantes para la integración!"
            End If

            Try
                ' The header, detail and link rows of all entries are committed together or not at
                ' all.
                myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "IntegracionDebitos")

                cmd.Connection = cnn
                cmd.Transaction = myTrans
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()
                myTrans.Commit()
            Catch ex As Exception
                MsgBox(ex.ToString)

                Try
                    ' The rollback is skipped when no transaction was started. A failing rollback
                    ' is reported, and the method then returns the generic error.
                    If myTrans IsNot Nothing Then myTrans.Rollback("IntegracionDebitos")
                Catch ex1 As Exception
                    If Not myTrans.Connection Is Nothing Then
                        MsgBox(ex1.ToString)
                        Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                    End If
                Finally
                End Try
                Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
            Finally
                ' Closes cnn right after the write. The outer Finally calls Cerrar on it again and
                ' also closes cnn1.
                ser.Cerrar(cnn)
            End Try

        Catch ex As Exception
            ' Catches failures in the read phase, such as a missing rate row or a failing query,
            ' and shows them before returning the error message.
            MsgBox(ex.ToString)
            Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
        Finally
            ser.Cerrar(cnn)
            ser.Cerrar(cnn1)
        End Try

        ' Reached only when the batch was non-empty and committed.
        Return "El proceso de integración ha culminado satisfactoriamente!"
    End Function

End Class
End Namespace
