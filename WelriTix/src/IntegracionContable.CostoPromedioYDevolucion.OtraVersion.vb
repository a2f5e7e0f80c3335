Imports BD.ABD
Imports System.Data.SqlClient
Imports System.Data

Namespace WelriTix
Partial Public Class IntegracionContable

    'VENTA------------------------------3

    Public Function CostoVentasCostoPromedioCompras(ByVal codEmpresa As Long, ByVal codSucursal As Long, ByVal codUsuario As Long, ByVal codMonedaPrincipal As Long) As String
        ' Builds one journal entry for the cost of goods sold on pending sales. It debits each
        ' product's CUENTACOSTO and credits its CUENTAMERCADERIA with the same average-cost
        ' amount. Then it links every included sale to the entry through MOVIASIENTOMOVI. The sql,
        ' sql1, cmd, dr, ser and connection variables are class-level state, reused here and again
        ' by CostoDevolucion.
        sql = ""
        ' The cursor copies each sale line into @TABLA, and the final SELECT sums it per cost
        ' account. For example, lines costing 10*3*1=30 and 5*2*1=10 on the same account give one
        ' row of 40. The sucursal field follows S.NUMSUCURSAL with no operator, so it has to
        ' supply its own comparison. The condiciones field is placed before ORDER BY, so it must
        ' be empty or continue the WHERE clause. Sales that already have a MOVIASIENTOMOVI row are
        ' skipped, which keeps a sale from being integrated twice.
        sql = "/*DEBECOSTO*/ " & _
        "DECLARE @CODVENTA NUMERIC(18) " & _
        " DECLARE @FECHAVENTA DATETIME " & _
        " DECLARE @CODPRODUCTO NUMERIC(18) " & _
        " DECLARE @CANTIDADVENTA NUMERIC(18,5) " & _
        " DECLARE @COTIZACION1 NUMERIC(18,5) " & _
        " DECLARE @CUENTACOSTO NUMERIC(25) " & _
        " DECLARE @COSTOPP NUMERIC(18,5) " & _
        " DECLARE @IMPORTEDEBE NUMERIC(18,5) " & _
        " DECLARE @TABLA TABLE( " & _
        " CODVENTA NUMERIC(18), " & _
        " IMPORTEDEBE NUMERIC(18,5), " & _
        " CUENTADEBE NUMERIC(25)) " & _
        " DECLARE COSTOVENTADEBE CURSOR STATIC FOR " & _
        " SELECT VD.CODVENTA AS CODVENTA, " & _
        " V.FECHAVENTA AS FECHAVENTA, " & _
        " VD.CODPRODUCTO AS CODPRODUCTO, " & _
        " VD.CANTIDADVENTA AS CANTIDADVENTA, " & _
        " P.CUENTACOSTO AS CUENTACOSTO, " & _
        " VD.COSTOPROMEDIO * VD.CANTIDADVENTA * V.COTIZACION1 AS COSTOPP " & _
        " FROM VENTAS V, SUCURSAL S, VENTASDETALLE VD, PRODUCTOS P " & _
        " WHERE V.CODVENTA = VD.CODVENTA " & _
        " AND V.CODSUCURSAL = S.CODSUCURSAL " & _
        " AND VD.CODPRODUCTO = P.CODPRODUCTO " & _
        " AND P.CUENTACOSTO IS NOT NULL " & _
        " AND P.CUENTAMERCADERIA IS NOT NULL " & _
        " AND V.CODEMPRESA =  " & codEmpresa & " " & _
        " AND S.NUMSUCURSAL  " & sucursal & "  " & _
        " AND V.ESTADO = 0 " & _
        " AND (SELECT COUNT(M.CODVENTA) FROM MOVIASIENTOMOVI M WHERE M.CODVENTA = V.CODVENTA) = 0 " & _
        " " & condiciones & " " & _
        " ORDER BY V.CODVENTA " & _
        " OPEN COSTOVENTADEBE " & _
        " FETCH NEXT FROM COSTOVENTADEBE INTO @CODVENTA, @FECHAVENTA, @CODPRODUCTO, @CANTIDADVENTA, @CUENTACOSTO, @COSTOPP " & _
        " WHILE @@FETCH_STATUS = 0 " & _
        " BEGIN " & _
        " INSERT @TABLA (CODVENTA, IMPORTEDEBE, CUENTADEBE) " & _
        " VALUES(@CODVENTA, @COSTOPP, @CUENTACOSTO) " & _
        " FETCH NEXT FROM COSTOVENTADEBE INTO @CODVENTA, @FECHAVENTA, @CODPRODUCTO, @CANTIDADVENTA, @CUENTACOSTO, @COSTOPP " & _
        " END " & _
        " CLOSE COSTOVENTADEBE " & _
        " DEALLOCATE COSTOVENTADEBE " & _
        " SELECT SUM(IMPORTEDEBE) AS IMPORTEDEBE, MAX(CUENTADEBE) AS CUENTADEBE FROM @TABLA GROUP BY CUENTADEBE "
        ' Two connections are opened. The link query further down runs on cnn1 while the
        ' credit-side reader is still open on cnn.
        Try
            ser = New BD.ABD
            cnn = New SqlConnection
            cnn = ser.Abrir
            ser = New BD.ABD
            cnn1 = New SqlConnection
            cnn1 = ser.Abrir
            Dim CodAsientoComprobante As Long
            ' The value MaximoMas1 returns for CODASIENTO becomes the key shared by the header,
            ' every detail row and every link row built below.
            CodAsientoComprobante = sentFuncion.MaximoMas1("CODASIENTO", "MOVIASIENTO", cnn)
            Dim CodDetAsientoComprobante As Long
            ' Detail numbering starts at 1 and keeps counting across both the debit and the credit
            ' loops, so the lines of one entry never share a number.
            CodDetAsientoComprobante = 1
            Dim NumMovimientoComprobante As Long
            NumMovimientoComprobante = sentFuncion.MaximoMas1("NUMMOVIMIENTO", "MOVIASIENTO", cnn)
            dt = New DataTable
            ' Only the first row of the quotation table for today's date is read. An empty table
            ' makes Rows(0) throw, and the outer Catch returns the error message.
            dt = sentFuncion.Moneda_Cotizacion(codEmpresa, codMonedaPrincipal, Now.ToShortDateString).Tables("Table")
            cotizacion1 = dt.Rows(0).Item("Cotizacion1venta")
            ' Removing dots and then turning commas into dots makes the value a SQL numeric
            ' literal. For example, 6.850,25 becomes 6850.25.
            cotizacion1 = cotizacion1.Replace(".", "")
            cotizacion1 = cotizacion1.Replace(",", ".")
            cotizacion2 = dt.Rows(0).Item("Cotizacion2venta")
            cotizacion2 = cotizacion2.Replace(".", "")
            cotizacion2 = cotizacion2.Replace(",", ".")
            'IMPORTE
            cmd.Connection = cnn
            cmd.CommandText = sql
            ' CommandTimeout is in seconds. Because cmd is shared, this value also applies to the
            ' later commands issued through it in this method.
            cmd.CommandTimeout = 30000
            dr = cmd.ExecuteReader
            Dim CodSistema As Long
            ' CODSISTEMAS is looked up while the reader is open. It is only used in the header
            ' text, so its value goes into the INSERT string that runs later.
            CodSistema = sentFuncion.Validar_Tabla("CODSISTEMAS", "SISTEMAS", "NUMSISTEMAS", 2, codEmpresa)
            ' A header INSERT is written only when the cost query returns rows. Detail rows must
            ' follow their header in the same batch because they reference CodAsientoComprobante.
            If dr.HasRows Then
                sql = ""
                sql = "INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2) " &
                "VALUES(" & CodAsientoComprobante & ", " & codSucursal & ", " & CodSistema & ", 2, " & "" & codUsuario & "" & ", " & codEmpresa & ", " & cenCosto & ", " & NumMovimientoComprobante & ", GETDATE(), " & codMonedaPrincipal & ", '" & Replace(fechaasiento, "'", "''") & "', " & cotizacion1 & ", " & cotizacion2 & ") " & vbCrLf
            Else
                ' An empty sql here is what the later check uses to report that there is nothing
                ' to integrate.
                sql = ""
            End If
            Do While (dr.Read())
                ' Amounts are rounded to whole units before they are formatted. For example,
                ' 1234.6 becomes 1235, and the replacements then only matter if the text still has
                ' separators.
                importeDebe = System.Math.Round(dr.Item("IMPORTEDEBE"), 0)
                importeDebe = importeDebe.Replace(".", "")
                importeDebe = importeDebe.Replace(",", ".")
                cuentaD = dr.Item("CUENTADEBE")
                comentarioD = "Costo de Venta de Mercaderías " & fechaDesde & " al " & fechaHasta
                sql = sql & "INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) VALUES(" & CodDetAsientoComprobante & ", " & CodAsientoComprobante & ", " & cuentaD & ", '" & Replace(comentarioD, "'", "''") & "', " & importeDebe & ", 0) " & vbCrLf
                ' The counter advances after each appended line, so the next line, debit or
                ' credit, gets the next number.
                CodDetAsientoComprobante = CodDetAsientoComprobante + 1
            Loop
            ' The reader must be closed before cmd runs another query on cnn, because a connection
            ' carries one open reader at a time.
            dr.Close()
            sql1 = ""
            ' Uses the same filters as the debit query but groups by CUENTAMERCADERIA. For the
            ' same set of sale lines, the credit totals therefore match the debit totals.
            sql1 = " /*HABERCOSTO*/ " & _
            " DECLARE @CODVENTA NUMERIC(18) " & _
            " DECLARE @FECHAVENTA DATETIME " & _
            " DECLARE @CODPRODUCTO NUMERIC(18) " & _
            " DECLARE @CANTIDADVENTA NUMERIC(18,5) " & _
            " DECLARE @COTIZACION1 NUMERIC(18,5) " & _
            " DECLARE @CUENTAMERCADERIA NUMERIC(25) " & _
            " DECLARE @COSTOPP NUMERIC(18,5) " & _
            " DECLARE @IMPORTEHABER NUMERIC(18,5) " & _
            " DECLARE @TABLA TABLE( " & _
            " CODVENTA NUMERIC(18), " & _
            " IMPORTEHABER NUMERIC(18,5), " & _
            " CUENTAHABER NUMERIC(25)) " & _
            " DECLARE COSTOVENTAHABER CURSOR STATIC FOR " & _
            " SELECT VD.CODVENTA AS CODVENTA, " & _
            " V.FECHAVENTA AS FECHAVENTA, " & _
            " VD.CODPRODUCTO AS CODPRODUCTO, " & _
            " VD.CANTIDADVENTA AS CANTIDADVENTA, " & _
            " P.CUENTAMERCADERIA AS CUENTAMERCADERIA, " & _
            " VD.COSTOPROMEDIO * VD.CANTIDADVENTA * V.COTIZACION1 AS COSTOPP " & _
            " FROM VENTAS V, SUCURSAL S, VENTASDETALLE VD, PRODUCTOS P " & _
            " WHERE V.CODVENTA = VD.CODVENTA " & _
            " AND V.CODSUCURSAL = S.CODSUCURSAL " & _
            " AND VD.CODPRODUCTO = P.CODPRODUCTO " & _
            " AND P.CUENTACOSTO IS NOT NULL " & _
            " AND P.CUENTAMERCADERIA IS NOT NULL " & _
             " AND V.CODEMPRESA =  " & codEmpresa & " " & _
            " AND S.NUMSUCURSAL  " & sucursal & "  " & _
            " AND V.ESTADO = 0 " & _
            " AND (SELECT COUNT(M.CODVENTA) FROM MOVIASIENTOMOVI M WHERE M.CODVENTA = V.CODVENTA) = 0 " & _
            " " & condiciones & "" & _
            " ORDER BY V.CODVENTA " & _
            " OPEN COSTOVENTAHABER " & _
            " FETCH NEXT FROM COSTOVENTAHABER INTO @CODVENTA, @FECHAVENTA, @CODPRODUCTO, @CANTIDADVENTA, @CUENTAMERCADERIA, @COSTOPP " & _
            " WHILE @@FETCH_STATUS = 0 " & _
            " BEGIN " & _
            " INSERT @TABLA (CODVENTA, IMPORTEHABER, CUENTAHABER) " & _
            " VALUES(@CODVENTA, @COSTOPP, @CUENTAMERCADERIA) " & _
            " FETCH NEXT FROM COSTOVENTAHABER INTO @CODVENTA, @FECHAVENTA, @CODPRODUCTO, @CANTIDADVENTA, @CUENTAMERCADERIA, @COSTOPP " & _
            " END " & _
            " CLOSE COSTOVENTAHABER " & _
            " DEALLOCATE COSTOVENTAHABER " & _
            " SELECT SUM(IMPORTEHABER) AS IMPORTEHABER, MAX(CUENTAHABER) AS CUENTAHABER FROM @TABLA GROUP BY CUENTAHABER "
            cmd.Connection = cnn
            cmd.CommandText = sql1
            dr = cmd.ExecuteReader
            Do While (dr.Read())
                ' Uses the same rounding and literal formatting as the debit side, so both sides
                ' of the entry are rounded the same way.
                importeHaber = System.Math.Round(dr.Item("IMPORTEHABER"), 0)
                importeHaber = importeHaber.Replace(".", "")
                importeHaber = importeHaber.Replace(",", ".")
                cuentaH = dr.Item("CUENTAHABER")
                comentarioD = "Costo de Venta de Mercaderías " & fechaDesde & " al " & fechaHasta
                ' Credit lines go into the same sql batch after the debit lines, with IMPORTEDEBE
                ' at 0.
                sql = sql & "INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) VALUES(" & CodDetAsientoComprobante & ", " & CodAsientoComprobante & ", " & cuentaH & ", '" & Replace(comentarioD, "'", "''") & "' , 0, " & importeHaber & ") " & vbCrLf
                CodDetAsientoComprobante = CodDetAsientoComprobante + 1
            Loop
            sql1 = ""
            ' Lists each qualifying sale once, using the same filters, so the link rows cover
            ' exactly the sales that the amounts were taken from.
            sql1 = "SELECT DISTINCT V.CODVENTA AS CODVENTA " & _
            "FROM VENTAS V, SUCURSAL S, VENTASDETALLE VD, PRODUCTOS P " & _
            "WHERE V.CODVENTA = VD.CODVENTA " & _
            "AND V.CODSUCURSAL = S.CODSUCURSAL " & _
            "AND VD.CODPRODUCTO = P.CODPRODUCTO " & _
            "AND P.CUENTACOSTO IS NOT NULL " & _
            "AND P.CUENTAMERCADERIA IS NOT NULL " & _
            "AND S.NUMSUCURSAL " & sucursal & " " & _
            "AND V.ESTADO = 0 " & _
            "AND (SELECT COUNT(M.CODVENTA) FROM MOVIASIENTOMOVI M WHERE M.CODVENTA = V.CODVENTA) = 0 AND V.CODEMPRESA = " & codEmpresa & " " & condiciones
            ' The inner Try closes dr1 whether the read succeeds or fails. Throw passes the
            ' failure on to the outer Catch.
            Try
                cmd1.Connection = cnn1
                cmd1.CommandText = sql1
                dr1 = cmd1.ExecuteReader
                Do While (dr1.Read())
                    ' These link rows are what later runs exclude through the MOVIASIENTOMOVI
                    ' subquery. CostoDevolucion checks the same table by CODVENTA, so a linked
                    ' sale is skipped by both methods.
                    sql = sql & "INSERT INTO MOVIASIENTOMOVI(CODVENTA, CODASIENTO) VALUES(" & dr1.Item("CODVENTA") & ", " & CodAsientoComprobante & ") " & vbCrLf
                Loop
            Catch ex As Exception
                Throw
            Finally
                dr1.Close()
            End Try
            ' A Return here still runs the outer Finally, so both connections are closed before
            ' the message goes back.
            If sql = "" Then
                Return "No existen comprobantes para la integración!"
            End If
        Catch ex As Exception
            ' Any failure while the batch is being built shows the exception and returns before
            ' anything is written, because nothing has run yet except SELECTs.
            MsgBox(ex.ToString)
            Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
        Finally
            ' Both connections are released before the write phase opens a new one.
            ser.Cerrar(cnn)
            ser.Cerrar(cnn1)
        End Try
        Try
            ser = New BD.ABD
            cnn = New SqlConnection
            cnn = ser.Abrir
            ' The whole batch of header, detail and link inserts runs inside one named
            ' transaction, so the entry and its links are committed together or not at all.
            myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "IntegracionCostoVentasCostoPP")
            cmd.Connection = cnn
            ' SqlCommand requires its Transaction property to be set when its connection has a
            ' pending local transaction, or ExecuteNonQuery fails.
            cmd.Transaction = myTrans
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            myTrans.Commit()
        Catch ex As Exception
            MsgBox(ex.ToString)
            Try
                ' The rollback uses the same name the transaction was started with.
                myTrans.Rollback("IntegracionCostoVentasCostoPP")
            Catch x As Exception
                ' If the rollback itself fails while the transaction still holds a connection,
                ' that second error is shown before returning. Otherwise control falls through to
                ' the same message.
                If myTrans IsNot Nothing AndAlso myTrans.Connection IsNot Nothing Then
                    MsgBox(x.ToString)
                    Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                End If
            Finally
            End Try
            Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
        Finally
            ser.Cerrar(cnn)
        End Try
        ' Reached only after the commit succeeds.
        Return "El proceso de integración ha culminado satisfactoriamente!"
    End Function

    ''' <summary>
    ''' Builds the reversing entry for returned goods. It debits CUENTAMERCADERIA and credits
    ''' CUENTACOSTO, the opposite of the sale entry, then links the affected sales. It follows the
    ''' same build-then-commit pattern and the same shared state as CostoVentasCostoPromedioCompras.
    ''' </summary>
    Public Function CostoDevolucion(ByVal codEmpresa As Long, ByVal codSucursal As Long, ByVal codUsuario As Long, ByVal codMonedaPrincipal As Long) As String
        sql = ""
        ' The amount is COSTOPP times the returned quantity times FACTORVENTA, summed per
        ' merchandise account. For example, 12.5*4*1 gives 50. The subquery compares a product row
        ' with itself, so the FECHAPP test holds and it picks the latest FECHAMOVIMIENTO recorded
        ' for the product's currency. Return lines are matched to sale lines by product, and the
        ' same sucursal and condiciones rules apply as in the sale queries.
        sql = "SELECT SUM(P.COSTOPP * DD.CANTIDADDEVUELTA * CM.FACTORVENTA) AS IMPORTEDEBE, MAX(P.CUENTAMERCADERIA) AS CUENTADEBE FROM VENTAS V, SUCURSAL S, VENTASDETALLE VD, PRODUCTOS P, MONEDA M, COTIZACION CM, DEVOLUCION D, DEVOLUCIONDETALLE DD WHERE V.CODVENTA = VD.CODVENTA AND V.CODVENTA = D.CODVENTA AND D.CODDEVOLUCION = DD.CODDEVOLUCION AND DD.CODPRODUCTO = VD.CODPRODUCTO AND V.CODSUCURSAL = S.CODSUCURSAL AND VD.CODPRODUCTO = P.CODPRODUCTO AND P.CODMONEDA = M.CODMONEDA AND M.CODMONEDA = CM.CODMONEDA AND CM.FECHAMOVIMIENTO = (SELECT MAX(CO.FECHAMOVIMIENTO) FROM PRODUCTOS PR, MONEDA M, COTIZACION CO WHERE PR.CODPRODUCTO = P.CODPRODUCTO AND PR.CODMONEDA = M.CODMONEDA AND M.CODMONEDA = CO.CODMONEDA AND PR.FECHAPP <= P.FECHAPP) AND P.CUENTACOSTO IS NOT NULL AND P.CUENTAMERCADERIA IS NOT NULL AND V.CODEMPRESA = " & codEmpresa & " AND S.NUMSUCURSAL " & sucursal & " AND V.ESTADO = 0 AND (SELECT COUNT(M.CODVENTA) FROM MOVIASIENTOMOVI M WHERE M.CODVENTA = V.CODVENTA) = 0 " & condiciones & "GROUP BY P.CUENTAMERCADERIA "
        Try
            ser = New BD.ABD
            cnn = New SqlConnection
            cnn = ser.Abrir
            ser = New BD.ABD
            cnn1 = New SqlConnection
            cnn1 = ser.Abrir
            Dim CodAsientoComprobante As Long
            ' The value returned by MaximoMas1 is again shared by the header, every detail row and
            ' every link row of this entry.
            CodAsientoComprobante = sentFuncion.MaximoMas1("CODASIENTO", "MOVIASIENTO", cnn)
            Dim CodDetAsientoComprobante As Long
            CodDetAsientoComprobante = 1
            Dim NumMovimientoComprobante As Long
            NumMovimientoComprobante = sentFuncion.MaximoMas1("NUMMOVIMIENTO", "MOVIASIENTO", cnn)
            dt = New DataTable
            dt = sentFuncion.Moneda_Cotizacion(codEmpresa, codMonedaPrincipal, Now.ToShortDateString).Tables("Table")
            cotizacion1 = dt.Rows(0).Item("Cotizacion1venta")
            cotizacion1 = cotizacion1.Replace(".", "")
            cotizacion1 = cotizacion1.Replace(",", ".")
            cotizacion2 = dt.Rows(0).Item("Cotizacion2venta")
            cotizacion2 = cotizacion2.Replace(".", "")
            cotizacion2 = cotizacion2.Replace(",", ".")
            'IMPORTE
            cmd.Connection = cnn
            cmd.CommandText = sql
            dr = cmd.ExecuteReader
            Dim CodSistema As Long
            CodSistema = sentFuncion.Validar_Tabla("CODSISTEMAS", "SISTEMAS", "NUMSISTEMAS", 2, codEmpresa)
            If dr.HasRows Then
                sql = ""
                ' The header dates the entry with the current short date, where the sale entry
                ' uses the fechaasiento field.
                sql = "INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2) " & _
                "VALUES(" & CodAsientoComprobante & ", " & codSucursal & ", " & CodSistema & ", 2, " & "" & codUsuario & "" & ", " & codEmpresa & ", " & cenCosto & ", " & NumMovimientoComprobante & ", GETDATE(), " & codMonedaPrincipal & ", '" & Now.ToShortDateString & "', " & cotizacion1 & ", " & cotizacion2 & ") " & vbCrLf
            Else
                sql = ""
            End If
            Do While (dr.Read())
                ' Unlike the sale entry, the amount is not rounded. Decimals reach the SQL text
                ' after the dot and comma conversion, so 50,75 becomes 50.75.
                importeDebe = dr.Item("IMPORTEDEBE")
                importeDebe = importeDebe.Replace(".", "")
                importeDebe = importeDebe.Replace(",", ".")
                cuentaD = dr.Item("CUENTADEBE")
                comentarioD = "Costo de Venta de Mercaderías " & fechaDesde & " al " & fechaHasta
                sql = sql & "INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) VALUES(" & CodDetAsientoComprobante & ", " & CodAsientoComprobante & ", " & cuentaD & ", '" & Replace(comentarioD, "'", "''") & "', " & importeDebe & ", 0) " & vbCrLf
                CodDetAsientoComprobante = CodDetAsientoComprobante + 1
            Loop
            dr.Close()
            sql1 = ""
            ' Identical to the debit query except that it groups and credits by CUENTACOSTO, so
            ' each side carries the same total.
            sql1 = "SELECT SUM(P.COSTOPP * DD.CANTIDADDEVUELTA * CM.FACTORVENTA) AS IMPORTEHABER, MAX(P.CUENTACOSTO) AS CUENTAHABER FROM VENTAS V, SUCURSAL S, VENTASDETALLE VD, PRODUCTOS P, MONEDA M, COTIZACION CM, DEVOLUCION D, DEVOLUCIONDETALLE DD WHERE V.CODVENTA = VD.CODVENTA AND V.CODVENTA = D.CODVENTA AND D.CODDEVOLUCION = DD.CODDEVOLUCION AND DD.CODPRODUCTO = VD.CODPRODUCTO AND V.CODSUCURSAL = S.CODSUCURSAL AND VD.CODPRODUCTO = P.CODPRODUCTO AND P.CODMONEDA = M.CODMONEDA AND M.CODMONEDA = CM.CODMONEDA AND CM.FECHAMOVIMIENTO = (SELECT MAX(CO.FECHAMOVIMIENTO) FROM PRODUCTOS PR, MONEDA M, COTIZACION CO WHERE PR.CODPRODUCTO = P.CODPRODUCTO AND PR.CODMONEDA = M.CODMONEDA AND M.CODMONEDA = CO.CODMONEDA AND PR.FECHAPP <= P.FECHAPP) AND P.CUENTACOSTO IS NOT NULL AND P.CUENTAMERCADERIA IS NOT NULL AND V.CODEMPRESA = " & codEmpresa & " AND S.NUMSUCURSAL " & sucursal & " AND V.ESTADO = 0 AND (SELECT COUNT(M.CODVENTA) FROM MOVIASIENTOMOVI M WHERE M.CODVENTA = V.CODVENTA) = 0 " & condiciones & "GROUP BY P.CUENTACOSTO "
            cmd.Connection = cnn
            cmd.CommandText = sql1
            dr = cmd.ExecuteReader
            Do While (dr.Read())
                importeHaber = dr.Item("IMPORTEHABER")
                importeHaber = importeHaber.Replace(".", "")
                importeHaber = importeHaber.Replace(",", ".")
                cuentaH = dr.Item("CUENTAHABER")
                comentarioD = "Costo de Venta de Mercaderías " & fechaDesde & " al " & fechaHasta
                sql = sql & "INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) VALUES(" & CodDetAsientoComprobante & ", " & CodAsientoComprobante & ", " & cuentaH & ", '" & Replace(comentarioD, "'", "''") & "' , 0, " & importeHaber & ") " & vbCrLf
                CodDetAsientoComprobante = CodDetAsientoComprobante + 1
            Loop
            sql1 = ""
            ' Joins through DEVOLUCION and DEVOLUCIONDETALLE, so only sales with at least one
            ' returned product are linked.
            sql1 = "SELECT DISTINCT V.CODVENTA AS CODVENTA " & _
            "FROM VENTAS V, SUCURSAL S, VENTASDETALLE VD, PRODUCTOS P, DEVOLUCION D, DEVOLUCIONDETALLE DD " & _
            "WHERE V.CODVENTA = VD.CODVENTA AND V.CODVENTA = D.CODVENTA AND D.CODDEVOLUCION = DD.CODDEVOLUCION AND DD.CODPRODUCTO = VD.CODPRODUCTO " & _
            "AND V.CODSUCURSAL = S.CODSUCURSAL " & _
            "AND VD.CODPRODUCTO = P.CODPRODUCTO " & _
            "AND P.CUENTACOSTO IS NOT NULL " & _
            "AND P.CUENTAMERCADERIA IS NOT NULL " & _
            "AND S.NUMSUCURSAL " & sucursal & " " & _
            "AND V.ESTADO = 0 " & _
            "AND (SELECT COUNT(M.CODVENTA) FROM MOVIASIENTOMOVI M WHERE M.CODVENTA = V.CODVENTA) = 0 AND V.CODEMPRESA = " & codEmpresa & " " & condiciones
            Try
                cmd1.Connection = cnn1
                cmd1.CommandText = sql1
                dr1 = cmd1.ExecuteReader
                Do While (dr1.Read())
                    ' Linking by CODVENTA marks the whole sale as integrated. The cost-of-sales
                    ' method will also skip it from then on.
                    sql = sql & "INSERT INTO MOVIASIENTOMOVI(CODVENTA, CODASIENTO) VALUES(" & dr1.Item("CODVENTA") & ", " & CodAsientoComprobante & ") " & vbCrLf
                Loop
            Catch ex As Exception
                Throw
            Finally
                dr1.Close()
            End Try
            ' The Return still runs the Finally below, which closes both connections.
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
            ser = New BD.ABD
            cnn = New SqlConnection
            cnn = ser.Abrir
            ' Header, detail and link rows are committed together under this transaction name.
            myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "IntegracionContableDevolucion")
            cmd.Connection = cnn
            cmd.Transaction = myTrans
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            myTrans.Commit()
        Catch ex As Exception
            ' This path shows no message box. Either branch returns the same error text.
            Try
                myTrans.Rollback("IntegracionContableDevolucion")
            Catch x As Exception
                ' Returns early only when the failed rollback left the transaction attached to a
                ' connection. Otherwise it returns the same text below.
                If myTrans IsNot Nothing AndAlso myTrans.Connection IsNot Nothing Then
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
