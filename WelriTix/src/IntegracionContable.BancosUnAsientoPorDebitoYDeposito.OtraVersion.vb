Imports System.Data.SqlClient
Imports Funcion

Namespace WelriTix
Partial Public Class IntegracionContable

	''' <summary>
	''' Posts each pending bank debit, and in the second method each pending bank credit, to the
	''' accounting ledger as its own journal entry (asiento). Each method first selects the
	''' movements that have no row in MOVIASIENTOMOVI yet. It then builds one SQL batch that
	''' inserts, per movement, two detail lines, a link row and an entry header. The batch runs in a
	''' single transaction on cnn. Both methods share the class fields sql/sql1, cmd, dr, ser, cnn,
	''' cnn1, myTrans and the rate strings, so they must not run at the same time.
	''' </summary>
	Public Function DebitosBancariosUnAsientoPorDebito(ByVal codEmpresa As Long, ByVal codUsuario As Long, ByVal codMonedaPrincipal As Long, ByVal fecha_asiento As String)
		'iniciar sql
		sql1 = ""

		' Grouping by CODDEBITO turns each debit into one row, so the SUM and MAX columns are just
		' that debit's values; style 103 formats FECHADEBITO as dd/mm/yyyy for the header insert.
		sql1 = "/*DEBITOS*/ SELECT MAX(D.CODDEBITO) AS CODDEBITO, SUM(D.IMPORTE * D.COTIZACION1) AS IMPORTEHABER, "
		sql1 += "MAX(CB.CODPLANCUENTA) AS CUENTAHABER, MAX(TD.CODPLANCUENTA) AS CUENTADEBE, SUM(D.IMPORTE * D.COTIZACION1) AS IMPORTEDEBE, CONVERT(VARCHAR(20),MAX(D.NUMBOLETA)) AS NUMBOLETA, "
		sql1 += "CONVERT(VARCHAR(10), MAX(D.FECHAVENCIMIENTO), 103) AS FECHADEBITO, CAST(MAX(D.FECHAVENCIMIENTO) AS DATETIME) AS ORDENFECHA FROM DEBITOS D, CUENTABANCARIA CB, TIPODEBITO TD "
		sql1 += "WHERE D.CODBANCO = CB.CODBANCO AND D.NUMCUENTA = CB.NUMCUENTA AND D.CODTIPODEBITO = TD.CODTIPODEBITO AND CB.CODPLANCUENTA IS NOT NULL AND TD.CODPLANCUENTA IS NOT NULL AND D.CODEMPRESA = " & codEmpresa & " AND "
		' Debits already linked in MOVIASIENTOMOVI are skipped, so running the integration again
		' only posts new debits.
		sql1 += "(SELECT COUNT(M.CODDEBITO) FROM MOVIASIENTOMOVI M WHERE M.CODDEBITO = D.CODDEBITO) = 0 "
		' The class-level condiciones text is spliced in before GROUP BY, so it must begin as a
		' further WHERE clause (or be empty) and end with a space.
		sql1 += condiciones
		sql1 += "GROUP BY D.CODDEBITO  ORDER BY  ORDENFECHA"
		Try
			ser = New BD.ABD
			cnn = New SqlConnection
			cnn = ser.Abrir()

			ser = New BD.ABD
			cnn1 = New SqlConnection
			cnn1 = ser.Abrir()

			dt = New DataTable()
			' The rates for today's date, not the debit's date, are fetched once and stamped on
			' every entry created by this run.
			dt = sentFuncion.Moneda_Cotizacion(codEmpresa, codMonedaPrincipal, Now.ToShortDateString).Tables("Table")
			cotizacion1 = dt.Rows(0)("Cotizacion1venta")
			' Converts a comma-decimal text to SQL literal form, e.g. "1.234,56" becomes "1234,56"
			' and then "1234.56"; the same step is applied to the amounts below.
			cotizacion1 = cotizacion1.Replace(".", "")
			cotizacion1 = cotizacion1.Replace(",", ".")
			cotizacion2 = dt.Rows(0)("Cotizacion2venta")
			cotizacion2 = cotizacion2.Replace(".", "")
			cotizacion2 = cotizacion2.Replace(",", ".")

			' Entry code and movement number start at the current maximum plus one and are then
			' advanced locally, so each debit gets consecutive values in this batch.
			Dim CodAsiento As Long = sentFuncion.MaximoMas1("CODASIENTO", "MOVIASIENTO", cnn1)
			Dim CodDetAsiento As Long = 1
			Dim NumMovimiento As Long = sentFuncion.MaximoMas1("NUMMOVIMIENTO", "MOVIASIENTO", cnn1)

			cmd.Connection = cnn
			cmd.CommandText = sql1

			dr = cmd.ExecuteReader
			Dim CodSistema As Long = sentFuncion.Validar_Tabla("CODSISTEMAS", "SISTEMAS", "NUMSISTEMAS", 4, codEmpresa)

			sql = ""

			' Each debit adds exactly two detail lines: debit (debe) on the debit type's account,
			' credit (haber) on the bank account's account, for the same amount.
			Do While dr.Read
				importeDebe = dr("IMPORTEDEBE")
				importeDebe = importeDebe.Replace(".", "")
				importeDebe = importeDebe.Replace(",", ".")
				cuentaD = dr("CUENTADEBE")
				comentarioD = "Débito Bancario s/ cheque Nº " & dr("NUMBOLETA")
				sql += "INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) "
				sql += "VALUES(" & CodDetAsiento & ", " & CodAsiento & ", " & cuentaD & ", '" & comentarioD.Replace("'", "''") & "', " & importeDebe & ", 0) " & vbCrLf
				CodDetAsiento = CodDetAsiento + 1

				importeHaber = dr("IMPORTEHABER")
				importeHaber = importeHaber.Replace(".", "")
				importeHaber = importeHaber.Replace(",", ".")
				cuentaH = dr("CUENTAHABER")
				comentarioD = "Débito Bancario s/ cheque Nº " & dr("NUMBOLETA")
				sql += "INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) "
				sql += "VALUES(" & CodDetAsiento & ", " & CodAsiento & ", " & cuentaH & ", '" & comentarioD.Replace("'", "''") & "' , 0, " & importeHaber & ") " & vbCrLf

				' This link row is what the exclusion subquery checks, so it marks the debit as
				' integrated once the batch commits.
				sql += "INSERT INTO MOVIASIENTOMOVI(CODDEBITO, CODASIENTO) " & _
				"VALUES(" & dr("CODDEBITO") & ", " & CodAsiento & ") " & vbCrLf
				' The header reuses the same CodAsiento as its two detail lines and the link row,
				' and takes the debit's own date as FECHAASIENTO.
				sql += "INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2) " & _
				"VALUES(" & CodAsiento & ", " & sucursal & ", " & CodSistema & ", 1, " & codUsuario & ", " & codEmpresa & ", " & cenCosto & ", " & NumMovimiento & ", GETDATE(), " & codMonedaPrincipal & ", '" & dr("FECHADEBITO") & "', " & cotizacion1 & ", " & cotizacion2 & ") " & vbCrLf
				CodAsiento += 1
				' Detail numbering restarts at 1 for the next entry.
				CodDetAsiento = 1
				NumMovimiento = NumMovimiento + 1
			Loop
			dr.Close()
			' An empty batch means the reader returned no rows, so nothing is written and the
			' caller gets the no-documents message.
			If sql = "" Then
				Return "No existen comprobantes para la integración!"
			Else
				Try
					' The whole batch runs as one command inside the transaction, so either every
					' entry is posted or none is.
					myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "IntegracionDebitoUnAsiento")
					cmd.Connection = cnn
					cmd.Transaction = myTrans
					cmd.CommandText = sql
					cmd.ExecuteNonQuery()
					myTrans.Commit()
				Catch ex As Exception
					MsgBox(ex.ToString)
					Try
						' The named rollback undoes all inserts; if the rollback itself fails
						' while the connection still exists, its error is shown as well.
						If myTrans IsNot Nothing Then myTrans.Rollback("IntegracionDebitoUnAsiento")
					Catch ex2 As Exception
						If myTrans.Connection IsNot Nothing Then
							MsgBox(ex2.ToString)
							Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
						End If
					Finally
					End Try
					Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
				Finally
					ser.Cerrar(cnn)
				End Try
			End If
		Catch ex As Exception
			MsgBox(ex.ToString)
			Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
		Finally
			' Both connections are closed here on every path, including the early returns above.
			ser.Cerrar(cnn)
			ser.Cerrar(cnn1)
		End Try

		' Reached only when the batch committed without an exception.
		Return "El proceso de integración ha culminado satisfactoriamente!"
	End Function

	''' <summary>
	''' Mirrors the debit integration for bank credits (deposits), with the accounts swapped and
	''' with a new connection opened before the batch is run.
	''' </summary>
	Public Function CreditosBancariosUnAsientoPorDeposito(ByVal codEmpresa As Long, ByVal codUsuario As Long, ByVal codMonedaPrincipal As Long, ByVal fecha_asiento As String)

		sql = ""

		' The amount counts both the cheque and the cash part at the credit's rate, e.g. IMPORTE
		' 100, EFECTIVO 50, COTIZACION1 2 gives 300.
		sql = "/*CREDITOS*/ SELECT MAX(C.CODCREDITO) AS CODCREDITO, SUM((C.IMPORTE * C.COTIZACION1) + (C.EFECTIVO * C.COTIZACION1)) AS IMPORTEDEBE, "
		sql += "SUM((C.IMPORTE * C.COTIZACION1) + (C.EFECTIVO * C.COTIZACION1)) AS IMPORTEHABER, MAX(CB.CODPLANCUENTA) AS CUENTADEBE, "
		sql += " MAX(TC.CODPLANCUENTA) AS CUENTAHABER, MAX(C.NUMDEPOSITO) AS NUMDEPOSITO, MAX(C.FECHA) AS FECHACREDITO, CAST(MAX(C.FECHA) AS DATETIME) AS ORDENFECHA "
		sql += "FROM CREDITOS C, CUENTABANCARIA CB, TIPOCREDITO TC "
		sql += "WHERE C.CODBANCO = CB.CODBANCO AND C.NUMCUENTA = CB.NUMCUENTA AND C.CODTIPOCREDITO = TC.CODTIPOCREDITO AND CB.CODPLANCUENTA IS NOT NULL AND TC.CODPLANCUENTA IS NOT NULL AND "
		sql += "C.CODEMPRESA = " & codEmpresa & " AND "
		sql += "(SELECT COUNT(M.CODCREDITO) FROM MOVIASIENTOMOVI M WHERE M.CODCREDITO = C.CODCREDITO) = 0 "
		' Same contract as in the debit query: condiciones must fit between the WHERE filters and
		' GROUP BY.
		sql += condiciones
		sql += "GROUP BY C.CODCREDITO ORDER BY ORDENFECHA "
		Try
			ser = New BD.ABD
			cnn = New SqlConnection
			cnn = ser.Abrir()

			ser = New BD.ABD
			cnn1 = New SqlConnection
			cnn1 = ser.Abrir()

			' Here the starting codes are read through cnn before the reader is opened on it.
			Dim CodAsiento As Long = sentFuncion.MaximoMas1("CODASIENTO", "MOVIASIENTO", cnn)
			Dim CodDetAsiento As Integer = 1
			Dim NumMovimiento As Long = sentFuncion.MaximoMas1("NUMMOVIMIENTO", "MOVIASIENTO", cnn)

			dt = New DataTable()
			dt = sentFuncion.Moneda_Cotizacion(codEmpresa, codMonedaPrincipal, Now.ToShortDateString).Tables("Table")
			cotizacion1 = dt.Rows(0)("Cotizacion1venta")
			cotizacion1 = cotizacion1.Replace(".", "")
			cotizacion1 = cotizacion1.Replace(",", ".")
			cotizacion2 = dt.Rows(0)("Cotizacion2venta")
			cotizacion2 = cotizacion2.Replace(".", "")
			cotizacion2 = cotizacion2.Replace(",", ".")

			cmd.Connection = cnn
			cmd.CommandText = sql
			dr = cmd.ExecuteReader()

			Dim CodSistema As Long = sentFuncion.Validar_Tabla("CODSISTEMAS", "SISTEMAS", "NUMSISTEMAS", 4, codEmpresa)
			sql = ""

			Do While dr.Read()
				importeDebe = dr("IMPORTEDEBE")
				importeDebe = importeDebe.Replace(".", "")
				importeDebe = importeDebe.Replace(",", ".")
				' For a deposit the bank's account is debited and the credit type's account is
				' credited, the reverse of the debit posting.
				cuentaD = dr("CUENTADEBE")
				comentarioD = "Crédito Bancario s/ boleta Nº " & dr("NUMDEPOSITO")
				sql += "INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) "
				sql += "VALUES(" & CodDetAsiento & ", " & CodAsiento & ", " & cuentaD & ", '" & comentarioD.Replace("'", "''") & "', " & importeDebe & ", 0) " & vbCrLf
				CodDetAsiento = CodDetAsiento + 1

				importeHaber = dr("IMPORTEHABER")
				importeHaber = importeHaber.Replace(".", "")
				importeHaber = importeHaber.Replace(",", ".")
				cuentaH = dr("CUENTAHABER")
				comentarioD = "Crédito Bancario s/ boleta Nº " & dr("NUMDEPOSITO")
				sql += "INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) "
				sql += "VALUES(" & CodDetAsiento & ", " & CodAsiento & ", " & cuentaH & ", '" & comentarioD.Replace("'", "''") & "', 0, " & importeHaber & ") " & vbCrLf
				CodDetAsiento = CodDetAsiento + 1

				sql += "INSERT INTO MOVIASIENTOMOVI(CODCREDITO, CODASIENTO) " & _
				"VALUES(" & dr("CODCREDITO") & ", " & CodAsiento & ") " & vbCrLf
				sql += "INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2) " & _
				"VALUES(" & CodAsiento & ", " & sucursal & ", " & CodSistema & ", 1, " & codUsuario & ", " & codEmpresa & ", " & cenCosto & ", " & NumMovimiento & ", GETDATE(), " & codMonedaPrincipal & ", '" & dr("FECHACREDITO") & "', " & cotizacion1 & ", " & cotizacion2 & ") " & vbCrLf
				CodAsiento += 1
				CodDetAsiento = 1
				NumMovimiento = NumMovimiento + 1
			Loop

			dr.Close()
			If sql = "" Then
				Return "No existen comprobantes para la integración!"
			Else
				Try
					' The batch is executed on a freshly opened connection, replacing the one that
					' carried the reader.
					ser.Cerrar(cnn)
					ser = New BD.ABD
					cnn = New SqlConnection
					cnn = ser.Abrir()

					myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "IntegracionCreditoPorDep")
					cmd.Connection = cnn
					cmd.Transaction = myTrans
					cmd.CommandText = sql
					cmd.ExecuteNonQuery()
					myTrans.Commit()
				Catch ex As Exception
					MsgBox(ex.ToString)
					Try
						If myTrans IsNot Nothing Then myTrans.Rollback("IntegracionCreditoPorDep")
					Catch ex2 As Exception
						If myTrans.Connection IsNot Nothing Then
							MsgBox(ex2.ToString)
							Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
						End If
					Finally
					End Try
					Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
				Finally
					ser.Cerrar(cnn)
				End Try
			End If
		Catch ex As Exception
			MsgBox(ex.ToString)
			Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
		Finally
			' cnn is closed a second time here after the inner Finally; both connections are
			' closed on every exit.
			ser.Cerrar(cnn)
			ser.Cerrar(cnn1)
		End Try

		Return "El proceso de integración ha culminado satisfactoriamente!"
	End Function

End Class
End Namespace
