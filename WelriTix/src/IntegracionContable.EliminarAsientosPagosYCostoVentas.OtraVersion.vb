Imports System
Imports BD
Imports System.Data.SqlClient
Imports GarnoVio
Imports Funcion

Namespace WelriTix
Partial Public Class IntegracionContable

    ''' <summary>
    ''' Deletes the accounting entries built from PAGANZAS for one company. A local
    ''' GarnoVio.LibroVenta, not the garnoVio field, receives each code before one batch runs in a
    ''' transaction on cnn, with cnn1 used for the reads. It returns early with "No existen
    ''' Registros para eliminar" when sql1 finds nothing.
    ''' </summary>
    Public Function EliminarAsientosPagosProveedores(ByVal empCodigo As Int64, ByVal usuCodigo As Int64, ByVal condiciones As String, ByVal condicionesFecha As String) As String
        Dim retorno As String
        Dim libro As New GarnoVio.LibroVenta
        Dim RegAfect As Integer
        Dim pagAnz As Integer
        Dim existe As Boolean = False

        ' pagAnz is forwarded unchanged as the last argument of every EliminarAsiento call.
        pagAnz = 3

        ser = New BD.ABD
        cnn = ser.Abrir
        cnn1 = New SqlConnection
        cnn1 = ser.Abrir

        Dim sqlDelete As String
        Dim miTabla As DataTable
        sql = ""

        ' The condition fragments go right after "MA.CODEMPRESA = n" and must be empty or start
        ' with AND. This DELETE reaches entries through MA.CODASIENTOCONTA, so it has to come
        ' before the UPDATE that sets that column to NULL.
        sql = " DELETE FROM DETASIENTO " _
            & " WHERE CODASIENTO " _
            & " IN(SELECT A.CODASIENTO FROM ASIENTOS A " _
            & " WHERE CODASIENTO " _
            & " IN(SELECT MA.CODASIENTOCONTA FROM MOVIASIENTO MA " _
            & " INNER JOIN SUCURSAL S ON S.CODSUCURSAL = MA.CODSUCURSAL " _
            & " INNER JOIN MOVIASIENTOMOVI MAM ON MAM.CODASIENTO = MA.CODASIENTO " _
            & " INNER JOIN PAGANZAS P ON MAM.CODPAGANZAS = P.CODPAGANZAS " _
            & " WHERE MAM.CODPAGANZAS IS NOT NULL AND " & _
            " MA.CODEMPRESA = " & empCodigo & " " & condiciones & " " & condicionesFecha & ")) " & vbCrLf


        ' Same set as the DELETE above; it is read once to build the per-code deletes and again
        ' into miTabla.
        sql1 = " SELECT CODASIENTO FROM ASIENTOS " _
             & " WHERE CODASIENTO " _
             & " IN(SELECT MA.CODASIENTOCONTA FROM MOVIASIENTO MA " _
             & " INNER JOIN SUCURSAL S ON S.CODSUCURSAL = MA.CODSUCURSAL " _
             & " INNER JOIN MOVIASIENTOMOVI MAM ON MAM.CODASIENTO = MA.CODASIENTO " _
             & " INNER JOIN PAGANZAS P ON MAM.CODPAGANZAS = P.CODPAGANZAS " _
             & " WHERE MA.CODEMPRESA = " & empCodigo & " " & condiciones & "  " _
             & " AND MAM.CODPAGANZAS IS NOT NULL " & condicionesFecha & " )"

        Try
            cmd1.Connection = cnn1
            cmd1.CommandText = sql1
            dr1 = cmd1.ExecuteReader
            Do While dr1.Read
                ' sqlDelete starts as Nothing, which & treats as an empty string, so the first row
                ' gives "  DELETE FROM ASIENTOS  WHERE CODASIENTO  = 12 " plus a line break.
                sqlDelete = sqlDelete & "  DELETE FROM ASIENTOS " _
                          & " WHERE CODASIENTO " _
                          & " = " & dr1("CODASIENTO") & " " & vbCrLf

            Loop
            ' HasRows is taken after the loop; a False result triggers the early return below,
            ' before the UPDATE is appended.
            existe = dr1.HasRows
        Catch ex As Exception
            MsgBox(ex.ToString)
            ser.Cerrar(cnn)
            ser.Cerrar(cnn1)
            retorno = ("Registros no fueron eliminados!")
            Return retorno
        Finally
            If dr1 IsNot Nothing Then dr1.Close()
        End Try
        If existe = False Then
            ser.Cerrar(cnn)
            ser.Cerrar(cnn1)
            retorno = ("No existen Registros para eliminar")
            Return retorno
        End If

        ' Here condicionesFecha lands in the join condition of the MOVIASIENTOMOVI subquery, apart
        ' from condiciones, so the same date fragment must also be valid in that spot.
        sql = sql & " UPDATE MOVIASIENTO SET CODASIENTOCONTA = NULL " _
                  & " WHERE CODASIENTO IN (SELECT MA.CODASIENTO FROM MOVIASIENTO MA " _
                  & " INNER JOIN SUCURSAL S ON S.CODSUCURSAL = MA.CODSUCURSAL " _
                  & " WHERE MA.CODASIENTO " _
                  & " IN ( SELECT CODASIENTO FROM MOVIASIENTOMOVI MAM " _
                  & " INNER JOIN  PAGANZAS P ON MAM.CODPAGANZAS = P.CODPAGANZAS " _
                  & " AND MAM.CODPAGANZAS IS NOT NULL " & condicionesFecha & " )" _
                  & " AND MA.CODEMPRESA = " & empCodigo & " " & condiciones & " )" & vbCrLf
        ' Final batch order: DETASIENTO lines, then the MOVIASIENTO unlink, then ASIENTOS rows by
        ' literal code.
        sql = sql & sqlDelete

        miTabla = New DataTable
        miTabla.Rows.Clear()
        Try
            cmd.Connection = cnn1
            cmd.CommandText = sql1
            da = New SqlDataAdapter(cmd)
            ' miTabla is filled on cnn1 after the reader is closed; its rows give the codes and
            ' the reported count.
            da.Fill(miTabla)

        Catch ex As Exception
            MsgBox(ex.ToString)
            ser.Cerrar(cnn)
            ser.Cerrar(cnn1)
            retorno = ("Registros no fueron eliminados!")
            Return retorno
        Finally
        End Try


        Try
            myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "EliminarAsientoPagos")
            cmd.Connection = cnn
            cmd.Transaction = myTrans
            cmd.CommandText = sql
            ' CommandTimeout is in seconds, so 300000 gives the batch about 83 hours before timing
            ' out.
            cmd.CommandTimeout = 300000

            For i As Integer = 0 To miTabla.Rows.Count - 1
                ' An exception from any of these calls skips ExecuteNonQuery and goes to the
                ' rollback path.
                libro.EliminarAsiento(CLng(miTabla.Rows(i).Item("CODASIENTO")), usuCodigo, empCodigo, pagAnz)

            Next
            cmd.ExecuteNonQuery()
            ' The reported count is the number of rows in miTabla, not what ExecuteNonQuery
            ' affected.
            RegAfect = miTabla.Rows.Count
            myTrans.Commit()

        Catch ex As Exception
            MsgBox(ex.ToString)
            Try
                ' Rolls back by the name given at BeginTransaction; if that throws, the result is
                ' still the failure message, and the Finally closes both connections.
                If myTrans IsNot Nothing Then myTrans.Rollback("EliminarAsientoPagos")
            Catch ex2 As Exception
                If myTrans.Connection IsNot Nothing Then
                    retorno = ("Registros no fueron eliminados!")
                    Return retorno
                End If

            End Try
            retorno = ("Registros no fueron eliminados!")
            Return retorno
        Finally
            ser.Cerrar(cnn)
            ser.Cerrar(cnn1)

        End Try
        If ((RegAfect) > 0) Then
            retorno = (" Registros eliminados correctamente")
        Else
            retorno = (("No existen Registros para eliminar"))
        End If

        Return retorno
    End Function

    ''' <summary>
    ''' Deletes the accounting entries built from VENTAS rows with ESTADO = 0 for one company. It
    ''' uses garnoVio for the per-code calls and cnn2 for the transaction, while cnn1 handles the
    ''' reads. The empty case is detected from the built DELETE text.
    ''' </summary>
    Public Function EliminarAsientosCostoVentas(ByVal empCodigo As Int64, ByVal UsuCodigo As Int64, ByVal condiciones As String, ByVal condicionesFecha As String) As String

        Dim pagAnz As Integer
        Dim retorno As String
        Dim RegAfect As Integer
        Dim codsucursal As String
        pagAnz = 3
        ser = New BD.ABD
        cnn2 = ser.Abrir
        cnn1 = New SqlConnection()
        cnn1 = ser.Abrir()

        Dim miTabla As DataTable
        sql = ""
        sql1 = ""
        Dim sqlDelete As String = ""
        ' V.ESTADO = 0 appears in the DELETE, the SELECT and the UPDATE, so any change to that
        ' filter must be made in all three to keep them targeting the same entries.
        sql = " DELETE FROM DETASIENTO " _
            & " WHERE CODASIENTO " _
            & " IN(SELECT A.CODASIENTO FROM ASIENTOS A " _
            & " WHERE CODASIENTO " _
            & " IN(SELECT MA.CODASIENTOCONTA FROM MOVIASIENTO MA " _
            & " INNER JOIN SUCURSAL S ON S.CODSUCURSAL = MA.CODSUCURSAL " _
            & " INNER JOIN MOVIASIENTOMOVI MAM ON MAM.CODASIENTO = MA.CODASIENTO " _
            & " INNER JOIN VENTAS V ON MAM.CODVENTA = V.CODVENTA " _
            & " WHERE MAM.CODVENTA IS NOT NULL AND " _
            & " V.ESTADO = 0  AND " & _
            " MA.CODEMPRESA = " & empCodigo & " " & condiciones & " " & condicionesFecha & ")) " & vbCrLf


        sql1 = " SELECT CODASIENTO FROM ASIENTOS " _
             & " WHERE CODASIENTO " _
             & " IN(SELECT MA.CODASIENTOCONTA FROM MOVIASIENTO MA " _
             & " INNER JOIN SUCURSAL S ON S.CODSUCURSAL = MA.CODSUCURSAL " _
             & " INNER JOIN MOVIASIENTOMOVI MAM ON MAM.CODASIENTO = MA.CODASIENTO " _
             & " INNER JOIN VENTAS V ON MAM.CODVENTA = V.CODVENTA " _
             & " WHERE MA.CODEMPRESA = " & empCodigo & " " & condiciones & "  " _
             & " AND MAM.CODVENTA IS NOT NULL AND V.ESTADO = 0 " & condicionesFecha & " )"

        Try
            cmd1.Connection = cnn1
            cmd1.CommandText = sql1
            dr1 = cmd1.ExecuteReader
            Do While dr1.Read
                ' One statement per code, e.g. codes 40 and 41 give two DELETE FROM ASIENTOS lines
                ' joined by vbCrLf.
                sqlDelete = sqlDelete & "  DELETE FROM ASIENTOS " _
                          & " WHERE CODASIENTO " _
                          & " = " & dr1("CODASIENTO") & " " & vbCrLf

            Loop
        Catch ex As Exception
            MsgBox(ex.ToString)
            ser.Cerrar(cnn2)
            ser.Cerrar(cnn1)
            retorno = ("Registros no fueron eliminados!")
            Return retorno
        Finally
            If dr1 IsNot Nothing Then dr1.Close()
        End Try
        ' Appended before the empty check, so on the early return it is built but never run.
        sql = sql & " UPDATE MOVIASIENTO SET CODASIENTOCONTA = NULL " _
                      & " WHERE CODASIENTO IN " _
                      & " (SELECT MA.CODASIENTO FROM MOVIASIENTO MA " _
                      & " INNER JOIN SUCURSAL S ON S.CODSUCURSAL = MA.CODSUCURSAL " _
                      & " WHERE MA.CODASIENTO " _
                      & " IN ( SELECT CODASIENTO FROM MOVIASIENTOMOVI MAM " _
                      & " INNER JOIN  VENTAS V ON MAM.CODVENTA = V.CODVENTA " _
                      & " AND MAM.CODVENTA IS NOT NULL AND V.ESTADO = 0 " & condicionesFecha & " )" _
                      & " AND MA.CODEMPRESA = " & empCodigo & " " & condiciones & " ) " & vbCrLf

        ' Empty text means the reader produced no rows; both connections are closed before
        ' returning.
        If sqlDelete = "" Then
            ser.Cerrar(cnn2)
            ser.Cerrar(cnn1)
            retorno = ("No existen Registros para eliminar")
            Return retorno
        End If

        sql = sql & sqlDelete

        miTabla = New DataTable
        miTabla.Rows.Clear()
        Try
            cmd3.Connection = cnn1
            cmd3.CommandText = sql1
            da = New SqlDataAdapter(cmd3)
            ' Second run of sql1 on cnn1; its rows drive the EliminarAsiento loop and the count.
            da.Fill(miTabla)

        Catch ex As Exception
            MsgBox(ex.ToString)
            ser.Cerrar(cnn2)
            ser.Cerrar(cnn1)
            retorno = ("Registros no fueron eliminados!")
            Return retorno
        Finally
        End Try


        Try
            ' The transaction name must match the one used in Rollback below.
            myTrans = cnn2.BeginTransaction(IsolationLevel.ReadCommitted, "EliminarAsientoCostoVentas")
            cmd3.Connection = cnn2
            cmd3.Transaction = myTrans
            cmd3.CommandText = sql
            For i As Integer = 0 To miTabla.Rows.Count - 1
                garnoVio.EliminarAsiento(CLng(miTabla.Rows(i).Item("CODASIENTO")), UsuCodigo, empCodigo, pagAnz)
            Next

            ' No CommandTimeout is set here, so the batch uses whatever timeout cmd3 already has.
            cmd3.ExecuteNonQuery()
            RegAfect = miTabla.Rows.Count
            myTrans.Commit()

        Catch ex As Exception
            MsgBox(ex.ToString)
            Try
                ' A failing Rollback still ends in the same failure message, and the Finally
                ' closes cnn2 and cnn1 on every exit.
                If myTrans IsNot Nothing Then myTrans.Rollback("EliminarAsientoCostoVentas")
            Catch ex2 As Exception
                If myTrans.Connection IsNot Nothing Then
                    retorno = ("Registros no fueron eliminados!")
                    Return retorno
                End If

            End Try
            retorno = ("Registros no fueron eliminados!")
            Return retorno
        Finally
            ser.Cerrar(cnn2)
            ser.Cerrar(cnn1)

        End Try
        ' RegAfect is only assigned after Commit.
        If ((RegAfect) > 0) Then
            retorno = (" Registros eliminados correctamente")
        Else
            retorno = (("No existen Registros para eliminar"))
        End If
        Return retorno
    End Function
End Class
End Namespace
