Imports BD
Imports System.Data.SqlClient
Imports Funcion
Imports SentLibroCompra
Imports GarnoVio
Imports SentAuditoria


Namespace WelriTix

Partial Public Class IntegracionContable

    'ELIMINAR COMPRAS PROVEEDORES 
    Function EliminarIntegracionComprasProveedores(ByVal empCodigo As Long, ByVal condiciones As String, ByVal CodSucursal As Long, ByVal CodUsuario As Long, ByRef fechadesde As String, ByRef fechahasta As String) As String
        ' ser, cnn, sql, cmd and myTrans are not declared in this method, and every method here
        ' assigns them again. Each call therefore overwrites the connection, command text and
        ' transaction left by the previous one, and overlapping calls would interfere.
        ser = New ABD
        cnn = ser.Abrir

        sql = ""
        ' T-SQL applies IF only to the single statement that follows, so the existence test on
        ' CONCOMPRASDETALLE guards just this detail DELETE; the CONCOMPRAS delete appended below
        ' runs either way. Detail rows are found through their CONCOMPRAS header, restricted to
        ' headers with a CODCOMPRA and no CODASIENTO whose purchase has ESTADO = 5 and belongs to
        ' empCodigo. condiciones is pasted verbatim after the company test inside the innermost
        ' subquery, so it must begin with AND and may name the aliases C and S.
        sql = " if exists (select * from dbo.sysobjects where id = object_id(N'[dbo].[CONCOMPRASDETALLE]') and OBJECTPROPERTY(id, N'IsUserTable') = 1)  DELETE FROM CONCOMPRASDETALLE " _
            & " WHERE CODCONCOMPRA " _
            & " IN (SELECT CODCONCOMPRA FROM CONCOMPRAS " _
            & " WHERE CODCOMPRA IS NOT NULL " _
            & " AND CODASIENTO IS NULL " _
            & " AND CODCOMPRA IN " _
            & " ( SELECT C.CODCOMPRA FROM COMPRAS C " _
            & " INNER JOIN SUCURSAL S ON C.CODSUCURSAL = S.CODSUCURSAL " _
              & " WHERE C.ESTADO " _
            & " = 5 AND C.CODEMPRESA =   " & (empCodigo) & " " _
     & condiciones & " ))"

        ' Appended with no separator, giving a two-statement batch. It has to come after the
        ' detail delete, which finds its rows through these CONCOMPRAS headers and would match
        ' nothing once they were gone. The purchase filter repeats the one above, so a change to
        ' one must be made to both.
        sql = sql & " DELETE FROM CONCOMPRAS " _
          & " WHERE CODCOMPRA IS NOT NULL " _
          & " AND CODASIENTO IS NULL " _
          & " AND CODCOMPRA IN " _
          & " ( SELECT C.CODCOMPRA FROM COMPRAS C " _
          & " INNER JOIN SUCURSAL S ON C.CODSUCURSAL = S.CODSUCURSAL " _
            & " WHERE C.ESTADO " _
          & " = 5 AND C.CODEMPRESA =   " & (empCodigo) & " " _
  & condiciones & ") "

        Try
            ' The same transaction name is passed to Rollback in the Catch, so the two strings
            ' must stay equal.
            myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "EliminarIntegComprasProv")
            cmd.Connection = cnn
            cmd.Transaction = myTrans
            cmd.CommandText = sql
            ' CommandTimeout counts seconds: 5 * 60 * 1000 = 300000 seconds, about 83 hours
            ' (300000 / 3600).
            cmd.CommandTimeout = 5 * 60 * 1000

            ' ExecuteNonQuery adds up the rows affected by every statement of the batch, e.g. 3
            ' detail rows plus 1 header give 4; 0 means no row matched.
            Dim a As Integer = cmd.ExecuteNonQuery
            ' The commit runs even when nothing was deleted; the count only chooses which message
            ' is returned.
            myTrans.Commit()

            If a > 0 Then
                Return " Registros eliminados correctamente"
            Else
                Return "No existen Registros para eliminar"
            End If

        Catch ex As Exception
            ' The full exception text is shown to the user before the rollback is attempted.
            MsgBox(ex.ToString)
            ' Whether the rollback succeeds or throws, the method ends with the same failure text,
            ' so the caller cannot tell the two apart.
            Try
                If myTrans IsNot Nothing Then myTrans.Rollback("EliminarIntegComprasProv")
            Catch ex2 As Exception
                If myTrans.Connection IsNot Nothing Then
                    Return "Registros no fueron eliminados!"
                End If
            Finally

            End Try
            Return "Registros no fueron eliminados!"
        Finally
            ' Runs on every exit, including the Returns inside Try and Catch, so the connection
            ' opened by ser.Abrir is handed to ser.Cerrar before the caller gets the message.
            ser.Cerrar(cnn)
        End Try

    End Function

    ''' <summary>
    ''' Same shape as the supplier method but for purchases whose ESTADO IS NULL, with three
    ''' statements and no existence test on CONCOMPRASDETALLE.
    ''' </summary>
    Function EliminarIntegracionComprasStock(ByVal empCodigo As Long, ByVal condiciones As String, ByVal CodSucursal As Long, ByVal CodUsuario As Long) As String
        ser = New ABD
        cnn = ser.Abrir

        sql = ""
        ' Batch order: detail rows, then COMPRAS.CODCONCOMPRA set to NULL for purchases pointing
        ' at the headers about to go, then the headers. The first two statements locate their rows
        ' through CONCOMPRAS, so both must run while the headers still exist. Statements are
        ' separated by vbCrLf, and condiciones is inserted three times with the aliases C and S in
        ' scope.
        sql = " DELETE FROM CONCOMPRASDETALLE " _
            & " WHERE CODCONCOMPRA " _
            & " IN (SELECT CODCONCOMPRA FROM CONCOMPRAS " _
            & " WHERE CODCOMPRA IS NOT NULL " _
            & " AND CODASIENTO IS NULL " _
            & " AND CODCOMPRA IN " _
            & " (SELECT C.CODCOMPRA FROM COMPRAS C " _
         & " INNER JOIN SUCURSAL S ON C.CODSUCURSAL = S.CODSUCURSAL " _
            & " WHERE C.ESTADO" _
          & " IS NULL AND C.CODEMPRESA =   " & (empCodigo) & "  " _
  & condiciones & " )) " _
          & vbCrLf & " UPDATE COMPRAS" _
        & " SET CODCONCOMPRA = NULL" _
            & " WHERE CODCONCOMPRA" _
            & " IN( SELECT CODCONCOMPRA FROM CONCOMPRAS " _
            & " WHERE CODCOMPRA IS NOT NULL " _
            & " AND CODASIENTO IS NULL " _
            & " AND CODCOMPRA IN " _
            & " ( SELECT C.CODCOMPRA FROM COMPRAS C " _
            & " INNER JOIN SUCURSAL S ON C.CODSUCURSAL = S.CODSUCURSAL " _
         & " WHERE C.ESTADO " _
          & " IS NULL AND C.CODEMPRESA =  " & (empCodigo) & "  " _
 & condiciones & " ))" _
         & vbCrLf & " DELETE FROM CONCOMPRAS " _
          & " WHERE CODCOMPRA IS NOT NULL " _
          & " AND CODASIENTO IS NULL " _
          & " AND CODCOMPRA IN " _
          & " ( SELECT C.CODCOMPRA FROM COMPRAS C " _
          & " INNER JOIN SUCURSAL S ON C.CODSUCURSAL = S.CODSUCURSAL " _
            & " WHERE C.ESTADO" _
          & " IS NULL AND C.CODEMPRESA =  " & (empCodigo) & "  " _
  & condiciones & " )"


        Try
            myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "EliminarIntegComprasStock")
            cmd.Connection = cnn
            cmd.Transaction = myTrans
            cmd.CommandText = sql
            cmd.CommandTimeout = 5 * 60 * 1000

            ' The count includes the COMPRAS rows updated, so it can be larger than the number of
            ' rows deleted.
            Dim a As Integer = cmd.ExecuteNonQuery
            myTrans.Commit()

            If a > 0 Then
                Return " Registros eliminados correctamente"
            Else
                Return "No existen Registros para eliminar"
            End If

        Catch ex As Exception
            MsgBox(ex.ToString)
            Try
                If myTrans IsNot Nothing Then myTrans.Rollback("EliminarIntegComprasStock")
            Catch ex2 As Exception
                If myTrans.Connection IsNot Nothing Then
                    Return "Registros no fueron eliminados!"
                End If
            Finally

            End Try
            Return "Registros no fueron eliminados!"
        Finally
            ser.Cerrar(cnn)
        End Try

    End Function

    'ELIMINAR VENTAS CLIENTES
    Function EliminarIntegracionVentasClientes(ByVal empCodigo As Long, ByVal condiciones As String, ByVal CodUsuario As Long, ByVal CodSucursal As Long) As String
        ' Targets sales whose ESTADO is not 0 and that have no VENTASDETALLE line at all. ESTADO
        ' <> 0 is unknown for a NULL state, so sales with ESTADO NULL are never selected.
        ser = New ABD
        cnn = ser.Abrir

        sql = ""
        ' The COUNT subquery is evaluated per candidate sale. condiciones follows the company test
        ' and may use the aliases V and S. Detail rows are removed first because they are located
        ' through their CONVENTAS header.
        sql = " DELETE FROM CONVENTASDETALLE " _
            & " WHERE CODCONVENTAS " _
            & " IN (SELECT CODCONVENTAS FROM CONVENTAS " _
            & " WHERE CODVENTA IS NOT NULL " _
            & " AND CODASIENTO IS NULL " _
            & " AND CODVENTA IN " _
            & " ( SELECT V.CODVENTA FROM VENTAS V " _
            & " INNER JOIN SUCURSAL S ON V.CODSUCURSAL = S.CODSUCURSAL " _
                & " WHERE V.ESTADO" _
                & " <> 0 " _
                & " AND (SELECT COUNT(CODVENTA) FROM VENTASDETALLE WHERE CODVENTA = V.CODVENTA ) = 0 " _
                & " AND V.CODEMPRESA =  " & (empCodigo) & " " _
         & condiciones & " ))"

        ' Header delete with the same sale filter; it follows the detail delete because that
        ' statement's subquery reads these headers.
        sql = sql & " DELETE FROM CONVENTAS " _
                & " WHERE CODVENTA IS NOT NULL " _
                & " AND CODASIENTO IS NULL " _
                & " AND CODVENTA IN " _
                & " ( SELECT V.CODVENTA FROM VENTAS V " _
                & " INNER JOIN SUCURSAL S ON V.CODSUCURSAL = S.CODSUCURSAL " _
                     & " WHERE V.ESTADO " _
                     & " <> 0 " _
                     & " AND (SELECT COUNT(CODVENTA) FROM VENTASDETALLE WHERE CODVENTA = V.CODVENTA ) = 0  " _
                     & " AND V.CODEMPRESA =     " & (empCodigo) & " " _
              & condiciones & " ) "

        Try
            myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "EliminarIntegVentasCli")
            cmd.Connection = cnn
            cmd.Transaction = myTrans
            cmd.CommandText = sql
            cmd.CommandTimeout = 5 * 60 * 1000

            Dim a As Integer = cmd.ExecuteNonQuery
            myTrans.Commit()

            If a > 0 Then
                Return " Registros eliminados correctamente"
            Else
                Return "No existen Registros para eliminar"
            End If

        Catch ex As Exception
            ' This Catch shows no message box, so a failure reaches the user only through the
            ' returned text.
            Try
                If myTrans IsNot Nothing Then myTrans.Rollback("EliminarIntegVentasCli")
            Catch ex2 As Exception
                If myTrans.Connection IsNot Nothing Then
                    Return "Registros no fueron eliminados!"
                End If
            Finally

            End Try
            Return "Registros no fueron eliminados!"
        Finally
            ser.Cerrar(cnn)
        End Try

    End Function

    ''' <summary>
    ''' Counterpart of the customer method: sales whose ESTADO is not 5 and that have at least one
    ''' VENTASDETALLE line (COUNT &lt;&gt; 0). A NULL ESTADO fails the &lt;&gt; test, so those sales
    ''' are skipped as well.
    ''' </summary>
    Function EliminarIntegracionVentasStock(ByVal empCodigo As Long, ByVal condiciones As String, ByVal CodUsuario As Long, ByVal CodSucursal As Long) As String
        ser = New ABD
        cnn = ser.Abrir

        sql = ""

        sql = " DELETE FROM CONVENTASDETALLE " _
               & " WHERE CODCONVENTAS " _
               & " IN (SELECT CODCONVENTAS FROM CONVENTAS " _
               & " WHERE CODVENTA IS NOT NULL " _
               & " AND CODASIENTO IS NULL " _
               & " AND CODVENTA IN " _
               & " ( SELECT V.CODVENTA FROM VENTAS V " _
               & " INNER JOIN SUCURSAL S ON V.CODSUCURSAL = S.CODSUCURSAL " _
                   & " WHERE V.ESTADO " _
                   & " <> 5 " _
                   & " AND (SELECT COUNT(CODVENTA) FROM VENTASDETALLE WHERE CODVENTA = V.CODVENTA ) <> 0 " _
                   & " AND V.CODEMPRESA =     " & (empCodigo) & " " _
                & condiciones & " )) "


        ' The header filter must match the detail delete's; if it selected more, headers would go
        ' while their detail rows stayed.
        sql = sql & " DELETE FROM CONVENTAS " _
                & " WHERE CODVENTA IS NOT NULL " _
                & " AND CODASIENTO IS NULL " _
                & " AND CODVENTA IN " _
                & " ( SELECT V.CODVENTA FROM VENTAS V " _
                & " INNER JOIN SUCURSAL S ON V.CODSUCURSAL = S.CODSUCURSAL " _
                & " WHERE V.ESTADO" _
                & " <> 5 " _
                & " AND (SELECT COUNT(CODVENTA) FROM VENTASDETALLE WHERE CODVENTA = V.CODVENTA ) <> 0 " _
                & " AND V.CODEMPRESA =     " & (empCodigo) & " " _
             & condiciones & " ) "

        Try
            myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "EliminarIntegVentasStock")
            cmd.Connection = cnn
            cmd.Transaction = myTrans
            cmd.CommandText = sql
            cmd.CommandTimeout = 5 * 60 * 1000

            Dim a As Integer = cmd.ExecuteNonQuery
            myTrans.Commit()

            If a > 0 Then
                Return " Registros eliminados correctamente"
            Else
                Return "No existen Registros para eliminar"
            End If

        Catch ex As Exception
            MsgBox(ex.ToString)
            Try
                If myTrans IsNot Nothing Then myTrans.Rollback("EliminarIntegVentasStock")
            Catch ex2 As Exception
                If myTrans.Connection IsNot Nothing Then
                    Return "Registros no fueron eliminados!"
                End If
            Finally

            End Try
            Return "Registros no fueron eliminados!"
        Finally
            ser.Cerrar(cnn)
        End Try

    End Function

#If False Then ' Copias de los métodos de IntegracionContable.EliminarIntegracionesYAsientosBancos.vb
    'ELIMINAR ASIENTOS BANCOS-DEBITO 
    Function EliminarAsientosBancosDebitos(ByVal empCodigo As Long, ByVal usuCodigo As Long, ByVal condiciones As String, ByVal condicionesFecha As String) As String
        Dim ContadorAsientos As Integer
        Dim TipoAsiento As Integer = 3
        Dim indice As Integer
        Dim blnExisten As Boolean = False
        Dim sqlAsiento As String
        Dim objLibroVenta As New LibroVenta()

        ' Two connections are opened: cnn1 carries the two reads of asiento ids and cnn the delete
        ' transaction. Both must reach ser.Cerrar on each exit, which is why every early Return
        ' closes both.
        ser = New ABD
        cnn = ser.Abrir()
        cnn1 = New SqlConnection

        cnn1 = ser.Abrir()

        sql = ""

        ' Removes the DETASIENTO lines of every ASIENTOS row that MOVIASIENTO.CODASIENTOCONTA
        ' points to, for movements linked through MOVIASIENTOMOVI to DEBITOS. condiciones and
        ' condicionesFecha are appended after MA.CODEMPRESA with MA, MAM and D in scope, so each
        ' must begin with AND.
        sql = " DELETE FROM DETASIENTO " _
              & " WHERE CODASIENTO " _
              & " IN(SELECT A.CODASIENTO FROM ASIENTOS A " _
                    & " WHERE CODASIENTO " _
                    & " IN(SELECT MA.CODASIENTOCONTA FROM MOVIASIENTO MA " _
                         & " INNER JOIN MOVIASIENTOMOVI MAM ON MAM.CODASIENTO = MA.CODASIENTO " _
                         & " INNER JOIN DEBITOS D ON MAM.CODDEBITO = D.CODDEBITO " _
                         & " WHERE MAM.CODDEBITO IS NOT NULL AND  MA.CODEMPRESA = " & empCodigo & " " & condiciones & " " & condicionesFecha & ")) " & vbCrLf

        ' Returns only the asiento ids of that same selection. It is run twice: once through a
        ' reader below to build one delete per id, and once into dtAsientos for the per-asiento
        ' calls.
        sql1 = " SELECT CODASIENTO FROM ASIENTOS " _
                     & " WHERE CODASIENTO " _
                     & " IN(SELECT MA.CODASIENTOCONTA FROM MOVIASIENTO MA " _
                      & " INNER JOIN MOVIASIENTOMOVI MAM ON MAM.CODASIENTO = MA.CODASIENTO " _
                      & " INNER JOIN DEBITOS D ON MAM.CODDEBITO = D.CODDEBITO " _
                      & " WHERE MA.CODEMPRESA = " & empCodigo & " " & condiciones & "  " _
                      & " AND MAM.CODDEBITO IS NOT NULL " & condicionesFecha & " )"


        Try

            cmd1.Connection = cnn1
            cmd1.CommandText = sql1
            ' Each id becomes its own DELETE line, e.g. ids 10 and 12 give two statements. The ids
            ' are captured now because the UPDATE added later clears CODASIENTOCONTA, after which
            ' no subquery could find these asientos.
            dr1 = cmd1.ExecuteReader
            While dr1.Read
                sqlAsiento = sqlAsiento + "  DELETE FROM ASIENTOS " _
                            & " WHERE CODASIENTO " _
                            & " = " & dr1("CODASIENTO") & " " & vbCrLf
            End While
            ' HasRows still tells whether the result had any row after the loop has consumed them
            ' all.
            blnExisten = dr1.HasRows
        Catch ex As Exception
            MsgBox(ex.ToString)
            ser.Cerrar(cnn)
            ser.Cerrar(cnn1)
            Return "Registros no fueron eliminados!"
        Finally
            If dr1 IsNot Nothing Then dr1.Close()
        End Try

        ' Nothing found: both connections are closed and no transaction is started.
        If blnExisten = False Then
            ser.Cerrar(cnn)
            ser.Cerrar(cnn1)
            Return "No existen Registros para eliminar"
        End If

        ' Must sit between the DETASIENTO delete, which finds asientos through CODASIENTOCONTA,
        ' and the ASIENTOS deletes, which use the saved ids. Here condicionesFecha lands in the
        ' join over MAM and D, and condiciones in the MOVIASIENTO subquery, so the date filter may
        ' rely only on MAM or D columns and the other only on MA columns.
        sql = sql & " UPDATE MOVIASIENTO SET CODASIENTOCONTA = NULL " _
                  & " WHERE CODASIENTO" _
                  & " IN  (SELECT CODASIENTO FROM MOVIASIENTO MA WHERE MA.CODASIENTO " _
                      & " IN ( SELECT CODASIENTO FROM MOVIASIENTOMOVI MAM " _
                      & " INNER JOIN  DEBITOS D ON MAM.CODDEBITO = D.CODDEBITO " _
                      & " AND MAM.CODDEBITO IS NOT NULL " _
                      & " " & condicionesFecha & " ) " _
                      & " AND CODEMPRESA = " & (empCodigo) & " " _
                      & " " & condiciones & " ) " & vbCrLf

        sql = sql + sqlAsiento

        Dim dtAsientos As New DataTable
        dtAsientos.Rows.Clear()

        Try

            cmd.Connection = cnn1
            ' Re-runs the id query on cnn1 into a DataTable that drives the EliminarAsiento loop.
            cmd.CommandText = sql1
            da = New SqlDataAdapter(cmd)
            da.Fill(dtAsientos)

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

            ' EliminarAsiento is called once per asiento id, with type 3, before the batch
            ' executes.
            For indice = 0 To dtAsientos.Rows.Count - 1
                'AUDITORIA 
                objLibroVenta.EliminarAsiento(dtAsientos.Rows(indice).Item("CODASIENTO"), usuCodigo, empCodigo, TipoAsiento)
            Next

            ' 30000 seconds, about 8 hours 20 minutes.
            cmd.CommandTimeout = 30000

            cmd.ExecuteNonQuery()
            ' The result counts asientos found, not rows affected by the batch, so one asiento
            ' with five detail lines still counts as 1.
            ContadorAsientos = dtAsientos.Rows.Count
            myTrans.Commit()

            If ContadorAsientos > 0 Then
                Return " Registros eliminados correctamente"
            Else
                Return "No existen Registros para eliminar"
            End If

        Catch ex As Exception
            MsgBox(ex.ToString)
            Try
                If myTrans IsNot Nothing Then myTrans.Rollback("EliminarAsientoDebito")
            Catch ex2 As Exception
                If myTrans.Connection IsNot Nothing Then
                    Return "Registros no fueron eliminados!"
                End If
            Finally

            End Try
            Return "Registros no fueron eliminados!"
        Finally
            ser.Cerrar(cnn)
            ser.Cerrar(cnn1)
        End Try

    End Function

    'ELIMINAR ASIENTOS BANCOS-CREDITOS 
    Function EliminarAsientosBancosCreditos(ByVal empCodigo As Long, ByVal usuCodigo As Long, ByVal condiciones As String, ByVal condicionesFecha As String) As String

        ' Mirrors the debit method, following MOVIASIENTOMOVI.CODCREDITO into CREDITOS (alias C)
        ' instead of CODDEBITO into DEBITOS, so condicionesFecha may name C columns rather than D.
        Dim ContadorAsientos As Integer
        Dim TipoAsiento As Integer = 3
        Dim indice As Integer
        Dim blnExisten As Boolean = False
        Dim sqlAsiento As String
        Dim objLibroVenta As New LibroVenta()

        ser = New ABD
        cnn = ser.Abrir()
        cnn1 = New SqlConnection

        cnn1 = ser.Abrir()

        sql = ""

        sql = " DELETE FROM DETASIENTO " _
              & " WHERE CODASIENTO " _
              & " IN(SELECT A.CODASIENTO FROM ASIENTOS A " _
                    & " WHERE CODASIENTO " _
                    & " IN(SELECT MA.CODASIENTOCONTA FROM MOVIASIENTO MA " _
                         & " INNER JOIN MOVIASIENTOMOVI MAM ON MAM.CODASIENTO = MA.CODASIENTO " _
                         & " INNER JOIN CREDITOS C ON MAM.CODCREDITO = C.CODCREDITO " _
                         & " WHERE MAM.CODCREDITO IS NOT NULL AND  MA.CODEMPRESA = " & empCodigo & " " & condiciones & " " & condicionesFecha & ")) " & vbCrLf

        sql1 = " SELECT CODASIENTO FROM ASIENTOS " _
                   & " WHERE CODASIENTO " _
                   & " IN(SELECT MA.CODASIENTOCONTA FROM MOVIASIENTO MA " _
                    & " INNER JOIN MOVIASIENTOMOVI MAM ON MAM.CODASIENTO = MA.CODASIENTO " _
                    & " INNER JOIN CREDITOS C ON MAM.CODCREDITO = C.CODCREDITO " _
                    & " WHERE MA.CODEMPRESA = " & empCodigo & " " & condiciones & "  " _
                    & " AND MAM.CODCREDITO IS NOT NULL " & condicionesFecha & " )"


        Try

            cmd1.Connection = cnn1
            cmd1.CommandText = sql1
            dr1 = cmd1.ExecuteReader
            While dr1.Read
                ' Same per-id capture as for debits: the ids must be saved before the batch clears
                ' CODASIENTOCONTA.
                sqlAsiento = sqlAsiento + "  DELETE FROM ASIENTOS " _
                            & " WHERE CODASIENTO " _
                            & " = " & dr1("CODASIENTO") & " " & vbCrLf
            End While
            blnExisten = dr1.HasRows
        Catch ex As Exception
            MsgBox(ex.ToString)
            ser.Cerrar(cnn)
            ser.Cerrar(cnn1)
            Return "Registros no fueron eliminados!"
        Finally
            If dr1 IsNot Nothing Then dr1.Close()
        End Try

        If blnExisten = False Then
            ser.Cerrar(cnn)
            ser.Cerrar(cnn1)
            Return "No existen Registros para eliminar"
        End If

        ' Sits between the DETASIENTO delete and the per-id ASIENTOS deletes for the same reason
        ' as in the debit method.
        sql = sql & " UPDATE MOVIASIENTO SET CODASIENTOCONTA = NULL " _
                  & " WHERE CODASIENTO " _
                  & " IN  (SELECT CODASIENTO FROM MOVIASIENTO MA WHERE MA.CODASIENTO " _
                      & " IN ( SELECT CODASIENTO FROM MOVIASIENTOMOVI MAM " _
                      & " INNER JOIN  CREDITOS C ON MAM.CODCREDITO = C.CODCREDITO " _
                      & " AND MAM.CODCREDITO IS NOT NULL" & " " & condicionesFecha & " ) " _
                      & " AND CODEMPRESA = " & (empCodigo) & "  " _
                      & condiciones & "  ) " & vbCrLf

        sql = sql + sqlAsiento

        Dim dtAsientos As New DataTable
        dtAsientos.Rows.Clear()

        Try

            cmd.Connection = cnn1
            cmd.CommandText = sql1
            da = New SqlDataAdapter(cmd)
            da.Fill(dtAsientos)

        Catch ex As Exception
            MsgBox(ex.ToString)
            ser.Cerrar(cnn)
            ser.Cerrar(cnn1)
            Return "Registros no fueron eliminados!"
        Finally

        End Try

        Try
            myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "EliminarAsientoCredito")
            cmd.Connection = cnn
            cmd.Transaction = myTrans
            cmd.CommandText = sql

            For indice = 0 To dtAsientos.Rows.Count - 1
                'AUDITORIA 
                objLibroVenta.EliminarAsiento(dtAsientos.Rows(indice).Item("CODASIENTO"), usuCodigo, empCodigo, TipoAsiento)
            Next

            cmd.CommandTimeout = 30000
            cmd.ExecuteNonQuery()
            ContadorAsientos = dtAsientos.Rows.Count
            myTrans.Commit()

            If ContadorAsientos > 0 Then
                Return " Registros eliminados correctamente"
            Else
                Return "No existen Registros para eliminar"
            End If

        Catch ex As Exception
            MsgBox(ex.ToString)
            Try
                If myTrans IsNot Nothing Then myTrans.Rollback("EliminarAsientoCredito")
            Catch ex2 As Exception
                If myTrans.Connection IsNot Nothing Then
                    Return "Registros no fueron eliminados!"
                End If
            Finally

            End Try
            Return "Registros no fueron eliminados!"
        Finally
            ser.Cerrar(cnn)
            ser.Cerrar(cnn1)
        End Try

    End Function
#End If


End Class
End Namespace
