Imports BD
Imports System.Data.SqlClient
Imports Funcion
Imports SentLibroCompra
Imports GarnoVio
Imports SentParametros


Namespace WelriTix
Partial Public Class IntegracionContable

#Region "Variables Públicas"

#End Region

#Region "Créditos Bancarios"

#Region "Integración en varios Asientos"

    ''' <summary>
    ''' Builds a single accounting entry for every bank credit of the company that is not yet linked
    ''' in MOVIASIENTOMOVI. The entry has one debit line per bank-account ledger account and one
    ''' credit line per credit-type ledger account. All inserts are first collected as text in sql
    ''' and then run together in one transaction. Outcomes come back as message strings, not
    ''' exceptions, so callers must compare the returned text. It overwrites the class-level sql,
    ''' sql1, cmd, cmd1, dr, dr1, cnn, cnn1 and ser, so it cannot overlap with other calls that use
    ''' those fields.
    ''' </summary>
    Public Function CreditosBancarios(ByVal codEmpresa As Long, ByVal codUsuario As Long, ByVal codMonedaPrincipal As Long, ByVal fecha_asiento As String)

        'inicializamos sql con vacío
        sql = ""

        ' Debit side: each row is one bank-account ledger account (CB.CODPLANCUENTA) with IMPORTE
        ' plus EFECTIVO converted by each credit's own COTIZACION1. For example, IMPORTE 100,
        ' EFECTIVO 50 and COTIZACION1 2 add 300. The COUNT subquery keeps only credits with no
        ' MOVIASIENTOMOVI row, which stops a later run from posting them again. condiciones is
        ' spliced in verbatim just before GROUP BY, so it must be empty or a clause that starts
        ' with AND and ends with a space.
        sql = "/*CREDITOS*/ " & vbCrLf & _
        "SELECT SUM((C.IMPORTE * C.COTIZACION1) + (C.EFECTIVO * C.COTIZACION1)) AS IMPORTEDEBE, " & vbCrLf & _
        "MAX(CB.CODPLANCUENTA) AS CUENTADEBE  " & vbCrLf & _
        "FROM CREDITOS C, CUENTABANCARIA CB, TIPOCREDITO TC " & vbCrLf & _
        "WHERE C.CODBANCO = CB.CODBANCO AND C.NUMCUENTA = CB.NUMCUENTA " & vbCrLf & _
        "AND C.CODTIPOCREDITO = TC.CODTIPOCREDITO " & vbCrLf & _
        "AND CB.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
        "AND TC.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
        "AND C.CODEMPRESA = " & codEmpresa & " " & vbCrLf & _
        "AND (SELECT COUNT(M.CODCREDITO) FROM MOVIASIENTOMOVI M WHERE M.CODCREDITO = C.CODCREDITO) = 0 " & _
        condiciones & "GROUP BY CB.CODPLANCUENTA "

        Try

            ' Two connections are needed because the credit-list query runs on cnn1 while a reader
            ' is still open on cnn, and a SqlConnection without multiple active result sets allows
            ' only one open reader.
            ser = New ABD
            cnn = New SqlConnection
            cnn = ser.Abrir

            ser = New ABD
            cnn1 = New SqlConnection
            cnn1 = ser.Abrir

            'aquí debemos buscar el max cod asiento
            Dim codAsiento As Long = sentFuncion.MaximoMas1("CODASIENTO", "MOVIASIENTO", cnn)

            'para el asiento1 inicializamos el iterador en 1
            Dim codDetAsiento As Integer = 1

            'obtenemos el numero de movimiento
            Dim numMovimiento As Long = sentFuncion.MaximoMas1("NUMMOVIMIENTO", "MOVIASIENTO", cnn)


            'obtengo la cotizacion de la moneda
            dt = New DataTable
            ' The entry codes above are read on cnn before any write, outside the later
            ' transaction. The rate is looked up for today's date (Now), not for fecha_asiento. If
            ' no rate row comes back, Rows(0) throws and the outer Catch turns that into the error
            ' message.
            dt = sentFuncion.Moneda_Cotizacion(codEmpresa, codMonedaPrincipal, Now.ToShortDateString).Tables("Table")

            ' The rate is expected as comma-decimal text. Dropping the dots and then turning the
            ' comma into a dot gives a literal SQL accepts, e.g. 1.234,56 becomes 1234,56 and then
            ' 1234.56.
            cotizacion1 = dt.Rows(0).Item("Cotizacion1venta")
            'ahora le sacamos los puntos si tuviera
            'y cambiamos la coma por punto
            cotizacion1 = cotizacion1.Replace(".", "")
            cotizacion1 = cotizacion1.Replace(",", ".")

            cotizacion2 = dt.Rows(0).Item("Cotizacion2venta")
            'ahora le sacamos los puntos si tuviera
            'y cambiamos la coma por punto
            cotizacion2 = cotizacion2.Replace(".", "")
            cotizacion2 = cotizacion2.Replace(",", ".")

            cmd.Connection = cnn
            cmd.CommandText = sql
            dr = cmd.ExecuteReader()

            'antes de crear el asiento verificamos
            'que no haya campos que generen el asiento
            'para hacer esto verificamos si el DataReader
            'contiene registros
            Dim codSistema As Long = sentFuncion.Validar_Tabla("CODSISTEMAS", "SISTEMAS", "NUMSISTEMAS", _
                                                               4, codEmpresa)

            ' The MOVIASIENTO header is written only when the debit query found rows. Otherwise
            ' sql stays empty. The credit and link queries use the same filters, so they then add
            ' nothing either, and the method ends with the no-vouchers message.
            If dr.HasRows = True Then
                sql = ""
                ' CODMODULO is fixed at 1, and GETDATE() stamps the server time. fecha_asiento
                ' goes in quoted with single quotes doubled, so the caller's text must be a date
                ' the server can convert for FECHAASIENTO.
                sql = "INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, " & vbCrLf & _
                "CODUSUARIO, CODEMPRESA, CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, " & vbCrLf & _
                "COTIZACION1, COTIZACION2) " & vbCrLf & _
                "VALUES(" & codAsiento & ", " & sucursal & ", " & codSistema & ", 1, " & vbCrLf & _
                "" & codUsuario & ", " & codEmpresa & ", " & cenCosto & ", " & numMovimiento & ", GETDATE(), " & vbCrLf & _
                "" & codMonedaPrincipal & ", '" & Replace(fecha_asiento, "'", "''") & "', " & cotizacion1 & ", " & cotizacion2 & ") " & vbCrLf
            Else
                sql = ""
            End If


            ' Each row adds one debit detail line. codDetAsiento numbers the lines of this one
            ' entry from 1 and keeps counting into the credit lines below.
            While dr.Read()

                'TOMAMOS LOS IMPORTE
                importeDebe = dr("IMPORTEDEBE")

                'Por las dudas verificamos que no tenga puntos y que la coma la
                'cambiemos por el punto
                importeDebe = importeDebe.Replace(".", "")
                ' The sum comes back as text, so it gets the same dot/comma normalisation as the
                ' rates before it goes unquoted into VALUES.
                importeDebe = importeDebe.Replace(",", ".")

                cuentaD = dr("CUENTADEBE")

                ' fechaDesde and fechaHasta are class-level and are not assigned here, so the line
                ' comment shows whatever range was set before the call.
                comentarioD = "Créditos Bancarios " & fechaDesde & " al " & fechaHasta

                ' The ledger account is inserted unquoted, so CUENTADEBE must be numeric. The
                ' comment text has single quotes doubled to stay inside its literal.
                sql = sql & "INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, " & vbCrLf & _
                "COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf & _
                "VALUES(" & codDetAsiento & ", " & codAsiento & ", " & cuentaD & ", " & vbCrLf & _
                "'" & comentarioD.Replace("'", "''") & "', " & importeDebe & ", 0) " & vbCrLf

                codDetAsiento += 1

            End While

            ' dr must be closed before cmd runs another reader on cnn, because a second
            ' ExecuteReader on a connection that has an open reader fails.
            dr.Close()

            'ahora hacemos el insert en valanciacuenta del credito del banco
            'undiendolos por fecha para que tenga un importe más
            'pero diferente cuenta de haber

            'inicializamos sql con vacío
            sql1 = ""

            ' Credit side: the same filtered credits, grouped by credit-type ledger account, so
            ' the credit lines total the debit lines. Example: credits of 300 (type account 2101)
            ' and 200 (type 2102), both on bank account 1101, give debit 1101 = 500 and credits
            ' 2101 = 300 and 2102 = 200.
            sql1 = "/*CREDITOS*/ " & vbCrLf & _
            "SELECT SUM((C.IMPORTE * C.COTIZACION1) + (C.EFECTIVO * C.COTIZACION1)) AS IMPORTEHABER, " & vbCrLf & _
            "MAX(TC.CODPLANCUENTA) AS CUENTAHABER " & vbCrLf & _
            "FROM CREDITOS C, CUENTABANCARIA CB, TIPOCREDITO TC " & vbCrLf & _
            "WHERE C.CODBANCO = CB.CODBANCO AND C.NUMCUENTA = CB.NUMCUENTA " & vbCrLf & _
            "AND C.CODTIPOCREDITO = TC.CODTIPOCREDITO " & vbCrLf & _
            "AND CB.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
            "AND TC.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
            "AND C.CODEMPRESA = " & codEmpresa & " " & vbCrLf & _
            "AND (SELECT COUNT(M.CODCREDITO) FROM MOVIASIENTOMOVI M WHERE M.CODCREDITO = C.CODCREDITO) = 0 " & _
            condiciones & _
            "GROUP BY TC.CODPLANCUENTA "

            'sentencia para construir
            cmd.Connection = cnn
            cmd.CommandText = sql1
            dr = cmd.ExecuteReader()

            ' Credit lines go into the same codAsiento after the debit lines, and the line counter
            ' keeps running from where the debits stopped.
            While dr.Read()

                'TOMAMOS LOS IMPORTE
                importeHaber = dr("IMPORTEHABER")

                'Por las dudas verificamos que no tenga puntos y que la coma la
                'cambiemos por el punto
                importeHaber = importeHaber.Replace(".", "")
                importeHaber = importeHaber.Replace(",", ".")

                cuentaH = dr("CUENTAHABER")

                comentarioD = "Créditos Bancarios " & fechaDesde & " al " & fechaHasta

                sql = sql & "INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, " & vbCrLf & _
                "COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf & _
                "VALUES(" & codDetAsiento & ", " & codAsiento & ", " & cuentaH & ", " & vbCrLf & _
                "'" & comentarioD.Replace("'", "''") & "', 0, " & importeHaber & ") " & vbCrLf

                codDetAsiento += 1

            End While

            sql1 = ""
            ' Lists the individual credits behind the sums so each one can be linked to the new
            ' entry. Its filters must match the two aggregate queries. Otherwise a credit could be
            ' linked without being posted, or posted without being linked and then posted again on
            ' the next run.
            sql1 = "SELECT C.CODCREDITO AS CODCREDITO " & vbCrLf & _
            "FROM CREDITOS C, CUENTABANCARIA CB, TIPOCREDITO TC " & vbCrLf & _
            "WHERE (C.CODBANCO = CB.CODBANCO AND C.NUMCUENTA = CB.NUMCUENTA) " & vbCrLf & _
            "AND C.CODTIPOCREDITO = TC.CODTIPOCREDITO " & vbCrLf & _
            "AND CB.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
            "AND TC.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
            "AND (SELECT COUNT(M.CODCREDITO) FROM MOVIASIENTOMOVI M WHERE M.CODCREDITO = C.CODCREDITO) = 0 " & vbCrLf & _
            "AND C.CODEMPRESA = " & codEmpresa & " " & _
            condiciones

            Try
                'sentencia para obtener los créditos
                cmd1.Connection = cnn1
                cmd1.CommandText = sql1
                ' This runs on cnn1 because the credit-side reader opened on cnn is still open at
                ' this point.
                dr1 = cmd1.ExecuteReader()

                While dr1.Read()

                    ' Each MOVIASIENTOMOVI row ties one credit to codAsiento. These are the rows
                    ' the COUNT subqueries check, so once committed these credits drop out of
                    ' later runs.
                    sql = sql & "INSERT INTO MOVIASIENTOMOVI(CODCREDITO, CODASIENTO) " & vbCrLf & _
                    "VALUES(" & dr1("CODCREDITO") & ", " & _
                    codAsiento & ") " & vbCrLf

                End While
            Catch ex As Exception
                MsgBox(ex.ToString)
                ' Nothing has been written yet, because every insert is still only text in sql, so
                ' returning here leaves the database unchanged.
                Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
            Finally
                dr1.Close()
            End Try

            'preguntamos si luego de insertar un comprobante
            'el sql está vacío si es así quedaron aquellos 
            'comprobantes que no cumplieron la condición
            'es decir seguramente tenian todas las sucursales
            If sql = "" Then
                ' An empty sql means no unposted credit matched. Returning inside the Try still
                ' runs the Finally, which closes both connections.
                Return "No existen comprobantes para la integración!"
            End If


        Catch ex As Exception
            MsgBox(ex.ToString)
            Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
        Finally
            ' Both reading connections are closed before any write; the batch runs on a fresh
            ' connection below.
            ser.Cerrar(cnn)
            ser.Cerrar(cnn1)
        End Try

        Try
            ser = New ABD
            cnn = New SqlConnection
            cnn = ser.Abrir
            ' Snapshot isolation only works if the database allows it. If it does not, the
            ' transaction fails and the Catch returns the error text with nothing written.
            myTrans = cnn.BeginTransaction(IsolationLevel.Snapshot, "IntegracionContableCreditos")
            'sentencia para construir
            cmd.Connection = cnn
            cmd.Transaction = myTrans

            cmd.CommandText = sql
            ' The whole batch (header, lines and links) runs as one command inside the
            ' transaction. The entry and its credit links are therefore committed together or not
            ' at all.
            cmd.ExecuteNonQuery()

            myTrans.Commit()

        Catch ex As Exception
            MsgBox(ex.ToString)
            Try
                ' The rollback names the transaction given to BeginTransaction. If the rollback
                ' itself throws, the inner Catch shows that second error only while the
                ' transaction still has a connection. Either way the same error text is returned.
                myTrans.Rollback("IntegracionContableCreditos")
            Catch e As Exception
                If myTrans IsNot Nothing AndAlso Not myTrans.Connection Is Nothing Then
                    MsgBox(e.ToString)
                    Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                End If
            Finally

            End Try
            Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"

        Finally
            ser.Cerrar(cnn)
        End Try
        ' Reached only after Commit succeeded.
        Return "El proceso de integración ha culminado satisfactoriamente!"

    End Function

#End Region

#Region "Integración Un Solo Asiento"

    ''' <summary>
    ''' Creates one separate entry per (credit date, bank ledger account) group, each with its own
    ''' codAsiento and numMovimiento. Every entry carries its debit line, the matching credit lines
    ''' and its credit links, and all entries are committed in one transaction.
    ''' </summary>
    Public Function CreditosBancariosUnAsiento(ByVal codEmpresa As Long, ByVal codUsuario As Long, ByVal codMonedaPrincipal As Long, ByVal fecha_asiento As String)

        'inicializamos sql con vacío
        sql = ""

        ' Rows are ordered by date, then account, which sets the order of entry numbers. Example:
        ' groups (1 Mar, 1101), (1 Mar, 1102) and (2 Mar, 1101), with a starting codAsiento of 50,
        ' become entries 50, 51 and 52. C.FECHA is a grouping column, so MAX(C.FECHA) is simply
        ' the group's date.
        sql = "/*CREDITOS*/ " & vbCrLf & _
        "SELECT SUM((C.IMPORTE * C.COTIZACION1) + (C.EFECTIVO * C.COTIZACION1)) AS IMPORTEDEBE, " & vbCrLf & _
        "MAX(CB.CODPLANCUENTA) AS CUENTADEBE,  " & vbCrLf & _
        "MAX(C.FECHA) AS FECHACREDITO " & vbCrLf & _
        "FROM CREDITOS C, CUENTABANCARIA CB, TIPOCREDITO TC " & vbCrLf & _
        "WHERE C.CODBANCO = CB.CODBANCO AND C.NUMCUENTA = CB.NUMCUENTA " & vbCrLf & _
        "AND C.CODTIPOCREDITO = TC.CODTIPOCREDITO " & vbCrLf & _
        "AND CB.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
        "AND TC.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
        "AND C.CODEMPRESA = " & codEmpresa & " " & vbCrLf & _
        "AND (SELECT COUNT(M.CODCREDITO) FROM MOVIASIENTOMOVI M WHERE M.CODCREDITO = C.CODCREDITO) = 0 " & _
        condiciones & "GROUP BY C.FECHA, CB.CODPLANCUENTA " & vbCrLf & _
        "ORDER BY C.FECHA, CB.CODPLANCUENTA "

        ' dr stays open on cnn for the whole outer loop while each group's queries run on cnn1;
        ' this nesting is why both connections are opened.
        Try
            ser = New ABD
            cnn = New SqlConnection
            cnn = ser.Abrir

            ser = New ABD
            cnn1 = New SqlConnection
            cnn1 = ser.Abrir

            'aquí debemos buscar el max cod asiento
            Dim codAsiento As Long = sentFuncion.MaximoMas1("CODASIENTO", "MOVIASIENTO", cnn)

            'para el asiento1 inicializamos el iterador en 1
            Dim codDetAsiento As Integer = 1

            'obtenemos el numero de movimiento
            Dim numMovimiento As Long = sentFuncion.MaximoMas1("NUMMOVIMIENTO", "MOVIASIENTO", cnn)

            'obtengo la cotizacion de la moneda
            dt = New DataTable
            dt = sentFuncion.Moneda_Cotizacion(codEmpresa, codMonedaPrincipal, Now.ToShortDateString).Tables("Table")

            cotizacion1 = dt.Rows(0).Item("Cotizacion1venta")
            'ahora le sacamos los puntos si tuviera
            'y cambiamos la coma por punto
            cotizacion1 = cotizacion1.Replace(".", "")
            cotizacion1 = cotizacion1.Replace(",", ".")

            cotizacion2 = dt.Rows(0).Item("Cotizacion2venta")
            'ahora le sacamos los puntos si tuviera
            'y cambiamos la coma por punto
            cotizacion2 = cotizacion2.Replace(".", "")
            cotizacion2 = cotizacion2.Replace(",", ".")

            cmd.Connection = cnn
            cmd.CommandText = sql
            dr = cmd.ExecuteReader()

            'antes de crear el asiento verificamos
            'que no haya campos que generen el asiento
            'para hacer esto verificamos si el DataReader
            'contiene registros
            Dim codSistema As Long = sentFuncion.Validar_Tabla("CODSISTEMAS", "SISTEMAS", "NUMSISTEMAS", _
                                                               4, codEmpresa)

            ' sql is cleared only after the reader has started, so the SELECT text has already
            ' been used. From here sql collects inserts and stays empty if no group is returned.
            sql = ""

            ' One iteration writes a whole entry: header, one debit line, the credit lines for the
            ' same group, and the links for its credits.
            While dr.Read()

                'recorremos créditos

                sql = sql & "INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, " & vbCrLf & _
                "CODUSUARIO, CODEMPRESA, CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, " & vbCrLf & _
                "COTIZACION1, COTIZACION2) " & vbCrLf & _
                "VALUES(" & codAsiento & ", " & sucursal & ", " & codSistema & ", 1, " & vbCrLf & _
                "" & codUsuario & ", " & codEmpresa & ", " & cenCosto & ", " & numMovimiento & ", GETDATE(), " & vbCrLf & _
                "" & codMonedaPrincipal & ", "

                ' With no fecha_asiento, each entry is dated with its group's credit date, in the
                ' text form dr returns. Otherwise every entry gets fecha_asiento.
                If fecha_asiento = "" Then
                    sql = sql & "'" & dr("FECHACREDITO") & "', " & cotizacion1 & ", " & cotizacion2 & ") " & vbCrLf
                Else
                    sql = sql & "'" & Replace(fecha_asiento, "'", "''") & "', " & cotizacion1 & ", " & cotizacion2 & ") " & vbCrLf
                End If


                'TOMAMOS LOS IMPORTE
                importeDebe = dr("IMPORTEDEBE")

                'Por las dudas verificamos que no tenga puntos y que la coma la
                'cambiemos por el punto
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


                sql = sql & "INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, " & vbCrLf & _
                "COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf & _
                "VALUES(" & codDetAsiento & ", " & codAsiento & ", " & cuentaD & ", " & vbCrLf & _
                "'" & comentarioD.Replace("'", "''") & "', " & importeDebe & ", 0) " & vbCrLf

                codDetAsiento += 1

                'ahora hacemos el insert en valanciacuenta del credito del banco
                'undiendolos por fecha para que tenga un importe más
                'pero diferente cuenta de haber

                'inicializamos sql con vacío
                sql1 = ""

                ' The credit lines are limited to the current group's date and bank account, so
                ' they sum to this entry's debit. The date is sent back as the client's text form
                ' of FECHACREDITO inside CAST, so the server must convert that text back to the
                ' same value for the equality to match.
                sql1 = "/*CREDITOS*/ " & vbCrLf & _
                "SELECT SUM((C.IMPORTE * C.COTIZACION1) + (C.EFECTIVO * C.COTIZACION1)) AS IMPORTEHABER, " & vbCrLf & _
                "MAX(TC.CODPLANCUENTA) AS CUENTAHABER " & vbCrLf & _
                "FROM CREDITOS C, CUENTABANCARIA CB, TIPOCREDITO TC " & vbCrLf & _
                "WHERE C.CODBANCO = CB.CODBANCO AND C.NUMCUENTA = CB.NUMCUENTA " & vbCrLf & _
                "AND C.CODTIPOCREDITO = TC.CODTIPOCREDITO " & vbCrLf & _
                "AND CB.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                "AND TC.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                "AND C.CODEMPRESA = " & codEmpresa & " " & vbCrLf & _
                "AND C.FECHA = CAST('" & dr("FECHACREDITO") & "' AS DATETIME) " & vbCrLf & _
                "AND CB.CODPLANCUENTA = " & dr("CUENTADEBE") & " " & vbCrLf & _
                "AND (SELECT COUNT(M.CODCREDITO) FROM MOVIASIENTOMOVI M WHERE M.CODCREDITO = C.CODCREDITO) = 0 " & _
                condiciones & _
                "GROUP BY TC.CODPLANCUENTA "

                'sentencia para construir
                cmd1.Connection = cnn1
                cmd1.CommandText = sql1
                ' cmd1 on cnn1 is used because dr is still being read on cnn.
                dr1 = cmd1.ExecuteReader()

                While dr1.Read()

                    'TOMAMOS LOS IMPORTE
                    importeHaber = dr1("IMPORTEHABER")

                    'Por las dudas verificamos que no tenga puntos y que la coma la
                    'cambiemos por el punto
                    importeHaber = importeHaber.Replace(".", "")
                    importeHaber = importeHaber.Replace(",", ".")

                    cuentaH = dr1("CUENTAHABER")

                    If fecha_asiento = "" Then
                        comentarioD = "Créditos Bancarios " & dr("FECHACREDITO")
                    Else
                        comentarioD = "Créditos Bancarios " & fechaDesde & " al " & fechaHasta
                    End If

                    sql = sql & "INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, " & vbCrLf & _
                    "COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf & _
                    "VALUES(" & codDetAsiento & ", " & codAsiento & ", " & cuentaH & ", " & vbCrLf & _
                    "'" & comentarioD.Replace("'", "''") & "', 0, " & importeHaber & ") " & vbCrLf

                    codDetAsiento += 1

                End While

                ' dr1 has to be closed before cmd1 opens the link reader on the same cnn1.
                dr1.Close()

                'cargamos sql1 con vacío porque arriba ya ejecutamos a sql1
                sql1 = ""
                ' Uses the same group filters as the credit query, so exactly the credits summed
                ' into this entry are linked to it.
                sql1 = "SELECT C.CODCREDITO AS CODCREDITO " & vbCrLf & _
                "FROM CREDITOS C, CUENTABANCARIA CB, TIPOCREDITO TC " & vbCrLf & _
                "WHERE (C.CODBANCO = CB.CODBANCO AND C.NUMCUENTA = CB.NUMCUENTA) " & vbCrLf & _
                "AND C.CODTIPOCREDITO = TC.CODTIPOCREDITO " & vbCrLf & _
                "AND CB.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                "AND TC.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                "AND C.FECHA = CAST('" & dr("FECHACREDITO") & "' AS DATETIME) " & vbCrLf & _
                "AND CB.CODPLANCUENTA = " & dr("CUENTADEBE") & " " & vbCrLf & _
                "AND (SELECT COUNT(M.CODCREDITO) FROM MOVIASIENTOMOVI M WHERE M.CODCREDITO = C.CODCREDITO) = 0 " & vbCrLf & _
                "AND C.CODEMPRESA = " & codEmpresa & " " & _
                condiciones


                Try

                    'sentencia para construir
                    cmd1.Connection = cnn1
                    cmd1.CommandText = sql1
                    dr1 = cmd1.ExecuteReader()

                    While dr1.Read()

                        sql = sql & "INSERT INTO MOVIASIENTOMOVI(CODCREDITO, CODASIENTO) " & vbCrLf & _
                        "VALUES(" & dr1("CODCREDITO") & ", " & _
                        codAsiento & ") " & vbCrLf

                    End While
                Catch ex As Exception
                    MsgBox(ex.ToString)
                    Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                Finally
                    dr1.Close()
                End Try

                ' The next group gets the next entry code, and its detail lines restart at 1.
                ' numMovimiento rises by one per entry alongside codAsiento.
                codAsiento = codAsiento + 1
                codDetAsiento = 1
                numMovimiento = numMovimiento + 1


            End While

            dr.Close()

            'preguntamos si luego de insertar un comprobante
            'el sql está vacío si es así quedaron aquellos 
            'comprobantes que no cumplieron la condición
            'es decir seguramente tenian todas las sucursales
            If sql = "" Then
                ' No group produced an entry. The outer Finally still closes both connections.
                Return "No existen comprobantes para la integración!"
            End If

            Try
                ' cnn is closed and reopened so the write transaction runs on a connection with no
                ' reader history. The outer Finally closes it again afterwards.
                ser.Cerrar(cnn)
                ser = New ABD
                cnn = New SqlConnection
                cnn = ser.Abrir
                ' The whole multi-entry batch commits or rolls back as one unit, so a failure
                ' leaves no partial set of entries or links.
                myTrans = cnn.BeginTransaction(IsolationLevel.Snapshot, "IntegracionCreditosUnAsiento")
                'sentencia para construir
                cmd.Connection = cnn
                cmd.Transaction = myTrans
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()
                myTrans.Commit()

            Catch ex As Exception
                MsgBox(ex.ToString)
                Try
                    myTrans.Rollback("IntegracionCreditosUnAsiento")
                Catch e As Exception
                    If myTrans IsNot Nothing AndAlso Not myTrans.Connection Is Nothing Then
                        MsgBox(e.ToString)
                        Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                    End If
                Finally

                End Try
                ' Every failure path returns the same error text, whether or not the rollback
                ' succeeded.
                Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"

            Finally
                ser.Cerrar(cnn)
            End Try

        Catch ex As Exception
            MsgBox(ex.ToString)
            Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
        Finally
            ser.Cerrar(cnn)
            ser.Cerrar(cnn1)
        End Try

        ' Reached only when the inner Try committed.
        Return "El proceso de integración ha culminado satisfactoriamente!"

    End Function

#End Region

#End Region

End Class
End Namespace
