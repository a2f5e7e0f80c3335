Option Strict Off
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Threading.Thread
Imports BD.ABD
Imports Funcion.Funciones

Namespace WelriTix
Partial Public Class IntegracionContable

#Region "RevertitAsientoContable"


    ''' <summary>
    ''' Deletes one company's accounting entries in ASIENTOS that are referenced by MOVIASIENTO rows
    ''' matching caller-supplied SQL filters, removes their DETASIENTO lines, and clears the link in
    ''' MOVIASIENTO. Both functions open a connection through BD.ABD, start a ReadCommitted
    ''' transaction named "RevertirAsiento", and run one T-SQL batch through the shared cmd. They
    ''' read a single CONTADOR value through the shared dr, commit only when it is nonzero, and
    ''' close the connection in Finally. The batches differ: the first walks a cursor one entry at a
    ''' time, while the second works on a table variable. Because ser, cnn, myTrans, cmd, sql and dr
    ''' are class-level state, calls on one instance must not overlap.
    ''' </summary>
    Public Function RevertirAsiento(ByVal condiciones As String, ByVal condicionAsiento As String, ByVal codUsuario As Long, ByVal codEmpresa As Long) As String
        ser = New BD.ABD
        cnn = ser.Abrir
        myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "RevertirAsiento")
        cmd.Connection = cnn
        cmd.Transaction = myTrans

        Try
            sql = ""
            Dim contador As Long
            ' condicionAsiento is appended right after the CODEMPRESA test, so it must be empty or
            ' begin with AND. condiciones sits after the joins and before the closing parenthesis,
            ' so it must carry its own WHERE over the aliases M, MM, S, SI and MO. The STATIC
            ' cursor snapshots the matching IDs, so deleting rows inside the loop does not change
            ' what is fetched. Each pass clears detail rows and the MOVIASIENTO link before
            ' deleting the header. For example, three matching entries give three passes and
            ' CONTADOR = 3.
            sql = "/*DECLARAR VARIABLES*/ DECLARE @CONTADOR NUMERIC(18), @CODASIENTO NUMERIC(18) " & vbCrLf & _
                " SET @CONTADOR = 0  " & vbCrLf & vbCrLf & _
                " DECLARE CURSORREVERSION CURSOR STATIC FOR  " & vbCrLf & _
                " SELECT A.CODASIENTO " & vbCrLf & _
                " FROM ASIENTOS A WITH(NOLOCK) " & vbCrLf & _
                " WHERE A.CODEMPRESA = " & codEmpresa & " " & condicionAsiento & " " & vbCrLf & _
                " AND A.CODASIENTO IN (SELECT M.CODASIENTOCONTA " & vbCrLf & _
                " FROM MOVIASIENTO M WITH(NOLOCK)" & vbCrLf & _
                " INNER JOIN MOVIASIENTOMOVI MM WITH(NOLOCK) ON M.CODASIENTO = MM.CODASIENTO " & vbCrLf & _
                " INNER JOIN SUCURSAL S WITH(NOLOCK) ON M.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
                " INNER JOIN SISTEMAS SI WITH(NOLOCK) ON M.CODSISTEMAS = SI.CODSISTEMAS  " & vbCrLf & _
                " INNER JOIN MODULOS MO WITH(NOLOCK) ON M.CODMODULO = MO.CODMODULO " & vbCrLf & _
                " " & condiciones & " ) " & vbCrLf & _
                " " & vbCrLf & _
                " OPEN CURSORREVERSION" & vbCrLf & _
                " FETCH NEXT FROM CURSORREVERSION INTO @CODASIENTO " & vbCrLf & _
                " WHILE @@FETCH_STATUS = 0" & vbCrLf & _
                " BEGIN" & vbCrLf & _
                " " & vbCrLf & _
                " SET @CONTADOR = @CONTADOR + 1" & vbCrLf & _
                " DELETE FROM DETASIENTO WHERE CODASIENTO = @CODASIENTO " & vbCrLf & _
                " UPDATE MOVIASIENTO SET CODASIENTOCONTA = NULL WHERE CODASIENTOCONTA = @CODASIENTO" & vbCrLf & _
                " DELETE FROM ASIENTOS WHERE CODASIENTO = @CODASIENTO" & vbCrLf & _
                " " & vbCrLf & _
                " FETCH NEXT FROM CURSORREVERSION INTO @CODASIENTO" & vbCrLf & _
                " END " & vbCrLf & _
                " CLOSE CURSORREVERSION" & vbCrLf & _
                " " & vbCrLf & _
                " DEALLOCATE CURSORREVERSION" & vbCrLf & _
                " SELECT @CONTADOR AS CONTADOR "
            cmd.CommandText = sql
            ' CommandTimeout is in seconds, so 300000 allows about 83 hours.
            cmd.CommandTimeout = 300000
            dr = cmd.ExecuteReader

            Try
                ' If Read finds no row or CONTADOR cannot be read, the exception is swallowed and
                ' contador keeps its default of 0. The result is then the "nothing to delete"
                ' message.
                dr.Read()

                contador = dr("CONTADOR")
            Catch ex As Exception
            Finally

                dr.Close()
            End Try
            ' A count of 0 returns without calling Commit or Rollback, leaving the pending
            ' transaction to the connection close in Finally.
            If contador = 0 Then
                Return "No existen registros a eliminar"
            Else
                myTrans.Commit()
                Return "Registros eliminados"
            End If

        Catch ex As Exception
            Try
                ' If Rollback itself fails while the transaction still has a connection, the
                ' function returns immediately and skips the message box.
                myTrans.Rollback("RevertirAsiento")
            Catch
                If myTrans.Connection Is Nothing = False Then
                    Return "Registros no fueron eliminados"
                End If
            End Try
            ' This message box is reached after a successful rollback, or after a failed one once
            ' the transaction has lost its connection.
            MsgBox(ex.ToString)
            Return "Registros no fueron eliminados"
        Finally
            ser.Cerrar(cnn)
        End Try

    End Function

    Public Function RevertirAsientohasta17112022(ByVal condiciones As String, ByVal condicionAsiento As String, ByVal codUsuario As Long, ByVal codEmpresa As Long) As String
        ser = New BD.ABD
        cnn = ser.Abrir
        myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "RevertirAsiento")
        cmd.Connection = cnn
        cmd.Transaction = myTrans

        Try
            sql = ""
            Dim contador As Long
            ' Collects the matching IDs once into @TABLAASIENTO, then runs three set-based
            ' statements against that list in the same order as the cursor loop. It uses the same
            ' filter placement rules for condicionAsiento and condiciones. CONTADOR is COUNT over
            ' the table variable, so it reports how many entries were selected; two matches give
            ' CONTADOR = 2.
            sql = " DECLARE @TABLAASIENTO TABLE(CODASIENTO NUMERIC(25)) " & vbCrLf & _
                " DECLARE @CODASIENTO NUMERIC(25) " & vbCrLf & vbCrLf & _
                " INSERT INTO @TABLAASIENTO  " & vbCrLf & _
                " SELECT A.CODASIENTO " & vbCrLf & _
                " FROM ASIENTOS A WITH(NOLOCK) " & vbCrLf & _
                " WHERE A.CODEMPRESA = " & codEmpresa & " " & condicionAsiento & " " & vbCrLf & _
                " AND A.CODASIENTO IN (SELECT M.CODASIENTOCONTA " & vbCrLf & _
                " FROM MOVIASIENTO M WITH(NOLOCK)" & vbCrLf & _
                " INNER JOIN MOVIASIENTOMOVI MM WITH(NOLOCK) ON M.CODASIENTO = MM.CODASIENTO " & vbCrLf & _
                " INNER JOIN SUCURSAL S WITH(NOLOCK) ON M.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
                " INNER JOIN SISTEMAS SI WITH(NOLOCK) ON M.CODSISTEMAS = SI.CODSISTEMAS  " & vbCrLf & _
                " INNER JOIN MODULOS MO WITH(NOLOCK) ON M.CODMODULO = MO.CODMODULO " & vbCrLf & _
                " " & condiciones & " ) " & vbCrLf & _
                vbCrLf & _
                " DELETE FROM DETASIENTO WHERE CODASIENTO IN(SELECT CODASIENTO FROM @TABLAASIENTO ) " & vbCrLf & _
                " UPDATE MOVIASIENTO SET CODASIENTOCONTA = NULL WHERE CODASIENTOCONTA IN(SELECT CODASIENTO FROM @TABLAASIENTO  ) " & vbCrLf & _
                " DELETE FROM ASIENTOS WHERE CODASIENTO IN(SELECT CODASIENTO FROM @TABLAASIENTO ) " & vbCrLf & _
                " SELECT COUNT(CODASIENTO) AS CONTADOR FROM @TABLAASIENTO "
            cmd.CommandText = sql
            cmd.CommandTimeout = 300000
            dr = cmd.ExecuteReader

            Try
                dr.Read()

                ' A missing row leaves contador at 0, just as in RevertirAsiento.
                contador = dr("CONTADOR")
            Catch ex As Exception
            Finally

                dr.Close()
            End Try
            If contador = 0 Then
                Return "No existen registros a eliminar"
            Else
                myTrans.Commit()
                Return "Registros eliminados"
            End If

        Catch ex As Exception
            Try
                ' Rolls back by transaction name; a failure here is handled the same way as in
                ' RevertirAsiento.
                myTrans.Rollback("RevertirAsiento")
            Catch
                If myTrans.Connection Is Nothing = False Then
                    Return "Registros no fueron eliminados"
                End If
            End Try
            MsgBox(ex.ToString)
            Return "Registros no fueron eliminados"
        Finally
            ser.Cerrar(cnn)
        End Try

    End Function

#End Region


End Class
End Namespace
