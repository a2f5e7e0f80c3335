Imports System.Data.SqlClient
Imports System.Data
Imports BD
Imports Funcion
Imports System.Math

Namespace WelriTix
Partial Public Class IntegracionContable
    ''' <summary>
    ''' Posts the company's unlinked bank credits as one entry. It builds a header, debit lines per
    ''' bank ledger account, credit lines per credit-type ledger account, and one MOVIASIENTOMOVI
    ''' link per credit. Everything is concatenated into sql and executed in a single ReadCommitted
    ''' transaction, and each outcome is returned as a message string.
    ''' </summary>
    Public Function CreditosBancarios(ByVal codEmpresa As Long, ByVal codUsuario As Long, ByVal codMonedaPrincipal As Long, ByVal fecha_asiento As String)
        sql = ""
        ' Sums each credit's IMPORTE plus EFECTIVO at that credit's COTIZACION1, grouped by bank
        ' ledger account; IMPORTE 100, EFECTIVO 50 and COTIZACION1 2 contribute 300. The COUNT
        ' subquery skips credits already linked to an entry. condiciones sits directly before
        ' GROUP BY, so it must be empty or start with AND and end with a space.
        sql = "/*CREDITOS*/ SELECT SUM((C.IMPORTE * C.COTIZACION1) + (C.EFECTIVO * C.COTIZACION1)) AS IMPORTEDEBE, MAX(CB.CODPLANCUENTA) AS CUENTADEBE " & _
        " FROM CREDITOS C, CUENTABANCARIA CB, TIPOCREDITO TC" & _
        " WHERE C.CODBANCO = CB.CODBANCO AND C.NUMCUENTA = CB.NUMCUENTA AND C.CODTIPOCREDITO = TC.CODTIPOCREDITO" & _
        " AND CB.CODPLANCUENTA IS NOT NULL AND TC.CODPLANCUENTA IS NOT NULL AND C.CODEMPRESA = " & codEmpresa & "" & _
        " AND (SELECT COUNT(M.CODCREDITO) FROM MOVIASIENTOMOVI M WHERE M.CODCREDITO = C.CODCREDITO) = 0 " & condiciones & "" & _
        "GROUP BY CB.CODPLANCUENTA "
        Try
            'CREDITOS
            ser = New ABD
            cnn = New SqlConnection
            cnn = ser.Abrir
            ' cnn1 is a second connection so the credit-list reader can run while the credit-side
            ' reader on cnn is still open.
            ser = New ABD
            cnn1 = New SqlConnection
            cnn1 = ser.Abrir
            Dim codAsiento As Long = sentFuncion.MaximoMas1("CODASIENTO", "MOVIASIENTO", cnn)
            Dim codDetAsiento As Integer = 1
            Dim numMovimiento As Long = sentFuncion.MaximoMas1("NUMMOVIMIENTO", "MOVIASIENTO", cnn)

            dt = New DataTable
            ' The rate is taken for today (Now), not for fecha_asiento. An empty result makes
            ' Rows.Item(0) throw, which the outer Catch reports as the error message.
            dt = sentFuncion.Moneda_Cotizacion(codEmpresa, codMonedaPrincipal, Now.ToShortDateString).Tables("Table")
            cotizacion1 = dt.Rows.Item(0).Item("Cotizacion1venta")
            ' Rates arrive as comma-decimal text: 1.234,56 becomes 1234,56 and then 1234.56, which
            ' is usable as a SQL numeric literal.
            cotizacion1 = cotizacion1.Replace(".", "")
            cotizacion1 = cotizacion1.Replace(",", ".")
            cotizacion2 = dt.Rows.Item(0).Item("Cotizacion2venta")
            cotizacion2 = cotizacion2.Replace(".", "")
            cotizacion2 = cotizacion2.Replace(",", ".")

            cmd.Connection = cnn
            cmd.CommandText = sql
            dr = cmd.ExecuteReader
            Dim sistema As Long = sentFuncion.Validar_Tabla("CODSISTEMAS", "SISTEMAS", "NUMSISTEMAS", 4, codEmpresa)
            ' The header is added only when debit groups exist. If there are none, the other two
            ' queries share the same filters and add nothing, and the method returns the
            ' no-vouchers message.
            If dr.HasRows = True Then
                'inserta en MOVIASIENTO
                sql = ""
                sql = "INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, " & _
                "CODUSUARIO, CODEMPRESA, CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2) " & _
                "VALUES(" & codAsiento & ", " & sucursal & ", " & sistema & ", 1, " & codUsuario & ", " & codEmpresa & ", " & cenCosto & ", " & numMovimiento & ", GETDATE(), " & codMonedaPrincipal & ", '" & fecha_asiento.Replace("'", "''") & "', " & cotizacion1 & ", " & cotizacion2 & ") " & vbCrLf

            Else
                sql = ""
            End If
            ' Each bank ledger account adds one debit line. codDetAsiento starts at 1 and
            ' continues into the credit lines.
            Do While dr.Read()
                'Inserta en MOVIASIENTODET
                importeDebe = dr("IMPORTEDEBE")
                ' The sum is read as text and normalised the same way as the rates before being
                ' written unquoted.
                importeDebe = importeDebe.Replace(".", "")
                importeDebe = importeDebe.Replace(",", ".")
                cuentaD = dr("CUENTADEBE")
                comentarioD = "Créditos Bancarios " & fechaDesde & " al " & fechaHasta
                sql += "INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & _
                "VALUES(" & codDetAsiento & ", " & codAsiento & ", " & cuentaD & ", '" & comentarioD & "', " & importeDebe & ", 0) " & vbCrLf
                codDetAsiento += 1
            Loop
            ' dr is closed so cmd can open the next reader on cnn.
            dr.Close()

            sql1 = ""
            ' Same filtered credits grouped by credit-type ledger account, so the credit lines add
            ' up to the debit total of the same entry.
            sql1 = "/*CREDITOS*/ SELECT SUM((C.IMPORTE * C.COTIZACION1) + (C.EFECTIVO * C.COTIZACION1)) AS IMPORTEHABER, MAX(TC.CODPLANCUENTA) AS CUENTAHABER " & _
            "FROM CREDITOS C, CUENTABANCARIA CB, TIPOCREDITO TC " & _
            "WHERE C.CODBANCO = CB.CODBANCO AND C.NUMCUENTA = CB.NUMCUENTA AND C.CODTIPOCREDITO = TC.CODTIPOCREDITO" & _
            " AND CB.CODPLANCUENTA IS NOT NULL AND TC.CODPLANCUENTA IS NOT NULL AND C.CODEMPRESA = " & codEmpresa & "" & _
            " AND (SELECT COUNT(M.CODCREDITO) FROM MOVIASIENTOMOVI M WHERE M.CODCREDITO = C.CODCREDITO) = 0 " & condiciones & "" & _
            "GROUP BY TC.CODPLANCUENTA "
            cmd.Connection = cnn
            cmd.CommandText = sql1
            dr = cmd.ExecuteReader

            ' Credit lines follow the debits within the same codAsiento.
            Do While dr.Read()
                'Inserta en MOVIAIENTODET
                importeHaber = dr("IMPORTEHABER")
                importeHaber = importeHaber.Replace(".", "")
                importeHaber = importeHaber.Replace(",", ".")
                cuentaH = dr("CUENTAHABER")
                comentarioD = "Créditos Bancarios " & fechaDesde & " al " & fechaHasta
                sql += "INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & _
                "VALUES(" & codDetAsiento & ", " & codAsiento & ", " & cuentaH & ", '" & comentarioD & "', 0, " & importeHaber & ") " & vbCrLf
                codDetAsiento += 1
            Loop

            sql1 = ""
            ' Lists every credit that went into the sums, using the same filters, so each gets
            ' exactly one link to codAsiento.
            sql1 = "SELECT C.CODCREDITO AS CODCREDITO FROM CREDITOS C, CUENTABANCARIA CB, TIPOCREDITO TC" & _
            " WHERE (C.CODBANCO = CB.CODBANCO AND C.NUMCUENTA = CB.NUMCUENTA) AND C.CODTIPOCREDITO = TC.CODTIPOCREDITO" & _
            " AND CB.CODPLANCUENTA IS NOT NULL AND TC.CODPLANCUENTA IS NOT NULL" & _
            " AND (SELECT COUNT(M.CODCREDITO) FROM MOVIASIENTOMOVI M WHERE M.CODCREDITO = C.CODCREDITO) = 0" & _
            " AND C.CODEMPRESA = " & codEmpresa & " " & condiciones
            Try
                cmd1.Connection = cnn1
                cmd1.CommandText = sql1
                ' Runs on cnn1 because the credit-side reader from cnn is still open.
                dr1 = cmd1.ExecuteReader
                Do While dr1.Read
                    ' These link rows are what the COUNT subqueries test, so after commit the
                    ' credits are excluded from later runs.
                    sql += "INSERT INTO MOVIASIENTOMOVI(CODCREDITO, CODASIENTO) VALUES(" & dr1("CODCREDITO") & ", " & codAsiento & ") " & vbCrLf
                Loop
            Catch exp As Exception
                MsgBox(exp.ToString)
                ' Returning here writes nothing, since all inserts exist only as text in sql.
                Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
            Finally
                dr1.Close()
            End Try

            ' An empty sql means there is nothing to post. The Finally still closes both
            ' connections.
            If sql = "" Then
                Return "No existen comprobantes para la integración!"
            End If

        Catch ex As Exception
            MsgBox(ex.ToString)
            Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
        Finally
            ser.Cerrar(cnn)
            ser.Cerrar(cnn1)
        End Try

        Try
            ser = New ABD
            cnn = New SqlConnection
            cnn = ser.Abrir
            ' All statements run as one command in one transaction, so header, lines and links are
            ' saved together or not at all.
            myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "IntegracionContableCreditos")
            cmd.Connection = cnn
            cmd.Transaction = myTrans
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            myTrans.Commit()
        Catch ex As Exception
            MsgBox(ex.ToString)
            Try
                ' The rollback uses the name given at BeginTransaction. If it throws, the inner
                ' Catch reports it only while the transaction still has a connection, and the same
                ' error text is returned on every path.
                myTrans.Rollback("IntegracionContableCreditos")
            Catch excep As Exception
                'compruebo la propiedad Connection, no debe ser null
                If myTrans IsNot Nothing AndAlso myTrans.Connection IsNot Nothing Then
                    'muestro el mensaje de error
                    MsgBox(excep.ToString)
                    Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                End If
            Finally
            End Try
            Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
        Finally
            ser.Cerrar(cnn)
        End Try
        ' Only reached after a successful Commit.
        Return "El proceso de integración ha culminado satisfactoriamente!"
    End Function
    ''' <summary>
    ''' Creates one entry per (credit date, bank ledger account) group, numbering entries
    ''' consecutively from the first free code. Each entry gets its own debit line, matching credit
    ''' lines and credit links, and all of them commit in a single transaction.
    ''' </summary>
    Public Function CreditosBancariosUnAsiento(ByVal codEmpresa As Long, ByVal codUsuario As Long, ByVal codMonedaPrincipal As Long, ByVal fecha_asiento As String)
        sql = ""
        ' Ordering by date and then account fixes the entry numbering order. Because C.FECHA is
        ' grouped, MAX(C.FECHA) equals the group's date.
        sql = "/*CREDITOS*/ SELECT SUM((C.IMPORTE * C.COTIZACION1) + (C.EFECTIVO * C.COTIZACION1)) AS IMPORTEDEBE, MAX(CB.CODPLANCUENTA) AS CUENTADEBE, " & _
        " MAX(C.FECHA) AS FECHACREDITO" & _
        " FROM CREDITOS C, CUENTABANCARIA CB, TIPOCREDITO TC" & _
        " WHERE C.CODBANCO = CB.CODBANCO AND C.NUMCUENTA = CB.NUMCUENTA AND C.CODTIPOCREDITO = TC.CODTIPOCREDITO" & _
        " AND CB.CODPLANCUENTA IS NOT NULL AND TC.CODPLANCUENTA IS NOT NULL AND C.CODEMPRESA = " & codEmpresa & "" & _
        " AND (SELECT COUNT(M.CODCREDITO) FROM MOVIASIENTOMOVI M WHERE M.CODCREDITO = C.CODCREDITO) = 0 " & condiciones & "" & _
        "GROUP BY C.FECHA, CB.CODPLANCUENTA " & _
        "ORDER BY C.FECHA, CB.CODPLANCUENTA "
        Try
            'CREDITOS
            ser = New ABD
            cnn = New SqlConnection
            cnn = ser.Abrir
            ser = New ABD
            cnn1 = New SqlConnection
            cnn1 = ser.Abrir

            Dim codAsiento As Long = sentFuncion.MaximoMas1("CODASIENTO", "MOVIASIENTO", cnn)
            Dim codDetAsiento As Integer = 1
            Dim numMovimiento As Long = sentFuncion.MaximoMas1("NUMMOVIMIENTO", "MOVIASIENTO", cnn)

            dt = New DataTable
            dt = sentFuncion.Moneda_Cotizacion(codEmpresa, codMonedaPrincipal, Now.ToShortDateString).Tables("Table")
            cotizacion1 = dt.Rows.Item(0).Item("Cotizacion1venta")
            cotizacion1 = cotizacion1.Replace(".", "")
            cotizacion1 = cotizacion1.Replace(",", ".")
            cotizacion2 = dt.Rows.Item(0).Item("Cotizacion2venta")
            cotizacion2 = cotizacion2.Replace(".", "")
            cotizacion2 = cotizacion2.Replace(",", ".")

            cmd.Connection = cnn
            cmd.CommandText = sql
            dr = cmd.ExecuteReader

            Dim sistema As Long = sentFuncion.Validar_Tabla("CODSISTEMAS", "SISTEMAS", "NUMSISTEMAS", 4, codEmpresa)
            ' sql is reused for the inserts once the reader is open, and it stays empty when no
            ' groups are returned.
            sql = ""
            Do While dr.Read()
                'inserta en MOVIASIENTO
                sql += "INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, " & _
                "CODUSUARIO, CODEMPRESA, CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2) " & _
                "VALUES(" & codAsiento & ", " & sucursal & ", " & sistema & ", 1, " & codUsuario & ", " & codEmpresa & ", " & cenCosto & ", " & numMovimiento & ", GETDATE(), " & codMonedaPrincipal & ", "
                ' Without fecha_asiento, each entry is dated with its group's credit date;
                ' otherwise all entries share fecha_asiento.
                If fecha_asiento = "" Then
                    sql += "'" & dr("FECHACREDITO") & "', " & cotizacion1 & ", " & cotizacion2 & ") " & vbCrLf
                Else
                    sql += "'" & fecha_asiento.Replace("'", "''") & "', " & cotizacion1 & ", " & cotizacion2 & ") " & vbCrLf
                End If


                'Inserta en MOVIASIENTODET
                importeDebe = dr("IMPORTEDEBE")
                importeDebe = importeDebe.Replace(".", "")
                importeDebe = importeDebe.Replace(",", ".")
                cuentaD = dr("CUENTADEBE")
                ' Without a fixed date, the line comment names the credit date instead of the
                ' fechaDesde–fechaHasta range.
                If fecha_asiento = "" Then
                    comentarioD = "Créditos Bancarios " & dr("FECHACREDITO")
                Else
                    comentarioD = "Créditos Bancarios " & fechaDesde & " al " & fechaHasta
                End If

                sql += "INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & _
                "VALUES(" & codDetAsiento & ", " & codAsiento & ", " & cuentaD & ", '" & comentarioD & "', " & importeDebe & ", 0) " & vbCrLf
                codDetAsiento += 1

                sql1 = ""
                ' Restricted to the current group's date and bank account, so these credit lines
                ' balance this entry's debit line. The date goes back as CAST of the client's text
                ' for FECHACREDITO, so it must convert back to the same value.
                sql1 = "/*CREDITOS*/ SELECT SUM((C.IMPORTE * C.COTIZACION1) + (C.EFECTIVO * C.COTIZACION1)) AS IMPORTEHABER, MAX(TC.CODPLANCUENTA) AS CUENTAHABER " & _
                "FROM CREDITOS C, CUENTABANCARIA CB, TIPOCREDITO TC " & _
                "WHERE C.CODBANCO = CB.CODBANCO AND C.NUMCUENTA = CB.NUMCUENTA AND C.CODTIPOCREDITO = TC.CODTIPOCREDITO" & _
                " AND CB.CODPLANCUENTA IS NOT NULL AND TC.CODPLANCUENTA IS NOT NULL AND C.CODEMPRESA = " & codEmpresa & "" & _
                " AND C.FECHA = CAST('" & dr("FECHACREDITO") & "' AS DATETIME) " & _
                "AND CB.CODPLANCUENTA = " & dr("CUENTADEBE") & " " & _
                "AND (SELECT COUNT(M.CODCREDITO) FROM MOVIASIENTOMOVI M WHERE M.CODCREDITO = C.CODCREDITO) = 0 " & condiciones & "" & _
                "GROUP BY TC.CODPLANCUENTA "
                cmd1.Connection = cnn1
                cmd1.CommandText = sql1
                ' Runs on cnn1 while dr is still being read on cnn.
                dr1 = cmd1.ExecuteReader
                'Inserta en MOVIAIENTODET
                Do While dr1.Read()
                    importeHaber = dr1("IMPORTEHABER")
                    importeHaber = importeHaber.Replace(".", "")
                    importeHaber = importeHaber.Replace(",", ".")
                    cuentaH = dr1("CUENTAHABER")
                    If fecha_asiento = "" Then
                        comentarioD = "Créditos Bancarios " & dr("FECHACREDITO")
                    Else
                        comentarioD = "Créditos Bancarios " & fechaDesde & " al " & fechaHasta
                    End If

                    sql += "INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & _
                    "VALUES(" & codDetAsiento & ", " & codAsiento & ", " & cuentaH & ", '" & comentarioD & "', 0, " & importeHaber & ") " & vbCrLf
                    codDetAsiento += 1
                Loop
                ' Closing dr1 frees cnn1 for the link reader below.
                dr1.Close()

                sql1 = ""
                ' Same group filters as the credit query, so the linked credits are exactly those
                ' summed into this entry.
                sql1 = "SELECT C.CODCREDITO AS CODCREDITO FROM CREDITOS C, CUENTABANCARIA CB, TIPOCREDITO TC" & _
                " WHERE (C.CODBANCO = CB.CODBANCO AND C.NUMCUENTA = CB.NUMCUENTA) AND C.CODTIPOCREDITO = TC.CODTIPOCREDITO" & _
                " AND CB.CODPLANCUENTA IS NOT NULL AND TC.CODPLANCUENTA IS NOT NULL AND C.FECHA = CAST('" & dr("FECHACREDITO") & "' AS DATETIME) " & _
                "AND CB.CODPLANCUENTA = " & dr("CUENTADEBE") & " " & _
                "AND (SELECT COUNT(M.CODCREDITO) FROM MOVIASIENTOMOVI M WHERE M.CODCREDITO = C.CODCREDITO) = 0 " & _
                "AND C.CODEMPRESA = " & codEmpresa & " " & condiciones
                Try
                    cmd1.Connection = cnn1
                    cmd1.CommandText = sql1
                    dr1 = cmd1.ExecuteReader
                    Do While dr1.Read()
                        sql += "INSERT INTO MOVIASIENTOMOVI(CODCREDITO, CODASIENTO) VALUES(" & dr1("CODCREDITO") & ", " & codAsiento & ") " & vbCrLf
                    Loop
                Catch exp As Exception
                    MsgBox(exp.ToString)
                    Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                Finally
                    dr1.Close()
                End Try

                ' The next group gets the next entry and movement number, and its line numbering
                ' restarts at 1.
                codAsiento += 1
                codDetAsiento = 1
                numMovimiento += 1

            Loop
            dr.Close()

            If sql = "" Then
                Return "No existen comprobantes para la integración!"
            End If

            Try
                ' The batch runs on a freshly opened cnn. The outer Finally closes it again
                ' together with cnn1.
                ser.Cerrar(cnn)
                ser = New ABD
                cnn = New SqlConnection
                cnn = ser.Abrir
                ' Every entry in the batch commits or rolls back together.
                myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "IntegracionCreditosUnAsiento")
                cmd.Connection = cnn
                cmd.Transaction = myTrans
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()
                myTrans.Commit()
            Catch ex As Exception
                MsgBox(ex.ToString)
                Try
                    myTrans.Rollback("IntegracionCreditosUnAsiento")
                Catch excep As Exception
                    'compruebo la propiedad Connection, no debe ser null
                    If myTrans IsNot Nothing AndAlso myTrans.Connection IsNot Nothing Then
                        'muestro el mensaje de error
                        MsgBox(excep.ToString)
                        Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                    End If
                Finally
                End Try
                Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
            Finally
                ser.Cerrar(cnn)
            End Try
        Catch exep As Exception
            MsgBox(exep.ToString)
            Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
        Finally
            ser.Cerrar(cnn)
            ser.Cerrar(cnn1)
        End Try
        Return "El proceso de integración ha culminado satisfactoriamente!"
    End Function
    ''' <summary>
    ''' Fills the caller's table with the distinct number and full name of suppliers that have
    ''' purchases in the company but no ledger account (CODPLANCUENTA IS NULL). Fill appends rows to
    ''' dt rather than replacing it.
    ''' </summary>
    Public Sub VerificaProveedores(ByVal codEmpresa As Long, ByVal dt As System.Data.DataTable, ByVal tipo As Integer)
        ser = New ABD
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        ' tipo 0 keeps only purchases with ESTADO = 5; any other value takes purchases in every
        ' state.
        If tipo = 0 Then
            'solo para venta al contado
            sql = "SELECT DISTINCT RTRIM(P.NUMPROVEEDOR) AS NUMERO, (RTRIM(P.APELLIDO) + ' ' + RTRIM(P.NOMBRE)) AS DESCRIPCION " & _
            "FROM COMPRAS C, PROVEEDOR P, SUCURSAL S WHERE C.CODPROVEEDOR = P.CODPROVEEDOR AND C.CODSUCURSAL = S.CODSUCURSAL AND P.CODPLANCUENTA IS NULL AND C.ESTADO = 5 AND S.NUMSUCURSAL " & sucursal & " " & _
            "AND C.CODEMPRESA = " & codEmpresa & " " & condiciones
        Else
            sql = ""
            ' sucursal follows S.NUMSUCURSAL with no operator in the text, so it must carry its
            ' own comparison, such as "= 3" or "IN (1, 2)". condiciones is appended last and must
            ' be empty or start with AND.
            sql = "SELECT DISTINCT RTRIM(P.NUMPROVEEDOR) AS NUMERO, (RTRIM(P.APELLIDO) + ' ' + RTRIM(P.NOMBRE)) AS DESCRIPCION " & _
            "FROM COMPRAS C, PROVEEDOR P, SUCURSAL S WHERE C.CODPROVEEDOR = P.CODPROVEEDOR AND C.CODSUCURSAL = S.CODSUCURSAL AND P.CODPLANCUENTA IS NULL AND S.NUMSUCURSAL " & sucursal & " " & _
            "AND C.CODEMPRESA = " & codEmpresa & " " & condiciones
        End If

        Try
            ' A query error is shown and swallowed, so the caller gets whatever rows were loaded.
            ' A failure while opening the connection happens before this Try and reaches the
            ' caller.
            da = New SqlDataAdapter(sql, cnn)
            da.Fill(dt)
        Catch exp As Exception
            MsgBox(exp.ToString)
        Finally
            ser.Cerrar(cnn)
        End Try
    End Sub
End Class
End Namespace
