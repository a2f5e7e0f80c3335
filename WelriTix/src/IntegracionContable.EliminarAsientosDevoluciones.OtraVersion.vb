Imports System.Data.SqlClient
Imports GarnoVio
Imports BD


Namespace WelriTix
Partial Public Class IntegracionContable

    ''' <summary>
    ''' Deletes the accounting entries built from devoluciones for one company. The codes from sql1
    ''' go to garnoVio.EliminarAsiento one by one. Then one batch clears DETASIENTO, unlinks
    ''' MOVIASIENTO and removes the ASIENTOS rows inside a transaction on cnn2, while cnn1 handles
    ''' the reads.
    ''' </summary>
    Function EliminarAsientosDevoluciones(ByVal empCodigo As Long, ByVal UsuCodigo As Long, ByVal condiciones As String, ByVal condicionesFecha As String) As String
        Dim rsp As String
        Dim cont As Integer
        Dim cadena, sqlAsiento As String
        ' fuente is passed unchanged as the last argument of every EliminarAsiento call.
        Dim fuente As Integer = 3
        'abrir conexiones
        ser = New ABD
        cnn2 = ser.Abrir
        cnn1 = New SqlConnection
        cnn1 = ser.Abrir
        sql = ""
        sql1 = ""
        cadena = ""
        ' The fragments sit right after "MA.CODEMPRESA = n", so callers must pass them empty or
        ' starting with AND. This delete goes first because it locates entries through
        ' MA.CODASIENTOCONTA, which the UPDATE appended later sets to NULL.
        Me.sql = " DELETE FROM DETASIENTO " & _
        " WHERE CODASIENTO  IN(SELECT A.CODASIENTO FROM ASIENTOS A " & _
        " WHERE CODASIENTO  IN(SELECT MA.CODASIENTOCONTA FROM MOVIASIENTO MA " & _
        " INNER JOIN SUCURSAL S ON S.CODSUCURSAL = MA.CODSUCURSAL " & _
        " INNER JOIN MOVIASIENTOMOVI MAM ON MAM.CODASIENTO = MA.CODASIENTO " & _
        " INNER JOIN DEVOLUCION D ON MAM.CODDEVOLUCION = D.CODDEVOLUCION " & _
        " WHERE MAM.CODDEVOLUCION IS NOT NULL AND " & _
        " MA.CODEMPRESA = " & empCodigo & " " & condiciones & " " & condicionesFecha & ")) " & ControlChars.NewLine
        Me.sql1 = " SELECT CODASIENTO FROM ASIENTOS " & _
        " WHERE CODASIENTO  IN(SELECT MA.CODASIENTOCONTA FROM MOVIASIENTO MA " & _
        " INNER JOIN SUCURSAL S ON S.CODSUCURSAL = MA.CODSUCURSAL " & _
        " INNER JOIN MOVIASIENTOMOVI MAM ON MAM.CODASIENTO = MA.CODASIENTO " & _
        " INNER JOIN DEVOLUCION D ON MAM.CODDEVOLUCION = D.CODDEVOLUCION " & _
        " WHERE MA.CODEMPRESA = " & empCodigo & " " & condiciones & "  " & _
        " AND MAM.CODDEVOLUCION IS NOT NULL " & condicionesFecha & " )"


        Try
            cmd1.Connection = cnn1
            cmd1.CommandText = sql1
            dr1 = cmd1.ExecuteReader
            While dr1.Read
                ' One DELETE per code, e.g. rows 7 and 9 give "... CODASIENTO  = 7" and "...
                ' CODASIENTO  = 9" on separate lines.
                cadena = cadena & "  DELETE FROM ASIENTOS " & _
                " WHERE CODASIENTO  = " & dr1("CODASIENTO") & " " & ControlChars.NewLine
            End While
        Catch ex As Exception
            MsgBox(ex.ToString)
            'cerrar conexiones
            ser.Cerrar(cnn2)
            ser.Cerrar(cnn1)
            Return "Registros no fueron eliminados!"
        Finally
            If dr1 IsNot Nothing Then
                dr1.Close()
            End If
        End Try

            ' The UPDATE is appended even when nothing matched, but the empty check below returns
            ' before the batch is used.
            Me.sql += " UPDATE MOVIASIENTO SET CODASIENTOCONTA = NULL " & _
        " WHERE CODASIENTO  IN " & _
        " (SELECT MA.CODASIENTO FROM MOVIASIENTO MA  " & _
        " INNER JOIN SUCURSAL S ON S.CODSUCURSAL = MA.CODSUCURSAL " & _
        " WHERE MA.CODASIENTO  IN ( SELECT CODASIENTO FROM MOVIASIENTOMOVI MAM " & _
        " INNER JOIN DEVOLUCION D ON MAM.CODDEVOLUCION = D.CODDEVOLUCION " & _
        " AND MAM.CODDEVOLUCION IS NOT NULL " & condicionesFecha & " ) " & _
        " AND MA.CODEMPRESA = " & empCodigo & "  " & condiciones & " ) " & ControlChars.NewLine

        ' An empty cadena means sql1 returned no rows, so no transaction is opened.
        If cadena = "" Then
            'cerrar conexiones
            ser.Cerrar(cnn2)
            ser.Cerrar(cnn1)
            Return "No existen Registros para eliminar"
        End If

        Me.sql = Me.sql & cadena

        Dim DTasientos As New DataTable
        DTasientos.Rows.Clear()
        Try
            cmd3.Connection = cnn1
            cmd3.CommandText = sql1
            da = New SqlDataAdapter(cmd3)
            ' Filled from the same sql1, so its row count is what the method reports as deleted.
            da.Fill(DTasientos)
        Catch ex As Exception
            MsgBox(ex.ToString)
            'cerrar conexiones
            ser.Cerrar(cnn2)
            ser.Cerrar(cnn1)
            Return "Registros no fueron eliminados!"
        Finally

        End Try

        Try
            ' The transaction name here matches the one given to Rollback below.
            myTrans = cnn2.BeginTransaction(IsolationLevel.ReadCommitted, "EliminarAsientoDevolucion")
            cmd3.Connection = cnn2
            cmd3.Transaction = myTrans
            cmd3.CommandText = sql
            Dim i As Integer
            For i = 0 To DTasientos.Rows.Count - 1
                garnoVio.EliminarAsiento(DTasientos.Rows(i)("CODASIENTO"), UsuCodigo, empCodigo, fuente)
            Next
            cmd3.ExecuteNonQuery()
            cont = DTasientos.Rows.Count
            myTrans.Commit()
        Catch ex As Exception
            MsgBox(ex.ToString)
            Try
                If myTrans IsNot Nothing Then myTrans.Rollback("EliminarAsientoDevolucion")
            Catch er As Exception
                If Not myTrans.Connection Is Nothing Then
                    Return "Registros no fueron eliminados!"
                End If
            Finally

            End Try
            Return "Registros no fueron eliminados!"
        Finally
            'cerrar conexiones
            ser.Cerrar(cnn2)
            ser.Cerrar(cnn1)
        End Try

        ' cont is set only after Commit and holds the DataTable row count.
        If cont > 0 Then
            Return " Registros eliminados correctamente"
        Else
            Return "No existen Registros para eliminar"
        End If

    End Function

End Class
End Namespace
