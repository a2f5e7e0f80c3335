' Builds DataSets for a sales journal, purchase and sales ledgers and a purchase control listing,
' and returns a reader over a range of the chart of accounts. Each report method disposes and
' replaces the shared ds field and loads the table layout from the XML file at Direccion. It then
' opens a connection through ser, builds a SQL string with the optional filters, and copies reader
' rows into Detalle rows while writing one Cabecera row. The connection is closed in a Finally
' block. ds, cnn, cmd, dar, sql and ser are class-level fields reused by these methods, so calls
' on one instance must not overlap; Cuentas returns its reader still open.
Imports System.Data.SqlClient
Partial Public Class Informes


#Region "Declaraciones"
    
#End Region

    ''' <summary>
    ''' Produces the sales journal: one Cabecera row describing the chosen filter, and three
    ''' accounting lines in Detalle for each sale in CONVENTAS of the company. Criterio picks the
    ''' filter (1 sale number, 2 voucher date, 3 recording date, 4 client). Nulo picks posted,
    ''' unposted or all sales. Ordenar picks the sort. Date arguments are date strings without a
    ''' time part, because a time is appended below.
    ''' </summary>
    Public Function InfSubDiarioVenta(ByVal Direccion As String, ByVal EmpCodigo As Long, ByVal EmpDescripcion As String, ByVal SucCodigo As Long, ByVal SucDescripcion As String, ByVal Criterio As Short, ByVal Desde_Numero As Long, ByVal Hasta_Numero As Long, _
  ByVal Desde_Fecha_Grabacion As String, ByVal Hasta_Fecha_Grabacion As String, ByVal Desde_Fecha_Comprobante As String, _
  ByVal Hasta_Fecha_Comprobante As String, ByVal Codigo_De_Cliente As Long, ByVal Nulo As Integer, ByVal Ordenar As Integer) As DataSet

        ' Limpiamos el dataset
        ds.Dispose()
        ' The previous DataSet is disposed and replaced, so every call starts from empty tables;
        ' the file read next must define the Cabecera and Detalle tables and the columns assigned
        ' below, or NewRow or the column assignment fails.
        ds = New DataSet()

        ' Cargamos el XSD
        ds.ReadXml(Direccion)

        ' Declaramos un auxiliar para recorrer las tablas
        Dim Reg As System.Data.DataRow

        ' Cargamos la tabla de Cabeceras
        Dim Auxiliar As Long = 0
        ' Auxiliar starts at 0 and becomes 1 after the first pass, so this loop always adds
        ' exactly one header row.
        Do While Auxiliar <= 0

            ' Creamos un auxiliar y lo definimos como un Row
            Reg = ds.Tables("Cabecera").NewRow()

            ' Le asignamos los valores
            Reg("EmpCodigo") = EmpCodigo
            Reg("EmpDescripcion") = EmpDescripcion
            Reg("SucCodigo") = SucCodigo
            Reg("SucDescripcion") = SucDescripcion

            ' Criterio 4 and any other value match no case, so the header's Criterio, Desde and
            ' Hasta stay empty even though case 4 still filters by client in the query.
            Select Case Criterio
                Case 1
                    Reg("Criterio") = "Nro. de Venta"
                    Reg("Desde") = Desde_Numero
                    Reg("Hasta") = Hasta_Numero
                Case 2
                    Reg("Criterio") = "Fecha de Venta"
                    Reg("Desde") = Desde_Fecha_Comprobante
                    Reg("Hasta") = Hasta_Fecha_Comprobante
                Case 3
                    Reg("Criterio") = "Fecha de Grabación"
                    Reg("Desde") = Desde_Fecha_Grabacion
                    Reg("Hasta") = Hasta_Fecha_Grabacion
            End Select

            ds.Tables("Cabecera").Rows.Add(Reg)

            Auxiliar = Auxiliar + 1
        Loop

        ' Reseteo el auxiliar
        Dim Auxiliar_Linea As Long = 0

        ' Me conecto con la base
        cnn = ser.Abrir()

        sql = ""
        ' For each sale the query returns the debit account (CUENTAD) with exempt plus taxable
        ' base, the VAT account (CUENTAI) with the VAT amount, and the credit account (CUENTAH)
        ' with the full total. Each account's number and description are looked up in PLANCUENTAS
        ' by subquery. The company code is concatenated as a number; the date filters use
        ' parameters.
        sql = " SELECT COM.NUMCOMPROBANTE, COM.FECCOMPROBANTE, COM.CODCONVENTAS, COM.NUMVENTA, " & _
              "   COM.CUENTAD, RTRIM((SELECT PLA.NUMPLANCUENTA FROM PLANCUENTAS PLA WHERE PLA.CODPLANCUENTA = COM.CUENTAD)) AS NUMPLANCUENTAD, RTRIM((SELECT PLA.DESPLANCUENTA FROM PLANCUENTAS PLA WHERE PLA.CODPLANCUENTA = COM.CUENTAD)) AS DESPLANCUENTAD, " & _
              "  (COM.IMPORTEEXENTA  + COM.IMPORTEBASEIMPO) AS IMPORTED, " & _
              " RTRIM(COM.COMENTARIOD) AS COMENTARIOD, " & _
              "  COM.CUENTAI, RTRIM((SELECT PLA.NUMPLANCUENTA FROM PLANCUENTAS PLA WHERE PLA.CODPLANCUENTA = COM.CUENTAI)) AS NUMPLANCUENTAI, RTRIM((SELECT PLA.DESPLANCUENTA FROM PLANCUENTAS PLA WHERE PLA.CODPLANCUENTA = COM.CUENTAI)) AS DESPLANCUENTAI, " & _
              "  COM.IMPORTEIVA, " & _
              "  COM.CUENTAH, RTRIM((SELECT PLA.NUMPLANCUENTA FROM PLANCUENTAS PLA WHERE PLA.CODPLANCUENTA = COM.CUENTAH)) AS NUMPLANCUENTAH, RTRIM((SELECT PLA.DESPLANCUENTA FROM PLANCUENTAS PLA WHERE PLA.CODPLANCUENTA = COM.CUENTAH)) AS DESPLANCUENTAH, " & _
              "  (COM.IMPORTEEXENTA + COM.IMPORTEBASEIMPO + COM.IMPORTEIVA) AS IMPORTEH, RTRIM(COM.COMENTARIOH) AS COMENTARIOH " & _
              "  FROM CONVENTAS COM " & _
              "  WHERE COM.CODEMPRESA = " & EmpCodigo & "   "

        ' Collects the date parameters so they can be attached in one call once the command
        ' exists; cases 4 and unmatched Criterio values leave it empty.
        Dim Parametros As New List(Of SqlParameter)

        Select Case Criterio
            Case 1
                ' With Criterio 1 the sale-number range is combined with the voucher-date range
                ' added just below, so both ranges must be supplied and a sale is listed only if
                ' it falls inside both.
                sql = sql & "  AND COM.NUMVENTA BETWEEN " & Desde_Numero & " AND " & Hasta_Numero & " "

                ' The day boundaries turn a date-only string into a full-day range: the lower
                ' bound starts at midnight and the upper bound ends at 23:59:59.000.
                Desde_Fecha_Comprobante = Desde_Fecha_Comprobante & " 00:00:00.000"
                Hasta_Fecha_Comprobante = Hasta_Fecha_Comprobante & " 23:59:59.000"

                sql = sql & " AND COM.FECCOMPROBANTE BETWEEN @DesdeFecha AND @HastaFecha  "
                Parametros.Add(New SqlParameter("@DesdeFecha", Desde_Fecha_Comprobante))
                Parametros.Add(New SqlParameter("@HastaFecha", Hasta_Fecha_Comprobante))
            Case 2
                Desde_Fecha_Comprobante = Desde_Fecha_Comprobante & " 00:00:00.000"
                Hasta_Fecha_Comprobante = Hasta_Fecha_Comprobante & " 23:59:59.000"

                sql = sql & " AND COM.FECCOMPROBANTE BETWEEN @DesdeFecha AND @HastaFecha  "
                Parametros.Add(New SqlParameter("@DesdeFecha", Desde_Fecha_Comprobante))
                Parametros.Add(New SqlParameter("@HastaFecha", Hasta_Fecha_Comprobante))
            Case 3
                Desde_Fecha_Grabacion = Desde_Fecha_Grabacion & " 00:00:00.000"
                Hasta_Fecha_Grabacion = Hasta_Fecha_Grabacion & " 23:59:59.000"

                ' Criterio 3 filters on FECGRA, the recording date, instead of the voucher date.
                sql = sql & "  and COM.FECGRA between @DesdeFecha and @HastaFecha "
                Parametros.Add(New SqlParameter("@DesdeFecha", Desde_Fecha_Grabacion))
                Parametros.Add(New SqlParameter("@HastaFecha", Hasta_Fecha_Grabacion))
            Case 4
                ' Only the client code is filtered here; no date or number range applies with
                ' Criterio 4.
                sql = sql & "  AND COM.CODCLIENTE =  " & Codigo_De_Cliente & ""
        End Select

        ' Nulo 1 keeps only sales already linked to an accounting entry (CODASIENTO set), 2 keeps
        ' only unlinked ones, and any other value applies no filter.
        Select Case Nulo
            Case 1
                sql = sql & " AND COM.CODASIENTO IS NOT NULL "
            Case 2
                sql = sql & " AND COM.CODASIENTO IS NULL "
        End Select

        ' Ordenar 0 sorts by date then sale number, 1 by sale number then date; any other value
        ' leaves the order to the server.
        Select Case Ordenar
            Case 0
                sql = sql & " ORDER BY COM.FECCOMPROBANTE, COM.NUMVENTA "
            Case 1
                sql = sql & " ORDER BY COM.NUMVENTA, COM.FECCOMPROBANTE "
        End Select

        Try
            ' Instanciamos nuestro comando pasando los parametros
            cmd = New SqlCommand(sql, cnn)
            ' An empty array is accepted here, which is the case for Criterio 4.
            cmd.Parameters.AddRange(Parametros.ToArray())

            'Creamos nuestro SqlDataReader, y ejecutamos nuestro comando
            dar = cmd.ExecuteReader()

            ' Comenzamos a leer los datos recibidos por el SqlDataReader.
            Try
                Auxiliar_Linea = 0
                Do While dar.Read
                    ' Armo el Debito
                    Reg = ds.Tables("Detalle").NewRow()
                    ' First line of the entry: debit of exempt plus taxable base to CUENTAD. With
                    ' exempt 100, base 200 and VAT 20, this line debits 300.
                    Reg("Fecha") = dar("FECCOMPROBANTE")
                    Reg("NroAsiento") = dar("NUMVENTA")
                    Reg("Linea") = Auxiliar_Linea
                    Reg("Codigo") = dar("numplancuentad")
                    Reg("Descripcion") = dar("desplancuentad")
                    Reg("DetalleAsiento") = dar("comentariod")
                    Reg("Debito") = dar("imported")
                    Reg("Haber") = 0
                    ds.Tables("Detalle").Rows.Add(Reg)
                    Auxiliar_Linea = Auxiliar_Linea + 1
                    ' ---------------------------------------------------------------------------


                    ' Armo el Debito
                    Reg = ds.Tables("Detalle").NewRow()
                    Reg("Fecha") = dar("FECCOMPROBANTE")
                    Reg("NroAsiento") = dar("NUMVENTA")
                    Reg("Linea") = Auxiliar_Linea
                    Reg("Codigo") = dar("numplancuentai")
                    Reg("Descripcion") = dar("desplancuentai")
                    Reg("DetalleAsiento") = dar("comentariod")
                    ' Second line: debit of the VAT amount to CUENTAI, reusing COMENTARIOD as its
                    ' text; in the example it debits 20.
                    Reg("Debito") = dar("importeiva")
                    Reg("Haber") = 0
                    ds.Tables("Detalle").Rows.Add(Reg)
                    Auxiliar_Linea = Auxiliar_Linea + 1
                    ' ---------------------------------------------------------------------------


                    ' Armo el Credito
                    Reg = ds.Tables("Detalle").NewRow()
                    Reg("Fecha") = dar("FECCOMPROBANTE")
                    Reg("NroAsiento") = dar("NUMVENTA")
                    Reg("Linea") = Auxiliar_Linea
                    Reg("Codigo") = dar("numplancuentah")
                    Reg("Descripcion") = dar("desplancuentah")
                    Reg("DetalleAsiento") = dar("comentarioh")
                    Reg("Debito") = 0
                    ' Third line: credit of the total to CUENTAH. In the example it credits 320,
                    ' so the two debits (300 + 20) balance the credit.
                    Reg("Haber") = dar("importeh")
                    ds.Tables("Detalle").Rows.Add(Reg)
                    ' ---------------------------------------------------------------------------

                    Auxiliar_Linea = Auxiliar_Linea + 1
                Loop

            Catch
                Throw
            Finally
                ' Finally runs even when reading fails, so the reader and connection are always
                ' closed.
                dar.Close()
                ' The connection is also closed by the outer Finally, so these calls run in
                ' addition to it.
                ser.Cerrar(cnn)
                ser.Cerrar(cnn)
            End Try

        Finally
            ser.Cerrar(cnn)
        End Try

        ' The same DataSet instance stays in the ds field and is replaced on the next report call
        ' on this object.
        Return ds
    End Function

    ''' <summary>
    ''' Produces the purchase ledger for one company over a voucher-date range. It gives one Detalle
    ''' row per purchase with the supplier, tax ID, amounts and month, plus a Cabecera row holding
    ''' the company description.
    ''' </summary>
    Public Function InfLibroCompra(ByVal Direccion As String, ByVal EmpCodigo As Long, ByVal EmpDescripcion As String, ByVal SucCodigo As Long, ByVal SucDescripcion As String, ByVal Fecha_Desde As String, ByVal Fecha_Hasta As String, ByVal Nulo As Integer) As DataSet

        ' Limpiamos el dataset
        ds.Dispose()
        ds = New DataSet()

        ' Cargamos el XSD
        ds.ReadXml(Direccion)

        ' Declaramos un auxiliar para recorrer las tablas
        Dim Reg As System.Data.DataRow

        ' Me conecto con la base
        ser = New BD.ABD
        ' A fresh BD.ABD is created before opening, so this method does not depend on ser having
        ' been set by an earlier call.
        cnn = ser.Abrir()

        Try
            Fecha_Desde = Fecha_Desde & " 00:00:00.000"
            ' The .997 ending is the last time before midnight that SQL Server's datetime type can
            ' hold; a later fraction such as .999 would round up to the next day and include it.
            Fecha_Hasta = Fecha_Hasta & " 23:59:59.997"

            sql = ""
            ' The comma join with the condition on CODPROVEEDOR behaves as an inner join, so a
            ' purchase whose supplier code has no PROVEEDOR row is left out. TOTAL is taxable plus
            ' VAT plus exempt, e.g. 200 + 20 + 100 = 320.
            sql = " SELECT COM.NUMCOMPROBANTE, COM.FECCOMPROBANTE, COM.CODCONCOMPRA, COM.NUMCOMPRA, " & _
                  "   (RTRIM(PRO.APELLIDO) + ' ' + RTRIM(PRO.NOMBRE)) AS PROVEEDOR, PRO.RUC, " & _
                  "   COM.IMPORTEGRABADA  AS GRAVADAS, COM.IMPORTEIVA  AS IMPUESTOS, COM.IMPORTEEXENTA  AS EXENTAS, " & _
                  "  (COM.IMPORTEGRABADA + COM.IMPORTEIVA + COM.IMPORTEEXENTA) AS TOTAL " & _
                  " FROM CONCOMPRAS COM, PROVEEDOR PRO " & _
                  "  WHERE COM.CODEMPRESA = " & EmpCodigo & _
                  "  AND PRO.CODPROVEEDOR = COM.CODPROVEEDOR "

            ' Same rule as in the sales journal: 1 only posted purchases, 2 only unposted,
            ' otherwise all.
            Select Case Nulo
                Case 1
                    sql = sql & " AND COM.CODASIENTO IS NOT NULL "
                Case 2
                    sql = sql & " AND COM.CODASIENTO IS NULL "
            End Select

            ' The date filter and the ordering are appended after the Nulo condition, so ORDER BY
            ' always ends the statement.
            sql = sql & " AND COM.FECCOMPROBANTE BETWEEN @FechaDesde AND @FechaHasta  " & _
              "ORDER BY COM.FECCOMPROBANTE, COM.NUMCOMPROBANTE "

            ' Instanciamos nuestro comando pasando los parametros
            cmd = New SqlCommand(sql, cnn)
            ' AddWithValue sends the strings as text parameters, and the server converts them to
            ' compare with FECCOMPROBANTE, so the strings must be in a date format the server
            ' accepts.
            cmd.Parameters.AddWithValue("@FechaDesde", Fecha_Desde)
            cmd.Parameters.AddWithValue("@FechaHasta", Fecha_Hasta)

            'Creamos nuestro SqlDataReader, y ejecutamos nuestro comando
            dar = cmd.ExecuteReader()

            ' Declaro un auxildiar de fecha
            Dim Auxfecha As DateTime

            ' Comenzamos a leer los datos recibidos por el SqlDataReader.
            Do While dar.Read
                Reg = ds.Tables("Detalle").NewRow()
                Reg("Campo1") = dar("NUMCOMPRA")
                Reg("Campo2") = dar("NUMCOMPROBANTE")
                Reg("Campo3") = dar("FECCOMPROBANTE")
                ' The voucher date is read into a DateTime so it can be formatted; a NULL
                ' FECCOMPROBANTE would fail at this conversion.
                Auxfecha = dar("FECCOMPROBANTE")
                Reg("Campo4") = dar("PROVEEDOR")
                Reg("Campo5") = dar("RUC")
                ' "MMMM" gives the full month name in the current culture and "yyyy" the
                ' four-digit year; for a March voucher Campo6 holds the culture's name for March.
                Reg("Campo6") = Format(Auxfecha, "MMMM")
                Reg("Campo7") = Format(Auxfecha, "yyyy")
                Reg("Numero1") = dar("GRAVADAS")
                Reg("Numero2") = dar("IMPUESTOS")
                Reg("Numero3") = dar("EXENTAS")
                Reg("Numero4") = dar("TOTAL")
                ' "MM" gives the two-digit month, so March yields "03", stored in a numeric column
                ' for grouping or sorting by month.
                Reg("Numero5") = Format(Auxfecha, "MM")
                ds.Tables("Detalle").Rows.Add(Reg)
            Loop

            ' Creamos un auxiliar y lo definimos como un Row
            Reg = ds.Tables("Cabecera").NewRow()

            ' Le asignamos los valores
            Reg("Campo1") = EmpDescripcion
            ' Both header fields receive the company description; the branch arguments are not
            ' written to the header.
            Reg("Campo2") = EmpDescripcion
            ds.Tables("Cabecera").Rows.Add(Reg)
            dar.Close()

        Catch
            ' Rethrowing keeps the original exception while the Finally still closes the
            ' connection.
            Throw
        Finally
            ser.Cerrar(cnn)
        End Try

        ' The reader is closed inside the Try only on success; the connection is closed in Finally
        ' either way.
        Return ds

    End Function

    ''' <summary>
    ''' Sales-ledger counterpart of InfLibroCompra. It reads CONVENTAS joined to CLIENTES and adds
    ''' the ticket range of each sale to the Detalle row; filters, date handling and header follow
    ''' the purchase version.
    ''' </summary>
    Public Function InfLibroVenta(ByVal Direccion As String, ByVal EmpCodigo As Long, ByVal EmpDescripcion As String, ByVal SucCodigo As Long, ByVal SucDescripcion As String, ByVal Fecha_Desde As String, ByVal Fecha_Hasta As String, ByVal Nulo As Integer) As DataSet

        ' Limpiamos el dataset
        ds.Dispose()
        ds = New DataSet()

        ' Cargamos el XSD
        ds.ReadXml(Direccion)

        ' Declaramos un auxiliar para recorrer las tablas
        Dim Reg As System.Data.DataRow

        ' Me conecto con la base
        ser = New BD.ABD
        cnn = ser.Abrir()

        Try

            Fecha_Desde = Fecha_Desde & " 00:00:00.000"
            ' Same full-day upper bound as the purchase ledger, ending at the last datetime tick
            ' before midnight.
            Fecha_Hasta = Fecha_Hasta & " 23:59:59.997"

            sql = ""
            ' Sales whose client code has no CLIENTES row are dropped by the join condition; the
            ' client's RUC is trimmed here, unlike the supplier's in the purchase ledger.
            sql = " SELECT COM.NUMCOMPROBANTE, COM.FECCOMPROBANTE, COM.CODCONVENTAS, COM.NUMVENTA, " & _
                  "   COM.DESDETICKET, COM.HASTATICKET, (RTRIM(CLI.APELLIDO) + ' ' + RTRIM(CLI.NOMBRE)) AS CLIENTES, RTRIM(CLI.RUC) AS RUC, " & _
                  "   COM.IMPORTEGRABADA  AS GRAVADAS, COM.IMPORTEIVA  AS IMPUESTOS, COM.IMPORTEEXENTA  AS EXENTAS, " & _
                  "  (COM.IMPORTEGRABADA + COM.IMPORTEIVA + COM.IMPORTEEXENTA) AS TOTAL " & _
                  " FROM CONVENTAS COM, CLIENTES CLI " & _
                  "  WHERE COM.CODEMPRESA = " & EmpCodigo & _
                  "  AND CLI.CODCLIENTE = COM.CODCLIENTE "

            Select Case Nulo
                Case 1
                    sql = sql & " AND COM.CODASIENTO IS NOT NULL "
                Case 2
                    sql = sql & " AND COM.CODASIENTO IS NULL "
            End Select

            sql = sql & " AND COM.FECCOMPROBANTE BETWEEN @FechaDesde AND @FechaHasta  " & _
              "ORDER BY COM.FECCOMPROBANTE, COM.NUMCOMPROBANTE "

            ' Instanciamos nuestro comando pasando los parametros
            cmd = New SqlCommand(sql, cnn)
            cmd.Parameters.AddWithValue("@FechaDesde", Fecha_Desde)
            cmd.Parameters.AddWithValue("@FechaHasta", Fecha_Hasta)

            'Creamos nuestro SqlDataReader, y ejecutamos nuestro comando
            dar = cmd.ExecuteReader()

            ' Declaro un auxildiar de fecha
            Dim Auxfecha As DateTime

            ' Comenzamos a leer los datos recibidos por el SqlDataReader.
            Do While dar.Read
                Reg = ds.Tables("Detalle").NewRow()
                Reg("Campo1") = dar("NUMVENTA")
                Reg("Campo2") = dar("NUMCOMPROBANTE")
                Reg("Campo3") = dar("FECCOMPROBANTE")
                Auxfecha = dar("FECCOMPROBANTE")
                Reg("Campo4") = dar("CLIENTES")
                Reg("Campo5") = dar("RUC")
                Reg("Campo6") = Format(Auxfecha, "MMMM")
                Reg("Campo7") = Format(Auxfecha, "yyyy")
                ' Campo8 and Campo9 carry the first and last ticket numbers of the sale, columns
                ' that the purchase ledger does not have.
                Reg("Campo8") = dar("DESDETICKET")
                Reg("Campo9") = dar("HASTATICKET")
                Reg("Numero1") = dar("GRAVADAS")
                Reg("Numero2") = dar("IMPUESTOS")
                Reg("Numero3") = dar("EXENTAS")
                Reg("Numero4") = dar("TOTAL")
                Reg("Numero5") = Format(Auxfecha, "MM")
                ds.Tables("Detalle").Rows.Add(Reg)
            Loop

            ' Creamos un auxiliar y lo definimos como un Row
            Reg = ds.Tables("Cabecera").NewRow()

            ' Le asignamos los valores
            Reg("Campo1") = EmpDescripcion
            ' As in the purchase ledger, both header fields hold the company description.
            Reg("Campo2") = EmpDescripcion
            ds.Tables("Cabecera").Rows.Add(Reg)
            dar.Close()

        Catch
            Throw
        Finally
            ser.Cerrar(cnn)
        End Try

        Return ds

    End Function

    ''' <summary>
    ''' Produces a purchase control listing in which every filter pair is optional. For each
    ''' purchase it also gives the voucher type description, the debit and credit account numbers
    ''' and the accounting entry number. The header records only the filters actually applied.
    ''' </summary>
    Public Function InfLibroCompraControl(ByVal Direccion As String, ByVal EmpCodigo As Long, ByVal EmpDescripcion As String, ByVal SucCodigo As Long, ByVal SucDescripcion As String, ByVal Desde_Fecha_Comprobante As String, ByVal Hasta_Fecha_Comprobante As String, ByVal Desde_Numero_Comprobante As Long, ByVal Hasta_Numero_Comprobante As Long, ByVal Desde_Numero_Compra As Long, ByVal Hasta_Numero_Compra As Long, ByVal Desde_Fecha_Grabacion As String, ByVal Hasta_Fecha_Grabacion As String, ByVal Nulo As Integer) As DataSet

        ' Limpiamos el dataset
        ds.Dispose()
        ds = New DataSet()

        ' Cargamos el XSD
        ds.ReadXml(Direccion)

        ' Declaramos un auxiliar para recorrer las tablas
        Dim Reg As System.Data.DataRow

        ' Me conecto con la base
        ser = New BD.ABD
        cnn = ser.Abrir()

        Try

            sql = ""
            ' The company code is placed once in the T-SQL variable @EMPRE and reused by the main
            ' filter and each subquery. DEBITO, CREDITO and NRO fall back to 0 through ISNULL when
            ' the account or entry is missing for this company. A purchase without a matching
            ' supplier or voucher type is excluded by the join conditions.
            sql = " DECLARE @EMPRE AS NUMERIC(9)" & _
                  "	      SET @EMPRE = " & EmpCodigo & _
                  "	      SELECT COM.NUMCOMPROBANTE, COM.CODCOMPROBANTE, RTRIM(COMPRO.DESCOMPROBANTE) AS DESCOMPROBANTE, " & _
                  "     COM.FECCOMPROBANTE, COM.CODCONCOMPRA, COM.NUMCOMPRA, " & _
                  " 				       (RTRIM(PRO.APELLIDO) + ' ' + RTRIM(PRO.NOMBRE)) AS PROVEEDOR, PRO.RUC, " & _
                  " 		       COM.IMPORTEGRABADA AS GRAVADAS, COM.IMPORTEIVA AS IMPUESTOS, COM.IMPORTEEXENTA AS EXENTAS, " & _
                  "  (COM.IMPORTEGRABADA + COM.IMPORTEIVA + COM.IMPORTEEXENTA) AS TOTAL," & _
                  "			       ISNULL((SELECT PLA.NUMPLANCUENTA FROM PLANCUENTAS PLA WHERE PLA.CODPLANCUENTA = COM.CUENTAD AND PLA.CODEMPRESA = @EMPRE),0) AS DEBITO," & _
                  "	      ISNULL((SELECT PLA.NUMPLANCUENTA FROM PLANCUENTAS PLA WHERE PLA.CODPLANCUENTA = COM.CUENTAH AND PLA.CODEMPRESA = @EMPRE),0) AS CREDITO," & _
                  "	      ISNULL((SELECT A.NUMASIENTO FROM ASIENTOS A WHERE A.CODEMPRESA = @EMPRE AND A.CODASIENTO = COM.CODASIENTO)              ,0) AS NRO" & _
                  "		      FROM CONCOMPRAS COM, PROVEEDOR PRO, TIPOCOMPROBANTE COMPRO				" & _
                  "       WHERE COM.CODEMPRESA = @EMPRE AND PRO.CODPROVEEDOR = COM.CODPROVEEDOR			" & _
                  "       AND COM.CODCOMPROBANTE = COMPRO.CODCOMPROBANTE					      "

            ' Posted, unposted or all purchases, as in the other reports.
            Select Case Nulo
                Case 1
                    sql = sql & " AND COM.CODASIENTO IS NOT NULL "
                Case 2
                    sql = sql & " AND COM.CODASIENTO IS NULL "
            End Select

            ' Holds only the date parameters; the number ranges below are concatenated into the
            ' SQL as numbers.
            Dim Parametros As New List(Of SqlParameter)

            ' A range filter applies only when both ends are given: an empty string on either
            ' side, or 0 on either side for the number ranges, skips that filter entirely.
            ' Supplying no pair at all lists every purchase of the company.
            If Desde_Fecha_Comprobante <> "" And Hasta_Fecha_Comprobante <> "" Then
                Dim Auxiliar_Desde As String = Desde_Fecha_Comprobante & " 00:00:00.000"
                Dim Auxiliar_Hasta As String = Hasta_Fecha_Comprobante & " 23:59:59.997"
                sql = sql & " AND COM.FECCOMPROBANTE BETWEEN @DesdeFechaComprobante AND @HastaFechaComprobante " & _
                  "     "
                Parametros.Add(New SqlParameter("@DesdeFechaComprobante", Auxiliar_Desde))
                Parametros.Add(New SqlParameter("@HastaFechaComprobante", Auxiliar_Hasta))
            End If

            ' Because 0 means not supplied, a range whose lower end is 0 cannot be requested; it
            ' is ignored as a whole.
            If Desde_Numero_Comprobante <> 0 And Hasta_Numero_Comprobante <> 0 Then
                sql = sql & " AND COM.NUMCOMPROBANTE BETWEEN " & Desde_Numero_Comprobante & " " & _
                          " AND " & Hasta_Numero_Comprobante & ""
            End If

            ' Filters on the internal purchase number NUMCOMPRA, separate from the supplier's
            ' voucher number NUMCOMPROBANTE above.
            If Desde_Numero_Compra <> 0 And Hasta_Numero_Compra <> 0 Then
                sql = sql & " AND COM.NUMCOMPRA      BETWEEN " & Desde_Numero_Compra & " " & _
                         "AND " & Hasta_Numero_Compra & "   "
            End If

            ' Recording-date range on FECGRA, padded to whole days the same way as the
            ' voucher-date range.
            If Desde_Fecha_Grabacion <> "" And Hasta_Fecha_Grabacion <> "" Then
                Dim Auxiliar_Desde As String = Desde_Fecha_Grabacion & " 00:00:00.000"
                Dim Auxiliar_Hasta As String = Hasta_Fecha_Grabacion & " 23:59:59.997"
                sql = sql & "  AND COM.FECGRA         BETWEEN @DesdeFechaGrabacion AND @HastaFechaGrabacion"
                Parametros.Add(New SqlParameter("@DesdeFechaGrabacion", Auxiliar_Desde))
                Parametros.Add(New SqlParameter("@HastaFechaGrabacion", Auxiliar_Hasta))
            End If

            ' Sorting by date, then voucher type, then number groups vouchers of the same day by
            ' type.
            sql = sql & " ORDER BY COM.FECCOMPROBANTE, COM.CODCOMPROBANTE,  COM.NUMCOMPROBANTE  "

            ' Instanciamos nuestro comando pasando los parametros
            cmd = New SqlCommand(sql, cnn)
            ' When no date filter was applied the list is empty and the command runs without
            ' parameters.
            cmd.Parameters.AddRange(Parametros.ToArray())

            'Creamos nuestro SqlDataReader, y ejecutamos nuestro comando
            dar = cmd.ExecuteReader()

            ' Declaro un auxildiar de fecha
            Dim Auxfecha As DateTime

            ' Comenzamos a leer los datos recibidos por el SqlDataReader.
            Do While dar.Read
                Reg = ds.Tables("Detalle").NewRow()
                Auxfecha = dar("FECCOMPROBANTE")
                ' Numero10 and Campo10 hold the two-digit month and the month name of the voucher
                ' date, e.g. "03" and the culture's name for March.
                Reg("Numero10") = Format(Auxfecha, "MM")
                Reg("Campo10") = Format(Auxfecha, "MMMM")
                Reg("Numero11") = dar("CODCOMPROBANTE")
                Reg("Campo11") = dar("DESCOMPROBANTE")
                Reg("Campo1") = dar("NUMCOMPROBANTE")
                Reg("Campo2") = dar("FECCOMPROBANTE")
                Reg("Campo3") = dar("PROVEEDOR")
                Reg("Campo4") = dar("RUC")
                Reg("Campo5") = dar("NUMCOMPRA")
                Reg("Numero1") = dar("GRAVADAS")
                Reg("Numero2") = dar("IMPUESTOS")
                Reg("Numero3") = dar("EXENTAS")
                ' Numero4 and Numero5 hold the account numbers (not amounts) found for the debit
                ' and credit accounts, or 0 when none matched this company.
                Reg("Numero4") = dar("DEBITO")
                Reg("Numero5") = dar("CREDITO")
                ' The accounting entry number, or 0 for a purchase not yet posted.
                Reg("Numero6") = dar("NRO")
                ds.Tables("Detalle").Rows.Add(Reg)
            Loop

            ' Creamos un auxiliar y lo definimos como un Row
            Reg = ds.Tables("Cabecera").NewRow()

            ' The header repeats the same both-ends test as the query, so a filter appears in the
            ' header exactly when it was applied; unused Campo fields stay empty.
            If Desde_Fecha_Comprobante <> "" And Hasta_Fecha_Comprobante <> "" Then
                ' Le asignamos los valores
                Reg("Campo1") = "Desde Fecha " & Desde_Fecha_Comprobante
                Reg("Campo2") = "Hasta Fecha " & Hasta_Fecha_Comprobante
            End If

            If Desde_Numero_Comprobante <> 0 And Hasta_Numero_Comprobante <> 0 Then
                Reg("Campo3") = "Desde Nº Comprobante " & Desde_Numero_Comprobante
                Reg("Campo4") = "Hasta Nº Comprobante " & Hasta_Numero_Comprobante
            End If

            If Desde_Numero_Compra <> 0 And Hasta_Numero_Compra <> 0 Then
                Reg("Campo5") = "Desde Nº Compra " & Desde_Numero_Compra
                Reg("Campo6") = "Hasta Nº Compra " & Hasta_Numero_Compra
            End If

            If Desde_Fecha_Grabacion <> "" And Hasta_Fecha_Grabacion <> "" Then
                Reg("Campo7") = "Desde Fecha de Grabación " & Desde_Fecha_Grabacion
                Reg("Campo8") = "Hasta Fecha de Grabación " & Hasta_Fecha_Grabacion
            End If

            ' One header row is added even when the query returned no rows.
            ds.Tables("Cabecera").Rows.Add(Reg)
            dar.Close()

        Catch
            Throw
        Finally
            ser.Cerrar(cnn)
        End Try

        Return ds
    End Function

