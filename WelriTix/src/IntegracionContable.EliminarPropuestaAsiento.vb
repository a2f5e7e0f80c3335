Imports System.Data.SqlClient
Imports System.Data
Imports Funcion
Imports SentParametros

Namespace WelriTix
Partial Public Class IntegracionContable

    ''' <summary>
    ''' Builds one T-SQL batch that collects the CODASIENTO of every unposted proposal
    ''' (CODASIENTOCONTA is NULL) for the company, then deletes those proposals. The condiciones
    ''' text is appended unchanged after the fixed WHERE, so it must start with AND and may refer to
    ''' the aliases MA, S, SI and MO.
    ''' </summary>
    Public Function EliminarPropuestaAsiento(ByVal empCodigo As Long, ByVal condiciones As String) As String

        ' Remains 0 when the batch fails, so only a successful execution can produce the success
        ' message.
        Dim cantidad As Integer

        Try
            ser = New BD.ABD
            cnn = ser.Abrir

            sql = ""
            ' The cursor copies the matching ids into @TABLAPROPUESTA first, so all three DELETEs
            ' work from the same fixed list. Detail rows (MOVIASIENTODET) and link rows
            ' (MOVIASIENTOMOVI) are deleted before the MOVIASIENTO headers that they refer to. The
            ' inner joins with SUCURSAL, SISTEMAS and MODULOS limit the ids to headers that have
            ' matching rows in those tables.
            sql = " DECLARE @TABLAPROPUESTA TABLE(CODASIENTO NUMERIC(25)) " & vbCrLf &
                  " DECLARE @CODASIENTO NUMERIC(25) " & vbCrLf &
                  " DECLARE CURSORPROPUESTA CURSOR STATIC FOR " & vbCrLf &
                  " SELECT MA.CODASIENTO " & vbCrLf &
                  " FROM MOVIASIENTO MA " & vbCrLf &
                  " INNER JOIN SUCURSAL S ON S.CODSUCURSAL = MA.CODSUCURSAL " & vbCrLf &
                  " INNER JOIN SISTEMAS SI ON SI.CODSISTEMAS  = MA.CODSISTEMAS " & vbCrLf &
                  " INNER JOIN MODULOS MO ON MA.CODMODULO = MO.CODMODULO " & vbCrLf &
                  " WHERE MA.CODEMPRESA = " & empCodigo & " AND MA.CODASIENTOCONTA IS NULL " & condiciones & " " & vbCrLf &
                  " OPEN CURSORPROPUESTA " & vbCrLf &
                  " FETCH NEXT FROM CURSORPROPUESTA INTO @CODASIENTO " & vbCrLf &
                  " WHILE @@FETCH_STATUS = 0 " & vbCrLf &
                  " BEGIN " & vbCrLf &
                  " INSERT INTO @TABLAPROPUESTA (CODASIENTO) " & vbCrLf &
                  " VALUES(@CODASIENTO) " & vbCrLf &
                  " FETCH NEXT FROM CURSORPROPUESTA INTO @CODASIENTO " & vbCrLf &
                  " END " & vbCrLf &
                  " CLOSE CURSORPROPUESTA " & vbCrLf &
                  " DEALLOCATE CURSORPROPUESTA " & vbCrLf &
                  " DELETE FROM MOVIASIENTODET WHERE CODASIENTO IN(SELECT CODASIENTO FROM @TABLAPROPUESTA) " & vbCrLf &
                  " DELETE FROM MOVIASIENTOMOVI WHERE CODASIENTO IN(SELECT CODASIENTO FROM @TABLAPROPUESTA) " & vbCrLf &
                  " DELETE FROM MOVIASIENTO WHERE CODASIENTO IN(SELECT CODASIENTO FROM @TABLAPROPUESTA) " & vbCrLf &
                  " SELECT COUNT(CODASIENTO) AS CONTADOR FROM @TABLAPROPUESTA "

            ' Runs the three deletes inside one snapshot transaction, so they are committed
            ' together or not at all.
            myTrans = cnn.BeginTransaction(IsolationLevel.Snapshot, "EliminarPropuestaAsiento")

            ' cmd is a shared class field, so its connection and transaction are set again on
            ' every call.
            cmd.Connection = cnn
            cmd.Transaction = myTrans

            cmd.CommandText = sql
            cmd.CommandTimeout = 600000000
            ' ExecuteNonQuery returns the rows-affected total reported for the batch's inserts and
            ' deletes. The trailing SELECT COUNT is never read, so any positive total counts as
            ' success.
            cantidad = cmd.ExecuteNonQuery()

            myTrans.Commit()

        Catch ex As Exception
            Try
                ' The rollback uses the transaction's name. If the rollback itself throws, the
                ' same failure message is returned either way.
                myTrans.Rollback("EliminarPropuestaAsiento")
            Catch ex2 As Exception
                If myTrans IsNot Nothing AndAlso Not myTrans.Connection Is Nothing Then
                    Return "Registros no fueron eliminados!"
                End If
            End Try
            Return "Registros no fueron eliminados!"
        Finally
            ' The connection is closed through ser on both paths, before the count is checked
            ' below.
            ser.Cerrar(cnn)
        End Try

        If cantidad > 0 Then
            Return " Registros eliminados correctamente"
        Else
            Return "No existen Registros para eliminar"
        End If

    End Function


End Class
End Namespace
