Option Strict Off
Option Explicit On
Imports System.Data
Imports System.Data.SqlClient
Namespace WelriTix
Partial Public Class IntegracionContable


    ''' <summary>
    ''' Works in two phases. First it reads the matching MOVIASIENTO headers on cnn and each
    ''' header's MOVIASIENTODET lines on cnn1, and builds in sql1 one text batch of ASIENTOS and
    ''' DETASIENTO inserts plus link updates, writing nothing yet. Then it runs that batch and an
    ''' audit record in one ReadCommitted transaction on a fresh connection. Every outcome it
    ''' handles comes back as a Spanish status message.
    ''' </summary>
    Public Function TraspasoContabilidad(ByVal empCodigo As Long, ByVal usuCodigo As Long, ByVal condiciones As String,
                                         ByVal CodSucursal As Long) As String
        sql = ""
        ' condiciones is pasted after the company filter as raw SQL, so it must be empty or start
        ' with a connector such as AND, and it may use the aliases MA, S, SI and MO. The inner
        ' joins also drop headers whose branch, system or module row is missing.
        sql = " SELECT MA.CODASIENTO AS CODASIENTO, MA.CODSUCURSAL AS CODSUCURSAL, " & _
                " MA.CODCENTRO AS CODCENTRO, MA.CODMONEDA AS CODMONEDA, " & _
                " MA.COTIZACION1 AS COTIZACION1, MA.COTIZACION2 AS COTIZACION2, " & _
                " MA.FECHAASIENTO AS FECHAASIENTO " & _
                " FROM MOVIASIENTO MA " & _
                " INNER JOIN SUCURSAL S ON MA.CODSUCURSAL = S.CODSUCURSAL " & _
                " INNER JOIN SISTEMAS SI ON MA.CODSISTEMAS = SI.CODSISTEMAS " & _
                " INNER JOIN MODULOS MO ON MA.CODMODULO = MO.CODMODULO " & _
                " WHERE MA.CODEMPRESA = " & empCodigo & _
                "  " & condiciones
        Try
            ' Two connections are needed because dr stays open on cnn while each header's detail
            ' reader runs, and a SqlConnection allows one open reader at a time by default.
            ser = New BD.ABD
            cnn = New SqlConnection
            cnn = ser.Abrir

            ser = New BD.ABD
            cnn1 = New SqlConnection
            cnn1 = ser.Abrir

            Dim codasiento, numasiento As Long
            Dim dFechaDesde, dFechaHasta As String
            Dim codasientoconta As String
            ' The first new ASIENTOS key comes from MaximoMas1, and the loop adds one per header,
            ' so the third header read gets codasiento + 2.
            codasiento = sentFuncion.MaximoMas1("CODASIENTO", "ASIENTOS", cnn)
            ' The period bounds come back as dd/mm/yyyy text (CONVERT style 103) and are widened
            ' to whole days to find the highest NUMASIENTO already used in that period.
            dFechaDesde = sentFuncion.Descripcion_Tabla("CONVERT(VARCHAR(10),INICIO,103)", "CONPARAMETRO", "CODEMPRESA", empCodigo, empCodigo)
            dFechaHasta = sentFuncion.Descripcion_Tabla("CONVERT(VARCHAR(10),FIN,103)", "CONPARAMETRO", "CODEMPRESA", empCodigo, empCodigo)
            codasientoconta = sentFuncion.Descripcion_Tabla("MAX(NUMASIENTO)", "ASIENTOS", "FECHAASIENTO >= CAST('" & dFechaDesde & " 00:00:00' AS DATETIME ) AND FECHAASIENTO <= CAST('" & dFechaHasta & " 23:59:59' AS DATETIME) AND CODEMPRESA", empCodigo, empCodigo)
            ' Entry numbers continue from that maximum. If the lookup yields empty text, Val gives
            ' 0 and numbering starts at 1.
            numasiento = Val(codasientoconta) + 1
            cmd.Connection = cnn
            cmd.CommandText = sql
            dr = cmd.ExecuteReader

            sql1 = ""
            ' Each header adds three statements to sql1: an ASIENTOS insert, an update tying the
            ' MOVIASIENTO row to its new key, and an update of ULTIMOASIENTO. The batch runs in
            ' order, so the last of these updates leaves the final number used.
            While dr.Read
                ' Amounts arrive as text with dots for thousands and a comma for decimals.
                ' Removing the dots and then turning the comma into a dot gives a SQL literal, so
                ' "1.234,56" becomes "1234.56".
                cotizacion1 = dr("COTIZACION1")
                cotizacion1 = cotizacion1.Replace(".", "")
                cotizacion1 = cotizacion1.Replace(",", ".")
                cotizacion2 = dr("COTIZACION2")
                cotizacion2 = cotizacion2.Replace(".", "")
                cotizacion2 = cotizacion2.Replace(",", ".")

                ' The entry date goes in as the quoted text of the reader value, so SQL Server
                ' parses it from that text. GENERADO is set to 1 and the other flags to 0.
                sql1 = sql1 & "INSERT INTO ASIENTOS(CODASIENTO, CODSUCURSAL, CODCENTRO, NUMASIENTO, CODMONEDA, COTIZACION1, COTIZACION2, FECHAASIENTO, CODUSUARIO, CODEMPRESA, " & _
                "FECGRA, MARCACIERRE, GENERADO, HISTORICO, ELIMINADO) VALUES(" & codasiento & ", " & dr("CODSUCURSAL") & ", " & _
                "" & dr("CODCENTRO") & ", " & _
                "" & "" & numasiento & ", " & dr("CODMONEDA") & ", " & _
                "" & cotizacion1 & ", " & cotizacion2 & ", " & _
                "" & "'" & dr("FECHAASIENTO") & "', " & usuCodigo & ", " & _
                "" & empCodigo & ", " & "GETDATE(), " & _
                "" & "0, 1, 0, 0) " & vbCrLf

                sql1 = sql1 & "UPDATE MOVIASIENTO SET CODASIENTOCONTA = " & codasiento & " WHERE CODASIENTO = " & dr("CODASIENTO") & " AND CODEMPRESA = " & empCodigo & " " & vbCrLf
                sql1 = sql1 & "UPDATE CONPARAMETRO SET ULTIMOASIENTO = " & numasiento & " WHERE CODEMPRESA = " & empCodigo & " " & vbCrLf


                sql = ""
                sql = "SELECT CODASIENTO AS CODASIENTO, CODDETASIENTO AS CODDETASIENTO, CODPLANCUENTA AS CODPLANCUENTA, " & "" & _
                    "RTRIM(COMENTARIO) AS COMENTARIO, IMPORTEDEBE AS IMPORTEDEBE, IMPORTEHABER AS IMPORTEHABER " & "" & _
                    "FROM MOVIASIENTODET WHERE CODASIENTO = " & dr("CODASIENTO") & " " & ""
                Try
                    cmd1.Connection = cnn1
                    cmd1.CommandText = sql
                    dr1 = cmd1.ExecuteReader

                    While dr1.Read
                        importeDebe = dr1("IMPORTEDEBE")
                        importeDebe = importeDebe.Replace(".", "")
                        importeDebe = importeDebe.Replace(",", ".")
                        importeHaber = dr1("IMPORTEHABER")
                        importeHaber = importeHaber.Replace(".", "")
                        importeHaber = importeHaber.Replace(",", ".")

                        ' Each detail line keeps its CODDETASIENTO but is placed under the new
                        ' codasiento. Single quotes in the comment are doubled so the literal
                        ' stays intact.
                        sql1 = sql1 & "INSERT INTO DETASIENTO(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTED, IMPORTEH, ELIMINADO) VALUES(" & dr1("CODDETASIENTO") & ", " & codasiento & ", " & "" & _
                                              "" & "" & dr1("CODPLANCUENTA") & ", '" & dr1("COMENTARIO").ToString.Replace("'", "''") & "', " & "" & "" & importeDebe & ", " & _
                                              importeHaber & ", 0) " & vbCrLf
                    End While
                Catch ex As Exception
                    ' Returning here leaves the database untouched, since sql1 has not run. The
                    ' outer Finally still closes dr and both connections.
                    Return "Los asientos no fueron generados"
                Finally
                    dr1.Close()

                End Try

                codasiento = codasiento + 1
                numasiento = numasiento + 1
            End While

        Catch ex As Exception
            MsgBox(ex.ToString)
            Return "Los asientos no fueron generados"
        Finally
            dr.Close()
            ser.Cerrar(cnn)
            ser.Cerrar(cnn1)
        End Try

        ' An empty batch means no header matched, so the write phase is skipped.
        If sql1 = "" Then
            Return "No existen registros para la generación de asientos!"
        Else
            Try
                ser = New BD.ABD
                cnn = New SqlConnection
                cnn = ser.Abrir

                ' All inserts and updates run as one batch in one transaction, so either every
                ' entry and link is written or none is.
                myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "TraspasoContabilidad")
                cmd.Connection = cnn
                cmd.Transaction = myTrans
                cmd.CommandText = sql1
                cmd.ExecuteNonQuery()

                ' The audit record goes through cmd and so joins the same transaction. The rates
                ' it records are those left by the last header read.
                auditoria.InsertarMovimiento("ASIENTO", sentFuncion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", CodSucursal, empCodigo), "GENERACION", "", "", cotizacion1, cotizacion2, fechaasiento, Date.Now, fechaDesde + " - " + fechaHasta, "", "", 1, 0, 0, usuCodigo, empCodigo, cmd)

                myTrans.Commit()
            Catch ex As Exception
                MsgBox(ex.ToString)
                Try
                    myTrans.Rollback("TraspasoContabilidad")
                Catch sqlExc As Exception
                    If myTrans IsNot Nothing AndAlso myTrans.Connection IsNot Nothing Then
                        Return "Los asientos no fueron generados"
                    End If
                Finally

                End Try
                Return "Los asientos no fueron generados"
            Finally
                ser.Cerrar(cnn)
            End Try
            Return "Asientos generados correctamente!"
        End If

    End Function
    ''' <summary>
    ''' Deletes proposed movements that match condiciones and are not yet transferred
    ''' (CODASIENTOCONTA still NULL), then writes an audit entry, all in one transaction. fechadesde
    ''' and fechahasta are passed by reference but only read, for the audit text.
    ''' </summary>
    Public Function EliminarPropuestaAsiento(ByVal empCodigo As Long, ByVal condiciones As String, ByVal CodUsuario As Long, ByVal CodSucursal As Long, ByVal Movimiento As String, ByRef fechadesde As String, ByRef fechahasta As String) As String
        Dim cantidad As Long
        ser = New BD.ABD
        cnn = ser.Abrir
        sql = ""
        ' The batch first copies the matching keys into a table variable, so all three deletes
        ' work on one fixed set, with detail and MOVIASIENTOMOVI rows removed before their
        ' headers. Its final SELECT gives the count, which is the only result set the reader sees,
        ' since DELETE returns none.
        sql = " DECLARE @TABLAPROPUESTA TABLE(CODASIENTO NUMERIC(25)) " & _
              " DECLARE @CODASIENTO NUMERIC(25) " & _
            " DECLARE CURSORPROPUESTA CURSOR STATIC FOR " & _
            " SELECT MA.CODASIENTO " & _
                " FROM MOVIASIENTO MA " & _
                " INNER JOIN SUCURSAL S ON S.CODSUCURSAL = MA.CODSUCURSAL " & _
                " INNER JOIN SISTEMAS SI ON SI.CODSISTEMAS  = MA.CODSISTEMAS " & _
                " INNER JOIN MODULOS MO ON MA.CODMODULO = MO.CODMODULO " & _
                " WHERE MA.CODEMPRESA = " & empCodigo & " AND MA.CODASIENTOCONTA IS NULL " & condiciones & " " & _
    " OPEN CURSORPROPUESTA " & _
    " FETCH NEXT FROM CURSORPROPUESTA INTO @CODASIENTO " & _
