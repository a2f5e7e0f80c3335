Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports BD
Imports Funcion
Imports SentLibroCompra
Imports GarnoVio
Imports SentAuditoria
Imports SentParametros

Namespace WelriTix
Partial Public Class IntegracionContable

    ''' <summary>
    ''' Builds one SQL script that posts each pending sale of company codEmpresa to the accounting
    ''' tables, then runs it in a single transaction. Each sale gets a CONVENTAS header, possibly
    ''' copies of its MAGICIVA rows, and CONVENTASDETALLE lines. The result is a user-facing message
    ''' rather than an exception. It reads class-level state (sql, sucursal, condiciones, codIva,
    ''' cenCosto, porcentajeIva, coheficienteIva) and rewrites several of those strings in place.
    ''' </summary>
    Public Function Clientes(ByVal codEmpresa As Long, ByVal codUsuario As Long) As String
        Dim ventas As New LibroVenta
        ' sql is a shared field that first holds the selection query; once the reader is open it
        ' is reset and reused to collect the insert script.
        sql = ""
        ' Picks sales with ESTADO other than 0, no VENTASDETALLE rows and no CONVENTAS row yet,
        ' whose customer and document type both have an account. The CONVENTAS test keeps a rerun
        ' from posting a sale twice. sucursal is pasted right after S.NUMSUCURSAL, so it must
        ' carry its own comparison, and condiciones must be empty or start with AND.
        ' FECCOMPROBANTE comes back as dd/mm/yyyy text (style 103), ANULADO is 1 only when ESTADO
        ' = 1, and MAGICIVA counts the sale's MAGICIVA rows.
        sql = "SELECT V.CODVENTA AS CODVENTA, " & _
        "V.NUMVENTA AS NUMCOMPROBANTE, " & _
        "V.CODMONEDA AS CODMONEDA, " & _
        "V.CODSUCURSAL AS CODSUCURSAL, " & _
        "V.CODUSUARIO AS CODUSUARIO, " & _
        "V.CODEMPRESA AS CODEMPRESA, " & _
        "V.CODCLIENTE AS CODCLIENTE, " & _
        "V.CODCOMPROBANTE AS CODCOMPROBANTE, " & _
        "CONVERT(VARCHAR(10), V.FECHAVENTA, 103) AS FECCOMPROBANTE, " & _
        "CL.CODPLANCUENTA AS CUENTADEBE, " & _
        "TC.CODPLANCUENTA AS CUENTAHABER, " & _
        "TOTALEXENTA AS IMPORTEEXENTA, " & _
        " TOTALGRAVADA IMPORTEGRAVADA, " & _
        "TOTALIVA AS IMPORTEIVA, " & _
        "0 AS IMPORTERETENCION, " & _
        "CASE WHEN V.ESTADO <> 1 THEN 0 ELSE 1 END AS ANULADO, V.COTIZACION1 AS COTIZACION1, V.COTIZACION2 AS COTIZACION2, ISNULL(V.TIPOVENTA, 0) AS TIPOIVA, " & _
        "ISNULL(V.MODALIDADPAGO, 1) AS MODALIDADPAGO, " & _
        "(SELECT COUNT(MI.CODVENTA) FROM MAGICIVA MI WHERE MI.CODVENTA = V.CODVENTA) AS MAGICIVA, " & _
        " RTRIM (CL.APELLIDO)+ ' ' + RTRIM(CL.NOMBRE) AS CLIENTE " & _
        "FROM VENTAS V, SUCURSAL S, CLIENTES CL, TIPOCOMPROBANTE TC " & _
        "WHERE " & _
        "V.CODCLIENTE = CL.CODCLIENTE " & _
        "AND V.CODSUCURSAL = S.CODSUCURSAL " & _
        "AND V.CODCOMPROBANTE = TC.CODCOMPROBANTE " & _
        "AND V.CODEMPRESA = " & codEmpresa & " AND S.NUMSUCURSAL " & sucursal & _
        " AND TC.CODPLANCUENTA IS NOT NULL " & _
        "AND CL.CODPLANCUENTA IS NOT NULL " & _
        "AND V.ESTADO <> 0  " & _
        "AND (SELECT COUNT(CODVENTA) FROM VENTASDETALLE WHERE CODVENTA = V.CODVENTA ) = 0 " & _
        "AND (SELECT COUNT(CV.CODVENTA) FROM CONVENTAS CV WHERE CV.CODVENTA = V.CODVENTA) = 0  " & condiciones & "  " & _
        "ORDER BY V.FECHAVENTA "

        ' Phase one reads and builds the script; any failure here shows the exception and returns
        ' before anything is written.
        Try
            ser = New BD.ABD
            cnn = New SqlClient.SqlConnection
            ' Two connections are needed because dr keeps cnn busy for the whole loop, while the
            ' IVA-account and MAGICIVA queries must run as that reader stays open.
            cnn = ser.Abrir
            ser = New BD.ABD
            cnn1 = New SqlClient.SqlConnection
            cnn1 = ser.Abrir
            ' Keys are assigned here, not by the database: CODCONVENTAS starts at the current
            ' maximum plus one and NUMVENTA at NuevaVenta's result, and both rise by one per sale,
            ' so the batch holds consecutive values that must still be free at commit time.
            Dim codConVentas As Long = sentFuncion.MaximoMas1("CODCONVENTAS", "CONVENTAS", cnn)
            Dim codVentaDet As Long = ventas.NuevaVenta(codEmpresa)
            cmd.Connection = cnn
            cmd.CommandText = sql
            dr = cmd.ExecuteReader
            ' From here sql accumulates INSERT statements; the emptiness check after the loop
            ' depends on this reset.
            sql = ""
            ' Turns comma-decimal text into a SQL numeric literal: points are dropped first, then
            ' the comma becomes a point, e.g. "10,5" gives "10.5". Every amount below goes through
            ' the same two steps.
            porcentajeIva = porcentajeIva.Replace(".", "")
            porcentajeIva = porcentajeIva.Replace(",", ".")
            coheficienteIva = coheficienteIva.Replace(".", "")
            coheficienteIva = coheficienteIva.Replace(",", ".")
            Dim iva As String
            Dim largoDebe, largoHaber As Integer
            Dim cuentaGravada, cuentaExenta As String
            cuentaExenta = CargarParametrosContables(codEmpresa, "CUENTAVENTAEXENTA")
            cuentaGravada = CargarParametrosContables(codEmpresa, "CUENTAVENTAGRAVADA")
            ' Empty account parameters become the literal NULL so each generated VALUES list keeps
            ' all its items.
            If cuentaExenta = "" Then
                cuentaExenta = "NULL"
            End If
            If cuentaGravada = "" Then
                cuentaGravada = "NULL"
            End If
            sql1 = ""
            ' MAX wrapped in ISNULL returns exactly one row, 0 when the IVA code has no entry for
            ' the company; that 0 is mapped to NULL once the reader closes.
            sql1 = "SELECT ISNULL(MAX(CUENTAHABER),0) AS CUENTAIVA " & _
                   "FROM IVA " & _
                   "WHERE CODIVA = " & codIva & " AND CODEMPRESA = " & codEmpresa & " "
            Try
                cmd1.Connection = cnn1
                cmd1.CommandText = sql1
                dr1 = cmd1.ExecuteReader
                While dr1.Read
                    cuentaIva = dr1.Item("CUENTAIVA")
                End While
            Catch ex As Exception
                Throw
            Finally
                ' The reader must be closed before cnn1 can run the per-sale MAGICIVA query.
                dr1.Close()
            End Try
            If cuentaIva = "0" Then
                cuentaIva = "NULL"
            End If
            While dr.Read
                ' Amounts pass through string form so they can be spliced into the script text.
                importeExenta = dr.Item("IMPORTEEXENTA")
                importeExenta = importeExenta.Replace(".", "")
                importeExenta = importeExenta.Replace(",", ".")
                importeGravada = dr.Item("IMPORTEGRAVADA")
                importeGravada = importeGravada.Replace(".", "")
                importeGravada = importeGravada.Replace(",", ".")

                ' The net taxed amount is kept as the base before importeGravada is replaced by
                ' net plus IVA.
                importeBaseImponible = importeGravada
                iva = dr.Item("IMPORTEIVA")
                iva = iva.Replace(".", "")
                iva = iva.Replace(",", ".")
                importeGravada = dr.Item("IMPORTEGRAVADA") + dr.Item("IMPORTEIVA")
                importeGravada = importeGravada.Replace(".", "")
                importeGravada = importeGravada.Replace(",", ".")
                importeRetencion = "0"
                cotizacion1 = dr.Item("COTIZACION1")
                cotizacion1 = cotizacion1.Replace(".", "")
                cotizacion1 = cotizacion1.Replace(",", ".")
                cotizacion2 = dr.Item("COTIZACION2")
                cotizacion2 = cotizacion2.Replace(".", "")
                cotizacion2 = cotizacion2.Replace(",", ".")
                cuentaD = dr.Item("CUENTADEBE")
                cuentaH = dr.Item("CUENTAHABER")
                comentarioD = "Venta s/ Doc.Nº: " & Cadenas.AllTrim(dr.Item("NUMCOMPROBANTE")) & " del " & dr.Item("FECCOMPROBANTE") & " " & dr.Item("CLIENTE")
                comentarioH = "Venta s/ Doc.Nº: " & Cadenas.AllTrim(dr.Item("NUMCOMPROBANTE")) & " del " & dr.Item("FECCOMPROBANTE") & " " & dr.Item("CLIENTE")
                largoDebe = comentarioD.Length
                largoHaber = comentarioH.Length
                ' Keeps the first 80 characters. Truncation comes before quotes are doubled, so
                ' the text the server stores stays within 80 characters.
                If largoDebe > 80 Then
                    comentarioD = comentarioD.Remove(80, largoDebe - 80)
                End If
                If largoHaber > 80 Then
                    comentarioH = comentarioH.Remove(80, largoHaber - 80)
                End If
                ' Doubling single quotes keeps a quote in a customer name from closing the SQL
                ' string literal early.
                comentarioD = comentarioD.Replace("'", "''")
                comentarioH = comentarioH.Replace("'", "''")
                Dim numComprobante As String = Convert.ToString(dr.Item("NUMCOMPROBANTE")).Replace("'", "''")
                ' With no MAGICIVA rows and a nonzero taxed amount, the header carries the single
                ' IVA code, account, percentage and coefficient. Otherwise those columns are left
                ' out and the sale's MAGICIVA rows are copied instead. The Else branch also takes
                ' sales whose taxed amount is 0, for which the MAGICIVA query may return nothing.
                If dr.Item("MAGICIVA") = 0 And dr.Item("IMPORTEGRAVADA") <> 0 Then
                    sql = sql & "INSERT INTO CONVENTAS(CODCONVENTAS, CODVENTA, NUMVENTA, CODUSUARIO, CODEMPRESA, " & _
                "CODCOMPROBANTE, CODSUCURSAL, CODMONEDA, CODCLIENTE, CUENTAH, CUENTAD, CUENTAI, COMENTARIOD, " & _
                  "COMENTARIOH, NUMCOMPROBANTE, FECCOMPROBANTE, TIPOIVA, IMPORTEEXENTA, IMPORTERETENCION, IMPORTEGRABADA, " & _
                "IMPORTEIVA, COTIZACION1, COTIZACION2, FECGRA, IMPORTEBASEIMPO, CODCENTRO, DESDETICKET, HASTATICKET, CODIVA, PORCENTAJEIVA, COHEFICIENTE, ANULADO, ACCION) " & _
                "VALUES(" & codConVentas & ", " & dr.Item("CODVENTA") & ", " & codVentaDet & ", " & codUsuario & " , " & codEmpresa & ", " & _
                "" & dr.Item("CODCOMPROBANTE") & ", " & dr.Item("CODSUCURSAL") & ",  " & dr.Item("CODMONEDA") & ",  " & _
                "" & dr.Item("CODCLIENTE") & ", " & cuentaH & ", " & cuentaD & ", " & cuentaIva & ", '" & comentarioD & "', '" & comentarioH & "', " & "'" & numComprobante & "', '" & dr.Item("FECCOMPROBANTE") & "', " & dr.Item("TIPOIVA") & ", " & "" & importeExenta & ", " & importeRetencion & ", " & importeGravada & ", " & "" & iva & ", " & _
                cotizacion1 & ", " & cotizacion2 & ", GETDATE(), " & "" & importeBaseImponible & ", " & cenCosto & ", 0, 0, " & codIva & ", " & "" & porcentajeIva & ", " & coheficienteIva & ", " & _
                dr.Item("ANULADO") & ", 0)" & vbCrLf
                Else
                    sql = sql & "INSERT INTO CONVENTAS(CODCONVENTAS, CODVENTA, NUMVENTA, CODUSUARIO, CODEMPRESA, " & _
                "CODCOMPROBANTE, CODSUCURSAL, CODMONEDA, CODCLIENTE, CUENTAH, CUENTAD, COMENTARIOD, " & _
                  "COMENTARIOH, NUMCOMPROBANTE, FECCOMPROBANTE, TIPOIVA, IMPORTEEXENTA, IMPORTERETENCION, IMPORTEGRABADA, " & _
                "IMPORTEIVA, COTIZACION1, COTIZACION2, FECGRA, IMPORTEBASEIMPO, CODCENTRO, DESDETICKET, HASTATICKET, ANULADO, ACCION) " & _
                "VALUES(" & codConVentas & ", " & dr.Item("CODVENTA") & ", " & codVentaDet & ", " & codUsuario & " , " & codEmpresa & ", " & _
                "" & dr.Item("CODCOMPROBANTE") & ", " & dr.Item("CODSUCURSAL") & ",  " & dr.Item("CODMONEDA") & ",  " & _
                "" & dr.Item("CODCLIENTE") & ", " & cuentaH & ", " & cuentaD & ", '" & comentarioD & "', '" & comentarioH & "', " & "'" & numComprobante & "', '" & dr.Item("FECCOMPROBANTE") & "', " & dr.Item("TIPOIVA") & ", " & "" & importeExenta & ", " & importeRetencion & ", " & importeGravada & ", " & "" & iva & ", " & _
                cotizacion1 & ", " & cotizacion2 & ", GETDATE(), " & "" & importeBaseImponible & ", " & cenCosto & ", 0, 0, " & "" & dr.Item("ANULADO") & ", 0)" & vbCrLf
                    ' Copies each of this sale's MAGICIVA rows, linked to the new CODCONVENTAS;
                    ' the statements join the script instead of running now.
                    sql1 = ""
                    sql1 = "SELECT CODIVA AS CODIVA, IMPORTE AS IMPORTE, IMPUESTO AS IMPUESTO " & _
                    "FROM MAGICIVA WHERE CODVENTA = " & dr.Item("CODVENTA") & ""
                    Try
                        cmd1.Connection = cnn1
                        cmd1.CommandText = sql1
                        dr1 = cmd1.ExecuteReader
                        While dr1.Read
                            iva = dr1.Item("IMPORTE")
                            iva = iva.Replace(".", "")
                            iva = iva.Replace(",", ".")
                            impuesto = dr1.Item("IMPUESTO")
                            impuesto = impuesto.Replace(".", "")
                            impuesto = impuesto.Replace(",", ".")
                            sql = sql & "INSERT INTO MAGICIVA(CODIVA, IMPORTE, CODCONVENTAS, IMPUESTO) " & _
                      "VALUES(" & dr1.Item("CODIVA") & ", " & iva & ", " & codConVentas & ", " & "" & impuesto & ") " & vbCrLf
                        End While
                    Catch ex As Exception
                        Throw
                    Finally
                        dr1.Close()
                    End Try
                End If
                Dim cantCampos As Integer = 0
                cantCampos = cantCampos + 1
                ' Each detail insert is guarded by an existence check on CONVENTASDETALLE, so on a
                ' database without that table the lines are skipped and the rest of the batch
                ' still runs.
                sql = sql & " if exists (select * from dbo.sysobjects where id = object_id(N'[dbo].[CONVENTASDETALLE]') and OBJECTPROPERTY(id, N'IsUserTable') = 1) " & _
                 " " & _
                 "INSERT INTO CONVENTASDETALLE " & _
                 " " & _
                 "( codconventas, conlinea, codplancuenta,importeexento,importenetogravado, tipomovimiento, comentario) " & _
                 " " & _
                  "VALUES ( " & codConVentas & ", " & cantCampos & ", " & dr.Item("CUENTADEBE") & "," & importeExenta & " , " & importeGravada & " , 0 , '" & comentarioD & "' )" & vbCrLf
                If dr.Item("IMPORTEEXENTA") <> 0 Then
                    cantCampos = cantCampos + 1
                    sql = sql & " if exists (select * from dbo.sysobjects where id = object_id(N'[dbo].[CONVENTASDETALLE]') and OBJECTPROPERTY(id, N'IsUserTable') = 1) " & _
  " " & _
  "INSERT INTO CONVENTASDETALLE " & _
  " " & _
  "( codConventas, conlinea, codplancuenta,importeexento,importenetogravado, tipomovimiento, comentario) " & _
  " " & _
  "VALUES ( " & codConVentas & ", " & cantCampos & ", " & cuentaExenta & ", " & importeExenta & " , 0, 1 , '" & comentarioH & "' )" & vbCrLf
                End If
                If dr.Item("IMPORTEGRAVADA") <> 0 Then
                    cantCampos = cantCampos + 1
                    sql = sql & " if exists (select * from dbo.sysobjects where id = object_id(N'[dbo].[CONVENTASDETALLE]') and OBJECTPROPERTY(id, N'IsUserTable') = 1) " & _
  " " & _
  "INSERT INTO CONVENTASDETALLE " & _
  " " & _
  "( codConventas, conlinea, codplancuenta,importeexento,importenetogravado, tipomovimiento, comentario) " & _
  " " & _
  "VALUES ( " & codConVentas & ", " & cantCampos & ", " & cuentaGravada & ", 0 , " & importeBaseImponible & " , 1 , '" & comentarioH & "' )" & vbCrLf
                End If
                ' Same test as the header choice, so only sales posted under the single IVA code
                ' get a separate IVA line, and that line's comment is blank.
                If dr.Item("MAGICIVA") = 0 And dr.Item("IMPORTEGRAVADA") <> 0 Then
                    comentarioH = ""
                    cantCampos = cantCampos + 1
                    sql = sql & " if exists (select * from dbo.sysobjects where id = object_id(N'[dbo].[CONVENTASDETALLE]') and OBJECTPROPERTY(id, N'IsUserTable') = 1) " & _
                      " " & _
                      "INSERT INTO CONVENTASDETALLE " & _
                      " " & _
                      "( codConventas, conlinea, codplancuenta,importeexento,importenetogravado, tipomovimiento, comentario) " & _
                      " " & _
                      "VALUES ( " & codConVentas & ", " & cantCampos & ", " & cuentaIva & ", 0 , " & iva & " , 1 , '" & comentarioH & "' )" & vbCrLf
                End If
                ' Advances both keys so the next sale's header and details get new values.
                codConVentas = codConVentas + 1
                codVentaDet = codVentaDet + 1
            End While
            ' Every sale adds at least one statement, so an empty script means the query found no
            ' sales.
            If sql = "" Then
                Return "No existen comprobantes para la integración!"
            End If
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
        Finally
            ' Closing both connections here also covers the early Returns above.
            ser.Cerrar(cnn)
            ser.Cerrar(cnn1)
        End Try

        ' Phase two sends the whole script as one batch inside one transaction, so either every
        ' collected sale is posted or none is.
        Try
            ser = New BD.ABD
            cnn = New SqlClient.SqlConnection
            cnn = ser.Abrir
            myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "IntegracionContableClientes")
            cmd.Connection = cnn
            cmd.Transaction = myTrans
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            myTrans.Commit()
        Catch ex As Exception
            MsgBox(ex.ToString)
            Try
                ' Whether or not the rollback itself fails, the caller gets the same error
                ' message.
                myTrans.Rollback("IntegracionContableClientes")
            Catch ex1 As Exception
                If Not myTrans Is Nothing AndAlso Not myTrans.Connection Is Nothing Then
                    Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                End If
            Finally
            End Try
            Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
        Finally
            ser.Cerrar(cnn)
        End Try
        ' Reached only after a successful commit.
        Return "El proceso de integración ha culminado satisfactoriamente!"
    End Function
End Class
End Namespace
