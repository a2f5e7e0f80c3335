Imports BD.ABD
Imports System.Data
Imports System.Data.SqlClient
Imports System.Math
Imports System.Object
Namespace WelriTix
Partial Public Class IntegracionContable

    ''' <summary>
    ''' Builds one T-SQL script that, on the server, turns each cash outflow not yet posted into a
    ''' journal entry: a MOVIASIENTO header, a MOVIASIENTOMOVI link and MOVIASIENTODET lines. The
    ''' script runs in a single transaction, and the method returns a message based on the number of
    ''' outflows processed. condicionesCobranzas is inserted into the cursor's WHERE clause right
    ''' after the payment-form account check, so it must be empty or start with AND.
    ''' </summary>
    Public Function EgresosCajaHasta17112022(ByVal codEmpresa As Long _
                                                      , ByVal codUsuario As Long _
                                                      , ByVal CodModulo As Long _
                                                      , ByVal candecimalesimporte As Integer _
                                                      , ByVal codMonedaPrincipal As Long _
                                                      , ByVal CodSucursal As Long _
                                                      , ByVal CodCentroCosto As Long _
                                                      , ByVal condicionesCobranzas As String _
                                                      , ByVal Tipo As Byte) As String
        '-------EGRESOS------
        'EGRESOS------
        dt = New DataTable
        ' Loads the principal currency's rates for today. Rows(0) is read before the Try, so a
        ' missing rate row raises an exception to the caller instead of producing a message.
        dt = sentFuncion.Moneda_Cotizacion(codEmpresa, codMonedaPrincipal, Now.ToShortDateString).Tables("Table")

        ' The sale rates become @COTIZACION1P and @COTIZACION2P, which are stamped on every entry
        ' header. The comma-to-point conversion assumes comma-decimal formatting, so '6.950,50'
        ' gives '6950.50'.
        cotizacion1 = dt.Rows(0)!Cotizacion1venta
        cotizacion1 = cotizacion1.Replace(".", "")
        cotizacion1 = cotizacion1.Replace(",", ".")
        cotizacion2 = dt.Rows(0)!Cotizacion2venta
        cotizacion2 = cotizacion2.Replace(".", "")
        cotizacion2 = cotizacion2.Replace(",", ".")

        ' The script selects the company's outflows whose payment form is not 'CHE' and that are
        ' not referenced by COMPRASFORMAPAGO. It also requires that both the payment form and the
        ' outflow type have an account and that no MOVIASIENTOMOVI row exists yet, so reruns skip
        ' outflows already posted. Outflows are processed in movement date-time order. Line
        ' comments read the type description, ' Nº: ', the outflow code and the observation, cut
        ' to 80 characters.
        sql = ""
        ' @CODASIENTO and @NUMMOVIMIENTO start at MAX + 1 of MOVIASIENTO (1 on an empty table) and
        ' rise by one per outflow, so entry numbers follow date order. Each header uses the
        ' principal currency, today's rates and the largest cost centre of the outflow's branch.
        ' Debit lines sum IMPORTE * COTIZACION1 per outflow-type account and credit lines per
        ' payment-form account, so 500 at a rate of 7000 gives 3,500,000 on both sides. Column
        ' aliases in the detail cursors do not match the variables fetched into; the FETCH target
        ' and VALUES order decide debit or credit.
        sql = " DECLARE @CODEGRESO NUMERIC(18),@CODMONEDA NUMERIC(18) " & vbCrLf & _
              " DECLARE @CODSUCURSAL NUMERIC(5), @CODCLIENTE NUMERIC(18) " & vbCrLf & _
              " DECLARE @CODCOMPROBANTE NUMERIC(18), @FECHAEGRESO DATETIME, @FECHAPROCESO DATETIME " & vbCrLf & _
              " DECLARE @COTIZACION1 NUMERIC(18,5), @COTIZACION2 NUMERIC(18,5) " & vbCrLf & _
              " DECLARE @COTIZACION1P NUMERIC(18,5), @COTIZACION2P NUMERIC(18,5),@CODMONEDAP NUMERIC(18) " & vbCrLf & _
              " DECLARE @EMPRESA NUMERIC(18),@USUARIO NUMERIC(18), @CENTROCOSTO NUMERIC(9) " & vbCrLf & _
              " DECLARE @CANDECIMALES INTEGER, @CANDECIMALESIMPORTE INTEGER, @DECIMALES INTEGER " & vbCrLf & _
              " DECLARE @CODASIENTO NUMERIC(18), @COMENTARIOD VARCHAR(100),@COMENTARIOH VARCHAR(100) " & vbCrLf & _
              " DECLARE @CUENTAHABER  NUMERIC(18), @CUENTADEBE NUMERIC(18), @ORDENFECHA DATETIME " & vbCrLf & _
              " DECLARE @MONEDAPRINCIPAL NUMERIC(18), @NUMMOVIMIENTO NUMERIC(18), @CODSISTEMAS NUMERIC(18) " & vbCrLf & _
              " DECLARE @CODMODULO NUMERIC(18), @CODDETASIENTO NUMERIC(18), @IMPORTEDEBE NUMERIC(18,5), @IMPORTEHABER NUMERIC(18,5), @CLIENTE VARCHAR(80) " & vbCrLf & _
              " DECLARE @CONTADOR NUMERIC(18),@TIPOASIENTO INT, @DESTIPOEGRESO VARCHAR(100) " & vbCrLf & _
              " SET @CONTADOR = 0 " & vbCrLf & _
              " SET @EMPRESA = " & codEmpresa & " " & vbCrLf & _
              " SET @USUARIO =  " & codUsuario & " " & vbCrLf & _
              " SET @CANDECIMALESIMPORTE =  " & candecimalesimporte & " " & vbCrLf & _
              " SET @MONEDAPRINCIPAL =  " & codMonedaPrincipal & " " & vbCrLf & _
              " SET @COTIZACION1P = " & cotizacion1 & " " & vbCrLf & _
              " SET @COTIZACION2P = " & cotizacion2 & " " & vbCrLf & _
              " /*CAJA EGRESOS*/ " & vbCrLf & _
              " DECLARE CURSOREGRESOS CURSOR STATIC FOR " & vbCrLf & _
              " SELECT (CE.CODEGRESO) AS CODEGRESO, " & vbCrLf & _
              " SU.CODSUCURSAL AS CODSUCURSAL, " & vbCrLf & _
              " CAST(CONVERT(VARCHAR(10),(CE.FECHAMOVIMIENTO), 103) AS DATETIME) AS FECHAEGRESO, CAST(CONVERT(VARCHAR(10),(CE.FECHAPROCESO), 103) AS DATETIME) AS FECHAPROCESO, " & vbCrLf & _
              " CAST((CE.FECHAMOVIMIENTO) AS DATETIME) AS ORDENFECHA, '' AS CLIENTE, " & vbCrLf & _
              " 0 AS TIPOASIENTO, RTRIM(TE.DESTIPOEGRESO) AS DESTIPOEGRESO " & vbCrLf & _
              " FROM CAJAEGRESOS CE " & vbCrLf & _
              " INNER JOIN TIPOFORMACOBRO TF ON TF.CODFORCOBRO = CE.CODFORCOBRO " & vbCrLf & _
              " INNER JOIN TIPOEGRESO TE ON TE.CODTIPOEGRESO = CE.CODTIPOEGRESO " & vbCrLf & _
              " INNER JOIN CAJA CA ON CA.NUMCAJA = CE.NUMCAJA " & vbCrLf & _
              " INNER JOIN SUCURSAL SU ON CA.CODSUCURSAL = SU.CODSUCURSAL " & vbCrLf & _
              " WHERE CE.CODEMPRESA = @EMPRESA " & vbCrLf & _
              " " & vbCrLf & _
              " AND TF.NUMFORCOBRO <> 'CHE' " & vbCrLf & _
              " and (select COUNT(CODEGRESO) from COMPRASFORMAPAGO cf where cf.CODEGRESO = ce.CODEGRESO)=0 " & vbCrLf & _
              " " & vbCrLf & _
              " AND TF.CODPLANCUENTA IS NOT NULL " & condicionesCobranzas & " " & vbCrLf & _
              " AND TE.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
              " AND (SELECT COUNT(MA.CODEGRESO) FROM MOVIASIENTOMOVI MA WHERE MA.CODEGRESO = CE.CODEGRESO AND MA.CODEGRESO IS NOT NULL) = 0 " & vbCrLf & _
              " ORDER BY ORDENFECHA " & vbCrLf & _
              " SET @CODASIENTO = (SELECT ISNULL(MAX(CODASIENTO),0) + 1 FROM MOVIASIENTO) " & vbCrLf & _
              " SET @NUMMOVIMIENTO = (SELECT ISNULL(MAX(NUMMOVIMIENTO),0) + 1 FROM MOVIASIENTO) " & vbCrLf & _
              " SET @CODSISTEMAS = (SELECT MAX(CODSISTEMAS) FROM SISTEMAS WHERE NUMSISTEMAS = '8' AND CODEMPRESA = @EMPRESA) " & vbCrLf & _
              " SET @CODMODULO =  " & CodModulo & " " & vbCrLf & _
              " OPEN CURSOREGRESOS " & vbCrLf & _
              " FETCH NEXT FROM CURSOREGRESOS INTO @CODEGRESO, @CODSUCURSAL, @FECHAEGRESO, @FECHAPROCESO, @ORDENFECHA, @CLIENTE, @TIPOASIENTO, @DESTIPOEGRESO " & vbCrLf & _
              " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
              " BEGIN " & vbCrLf & _
              " SET @CENTROCOSTO = (SELECT MAX(CODCENTRO) FROM CENTROCOSTO WHERE CODSUCURSAL = @CODSUCURSAL) " & vbCrLf & _
              " SET @CONTADOR = @CONTADOR + 1 " & vbCrLf & _
              " SELECT @DECIMALES = DECIMALES FROM MONEDA WHERE  CODMONEDA = @CODMONEDA AND CODEMPRESA = @EMPRESA " & vbCrLf & _
              " SET @CANDECIMALES = 0 " & vbCrLf & _
              " SET @CODDETASIENTO = 0 " & vbCrLf & _
              " /*MOVIASIENTO*/ " & vbCrLf & _
              " INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, " & vbCrLf & _
              " CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2, TIPO) " & vbCrLf & _
              " VALUES(@CODASIENTO,@CODSUCURSAL,@CODSISTEMAS, @CODMODULO, @USUARIO,@EMPRESA, " & vbCrLf & _
              " @CENTROCOSTO, @NUMMOVIMIENTO,GETDATE(),@MONEDAPRINCIPAL,@FECHAEGRESO,@COTIZACION1P,@COTIZACION2P, @TIPOASIENTO) " & vbCrLf & _
              " /*MOVIASIENTOMOVI*/ " & vbCrLf & _
              " INSERT INTO MOVIASIENTOMOVI(CODEGRESO, CODASIENTO) " & vbCrLf & _
              " VALUES(@CODEGRESO, @CODASIENTO) " & vbCrLf & _
              " /* Cursor Detalle DEBE */ " & vbCrLf & _
              " DECLARE CURSORDETALLEDEBE CURSOR STATIC FOR " & vbCrLf & _
              " SELECT TE.CODPLANCUENTA AS CUENTAHABER, " & vbCrLf & _
              " SUM(CE.IMPORTE * CE.COTIZACION1) AS IMPORTEHABER, RTRIM(MAX(CE.OBSERVACION)) " & vbCrLf & _
              " FROM CAJAEGRESOS CE " & vbCrLf & _
              " INNER JOIN TIPOEGRESO TE ON CE.CODTIPOEGRESO  = TE.CODTIPOEGRESO " & vbCrLf & _
              " WHERE CE.CODEGRESO = @CODEGRESO " & vbCrLf & _
              " GROUP BY TE.CODPLANCUENTA " & vbCrLf & _
              " OPEN CURSORDETALLEDEBE " & vbCrLf & _
              " FETCH NEXT FROM CURSORDETALLEDEBE INTO @CUENTADEBE, @IMPORTEDEBE, @COMENTARIOH " & vbCrLf & _
              " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
              " BEGIN " & vbCrLf & _
              " /*MOVIASIENTODET*/ " & vbCrLf & _
              " SET @COMENTARIOD = SUBSTRING(@DESTIPOEGRESO + ' Nº: ' + CONVERT(VARCHAR, @CODEGRESO) + ' ' + @COMENTARIOH, 1, 80) " & vbCrLf & _
              " SET @COMENTARIOH = SUBSTRING(@DESTIPOEGRESO + ' Nº: ' + CONVERT(VARCHAR, @CODEGRESO) + ' ' + @COMENTARIOH, 1, 80) " & vbCrLf & _
              " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf & _
              " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf & _
              " VALUES (@CODDETASIENTO, @CODASIENTO, @CUENTADEBE, @COMENTARIOH, @IMPORTEDEBE, 0) " & vbCrLf & _
              " FETCH NEXT FROM CURSORDETALLEDEBE INTO @CUENTADEBE, @IMPORTEDEBE, @COMENTARIOH " & vbCrLf & _
              " END " & vbCrLf & _
              " CLOSE CURSORDETALLEDEBE " & vbCrLf & _
              " DEALLOCATE CURSORDETALLEDEBE " & vbCrLf & _
              " /* Cursor Detalle HABER */ " & vbCrLf & _
              " DECLARE CURSORDETALLE CURSOR STATIC FOR " & vbCrLf & _
              " SELECT TC.CODPLANCUENTA AS CUENTADEBE, SUM(CE.IMPORTE * CE.COTIZACION1) AS IMPORTEDEBE, RTRIM(MAX(CE.OBSERVACION)) " & vbCrLf & _
              " FROM CAJAEGRESOS CE " & vbCrLf & _
              " INNER JOIN TIPOFORMACOBRO TC ON TC.CODFORCOBRO = CE.CODFORCOBRO " & vbCrLf & _
              " WHERE CE.CODEGRESO = @CODEGRESO " & vbCrLf & _
              " GROUP BY TC.CODPLANCUENTA " & vbCrLf & _
              " OPEN CURSORDETALLE " & vbCrLf & _
              " FETCH NEXT FROM CURSORDETALLE INTO @CUENTAHABER, @IMPORTEHABER, @COMENTARIOH " & vbCrLf & _
              " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
              " BEGIN " & vbCrLf & _
              " /*MOVIASIENTODET*/ " & vbCrLf & _
              " SET @COMENTARIOD = SUBSTRING(@DESTIPOEGRESO + ' Nº: ' + CONVERT(VARCHAR, @CODEGRESO) + ' ' + @COMENTARIOH, 1, 80) " & vbCrLf & _
              " SET @COMENTARIOH = SUBSTRING(@DESTIPOEGRESO + ' Nº: ' + CONVERT(VARCHAR, @CODEGRESO) + ' ' + @COMENTARIOH, 1, 80) " & vbCrLf & _
              " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf & _
              " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf & _
              " VALUES (@CODDETASIENTO, @CODASIENTO, @CUENTAHABER, @COMENTARIOH, 0, @IMPORTEHABER) " & vbCrLf & _
              " FETCH NEXT FROM CURSORDETALLE INTO @CUENTAHABER, @IMPORTEHABER, @COMENTARIOH " & vbCrLf & _
              " END " & vbCrLf & _
              " CLOSE CURSORDETALLE " & vbCrLf & _
              " DEALLOCATE CURSORDETALLE " & vbCrLf & _
              " SET @CODASIENTO = @CODASIENTO + 1 " & vbCrLf & _
              " FETCH NEXT FROM CURSOREGRESOS INTO @CODEGRESO, @CODSUCURSAL, @FECHAEGRESO, @FECHAPROCESO, @ORDENFECHA, @CLIENTE, @TIPOASIENTO, @DESTIPOEGRESO " & vbCrLf & _
              " SET @NUMMOVIMIENTO = @NUMMOVIMIENTO + 1 " & vbCrLf & _
              " END " & vbCrLf & _
              " CLOSE CURSOREGRESOS " & vbCrLf & _
              " DEALLOCATE CURSOREGRESOS " & vbCrLf & _
              " SELECT @CONTADOR AS CONTADOR "
        Try

            ser = New BD.ABD
            cnn = New SqlConnection
            cnn = ser.Abrir
            ' Snapshot isolation is accepted by SQL Server only when the database allows it.
            ' Otherwise the script fails, and the catch path rolls back and returns the error
            ' message.
            myTrans = cnn.BeginTransaction(IsolationLevel.Snapshot, "IntegracionEgresos")
            cmd.Connection = cnn
            cmd.Transaction = myTrans
            cmd.CommandText = sql
            ' CommandTimeout is in seconds, so 300000 allows about 83 hours.
            cmd.CommandTimeout = 300000
            ' Inserts and cursor fetches return no result sets, so the first row dr reads comes
            ' from the final SELECT of @CONTADOR, which counts the outflows posted.
            dr = cmd.ExecuteReader
            Dim msg As String = ""
            Dim NumCantComprobantes As Long
            Try
                dr.Read()
                NumCantComprobantes = dr("CONTADOR")
            Catch ex As Exception
                Throw
            Finally
                ' The reader is closed before Commit because the connection cannot run other
                ' commands while a reader is open on it.
                dr.Close()
            End Try
            ' A count of 0 still commits; in that case the script inserted nothing.
            If NumCantComprobantes = 0 Then
                msg = "No existen comprobantes para la integración!"
            Else
                ' detalleDevolucion is class state that chooses between a message with the count,
                ' such as 'Se han Integrado 3 Comprobantes...', and a generic one.
                If detalleDevolucion = True Then
                    msg = "Se han Integrado " & NumCantComprobantes & " Comprobantes..."
                Else
                    msg = "Registros Generados..."
                End If

            End If
            myTrans.Commit()
            Return msg
        Catch ex As Exception
            MsgBox(ex.ToString)
            Try
                ' Rollback runs only when myTrans is set. If the rollback fails while a connection
                ' remains, the message is returned from the handler; otherwise it is returned just
                ' after, so every failure returns the same text. The Finally closes the connection
                ' on all paths.
                If myTrans IsNot Nothing Then myTrans.Rollback("IntegracionEgresos")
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
    End Function

End Class
End Namespace
