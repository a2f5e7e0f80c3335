Namespace WelriTix
Partial Public Class IntegracionContable

    ''' <summary>
    ''' Deletes the accounting entries built from cobranzas for one company. It reads the matching
    ''' ASIENTOS codes and passes each one to garnoVio.EliminarAsiento, then runs one SQL batch
    ''' inside a transaction on cnn. It returns one of three fixed messages, and the success message
    ''' starts with a space, so callers that compare text must match it exactly.
    ''' </summary>
    Public Function EliminarAsientosCobranzas(ByVal empCodigo As Long, ByVal usuCodigo As Long, ByVal condiciones As String, ByVal condicionesFecha As String) As String
        Dim producto, resultado As String
        Dim totalRegistros, tipoOperacion As Integer
        Dim existenAsientos As Boolean

        ' Abre la conexion al servidor de datos y asigna las transacciones al Command 
        tipoOperacion = 3
        ' cnn1 serves both reads of sql1 and cnn carries the transaction, so the reads run outside
        ' it.
        ser = New BD.ABD
        cnn = ser.Abrir()
        cnn1 = New SqlClient.SqlConnection
        cnn1 = ser.Abrir()

        sql = "" : sql1 = ""
        producto = ""

        ' condiciones and condicionesFecha are appended as raw SQL right after "MA.CODEMPRESA =
        ' n", so each must be empty or begin with AND; e.g. 5 and " AND S.CODSUCURSAL = 2" give
        ' "MA.CODEMPRESA = 5 AND S.CODSUCURSAL = 2". This delete must stay first because it
        ' reaches its entries through MA.CODASIENTOCONTA, which the later UPDATE sets to NULL.
        sql = " DELETE FROM DETASIENTO " & vbCrLf & _
            " WHERE CODASIENTO " & vbCrLf & _
            " IN(SELECT A.CODASIENTO FROM ASIENTOS A " & vbCrLf & _
            " WHERE CODASIENTO " & vbCrLf & _
            " IN(SELECT MA.CODASIENTOCONTA FROM MOVIASIENTO MA " & vbCrLf & _
            " INNER JOIN SUCURSAL S ON S.CODSUCURSAL = MA.CODSUCURSAL " & vbCrLf & _
            " INNER JOIN MOVIASIENTOMOVI MAM ON MAM.CODASIENTO = MA.CODASIENTO " & vbCrLf & _
            " INNER JOIN COBRANZAS C ON MAM.CODCOBRANZA = C.CODCOBRANZA " & vbCrLf & _
            " WHERE MAM.CODCOBRANZA IS NOT NULL AND " & vbCrLf & _
            " MA.CODEMPRESA = " & empCodigo & " " & condiciones & " " & condicionesFecha & ")) " & vbCrLf


        sql1 = " SELECT CODASIENTO FROM ASIENTOS " & vbCrLf & _
                " WHERE CODASIENTO " & vbCrLf & _
                " IN(SELECT MA.CODASIENTOCONTA FROM MOVIASIENTO MA " & vbCrLf & _
                " INNER JOIN SUCURSAL S ON S.CODSUCURSAL = MA.CODSUCURSAL " & vbCrLf & _
                " INNER JOIN MOVIASIENTOMOVI MAM ON MAM.CODASIENTO = MA.CODASIENTO " & vbCrLf & _
                " INNER JOIN COBRANZAS C ON MAM.CODCOBRANZA = C.CODCOBRANZA " & vbCrLf & _
                " WHERE MA.CODEMPRESA = " & empCodigo & " " & condiciones & "  " & vbCrLf & _
                " AND MAM.CODCOBRANZA IS NOT NULL " & condicionesFecha & " )"

        Try
            cmd1.Connection = cnn1
            cmd1.CommandText = sql1
            dr1 = cmd1.ExecuteReader
            While dr1.Read
                ' Each row adds its own statement with a literal code, e.g. codes 101 and 205 give
                ' two DELETE FROM ASIENTOS lines. Literal codes keep these deletes working after
                ' the UPDATE breaks the subquery route to the entries.
                producto = producto & "  DELETE FROM ASIENTOS " & vbCrLf & _
                        " WHERE CODASIENTO  = " & dr1("CODASIENTO") & " " & vbCrLf
            End While
            ' False skips the batch and leaves totalRegistros at 0, which ends in "No existen
            ' Registros para eliminar".
            existenAsientos = dr1.HasRows
        Catch ex As Exception
            MsgBox(ex.ToString)
            ser.Cerrar(cnn)
            ser.Cerrar(cnn1)
            resultado = "Registros no fueron eliminados!"
            Return resultado
        Finally
            If dr1 IsNot Nothing Then dr1.Close()
        End Try

        If existenAsientos = True Then
            ' In this UPDATE condicionesFecha falls inside the join condition of the
            ' MOVIASIENTOMOVI subquery, not beside condiciones, so the date fragment must also be
            ' valid in that spot.
            sql = sql & " UPDATE MOVIASIENTO SET CODASIENTOCONTA = NULL " & vbCrLf & _
                " WHERE CODASIENTO  IN " & vbCrLf & _
                " (SELECT MA.CODASIENTO FROM MOVIASIENTO MA " & vbCrLf & _
                " INNER JOIN SUCURSAL S ON S.CODSUCURSAL = MA.CODSUCURSAL " & vbCrLf & _
                " WHERE MA.CODASIENTO  " & vbCrLf & _
                " IN ( SELECT CODASIENTO FROM MOVIASIENTOMOVI MAM " & vbCrLf & _
                " INNER JOIN  COBRANZAS C ON MAM.CODCOBRANZA = C.CODCOBRANZA " & vbCrLf & _
                " AND MAM.CODCOBRANZA IS NOT NULL " & condicionesFecha & " ) " & vbCrLf & _
                " AND MA.CODEMPRESA = " & empCodigo & " " & condiciones & " ) " & vbCrLf

            sql = sql & producto

            Dim ds As New DataTable

            ds.Rows.Clear()
            Try
                cmd.Connection = cnn1
                cmd.CommandText = sql1
                da = New SqlClient.SqlDataAdapter(cmd)
                ' This second read supplies the codes for EliminarAsiento and the count returned
                ' to the caller.
                da.Fill(ds)
            Catch ex As Exception
                MsgBox(ex.ToString)
                ser.Cerrar(cnn)
                ser.Cerrar(cnn1)
                resultado = "Registros no fueron eliminados!"
                Return resultado

            Finally

            End Try
            Dim f As Integer
            Try
                myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "EliminarAsientoCobranzas")
                cmd.Connection = cnn
                cmd.Transaction = myTrans
                cmd.CommandText = sql
                For f = 0 To ds.Rows.Count - 1
                    ' An exception from any of these calls skips the batch and goes to the
                    ' rollback.
                    garnoVio.EliminarAsiento(CLng(ds.Rows(f).Item("CODASIENTO")), usuCodigo, empCodigo, tipoOperacion)
                Next
                cmd.ExecuteNonQuery()
                ' The count is the DataTable row count, not the number of rows affected by
                ' ExecuteNonQuery.
                totalRegistros = ds.Rows.Count
                myTrans.Commit()
            Catch ex As Exception
                MsgBox(ex.ToString)
                Try
                    ' Whether or not Rollback throws, the same failure message is returned, and
                    ' the Finally still closes both connections.
                    If myTrans IsNot Nothing Then myTrans.Rollback("EliminarAsientoCobranzas")
                Catch exp As Exception
                    If Not myTrans.Connection Is Nothing Then
                        resultado = "Registros no fueron eliminados!"
                        Return resultado
                    End If
                Finally

                End Try
                resultado = "Registros no fueron eliminados!"
                Return resultado
            Finally
                ser.Cerrar(cnn)
                ser.Cerrar(cnn1)
            End Try
        Else
            ser.Cerrar(cnn)
            ser.Cerrar(cnn1)
        End If


        If totalRegistros > 0 Then
            resultado = " Registros eliminados correctamente"
        Else
            resultado = "No existen Registros para eliminar"
        End If
        Return resultado
    End Function
End Class
End Namespace