" WHILE @@FETCH_STATUS = 0 " & _
" BEGIN " & _
" INSERT INTO @TABLAPROPUESTA (CODASIENTO)  VALUES(@CODASIENTO) " & _
" FETCH NEXT FROM CURSORPROPUESTA INTO @CODASIENTO " & _
    " END " & _
" CLOSE CURSORPROPUESTA " & _
" DEALLOCATE CURSORPROPUESTA " & _
    " DELETE FROM MOVIASIENTODET WHERE CODASIENTO IN(SELECT CODASIENTO FROM @TABLAPROPUESTA) " & _
    " DELETE FROM MOVIASIENTOMOVI WHERE CODASIENTO IN(SELECT CODASIENTO FROM @TABLAPROPUESTA) " & _
    " DELETE FROM MOVIASIENTO WHERE CODASIENTO IN(SELECT CODASIENTO FROM @TABLAPROPUESTA) " & _
" SELECT COUNT(CODASIENTO) AS CONTADOR FROM @TABLAPROPUESTA "
        Try
            myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "EliminarPropuestaAsiento")
            cmd.Connection = cnn
            cmd.Transaction = myTrans
            cmd.CommandText = sql
            cmd.CommandTimeout = 300000
            dr = cmd.ExecuteReader
            Try
                ' If the read fails, cantidad stays 0 and the method rolls back below. The reader
                ' is closed either way, because cmd cannot run the audit insert while it is open.
                dr.Read()
                cantidad = dr("CONTADOR")
            Catch ex As Exception
            Finally
                dr.Close()
            End Try

            ' With no matching rows the deletes did nothing. Rolling back also skips the audit
            ' entry, and Finally still closes the connection.
            If cantidad = 0 Then
                myTrans.Rollback("EliminarPropuestaAsiento")

                Return "No existen registros a eliminar"
            End If

            ' The audit insert runs on cmd inside the same transaction, so it commits or rolls
            ' back together with the deletions.
            auditoria.InsertarMovimiento("REVERSION DE INTEGRACION", sentFuncion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", CodSucursal, empCodigo), "INTEGRACION " + Movimiento + "", "", "", cotizacion1, cotizacion2, fechaasiento, Date.Now, fechadesde + " - " + fechahasta, "", "", 0, 0, 1, CodUsuario, empCodigo, cmd)


            myTrans.Commit()

        Catch ex As Exception
            MsgBox(ex.ToString)
            Try
                myTrans.Rollback("EliminarPropuestaAsiento")
            Catch sqlExc As Exception
                If myTrans IsNot Nothing AndAlso myTrans.Connection IsNot Nothing Then
                    Return "Registros no fueron eliminados!"
                End If
            Finally

            End Try
            Return "Registros no fueron eliminados!"
        Finally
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
