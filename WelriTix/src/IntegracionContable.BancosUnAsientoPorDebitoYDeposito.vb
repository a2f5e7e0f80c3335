Imports System.Data.SqlClient

Namespace WelriTix
Partial Public Class IntegracionContable

#Region "Variables"

#End Region

#Region "Integración con Tabla Debito Bancario"
    ''' <summary>
    ''' Each bank debit of the company that has no asiento yet becomes its own asiento. Each asiento
    ''' has one header, a debe line on the debit type's account, a haber line on the bank account's
    ''' account, and a MOVIASIENTOMOVI link row. All inserts are concatenated into one SQL text and
    ''' run once in a single transaction. The result is a Spanish status message rather than an
    ''' exception, and any error is first shown with MsgBox.
    ''' </summary>
    Public Function DebitosBancariosUnAsientoPorDebito(ByVal codEmpresa As Long, ByVal codUsuario As Long, ByVal codMonedaPrincipal As Long, ByVal fecha_asiento As String)
        sql1 = ""
        ' GROUP BY CODDEBITO gives one row per debit. Both amounts are the same SUM(IMPORTE *
        ' COTIZACION1), so every asiento balances: IMPORTE 100 at COTIZACION1 7000 gives 700000 on
        ' each side. Debits whose bank account or debit type has no CODPLANCUENTA are left out,
        ' and so are debits already linked in MOVIASIENTOMOVI, which makes a rerun skip what was
        ' integrated. The class-level condiciones text is pasted in before GROUP BY, so it must
        ' continue the WHERE clause, for example starting with AND.
        sql1 = "/*DEBITOS*/ " & vbCrLf & _
        "SELECT MAX(D.CODDEBITO) AS CODDEBITO, " & vbCrLf & _
        "SUM(D.IMPORTE * D.COTIZACION1) AS IMPORTEHABER, " & vbCrLf & _
        "MAX(CB.CODPLANCUENTA) AS CUENTAHABER, " & vbCrLf & _
        "MAX(TD.CODPLANCUENTA) AS CUENTADEBE, " & vbCrLf & _
        "SUM(D.IMPORTE * D.COTIZACION1) AS IMPORTEDEBE, " & vbCrLf & _
        "CONVERT(VARCHAR(20),MAX(D.NUMBOLETA)) AS NUMBOLETA, " & vbCrLf & _
        "CONVERT(VARCHAR(10), MAX(D.FECHAVENCIMIENTO), 103) AS FECHADEBITO, " & vbCrLf & _
        "CAST(MAX(D.FECHAVENCIMIENTO) AS DATETIME) AS ORDENFECHA " & vbCrLf & _
        "FROM DEBITOS D, CUENTABANCARIA CB, TIPODEBITO TD " & vbCrLf & _
        "WHERE D.CODBANCO = CB.CODBANCO AND D.NUMCUENTA = CB.NUMCUENTA " & vbCrLf & _
        "AND D.CODTIPODEBITO = TD.CODTIPODEBITO " & vbCrLf & _
        "AND CB.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
        "AND TD.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
        "AND D.CODEMPRESA = " & codEmpresa & " " & vbCrLf & _
        "AND (SELECT COUNT(M.CODDEBITO) FROM MOVIASIENTOMOVI M WHERE M.CODDEBITO = D.CODDEBITO) = 0 " & _
        condiciones & "GROUP BY D.CODDEBITO  " & vbCrLf & _
        "ORDER BY  ORDENFECHA"

        Try
            ' cnn runs the debit query and later the transaction, and cnn1 is handed to the
            ' MaximoMas1 lookups. ser is replaced by a second instance, so the Finally blocks
            ' close both connections through that last instance.
            ser = New BD.ABD
            cnn = New SqlConnection
            cnn = ser.Abrir()

            ser = New BD.ABD
            cnn1 = New SqlConnection
            cnn1 = ser.Abrir()

            dt = New DataTable
            ' Rows(0) reads today's rate row for the main currency; if the lookup returns no row,
            ' the exception goes to the outer Catch and the error message is returned.
            dt = sentFuncion.Moneda_Cotizacion(codEmpresa, codMonedaPrincipal, Now.ToShortDateString).Tables("Table")
            cotizacion1 = dt.Rows(0).Item("Cotizacion1venta")
            ' The rate text becomes a SQL numeric literal by dropping dots and turning the comma
            ' into a dot: 7.250,75 becomes 7250,75 and then 7250.75. This relies on comma-decimal
            ' text.
            cotizacion1 = cotizacion1.Replace(".", "")
            cotizacion1 = cotizacion1.Replace(",", ".")

            cotizacion2 = dt.Rows(0).Item("Cotizacion2venta")
            cotizacion2 = cotizacion2.Replace(".", "")
            cotizacion2 = cotizacion2.Replace(",", ".")

            ' The starting header number and NUMMOVIMIENTO come from MaximoMas1 once, before the
            ' loop, and each debit then takes the next value. With a start of N, three debits read
            ' in date order get N, N+1 and N+2.
            Dim codAsientoCabecera As Long = sentFuncion.MaximoMas1("CODASIENTO", "MOVIASIENTO", cnn1)
            Dim codMovimiento As Long = 1
            Dim maxMovimiento As Long = sentFuncion.MaximoMas1("NUMMOVIMIENTO", "MOVIASIENTO", cnn1)

            cmd.Connection = cnn
            cmd.CommandText = sql1
            ' The reader stays open on cnn until dr.Close, and cnn cannot run the insert batch
            ' while it is open.
            dr = cmd.ExecuteReader
            Dim codSistema As Long = sentFuncion.Validar_Tabla("CODSISTEMAS", "SISTEMAS", "NUMSISTEMAS", 4, codEmpresa)

            ' sql is reused as the insert accumulator, so an empty value after the loop means the
            ' query returned no debit.
            sql = ""
            While dr.Read = True
                ' sucursal and cenCosto are class-level values. CODMODULO is fixed at 1.
                ' FECHADEBITO is dd/mm/yyyy text (CONVERT style 103) quoted as a literal, so the
                ' server's date format setting decides how it is read.
                sql = sql & "INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, " & vbCrLf & _
                            "CODUSUARIO, CODEMPRESA, CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, " & vbCrLf & _
                            "COTIZACION1, COTIZACION2) " & vbCrLf & _
                            "VALUES(" & codAsientoCabecera & ", " & sucursal & ", " & codSistema & ", 1, " & vbCrLf & _
                            "" & codUsuario & ", " & codEmpresa & ", " & cenCosto & ", " & maxMovimiento & ", GETDATE(), " & vbCrLf & _
                            "" & codMonedaPrincipal & ", '" & dr("FECHADEBITO") & "', " & cotizacion1 & ", " & cotizacion2 & ") " & vbCrLf
                ' The reader value is turned into text and normalised like the rates, for example
                ' 700000,5 becomes 700000.5.
                importeDebe = dr("IMPORTEDEBE")
                importeDebe = importeDebe.Replace(".", "")
                importeDebe = importeDebe.Replace(",", ".")
                cuentaD = dr("CUENTADEBE")
                comentarioD = "Débito Bancario s/ cheque Nº " & dr("NUMBOLETA")
                ' Doubling single quotes keeps a quote inside NUMBOLETA from ending the
                ' COMMENTARIO literal.
                sql = sql & "INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, " & vbCrLf & _
                "COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf & _
                "VALUES(" & codMovimiento & ", " & codAsientoCabecera & ", " & cuentaD & ", " & vbCrLf & _
                "'" & comentarioD.Replace("'", "''") & "', " & importeDebe & ", 0) " & vbCrLf
                ' Detail lines are numbered within each asiento: 1 is the debe line and 2 is the
                ' haber line.
                codMovimiento = codMovimiento + 1
                importeHaber = dr("IMPORTEHABER")
                importeHaber = importeHaber.Replace(".", "")
                importeHaber = importeHaber.Replace(",", ".")
                cuentaH = dr("CUENTAHABER")
                comentarioD = "Débito Bancario s/ cheque Nº " & dr("NUMBOLETA")
                sql = sql & "INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, " & vbCrLf & _
                "COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf & _
                "VALUES(" & codMovimiento & ", " & codAsientoCabecera & ", " & cuentaH & ", " & vbCrLf & _
                "'" & comentarioD.Replace("'", "''") & "' , 0, " & importeHaber & ") " & vbCrLf
                ' The link row is what the NOT-yet-integrated subquery checks, so this debit will
                ' not be picked up again.
                sql = sql & "INSERT INTO MOVIASIENTOMOVI(CODDEBITO, CODASIENTO) " & vbCrLf & _
                "VALUES(" & dr("CODDEBITO") & ", " & codAsientoCabecera & ") " & vbCrLf

                ' The loop advances to the next asiento's numbers and restarts detail numbering at
                ' 1.
                codAsientoCabecera = codAsientoCabecera + 1
                codMovimiento = 1
                maxMovimiento = maxMovimiento + 1
            End While
            ' The reader is closed here because cnn must be free before it can run the batch.
            dr.Close()
            If sql = "" Then
                DebitosBancariosUnAsientoPorDebito = "No existen comprobantes para la integración!"
                Exit Function
            Else
                Try
                    ' One named transaction covers every asiento, so a failing insert leaves none
                    ' written. Snapshot isolation has to be enabled on the database or this call
                    ' fails.
                    myTrans = cnn.BeginTransaction(IsolationLevel.Snapshot, "IntegracionDebitoUnAsiento")
                    cmd.Connection = cnn
                    cmd.Transaction = myTrans
                    cmd.CommandText = sql
                    cmd.ExecuteNonQuery()
                    myTrans.Commit()
                Catch ex As Exception
                    MsgBox(ex.ToString)
                    Try
                        ' On failure the named transaction is rolled back. Both the nested branch
                        ' and the following lines return the same error message, and Exit Function
                        ' still runs both Finally blocks.
                        If myTrans IsNot Nothing Then myTrans.Rollback("IntegracionDebitoUnAsiento")
                    Catch ex2 As Exception
                        If Not myTrans.Connection Is Nothing Then
                            MsgBox(ex2.ToString)
                            DebitosBancariosUnAsientoPorDebito = "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                            Exit Function
                        End If
                    End Try
                    DebitosBancariosUnAsientoPorDebito = "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                    Exit Function
                Finally
                    ser.Cerrar(cnn)
                End Try
            End If
        Catch ex As Exception
            MsgBox(ex.ToString)
            DebitosBancariosUnAsientoPorDebito = "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
            Exit Function
        Finally
            ' The connections are released on every exit path, including the early Exit Function
            ' returns.
            ser.Cerrar(cnn)
            ser.Cerrar(cnn1)
        End Try
        ' This line is reached only when the batch committed, or when the inner Catch was skipped.
        DebitosBancariosUnAsientoPorDebito = "El proceso de integración ha culminado satisfactoriamente!"
    End Function

#End Region

#Region "Integración con Tabla Crédito Bancario"
    ''' <summary>
    ''' Same scheme as the debit integration, applied to bank credits. The debe line goes to the
    ''' bank account's plan account, the haber line to the credit type's account, and the amount
    ''' adds the cash part.
    ''' </summary>
    Public Function CreditosBancariosUnAsientoPorDeposito(ByVal codEmpresa As Long, ByVal codUsuario As Long, ByVal codMonedaPrincipal As Long, ByVal fecha_asiento As String)
        sql = ""
        ' Each credit row totals SUM(IMPORTE * COTIZACION1 + EFECTIVO * COTIZACION1): IMPORTE 500
        ' and EFECTIVO 200 at COTIZACION1 1 give 700 on both sides. Credits already in
        ' MOVIASIENTOMOVI are excluded. FECHACREDITO is not passed through CONVERT as the debit
        ' date is, so the quoted literal is whatever text the reader value turns into. condiciones
        ' must continue the WHERE clause.
        sql = "/*CREDITOS*/ " & vbCrLf & _
        "SELECT MAX(C.CODCREDITO) AS CODCREDITO, " & vbCrLf & _
        "SUM((C.IMPORTE * C.COTIZACION1) + (C.EFECTIVO * C.COTIZACION1)) AS IMPORTEDEBE, " & vbCrLf & _
        "SUM((C.IMPORTE * C.COTIZACION1) + (C.EFECTIVO * C.COTIZACION1)) AS IMPORTEHABER, " & vbCrLf & _
        "MAX(CB.CODPLANCUENTA) AS CUENTADEBE,  " & vbCrLf & _
        "MAX(TC.CODPLANCUENTA) AS CUENTAHABER, " & vbCrLf & _
        "MAX(C.NUMDEPOSITO) AS NUMDEPOSITO, " & vbCrLf & _
        "MAX(C.FECHA) AS FECHACREDITO, " & vbCrLf & _
        "CAST(MAX(C.FECHA) AS DATETIME) AS ORDENFECHA " & vbCrLf & _
        "FROM CREDITOS C, CUENTABANCARIA CB, TIPOCREDITO TC " & vbCrLf & _
        "WHERE C.CODBANCO = CB.CODBANCO AND C.NUMCUENTA = CB.NUMCUENTA " & vbCrLf & _
        "AND C.CODTIPOCREDITO = TC.CODTIPOCREDITO " & vbCrLf & _
        "AND CB.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
        "AND TC.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
        "AND C.CODEMPRESA = " & codEmpresa & " " & vbCrLf & _
        "AND (SELECT COUNT(M.CODCREDITO) FROM MOVIASIENTOMOVI M WHERE M.CODCREDITO = C.CODCREDITO) = 0 " & _
        condiciones & "GROUP BY C.CODCREDITO " & vbCrLf & _
        "ORDER BY ORDENFECHA "
        Try
            ser = New BD.ABD
            cnn = New SqlConnection
            cnn = ser.Abrir()

            ser = New BD.ABD
            cnn1 = New SqlConnection
            cnn1 = ser.Abrir()
            ' Here the numbering lookups use cnn, before the reader is opened on it.
            Dim codCodigo As Long = sentFuncion.MaximoMas1("CODASIENTO", "MOVIASIENTO", cnn)
            Dim codMovimiento As Integer = 1
            Dim maxMovimiento As Long = sentFuncion.MaximoMas1("NUMMOVIMIENTO", "MOVIASIENTO", cnn)

            dt = New DataTable
            dt = sentFuncion.Moneda_Cotizacion(codEmpresa, codMonedaPrincipal, Now.ToShortDateString).Tables("Table")
            cotizacion1 = dt.Rows(0).Item("Cotizacion1venta")
            cotizacion1 = cotizacion1.Replace(".", "")
            cotizacion1 = cotizacion1.Replace(",", ".")

            cotizacion2 = dt.Rows(0).Item("Cotizacion2venta")
            cotizacion2 = cotizacion2.Replace(".", "")
            cotizacion2 = cotizacion2.Replace(",", ".")


            ' sql still holds the query text at this point; it is cleared only after the reader
            ' has been opened.
            cmd.Connection = cnn
            cmd.CommandText = sql
            dr = cmd.ExecuteReader
            Dim codSistema As Long = sentFuncion.Validar_Tabla("CODSISTEMAS", "SISTEMAS", "NUMSISTEMAS", 4, codEmpresa)

            sql = ""
            While dr.Read = True
                sql = sql & "INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, " & vbCrLf & _
                            "CODUSUARIO, CODEMPRESA, CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, " & vbCrLf & _
                            "COTIZACION1, COTIZACION2) " & vbCrLf & _
                            "VALUES(" & codCodigo & ", " & sucursal & ", " & codSistema & ", 1, " & vbCrLf & _
                            "" & codUsuario & ", " & codEmpresa & ", " & cenCosto & ", " & maxMovimiento & ", GETDATE(), " & vbCrLf & _
                            "" & codMonedaPrincipal & ", '" & dr("FECHACREDITO") & "', " & cotizacion1 & ", " & cotizacion2 & ") " & vbCrLf
                importeDebe = dr("IMPORTEDEBE")
                importeDebe = importeDebe.Replace(".", "")
                importeDebe = importeDebe.Replace(",", ".")
                cuentaD = dr("CUENTADEBE")
                ' Single quotes in the comment are doubled before the text is embedded.
                comentarioD = "Crédito Bancario s/ boleta Nº " & dr("NUMDEPOSITO")
                sql = sql & "INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, " & vbCrLf & _
                "COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf & _
                "VALUES(" & codMovimiento & ", " & codCodigo & ", " & cuentaD & ", " & vbCrLf & _
                "'" & comentarioD.Replace("'", "''") & "', " & importeDebe & ", 0) " & vbCrLf
                codMovimiento = codMovimiento + 1
                importeHaber = dr("IMPORTEHABER")
                importeHaber = importeHaber.Replace(".", "")
                importeHaber = importeHaber.Replace(",", ".")
                cuentaH = dr("CUENTAHABER")
                comentarioD = "Crédito Bancario s/ boleta Nº " & dr("NUMDEPOSITO")
                sql = sql & "INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, " & vbCrLf & _
                "COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf & _
                "VALUES(" & codMovimiento & ", " & codCodigo & ", " & cuentaH & ", " & vbCrLf & _
                "'" & comentarioD.Replace("'", "''") & "', 0, " & importeHaber & ") " & vbCrLf
                codMovimiento = codMovimiento + 1
                sql = sql & "INSERT INTO MOVIASIENTOMOVI(CODCREDITO, CODASIENTO) " & vbCrLf & _
                "VALUES(" & dr("CODCREDITO") & ", " & codCodigo & ") " & vbCrLf

                ' The loop moves to the next asiento number and NUMMOVIMIENTO and restarts detail
                ' numbering.
                codCodigo = codCodigo + 1
                codMovimiento = 1
                maxMovimiento = maxMovimiento + 1
            End While
            dr.Close()
            If sql = "" Then
                CreditosBancariosUnAsientoPorDeposito = "No existen comprobantes para la integración!"
                Exit Function
            Else
                Try
                    ' The read connection is closed and a new one is opened, so the transaction
                    ' starts on a connection that has run nothing else in this call.
                    ser.Cerrar(cnn)
                    ser = New BD.ABD
                    cnn = New SqlConnection
                    cnn = ser.Abrir()
                    ' The named snapshot transaction makes the whole insert batch commit or roll
                    ' back as one unit.
                    myTrans = cnn.BeginTransaction(IsolationLevel.Snapshot, "IntegracionCreditoPorDep")
                    cmd.Connection = cnn
                    cmd.Transaction = myTrans
                    cmd.CommandText = sql
                    cmd.ExecuteNonQuery()
                    myTrans.Commit()
                Catch ex As Exception
                    MsgBox(ex.ToString)
                    Try
                        ' The rollback uses the transaction name given above. Either branch
                        ' returns the same error message.
                        If myTrans IsNot Nothing Then myTrans.Rollback("IntegracionCreditoPorDep")
                    Catch ex2 As Exception
                        If Not myTrans.Connection Is Nothing Then
                            MsgBox(ex2.ToString)
                            CreditosBancariosUnAsientoPorDeposito = "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                            Exit Function
                        End If
                    End Try
                    CreditosBancariosUnAsientoPorDeposito = "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                    Exit Function
                Finally
                    ser.Cerrar(cnn)
                End Try
            End If
        Catch ex As Exception
            MsgBox(ex.ToString)
            CreditosBancariosUnAsientoPorDeposito = "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
            Exit Function
        Finally
            ' Both connections are closed on every exit path, including Exit Function.
            ser.Cerrar(cnn)
            ser.Cerrar(cnn1)
        End Try
        CreditosBancariosUnAsientoPorDeposito = "El proceso de integración ha culminado satisfactoriamente!"
    End Function
#End Region

End Class
End Namespace
