Option Strict Off
Option Explicit On
Imports System.Data.SqlClient
Imports Funcion
Imports GarnoVio
Imports SentLibroCompra
Imports SentParametros
Namespace WelriTix
Partial Public Class IntegracionContable
    ''' <summary>
    ''' Class-level connection that the devoluciones and costo-ventas deletions open from ser and
    ''' use to run their transaction, while cnn1 serves their reads.
    ''' </summary>
    Dim cnn2 As SqlConnection
#If False Then ' Declarados con New en IntegracionContable.VariablesYObjetos.vb
    Dim cmd3 As SqlCommand

    Dim garnoVio As LibroVenta
#End If


    ''' <summary>
    ''' Deletes the accounting entries built from PAGANZAS for one company. Codes from sql1 go to a
    ''' local LibroVenta one by one. Then a single batch on cnn, inside a transaction, clears
    ''' DETASIENTO, unlinks MOVIASIENTO and removes the ASIENTOS rows. Every path returns one of
    ''' three fixed strings.
    ''' </summary>
    Public Function EliminarAsientosPagosProveedores(ByVal empCodigo As Long, ByVal usuCodigo As Long, ByVal condiciones As String, ByVal condicionesFecha As String) As String

        Dim asientos As String
        Dim sentLibro As New LibroVenta
        Dim reg As Integer
        ' tipoEliminacion is forwarded unchanged to each EliminarAsiento call.
        Dim tipoEliminacion As Integer = 3
        Dim i As Integer
        Dim tieneAsientos As Boolean = False

        ser = New BD.ABD

        cnn = ser.Abrir
        cnn1 = New SqlConnection

        cnn1 = ser.Abrir

        sql = ""
        ' The caller's fragments follow "MA.CODEMPRESA = n" directly and must be empty or begin
        ' with AND; e.g. empCodigo 8 and condiciones " AND S.CODSUCURSAL = 1" give "MA.CODEMPRESA
        ' = 8 AND S.CODSUCURSAL = 1". This DELETE finds entries via MA.CODASIENTOCONTA and must
        ' run before the UPDATE clears that column.
        sql = " DELETE FROM DETASIENTO " & vbCrLf & _
              " WHERE CODASIENTO " & vbCrLf & _
              " IN(SELECT A.CODASIENTO FROM ASIENTOS A " & vbCrLf & _
              " WHERE CODASIENTO " & vbCrLf & _
              " IN(SELECT MA.CODASIENTOCONTA FROM MOVIASIENTO MA " & vbCrLf & _
              " INNER JOIN SUCURSAL S ON S.CODSUCURSAL = MA.CODSUCURSAL " & vbCrLf & _
              " INNER JOIN MOVIASIENTOMOVI MAM ON MAM.CODASIENTO = MA.CODASIENTO " & vbCrLf & _
              " INNER JOIN PAGANZAS P ON MAM.CODPAGANZAS = P.CODPAGANZAS " & vbCrLf & _
              " WHERE MAM.CODPAGANZAS IS NOT NULL AND " & vbCrLf & _
              " MA.CODEMPRESA = " & empCodigo & " " & condiciones & " " & condicionesFecha & ")) " & vbCrLf

        sql1 = " SELECT CODASIENTO FROM ASIENTOS " & vbCrLf & _
               " WHERE CODASIENTO " & vbCrLf & _
               " IN(SELECT MA.CODASIENTOCONTA FROM MOVIASIENTO MA " & vbCrLf & _
               " INNER JOIN SUCURSAL S ON S.CODSUCURSAL = MA.CODSUCURSAL " & vbCrLf & _
               " INNER JOIN MOVIASIENTOMOVI MAM ON MAM.CODASIENTO = MA.CODASIENTO " & vbCrLf & _
               " INNER JOIN PAGANZAS P ON MAM.CODPAGANZAS = P.CODPAGANZAS " & vbCrLf & _
               " WHERE MA.CODEMPRESA = " & empCodigo & " " & condiciones & "  " & vbCrLf & _
               " AND MAM.CODPAGANZAS IS NOT NULL " & condicionesFecha & " )"

        Try
            cmd1.Connection = cnn1
            cmd1.CommandText = sql1
            dr1 = cmd1.ExecuteReader
            While dr1.Read
                ' asientos starts as Nothing, which & treats as an empty string. Each row appends
                ' a DELETE with the code as a literal, so the delete still works after the unlink.
                asientos = asientos & "  DELETE FROM ASIENTOS " & vbCrLf & _
                            " WHERE CODASIENTO " & " = " & dr1.Item("CODASIENTO") & " " & vbCrLf
            End While
            ' Read after the loop; False routes to the Else at the end, which closes both
            ' connections and reports nothing to delete.
            tieneAsientos = dr1.HasRows

        Catch ex As Exception
            MsgBox(ex.ToString)
            ser.Cerrar(cnn)
            ser.Cerrar(cnn1)
            Return "Registros no fueron eliminados!"
        Finally
            If dr1 IsNot Nothing Then dr1.Close()

        End Try

        If tieneAsientos = True Then

            ' Here condicionesFecha becomes part of the join condition inside the MOVIASIENTOMOVI
            ' subquery, so it must be valid there as well as in the WHERE clauses above.
            sql = sql & " UPDATE MOVIASIENTO SET CODASIENTOCONTA = NULL " & vbCrLf & _
                        " WHERE CODASIENTO IN " & vbCrLf & _
                        "(SELECT MA.CODASIENTO FROM MOVIASIENTO MA " & vbCrLf & _
                        " INNER JOIN SUCURSAL S ON S.CODSUCURSAL = MA.CODSUCURSAL " & vbCrLf & _
                        " WHERE MA.CODASIENTO " & vbCrLf & _
                        " IN ( SELECT CODASIENTO FROM MOVIASIENTOMOVI MAM " & vbCrLf & _
                        " INNER JOIN  PAGANZAS P ON MAM.CODPAGANZAS = P.CODPAGANZAS " & vbCrLf & _
                        " AND MAM.CODPAGANZAS IS NOT NULL " & condicionesFecha & " ) " & vbCrLf & _
                        " AND MA.CODEMPRESA = " & empCodigo & " " & condiciones & " )" & vbCrLf
            sql = sql & asientos


            Dim dt As New DataTable
            dt.Rows.Clear()
            Try
                cmd.Connection = cnn1
                cmd.CommandText = sql1
                da = New SqlDataAdapter(cmd)
                ' Fill runs on cnn1 after the reader was closed in the Finally above; dt supplies
                ' the codes and the count.
                da.Fill(dt)
            Catch ex As Exception
                MsgBox(ex.ToString)
                ser.Cerrar(cnn)
                ser.Cerrar(cnn1)
                Return "Registros no fueron eliminados!"

            Finally

            End Try

            Try
                myTrans = cnn.BeginTransaction(Data.IsolationLevel.ReadCommitted, "EliminarAsientoPagos")
                cmd.Connection = cnn
                cmd.Transaction = myTrans
                cmd.CommandText = sql
                ' CommandTimeout counts seconds, so 300000 is roughly 83 hours for the batch.
                cmd.CommandTimeout = 300000
                For i = 0 To dt.Rows.Count - 1
                    'verificar si el asiento esta en asientos contables, de no estar eliminar el asiento
                    sentLibro.EliminarAsiento(dt.Rows(i).Item("CODASIENTO"), usuCodigo, empCodigo, tipoEliminacion)
                Next

                cmd.ExecuteNonQuery()
                ' reg is the number of rows read into dt, not the number of rows affected by the
                ' batch.
                reg = dt.Rows.Count

                myTrans.Commit()

            Catch ex As Exception
                MsgBox(ex.ToString)
                Try
                    ' The rollback name matches the one given to BeginTransaction; if Rollback
                    ' throws, the same failure message is returned, and the Finally still closes
                    ' cnn and cnn1.
                    If myTrans IsNot Nothing Then myTrans.Rollback("EliminarAsientoPagos")
                Catch ex1 As Exception
                    If Not myTrans.Connection Is Nothing Then

                        Return "Registros no fueron eliminados!"

                    End If
                End Try

                Return "Registros no fueron eliminados!"
            Finally
                ser.Cerrar(cnn)
                ser.Cerrar(cnn1)
            End Try

            ' reg is set only after Commit, so 0 here means dt was empty.
            If reg > 0 Then

                Return " Registros eliminados correctamente"

            Else

                Return "No existen Registros para eliminar"

            End If
        Else
            ser.Cerrar(cnn)
            ser.Cerrar(cnn1)
            Return "No existen Registros para eliminar"

        End If

    End Function

    ''' <summary>
    ''' Deletes the accounting entries built from VENTAS with ESTADO = 0 for one company. garnoVio
    ''' receives each code, cnn2 holds the transaction and cnn1 runs the reads. The empty case is
    ''' decided by whether any DELETE text was built.
    ''' </summary>
    Public Function EliminarAsientosCostoVentas(ByVal empCodigo As Long, ByVal UsuCodigo As Long, ByVal condiciones As String, ByVal condicionesFecha As String) As String
        Dim registros As Integer
        Dim asientos As String
        Dim tipoEliminacion As Integer = 3
        Dim i As Integer


        ser = New BD.ABD

        cnn2 = ser.Abrir
        cnn1 = New SqlConnection

        cnn1 = ser.Abrir

        sql = ""
        sql1 = ""
        asientos = ""

        ' V.ESTADO = 0 is repeated in the DELETE, the SELECT and the UPDATE; all three must keep
        ' the same filters, or the batch would touch a different set from the one listed in dt.
        sql = " DELETE FROM DETASIENTO " & vbCrLf & _
              " WHERE CODASIENTO " & vbCrLf & _
              " IN(SELECT A.CODASIENTO FROM ASIENTOS A " & vbCrLf & _
              " WHERE CODASIENTO " & vbCrLf & _
              " IN(SELECT MA.CODASIENTOCONTA FROM MOVIASIENTO MA " & vbCrLf & _
              " INNER JOIN SUCURSAL S ON S.CODSUCURSAL = MA.CODSUCURSAL " & vbCrLf & _
              " INNER JOIN MOVIASIENTOMOVI MAM ON MAM.CODASIENTO = MA.CODASIENTO " & vbCrLf & _
              " INNER JOIN VENTAS V ON MAM.CODVENTA = V.CODVENTA " & vbCrLf & _
              " WHERE MAM.CODVENTA IS NOT NULL AND  V.ESTADO = 0  AND " & vbCrLf & _
              " MA.CODEMPRESA = " & empCodigo & " " & condiciones & " " & condicionesFecha & ")) " & vbCrLf

        sql1 = " SELECT CODASIENTO FROM ASIENTOS " & vbCrLf & _
               " WHERE CODASIENTO " & vbCrLf & _
               " IN(SELECT MA.CODASIENTOCONTA FROM MOVIASIENTO MA " & vbCrLf & _
               " INNER JOIN SUCURSAL S ON S.CODSUCURSAL = MA.CODSUCURSAL " & vbCrLf & _
               " INNER JOIN MOVIASIENTOMOVI MAM ON MAM.CODASIENTO = MA.CODASIENTO " & vbCrLf & _
               " INNER JOIN VENTAS V ON MAM.CODVENTA = V.CODVENTA " & vbCrLf & _
               " WHERE MA.CODEMPRESA = " & empCodigo & " " & condiciones & "  " & vbCrLf & _
               " AND MAM.CODVENTA IS NOT NULL AND V.ESTADO = 0 " & condicionesFecha & " )"

        Try
            cmd1.Connection = cnn1
            cmd1.CommandText = sql1
            dr1 = cmd1.ExecuteReader
            While dr1.Read
                ' One statement per code, e.g. codes 40 and 41 give two DELETE FROM ASIENTOS lines
                ' separated by vbCrLf.
                asientos = asientos & "  DELETE FROM ASIENTOS " & vbCrLf & _
                            " WHERE CODASIENTO " & " = " & Me.dr1.Item("CODASIENTO") & " " & vbCrLf
            End While

        Catch ex As Exception
            MsgBox(ex.ToString)
            ser.Cerrar(cnn2)
            ser.Cerrar(cnn1)
            Return "Registros no fueron eliminados!"
        Finally
            If dr1 IsNot Nothing Then dr1.Close()

        End Try


        ' Built before the empty check; it only runs when asientos is non-empty.
        sql = sql & " UPDATE MOVIASIENTO SET CODASIENTOCONTA = NULL " & vbCrLf & _
        " WHERE CODASIENTO IN " & vbCrLf & _
        " (SELECT MA.CODASIENTO FROM MOVIASIENTO MA " & vbCrLf & _
        " INNER JOIN SUCURSAL S ON S.CODSUCURSAL = MA.CODSUCURSAL " & vbCrLf & _
        " WHERE MA.CODASIENTO " & vbCrLf & _
        " IN ( SELECT CODASIENTO FROM MOVIASIENTOMOVI MAM " & vbCrLf & _
        " INNER JOIN  VENTAS V ON MAM.CODVENTA = V.CODVENTA " & vbCrLf & _
        " AND MAM.CODVENTA IS NOT NULL AND V.ESTADO = 0 " & condicionesFecha & " ) " & vbCrLf & _
        " AND MA.CODEMPRESA = " & empCodigo & " " & condiciones & " ) " & vbCrLf

        ' Empty asientos means sql1 returned no rows, so no transaction is started.
        If asientos = "" Then
            ser.Cerrar(cnn2)
            ser.Cerrar(cnn1)
            Return "No existen Registros para eliminar"
        Else
            ' Batch order: detail lines, then the MOVIASIENTO unlink, then header rows by literal
            ' code.
            sql = sql & asientos
            Dim dt As New DataTable
            dt.Rows.Clear()
            Try
                cmd3.Connection = cnn1
                cmd3.CommandText = sql1
                da = New SqlDataAdapter(cmd3)
                ' dt comes from a second run of sql1 on cnn1 and drives both the loop and the
                ' count.
                da.Fill(dt)
            Catch ex As Exception
                MsgBox(ex.ToString)
                ser.Cerrar(cnn2)
                ser.Cerrar(cnn1)
                Return "Registros no fueron eliminados!"

            Finally

            End Try

            Try
                myTrans = cnn2.BeginTransaction(Data.IsolationLevel.ReadCommitted, "EliminarAsientoCostoVentas")
                cmd3.Connection = cnn2
                cmd3.Transaction = myTrans
                cmd3.CommandText = sql
                For i = 0 To dt.Rows.Count - 1
                    'verificar si el asiento esta en asientos contables, de no estar eliminar el asiento
                    garnoVio.EliminarAsiento(dt.Rows(i).Item("CODASIENTO"), UsuCodigo, empCodigo, tipoEliminacion)
                Next
                cmd3.ExecuteNonQuery()
                registros = dt.Rows.Count
                myTrans.Commit()
            Catch ex As Exception
                MsgBox(ex.ToString)
                Try
                    ' On a failed Rollback the result is the same failure message, and the Finally
                    ' closes cnn2 and cnn1 in every case.
                    If myTrans IsNot Nothing Then myTrans.Rollback("EliminarAsientoCostoVentas")
                Catch ex1 As Exception
                    If Not myTrans.Connection Is Nothing Then
                        Return "Registros no fueron eliminados!"
                    End If
                End Try
                Return "Registros no fueron eliminados!"
            Finally
                ser.Cerrar(cnn2)
                ser.Cerrar(cnn1)
            End Try
            ' registros is only assigned after Commit.
            If registros > 0 Then
                Return " Registros eliminados correctamente"
            Else
                Return "No existen Registros para eliminar"

            End If
        End If
    End Function

End Class
End Namespace
