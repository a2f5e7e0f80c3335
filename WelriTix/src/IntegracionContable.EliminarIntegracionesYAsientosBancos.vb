Imports System.Data.SqlClient
Namespace WelriTix
Partial Public Class IntegracionContable

    ''' <summary>
    ''' Removes the integration rows of supplier purchases with ESTADO = 5 whose CONCOMPRAS header
    ''' has no CODASIENTO, all in one transaction. Returns one of three texts: success when any row
    ''' was affected, "No existen..." when none, or the failure text on error.
    ''' </summary>
    Public Function EliminarIntegracionComprasProveedores(ByVal empCodigo As Long, ByVal condiciones As String) As String
        ser = New BD.ABD
        cnn = ser.Abrir
        sql = ""

        ' Batch order: CONCOMPRASDETALLE delete, COMPRAS.CODCONCOMPRA cleared, CONCOMPRAS delete.
        ' The first two find their rows through the headers, so those go last. WITH (nolock) lets
        ' the subqueries read without shared locks, uncommitted rows included. The inner join to
        ' TIPOCOMPROBANTE drops purchases whose CODCOMPROBANTE has no match. condiciones, pasted
        ' three times after C.CODEMPRESA, must begin with AND and may use C, S and TC.
        sql = " DELETE FROM CONCOMPRASDETALLE " & vbCrLf & _
              " WHERE CODCONCOMPRA " & vbCrLf & _
              " IN (SELECT CODCONCOMPRA FROM CONCOMPRAS WITH (nolock) " & vbCrLf & _
              " WHERE CODCOMPRA IS NOT NULL " & vbCrLf & _
              " AND CODASIENTO IS NULL " & vbCrLf & _
              " AND CODCOMPRA IN  (SELECT C.CODCOMPRA FROM COMPRAS C WITH (nolock) " & vbCrLf & _
              " INNER JOIN SUCURSAL S ON C.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
              " INNER JOIN TIPOCOMPROBANTE TC ON C.CODCOMPROBANTE = TC.CODCOMPROBANTE " & vbCrLf & _
              " WHERE C.ESTADO = 5 AND C.CODEMPRESA =   " & empCodigo & "  " & condiciones & " )) " & vbCrLf & _
              " UPDATE COMPRAS SET CODCONCOMPRA = NULL WHERE CODCONCOMPRA IN( SELECT CODCONCOMPRA FROM CONCOMPRAS WITH (nolock) " & vbCrLf & _
              " WHERE CODCOMPRA IS NOT NULL " & vbCrLf & _
              " AND CODASIENTO IS NULL " & vbCrLf & _
              " AND CODCOMPRA IN " & vbCrLf & _
              " ( SELECT C.CODCOMPRA FROM COMPRAS C WITH (nolock) " & vbCrLf & _
              " INNER JOIN SUCURSAL S ON C.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
              " INNER JOIN TIPOCOMPROBANTE TC ON C.CODCOMPROBANTE = TC.CODCOMPROBANTE " & vbCrLf & _
              " WHERE C.ESTADO = 5 AND C.CODEMPRESA =  " & empCodigo & "  " & condiciones & " ))" & vbCrLf & _
              " DELETE FROM CONCOMPRAS " & vbCrLf & _
              " WHERE CODCOMPRA IS NOT NULL " & vbCrLf & _
              " AND CODASIENTO IS NULL " & vbCrLf & _
              " AND CODCOMPRA IN " & vbCrLf & _
              " ( SELECT C.CODCOMPRA FROM COMPRAS C WITH (nolock) " & vbCrLf & _
              " INNER JOIN SUCURSAL S ON C.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
              " INNER JOIN TIPOCOMPROBANTE TC ON C.CODCOMPROBANTE = TC.CODCOMPROBANTE " & vbCrLf & _
              " WHERE C.ESTADO = 5 AND C.CODEMPRESA =  " & empCodigo & "  " & condiciones & " )"
        ' El IVA del libro (MAGICIVA) se borra con el mismo filtro que su detalle.
        sql = sql.Substring(0, sql.IndexOf(" UPDATE COMPRAS")).Replace("CONCOMPRASDETALLE", "MAGICIVA") & sql
        ' The assignment just above copies the text up to " UPDATE COMPRAS" (the detail delete),
        ' renames its table to MAGICIVA and puts it in front. MAGICIVA rows keyed by CODCONCOMPRA
        ' therefore go first with the same filter, making four statements in all. That marker must
        ' remain in the batch, or IndexOf returns -1 and Substring throws before the Try. nro
        ' stays 0 unless ExecuteNonQuery completes.
        Dim nro As Integer
        Try
            myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "EliminarIntegComprasProv")
            cmd.Connection = cnn
            cmd.Transaction = myTrans
            cmd.CommandText = sql
            ' 300000 seconds, about 83 hours.
            cmd.CommandTimeout = 300000
            ' Sum of rows affected by all four statements, MAGICIVA deletes and COMPRAS updates
            ' included.
            nro = cmd.ExecuteNonQuery()
            myTrans.Commit()
        Catch ex As Exception
            MsgBox(ex.ToString)

            Try
                ' Rolls back by the name given to BeginTransaction; whether this succeeds or
                ' throws, the caller receives the same failure text.
                If myTrans IsNot Nothing Then myTrans.Rollback("EliminarIntegComprasProv")
            Catch exRoll As Exception

                If myTrans.Connection IsNot Nothing Then
                    Return "Registros no fueron eliminados!"
                End If
            End Try
            Return "Registros no fueron eliminados!"
        Finally
            ' Closes the connection on every path, including the Returns in Catch, before the
            ' message below is chosen from nro.
            ser.Cerrar(cnn)
        End Try
        If nro > 0 Then
            Return " Registros eliminados correctamente"
        Else
            Return "No existen Registros para eliminar"
        End If
    End Function

    ''' <summary>
    ''' Same four-statement batch as the supplier method, for purchases whose ESTADO is NULL or 7.
    ''' The explicit IS NULL is required because ESTADO = 7 is never true for a NULL state.
    ''' </summary>
    Public Function EliminarIntegracionComprasStock(ByVal empCodigo As Long, ByVal condiciones As String) As String
        ser = New BD.ABD
        cnn = ser.Abrir
        sql = ""

        sql = " DELETE FROM CONCOMPRASDETALLE " & vbCrLf & _
              " WHERE CODCONCOMPRA " & vbCrLf & _
              " IN (SELECT CODCONCOMPRA FROM CONCOMPRAS WITH (nolock) " & vbCrLf & _
              " WHERE CODCOMPRA IS NOT NULL " & vbCrLf & _
              " AND CODASIENTO IS NULL " & vbCrLf & _
              " AND CODCOMPRA IN  (SELECT C.CODCOMPRA FROM COMPRAS C WITH (nolock) " & vbCrLf & _
              " INNER JOIN SUCURSAL S ON C.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
              " INNER JOIN TIPOCOMPROBANTE TC ON C.CODCOMPROBANTE = TC.CODCOMPROBANTE " & vbCrLf & _
              " WHERE (C.ESTADO IS NULL or C.ESTADO = 7) AND C.CODEMPRESA =   " & empCodigo & "  " & condiciones & " )) " & vbCrLf & _
              " UPDATE COMPRAS SET CODCONCOMPRA = NULL WHERE CODCONCOMPRA IN( SELECT CODCONCOMPRA FROM CONCOMPRAS WITH (nolock) " & vbCrLf & _
              " WHERE CODCOMPRA IS NOT NULL " & vbCrLf & _
              " AND CODASIENTO IS NULL " & vbCrLf & _
              " AND CODCOMPRA IN " & vbCrLf & _
              " ( SELECT C.CODCOMPRA FROM COMPRAS C WITH (nolock) " & vbCrLf & _
              " INNER JOIN SUCURSAL S ON C.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
              " INNER JOIN TIPOCOMPROBANTE TC ON C.CODCOMPROBANTE = TC.CODCOMPROBANTE " & vbCrLf & _
              " WHERE (C.ESTADO IS NULL or C.ESTADO = 7) AND C.CODEMPRESA =  " & empCodigo & "  " & condiciones & " ))" & vbCrLf & _
              " DELETE FROM CONCOMPRAS " & vbCrLf & _
              " WHERE CODCOMPRA IS NOT NULL " & vbCrLf & _
              " AND CODASIENTO IS NULL " & vbCrLf & _
              " AND CODCOMPRA IN " & vbCrLf & _
              " ( SELECT C.CODCOMPRA FROM COMPRAS C WITH (nolock) " & vbCrLf & _
              " INNER JOIN SUCURSAL S ON C.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
              " INNER JOIN TIPOCOMPROBANTE TC ON C.CODCOMPROBANTE = TC.CODCOMPROBANTE " & vbCrLf & _
              " WHERE (C.ESTADO IS NULL or C.ESTADO = 7) AND C.CODEMPRESA =  " & empCodigo & "  " & condiciones & " )"
        ' El IVA del libro (MAGICIVA) se borra con el mismo filtro que su detalle.
        sql = sql.Substring(0, sql.IndexOf(" UPDATE COMPRAS")).Replace("CONCOMPRASDETALLE", "MAGICIVA") & sql
        Dim nro As Integer
        Try
            ' Snapshot isolation here, where the other methods use ReadCommitted. SQL Server
            ' refuses snapshot transactions unless ALLOW_SNAPSHOT_ISOLATION is on for the
            ' database; in that case the batch fails and the failure text is returned with nothing
            ' deleted.
            myTrans = cnn.BeginTransaction(IsolationLevel.Snapshot, "EliminarIntegComprasStock")
            cmd.Connection = cnn
            cmd.Transaction = myTrans
            cmd.CommandText = sql
            ' 300000 seconds, about 83 hours.
            cmd.CommandTimeout = 300000
            nro = cmd.ExecuteNonQuery()
            myTrans.Commit()
        Catch ex As Exception
            MsgBox(ex.ToString)

            Try
                If myTrans IsNot Nothing Then myTrans.Rollback("EliminarIntegComprasStock")
            Catch exRoll As Exception

                If myTrans.Connection IsNot Nothing Then
                    Return "Registros no fueron eliminados!"
                End If
            End Try
            Return "Registros no fueron eliminados!"
        Finally
            ser.Cerrar(cnn)
        End Try
        If nro > 0 Then
            Return " Registros eliminados correctamente"
        Else
            Return "No existen Registros para eliminar"
        End If
    End Function

    ''' <summary>
    ''' Sales with ESTADO = 5 that have no VENTASDETALLE line.
    ''' </summary>
    Public Function EliminarIntegracionVentasClientes(ByVal empCodigo As Long, ByVal condiciones As String) As String
        ser = New BD.ABD
        cnn = ser.Abrir
        sql = ""

        ' condiciones follows VE.CODEMPRESA and may use VE, S and TC. At the Replace below the
        ' text is still only this detail delete, so the copy becomes a MAGICIVA delete keyed by
        ' CODCONVENTAS and placed first. VENTASDETALLE is untouched because the search is for
        ' CONVENTASDETALLE. The header delete is appended only afterwards; appending it earlier
        ' would make "& sql" send it twice.
        sql = " DELETE FROM CONVENTASDETALLE " & vbCrLf & _
              " WHERE CODCONVENTAS " & vbCrLf & _
              " IN (SELECT CODCONVENTAS FROM CONVENTAS " & vbCrLf & _
              " WHERE CODVENTA IS NOT NULL " & vbCrLf & _
              " AND CODASIENTO IS NULL " & vbCrLf & _
              " AND CODVENTA IN  ( SELECT VE.CODVENTA FROM VENTAS VE " & vbCrLf & _
              " INNER JOIN SUCURSAL S ON VE.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
              " INNER JOIN TIPOCOMPROBANTE TC ON VE.CODCOMPROBANTE = TC.CODCOMPROBANTE " & vbCrLf & _
              " WHERE VE.ESTADO = 5  AND (SELECT COUNT(CODVENTA) FROM VENTASDETALLE WHERE CODVENTA = VE.CODVENTA ) = 0 " & vbCrLf & _
              " AND VE.CODEMPRESA =  " & empCodigo & " " & condiciones & " ))"
        ' El IVA del libro (MAGICIVA) se borra con el mismo filtro que su detalle.
        sql = sql.Replace("CONVENTASDETALLE", "MAGICIVA") & sql

        ' Headers go last, since both deletes above locate their rows through CONVENTAS; the batch
        ' is MAGICIVA, CONVENTASDETALLE, CONVENTAS.
        sql = sql + " DELETE FROM CONVENTAS " & vbCrLf & _
              " WHERE CODVENTA IS NOT NULL " & vbCrLf & _
              " AND CODASIENTO IS NULL " & vbCrLf & _
              " AND CODVENTA IN " & vbCrLf & _
              " ( SELECT VE.CODVENTA FROM VENTAS VE " & vbCrLf & _
              " INNER JOIN SUCURSAL S ON VE.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
              " INNER JOIN TIPOCOMPROBANTE TC ON VE.CODCOMPROBANTE = TC.CODCOMPROBANTE " & vbCrLf & _
              " WHERE VE.ESTADO = 5 AND (SELECT COUNT(CODVENTA) FROM VENTASDETALLE WHERE CODVENTA = VE.CODVENTA ) = 0  " & vbCrLf & _
              " AND VE.CODEMPRESA =     " & empCodigo & " " & condiciones & " ) "

        Dim nro As Integer
        Try
            myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "EliminarIntegVentasCli")
            cmd.Connection = cnn
            cmd.Transaction = myTrans
            cmd.CommandText = sql
            cmd.CommandTimeout = 300000
            nro = cmd.ExecuteNonQuery()
            myTrans.Commit()
        Catch ex As Exception
            ' No message box in this Catch; the caller sees only the returned text.
            Try
                If myTrans IsNot Nothing Then myTrans.Rollback("EliminarIntegVentasCli")
            Catch exRoll As Exception

                If myTrans.Connection IsNot Nothing Then
                    Return "Registros no fueron eliminados!"
                End If
            End Try
            Return "Registros no fueron eliminados!"
        Finally
            ser.Cerrar(cnn)
        End Try
        If nro > 0 Then
            Return " Registros eliminados correctamente"
        Else
            Return "No existen Registros para eliminar"
        End If
    End Function

    ''' <summary>
    ''' Sales whose ESTADO is not 5, with no test on VENTASDETALLE. A NULL ESTADO fails &lt;&gt; 5,
    ''' so those sales are left alone.
    ''' </summary>
    Public Function EliminarIntegracionVentasStock(ByVal empCodigo As Long, ByVal condiciones As String) As String
        ser = New BD.ABD
        cnn = ser.Abrir
        sql = ""
        ' T-SQL DELETE ... FROM form: the rows removed are the CONVENTASDETALLE rows (alias cd)
        ' that survive the joins to CONVENTAS V, VENTAS VE, SUCURSAL and TIPOCOMPROBANTE and the
        ' WHERE filter. condiciones comes after V.CODEMPRESA and may use V, VE, S and TC. The
        ' Replace below renames both occurrences of the table to MAGICIVA while alias cd and
        ' CODCONVENTAS stay, so the copy reaches MAGICIVA through the same joins.
        sql = " DELETE FROM CONVENTASDETALLE  " & vbCrLf & _
              " FROM CONVENTASDETALLE cd with (nolock) " & vbCrLf & _
              " INNER JOIN CONVENTAS V  with (nolock) ON V.CODCONVENTAS = CD.CODCONVENTAS  " & vbCrLf & _
              " INNER JOIN VENTAS VE  with (nolock) ON VE.CODVENTA = V.CODVENTA   " & vbCrLf & _
              " INNER JOIN SUCURSAL S  with (nolock) ON VE.CODSUCURSAL = S.CODSUCURSAL  " & vbCrLf & _
              " INNER JOIN TIPOCOMPROBANTE TC  with (nolock) ON VE.CODCOMPROBANTE = TC.CODCOMPROBANTE  " & vbCrLf & _
              " WHERE(V.CODVENTA Is Not NULL) " & vbCrLf & _
              " AND V.CODASIENTO IS NULL   " & vbCrLf & _
              " AND VE.ESTADO  <> 5  " & vbCrLf & _
              " AND V.CODEMPRESA =     " & empCodigo & " " & condiciones & "  "
        ' El IVA del libro (MAGICIVA) se borra con el mismo filtro que su detalle.
        sql = sql.Replace("CONVENTASDETALLE", "MAGICIVA") & sql

        ' Header delete with the same joins and filter, placed after both detail deletes that join
        ' through CONVENTAS.
        sql = sql + " DELETE FROM CONVENTAS  " & vbCrLf & _
              " FROM CONVENTAS V  with (nolock) " & vbCrLf & _
              " INNER JOIN VENTAS VE  with (nolock) ON VE.CODVENTA = V.CODVENTA  " & vbCrLf & _
              " INNER JOIN SUCURSAL S  with (nolock) ON VE.CODSUCURSAL = S.CODSUCURSAL  " & vbCrLf & _
              " INNER JOIN TIPOCOMPROBANTE TC  with (nolock) ON VE.CODCOMPROBANTE = TC.CODCOMPROBANTE  " & vbCrLf & _
              " WHERE(V.CODVENTA Is Not NULL) " & vbCrLf & _
              " AND V.CODASIENTO IS NULL   " & vbCrLf & _
              " AND VE.ESTADO  <> 5  " & vbCrLf & _
              " AND V.CODEMPRESA =     " & empCodigo & " " & condiciones & "  "


        Dim nro As Integer
        Try
            myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "EliminarIntegVentasStock")
            cmd.Connection = cnn
            cmd.Transaction = myTrans
            cmd.CommandText = sql
            ' 2000000000 seconds, roughly 63 years.
            cmd.CommandTimeout = 2000000000
            nro = cmd.ExecuteNonQuery()
            myTrans.Commit()
        Catch ex As Exception
            MsgBox(ex.ToString)
            Try
                If myTrans IsNot Nothing Then myTrans.Rollback("EliminarIntegVentasStock")
            Catch exRoll As Exception

                If myTrans.Connection IsNot Nothing Then
                    Return "Registros no fueron eliminados!"
                End If
            End Try
            Return "Registros no fueron eliminados!"
        Finally
            ser.Cerrar(cnn)
        End Try
        If nro > 0 Then
            Return " Registros eliminados correctamente"
        Else
            Return "No existen Registros para eliminar"
        End If
    End Function


    ''' <summary>
    ''' Deletes the accounting entries built from bank debits in three steps: DETASIENTO lines, the
    ''' MOVIASIENTO.CODASIENTOCONTA link, then the ASIENTOS rows. This all happens inside one
    ''' transaction on cnn, with cnn1 used for the reads that come first. The returned text depends
    ''' on how many asientos were found, not on rows deleted.
    ''' </summary>
    Public Function EliminarAsientosBancosDebitos(ByVal empCodigo As Long, ByVal usuCodigo As Long, ByVal condiciones As String, ByVal condicionesFecha As String) As String
        ' datos starts as Nothing, which & treats as an empty string, so the first pass of the
        ' loop just produces one DELETE line.
        Dim datos As String
        Dim objDebito As New GarnoVio.LibroVenta
        Dim nro As Integer
        ' Passed as the last argument of EliminarAsiento for every asiento of the run.
        Dim operacion As Integer = 3
        Dim ii As Integer
        Dim flag As Boolean = False

        ser = New BD.ABD
        cnn = ser.Abrir
        cnn1 = New SqlClient.SqlConnection
        cnn1 = ser.Abrir

        sql = ""
        ' First statement of the batch: the DETASIENTO lines of every asiento that
        ' MOVIASIENTO.CODASIENTOCONTA points to, for movements linked through MOVIASIENTOMOVI to
        ' DEBITOS. condiciones and condicionesFecha follow MA.CODEMPRESA with MA, MAM and D in
        ' scope, so each must begin with AND.
        sql = " DELETE FROM DETASIENTO " & vbCrLf & _
              " WHERE CODASIENTO " & vbCrLf & _
              " IN(SELECT A.CODASIENTO FROM ASIENTOS A " & vbCrLf & _
              " WHERE CODASIENTO " & vbCrLf & _
              " IN(SELECT MA.CODASIENTOCONTA FROM MOVIASIENTO MA " & vbCrLf & _
              " INNER JOIN MOVIASIENTOMOVI MAM ON MAM.CODASIENTO = MA.CODASIENTO " & vbCrLf & _
              " INNER JOIN DEBITOS D ON MAM.CODDEBITO = D.CODDEBITO " & vbCrLf & _
              " WHERE MAM.CODDEBITO IS NOT NULL AND " & vbCrLf & _
              " MA.CODEMPRESA = " & empCodigo & " " & condiciones & " " & condicionesFecha & ")) " & vbCrLf

        ' Same selection returning only asiento ids; it runs once through the reader below and
        ' once more into dt.
        sql1 = " SELECT CODASIENTO FROM ASIENTOS " & vbCrLf & _
              " WHERE CODASIENTO " & vbCrLf & _
              " IN(SELECT MA.CODASIENTOCONTA FROM MOVIASIENTO MA " & vbCrLf & _
              " INNER JOIN MOVIASIENTOMOVI MAM ON MAM.CODASIENTO = MA.CODASIENTO " & vbCrLf & _
              " INNER JOIN DEBITOS D ON MAM.CODDEBITO = D.CODDEBITO " & vbCrLf & _
              " WHERE MA.CODEMPRESA = " & empCodigo & " " & condiciones & "  " & vbCrLf & _
              " AND MAM.CODDEBITO IS NOT NULL " & condicionesFecha & " )"

        Try
            cmd1.Connection = cnn1
            cmd1.CommandText = sql1
            dr1 = cmd1.ExecuteReader()
            ' One DELETE per id, e.g. ids 10 and 12 give two lines. The ids are captured before
            ' the batch because its UPDATE clears CODASIENTOCONTA, after which a subquery could no
            ' longer find these asientos.
            While dr1.Read
                datos = datos & "  DELETE FROM ASIENTOS " & vbCrLf & _
                " WHERE CODASIENTO  = " & dr1("CODASIENTO") & " " & vbCrLf
            End While
            ' HasRows still reports whether the result had rows after Read has consumed them all.
            flag = dr1.HasRows
        Catch ex As Exception
            MsgBox(ex.ToString)
            ser.Cerrar(cnn)
            ser.Cerrar(cnn1)
            Return "Registros no fueron eliminados!"
        Finally
            If dr1 IsNot Nothing Then dr1.Close()
        End Try

        ' No asiento found: both connections are closed and no transaction is opened, so nothing
        ' is deleted.
        If flag = False Then
            ser.Cerrar(cnn)
            ser.Cerrar(cnn1)
            Return "No existen Registros para eliminar"
        End If

        ' Placed after the DETASIENTO delete, which still needs CODASIENTOCONTA to find its
        ' asientos, and before the ASIENTOS deletes, which rely on the saved ids. condicionesFecha
        ' lands in a join over MAM and D only, and condiciones in the MOVIASIENTO subquery. The
        ' date filter may therefore use only MAM or D columns, and condiciones only MA columns.
        sql = sql + " UPDATE MOVIASIENTO SET CODASIENTOCONTA = NULL " & vbCrLf & _
              " WHERE CODASIENTO IN " & vbCrLf & _
              " (SELECT CODASIENTO FROM MOVIASIENTO MA WHERE MA.CODASIENTO " & vbCrLf & _
              " IN ( SELECT CODASIENTO FROM MOVIASIENTOMOVI MAM " & vbCrLf & _
              " INNER JOIN  DEBITOS D ON MAM.CODDEBITO = D.CODDEBITO " & vbCrLf & _
              " AND MAM.CODDEBITO IS NOT NULL  " & condicionesFecha & " ) " & vbCrLf & _
              " AND CODEMPRESA = " & empCodigo & "  " & condiciones & " ) " & vbCrLf
        sql = sql + datos


        Dim dt As New DataTable
        dt.Rows.Clear()
        Try
            ' Runs sql1 again on cnn1 to fill dt for the EliminarAsiento loop.
            cmd.Connection = cnn1
            cmd.CommandText = sql1
            da = New SqlClient.SqlDataAdapter(cmd)
            da.Fill(dt)
        Catch ex As Exception
            MsgBox(ex.ToString)
            ser.Cerrar(cnn)
            ser.Cerrar(cnn1)
            Return "Registros no fueron eliminados!"
        Finally

        End Try
        Try
            myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "EliminarAsientoDebito")
            cmd.Connection = cnn
            cmd.Transaction = myTrans
            cmd.CommandText = sql

            ' EliminarAsiento runs once per asiento id before the batch executes; if one throws,
            ' the Catch rolls back the batch transaction and reports failure.
            For ii = 0 To dt.Rows.Count - 1
                objDebito.EliminarAsiento(dt.Rows(ii).Item("CODASIENTO"), usuCodigo, empCodigo, operacion)
            Next
            ' 30000 seconds, about 8 hours 20 minutes.
            cmd.CommandTimeout = 30000
            cmd.ExecuteNonQuery()
            ' Counts asientos found, so e.g. two asientos with six DETASIENTO lines in all still
            ' give nro = 2.
            nro = dt.Rows.Count
            myTrans.Commit()

        Catch ex As Exception
            MsgBox(ex.ToString)
            Try
                If myTrans IsNot Nothing Then myTrans.Rollback("EliminarAsientoDebito")
            Catch exRoll As Exception

                If myTrans.Connection IsNot Nothing Then
                    Return "Registros no fueron eliminados!"
                End If
            End Try
            Return "Registros no fueron eliminados!"
        Finally
            ser.Cerrar(cnn)
            ser.Cerrar(cnn1)
        End Try
        If nro > 0 Then
            Return " Registros eliminados correctamente"
        Else
            Return "No existen Registros para eliminar"
        End If
    End Function

    ''' <summary>
    ''' Mirrors the debit method, following MOVIASIENTOMOVI.CODCREDITO into CREDITOS (alias C)
    ''' instead of CODDEBITO into DEBITOS; condicionesFecha may therefore name C columns in place of
    ''' D ones.
    ''' </summary>
    Public Function EliminarAsientosBancosCreditos(ByVal empCodigo As Long, ByVal usuCodigo As Long, ByVal condiciones As String, ByVal condicionesFecha As String) As String
        Dim datos As String
        Dim objCredito As New GarnoVio.LibroVenta
        Dim nro As Integer
        Dim operacion As Integer = 3
        Dim ii As Integer
        Dim flag As Boolean = False

        ser = New BD.ABD
        cnn = ser.Abrir
        cnn1 = New SqlClient.SqlConnection
        cnn1 = ser.Abrir

        sql = ""
        sql = " DELETE FROM DETASIENTO " & vbCrLf & _
              " WHERE CODASIENTO " & vbCrLf & _
              " IN(SELECT A.CODASIENTO FROM ASIENTOS A " & vbCrLf & _
              " WHERE CODASIENTO " & vbCrLf & _
              " IN(SELECT MA.CODASIENTOCONTA FROM MOVIASIENTO MA " & vbCrLf & _
              " INNER JOIN MOVIASIENTOMOVI MAM ON MAM.CODASIENTO = MA.CODASIENTO " & vbCrLf & _
              " INNER JOIN CREDITOS C ON MAM.CODCREDITO = C.CODCREDITO " & vbCrLf & _
              " WHERE MAM.CODCREDITO IS NOT NULL AND " & vbCrLf & _
              " MA.CODEMPRESA = " & empCodigo & " " & condiciones & " " & condicionesFecha & ")) " & vbCrLf

        sql1 = " SELECT CODASIENTO FROM ASIENTOS " & vbCrLf & _
              " WHERE CODASIENTO " & vbCrLf & _
              " IN(SELECT MA.CODASIENTOCONTA FROM MOVIASIENTO MA " & vbCrLf & _
              " INNER JOIN MOVIASIENTOMOVI MAM ON MAM.CODASIENTO = MA.CODASIENTO " & vbCrLf & _
              " INNER JOIN CREDITOS C ON MAM.CODCREDITO = C.CODCREDITO " & vbCrLf & _
              " WHERE MA.CODEMPRESA = " & empCodigo & " " & condiciones & "  " & vbCrLf & _
              " AND MAM.CODCREDITO IS NOT NULL " & condicionesFecha & " )"

        Try
            cmd1.Connection = cnn1
            cmd1.CommandText = sql1
            dr1 = cmd1.ExecuteReader()
            ' Ids are saved here for the same reason as with debits: the UPDATE in the batch
            ' clears the CODASIENTOCONTA link the selection depends on.
            While dr1.Read
                datos = datos & "  DELETE FROM ASIENTOS " & vbCrLf & _
                " WHERE CODASIENTO  = " & dr1("CODASIENTO") & " " & vbCrLf
            End While
            flag = dr1.HasRows
        Catch ex As Exception
            MsgBox(ex.ToString)
            ser.Cerrar(cnn)
            ser.Cerrar(cnn1)
            Return "Registros no fueron eliminados!"
        Finally
            If dr1 IsNot Nothing Then dr1.Close()
        End Try

        If flag = False Then
            ser.Cerrar(cnn)
            ser.Cerrar(cnn1)
            Return "No existen Registros para eliminar"
        End If

        ' Same position as in the debit method: after the DETASIENTO delete and before the per-id
        ' ASIENTOS deletes. condicionesFecha again sits in the join over MAM and C.
        sql = sql + " UPDATE MOVIASIENTO SET CODASIENTOCONTA = NULL " & vbCrLf & _
              " WHERE CODASIENTO  IN " & vbCrLf & _
              " (SELECT CODASIENTO FROM MOVIASIENTO MA WHERE MA.CODASIENTO " & vbCrLf & _
              " IN ( SELECT CODASIENTO FROM MOVIASIENTOMOVI MAM " & vbCrLf & _
              " INNER JOIN  CREDITOS C ON MAM.CODCREDITO = C.CODCREDITO " & vbCrLf & _
              " AND MAM.CODCREDITO IS NOT NULL " & condicionesFecha & " ) " & vbCrLf & _
              " AND CODEMPRESA = " & empCodigo & "  " & condiciones & "  ) " & vbCrLf
        sql = sql + datos


        Dim dt As New DataTable
        dt.Rows.Clear()
        Try
            cmd.Connection = cnn1
            cmd.CommandText = sql1
            da = New SqlClient.SqlDataAdapter(cmd)
            da.Fill(dt)
        Catch ex As Exception
            MsgBox(ex.ToString)
            ser.Cerrar(cnn)
            ser.Cerrar(cnn1)
            Return "Registros no fueron eliminados!"
        Finally

        End Try
        Try
            ' The transaction name is repeated in the Rollback below and must match it.
            myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "EliminarAsientoCredito")
            cmd.Connection = cnn
            cmd.Transaction = myTrans
            cmd.CommandText = sql

            For ii = 0 To dt.Rows.Count - 1
                objCredito.EliminarAsiento(dt.Rows(ii).Item("CODASIENTO"), usuCodigo, empCodigo, operacion)
            Next

            ' 30000 seconds, as in the debit method.
            cmd.CommandTimeout = 30000
            cmd.ExecuteNonQuery()
            nro = dt.Rows.Count
            myTrans.Commit()

        Catch ex As Exception
            MsgBox(ex.ToString)
            Try
                If myTrans IsNot Nothing Then myTrans.Rollback("EliminarAsientoCredito")
            Catch exRoll As Exception

                If myTrans.Connection IsNot Nothing Then
                    Return "Registros no fueron eliminados!"
                End If
            End Try
            Return "Registros no fueron eliminados!"
        Finally
            ser.Cerrar(cnn)
            ser.Cerrar(cnn1)
        End Try
        If nro > 0 Then
            Return " Registros eliminados correctamente"
        Else
            Return "No existen Registros para eliminar"
        End If
    End Function

End Class
End Namespace
