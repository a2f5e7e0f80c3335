Imports System.Math
Imports BD.ABD
Imports System.Data.SqlClient
Imports Funcion.cFunciones
Imports GarnoVio.LibroVenta
Imports SentLibroCompra.LibroCompra
Imports SentParametros.Parametros
Namespace WelriTix
Partial Public Class IntegracionContable

    ''' <summary>
    ''' Removes the accounting entries tied to devoluciones for one company and reports the result
    ''' as one of three fixed strings. Each caught failure is shown with MsgBox and returned as
    ''' "Registros no fueron eliminados!".
    ''' </summary>
    Public Function EliminarAsientosDevoluciones(ByVal empCodigo As Long, ByVal UsuCodigo As Long, ByVal condiciones As String, ByVal condicionesFecha As String) As String
        Dim reg As Integer
        Dim reg1 As Integer
        Dim aux As String
        Dim aux1 As String
        Dim modulo As Integer
        ' modulo is forwarded as-is to each EliminarAsiento call.
        modulo = 3
        ser = New BD.ABD
        cnn2 = ser.Abrir
        cnn1 = New SqlClient.SqlConnection
        cnn1 = ser.Abrir
        sql = ""
        sql1 = ""
        aux = ""


        ' Built first so that it runs before the UPDATE: its subquery finds entries by
        ' MA.CODASIENTOCONTA, and after the unlink that path would return nothing.
        sql = " DELETE FROM DETASIENTO " & vbNewLine & _
                " WHERE CODASIENTO " & vbNewLine & _
                " IN(SELECT A.CODASIENTO FROM ASIENTOS A " & vbNewLine & _
                " WHERE CODASIENTO " & vbNewLine & _
                " IN(SELECT MA.CODASIENTOCONTA FROM MOVIASIENTO MA " & vbNewLine & _
                " INNER JOIN SUCURSAL S ON S.CODSUCURSAL = MA.CODSUCURSAL " & vbNewLine & _
                " INNER JOIN MOVIASIENTOMOVI MAM ON MAM.CODASIENTO = MA.CODASIENTO " & vbNewLine & _
                " INNER JOIN DEVOLUCION D ON MAM.CODDEVOLUCION = D.CODDEVOLUCION " & vbNewLine & _
                " WHERE MAM.CODDEVOLUCION IS NOT NULL AND " & vbNewLine & _
                " MA.CODEMPRESA = " & empCodigo & " " & condiciones & " " & condicionesFecha & ")) " & vbNewLine
        ' Selects the entries the DETASIENTO delete targets; it runs once through the reader and
        ' again through the adapter.
        sql1 = " SELECT CODASIENTO FROM ASIENTOS " & vbNewLine & _
        " WHERE CODASIENTO " & vbNewLine & _
        " IN(SELECT MA.CODASIENTOCONTA FROM MOVIASIENTO MA " & vbNewLine & _
        " INNER JOIN SUCURSAL S ON S.CODSUCURSAL = MA.CODSUCURSAL " & vbNewLine & _
        " INNER JOIN MOVIASIENTOMOVI MAM ON MAM.CODASIENTO = MA.CODASIENTO " & vbNewLine & _
        " INNER JOIN DEVOLUCION D ON MAM.CODDEVOLUCION = D.CODDEVOLUCION " & vbNewLine & _
        " WHERE MA.CODEMPRESA = " & empCodigo & " " & condiciones & "  " & vbNewLine & _
        " AND MAM.CODDEVOLUCION IS NOT NULL " & condicionesFecha & " )"

        Try
            cmd1.Connection = cnn1
            cmd1.CommandText = sql1
            dr1 = cmd1.ExecuteReader
            While dr1.Read
                ' Codes are written as literals so the header deletes still find their rows once
                ' MOVIASIENTO no longer points to them.
                aux = aux & "  DELETE FROM ASIENTOS " & vbNewLine & _
                            " WHERE CODASIENTO  = " & dr1.Item("CODASIENTO") & " " & vbNewLine

            End While
        Catch ex As Exception
            MsgBox(ex.ToString)
            ser.Cerrar(cnn2)
            ser.Cerrar(cnn1)
            Return "Registros no fueron eliminados!"
        Finally
            ' The reader is closed here on both paths, which frees cnn1 for the adapter fill that
            ' reuses it.
            If dr1 IsNot Nothing Then dr1.Close()
        End Try
        sql = sql & " UPDATE MOVIASIENTO SET CODASIENTOCONTA = NULL " & vbNewLine & _
                " WHERE CODASIENTO  IN " & vbNewLine & _
                " (SELECT MA.CODASIENTO FROM MOVIASIENTO MA  " & vbNewLine & _
                " INNER JOIN SUCURSAL S ON S.CODSUCURSAL = MA.CODSUCURSAL " & vbNewLine & _
                " WHERE MA.CODASIENTO " & vbNewLine & _
                " IN ( SELECT CODASIENTO FROM MOVIASIENTOMOVI MAM " & vbNewLine & _
                " INNER JOIN DEVOLUCION D ON MAM.CODDEVOLUCION = D.CODDEVOLUCION " & vbNewLine & _
                " AND MAM.CODDEVOLUCION IS NOT NULL " & condicionesFecha & " ) " & vbNewLine & _
                " AND MA.CODEMPRESA = " & empCodigo & "  " & condiciones & " ) " & vbNewLine

        ' aux stays empty only when the reader gave no rows; both connections are closed before
        ' this early return.
        If aux = "" Then
            ser.Cerrar(cnn2)
            ser.Cerrar(cnn1)

            Return "No existen Registros para eliminar"
        End If
        sql = sql & aux
        Dim dt As New DataTable
        dt.Rows.Clear()
        Try
            cmd3.Connection = cnn1
            cmd3.CommandText = sql1
            da = New SqlClient.SqlDataAdapter(cmd3)
            ' dt supplies the codes passed to EliminarAsiento and the count used for the result.
            da.Fill(dt)
        Catch ex As Exception
            MsgBox(ex.ToString)
            ser.Cerrar(cnn2)
            ser.Cerrar(cnn1)
            Return "Registros no fueron eliminados!"
        Finally

        End Try
        Try

            myTrans = cnn2.BeginTransaction(IsolationLevel.ReadCommitted, "EliminarAsientoDevolucion")
            cmd3.Connection = cnn2
            cmd3.Transaction = myTrans
            ' The whole batch goes through one ExecuteNonQuery under myTrans, so an error raised
            ' by it reaches the catch and rolls the transaction back.
            cmd3.CommandText = sql
            For reg = 0 To dt.Rows.Count - 1
                garnoVio.EliminarAsiento(CLng(dt.Rows.Item(reg).Item("CODASIENTO")), UsuCodigo, empCodigo, modulo)
            Next
            cmd3.ExecuteNonQuery()
            reg1 = dt.Rows.Count
            myTrans.Commit()
        Catch ex As Exception
            MsgBox(ex.ToString)
            Try
                ' The name matches the one given to BeginTransaction, so the whole transaction is
                ' rolled back.
                If myTrans IsNot Nothing Then myTrans.Rollback("EliminarAsientoDevolucion")
            Catch ex1 As Exception
                If Not myTrans.Connection Is Nothing Then
                    Return "Registros no fueron eliminados!"

                End If
            End Try
            Return "Registros no fueron eliminados!"

        Finally
            ' Runs on every exit, including the returns in the catch.
            ser.Cerrar(cnn2)
            ser.Cerrar(cnn1)
        End Try
        ' reg1 is assigned only after Commit succeeds.
        If reg1 > 0 Then
            Return " Registros eliminados correctamente"
        Else
            Return "No existen Registros para eliminar"
        End If
    End Function

End Class
End Namespace
