Imports BD
Imports System
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports Funcion
Imports SentAuditoria


Namespace WelriTix
Partial Public Class IntegracionContable

    ''' <summary>
    ''' Deletes one company's accounting entries, selected by two SQL fragments from the caller,
    ''' inside one ReadCommitted transaction, and returns a status message. A single batch gathers
    ''' the matching entry codes, deletes their detail lines, clears the links in MOVIASIENTO,
    ''' deletes the entries and returns their count. When the count is nonzero, an audit movement is
    ''' written through the same command before the commit. Any exception rolls back, and the
    ''' connection is closed on every path.
    ''' </summary>
    Public Function RevertirAsiento(ByVal condiciones As String, ByVal condicionAsiento As String, ByVal codUsuario As Long, ByVal codEmpresa As Long, ByVal CodSucursal As Long) As String
        Dim contador As Long
        ser = New BD.ABD
        cnn = ser.Abrir()
        myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "RevertirAsiento")
        cmd.Connection = cnn
        cmd.Transaction = myTrans
        Try
            sql = ""
            ' Detail rows go first, and MOVIASIENTO links are nulled before the ASIENTOS rows are
            ' deleted. condicionAsiento follows the company filter and condiciones follows the
            ' joins, so each must be valid SQL at that point, for example starting with AND or
            ' WHERE.
            sql = " DECLARE @TABLAASIENTO TABLE(CODASIENTO NUMERIC(25))  DECLARE @CODASIENTO NUMERIC(25)  DECLARE CURSORASIENTOS CURSOR STATIC FOR  SELECT A.CODASIENTO  FROM ASIENTOS A  WHERE A.CODEMPRESA = " & codEmpresa & " " & condicionAsiento & "  AND A.CODASIENTO IN (SELECT M.CODASIENTOCONTA  FROM MOVIASIENTO M  LEFT OUTER JOIN MOVIASIENTOMOVI MM ON M.CODASIENTO = MM.CODASIENTO  INNER JOIN SUCURSAL S ON M.CODSUCURSAL = S.CODSUCURSAL  INNER JOIN SISTEMAS SI ON M.CODSISTEMAS = SI.CODSISTEMAS   INNER JOIN MODULOS MO ON M.CODMODULO = MO.CODMODULO  " & condiciones & " )  OPEN CURSORASIENTOS  FETCH NEXT FROM CURSORASIENTOS INTO @CODASIENTO  WHILE @@FETCH_STATUS = 0  BEGIN  INSERT INTO @TABLAASIENTO (CODASIENTO)  VALUES(@CODASIENTO)  FETCH NEXT FROM CURSORASIENTOS INTO @CODASIENTO  END  CLOSE CURSORASIENTOS  DEALLOCATE CURSORASIENTOS  DELETE FROM DETASIENTO WHERE CODASIENTO IN(SELECT CODASIENTO FROM @TABLAASIENTO)  UPDATE MOVIASIENTO SET CODASIENTOCONTA = NULL WHERE CODASIENTOCONTA IN(SELECT CODASIENTO FROM @TABLAASIENTO)  DELETE FROM ASIENTOS WHERE CODASIENTO IN(SELECT CODASIENTO FROM @TABLAASIENTO)  SELECT COUNT(CODASIENTO) AS CONTADOR FROM @TABLAASIENTO "
            cmd.CommandText = sql
            cmd.CommandTimeout = 300000
            dr = cmd.ExecuteReader()
            Try
                dr.Read()
                ' If the read fails, the error is swallowed and contador stays 0, so the result
                ' reads as nothing to delete.
                contador = CLng(dr("CONTADOR"))
            Catch exLectura As Exception
            Finally
                dr.Close()
            End Try
            If contador = 0 Then
                Return "No existen registros a eliminar"
            End If
            ' Passing cmd puts the audit insert in the open transaction, so a failure here also
            ' undoes the deletions.
            auditoria.InsertarMovimiento("ASIENTO", sentFuncion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", CStr(CodSucursal), codEmpresa), "REVERSION", "", "", cotizacion1, cotizacion2, fechaasiento, CStr(DateTime.Now), fechaDesde & " - " & fechaHasta, "", CStr(contador), 0, 0, 1, codUsuario, codEmpresa, cmd)
            myTrans.Commit()
            Return "Registros eliminados"
        Catch ex As Exception
            Try
                myTrans.Rollback("RevertirAsiento")
            Catch exRollback As Exception
                ' If the rollback itself fails while the connection is still set, this returns
                ' without showing the message box.
                If Not myTrans.Connection Is Nothing Then
                    Return "Registros no fueron eliminados"
                End If
            End Try
            MsgBox(ex.ToString(), MsgBoxStyle.OkOnly)
            Return "Registros no fueron eliminados"
        Finally
            ser.Cerrar(cnn)
        End Try
    End Function

End Class
End Namespace
