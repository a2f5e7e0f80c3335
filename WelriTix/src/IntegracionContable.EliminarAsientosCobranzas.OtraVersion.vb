Option Strict Off
Imports System.Data.SqlClient
Namespace WelriTix
Partial Public Class IntegracionContable
    ''' <summary>
    ''' Removes the journal entries reached through collections in this order: detail rows, then the
    ''' MOVIASIENTO link, then the ASIENTOS headers, all in one transaction. condiciones and
    ''' condicionesFecha are pasted into the WHERE clauses and must be empty or start with AND.
    ''' </summary>
    Public Function EliminarAsientosCobranzas(ByVal empCodigo As Long, ByVal usuCodigo As Long, ByVal condiciones As String, ByVal condicionesFecha As String) As String
        '=========================================================================
        ' Funcionalidad : Elimina Asientos (Detasientos,moviasiento)                                                
        ' Parametros    : empresa
        '=========================================================================
        Dim afectados As Boolean
        ' Holds the number of entries found for deletion and chooses the final message; it stays 0
        ' when nothing matched.
        Dim afectados2 As Integer
        Dim moduCodigo As Integer = 3 'Libro Ventas
        ser = New BD.ABD
        cnn = ser.Abrir
        ' cnn1 serves the reads that gather entry codes, while cnn carries the transaction that
        ' runs the delete batch.
        cnn1 = New SqlConnection
        cnn1 = ser.Abrir
        sql = ""
        sql1 = ""
        Dim cadAsiento As String = ""

        ' Entries are found through MOVIASIENTO.CODASIENTOCONTA on rows that MOVIASIENTOMOVI links
        ' to a collection of the company, so only those entries are touched.
        sql = " DELETE FROM DETASIENTO " & _
        " WHERE CODASIENTO " & _
        " IN(SELECT A.CODASIENTO FROM ASIENTOS A " & _
        " WHERE CODASIENTO " & _
        " IN(SELECT MA.CODASIENTOCONTA FROM MOVIASIENTO MA " & _
        " INNER JOIN SUCURSAL S ON S.CODSUCURSAL = MA.CODSUCURSAL " & _
        " INNER JOIN MOVIASIENTOMOVI MAM ON MAM.CODASIENTO = MA.CODASIENTO " & _
        " INNER JOIN COBRANZAS C ON MAM.CODCOBRANZA = C.CODCOBRANZA " & _
        " WHERE MAM.CODCOBRANZA IS NOT NULL AND " & _
        " MA.CODEMPRESA = " & empCodigo & " " & condiciones & " " & condicionesFecha & ")) " & vbCrLf


        ' Selects the same entry codes as the DELETE above; they are read twice, once to build the
        ' header deletes and once to drive EliminarAsiento.
        sql1 = " SELECT CODASIENTO FROM ASIENTOS " & _
        " WHERE CODASIENTO " & _
        " IN(" & _
        "SELECT MA.CODASIENTOCONTA FROM MOVIASIENTO MA " & _
        " INNER JOIN SUCURSAL S ON S.CODSUCURSAL = MA.CODSUCURSAL " & _
        " INNER JOIN MOVIASIENTOMOVI MAM ON MAM.CODASIENTO = MA.CODASIENTO " & _
        " INNER JOIN COBRANZAS C ON MAM.CODCOBRANZA = C.CODCOBRANZA " & _
        " WHERE MA.CODEMPRESA = " & empCodigo & " " & condiciones & "  " & _
        " AND MAM.CODCOBRANZA IS NOT NULL " & condicionesFecha & " )"


        Try
            cmd1.Connection = cnn1
            cmd1.CommandText = sql1
            dr1 = cmd1.ExecuteReader()
            ' One DELETE is appended per code, so codes 10 and 11 give two DELETE FROM ASIENTOS
            ' statements separated by line breaks.
            While dr1.Read()
                cadAsiento = cadAsiento & "  DELETE FROM ASIENTOS " & _
                    " WHERE CODASIENTO  = " & dr1("CODASIENTO") & " " & vbCrLf
            End While
            ' HasRows still reports rows after the loop has read them all, so afectados is True
            ' exactly when at least one entry was found.
            afectados = dr1.HasRows
        Catch ex As Exception
            MsgBox(ex.ToString)
            ser.Cerrar(cnn)
            ser.Cerrar(cnn1)
            Return "Registros no fueron eliminados!"
        Finally
            ' The reader is closed here because cnn1 is used again for the Fill below, and by
            ' default a connection cannot run another command while a reader is open.
            If dr1 IsNot Nothing Then dr1.Close()
        End Try
        '=========================================================================
        If afectados Then
            ' The link is cleared after the detail delete and before the header deletes appended
            ' next, so no MOVIASIENTO row still points at an ASIENTOS row removed by this batch.
            sql = sql & " UPDATE MOVIASIENTO SET CODASIENTOCONTA = NULL " & _
            " WHERE CODASIENTO  IN " & _
            " (SELECT MA.CODASIENTO FROM MOVIASIENTO MA " & _
            " INNER JOIN SUCURSAL S ON S.CODSUCURSAL = MA.CODSUCURSAL " & _
            " WHERE MA.CODASIENTO  " & _
            " IN ( SELECT CODASIENTO FROM MOVIASIENTOMOVI MAM " & _
            " INNER JOIN  COBRANZAS C ON MAM.CODCOBRANZA = C.CODCOBRANZA " & _
            " AND MAM.CODCOBRANZA IS NOT NULL " & condicionesFecha & " ) " & _
            " AND MA.CODEMPRESA = " & empCodigo & " " & condiciones & " ) " & vbCrLf

            sql = sql & cadAsiento

            '=========================================================================
            'PROCEDIMIENTO PARA EXTRAE DATOS Y RECORRER LOS CÓDIGOS DE ASIENTOS                
            Dim dt As New DataTable
            dt.Rows.Clear()
            Try
                cmd.Connection = cnn1
                cmd.CommandText = sql1
                da = New SqlDataAdapter(cmd)
                da.Fill(dt)
            Catch ex As Exception
                MsgBox(ex.ToString)
                ser.Cerrar(cnn)
                ser.Cerrar(cnn1)
                Return "Registros no fueron eliminados!"
            Finally

            End Try


            '=========================================================================
            Try
                ' Start a local transaction
                myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "EliminarAsientoCobranzas")
                ' Assign transaction object for a pending local transaction
                cmd.Connection = cnn
                cmd.Transaction = myTrans
                cmd.CommandText = sql

                Dim i As Integer
                ' EliminarAsiento is called for each code before the batch runs; an exception from
                ' any call lands in the Catch, which rolls back.
                For i = 0 To dt.Rows.Count - 1

                    garnoVio.EliminarAsiento(dt.Rows(i)("CODASIENTO"), usuCodigo, empCodigo, moduCodigo)
                Next
                ' The combined batch runs once, after all EliminarAsiento calls.
                cmd.ExecuteNonQuery()
                afectados2 = dt.Rows.Count


                myTrans.Commit()
            Catch ex As Exception
                MsgBox(ex.ToString)
                Try
                    ' A failed rollback is absorbed; every error path returns the same text, and
                    ' Finally closes both connections.
                    If myTrans IsNot Nothing Then myTrans.Rollback("EliminarAsientoCobranzas")
                Catch ex2 As Exception
                    If Not myTrans.Connection Is Nothing Then
                        Return "Registros no fueron eliminados!"
                    End If
                Finally

                End Try
                Return "Registros no fueron eliminados!"
            Finally
                ser.Cerrar(cnn)
                ser.Cerrar(cnn1)
            End Try

        Else
            ser.Cerrar(cnn)
            ser.Cerrar(cnn1)
        End If


        If afectados2 > 0 Then
            Return " Registros eliminados correctamente"
        Else
            Return "No existen Registros para eliminar"
        End If


    End Function


End Class
End Namespace
