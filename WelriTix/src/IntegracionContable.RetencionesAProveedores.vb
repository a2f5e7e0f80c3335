' Posts supplier withholdings as journal entries. A single SQL Server batch runs inside one
' transaction and walks every qualifying retention in a date range. For each one it writes an
' entry header, a link row and a two-line detail. The batch is built as text and fed by typed
' parameters, and it ends by selecting how many retentions it posted. The VB code reads that
' count, turns it into a message for the user and commits, while an exception triggers a rollback
' of the transaction. A retention already linked in MOVIASIENTOMOVI is not picked up again, so
' repeated runs over the same range add only new retentions.
Option Strict Off
Option Explicit On

Imports BD
Imports Funcion
Imports System.Data.SqlClient

Namespace WelriTix
Partial Public Class IntegracionContable

    ''' <summary>
    ''' Returns a message for the user instead of throwing: a count-based text on success, a fixed
    ''' error text on failure. Desde and Hasta are taken as whole days, with their time parts
    ''' dropped. Tipo is stored in each header's TIPO column, and codMonedaPrincipal in its
    ''' CODMONEDA column.
    ''' </summary>
    Public Function RetencionesAProveedores( _
        ByVal codEmpresa As Long, _
        ByVal codUsuario As Long, _
        ByVal CodModulo As Long, _
        ByVal Desde As Date, ByVal Hasta As Date, _
        ByVal codMonedaPrincipal As Long, _
        ByVal Tipo As Byte) As String

        '--- Objetos de base de datos
        Dim cn As SqlConnection = Nothing
        Dim tr As SqlTransaction = Nothing
        Dim cmd As SqlCommand = Nothing
        Dim dr As SqlDataReader = Nothing
        ' ADR supplies the connection through Abrir and takes it back through Cerrar in the
        ' Finally block. It stays Nothing if construction fails, and the cleanup checks for that.
        Dim ADR As ABD = Nothing

        '--- Generador de sentencia SQL
        Dim strSQL As New System.Text.StringBuilder

        ' Working variables of the batch. The @p names are the only command parameters; they are
        ' copied into these once, so the rest of the batch uses local names.
        strSQL.AppendLine("DECLARE @CODEMPRESA NUMERIC(9)")
        strSQL.AppendLine("DECLARE @CODUSUARIO NUMERIC(9)")
        strSQL.AppendLine("DECLARE @CODMODULO NUMERIC(9)")
        strSQL.AppendLine("DECLARE @CODSISTEMAS NUMERIC(9)")
        strSQL.AppendLine("DECLARE @CODMONEDAP NUMERIC(9)")
        strSQL.AppendLine("DECLARE @TIPOASIENTO INT")
        strSQL.AppendLine("DECLARE @DESDE DATETIME")
        strSQL.AppendLine("DECLARE @HASTAEXCLUSIVA DATETIME")
        strSQL.AppendLine("DECLARE @CODASIENTO NUMERIC(18)")
        strSQL.AppendLine("DECLARE @NUMMOVIMIENTO NUMERIC(18)")
        strSQL.AppendLine("DECLARE @CODDETASIENTO INT")
        strSQL.AppendLine("DECLARE @CENTROCOSTO NUMERIC(9)")
        strSQL.AppendLine("DECLARE @CONTADOR NUMERIC(18)")
        strSQL.AppendLine("")
        strSQL.AppendLine("DECLARE @CODRETEN NUMERIC(18)")
        strSQL.AppendLine("DECLARE @NUMRETEN VARCHAR(20)")
        strSQL.AppendLine("DECLARE @FECHA DATETIME")
        strSQL.AppendLine("DECLARE @IMPORTE NUMERIC(18,5)")
        strSQL.AppendLine("DECLARE @CODPROVEEDOR NUMERIC(18)")
        strSQL.AppendLine("DECLARE @CUENTAPROVEEDOR NUMERIC(18)")
        strSQL.AppendLine("DECLARE @CUENTARETENCION NUMERIC(18)")
        strSQL.AppendLine("DECLARE @CODSUCURSAL NUMERIC(9)")
        strSQL.AppendLine("DECLARE @PROVEEDOR VARCHAR(100)")
        strSQL.AppendLine("DECLARE @COMENTARIO VARCHAR(80)")
        strSQL.AppendLine("DECLARE @CODTIPOPAGO NUMERIC(9)")
        strSQL.AppendLine("DECLARE @CODMONEDA NUMERIC(9)")
        strSQL.AppendLine("DECLARE @COTIZACION1 NUMERIC(18,5)")
        strSQL.AppendLine("DECLARE @COTIZACION2 NUMERIC(18,5)")
        strSQL.AppendLine("")
        strSQL.AppendLine("SET @CODEMPRESA = @pCodEmpresa")
        strSQL.AppendLine("SET @CODUSUARIO = @pCodUsuario")
        strSQL.AppendLine("SET @CODMODULO = @pCodModulo")
        strSQL.AppendLine("SET @CODMONEDAP = @pCodMonedaPrincipal")
        strSQL.AppendLine("SET @TIPOASIENTO = @pTipoAsiento")
        strSQL.AppendLine("SET @DESDE = @pDesde")
        strSQL.AppendLine("SET @HASTAEXCLUSIVA = @pHastaExclusiva")
        strSQL.AppendLine("SET @CONTADOR = 0")
        strSQL.AppendLine("")
        ' Entry and movement numbers continue from the current maximum across all of MOVIASIENTO,
        ' not per company. On an empty table they start at 1, because ISNULL turns the missing
        ' maximum into 0.
        strSQL.AppendLine("SET @CODASIENTO =")
        strSQL.AppendLine("(")
        strSQL.AppendLine("    SELECT ISNULL(MAX(CODASIENTO),0)")
        strSQL.AppendLine("    FROM MOVIASIENTO")
        strSQL.AppendLine(")")
        strSQL.AppendLine("SET @NUMMOVIMIENTO =")
        strSQL.AppendLine("(")
        strSQL.AppendLine("    SELECT ISNULL(MAX(NUMMOVIMIENTO),0)")
        strSQL.AppendLine("    FROM MOVIASIENTO")
        strSQL.AppendLine(")")
        strSQL.AppendLine("")
        ' The same system code is used for every entry of the run. It is NULL when the company has
        ' no matching SISTEMAS row, and is then stored as NULL.
        strSQL.AppendLine("SET @CODSISTEMAS =")
        strSQL.AppendLine("(")
        strSQL.AppendLine("    SELECT MAX(CODSISTEMAS)")
        strSQL.AppendLine("    FROM SISTEMAS")
        strSQL.AppendLine("    WHERE NUMSISTEMAS = '7'")
        strSQL.AppendLine("      AND CODEMPRESA = @CODEMPRESA")
        strSQL.AppendLine(")")
        strSQL.AppendLine("")
        ' STATIC takes a snapshot of the result set when the cursor is opened, so the
        ' MOVIASIENTOMOVI rows inserted inside the loop do not change which retentions it returns.
        strSQL.AppendLine("DECLARE CURSORRETENCIONES CURSOR STATIC FOR")
        strSQL.AppendLine("SELECT")
        strSQL.AppendLine("    PR.CODRETEN,")
        strSQL.AppendLine("    RTRIM(PR.NUMRETEN) AS NUMRETEN,")
        strSQL.AppendLine("    PR.FECHA,")
        ' A NULL amount gives 0 here. A NULL or zero rate is taken as 1, the same default as the
        ' stored rates below. For example, 1000 at rate 7.5 gives 7500.
        strSQL.AppendLine("    ISNULL(PR.IMPORTE,0) * CASE WHEN ISNULL(PR.COTIZACION1,0) = 0 THEN 1 ELSE PR.COTIZACION1 END AS IMPORTE,")
        strSQL.AppendLine("    PR.CODPROVEEDOR,")
        strSQL.AppendLine("    PROV.CODPLANCUENTA AS CUENTAPROVEEDOR,")
        strSQL.AppendLine("    TP.CODPLANCUENTA AS CUENTARETENCION,")
        strSQL.AppendLine("    TP.CODTIPOPAGO AS CODTIPOPAGO,")
        strSQL.AppendLine("    PR.CODSUCURSAL,")
        strSQL.AppendLine("    RTRIM(ISNULL(PROV.APELLIDO,'')) + ' ' +")
        strSQL.AppendLine("    RTRIM(ISNULL(PROV.NOMBRE,'')) AS PROVEEDOR,")
        ' Every entry is stored with the principal currency passed in, and the amount has already
        ' been multiplied by the first rate.
        strSQL.AppendLine("    (@CODMONEDAP) AS CODMONEDA,")
        strSQL.AppendLine("    CASE")
        strSQL.AppendLine("        WHEN ISNULL(PR.COTIZACION1,0) = 0 THEN 1")
        strSQL.AppendLine("        ELSE PR.COTIZACION1")
        strSQL.AppendLine("    END AS COTIZACION1,")
        strSQL.AppendLine("    CASE")
        strSQL.AppendLine("        WHEN ISNULL(PR.COTIZACION2,0) = 0 THEN 1")
        strSQL.AppendLine("        ELSE PR.COTIZACION2")
        strSQL.AppendLine("    END AS COTIZACION2")
        ' The inner join drops any retention whose supplier row is missing.
        strSQL.AppendLine("FROM PAGORETENCION PR")
        strSQL.AppendLine("INNER JOIN PROVEEDOR PROV")
        strSQL.AppendLine("    ON PROV.CODPROVEEDOR = PR.CODPROVEEDOR")

        ' This join does not refer to PR. Every retention is paired with each TIPOPAGO row whose
        ' NUMTIPOPAGO is 'RET', and that row supplies the credit account and the payment type
        ' code.
        strSQL.AppendLine("INNER JOIN TIPOPAGO TP")
        strSQL.AppendLine("    ON TP.NUMTIPOPAGO = 'RET'")


        ' The range is half open: FECHA runs from the start of Desde's day up to, but not
        ' including, midnight after Hasta's day. Retentions whose supplier or payment type has no
        ' account are skipped, not posted with a missing account.
        strSQL.AppendLine("WHERE PR.CODEMPRESA = @CODEMPRESA")
        strSQL.AppendLine("AND PR.FECHA >= @DESDE")
        strSQL.AppendLine("AND PR.FECHA < @HASTAEXCLUSIVA")
        strSQL.AppendLine("AND PROV.CODPLANCUENTA IS NOT NULL")
        strSQL.AppendLine("AND TP.CODPLANCUENTA IS NOT NULL")

        ' Only retentions tied to at least one purchase with MODALIDADPAGO = 1 qualify. A
        ' retention linked to several such purchases still yields one row, because EXISTS does not
        ' multiply rows.
        strSQL.AppendLine("AND EXISTS")
        strSQL.AppendLine("(")
        strSQL.AppendLine("    SELECT 1")
        strSQL.AppendLine("    FROM PAGORETENFACTURA PFT")
        strSQL.AppendLine("    INNER JOIN COMPRAS C")
        strSQL.AppendLine("        ON C.CODCOMPRA = PFT.CODCOMPRA")
        strSQL.AppendLine("    WHERE PFT.CODRETEN = PR.CODRETEN")
        strSQL.AppendLine("      AND C.MODALIDADPAGO = 1")
        strSQL.AppendLine(")")

        ' Excludes retentions that already have a link row. The loop writes that row for each
        ' retention it posts, so a second run over the same dates finds nothing new.
        strSQL.AppendLine("AND NOT EXISTS")
        strSQL.AppendLine("(")
        strSQL.AppendLine("    SELECT 1")
        strSQL.AppendLine("    FROM MOVIASIENTOMOVI M")
        strSQL.AppendLine("    WHERE M.CODRETEN = PR.CODRETEN")
        strSQL.AppendLine(")")
        ' This order fixes the numbering: the earliest retention gets the lowest entry number,
        ' with CODRETEN breaking ties between equal dates and numbers.
        strSQL.AppendLine("ORDER BY")
        strSQL.AppendLine("    PR.FECHA,")
        strSQL.AppendLine("    PR.NUMRETEN,")
        strSQL.AppendLine("    PR.CODRETEN")
        strSQL.AppendLine("")
        strSQL.AppendLine("OPEN CURSORRETENCIONES")
        ' The INTO list must keep the cursor's column count and order; a mismatch makes the FETCH
        ' fail.
        strSQL.AppendLine("FETCH NEXT FROM CURSORRETENCIONES INTO")
        strSQL.AppendLine("    @CODRETEN,")
        strSQL.AppendLine("    @NUMRETEN,")
        strSQL.AppendLine("    @FECHA,")
        strSQL.AppendLine("    @IMPORTE,")
        strSQL.AppendLine("    @CODPROVEEDOR,")
        strSQL.AppendLine("    @CUENTAPROVEEDOR,")
        strSQL.AppendLine("    @CUENTARETENCION,")
        strSQL.AppendLine("    @CODTIPOPAGO,")
        strSQL.AppendLine("    @CODSUCURSAL,")
        strSQL.AppendLine("    @PROVEEDOR,")
        strSQL.AppendLine("    @CODMONEDA,")
        strSQL.AppendLine("    @COTIZACION1,")
        strSQL.AppendLine("    @COTIZACION2")
        strSQL.AppendLine("")
        ' @@FETCH_STATUS turns nonzero after the last row. An empty cursor therefore skips the
        ' loop, and the count stays 0.
        strSQL.AppendLine("WHILE @@FETCH_STATUS = 0")
        strSQL.AppendLine("BEGIN")
        ' Each retention takes the next entry and movement number and restarts detail numbering,
        ' so its two lines are numbered 1 and 2.
        strSQL.AppendLine("    SET @CODASIENTO = @CODASIENTO + 1")
        strSQL.AppendLine("    SET @NUMMOVIMIENTO = @NUMMOVIMIENTO + 1")
        strSQL.AppendLine("    SET @CODDETASIENTO = 0")
        strSQL.AppendLine("    SET @CONTADOR = @CONTADOR + 1")
        strSQL.AppendLine("")
        ' The cost centre is the highest CODCENTRO of the retention's branch. A branch without one
        ' gives NULL, which is stored in CODCENTRO.
        strSQL.AppendLine("    SET @CENTROCOSTO =")
        strSQL.AppendLine("    (")
        strSQL.AppendLine("        SELECT MAX(CODCENTRO)")
        strSQL.AppendLine("        FROM CENTROCOSTO")
        strSQL.AppendLine("        WHERE CODSUCURSAL = @CODSUCURSAL")
        strSQL.AppendLine("    )")
        strSQL.AppendLine("")
        ' SUBSTRING keeps the first 80 characters, matching the VARCHAR(80) variable; for example,
        ' a 95-character text loses its last 15.
        strSQL.AppendLine("    SET @COMENTARIO =")
        strSQL.AppendLine("    SUBSTRING(")
        strSQL.AppendLine("        'Ret. Nº: ' + RTRIM(@NUMRETEN) +")
        strSQL.AppendLine("        ' - ' + RTRIM(@PROVEEDOR),")
        strSQL.AppendLine("        1,")
        strSQL.AppendLine("        80")
        strSQL.AppendLine("    )")
        strSQL.AppendLine("")
        ' The header keeps the retention's own date as the entry date, while FECGRA records the
        ' server time of posting.
        strSQL.AppendLine("    INSERT INTO MOVIASIENTO")
        strSQL.AppendLine("    (")
        strSQL.AppendLine("        CODASIENTO,")
        strSQL.AppendLine("        CODSUCURSAL,")
        strSQL.AppendLine("        CODSISTEMAS,")
        strSQL.AppendLine("        CODMODULO,")
        strSQL.AppendLine("        CODUSUARIO,")
        strSQL.AppendLine("        CODEMPRESA,")
        strSQL.AppendLine("        CODCENTRO,")
        strSQL.AppendLine("        NUMMOVIMIENTO,")
        strSQL.AppendLine("        FECGRA,")
        strSQL.AppendLine("        CODMONEDA,")
        strSQL.AppendLine("        FECHAASIENTO,")
        strSQL.AppendLine("        COTIZACION1,")
        strSQL.AppendLine("        COTIZACION2,")
        strSQL.AppendLine("        TIPO")
        strSQL.AppendLine("    )")
        strSQL.AppendLine("    VALUES")
        strSQL.AppendLine("    (")
        strSQL.AppendLine("        @CODASIENTO,")
        strSQL.AppendLine("        @CODSUCURSAL,")
        strSQL.AppendLine("        @CODSISTEMAS,")
        strSQL.AppendLine("        @CODMODULO,")
        strSQL.AppendLine("        @CODUSUARIO,")
        strSQL.AppendLine("        @CODEMPRESA,")
        strSQL.AppendLine("        @CENTROCOSTO,")
        strSQL.AppendLine("        @NUMMOVIMIENTO,")
        strSQL.AppendLine("        GETDATE(),")
        strSQL.AppendLine("        @CODMONEDA,")
        strSQL.AppendLine("        @FECHA,")
        strSQL.AppendLine("        @COTIZACION1,")
        strSQL.AppendLine("        @COTIZACION2,")
        strSQL.AppendLine("        @TIPOASIENTO")
        strSQL.AppendLine("    )")
        strSQL.AppendLine("")
        ' The NOT EXISTS filter checks for this link row, so writing it marks the retention as
        ' posted.
        strSQL.AppendLine("    INSERT INTO MOVIASIENTOMOVI")
        strSQL.AppendLine("    (")
        strSQL.AppendLine("        CODRETEN,")
        strSQL.AppendLine("        CODTIPOPAGO,")
        strSQL.AppendLine("        CODASIENTO")
        strSQL.AppendLine("    )")
        strSQL.AppendLine("    VALUES")
        strSQL.AppendLine("    (")
        strSQL.AppendLine("        @CODRETEN,")
        strSQL.AppendLine("        @CODTIPOPAGO,")
        strSQL.AppendLine("        @CODASIENTO")
        strSQL.AppendLine("    )")
        strSQL.AppendLine("")
        ' Debit line on the supplier's account.
        strSQL.AppendLine("    SET @CODDETASIENTO = @CODDETASIENTO + 1")
        strSQL.AppendLine("    INSERT INTO MOVIASIENTODET")
        strSQL.AppendLine("    (")
        strSQL.AppendLine("        CODDETASIENTO,")
        strSQL.AppendLine("        CODASIENTO,")
        strSQL.AppendLine("        CODPLANCUENTA,")
        strSQL.AppendLine("        COMENTARIO,")
        strSQL.AppendLine("        IMPORTEDEBE,")
        strSQL.AppendLine("        IMPORTEHABER")
        strSQL.AppendLine("    )")
        strSQL.AppendLine("    VALUES")
        strSQL.AppendLine("    (")
        strSQL.AppendLine("        @CODDETASIENTO,")
        strSQL.AppendLine("        @CODASIENTO,")
        strSQL.AppendLine("        @CUENTAPROVEEDOR,")
        strSQL.AppendLine("        @COMENTARIO,")
        ' Both lines use the same ROUND(@IMPORTE,0), so debit equals credit; for example, 333.6 is
        ' posted as 334 on each side.
        strSQL.AppendLine("        ROUND(@IMPORTE,0),")
        strSQL.AppendLine("        0")
        strSQL.AppendLine("    )")
        strSQL.AppendLine("")
        ' Credit line on the account of the retention payment type.
        strSQL.AppendLine("    SET @CODDETASIENTO = @CODDETASIENTO + 1")
        strSQL.AppendLine("    INSERT INTO MOVIASIENTODET")
        strSQL.AppendLine("    (")
        strSQL.AppendLine("        CODDETASIENTO,")
        strSQL.AppendLine("        CODASIENTO,")
        strSQL.AppendLine("        CODPLANCUENTA,")
        strSQL.AppendLine("        COMENTARIO,")
        strSQL.AppendLine("        IMPORTEDEBE,")
        strSQL.AppendLine("        IMPORTEHABER")
        strSQL.AppendLine("    )")
        strSQL.AppendLine("    VALUES")
        strSQL.AppendLine("    (")
        strSQL.AppendLine("        @CODDETASIENTO,")
        strSQL.AppendLine("        @CODASIENTO,")
        strSQL.AppendLine("        @CUENTARETENCION,")
        strSQL.AppendLine("        @COMENTARIO,")
        strSQL.AppendLine("        0,")
        strSQL.AppendLine("        ROUND(@IMPORTE,0)")
        strSQL.AppendLine("    )")
        strSQL.AppendLine("")
        ' Must mirror the first FETCH column for column.
        strSQL.AppendLine("    FETCH NEXT FROM CURSORRETENCIONES INTO")
        strSQL.AppendLine("        @CODRETEN,")
        strSQL.AppendLine("        @NUMRETEN,")
        strSQL.AppendLine("        @FECHA,")
        strSQL.AppendLine("        @IMPORTE,")
        strSQL.AppendLine("        @CODPROVEEDOR,")
        strSQL.AppendLine("        @CUENTAPROVEEDOR,")
        strSQL.AppendLine("        @CUENTARETENCION,")
        strSQL.AppendLine("    @CODTIPOPAGO,")
        strSQL.AppendLine("        @CODSUCURSAL,")
        strSQL.AppendLine("        @PROVEEDOR,")
        strSQL.AppendLine("        @CODMONEDA,")
        strSQL.AppendLine("        @COTIZACION1,")
        strSQL.AppendLine("        @COTIZACION2")
        strSQL.AppendLine("END")
        strSQL.AppendLine("")
        ' Releases the cursor so its name is free again on this connection.
        strSQL.AppendLine("CLOSE CURSORRETENCIONES")
        strSQL.AppendLine("DEALLOCATE CURSORRETENCIONES")
        strSQL.AppendLine("")
        ' The only result set of the batch; the VB code reads its single row.
        strSQL.AppendLine("SELECT @CONTADOR AS CONTADOR")

        Try

            '--- Apertura de conexion, inicio de transaccion y creacion de comando.
            ADR = New ABD
            cn = ADR.Abrir()
            ' Snapshot isolation needs the database to allow it; otherwise SQL Server rejects the
            ' batch and the catch block runs. The name given here is the one passed to Rollback.
            tr = cn.BeginTransaction(IsolationLevel.Snapshot, "IntegracionRetenciones")
            cmd = New SqlCommand
            With cmd
                .Connection = cn
                .Transaction = tr
                .CommandText = strSQL.ToString
                ' CommandTimeout is in seconds, so the client waits a very long time before
                ' abandoning the batch.
                .CommandTimeout = 300000
                '--- Parametros que no cambian
                .Parameters.Add("@pCodEmpresa", SqlDbType.Decimal).Value = codEmpresa
                .Parameters.Add("@pCodUsuario", SqlDbType.Decimal).Value = codUsuario
                .Parameters.Add("@pCodModulo", SqlDbType.Decimal).Value = CodModulo
                .Parameters.Add("@pCodMonedaPrincipal", SqlDbType.Decimal).Value = codMonedaPrincipal
                .Parameters.Add("@pTipoAsiento", SqlDbType.Int).Value = Tipo
                ' Dates go in without their time. A Hasta of 15:00 on some day becomes midnight of
                ' the next day, the exclusive upper bound, so every retention on Hasta's day is
                ' included.
                .Parameters.Add("@pDesde", SqlDbType.DateTime).Value = Desde.Date
                .Parameters.Add("@pHastaExclusiva", SqlDbType.DateTime).Value = Hasta.Date.AddDays(1)
            End With

            '--- Ejecucion del comando.
            dr = cmd.ExecuteReader
            Dim Contador As Long = 0
            Dim mMsg As String = ""

            ' The inner Finally closes the reader before Commit, since the connection cannot
            ' commit while a reader is still open on it.
            Try
                If dr.Read Then
                    If Not IsDBNull(dr("CONTADOR")) Then
                        Contador = CLng(dr("CONTADOR"))
                    End If
                End If
            Finally
                If Not dr Is Nothing Then
                    dr.Close()
                End If
            End Try

            ' Commit runs even when the count is 0, ending a transaction that changed nothing.
            If Contador = 0 Then
                mMsg = "No existen retenciones de compras a crédito para la integración!"
            ElseIf Contador = 1 Then
                mMsg = "Se ha integrado 1 retención..."
            Else
                mMsg = "Se han integrado " & CStr(Contador) & " retenciones..."
            End If

            '--- Confirma los cambios efectuados en la base de datos y finaliza el proceso
            tr.Commit()

            RetencionesAProveedores = mMsg
        Catch ex As Exception
            ' The rollback is tried only while the transaction still has its connection. Its own
            ' errors are swallowed, so the original exception is the one reported.
            Try
                If Not tr Is Nothing Then
                    If Not tr.Connection Is Nothing Then
                        tr.Rollback("IntegracionRetenciones")
                    End If
                End If
            Catch ex2 As Exception
            End Try
            ' The full exception is shown in a message box, and the caller gets only the fixed
            ' text below.
            MsgBox(ex.ToString)

            RetencionesAProveedores = "Ha ocurrido un error al integrar las retenciones. Verifique los parámetros!"
        Finally
            Try
                ' Second guard on the reader, for any path that leaves it open. Close errors are
                ' ignored so they do not replace the result already set.
                If Not dr Is Nothing Then
                    If Not dr.IsClosed Then
                        dr.Close()
                    End If
                End If
            Catch ex As Exception
            End Try
            ' The connection is handed back through ADR only when both exist, so a failure in New
            ' ABD or Abrir skips this step.
            If Not cn Is Nothing Then
                If Not ADR Is Nothing Then
                    ADR.Cerrar(cn)
                End If
            End If
        End Try

    End Function

End Class
End Namespace
