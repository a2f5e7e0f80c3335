Imports BD.ABD
Imports System.Data.SqlClient

Namespace WelriTix
Partial Public Class IntegracionContable

    ''' <summary>
    ''' Holds the quote table of the current run. It is replaced on each call, and only row 0 is
    ''' read.
    ''' </summary>
    Private dt As DataTable

    ''' <summary>
    ''' fechaDesde and fechaHasta appear only in the COMENTARIO text of each detail line. The
    ''' queries in this file do not filter by them.
    ''' </summary>
    Public fechaDesde As String
    Public fechaHasta As String
    ''' <summary>
    ''' Written into FECHAASIENTO as a quoted literal with single quotes doubled. Callers set it
    ''' before either method runs, and SQL Server must be able to read it as a date.
    ''' </summary>
    Public fechaasiento As String

    ''' <summary>
    ''' Text form of the current row's amount, kept between reading it and splicing it into an
    ''' INSERT as a literal.
    ''' </summary>
    Private importeDebe As String
    Private importeHaber As String

    ''' <summary>
    ''' Posts the cost of unlinked purchases as one balanced entry and returns a status message. It
    ''' reads debit groups, credit groups and the list of purchases, builds one multi-statement
    ''' INSERT batch in sql, then runs that batch in a single transaction. Purchases already linked
    ''' through MOVIASIENTOMOVI are skipped, so repeated runs only post new ones.
    ''' </summary>
    Public Function CostoCompras(ByVal codEmpresa As Long, ByVal codSucursal As Long, ByVal codUsuario As Long, ByVal codMonedaPrincipal As Long) As String
        ' Debit query: one row per cost account, summing COSTOPP times quantity times FACTORVENTA,
        ' e.g. 12 × 4 × 1.5 = 72. CM is the quote with the latest FECHAMOVIMIENTO in the product's
        ' currency. sucursal must carry its own operator. condiciones is followed directly by
        ' GROUP BY, so when set it must start with AND and end with a space.
        sql = ""
        'Sin condicion de facturas 
        sql = ("SELECT SUM(P.COSTOPP * CD.CANTIDADCOMPRA * CM.FACTORVENTA) AS IMPORTEDEBE, " & vbCrLf & _
                       "MAX(P.CUENTACOSTO) AS CUENTADEBE " & vbCrLf & _
                       "FROM COMPRAS C, SUCURSAL S, COMPRASDETALLE CD, PRODUCTOS P, MONEDA M, COTIZACION CM " & vbCrLf & _
                       "WHERE C.CODCOMPRA = CD.CODCOMPRA " & vbCrLf & _
                       "AND C.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
                       "AND CD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                       "AND P.CODMONEDA = M.CODMONEDA " & vbCrLf & _
                       "AND M.CODMONEDA = CM.CODMONEDA " & vbCrLf & _
                       "AND CM.FECHAMOVIMIENTO = (SELECT MAX(CO.FECHAMOVIMIENTO) " & vbCrLf & _
                       "FROM PRODUCTOS PR, MONEDA M, COTIZACION CO " & vbCrLf & _
                       "WHERE PR.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                       "AND PR.CODMONEDA = M.CODMONEDA " & vbCrLf & _
                       "AND M.CODMONEDA = CO.CODMONEDA AND PR.FECHAPP <= P.FECHAPP) " & vbCrLf & _
                       "AND P.CUENTACOSTO IS NOT NULL " & vbCrLf & _
                       "AND P.CUENTAMERCADERIA IS NOT NULL " & vbCrLf & _
                       "AND C.CODEMPRESA = " & codEmpresa & " " & vbCrLf & _
                       "AND S.NUMSUCURSAL " & sucursal & " " & vbCrLf & _
                       "AND C.ESTADO IS NULL " & vbCrLf & _
                       "AND (SELECT COUNT(M.CODCOMPRA) FROM MOVIASIENTOMOVI M WHERE M.CODCOMPRA = C.CODCOMPRA) = 0 " & condiciones & "GROUP BY P.CUENTACOSTO ")

        ' Two connections are needed: cnn for the lookups and the two aggregate readers, and cnn1
        ' for the purchase-list reader, which is opened while the credit reader on cnn is still
        ' open.
        Try
            ser = New BD.ABD()
            cnn = New SqlConnection()
            cnn = ser.Abrir()

            ser = New BD.ABD()
            cnn1 = New SqlConnection()
            cnn1 = ser.Abrir()

            ' This code links the header, every detail line and every MOVIASIENTOMOVI row written
            ' in this run.
            Dim codAsientoProxDebe As Long
            codAsientoProxDebe = sentFuncion.MaximoMas1("CODASIENTO", "MOVIASIENTO", cnn)
            Dim codDetAsientoProxDebe As Long
            ' The detail counter runs across both loops, e.g. two debit groups take 1 and 2, and
            ' the first credit group takes 3.
            codDetAsientoProxDebe = 1

            Dim nummovimientoMaxDebe As Long
            nummovimientoMaxDebe = sentFuncion.MaximoMas1("NUMMOVIMIENTO", "MOVIASIENTO", cnn)

            dt = New DataTable
            ' Only row 0 is read, so having no quote for today throws and lands in the outer
            ' Catch.
            dt = sentFuncion.Moneda_Cotizacion(codEmpresa, codMonedaPrincipal, Now.ToShortDateString).Tables("Table")
            cotizacion1 = dt.Rows(0).Item("Cotizacion1venta") 'Dolar
            ' Turns '.'-thousands, ','-decimal text into a SQL literal: "4.100,5" becomes "4100,5"
            ' and then "4100.5". The dots have to go before the comma is replaced.
            cotizacion1 = cotizacion1.Replace(".", "")
            cotizacion1 = cotizacion1.Replace(",", ".")
            cotizacion2 = dt.Rows(0).Item("Cotizacion2venta") 'Real
            cotizacion2 = cotizacion2.Replace(".", "")
            cotizacion2 = cotizacion2.Replace(",", ".")

            cmd.Connection = cnn
            cmd.CommandText = sql
            dr = cmd.ExecuteReader()

            Dim codSistemas As Long
            codSistemas = sentFuncion.Validar_Tabla("CODSISTEMAS", "SISTEMAS", "NUMSISTEMAS", 2, codEmpresa)

            ' The header is added only when at least one debit group exists, and it opens the
            ' batch. CODMODULO 1 marks purchase-cost entries, and CostoVentas writes 2.
            If dr.HasRows = True Then
                sql = ""
                sql = "INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, " & vbCrLf & _
                       "CODUSUARIO, CODEMPRESA, CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, " & vbCrLf & _
                       "COTIZACION1, COTIZACION2) " & vbCrLf & _
                       "VALUES(" & codAsientoProxDebe & ", " & codSucursal & ", " & codSistemas & ", 1, " & vbCrLf & _
                       "" & codUsuario & ", " & codEmpresa & ", " & cenCosto & ", " & nummovimientoMaxDebe & ", GETDATE(), " & vbCrLf & _
                       "" & codMonedaPrincipal & ", '" & Replace(Me.fechaasiento, "'", "''") & "', " & cotizacion1 & ", " & cotizacion2 & ") " & vbCrLf
            Else
                sql = ""
            End If

            ' Each debit group becomes a detail line with its amount in IMPORTEDEBE, converted
            ' like the quote. CUENTADEBE is concatenated unquoted, so it must be a bare numeric
            ' value.
            While dr.Read()
                importeDebe = dr.Item("IMPORTEDEBE")
                importeDebe = importeDebe.Replace(".", "")
                importeDebe = importeDebe.Replace(",", ".")
                cuentaD = dr.Item("CUENTADEBE")
                comentarioD = "Costo de Compra de Mercaderías " & fechaDesde & " al " & fechaHasta

                sql = sql & _
                       "INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, " & vbCrLf & _
                       "COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf & _
                       "VALUES(" & codDetAsientoProxDebe & ", " & codAsientoProxDebe & ", " & cuentaD & ", " & vbCrLf & _
                       "'" & Replace(comentarioD, "'", "''") & "', " & importeDebe & ", 0) " & vbCrLf
                codDetAsientoProxDebe = codDetAsientoProxDebe + 1
            End While

            ' Must close before cmd runs the credit query on cnn, since SqlClient allows only one
            ' open reader per connection unless multiple active result sets are enabled.
            dr.Close()

            ' The credit query filters the same rows and sums the same expression as the debit
            ' query, but groups by merchandise account. That makes total credits equal total
            ' debits, e.g. debits of 72 and 28 on two cost accounts against one merchandise
            ' account give a single credit of 100.
            sql1 = ""

            'Sin condicion de facturas
            sql1 = ("SELECT SUM(P.COSTOPP * CD.CANTIDADCOMPRA * CM.FACTORVENTA) AS IMPORTEHABER, " & vbCrLf & _
                           "MAX(P.CUENTAMERCADERIA) AS CUENTAHABER " & vbCrLf & _
                           "FROM COMPRAS C, SUCURSAL S, COMPRASDETALLE CD, PRODUCTOS P, MONEDA M, COTIZACION CM " & vbCrLf & _
                           "WHERE C.CODCOMPRA = CD.CODCOMPRA " & vbCrLf & _
                           "AND C.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
                           "AND CD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                           "AND P.CODMONEDA = M.CODMONEDA " & vbCrLf & _
                           "AND M.CODMONEDA = CM.CODMONEDA " & vbCrLf & _
                           "AND CM.FECHAMOVIMIENTO = (SELECT MAX(CO.FECHAMOVIMIENTO) " & vbCrLf & _
                           "FROM PRODUCTOS PR, MONEDA M, COTIZACION CO " & vbCrLf & _
                           "WHERE PR.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                           "AND PR.CODMONEDA = M.CODMONEDA " & vbCrLf & _
                           "AND M.CODMONEDA = CO.CODMONEDA AND PR.FECHAPP <= P.FECHAPP) " & vbCrLf & _
                           "AND P.CUENTACOSTO IS NOT NULL " & vbCrLf & _
                           "AND P.CUENTAMERCADERIA IS NOT NULL " & vbCrLf & _
                           "AND C.CODEMPRESA = " & codEmpresa & " " & vbCrLf & _
                           "AND S.NUMSUCURSAL " & sucursal & " " & vbCrLf & _
                           "AND C.ESTADO IS NULL " & vbCrLf & _
                           "AND (SELECT COUNT(M.CODCOMPRA) FROM MOVIASIENTOMOVI M WHERE M.CODCOMPRA = C.CODCOMPRA) = 0 " & condiciones & "GROUP BY P.CUENTAMERCADERIA ")

            cmd.Connection = cnn
            cmd.CommandText = sql1
            dr = cmd.ExecuteReader()

            ' Credit lines carry the amount in IMPORTEHABER and continue the detail numbering from
            ' the debit loop.
            While dr.Read()
                importeHaber = dr.Item("IMPORTEHABER")
                importeHaber = importeHaber.Replace(".", "")
                importeHaber = importeHaber.Replace(",", ".")
                cuentaH = dr.Item("CUENTAHABER")
                comentarioD = "Costo de Compra de Mercaderías " & fechaDesde & " al " & fechaHasta

                sql = sql & _
                       "INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, " & vbCrLf & _
                       "COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf & _
                       "VALUES(" & codDetAsientoProxDebe & ", " & codAsientoProxDebe & ", " & cuentaH & ", " & vbCrLf & _
                       "'" & Replace(comentarioD, "'", "''") & "' , 0, " & importeHaber & ") " & vbCrLf
                codDetAsientoProxDebe = codDetAsientoProxDebe + 1
            End While

            ' Lists, with the same filters, each purchase that fed the sums. Each one is linked to
            ' the new entry, so after commit the COUNT subquery leaves it out of any later run.
            sql1 = ""
            sql1 = "SELECT DISTINCT C.CODCOMPRA AS CODCOMPRA " & vbCrLf & _
                 "FROM COMPRAS C, SUCURSAL S, COMPRASDETALLE CD, PRODUCTOS P, MONEDA M, COTIZACION CM " & vbCrLf & _
                 "WHERE C.CODCOMPRA = CD.CODCOMPRA " & vbCrLf & _
                 "AND C.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
                 "AND CD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                 "AND P.CODMONEDA = M.CODMONEDA " & vbCrLf & _
                 "AND M.CODMONEDA = CM.CODMONEDA " & vbCrLf & _
                 "AND CM.FECHAMOVIMIENTO = (SELECT MAX(CO.FECHAMOVIMIENTO) " & vbCrLf & _
                 "FROM PRODUCTOS PR, MONEDA M, COTIZACION CO " & vbCrLf & _
                 "WHERE PR.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                 "AND PR.CODMONEDA = M.CODMONEDA " & vbCrLf & _
                 "AND M.CODMONEDA = CO.CODMONEDA AND PR.FECHAPP <= P.FECHAPP) " & vbCrLf & _
                 "AND P.CUENTACOSTO IS NOT NULL " & vbCrLf & _
                 "AND P.CUENTAMERCADERIA IS NOT NULL " & vbCrLf & _
                 "AND S.NUMSUCURSAL " & sucursal & " " & vbCrLf & _
                 "AND C.ESTADO IS NULL " & vbCrLf & _
                 "AND (SELECT COUNT(M.CODCOMPRA) FROM MOVIASIENTOMOVI M WHERE M.CODCOMPRA = C.CODCOMPRA) = 0 " & vbCrLf & _
                 "AND C.CODEMPRESA = " & codEmpresa & " " & condiciones

            ' Uses cnn1 because the credit reader is still open on cnn.
            Try
                cmd1.Connection = cnn1
                cmd1.CommandText = sql1
                dr1 = cmd1.ExecuteReader()

                While dr1.Read()
                    sql = sql & "INSERT INTO MOVIASIENTOMOVI(CODCOMPRA, CODASIENTO) " & vbCrLf & _
                    "VALUES(" & dr1.Item("CODCOMPRA") & ", " & codAsientoProxDebe & ") " & vbCrLf

                End While
            Catch ex As Exception
                ' Passes the error to the outer Catch. dr1 is closed first by this Finally.
                Throw
            Finally
                If dr1 IsNot Nothing Then dr1.Close()
            End Try

            ' Empty sql means nothing to post. Exit Function still runs the Finally below, which
            ' closes both connections.
            If sql = "" Then
                CostoCompras = "No existen comprobantes para la integración!"
                Exit Function
            End If
        Catch ex As Exception
            ' Any read failure shows the exception in a message box and returns the generic error,
            ' and nothing is written.
            MsgBox(ex.ToString)
            CostoCompras = "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
            Exit Function
        Finally
            ser.Cerrar(cnn)
            ser.Cerrar(cnn1)
        End Try

        ' The reads above ran outside a transaction. The batch of header, detail lines and links
        ' now runs on a fresh connection so it is stored as a whole or not at all.
        Try
            ser = New BD.ABD()
            cnn = New SqlConnection()
            cnn = ser.Abrir()
            ' Snapshot isolation requires the database to allow it. Otherwise the batch fails, and
            ' the Catch rolls back and returns the error text.
            myTrans = cnn.BeginTransaction(IsolationLevel.Snapshot, "IntegracionCostoCompras")
            cmd.Connection = cnn
            cmd.Transaction = myTrans
            ' One ExecuteNonQuery sends all the line-separated INSERT statements as a single
            ' batch.
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            myTrans.Commit()
        Catch ex As Exception
            ' Rolling back by the name given to BeginTransaction undoes the whole transaction. If
            ' that rollback throws, for example when BeginTransaction was never reached, both
            ' branches still return the same error text.
            Try
                myTrans.Rollback("IntegracionCostoCompras")
            Catch exe As Exception
                If myTrans IsNot Nothing AndAlso myTrans.Connection IsNot Nothing Then

                    CostoCompras = "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                    Exit Function
                End If
            Finally
            End Try
            CostoCompras = "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
            Exit Function
        Finally

            ser.Cerrar(cnn)
        End Try

        ' This text is returned only when the commit above completed.
        CostoCompras = "El proceso de integración ha culminado satisfactoriamente!"
    End Function

    ''' <summary>
    ''' Posts the cost of sales for sales with ESTADO = 0 that are not yet linked in
    ''' MOVIASIENTOMOVI. It follows the same read, build and commit steps as CostoCompras, with
    ''' module 2 and the rate stored on each sale.
    ''' </summary>
    Public Function CostoVentas(ByVal codEmpresa As Long, ByVal codSucursal As Long, ByVal codUsuario As Long, ByVal codMonedaPrincipal As Long) As String
        ' Debit query: for each cost account, sums COSTOPROMEDIO times quantity times the sale's
        ' own COTIZACION1, e.g. 8 × 3 × 5 = 120. No quote table is joined here. sucursal must
        ' start with its operator, and condiciones with AND.
        sql = ""

        'Sin condicion de facturas 
        sql = (" SELECT SUM(VD.COSTOPROMEDIO * VD.CANTIDADVENTA * V.COTIZACION1) AS IMPORTEDEBE, " & vbCrLf & _
               " MAX(P.CUENTACOSTO) AS CUENTADEBE " & vbCrLf & _
               " FROM VENTAS V, SUCURSAL S, VENTASDETALLE VD, PRODUCTOS P " & vbCrLf & _
               " WHERE V.CODVENTA = VD.CODVENTA " & vbCrLf & _
               " AND V.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
               " AND VD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
               " AND P.CUENTACOSTO IS NOT NULL " & vbCrLf & _
               " AND P.CUENTAMERCADERIA IS NOT NULL " & vbCrLf & _
               " AND V.CODEMPRESA =  " & codEmpresa & " " & vbCrLf & _
               " AND S.NUMSUCURSAL " & sucursal & " " & vbCrLf & _
               " AND V.ESTADO = 0 " & vbCrLf & _
               " AND (SELECT COUNT(M.CODVENTA) FROM MOVIASIENTOMOVI M WHERE M.CODVENTA = V.CODVENTA) = 0 " & condiciones & _
               " GROUP BY P.CUENTACOSTO ")

        ' cnn serves the lookups and both aggregate readers. cnn1 runs the sale-list reader while
        ' the credit reader is still open on cnn.
        Try
            ser = New BD.ABD()
            cnn = New SqlConnection()
            cnn = ser.Abrir()

            ser = New BD.ABD()
            cnn1 = New SqlConnection()
            cnn1 = ser.Abrir()

            Dim codAsientoProxDebe As Long
            codAsientoProxDebe = sentFuncion.MaximoMas1("CODASIENTO", "MOVIASIENTO", cnn)
            Dim codDetAsientoProxDebe As Long
            codDetAsientoProxDebe = 1

            Dim nummovimientoMaxDebe As Long
            nummovimientoMaxDebe = sentFuncion.MaximoMas1("NUMMOVIMIENTO", "MOVIASIENTO", cnn)

            dt = New DataTable
            ' Today's quote for the main currency is stored on the header. Reading row 0 throws if
            ' none exists.
            dt = sentFuncion.Moneda_Cotizacion(codEmpresa, codMonedaPrincipal, Now.ToShortDateString).Tables("Table")
            cotizacion1 = dt.Rows(0).Item("Cotizacion1venta") 'Dolar
            cotizacion1 = cotizacion1.Replace(".", "")
            cotizacion1 = cotizacion1.Replace(",", ".")
            cotizacion2 = dt.Rows(0).Item("Cotizacion2venta") 'Real
            cotizacion2 = cotizacion2.Replace(".", "")
            cotizacion2 = cotizacion2.Replace(",", ".")

            cmd.Connection = cnn
            cmd.CommandText = sql
            dr = cmd.ExecuteReader()

            Dim codSistemas As Long
            codSistemas = sentFuncion.Validar_Tabla("CODSISTEMAS", "SISTEMAS", "NUMSISTEMAS", 2, codEmpresa)

            ' The header is written only when debit groups exist. It uses CODMODULO 2 and starts
            ' the batch.
            If dr.HasRows = True Then
                sql = ""
                sql = "INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, " & vbCrLf & _
                       "CODUSUARIO, CODEMPRESA, CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, " & vbCrLf & _
                       "COTIZACION1, COTIZACION2) " & vbCrLf & _
                       "VALUES(" & codAsientoProxDebe & ", " & codSucursal & ", " & codSistemas & ", 2, " & vbCrLf & _
                       "" & codUsuario & ", " & codEmpresa & ", " & cenCosto & ", " & nummovimientoMaxDebe & ", GETDATE(), " & vbCrLf & _
                       "" & codMonedaPrincipal & ", '" & Replace(Me.fechaasiento, "'", "''") & "', " & cotizacion1 & ", " & cotizacion2 & ") " & vbCrLf
            Else
                sql = ""
            End If

            ' Debit lines are numbered from 1, and the credit loop continues the same counter.
            While dr.Read()
                importeDebe = dr.Item("IMPORTEDEBE")
                importeDebe = importeDebe.Replace(".", "")
                importeDebe = importeDebe.Replace(",", ".")
                cuentaD = dr.Item("CUENTADEBE")
                comentarioD = "Costo de Venta de Mercaderías " & fechaDesde & " al " & fechaHasta

                sql = sql & _
                       "INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, " & vbCrLf & _
                       "COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf & _
                       "VALUES(" & codDetAsientoProxDebe & ", " & codAsientoProxDebe & ", " & cuentaD & ", " & vbCrLf & _
                       "'" & Replace(comentarioD, "'", "''") & "', " & importeDebe & ", 0) " & vbCrLf
                codDetAsientoProxDebe = codDetAsientoProxDebe + 1
            End While

            ' Closed so the credit query can reuse cmd on cnn.
            dr.Close()

            ' Same rows and same amount expression as the debit query, grouped by merchandise
            ' account, so credits and debits add up to the same total.
            sql1 = ""
            'Sin condicion de facturas
            sql1 = (" SELECT SUM(VD.COSTOPROMEDIO * VD.CANTIDADVENTA * V.COTIZACION1) AS IMPORTEHABER, " & vbCrLf & _
                   " MAX(P.CUENTAMERCADERIA) AS CUENTAHABER " & vbCrLf & _
                   " FROM VENTAS V, SUCURSAL S, VENTASDETALLE VD, PRODUCTOS P " & vbCrLf & _
                   " WHERE V.CODVENTA = VD.CODVENTA " & vbCrLf & _
                   " AND V.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
                   " AND VD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                   " AND P.CUENTACOSTO IS NOT NULL " & vbCrLf & _
                   " AND P.CUENTAMERCADERIA IS NOT NULL " & vbCrLf & _
                   " AND V.CODEMPRESA =   " & codEmpresa & " " & vbCrLf & _
                   " AND S.NUMSUCURSAL  " & sucursal & " " & vbCrLf & _
                   " AND V.ESTADO = 0 " & vbCrLf & _
                   " AND (SELECT COUNT(M.CODVENTA) FROM MOVIASIENTOMOVI M WHERE M.CODVENTA = V.CODVENTA) = 0  " & condiciones & _
                   " GROUP BY P.CUENTAMERCADERIA ")

            cmd.Connection = cnn
            cmd.CommandText = sql1
            dr = cmd.ExecuteReader()

            While dr.Read()
                importeHaber = dr.Item("IMPORTEHABER")
                importeHaber = importeHaber.Replace(".", "")
                importeHaber = importeHaber.Replace(",", ".")
                cuentaH = dr.Item("CUENTAHABER")
                comentarioD = "Costo de Venta de Mercaderías " & fechaDesde & " al " & fechaHasta

                sql = sql & _
                       "INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, " & vbCrLf & _
                       "COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf & _
                       "VALUES(" & codDetAsientoProxDebe & ", " & codAsientoProxDebe & ", " & cuentaH & ", " & vbCrLf & _
                       "'" & Replace(comentarioD, "'", "''") & "' , 0, " & importeHaber & ") " & vbCrLf
                codDetAsientoProxDebe = codDetAsientoProxDebe + 1
            End While

            ' Each sale that fed the sums gets a MOVIASIENTOMOVI link to the new entry. After
            ' commit, the COUNT filter keeps it out of later runs.
            sql1 = ""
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

            ' Uses cnn1, since the credit reader is still open on cnn.
            Try
                cmd1.Connection = cnn1
                cmd1.CommandText = sql1
                dr1 = cmd1.ExecuteReader()

                While dr1.Read()
                    sql = sql & "INSERT INTO MOVIASIENTOMOVI(CODVENTA, CODASIENTO) " & vbCrLf & _
                    "VALUES(" & dr1.Item("CODVENTA") & ", " & codAsientoProxDebe & ") " & vbCrLf

                End While
            Catch ex As Exception
                Throw
            Finally
                If dr1 IsNot Nothing Then dr1.Close()
            End Try

            ' Nothing to post: returns before any transaction, and the Finally still closes both
            ' connections.
            If sql = "" Then
                CostoVentas = "No existen comprobantes para la integración!"
                Exit Function
            End If
        Catch ex As Exception
            MsgBox(ex.ToString)
            CostoVentas = "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
            Exit Function
        Finally
            ser.Cerrar(cnn)
            ser.Cerrar(cnn1)
        End Try

        ' The collected INSERT statements run as one transaction on a new connection, so the entry
        ' and its links are stored together or not at all.
        Try
            ser = New BD.ABD()
            cnn = New SqlConnection()
            cnn = ser.Abrir()
            ' Needs snapshot isolation allowed on the database. Otherwise the batch fails and the
            ' error path runs.
            myTrans = cnn.BeginTransaction(IsolationLevel.Snapshot, "IntegracionCostoVentas")
            cmd.Connection = cnn
            cmd.Transaction = myTrans
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            myTrans.Commit()
        Catch ex As Exception
            ' A failed write shows the exception in a message box before the rollback is tried.
            ' Every outcome of this block returns the same error text.
            MsgBox(ex.ToString)
            Try
                myTrans.Rollback("IntegracionCostoVentas")
            Catch exe As Exception
                If myTrans IsNot Nothing AndAlso myTrans.Connection IsNot Nothing Then

                    CostoVentas = "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                    Exit Function
                End If
            Finally
            End Try
            CostoVentas = "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
            Exit Function
        Finally
            ser.Cerrar(cnn)
        End Try

        ' Reached only after the commit succeeded.
        CostoVentas = "El proceso de integración ha culminado satisfactoriamente!"

    End Function

End Class
End Namespace