#Region "Cuentas"

    ''' <summary>
    ''' Returns an open reader over the postable accounts of a company whose padded account number
    ''' lies between Desde and Hasta. Desde and Hasta are padded to 13 characters, zeros on the
    ''' lower bound and nines on the upper, so a partial account prefix selects the whole branch
    ''' beneath it. The caller must read and close the returned reader; the connection opened here
    ''' is not closed by this method.
    ''' </summary>
    Public Function Cuentas( _
      ByVal EmpCodigo As Long, _
      ByVal Desde As String, _
      ByVal Hasta As String _
    ) As SqlDataReader

        ' Abrimos la conexion
        cnn = ser.Abrir()

        ' The padded bounds are sent as parameters so the comparison against the padded account
        ' strings is textual.
        Dim Auxiliardesde, Auxiliarhasta, Consulta As String

        Auxiliardesde = Desde
        Auxiliarhasta = Hasta

        ' The loop runs from the current length to 12, adding one character per pass, so any input
        ' of 12 characters or fewer ends with 13. A Desde of "1" becomes "1" followed by twelve
        ' zeros. Input of 13 characters is left as it is, since the loop does not run.
        If Len(Auxiliardesde) < 14 Then
            For i = Len(Auxiliardesde) To 12
                Auxiliardesde = Auxiliardesde & "0"
            Next i
        End If

        ' The upper bound is padded with nines so every account under the prefix is included: a
        ' Hasta of "1" becomes "1" followed by twelve nines.
        If Len(Auxiliarhasta) < 14 Then
            For i = Len(Auxiliarhasta) To 12
                Auxiliarhasta = Auxiliarhasta & "9"
            Next i
        End If

        ' Account numbers of length 1, 3, 5, 7 or 10 are padded with zeros to 13 characters so
        ' they sort and compare level by level. For example, "110" becomes "110" followed by ten
        ' zeros. Any other length matches no CASE branch and yields NULL, so such an account fails
        ' both range comparisons and is not returned. The padded value is also returned as Cuenta
        ' and used for the ordering.
        Consulta = " DECLARE @TransporteDebe decimal(13,5), @TransporteHaber decimal(13,5), " & _
              "   @Inicio datetime, @Fin datetime,  " & _
              " @TransporteSaldoDebe decimal(13,5), @Desde datetime, @Hasta datetime, @TransporteSaldoHaber decimal(13,5),  " & _
              " @CuentaDesde varchar(25), @CuentaHasta varchar(25), @Empre  numeric(9)  " & _
              " set @Empre 		= " & EmpCodigo & _
              "	 set @CuentaDesde	= @ParamDesde  " & _
              "	 set @CuentaHasta	= @ParamHasta  " & _
              "	      " & _
              " /*Todas las cuentas asentables de mi Plan de Cuentas*/  " & _
              " select c.codplancuenta, c.numplancuenta, rtrim(c.desplancuenta) as Desplancuenta, " & _
              " c.NivelCuenta,  " & _
              " (select case len(ppp.numplancuenta)" & _
              " when 1 then cast(ppp.numplancuenta as varchar(18)) + '000000000000'" & _
              " when 3 then cast(ppp.numplancuenta as varchar(18)) + '0000000000'" & _
              " when 5 then cast(ppp.numplancuenta as varchar(18)) + '00000000'" & _
              " when 7 then cast(ppp.numplancuenta as varchar(18)) + '000000'" & _
              " when 10 then cast(ppp.numplancuenta as varchar(18)) + '000'" & _
              " end as Cuenta from plancuentas ppp where ppp.codempresa = @Empre and ppp.codplancuenta = c.codplancuenta) as " & _
              " Cuenta  " & _
              " from plancuentas c where c.codempresa = @Empre " & _
              "						    and (select case len(p.numplancuenta)" & _
              " when 1 then cast(p.numplancuenta as varchar(18)) + '000000000000'" & _
              " when 3 then cast(p.numplancuenta as varchar(18)) + '0000000000'" & _
              " when 5 then cast(p.numplancuenta as varchar(18)) + '00000000'" & _
              " when 7 then cast(p.numplancuenta as varchar(18)) + '000000'" & _
              " when 10 then cast(p.numplancuenta as varchar(18)) + '000'" & _
              " end as Cuenta from plancuentas p where p.codempresa = @Empre and p.codplancuenta = c.codplancuenta ) >= @CuentaDesde  " & _
              " and (select case len(p.numplancuenta)" & _
              " when 1 then cast(p.numplancuenta as varchar(18)) + '000000000000'" & _
              " when 3 then cast(p.numplancuenta as varchar(18)) + '0000000000'" & _
              " when 5 then cast(p.numplancuenta as varchar(18)) + '00000000'" & _
              " when 7 then cast(p.numplancuenta as varchar(18)) + '000000'" & _
              " when 10 then cast(p.numplancuenta as varchar(18)) + '000'" & _
              " end as Cuenta from plancuentas p where p.codempresa = @Empre and p.codplancuenta = c.codplancuenta ) <= @CuentaHasta  " & _
              " Order by Cuenta "

        ' Instanciamos nuestro comando pasando los parametros
        cmd = New SqlCommand(Consulta, cnn)
        ' @ParamDesde and @ParamHasta are copied into the batch variables @CuentaDesde and
        ' @CuentaHasta, declared as varchar(25), which the range comparisons use.
        cmd.Parameters.AddWithValue("@ParamDesde", Auxiliardesde)
        cmd.Parameters.AddWithValue("@ParamHasta", Auxiliarhasta)

        'Creamos nuestro SqlDataReader, y ejecutamos nuestro comando
        dar = cmd.ExecuteReader()

        ' The reader is returned unread and still open on the shared cnn, so no other command
        ' should use that connection until the caller has closed it.
        Return dar
    End Function

#End Region

End Class
