Imports System.Data.SqlClient
Imports BD
Imports Funcion

Namespace WelriTix
Partial Public Class IntegracionContable

    ''' <summary>
    ''' Posts stock adjustments as accounting entries by building one T-SQL batch and running it
    ''' inside a single snapshot transaction. The adjustments taken are those with TIPOAJUSTE 0 that
    ''' are not yet linked in MOVIASIENTOMOVI, whose every product has a merchandise account and
    ''' whose comprobante type has an account. Tipo sets the grouping: 1 makes one entry per
    ''' adjustment, 2 one per date and parent branch, and 3 one per month and parent branch. Inside
    ''' the batch a cursor writes the MOVIASIENTO headers, the MOVIASIENTODET debit and credit lines
    ''' and the MOVIASIENTOMOVI links, then adjusts one line so each entry balances. The final
    ''' CONTADOR row becomes the returned message, and any failure is shown to the user, rolled back
    ''' and answered with a fixed error text.
    ''' </summary>
    Public Function Ajustes(ByVal codEmpresa As Long, _
                            ByVal codUsuario As Long, _
                            ByVal CodModulo As Long, _
                            ByVal candecimalesimporte As Integer, _
                            ByVal codMonedaPrincipal As Long, _
                            ByVal CodSucursal As Long, _
                            ByVal CodCentroCosto As Long, _
                            ByVal condicionesAjustes As String, _
                            ByVal Tipo As Byte) As String

        ' dt, sql, cotizacion1, cotizacion2, cmd, cnn, dr, ser and myTrans are not declared in
        ' this method, so every call overwrites state that the rest of the partial class can see.
        ' These first lines run before the Try. A failure in the rate lookup therefore reaches the
        ' caller directly: no message box is shown and no transaction has been opened.
        dt = New DataTable
        ' Looks up the main currency's quotation for today, passed as a short date string in the
        ' current culture's format. Only the table named "Table" of the returned set is used. If
        ' that table has no row, Rows(0) below throws before any SQL is sent.
        dt = sentFuncion.Moneda_Cotizacion(codEmpresa, codMonedaPrincipal, Now.ToShortDateString).Tables("Table")
        ' The selling rate is read through Item as an Object and then handled as text. The next
        ' two lines assume the text uses a comma decimal mark and dot thousands separators.
        cotizacion1 = dt.Rows(0).Item("Cotizacion1venta")
        ' Dots are removed first and the comma is turned into a dot second. For example,
        ' "1.234,56" becomes "1234,56" and then "1234.56". Doing the two steps in the other order
        ' would delete the new decimal point as well. The result is pasted unquoted into SET
        ' @COTIZACION1P, so it has to read as a plain SQL numeric literal.
        cotizacion1 = cotizacion1.Replace(".", "")
        cotizacion1 = cotizacion1.Replace(",", ".")
        ' The second selling rate is reshaped the same way. Both rates are used only by the Tipo 2
        ' and Tipo 3 batches, whose headers record the main currency at today's rates. Tipo 1
        ' headers keep each adjustment's own currency and rates.
        cotizacion2 = dt.Rows(0).Item("Cotizacion2venta")
        cotizacion2 = cotizacion2.Replace(".", "")
        cotizacion2 = cotizacion2.Replace(",", ".")
        ' sql will hold one whole T-SQL batch. In every Tipo the cursor yields two kinds of row,
        ' both valued as SUM(CANTIDADAJUSTE * COSTOPROMEDIO * COTIZACION1). COLUMNA 1 rows are
        ' debits on the comprobante type's account TC.CODPLANCUENTA, and COLUMNA 2 rows are
        ' credits on each product's P.CUENTAMERCADERIA. Sorting by COLUMNA inside a group writes
        ' the debit lines before the credit lines. condicionesAjustes is pasted after a WHERE
        ' condition, so it must be empty or begin with AND. No branch below sets sql for any Tipo
        ' other than 1, 2 or 3. In that case ExecuteReader fails on the empty command and the
        ' generic error text is returned.
        sql = ""
        ' Receives CONTADOR from the batch. Each fetched cursor row inserts exactly one
        ' MOVIASIENTODET line and adds one to @CONTADOR, so this counts detail lines, not headers
        ' or adjustments.
        Dim cont As Long
        ' Después del ciclo, el último asiento se cuadra como los anteriores al empezar el siguiente.
        Dim cuadrarUltimo As String = " IF @SUMADEBE > @SUMAHABER " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " SET @DIFERENCIA = @SUMADEBE  - @SUMAHABER " & vbCrLf & _
                  " UPDATE MOVIASIENTODET SET IMPORTEHABER = IMPORTEHABER + @DIFERENCIA " & vbCrLf & _
                  " WHERE CODASIENTO = @CODASIENTO AND CODDETASIENTO = @ULTIMALINEAHABER " & vbCrLf & _
                  " END " & vbCrLf & _
                  " IF @SUMADEBE < @SUMAHABER " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " SET @DIFERENCIA = @SUMAHABER  - @SUMADEBE " & vbCrLf & _
                  " UPDATE MOVIASIENTODET SET IMPORTEDEBE = IMPORTEDEBE + @DIFERENCIA " & vbCrLf & _
                  " WHERE CODASIENTO = @CODASIENTO AND CODDETASIENTO = @ULTIMALINEADEBE " & vbCrLf & _
                  " END " & vbCrLf

        ' Each line amount is rounded separately with ROUND(@IMPORTE,0), so the debit and credit
        ' totals of one entry can differ by a few units. @SUMADEBE and @SUMAHABER add up the
        ' rounded amounts, while @ULTIMALINEADEBE and @ULTIMALINEAHABER keep the last line number
        ' on each side. When the group changes, the difference is added to the last line of the
        ' smaller side. Example: a debit of 1000.4 rounds to 1000, and credits of 500.6 and 499.8
        ' round to 501 and 500. The debit line therefore gets 1 more, giving 1001 on both sides.
        ' With no rows, both sums stay 0 and no update runs.
        If Tipo = 1 Then
            ' Makes one entry per adjustment: rows are grouped by CODAJUSTE, and @CODIGO holds the
            ' adjustment being written. A new CODAJUSTE balances the open entry and resets
            ' @PRIMERO, which counts the lines of the current entry. At 0, the row inserts a
            ' header numbered on from the MAX(CODASIENTO) and MAX(NUMMOVIMIENTO) read once before
            ' the loop, restarts @CODDETASIENTO at 1 and links the adjustment in MOVIASIENTOMOVI.
            ' Headers keep the adjustment's currency, rates and dd/mm/yyyy date text. The HAVING
            ' filters drop adjustments that are already linked, so a rerun skips them. The STATIC
            ' cursor ignores the links inserted during the loop.
            sql = " DECLARE @CODEMPRESA NUMERIC(9) " & vbCrLf & _
                  " DECLARE @CODUSUARIO NUMERIC(9) " & vbCrLf & _
                  " DECLARE @CODSUCURSAL NUMERIC(9) " & vbCrLf & _
                  " DECLARE @CODASIENTO NUMERIC(25) " & vbCrLf & _
                  " DECLARE @CODMODULO NUMERIC(9) " & vbCrLf & _
                  " DECLARE @CODSISTEMAS NUMERIC(9) " & vbCrLf & _
                  " DECLARE @CODMONEDAPRINCIPAL NUMERIC(9) " & vbCrLf & _
                  " DECLARE @COTIZACION1P NUMERIC(18,5) " & vbCrLf & _
                  " DECLARE @COTIZACION2P NUMERIC(18,5) " & vbCrLf & _
                  " DECLARE @FECHAASIENTO DATETIME " & vbCrLf & _
                  " DECLARE @CONTADOR NUMERIC(25) " & vbCrLf & _
                  " DECLARE @CODCENTROCOSTO NUMERIC(9) " & vbCrLf & _
                  " DECLARE @CANDECIMALESIMPORTE INT " & vbCrLf & _
                  " DECLARE @NUMMOVIMIENTO NUMERIC(18) " & vbCrLf & _
                  " DECLARE @COLUMNA NUMERIC(1), @CODAJUSTE NUMERIC(18), @CODAJ NUMERIC(18,5), @NUMAJUSTE NUMERIC(18) " & vbCrLf & _
                  " DECLARE @FECHAAJUSTE VARCHAR(10), @CODMONEDA NUMERIC(9), @COTIZACION1 NUMERIC(18,5), @COTIZACION2 NUMERIC(18,5) " & vbCrLf & _
                  " DECLARE @CODSUCURSALAJUSTE NUMERIC(9), @IMPORTE NUMERIC(18,5), @CODPLANCUENTA NUMERIC(18,5) " & vbCrLf & _
                  " DECLARE @PRIMERO NUMERIC(1) " & vbCrLf & _
                  " DECLARE @CODIGO NUMERIC(18), @ORDENFECHA DATETIME " & vbCrLf & _
                  " DECLARE @CODDETASIENTO NUMERIC(18) " & vbCrLf & _
                  " DECLARE @COMENTARIOD VARCHAR(80) " & vbCrLf & _
                  " DECLARE @SUMADEBE AS NUMERIC(18,5), @SUMAHABER AS NUMERIC(18,5), @DIFERENCIA AS NUMERIC(18,5) " & vbCrLf & _
                  " DECLARE @ULTIMALINEADEBE INT, @ULTIMALINEAHABER INT " & vbCrLf & _
                  " SET @CONTADOR = 0 " & vbCrLf & _
                  " SET @CODEMPRESA =   " & codEmpresa & "  " & vbCrLf & _
                  " SET @CODUSUARIO =   " & codUsuario & "  " & vbCrLf & _
                    " SET @CODCENTROCOSTO =  " & CodCentroCosto & " " & vbCrLf & _
                  " DECLARE CURSORAJUSTES CURSOR STATIC FOR " & vbCrLf & _
                  " SELECT 1 AS COLUMNA, MAX(AJ.CODAJUSTE) AS CODAJUSTE, " & vbCrLf & _
                  " RTRIM(MAX(AJ.NUMAJUSTE)) AS NUMAJUSTE, CONVERT(VARCHAR(10),MAX(AJ.FECHAAJUSTE),103) AS FECHAAJUSTE, " & vbCrLf & _
                  " MAX(AJ.CODMONEDA) AS CODMONEDA, MAX(AJ.COTIZACION1)AS COTIZACION1, MAX(AJ.COTIZACION2)AS COTIZACION2, " & vbCrLf & _
                  " MAX(S.CODSUCURSALPERTENECE) AS CODSUCURSALAJUSTE, SUM(AJD.CANTIDADAJUSTE * AJD.COSTOPROMEDIO * AJ.COTIZACION1) AS IMPORTE, " & vbCrLf & _
                  " TC.CODPLANCUENTA AS CODPLANCUENTA,  CAST(MAX(AJ.FECHAAJUSTE) AS DATETIME) AS ORDENFECHA " & vbCrLf & _
                  " FROM AJUSTE AJ " & vbCrLf & _
                  " INNER JOIN AJUSTEDETALLE AJD ON AJ.CODAJUSTE = AJD.CODAJUSTE " & vbCrLf & _
                  " INNER JOIN PRODUCTOS P ON AJD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                  " INNER JOIN SUCURSAL S ON  AJ.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
                  " INNER JOIN TIPOCOMPROBANTE TC ON  AJ.CODCOMPROBANTE = TC.CODCOMPROBANTE " & vbCrLf & _
                  " WHERE AJ.CODEMPRESA = @CODEMPRESA " & vbCrLf & _
                  " " & condicionesAjustes & " " & vbCrLf & _
                  " AND P.CUENTAMERCADERIA IS NOT NULL " & vbCrLf & _
                  " AND TC.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                  " AND AJ.TIPOAJUSTE = 0 /*ajuste */ " & vbCrLf & _
                  " GROUP BY AJ.CODAJUSTE, TC.CODPLANCUENTA " & vbCrLf & _
                  " HAVING (SELECT COUNT(M.CODAJUSTE) FROM MOVIASIENTOMOVI M WHERE M.CODAJUSTE = AJ.CODAJUSTE) = 0 " & vbCrLf & _
                  " AND (SELECT COUNT(PP.CODPRODUCTO) FROM AJUSTEDETALLE D INNER JOIN PRODUCTOS PP ON D.CODPRODUCTO = PP.CODPRODUCTO " & vbCrLf & _
                  " WHERE PP.CUENTAMERCADERIA IS NULL AND D.CODAJUSTE = AJ.CODAJUSTE) = 0 " & vbCrLf & _
                  " UNION ALL " & vbCrLf & _
                  " SELECT 2 AS COLUMNA, MAX(AJ.CODAJUSTE) AS CODAJUSTE, " & vbCrLf & _
                  " RTRIM(MAX(AJ.NUMAJUSTE)) AS NUMAJUSTE, CONVERT(VARCHAR(10),MAX(AJ.FECHAAJUSTE),103) AS FECHAAJUSTE, " & vbCrLf & _
                  " MAX(AJ.CODMONEDA) AS CODMONEDA, MAX(AJ.COTIZACION1)AS COTIZACION1, MAX(AJ.COTIZACION2)AS COTIZACION2, " & vbCrLf & _
                  " MAX(S.CODSUCURSALPERTENECE) AS CODSUCURSALAJUSTE, SUM(AJD.CANTIDADAJUSTE * AJD.COSTOPROMEDIO * AJ.COTIZACION1) AS IMPORTE, " & vbCrLf & _
                  " P.CUENTAMERCADERIA AS CODPLANCUENTA,  CAST(MAX(AJ.FECHAAJUSTE) AS DATETIME) AS ORDENFECHA " & vbCrLf & _
                  " FROM AJUSTE AJ " & vbCrLf & _
                  " INNER JOIN AJUSTEDETALLE AJD ON AJ.CODAJUSTE = AJD.CODAJUSTE " & vbCrLf & _
                  " INNER JOIN PRODUCTOS P ON AJD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                  " INNER JOIN SUCURSAL S ON  AJ.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
                  " INNER JOIN TIPOCOMPROBANTE TC ON  AJ.CODCOMPROBANTE = TC.CODCOMPROBANTE " & vbCrLf & _
                  " WHERE AJ.CODEMPRESA = @CODEMPRESA " & vbCrLf & _
                  " " & condicionesAjustes & " " & vbCrLf & _
                  " AND P.CUENTAMERCADERIA IS NOT NULL " & vbCrLf & _
                  " AND TC.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                  " AND AJ.TIPOAJUSTE = 0 /*ajuste */ " & vbCrLf & _
                  " GROUP BY AJ.CODAJUSTE, P.CUENTAMERCADERIA " & vbCrLf & _
                  " HAVING (SELECT COUNT(M.CODAJUSTE) FROM MOVIASIENTOMOVI M WHERE M.CODAJUSTE = AJ.CODAJUSTE) = 0 " & vbCrLf & _
                  " AND (SELECT COUNT(PP.CODPRODUCTO) FROM AJUSTEDETALLE D INNER JOIN PRODUCTOS PP ON D.CODPRODUCTO = PP.CODPRODUCTO " & vbCrLf & _
                  " WHERE PP.CUENTAMERCADERIA IS NULL AND D.CODAJUSTE = AJ.CODAJUSTE) = 0 " & vbCrLf & _
                  " ORDER BY ORDENFECHA, NUMAJUSTE, COLUMNA, CODPLANCUENTA " & vbCrLf & _
                  " SET @CODASIENTO = (SELECT ISNULL(MAX(CODASIENTO),0) FROM MOVIASIENTO) " & vbCrLf & _
                  " SET @NUMMOVIMIENTO = (SELECT ISNULL(MAX(NUMMOVIMIENTO),0) FROM MOVIASIENTO) " & vbCrLf & _
                  " SET @CODSISTEMAS = (SELECT MAX(CODSISTEMAS) FROM SISTEMAS WHERE NUMSISTEMAS = '2' AND CODEMPRESA = @CODEMPRESA) " & vbCrLf & _
                  " SET @CODMODULO =  " & CodModulo & " " & vbCrLf & _
                  " OPEN CURSORAJUSTES " & vbCrLf & _
                  " FETCH NEXT FROM CURSORAJUSTES INTO @COLUMNA, @CODAJUSTE, @NUMAJUSTE, @FECHAAJUSTE, @CODMONEDA, " & vbCrLf & _
                  " @COTIZACION1, @COTIZACION2, @CODSUCURSALAJUSTE, @IMPORTE, @CODPLANCUENTA, @ORDENFECHA " & vbCrLf & _
                  " SET @PRIMERO = 0 " & vbCrLf & _
                  " SET @CODIGO = @CODAJUSTE " & vbCrLf & _
                  " SET @SUMADEBE = 0 " & vbCrLf & _
                  " SET @SUMAHABER = 0 " & vbCrLf & _
                  " SET @DIFERENCIA = 0 " & vbCrLf & _
                  " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " IF @CODIGO <> @CODAJUSTE " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " SET @PRIMERO = 0 " & vbCrLf & _
                  " IF @SUMADEBE > @SUMAHABER " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " SET @DIFERENCIA = @SUMADEBE  - @SUMAHABER " & vbCrLf & _
                  " UPDATE MOVIASIENTODET SET IMPORTEHABER = IMPORTEHABER + @DIFERENCIA " & vbCrLf & _
                  " WHERE CODASIENTO = @CODASIENTO AND CODDETASIENTO = @ULTIMALINEAHABER " & vbCrLf & _
                  " END " & vbCrLf & _
                  " IF @SUMADEBE < @SUMAHABER " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " SET @DIFERENCIA = @SUMAHABER  - @SUMADEBE " & vbCrLf & _
                  " UPDATE MOVIASIENTODET SET IMPORTEDEBE = IMPORTEDEBE + @DIFERENCIA " & vbCrLf & _
                  " WHERE CODASIENTO = @CODASIENTO AND CODDETASIENTO = @ULTIMALINEADEBE " & vbCrLf & _
                  " END " & vbCrLf & _
                  " SET @SUMADEBE = 0 " & vbCrLf & _
                  " SET @SUMAHABER = 0 " & vbCrLf & _
                  " SET @DIFERENCIA = 0 " & vbCrLf & _
                  " END " & vbCrLf & _
                  " IF @PRIMERO = 0 " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " SET @CODASIENTO = @CODASIENTO + 1 " & vbCrLf & _
                  " SET @NUMMOVIMIENTO = @NUMMOVIMIENTO + 1 " & vbCrLf & _
                  " INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, " & vbCrLf & _
                  " CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2, CODASIENTOCONTA) " & vbCrLf & _
                  " VALUES(@CODASIENTO, @CODSUCURSALAJUSTE, @CODSISTEMAS, @CODMODULO, @CODUSUARIO, @CODEMPRESA, " & vbCrLf & _
                  " @CODCENTROCOSTO, @NUMMOVIMIENTO, GETDATE(), @CODMONEDA, @FECHAAJUSTE, @COTIZACION1, @COTIZACION2, NULL) " & vbCrLf & _
                  " SET @CODDETASIENTO = 1 " & vbCrLf & _
                  " SET @COMENTARIOD = 'Ajuste Nº ' + CONVERT(VARCHAR(30),@NUMAJUSTE) " & vbCrLf & _
                  " /*MOVIASIENTOMOVI*/ " & vbCrLf & _
                  " INSERT INTO MOVIASIENTOMOVI(CODAJUSTE, CODASIENTO) " & vbCrLf & _
                  " VALUES(@CODAJUSTE, @CODASIENTO) " & vbCrLf & _
                  " SET @CODIGO = @CODAJUSTE " & vbCrLf & _
                  " END " & vbCrLf & _
                  " IF @COLUMNA = 1 " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf & _
                  " VALUES (@CODDETASIENTO, @CODASIENTO, @CODPLANCUENTA, @COMENTARIOD, ROUND(@IMPORTE,0), 0) " & vbCrLf & _
                  " SET @ULTIMALINEADEBE = @CODDETASIENTO " & vbCrLf & _
                  " SET @SUMADEBE = @SUMADEBE + ROUND(@IMPORTE,0) " & vbCrLf & _
                  " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf & _
                  " END " & vbCrLf & _
                  " ELSE " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf & _
                  " VALUES (@CODDETASIENTO, @CODASIENTO, @CODPLANCUENTA, @COMENTARIOD, 0, ROUND(@IMPORTE,0)) " & vbCrLf & _
                  " SET @ULTIMALINEAHABER = @CODDETASIENTO " & vbCrLf & _
                  " SET @SUMAHABER = @SUMAHABER + ROUND(@IMPORTE,0) " & vbCrLf & _
                  " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf & _
                  " END " & vbCrLf & _
                  " SET @PRIMERO = @PRIMERO + 1 " & vbCrLf & _
                  " SET @CONTADOR = @CONTADOR + 1 " & vbCrLf & _
                  " FETCH NEXT FROM CURSORAJUSTES INTO @COLUMNA, @CODAJUSTE, @NUMAJUSTE, @FECHAAJUSTE, @CODMONEDA, " & vbCrLf & _
                  " @COTIZACION1, @COTIZACION2, @CODSUCURSALAJUSTE, @IMPORTE, @CODPLANCUENTA, @ORDENFECHA " & vbCrLf & _
                  " END " & vbCrLf & _
                  " CLOSE CURSORAJUSTES " & vbCrLf & _
                  " DEALLOCATE CURSORAJUSTES " & vbCrLf & cuadrarUltimo & _
                  " SELECT @CONTADOR AS CONTADOR "

        ElseIf Tipo = 2 Then

            ' Makes one entry per adjustment date and parent branch (S.CODSUCURSALPERTENECE). Rows
            ' are grouped by FECHAAJUSTE, parent branch and account, and @FECHA and
            ' @SUCURSALPERTENECE hold the current group, so a change in either balances the entry.
            ' Headers use the main currency, today's @COTIZACION1P and @COTIZACION2P, and the
            ' adjustment date. Line comments are 'Ajustes del' plus the dd/mm/yyyy date and the
            ' parent branch name. When a header is made, an inner cursor links every
            ' still-unlinked adjustment of that date and branch that passes the same filters.
            ' After the loop, the same lookup runs once more for the last group, provided any row
            ' was processed.
            sql = " DECLARE @CODEMPRESA NUMERIC(9) " & vbCrLf & _
                  " DECLARE @CODUSUARIO NUMERIC(9) " & vbCrLf & _
                  " DECLARE @CODSUCURSAL NUMERIC(9) " & vbCrLf & _
                  " DECLARE @CODASIENTO NUMERIC(25) " & vbCrLf & _
                  " DECLARE @CODMODULO NUMERIC(9) " & vbCrLf & _
                  " DECLARE @CODSISTEMAS NUMERIC(9) " & vbCrLf & _
                  " DECLARE @CODMONEDAPRINCIPAL NUMERIC(9) " & vbCrLf & _
                  " DECLARE @COTIZACION1P NUMERIC(18,5) " & vbCrLf & _
                  " DECLARE @COTIZACION2P NUMERIC(18,5) " & vbCrLf & _
                  " DECLARE @FECHAASIENTO VARCHAR(10) " & vbCrLf & _
                  " DECLARE @CONTADOR NUMERIC(25) " & vbCrLf & _
                  " DECLARE @CODCENTROCOSTO NUMERIC(9) " & vbCrLf & _
                  " DECLARE @CANDECIMALESIMPORTE NUMERIC(9) " & vbCrLf & _
                  " DECLARE @NUMMOVIMIENTO NUMERIC(18) " & vbCrLf & _
                  " DECLARE @COLUMNA NUMERIC(1), @CODAJUSTE NUMERIC(18), @CODAJ NUMERIC(18,5), @NUMAJUSTE NUMERIC(18) " & vbCrLf & _
                  " DECLARE @FECHAAJUSTE DATETIME, @CODMONEDA NUMERIC(9), @COTIZACION1 NUMERIC(18,5), @COTIZACION2 NUMERIC(18,5) " & vbCrLf & _
                  " DECLARE @CODSUCURSALAJUSTE NUMERIC(9), @IMPORTE NUMERIC(18,5), @CODPLANCUENTA NUMERIC(18,5) " & vbCrLf & _
                  " DECLARE @PRIMERO NUMERIC(1) " & vbCrLf & _
                  " DECLARE @FECHA DATETIME, @ORDENFECHA DATETIME " & vbCrLf & _
                  " DECLARE @CODDETASIENTO NUMERIC(18) " & vbCrLf & _
                  " DECLARE @COMENTARIOD VARCHAR(80) " & vbCrLf & _
                  " DECLARE @DESSUCURSALPERTENECE VARCHAR(80), @SUCURSALPERTENECE NUMERIC(9) " & vbCrLf & _
                  " DECLARE @SUMADEBE AS NUMERIC(18,5), @SUMAHABER AS NUMERIC(18,5), @DIFERENCIA AS NUMERIC(18,5) " & vbCrLf & _
                  " DECLARE @ULTIMALINEADEBE INT, @ULTIMALINEAHABER INT " & vbCrLf & _
                  " SET @CONTADOR = 0 " & vbCrLf & _
                  " SET @CODEMPRESA =   " & codEmpresa & "  " & vbCrLf & _
                  " SET @CODUSUARIO =   " & codUsuario & "  " & vbCrLf & _
                  " SET @CODCENTROCOSTO =  " & CodCentroCosto & " " & vbCrLf & _
                  " SET @CANDECIMALESIMPORTE =   " & candecimalesimporte & " " & vbCrLf & _
                  " SET @CODMONEDAPRINCIPAL =  " & codMonedaPrincipal & "  " & vbCrLf & _
                  " SET @COTIZACION1P =  " & cotizacion1 & "  " & vbCrLf & _
                  " SET @COTIZACION2P =  " & cotizacion2 & "  " & vbCrLf & _
                  " SET @CODSUCURSAL = " & CodSucursal & "  " & vbCrLf & _
                  " DECLARE CURSORAJUSTES CURSOR  FOR " & vbCrLf & _
                  " SELECT 1 AS COLUMNA, MAX(AJ.CODAJUSTE) AS CODAJUSTE, " & vbCrLf & _
                  " RTRIM(MAX(AJ.NUMAJUSTE)) AS NUMAJUSTE, CAST(MAX(AJ.FECHAAJUSTE) AS DATETIME) AS FECHAAJUSTE, " & vbCrLf & _
                  " MAX(AJ.CODMONEDA) AS CODMONEDA, MAX(AJ.COTIZACION1)AS COTIZACION1, MAX(AJ.COTIZACION2)AS COTIZACION2, " & vbCrLf & _
                  " S.CODSUCURSALPERTENECE AS CODSUCURSALAJUSTE, RTRIM(MAX(SS.DESSUCURSAL)) AS DESSUCURSALPERTENECE, SUM(AJD.CANTIDADAJUSTE * AJD.COSTOPROMEDIO * AJ.COTIZACION1) AS IMPORTE, " & vbCrLf & _
                  " TC.CODPLANCUENTA AS CODPLANCUENTA, CAST(MAX(AJ.FECHAAJUSTE) AS DATETIME) AS ORDENFECHA " & vbCrLf & _
                  " FROM AJUSTE AJ " & vbCrLf & _
                  " INNER JOIN AJUSTEDETALLE AJD ON AJ.CODAJUSTE = AJD.CODAJUSTE " & vbCrLf & _
                  " INNER JOIN PRODUCTOS P ON AJD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                  " INNER JOIN SUCURSAL S ON  AJ.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
                  " INNER JOIN SUCURSAL SS ON S.CODSUCURSALPERTENECE = SS.CODSUCURSAL " & vbCrLf & _
                  " INNER JOIN TIPOCOMPROBANTE TC ON AJ.CODCOMPROBANTE = TC.CODCOMPROBANTE " & vbCrLf & _
                  " WHERE AJ.CODEMPRESA = @CODEMPRESA " & vbCrLf & _
                  " " & condicionesAjustes & " " & vbCrLf & _
                  " AND P.CUENTAMERCADERIA IS NOT NULL " & vbCrLf & _
                  " AND TC.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                  " AND AJ.TIPOAJUSTE = 0 " & vbCrLf & _
                  " AND ISNULL((SELECT (M.CODAJUSTE) FROM MOVIASIENTOMOVI M WHERE M.CODAJUSTE = (AJ.CODAJUSTE)),0) = 0 " & vbCrLf & _
                  " AND (SELECT COUNT(D.CODPRODUCTO) FROM AJUSTEDETALLE D INNER JOIN PRODUCTOS PP ON D.CODPRODUCTO = PP.CODPRODUCTO " & vbCrLf & _
                  " WHERE PP.CUENTAMERCADERIA IS NULL AND D.CODAJUSTE = AJ.CODAJUSTE) = 0 " & vbCrLf & _
                  " GROUP BY AJ.FECHAAJUSTE, S.CODSUCURSALPERTENECE, TC.CODPLANCUENTA " & vbCrLf & _
                  " UNION ALL " & vbCrLf & _
                  " SELECT 2 AS COLUMNA, MAX(AJ.CODAJUSTE) AS CODAJUSTE, " & vbCrLf & _
                  " RTRIM(MAX(AJ.NUMAJUSTE)) AS NUMAJUSTE, CAST(MAX(AJ.FECHAAJUSTE) AS DATETIME) AS FECHAAJUSTE, " & vbCrLf & _
                  " MAX(AJ.CODMONEDA) AS CODMONEDA, MAX(AJ.COTIZACION1)AS COTIZACION1, MAX(AJ.COTIZACION2)AS COTIZACION2, " & vbCrLf & _
                  " S.CODSUCURSALPERTENECE AS CODSUCURSALAJUSTE, RTRIM(MAX(SS.DESSUCURSAL)) AS DESSUCURSALPERTENECE, SUM(AJD.CANTIDADAJUSTE * AJD.COSTOPROMEDIO * AJ.COTIZACION1) AS IMPORTE, " & vbCrLf & _
                  " P.CUENTAMERCADERIA AS CODPLANCUENTA,  CAST(MAX(AJ.FECHAAJUSTE) AS DATETIME) AS ORDENFECHA " & vbCrLf & _
                  " FROM AJUSTE AJ " & vbCrLf & _
                  " INNER JOIN AJUSTEDETALLE AJD ON AJ.CODAJUSTE = AJD.CODAJUSTE " & vbCrLf & _
                  " INNER JOIN PRODUCTOS P ON AJD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                  " INNER JOIN SUCURSAL S ON  AJ.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
                  " INNER JOIN SUCURSAL SS ON  S.CODSUCURSALPERTENECE = SS.CODSUCURSAL " & vbCrLf & _
                  " INNER JOIN TIPOCOMPROBANTE TC ON AJ.CODCOMPROBANTE = TC.CODCOMPROBANTE " & vbCrLf & _
                  " WHERE AJ.CODEMPRESA = @CODEMPRESA " & vbCrLf & _
                  " " & condicionesAjustes & " " & vbCrLf & _
                  " AND P.CUENTAMERCADERIA IS NOT NULL " & vbCrLf & _
                  " AND TC.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                  " AND AJ.TIPOAJUSTE = 0 " & vbCrLf & _
                  " AND ISNULL((SELECT (M.CODAJUSTE) FROM MOVIASIENTOMOVI M WHERE M.CODAJUSTE = (AJ.CODAJUSTE)),0) = 0 " & vbCrLf & _
                  " AND (SELECT COUNT(D.CODPRODUCTO) FROM AJUSTEDETALLE D INNER JOIN PRODUCTOS PP ON D.CODPRODUCTO = PP.CODPRODUCTO " & vbCrLf & _
                  " WHERE PP.CUENTAMERCADERIA IS NULL AND D.CODAJUSTE = AJ.CODAJUSTE) = 0 " & vbCrLf & _
                  " GROUP BY AJ.FECHAAJUSTE, S.CODSUCURSALPERTENECE, P.CUENTAMERCADERIA " & vbCrLf & _
                  " ORDER BY ORDENFECHA, DESSUCURSALPERTENECE, COLUMNA, CODPLANCUENTA " & vbCrLf & _
                  " SET @CODASIENTO = (SELECT ISNULL(MAX(CODASIENTO),0) FROM MOVIASIENTO) " & vbCrLf & _
                  " SET @NUMMOVIMIENTO = (SELECT ISNULL(MAX(NUMMOVIMIENTO),0) FROM MOVIASIENTO) " & vbCrLf & _
                  " SET @CODSISTEMAS = (SELECT MAX(CODSISTEMAS) FROM SISTEMAS WHERE NUMSISTEMAS = '2' AND CODEMPRESA = @CODEMPRESA) " & vbCrLf & _
                  " SET @CODMODULO =  " & CodModulo & " " & vbCrLf & _
                  " OPEN CURSORAJUSTES " & vbCrLf & _
                  " FETCH NEXT FROM CURSORAJUSTES INTO @COLUMNA, @CODAJUSTE, @NUMAJUSTE, @FECHAAJUSTE, @CODMONEDA, " & vbCrLf & _
                  " @COTIZACION1, @COTIZACION2, @CODSUCURSALAJUSTE, @DESSUCURSALPERTENECE, @IMPORTE, @CODPLANCUENTA, @ORDENFECHA " & vbCrLf & _
                  " SET @PRIMERO = 0 " & vbCrLf & _
                  " SET @SUMADEBE = 0 " & vbCrLf & _
                  " SET @SUMAHABER = 0 " & vbCrLf & _
                  " SET @DIFERENCIA = 0 " & vbCrLf & _
                  " SET @FECHA = @FECHAAJUSTE " & vbCrLf & _
                  " SET @SUCURSALPERTENECE = @CODSUCURSALAJUSTE " & vbCrLf & _
                  " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " IF @FECHA <> @FECHAAJUSTE OR @SUCURSALPERTENECE <> @CODSUCURSALAJUSTE " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " SET @PRIMERO = 0 " & vbCrLf & _
                  " IF @SUMADEBE > @SUMAHABER " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " SET @DIFERENCIA = @SUMADEBE  - @SUMAHABER " & vbCrLf & _
                  " UPDATE MOVIASIENTODET SET IMPORTEHABER = IMPORTEHABER + @DIFERENCIA " & vbCrLf & _
                  " WHERE CODASIENTO = @CODASIENTO AND CODDETASIENTO = @ULTIMALINEAHABER " & vbCrLf & _
                  " END " & vbCrLf & _
                  " IF @SUMADEBE < @SUMAHABER " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " SET @DIFERENCIA = @SUMAHABER  - @SUMADEBE " & vbCrLf & _
                  " UPDATE MOVIASIENTODET SET IMPORTEDEBE = IMPORTEDEBE + @DIFERENCIA " & vbCrLf & _
                  " WHERE CODASIENTO = @CODASIENTO AND CODDETASIENTO = @ULTIMALINEADEBE " & vbCrLf & _
                  " END " & vbCrLf & _
                  " SET @SUMADEBE = 0 " & vbCrLf & _
                  " SET @SUMAHABER = 0 " & vbCrLf & _
                  " SET @DIFERENCIA = 0 " & vbCrLf & _
                  " END " & vbCrLf & _
                  " IF @PRIMERO = 0 " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " SET @CODASIENTO = @CODASIENTO + 1 " & vbCrLf & _
                  " SET @NUMMOVIMIENTO = @NUMMOVIMIENTO + 1 " & vbCrLf & _
                  " INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, " & vbCrLf & _
                  " CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2, CODASIENTOCONTA) " & vbCrLf & _
                  " VALUES(@CODASIENTO, @CODSUCURSALAJUSTE, @CODSISTEMAS, @CODMODULO, @CODUSUARIO, @CODEMPRESA, " & vbCrLf & _
                  " @CODCENTROCOSTO, @NUMMOVIMIENTO, GETDATE(), @CODMONEDAPRINCIPAL, CAST(@FECHAAJUSTE AS DATETIME), @COTIZACION1P, @COTIZACION2P, NULL) " & vbCrLf & _
                  " SET @CODDETASIENTO = 1 " & vbCrLf & _
                  " SET @COMENTARIOD = 'Ajustes del ' + CONVERT(VARCHAR(10),@FECHAAJUSTE,103) + ' - ' + @DESSUCURSALPERTENECE " & vbCrLf & _
                  " DECLARE CURSORMOVIASIENTOMOVI CURSOR  FOR " & vbCrLf & _
                  " SELECT DISTINCT (AJ.CODAJUSTE) AS CODAJUSTE " & vbCrLf & _
                  " FROM AJUSTEDETALLE AJD " & vbCrLf & _
                  " INNER JOIN AJUSTE AJ ON AJD.CODAJUSTE = AJ.CODAJUSTE " & vbCrLf & _
                  " INNER JOIN PRODUCTOS P ON AJD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                  " INNER JOIN TIPOCOMPROBANTE TC ON AJ.CODCOMPROBANTE = TC.CODCOMPROBANTE " & vbCrLf & _
                  " INNER JOIN SUCURSAL S ON AJ.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
                  " WHERE AJ.CODEMPRESA =  @CODEMPRESA " & vbCrLf & _
                  " AND P.CUENTAMERCADERIA IS NOT NULL " & vbCrLf & _
                  " AND TC.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                  " AND AJ.FECHAAJUSTE = @FECHAAJUSTE " & vbCrLf & _
                  " AND S.CODSUCURSALPERTENECE = @CODSUCURSALAJUSTE " & vbCrLf & _
                  " " & condicionesAjustes & " " & vbCrLf & _
                  " AND (SELECT COUNT(CODAJUSTE) FROM MOVIASIENTOMOVI WHERE CODAJUSTE = AJ.CODAJUSTE) = 0 " & vbCrLf & _
                  " AND AJ.TIPOAJUSTE = 0 " & vbCrLf & _
                  " AND (SELECT COUNT(D.CODPRODUCTO) FROM AJUSTEDETALLE D INNER JOIN PRODUCTOS PP ON D.CODPRODUCTO = PP.CODPRODUCTO " & vbCrLf & _
                  " WHERE PP.CUENTAMERCADERIA IS NULL AND D.CODAJUSTE = AJ.CODAJUSTE) = 0 " & vbCrLf & _
                  " OPEN CURSORMOVIASIENTOMOVI " & vbCrLf & _
                  " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODAJ " & vbCrLf & _
                  " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " INSERT INTO MOVIASIENTOMOVI(CODAJUSTE, CODASIENTO) " & vbCrLf & _
                  " VALUES(@CODAJ, @CODASIENTO) " & vbCrLf & _
                  " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODAJ " & vbCrLf & _
                  " END " & vbCrLf & _
                  " CLOSE CURSORMOVIASIENTOMOVI " & vbCrLf & _
                  " DEALLOCATE CURSORMOVIASIENTOMOVI " & vbCrLf & _
                  " SET @FECHA = @FECHAAJUSTE " & vbCrLf & _
                  " SET @SUCURSALPERTENECE = @CODSUCURSALAJUSTE " & vbCrLf & _
                  " END " & vbCrLf & _
                  " IF @COLUMNA = 1 " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf & _
                  " VALUES (@CODDETASIENTO, @CODASIENTO, @CODPLANCUENTA, @COMENTARIOD, ROUND(@IMPORTE,0), 0) " & vbCrLf & _
                  " SET @ULTIMALINEADEBE = @CODDETASIENTO " & vbCrLf & _
                  " SET @SUMADEBE = @SUMADEBE + ROUND(@IMPORTE,0) " & vbCrLf & _
                  " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf & _
                  " END " & vbCrLf & _
                  " ELSE " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf & _
                  " VALUES (@CODDETASIENTO, @CODASIENTO, @CODPLANCUENTA, @COMENTARIOD, 0, ROUND(@IMPORTE,0)) " & vbCrLf & _
                  " SET @ULTIMALINEAHABER = @CODDETASIENTO " & vbCrLf & _
                  " SET @SUMAHABER = @SUMAHABER + ROUND(@IMPORTE,0) " & vbCrLf & _
                  " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf & _
                  " END " & vbCrLf & _
                  " SET @PRIMERO = @PRIMERO + 1 " & vbCrLf & _
                  " SET @CONTADOR = @CONTADOR + 1 " & vbCrLf & _
                  " FETCH NEXT FROM CURSORAJUSTES INTO @COLUMNA, @CODAJUSTE, @NUMAJUSTE, @FECHAAJUSTE, @CODMONEDA, " & vbCrLf & _
                  " @COTIZACION1, @COTIZACION2, @CODSUCURSALAJUSTE, @DESSUCURSALPERTENECE, @IMPORTE, @CODPLANCUENTA, @ORDENFECHA " & vbCrLf & _
                  " END " & vbCrLf & _
                  " CLOSE CURSORAJUSTES " & vbCrLf & _
                  " DEALLOCATE CURSORAJUSTES " & vbCrLf & cuadrarUltimo & _
                  " IF @CONTADOR > 0 " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " DECLARE CURSORMOVIASIENTOMOVI CURSOR  FOR " & vbCrLf & _
                  " SELECT DISTINCT (AJ.CODAJUSTE) AS CODAJUSTE " & vbCrLf & _
                  " FROM AJUSTEDETALLE AJD " & vbCrLf & _
                  " INNER JOIN AJUSTE AJ ON AJD.CODAJUSTE = AJ.CODAJUSTE " & vbCrLf & _
                  " INNER JOIN PRODUCTOS P ON AJD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                  " INNER JOIN SUCURSAL S ON AJ.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
                  " INNER JOIN TIPOCOMPROBANTE TC ON AJ.CODCOMPROBANTE = TC.CODCOMPROBANTE " & vbCrLf & _
                  " WHERE AJ.CODEMPRESA = @CODEMPRESA " & vbCrLf & _
                  " AND P.CUENTAMERCADERIA IS NOT NULL " & vbCrLf & _
                  " AND TC.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                  " AND AJ.TIPOAJUSTE = 0 " & vbCrLf & _
                  " AND AJ.FECHAAJUSTE = @FECHA " & vbCrLf & _
                  " AND S.CODSUCURSALPERTENECE = @SUCURSALPERTENECE " & vbCrLf & _
                  " " & condicionesAjustes & " " & vbCrLf & _
                  " AND (SELECT COUNT(CODAJUSTE) FROM MOVIASIENTOMOVI WHERE CODAJUSTE = AJ.CODAJUSTE) = 0 " & vbCrLf & _
                  " AND (SELECT COUNT(D.CODPRODUCTO) FROM AJUSTEDETALLE D INNER JOIN PRODUCTOS PP ON D.CODPRODUCTO = PP.CODPRODUCTO " & vbCrLf & _
                  " WHERE PP.CUENTAMERCADERIA IS NULL AND D.CODAJUSTE = AJ.CODAJUSTE) = 0 " & vbCrLf & _
                  " OPEN CURSORMOVIASIENTOMOVI " & vbCrLf & _
                  " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODAJ " & vbCrLf & _
                  " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " INSERT INTO MOVIASIENTOMOVI(CODAJUSTE, CODASIENTO) " & vbCrLf & _
                  " VALUES(@CODAJ, @CODASIENTO) " & vbCrLf & _
                  " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODAJ " & vbCrLf & _
                  " END " & vbCrLf & _
                  " CLOSE CURSORMOVIASIENTOMOVI " & vbCrLf & _
                  " DEALLOCATE CURSORMOVIASIENTOMOVI " & vbCrLf & _
                  " END " & vbCrLf & _
                  " SELECT @CONTADOR AS CONTADOR "

        ElseIf Tipo = 3 Then

            ' Follows the Tipo 2 flow but makes one entry per calendar month and parent branch.
            ' Rows are grouped by YEAR and MONTH of FECHAAJUSTE, and ORDENFECHA is the first day
            ' of the month (day 17 maps to day 1), while @MES, @ANO and @SUCURSALPERTENECE detect
            ' a change. The header date text joins the day returned by DBO.FNULTIMODIAMES for that
            ' month and year with '/month/year' and casts it to DATETIME. Comments use
            ' DATENAME(MONTH), whose spelling follows the session language. The link cursors match
            ' on month, year and parent branch. In all three Tipos the header's CODSUCURSAL is the
            ' parent branch.
            sql = " DECLARE @CODEMPRESA NUMERIC(9) " & vbCrLf & _
                  " DECLARE @CODUSUARIO NUMERIC(9) " & vbCrLf & _
                  " DECLARE @CODSUCURSAL NUMERIC(9) " & vbCrLf & _
                  " DECLARE @CODASIENTO NUMERIC(25) " & vbCrLf & _
                  " DECLARE @CODMODULO NUMERIC(9) " & vbCrLf & _
                  " DECLARE @CODSISTEMAS NUMERIC(9) " & vbCrLf & _
                  " DECLARE @CODMONEDAPRINCIPAL NUMERIC(9) " & vbCrLf & _
                  " DECLARE @COTIZACION1P NUMERIC(18,5) " & vbCrLf & _
                  " DECLARE @COTIZACION2P NUMERIC(18,5) " & vbCrLf & _
                  " DECLARE @FECHAASIENTO VARCHAR(10) " & vbCrLf & _
                  " DECLARE @CONTADOR NUMERIC(25) " & vbCrLf & _
                  " DECLARE @CODCENTROCOSTO NUMERIC(9) " & vbCrLf & _
                  " DECLARE @CANDECIMALESIMPORTE NUMERIC(9) " & vbCrLf & _
                  " DECLARE @NUMMOVIMIENTO NUMERIC(18) " & vbCrLf & _
                  " DECLARE @COLUMNA NUMERIC(1), @CODAJUSTE NUMERIC(18), @CODAJ NUMERIC(18,5), @NUMAJUSTE NUMERIC(18) " & vbCrLf & _
                  " DECLARE @FECHAAJUSTE DATETIME, @CODMONEDA NUMERIC(9), @COTIZACION1 NUMERIC(18,5), @COTIZACION2 NUMERIC(18,5) " & vbCrLf & _
                  " DECLARE @CODSUCURSALAJUSTE NUMERIC(9), @IMPORTE NUMERIC(18,5), @CODPLANCUENTA NUMERIC(18,5) " & vbCrLf & _
                  " DECLARE @PRIMERO NUMERIC(1) " & vbCrLf & _
                  " DECLARE @FECHA DATETIME, @ORDENFECHA DATETIME " & vbCrLf & _
                  " DECLARE @CODDETASIENTO NUMERIC(18) " & vbCrLf & _
                  " DECLARE @COMENTARIOD VARCHAR(80) " & vbCrLf & _
                  " DECLARE @MES INT, @ANO INT, @ULTIMODIA INT, @DESSUCURSALPERTENECE VARCHAR(80), @SUCURSALPERTENECE NUMERIC(9) " & vbCrLf & _
                  " DECLARE @SUMADEBE AS NUMERIC(18,5), @SUMAHABER AS NUMERIC(18,5), @DIFERENCIA AS NUMERIC(18,5) " & vbCrLf & _
                  " DECLARE @ULTIMALINEADEBE INT, @ULTIMALINEAHABER INT " & vbCrLf & _
                  " SET @CONTADOR = 0 " & vbCrLf & _
                  " SET @CODEMPRESA =   " & codEmpresa & "  " & vbCrLf & _
                  " SET @CODUSUARIO =   " & codUsuario & "  " & vbCrLf & _
                  " SET @CODCENTROCOSTO =  " & CodCentroCosto & " " & vbCrLf & _
                  " SET @CANDECIMALESIMPORTE =   " & candecimalesimporte & " " & vbCrLf & _
                  " SET @CODMONEDAPRINCIPAL =  " & codMonedaPrincipal & "  " & vbCrLf & _
                  " SET @COTIZACION1P =  " & cotizacion1 & "  " & vbCrLf & _
                  " SET @COTIZACION2P =  " & cotizacion2 & "  " & vbCrLf & _
                  " SET @CODSUCURSAL = " & CodSucursal & "  " & vbCrLf & _
                  " DECLARE CURSORAJUSTES CURSOR  FOR " & vbCrLf & _
                  " SELECT 1 AS COLUMNA, MAX(AJ.CODAJUSTE) AS CODAJUSTE, " & vbCrLf & _
                  " RTRIM(MAX(AJ.NUMAJUSTE)) AS NUMAJUSTE, CAST(MAX(AJ.FECHAAJUSTE) AS DATETIME) AS FECHAAJUSTE, " & vbCrLf & _
                  " MAX(AJ.CODMONEDA) AS CODMONEDA, MAX(AJ.COTIZACION1)AS COTIZACION1, MAX(AJ.COTIZACION2)AS COTIZACION2, " & vbCrLf & _
                  " S.CODSUCURSALPERTENECE AS CODSUCURSALAJUSTE, RTRIM(MAX(SS.DESSUCURSAL)) AS DESSUCURSALPERTENECE, SUM(AJD.CANTIDADAJUSTE * AJD.COSTOPROMEDIO * AJ.COTIZACION1) AS IMPORTE, " & vbCrLf & _
                  " TC.CODPLANCUENTA AS CODPLANCUENTA, DATEADD(MONTH, DATEDIFF(MONTH, 0, MAX(AJ.FECHAAJUSTE)), 0) AS ORDENFECHA " & vbCrLf & _
                  " FROM AJUSTE AJ " & vbCrLf & _
                  " INNER JOIN AJUSTEDETALLE AJD ON AJ.CODAJUSTE = AJD.CODAJUSTE " & vbCrLf & _
                  " INNER JOIN PRODUCTOS P ON AJD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                  " INNER JOIN SUCURSAL S ON  AJ.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
                  " INNER JOIN SUCURSAL SS ON S.CODSUCURSALPERTENECE = SS.CODSUCURSAL " & vbCrLf & _
                  " INNER JOIN TIPOCOMPROBANTE TC ON AJ.CODCOMPROBANTE = TC.CODCOMPROBANTE " & vbCrLf & _
                  " WHERE AJ.CODEMPRESA = @CODEMPRESA " & vbCrLf & _
                  " " & condicionesAjustes & " " & vbCrLf & _
                  " AND P.CUENTAMERCADERIA IS NOT NULL " & vbCrLf & _
                  " AND TC.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                  " AND AJ.TIPOAJUSTE = 0 " & vbCrLf & _
                  " AND ISNULL((SELECT (M.CODAJUSTE) FROM MOVIASIENTOMOVI M WHERE M.CODAJUSTE = (AJ.CODAJUSTE)),0) = 0 " & vbCrLf & _
                  " AND (SELECT COUNT(D.CODPRODUCTO) FROM AJUSTEDETALLE D INNER JOIN PRODUCTOS PP ON D.CODPRODUCTO = PP.CODPRODUCTO " & vbCrLf & _
                  " WHERE PP.CUENTAMERCADERIA IS NULL AND D.CODAJUSTE = AJ.CODAJUSTE) = 0 " & vbCrLf & _
                  " GROUP BY YEAR(AJ.FECHAAJUSTE), MONTH(AJ.FECHAAJUSTE), S.CODSUCURSALPERTENECE, TC.CODPLANCUENTA " & vbCrLf & _
                  " UNION ALL " & vbCrLf & _
                  " SELECT 2 AS COLUMNA, MAX(AJ.CODAJUSTE) AS CODAJUSTE, " & vbCrLf & _
                  " RTRIM(MAX(AJ.NUMAJUSTE)) AS NUMAJUSTE, CAST(MAX(AJ.FECHAAJUSTE) AS DATETIME) AS FECHAAJUSTE, " & vbCrLf & _
                  " MAX(AJ.CODMONEDA) AS CODMONEDA, MAX(AJ.COTIZACION1)AS COTIZACION1, MAX(AJ.COTIZACION2)AS COTIZACION2, " & vbCrLf & _
                  " S.CODSUCURSALPERTENECE AS CODSUCURSALAJUSTE, RTRIM(MAX(SS.DESSUCURSAL)) AS DESSUCURSALPERTENECE, SUM(AJD.CANTIDADAJUSTE * AJD.COSTOPROMEDIO * AJ.COTIZACION1) AS IMPORTE, " & vbCrLf & _
                  " P.CUENTAMERCADERIA AS CODPLANCUENTA,  DATEADD(MONTH, DATEDIFF(MONTH, 0, MAX(AJ.FECHAAJUSTE)), 0) AS ORDENFECHA " & vbCrLf & _
                  " FROM AJUSTE AJ " & vbCrLf & _
                  " INNER JOIN AJUSTEDETALLE AJD ON AJ.CODAJUSTE = AJD.CODAJUSTE " & vbCrLf & _
                  " INNER JOIN PRODUCTOS P ON AJD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                  " INNER JOIN SUCURSAL S ON  AJ.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
                  " INNER JOIN SUCURSAL SS ON  S.CODSUCURSALPERTENECE = SS.CODSUCURSAL " & vbCrLf & _
                  " INNER JOIN TIPOCOMPROBANTE TC ON AJ.CODCOMPROBANTE = TC.CODCOMPROBANTE " & vbCrLf & _
                  " WHERE AJ.CODEMPRESA = @CODEMPRESA " & vbCrLf & _
                  " " & condicionesAjustes & " " & vbCrLf & _
                  " AND P.CUENTAMERCADERIA IS NOT NULL " & vbCrLf & _
                  " AND TC.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                  " AND AJ.TIPOAJUSTE = 0 " & vbCrLf & _
                  " AND ISNULL((SELECT (M.CODAJUSTE) FROM MOVIASIENTOMOVI M WHERE M.CODAJUSTE = (AJ.CODAJUSTE)),0) = 0 " & vbCrLf & _
                  " AND (SELECT COUNT(D.CODPRODUCTO) FROM AJUSTEDETALLE D INNER JOIN PRODUCTOS PP ON D.CODPRODUCTO = PP.CODPRODUCTO " & vbCrLf & _
                  " WHERE PP.CUENTAMERCADERIA IS NULL AND D.CODAJUSTE = AJ.CODAJUSTE) = 0 " & vbCrLf & _
                  " GROUP BY YEAR(AJ.FECHAAJUSTE), MONTH(AJ.FECHAAJUSTE), S.CODSUCURSALPERTENECE, P.CUENTAMERCADERIA " & vbCrLf & _
                  " ORDER BY ORDENFECHA, DESSUCURSALPERTENECE, COLUMNA, CODPLANCUENTA " & vbCrLf & _
                  " SET @CODASIENTO = (SELECT ISNULL(MAX(CODASIENTO),0) FROM MOVIASIENTO) " & vbCrLf & _
                  " SET @NUMMOVIMIENTO = (SELECT ISNULL(MAX(NUMMOVIMIENTO),0) FROM MOVIASIENTO) " & vbCrLf & _
                  " SET @CODSISTEMAS = (SELECT MAX(CODSISTEMAS) FROM SISTEMAS WHERE NUMSISTEMAS = '2' AND CODEMPRESA = @CODEMPRESA) " & vbCrLf & _
                  " SET @CODMODULO =  " & CodModulo & " " & vbCrLf & _
                  " OPEN CURSORAJUSTES " & vbCrLf & _
                  " FETCH NEXT FROM CURSORAJUSTES INTO @COLUMNA, @CODAJUSTE, @NUMAJUSTE, @FECHAAJUSTE, @CODMONEDA, " & vbCrLf & _
                  " @COTIZACION1, @COTIZACION2, @CODSUCURSALAJUSTE, @DESSUCURSALPERTENECE, @IMPORTE, @CODPLANCUENTA, @ORDENFECHA " & vbCrLf & _
                  " SET @PRIMERO = 0 " & vbCrLf & _
                  " SET @SUMADEBE = 0 " & vbCrLf & _
                  " SET @SUMAHABER = 0 " & vbCrLf & _
                  " SET @DIFERENCIA = 0 " & vbCrLf & _
                  " SET @MES = MONTH(@FECHAAJUSTE) " & vbCrLf & _
                  " SET @ANO = YEAR(@FECHAAJUSTE) " & vbCrLf & _
                  " SET @SUCURSALPERTENECE = @CODSUCURSALAJUSTE " & vbCrLf & _
                  " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " IF @MES <> MONTH(@FECHAAJUSTE) OR @ANO <> YEAR(@FECHAAJUSTE) OR @SUCURSALPERTENECE <> @CODSUCURSALAJUSTE " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " SET @PRIMERO = 0 " & vbCrLf & _
                  " IF @SUMADEBE > @SUMAHABER " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " SET @DIFERENCIA = @SUMADEBE  - @SUMAHABER " & vbCrLf & _
                  " UPDATE MOVIASIENTODET SET IMPORTEHABER = IMPORTEHABER + @DIFERENCIA " & vbCrLf & _
                  " WHERE CODASIENTO = @CODASIENTO AND CODDETASIENTO = @ULTIMALINEAHABER " & vbCrLf & _
                  " END " & vbCrLf & _
                  " IF @SUMADEBE < @SUMAHABER " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " SET @DIFERENCIA = @SUMAHABER  - @SUMADEBE " & vbCrLf & _
                  " UPDATE MOVIASIENTODET SET IMPORTEDEBE = IMPORTEDEBE + @DIFERENCIA " & vbCrLf & _
                  " WHERE CODASIENTO = @CODASIENTO AND CODDETASIENTO = @ULTIMALINEADEBE " & vbCrLf & _
                  " END " & vbCrLf & _
                  " SET @SUMADEBE = 0 " & vbCrLf & _
                  " SET @SUMAHABER = 0 " & vbCrLf & _
                  " SET @DIFERENCIA = 0 " & vbCrLf & _
                  " END " & vbCrLf & _
                  " IF @PRIMERO = 0 " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " SET @CODASIENTO = @CODASIENTO + 1 " & vbCrLf & _
                  " SET @NUMMOVIMIENTO = @NUMMOVIMIENTO + 1 " & vbCrLf & _
                  " SET @ULTIMODIA = DBO.FNULTIMODIAMES(MONTH(@FECHAAJUSTE),YEAR(@FECHAAJUSTE)) " & vbCrLf & _
                  " SET @FECHAASIENTO = CONVERT(VARCHAR, @ULTIMODIA) + '/' + CONVERT(VARCHAR, MONTH(@FECHAAJUSTE)) + '/' + CONVERT(VARCHAR, YEAR(@FECHAAJUSTE)) " & vbCrLf & _
                  " INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, " & vbCrLf & _
                  " CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2, CODASIENTOCONTA) " & vbCrLf & _
                  " VALUES(@CODASIENTO, @CODSUCURSALAJUSTE, @CODSISTEMAS, @CODMODULO, @CODUSUARIO, @CODEMPRESA, " & vbCrLf & _
                  " @CODCENTROCOSTO, @NUMMOVIMIENTO, GETDATE(), @CODMONEDAPRINCIPAL, CAST(@FECHAASIENTO AS DATETIME), @COTIZACION1P, @COTIZACION2P, NULL) " & vbCrLf & _
                  " SET @CODDETASIENTO = 1 " & vbCrLf & _
                  " SET @COMENTARIOD = 'Ajustes de ' + DATENAME(MONTH, @FECHAAJUSTE) + ' - ' + @DESSUCURSALPERTENECE " & vbCrLf & _
                  " DECLARE CURSORMOVIASIENTOMOVI CURSOR  FOR " & vbCrLf & _
                  " SELECT DISTINCT (AJ.CODAJUSTE) AS CODAJUSTE " & vbCrLf & _
                  " FROM AJUSTEDETALLE AJD " & vbCrLf & _
                  " INNER JOIN AJUSTE AJ ON AJD.CODAJUSTE = AJ.CODAJUSTE " & vbCrLf & _
                  " INNER JOIN PRODUCTOS P ON AJD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                  " INNER JOIN TIPOCOMPROBANTE TC ON AJ.CODCOMPROBANTE = TC.CODCOMPROBANTE " & vbCrLf & _
                  " INNER JOIN SUCURSAL S ON AJ.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
                  " WHERE AJ.CODEMPRESA =  @CODEMPRESA " & vbCrLf & _
                  " AND P.CUENTAMERCADERIA IS NOT NULL " & vbCrLf & _
                  " AND TC.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                  " AND MONTH(AJ.FECHAAJUSTE) = MONTH(@FECHAAJUSTE) AND YEAR(AJ.FECHAAJUSTE) = YEAR(@FECHAAJUSTE) " & vbCrLf & _
                  " AND S.CODSUCURSALPERTENECE = @CODSUCURSALAJUSTE " & vbCrLf & _
                  " " & condicionesAjustes & " " & vbCrLf & _
                  " AND (SELECT COUNT(CODAJUSTE) FROM MOVIASIENTOMOVI WHERE CODAJUSTE = AJ.CODAJUSTE) = 0 " & vbCrLf & _
                  " AND AJ.TIPOAJUSTE = 0 " & vbCrLf & _
                  " AND (SELECT COUNT(D.CODPRODUCTO) FROM AJUSTEDETALLE D INNER JOIN PRODUCTOS PP ON D.CODPRODUCTO = PP.CODPRODUCTO " & vbCrLf & _
                  " WHERE PP.CUENTAMERCADERIA IS NULL AND D.CODAJUSTE = AJ.CODAJUSTE) = 0 " & vbCrLf & _
                  " OPEN CURSORMOVIASIENTOMOVI " & vbCrLf & _
                  " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODAJ " & vbCrLf & _
                  " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " INSERT INTO MOVIASIENTOMOVI(CODAJUSTE, CODASIENTO) " & vbCrLf & _
                  " VALUES(@CODAJ, @CODASIENTO) " & vbCrLf & _
                  " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODAJ " & vbCrLf & _
                  " END " & vbCrLf & _
                  " CLOSE CURSORMOVIASIENTOMOVI " & vbCrLf & _
                  " DEALLOCATE CURSORMOVIASIENTOMOVI " & vbCrLf & _
                  " SET @MES = MONTH(@FECHAAJUSTE) " & vbCrLf & _
                  " SET @ANO = YEAR(@FECHAAJUSTE) " & vbCrLf & _
                  " SET @SUCURSALPERTENECE = @CODSUCURSALAJUSTE " & vbCrLf & _
                  " END " & vbCrLf & _
                  " IF @COLUMNA = 1 " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf & _
                  " VALUES (@CODDETASIENTO, @CODASIENTO, @CODPLANCUENTA, @COMENTARIOD, ROUND(@IMPORTE,0), 0) " & vbCrLf & _
                  " SET @ULTIMALINEADEBE = @CODDETASIENTO " & vbCrLf & _
                  " SET @SUMADEBE = @SUMADEBE + ROUND(@IMPORTE,0) " & vbCrLf & _
                  " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf & _
                  " END " & vbCrLf & _
                  " ELSE " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf & _
                  " VALUES (@CODDETASIENTO, @CODASIENTO, @CODPLANCUENTA, @COMENTARIOD, 0, ROUND(@IMPORTE,0)) " & vbCrLf & _
                  " SET @ULTIMALINEAHABER = @CODDETASIENTO " & vbCrLf & _
                  " SET @SUMAHABER = @SUMAHABER + ROUND(@IMPORTE,0) " & vbCrLf & _
                  " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf & _
                  " END " & vbCrLf & _
                  " SET @PRIMERO = @PRIMERO + 1 " & vbCrLf & _
                  " SET @CONTADOR = @CONTADOR + 1 " & vbCrLf & _
                  " FETCH NEXT FROM CURSORAJUSTES INTO @COLUMNA, @CODAJUSTE, @NUMAJUSTE, @FECHAAJUSTE, @CODMONEDA, " & vbCrLf & _
                  " @COTIZACION1, @COTIZACION2, @CODSUCURSALAJUSTE, @DESSUCURSALPERTENECE, @IMPORTE, @CODPLANCUENTA, @ORDENFECHA " & vbCrLf & _
                  " END " & vbCrLf & _
                  " CLOSE CURSORAJUSTES " & vbCrLf & _
                  " DEALLOCATE CURSORAJUSTES " & vbCrLf & cuadrarUltimo & _
                  " IF @CONTADOR > 0 " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " DECLARE CURSORMOVIASIENTOMOVI CURSOR  FOR " & vbCrLf & _
                  " SELECT DISTINCT (AJ.CODAJUSTE) AS CODAJUSTE " & vbCrLf & _
                  " FROM AJUSTEDETALLE AJD " & vbCrLf & _
                  " INNER JOIN AJUSTE AJ ON AJD.CODAJUSTE = AJ.CODAJUSTE " & vbCrLf & _
                  " INNER JOIN PRODUCTOS P ON AJD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                  " INNER JOIN SUCURSAL S ON AJ.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
                  " INNER JOIN TIPOCOMPROBANTE TC ON AJ.CODCOMPROBANTE = TC.CODCOMPROBANTE " & vbCrLf & _
                  " WHERE AJ.CODEMPRESA = @CODEMPRESA " & vbCrLf & _
                  " AND P.CUENTAMERCADERIA IS NOT NULL " & vbCrLf & _
                  " AND TC.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                  " AND AJ.TIPOAJUSTE = 0 " & vbCrLf & _
                  " AND MONTH(AJ.FECHAAJUSTE) = @MES AND YEAR(AJ.FECHAAJUSTE) = @ANO " & vbCrLf & _
                  " AND S.CODSUCURSALPERTENECE = @SUCURSALPERTENECE " & vbCrLf & _
                  " " & condicionesAjustes & " " & vbCrLf & _
                  " AND (SELECT COUNT(CODAJUSTE) FROM MOVIASIENTOMOVI WHERE CODAJUSTE = AJ.CODAJUSTE) = 0 " & vbCrLf & _
                  " AND (SELECT COUNT(D.CODPRODUCTO) FROM AJUSTEDETALLE D INNER JOIN PRODUCTOS PP ON D.CODPRODUCTO = PP.CODPRODUCTO " & vbCrLf & _
                  " WHERE PP.CUENTAMERCADERIA IS NULL AND D.CODAJUSTE = AJ.CODAJUSTE) = 0 " & vbCrLf & _
                  " OPEN CURSORMOVIASIENTOMOVI " & vbCrLf & _
                  " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODAJ " & vbCrLf & _
                  " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " INSERT INTO MOVIASIENTOMOVI(CODAJUSTE, CODASIENTO) " & vbCrLf & _
                  " VALUES(@CODAJ, @CODASIENTO) " & vbCrLf & _
                  " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODAJ " & vbCrLf & _
                  " END " & vbCrLf & _
                  " CLOSE CURSORMOVIASIENTOMOVI " & vbCrLf & _
                  " DEALLOCATE CURSORMOVIASIENTOMOVI " & vbCrLf & _
                  " END " & vbCrLf & _
                  " SELECT @CONTADOR AS CONTADOR "
        End If

        ' Everything from opening the connection to the commit sits inside this Try. Any failure,
        ' including errors raised by the batch itself, is shown to the user, rolled back and
        ' turned into a fixed return message. The Finally closes the connection on every path.
        Try
            ' ser is the class-level data-access helper. Its Abrir supplies the connection used
            ' here, and its Cerrar releases that connection in the Finally below.
            ser = New BD.ABD
            cnn = New SqlConnection
            ' From here on the connection is whatever Abrir returns, replacing the SqlConnection
            ' created on the line above. BeginTransaction needs that connection to be already
            ' open.
            cnn = ser.Abrir()

            ' Snapshot isolation makes the MAX(CODASIENTO) and MAX(NUMMOVIMIENTO) reads and all
            ' cursors see one consistent committed version of the data for the whole batch. SQL
            ' Server accepts this level only when the database allows snapshot isolation;
            ' otherwise the batch fails and the error path runs. The name "IntegracionAjustes" is
            ' reused by Rollback below.
            myTrans = cnn.BeginTransaction(IsolationLevel.Snapshot, "IntegracionAjustes")
            cmd.Connection = cnn
            ' cmd is a shared field, so its Connection and Transaction are set again on every
            ' call. SqlClient refuses to execute a command on a connection with a pending local
            ' transaction unless the command carries that transaction.
            cmd.Transaction = myTrans
            ' The whole batch is sent as one command, so all headers, lines, links and balancing
            ' updates are committed together or rolled back together.
            cmd.CommandText = sql
            ' CommandTimeout is measured in seconds, so 300000 lets a long cursor run continue for
            ' about 83 hours before the client gives up.
            cmd.CommandTimeout = 300000

            ' The batch produces a single result set: the closing SELECT @CONTADOR. The inserts
            ' and updates before it only return row counts.
            dr = cmd.ExecuteReader()

            'Para obtener el numero de los comprobantes generados
            '---------------------------------------------------
            Dim msgRegistros As String = ""
            ' This inner Try makes sure the reader is closed in its Finally even when reading
            ' CONTADOR fails. The failure still reaches the outer Catch, which rolls back.
            Try
                ' Moves onto the single CONTADOR row that ends the batch.
                dr.Read()
                ' CONTADOR is NUMERIC(25) in the batch, and assigning it to the Long cont converts
                ' that decimal value.
                cont = dr("CONTADOR")
            Catch ex As Exception
                ' Throw with no argument rethrows the same exception, so the outer Catch receives
                ' it with its original stack trace.
                Throw
            Finally
                ' The reader must be closed before Commit or Rollback, because a SqlConnection
                ' with an open data reader rejects any other operation on it.
                dr.Close()
            End Try
            ' A count of 0 means the cursor returned no row, so the transaction committed below
            ' holds no new header, line or link.
            If cont = 0 Then
                msgRegistros = "No existen comprobantes para la integración!"
            ElseIf detalleDevolucion Then
                ' detalleDevolucion is a class-level flag. When it is set, the message reports
                ' cont, which counts detail lines. For example, two adjustments of one debit and
                ' two credit lines each under Tipo 1 give 6.
                msgRegistros = "Se han Integrado " & cont & " Comprobantes..."
            Else
                ' Without the flag only a generic confirmation is returned, with no count.
                msgRegistros = "Registros Generados..."
            End If
            '-----------------------------------------------------

            myTrans.Commit()
            ' The value is returned after Commit, but the Finally still runs first and closes the
            ' connection.
            Return msgRegistros
        Catch ex As Exception
            ' Any exception is shown to the user in a message box with its full text before the
            ' rollback is attempted. This covers failures from Abrir, BeginTransaction, the batch
            ' itself or the reading of CONTADOR.
            MsgBox(ex.ToString)
            ' Rollback is wrapped because it can fail too, for example when no transaction was
            ' begun in this call or the transaction has already completed.
            Try
                ' Rolls back by the name given to BeginTransaction, undoing every header, line,
                ' link and balancing update the batch had written.
                myTrans.Rollback("IntegracionAjustes")
            Catch ex2 As Exception
                ' This check only selects which of the two Return statements runs. The caller
                ' receives the same error text either way.
                If Not myTrans Is Nothing AndAlso Not myTrans.Connection Is Nothing Then
                    Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                End If
            Finally
            End Try
            ' Reached after a successful rollback, or when the rollback failed and myTrans had no
            ' connection. The text is the same as in the Return above.
            Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
        Finally
            ' Runs on every path, after the Return statements above have set the result. The
            ' connection is handed back to ser.Cerrar whether the integration committed or rolled
            ' back.
            ser.Cerrar(cnn)
        End Try

    End Function

End Class
End Namespace
