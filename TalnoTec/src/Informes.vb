Imports BD
Imports System.Data.SqlClient
''' <summary>
''' Produces the DataSets behind the accounting and control reports. Each report function reads a
''' layout from the XML file at Direccion and runs one SQL query, usually filtered by company code.
''' It copies every result row into the generic CampoN and NumeroN columns of the "Detalle" table
''' and adds a single "Cabecera" row with the header values the caller passed. Cuentas instead
''' returns an open reader over the chart of accounts. Connection, command, reader and SQL text live
''' in shared fields that every call overwrites, so calls on one instance must run one after
''' another. Company codes and Long ranges are joined into the SQL text, most dates travel as
''' parameters, and the caller's condiciones text is appended as given.
''' </summary>
Public Class Informes
    ''' <summary>
    ''' SQL text under construction. Each method resets it and appends clauses to it, so its value
    ''' only means something during the call that built it.
    ''' </summary>
    Private sql As String
    ''' <summary>
    ''' Reader for the query currently running. Each method assigns it and closes it when done,
    ''' except Cuentas, which hands it to the caller still open.
    ''' </summary>
    Private dar As SqlDataReader
    Private dar2 As SqlDataReader
    Private dar3 As SqlDataReader
    ''' <summary>
    ''' Hands out connections through Abrir and releases them through Cerrar. InfLibroCompra,
    ''' InfLibroVenta and InfLibroCompraControl replace it with a new instance before opening.
    ''' </summary>
    Private ser As New ABD
    ''' <summary>
    ''' Connection every report uses. Each method reassigns it from ser.Abrir at its start, so a
    ''' reader still open from an earlier call is left on a connection this field no longer refers
    ''' to.
    ''' </summary>
    Private cnn As New SqlConnection
    ''' <summary>
    ''' Passed to ser.Cerrar after cnn in the Finally blocks of most control reports.
    ''' </summary>
    Private cnn2 As New SqlConnection()
    Private cnn3 As New SqlConnection()
    Private Funcion As New Global.Funcion.Funcion
    ''' <summary>
    ''' Command for the current query. Each method replaces it with a new SqlCommand before
    ''' executing.
    ''' </summary>
    Private cmd As SqlCommand
    Private cmd2 As SqlCommand
    Private cmd3 As SqlCommand
    ''' <summary>
    ''' DataSet shared by InfControlDeAsientos, InfLibroDiario, the two sub-journal methods and the
    ''' three purchase/sale book methods. Each of these calls Dispose on the previous instance and
    ''' creates a new one, so the object a caller received from one of them is disposed by the next
    ''' such call. The other methods declare a local ds that hides this field.
    ''' </summary>
    Private ds As New DataSet
    Private dr As SqlDataReader
    Private sentFuncion As New Global.Funcion.Cadenas
    Private sentfuncion1 As New Global.Funcion.Funcion
    Private drow As DataRow
    Private OrdenCuenta As String
    Private OrdenNro As Long
    Private detalle As New DataTable()
    Private Acumular As New DataTable()
#If False Then ' Repetidas: se compilan las copias de Informes.PlanDeCuentasYDiarios.vb y Informes.LibrosCompraVenta.vb
    ''' <summary>
    ''' Copies every row of EMPRESA into Detalle: code, names, tax number, description, address and
    ''' phone. It then writes a header whose Numero1 is the number of rows copied.
    ''' </summary>
    Function InfEmpresa(ByVal Direccion As String, ByVal EmpCodigo As Long, ByVal EmpDescripcion As String, ByVal SucCodigo As Long, ByVal SucDescripcion As String) As DataSet
        Dim ds As New DataSet
        ' The XML must define "Detalle" and "Cabecera" with the columns written below. A bad path
        ' or file throws here, before any Try, straight to the caller.
        ds.ReadXml(Direccion)
        cnn = ser.Abrir
        sql = ""
        ' No company filter, so every company in the table is listed. RTRIM strips trailing blanks
        ' from the text columns before they reach the report.
        sql = "SELECT CODEMPRESA, RTRIM(NOMFANTASIA) AS NOMFANTASIA, RTRIM(NOMCONTRIBUYENTE) AS NOMCONTRIBUYENTE, RTRIM(RUCCONTRIBUYENTE) AS RUCCONTRIBUYENTE, " & _
            " RTRIM(DESEMPRESA) AS DESEMPRESA, RTRIM(DIRECCION) AS DIRECCION, RTRIM(TELEFONO) AS TELEFONO FROM EMPRESA"
        Try
            cmd = New SqlCommand(sql, cnn)
            ' The outer Try has only an empty Finally, so a failure in building or executing the
            ' command reaches the caller.
            dar = cmd.ExecuteReader()
            Try
                Dim dr As DataRow
                ' Counts copied rows for the header. With three companies the header's Numero1 is
                ' 3; with none it is 0.
                Dim fila As Long = 0
                While dar.Read
                    dr = ds.Tables("Detalle").NewRow
                    dr.Item("Campo1") = dar("CODEMPRESA")
                    dr.Item("Campo2") = dar("NOMFANTASIA")
                    dr.Item("Campo3") = dar("NOMCONTRIBUYENTE")
                    dr.Item("Campo4") = dar("RUCCONTRIBUYENTE")
                    dr.Item("Campo5") = dar("DESEMPRESA")
                    dr.Item("Campo6") = dar("DIRECCION")
                    dr.Item("Campo7") = dar("TELEFONO")
                    ds.Tables("Detalle").Rows.Add(dr)
                    fila = fila + 1
                End While
                ' The header is added after the loop so it can carry the final count. If a detail
                ' row throws, the empty Catch skips past this block and no header row is added.
                dr = ds.Tables("Cabecera").NewRow()
                dr.Item("Campo1") = EmpDescripcion
                dr.Item("Numero1") = fila
                ds.Tables("Cabecera").Rows.Add(dr)
            Catch
            Finally
                ' The inner Try is entered only after ExecuteReader succeeded, so dar is always
                ' set when this runs.
                dar.Close()
                ser.Cerrar(cnn)
                ser.Cerrar(cnn)
            End Try
        Finally
        End Try
        Return ds
    End Function
    ''' <summary>
    ''' Lists one company's chart of accounts in account order and writes a single header row. Each
    ''' description is then indented by its level so the hierarchy shows in a flat list. Tables are
    ''' reached by position, so the XML must define the header table first (index 0) and the detail
    ''' table second (index 1).
    ''' </summary>
    Function InfPlanDeCuentas(ByVal Direccion As String, ByVal EmpCodigo As Long, ByVal EmpDescripcion As String, ByVal SucCodigo As Long, ByVal SucDescripcion As String) As DataSet
        Dim ds As New DataSet()
        ds.ReadXml(Direccion)
        Dim i As Long = 0
        Dim dr As DataRow
        'cabecera            
        Do
            dr = ds.Tables(0).NewRow
            dr.Item("EmpCodigo") = EmpCodigo
            dr.Item("EmpDescripcion") = EmpDescripcion
            dr.Item("SucCodigo") = SucCodigo
            dr.Item("SucDescripcion") = SucDescripcion
            ds.Tables(0).Rows.Add(dr)
            i = i + 1
        Loop Until i > 0
        Dim w As Integer
        Dim p As Long = 0
        cnn = ser.Abrir
        sql = ""
        ' Cuenta pads each number with zeros so that ordering the text keeps parents before
        ' children. For example, "1" becomes "1000000000000" and "101" becomes "1010000000000", so
        ' "101" sorts after "1" and before "102…". Lengths 1, 3, 5 and 7 are padded to 13
        ' characters and length 10 is kept as it is. Any other length gets NULL from the CASE,
        ' since it has no ELSE, and SQL Server sorts NULLs first.
        sql = "select codplancuenta, numplancuenta, case len(numplancuenta) " & _
              "when 1 then cast(numplancuenta as varchar(18)) + '000000000000' " & _
              "when 3 then cast(numplancuenta as varchar(18)) + '0000000000' " & _
              "when 5 then cast(numplancuenta as varchar(18)) + '00000000' " & _
              "when 7 then cast(numplancuenta as varchar(18)) + '000000' " & _
              "when 10 then cast(numplancuenta as varchar(18)) + '' " & _
              "end as Cuenta, " & _
              "'    ' + cast(nivelcuenta as varchar(1)) as NivelCuenta, " & _
              "rtrim(desplancuenta) as desplancuenta, " & _
              "case tipocuenta when 1 then '   Sí' else '   No' end as Orden, " & _
              " case asentable when 1 then '      Sí' else '      No' end as Imputable from plancuentas where codempresa = " & EmpCodigo & " order by Cuenta"
        Try
            cmd = New SqlCommand(sql, cnn)
            dar = cmd.ExecuteReader()
            Try

                ''detail
                p = 0
                While dar.Read
                    dr = ds.Tables(1).NewRow
                    ' CodCuenta gets the stored number, not the padded Cuenta; the padded value
                    ' serves only the ORDER BY.
                    dr.Item("CodCuenta") = dar("NumPlanCuenta")
                    dr.Item("DesCuenta") = dar("DesPlanCuenta")
                    ' Orden and Imputable arrive as ready "Sí"/"No" text with leading blanks for
                    ' alignment. A value of 1 gives "Sí"; any other value, including NULL, falls
                    ' to the ELSE and gives "No".
                    dr.Item("Orden") = dar("Orden")
                    dr.Item("Imputable") = dar("Imputable")
                    ' Nivel holds the level as text with four leading blanks, for example "    3".
                    ' The Select Case further down compares this text with numbers.
                    dr.Item("Nivel") = dar("NivelCuenta")
                    ds.Tables(1).Rows.Add(dr)
                    p = p + 1
                End While
            Catch
            Finally
                dar.Close()
                ser.Cerrar(cnn)
                ser.Cerrar(cnn)
            End Try
        Finally
        End Try
        w = 0
        For w = 0 To ds.Tables(1).Rows.Count - 1

            ' Indents after all rows are loaded: level 2 gets 3 leading spaces, 3 gets 7, 4 gets
            ' 11 and 5 gets 15. Level 1 and any value outside 2–5 stay unchanged. The match relies
            ' on the padded level text converting to a number.
            Select Case ds.Tables(1).Rows(w).Item("Nivel")
                Case 2
                    ds.Tables(1).Rows(w).Item("DesCuenta") = "   " & ds.Tables(1).Rows(w).Item("DesCuenta")
                Case 3
                    ds.Tables(1).Rows(w).Item("DesCuenta") = "       " & ds.Tables(1).Rows(w).Item("DesCuenta")
                Case 4
                    ds.Tables(1).Rows(w).Item("DesCuenta") = "           " & ds.Tables(1).Rows(w).Item("DesCuenta")
                Case 5
                    ds.Tables(1).Rows(w).Item("DesCuenta") = "               " & ds.Tables(1).Rows(w).Item("DesCuenta")
            End Select

        Next w
        ' Returned even when reading failed, because the inner Catch is empty. The caller then
        ' gets the header row and whatever detail rows were added.
        Return ds
    End Function
    ''' <summary>
    ''' Same layout as InfPlanDeCuentas, but reads the template chart in planes for model
    ''' Codigo_de_Modelo instead of a company's plancuentas.
    ''' </summary>
    Function InfPlanDeCuentasModelo(ByVal Direccion As String, ByVal EmpCodigo As Long, ByVal EmpDescripcion As String, ByVal SucCodigo As Long, ByVal SucDescripcion As String, ByVal Codigo_de_Modelo As Long, ByVal Descripcion_Modelo As String) As DataSet
        Dim ds As New DataSet()
        ds.ReadXml(Direccion)
        Dim i As Long = 0
        Dim dr As DataRow
        'cabecera            
        Do
            dr = ds.Tables(0).NewRow
            ' The header's EmpCodigo and EmpDescripcion columns carry the model's code and
            ' description rather than the company's.
            dr.Item("EmpCodigo") = Codigo_de_Modelo
            dr.Item("EmpDescripcion") = Descripcion_Modelo
            dr.Item("SucCodigo") = SucCodigo
            dr.Item("SucDescripcion") = SucDescripcion
            ds.Tables(0).Rows.Add(dr)

            i = i + 1
        Loop Until i > 0
        Dim w As Integer
        Dim p As Long = 0
        cnn = ser.Abrir
        sql = ""
        ' The model columns are aliased to the plancuentas names, so the copy loop reads the same
        ' field names as InfPlanDeCuentas. The reader finds them regardless of letter case.
        ' Padding and ordering follow the same rule: lengths 1, 3, 5 and 7 become 13 characters
        ' and length 10 is kept.
        sql = "select codplancuentamod as codplancuenta, numplancuentamod as numplancuenta, " & _
            " case len(numplancuentamod) " & _
            "when 1 then cast(numplancuentamod as varchar(18)) + '000000000000' " & _
              "when 3 then cast(numplancuentamod as varchar(18)) + '0000000000' " & _
              "when 5 then cast(numplancuentamod as varchar(18)) + '00000000' " & _
              "when 7 then cast(numplancuentamod as varchar(18)) + '000000' " & _
              "when 10 then cast(numplancuentamod as varchar(18)) + '' " & _
              "end as Cuenta, " & _
              " '    ' + cast(nivelcuentamod as varchar(1)) as NivelCuenta, " & _
              "rtrim(desplancuentamod) as desplancuenta, " & _
              " case tipocuentamod when 1 then '   Sí' else '   No' end as Orden,  " & _
              " case asentablemod when 1 then '      Sí' else '      No' end as Imputable from planes " & _
              " where codmodelo = " & Codigo_de_Modelo & "  order by Cuenta "
        Try
            cmd = New SqlCommand(sql, cnn)
            dar = cmd.ExecuteReader()
            Try

                ''detail
                p = 0
                While dar.Read
                    dr = ds.Tables(1).NewRow
                    dr.Item("CodCuenta") = dar("NumPlanCuenta")
                    dr.Item("DesCuenta") = dar("DesPlanCuenta")
                    dr.Item("Orden") = dar("Orden")
                    dr.Item("Imputable") = dar("Imputable")
                    dr.Item("Nivel") = dar("NivelCuenta")
                    ds.Tables(1).Rows.Add(dr)
                    p = p + 1
                End While
            Catch
            Finally
                dar.Close()
                ser.Cerrar(cnn)
                ser.Cerrar(cnn)
            End Try
        Finally
        End Try
        w = 0
        For w = 0 To ds.Tables(1).Rows.Count - 1

            ' Indentation by level as for the company chart: the deeper the level, the longer the
            ' run of leading spaces.
            Select Case ds.Tables(1).Rows(w).Item("Nivel")
                Case 2
                    ds.Tables(1).Rows(w).Item("DesCuenta") = "   " & ds.Tables(1).Rows(w).Item("DesCuenta")
                Case 3
                    ds.Tables(1).Rows(w).Item("DesCuenta") = "       " & ds.Tables(1).Rows(w).Item("DesCuenta")
                Case 4
                    ds.Tables(1).Rows(w).Item("DesCuenta") = "           " & ds.Tables(1).Rows(w).Item("DesCuenta")
                Case 5
                    ds.Tables(1).Rows(w).Item("DesCuenta") = "               " & ds.Tables(1).Rows(w).Item("DesCuenta")
            End Select

        Next w
        ' The DataSet is local to this call, so later calls do not dispose it.
        Return ds
    End Function
    ''' <summary>
    ''' Lists journal-entry lines for one company: date, entry number, line, account, comment, debit
    ''' and credit. Criterio 1 filters by an entry-number range plus a date window, 2 by entry date
    ''' and 3 by recording date (fecgra). Rows are ordered by date, entry number and line.
    ''' </summary>
    Function InfControlDeAsientos(ByVal Direccion As String, ByVal EmpCodigo As Long, ByVal EmpDescripcion As String, ByVal SucCodigo As Long, ByVal SucDescripcion As String, ByVal Criterio As Short, ByVal Desde As String, ByVal Hasta As String, Optional ByVal Desde_Fecha As String = "", Optional Hasta_Fecha As String = "") As DataSet
        ' Disposes whatever DataSet the field held, which is the object the previous field-based
        ' call returned, and starts a fresh one from the XML.
        ds.Dispose()
        ds = New DataSet
        ds.ReadXml(Direccion)
        Dim i As Long = 0
        Dim dr As DataRow
        'cabecera            
        Do
            dr = ds.Tables("Cabecera").NewRow
            dr.Item("EmpCodigo") = EmpCodigo
            dr.Item("EmpDescripcion") = EmpDescripcion
            dr.Item("SucCodigo") = SucCodigo
            dr.Item("SucDescripcion") = SucDescripcion
            ' Header label for the criterion. A Criterio outside 1–3 leaves the label empty and
            ' adds no range filter to the query.
            Select Case Criterio
                Case 1
                    dr.Item("Criterio") = "Nro. de Asiento"
                Case 2
                    dr.Item("Criterio") = "Fecha de Asiento"
                Case 3
                    dr.Item("Criterio") = "Fecha de Grabación"
            End Select
            dr.Item("Desde") = Desde
            dr.Item("Hasta") = Hasta

            ds.Tables("Cabecera").Rows.Add(dr)
            i = i + 1
        Loop Until i > 0
        Dim j As Long = 0
        cnn = ser.Abrir
        sql = ""
        ' Comma joins link detail lines to accounts and entries through the WHERE clause, so a
        ' line whose account or entry is missing is not listed. The company filter applies to the
        ' entry.
        sql = "select asie.fechaasiento, d.codasiento, " & _
                "asie.numasiento, d.coddetasiento, p.numplancuenta, " & _
                "rtrim(p.desplancuenta) as desplancuenta, rtrim(d.comentario) as comentario, d.imported, " & _
                "d.importeh from detasiento d, plancuentas p, asientos asie where p.codplancuenta = d.codplancuenta and d.codasiento = asie.codasiento " & _
                " and asie.codempresa = " & EmpCodigo & " "
        Select Case Criterio
            Case 1 '( nro asiento)
                ' Criterio 1 compares numasiento with the same @Desde/@Hasta strings the header
                ' shows. It also needs Desde_Fecha and Hasta_Fecha for the date window; criteria 2
                ' and 3 never look at those two.
                sql = sql + "  and asie.numasiento >= @Desde and asie.numasiento <= @Hasta "
                sql = sql + "  and asie.fechaasiento >= @Desde_Fecha and asie.fechaasiento <= @Hasta_Fecha "
            Case 2 '(fecha de asiento)
                ' Desde and Hasta are sent as given, so they must already be text that SQL Server
                ' converts to the column's type.
                sql = sql + "  and asie.fechaasiento >= @Desde and asie.fechaasiento <= @Hasta "
            Case 3 '(fecha de grabacion)
                sql = sql + "  and asie.fecgra >= @Desde and asie.fecgra <= @Hasta "
        End Select
        sql = sql + "  order by  asie.fechaasiento, asie.numasiento, d.coddetasiento "
        Try
            cmd = New SqlCommand(sql, cnn)
            ' All four parameters are added whatever the criterion; SqlClient accepts parameters
            ' the text never mentions. If(x, "") keeps a Nothing argument from reaching
            ' AddWithValue as a null value.
            cmd.Parameters.AddWithValue("@Desde", If(Desde, ""))
            cmd.Parameters.AddWithValue("@Hasta", If(Hasta, ""))
            cmd.Parameters.AddWithValue("@Desde_Fecha", If(Desde_Fecha, ""))
            cmd.Parameters.AddWithValue("@Hasta_Fecha", If(Hasta_Fecha, ""))
            dar = cmd.ExecuteReader()
            Try
                j = 0
                ' One Detalle row per reader row. Debito and Haber are copied unchanged, so any
                ' totals are left to the report layout.
                While dar.Read
                    dr = ds.Tables("Detalle").NewRow
                    dr.Item("Fecha") = dar("fechaasiento")
                    dr.Item("NroAsiento") = dar("numasiento")
                    dr.Item("Linea") = dar("coddetasiento")
                    dr.Item("Codigo") = dar("numplancuenta")
                    dr.Item("Descripcion") = dar("desplancuenta")
                    dr.Item("DetalleAsiento") = dar("comentario")
                    dr.Item("Debito") = dar("imported")
                    dr.Item("Haber") = dar("importeh")
                    ds.Tables("Detalle").Rows.Add(dr)
                    j = j + 1
                End While
            Catch
            Finally
                dar.Close()
                ser.Cerrar(cnn)
                ser.Cerrar(cnn)
            End Try
        Finally
        End Try

        ' Because this is the shared field, the object returned here is disposed by the next
        ' field-based call.
        Return ds
    End Function
    ''' <summary>
    ''' Same journal listing as InfControlDeAsientos, except that the date criteria use BETWEEN with
    ''' whole-day bounds: Desde gets " 00:00:00.000" and Hasta " 23:59:59.000" appended before being
    ''' sent.
    ''' </summary>
    Function InfLibroDiario(ByVal Direccion As String, ByVal EmpCodigo As Long, ByVal EmpDescripcion As String, ByVal SucCodigo As Long, ByVal SucDescripcion As String, ByVal Criterio As Short, ByVal Desde As String, ByVal Hasta As String, Optional ByVal Desde_Fecha As String = "", Optional Hasta_Fecha As String = "") As DataSet
        ds.Dispose()
        ds = New DataSet
        ds.ReadXml(Direccion)
        Dim i As Long = 0
        Dim dr As DataRow
        'cabecera            
        Do
            dr = ds.Tables("Cabecera").NewRow
            dr.Item("EmpCodigo") = EmpCodigo
            dr.Item("EmpDescripcion") = EmpDescripcion
            dr.Item("SucCodigo") = SucCodigo
            dr.Item("SucDescripcion") = SucDescripcion
            Select Case Criterio
                Case 1
                    dr.Item("Criterio") = "Nro. de Asiento"
                Case 2
                    dr.Item("Criterio") = "Fecha de Asiento"
                Case 3
                    dr.Item("Criterio") = "Fecha de Grabación"
            End Select
            ' The header keeps the dates as typed, because these assignments run before the time
            ' suffixes are appended further down.
            dr.Item("Desde") = Desde
            dr.Item("Hasta") = Hasta

            ds.Tables("Cabecera").Rows.Add(dr)
            i = i + 1
        Loop Until i > 0
        Dim j As Long = 0
        cnn = ser.Abrir
        sql = ""
        sql = "select asie.fechaasiento, d.codasiento, " & _
                "asie.numasiento, d.coddetasiento, p.numplancuenta, " & _
                "rtrim(p.desplancuenta) as desplancuenta, rtrim(d.comentario) as comentario, d.imported, " & _
                "d.importeh from detasiento d, plancuentas p, asientos asie where p.codplancuenta = d.codplancuenta and d.codasiento = asie.codasiento " & _
                " and asie.codempresa = " & EmpCodigo & " "
        Select Case Criterio
            Case 1 '( nro asiento)
                sql = sql + "  and asie.numasiento >= @Desde and asie.numasiento <= @Hasta "
                ' In criterion 1 the date window is sent exactly as received, with no time suffix.
                sql = sql + "  and asie.fechaasiento BETWEEN @Desde_Fecha and  @Hasta_Fecha "
            Case 2 '(fecha de asiento)
                ' With the suffixes, a Desde and Hasta of the same day select entries stamped from
                ' midnight up to 23:59:59 of that day.
                Desde = Desde + " 00:00:00.000"
                Hasta = Hasta + " 23:59:59.000"
                sql = sql + "  and asie.fechaasiento BETWEEN @Desde and  @Hasta "
            Case 3 '(fecha de grabacion)
                Desde = Desde + " 00:00:00.000"
                Hasta = Hasta + " 23:59:59.000"
                sql = sql + "  and asie.fecgra BETWEEN @Desde and  @Hasta "
        End Select
        sql = sql + "  order by  asie.fechaasiento, asie.numasiento, d.coddetasiento "
        Try
            cmd = New SqlCommand(sql, cnn)
            ' Parameters hold the suffixed values for criteria 2 and 3, since these lines run
            ' after the Select Case that changed Desde and Hasta.
            cmd.Parameters.AddWithValue("@Desde", If(Desde, ""))
            cmd.Parameters.AddWithValue("@Hasta", If(Hasta, ""))
            cmd.Parameters.AddWithValue("@Desde_Fecha", If(Desde_Fecha, ""))
            cmd.Parameters.AddWithValue("@Hasta_Fecha", If(Hasta_Fecha, ""))
            dar = cmd.ExecuteReader()
            Try
                j = 0
                ' The copy loop maps columns exactly as in InfControlDeAsientos, so both reports
                ' can share one detail layout.
                While dar.Read
                    dr = ds.Tables("Detalle").NewRow
                    dr.Item("Fecha") = dar("fechaasiento")
                    dr.Item("NroAsiento") = dar("numasiento")
                    dr.Item("Linea") = dar("coddetasiento")
                    dr.Item("Codigo") = dar("numplancuenta")
                    dr.Item("Descripcion") = dar("desplancuenta")
                    dr.Item("DetalleAsiento") = dar("comentario")
                    dr.Item("Debito") = dar("imported")
                    dr.Item("Haber") = dar("importeh")
                    ds.Tables("Detalle").Rows.Add(dr)
                    j = j + 1
                End While
            Catch
            Finally
                dar.Close()
                ser.Cerrar(cnn)
                ser.Cerrar(cnn)
            End Try
        Finally
        End Try

        Return ds
    End Function
    ''' <summary>
    ''' Turns each purchase posting (CONCOMPRAS) into a three-line entry. Criterio picks the filter:
    ''' 1 number range plus voucher-date range, 2 voucher date, 3 recording date, 4 provider. Nulo 1
    ''' keeps postings already linked to an entry, 2 keeps unlinked ones, and any other value keeps
    ''' both. Ordenar 0 sorts by date then number, 1 by number then date, and any other value adds
    ''' no ORDER BY.
    ''' </summary>
    Function InfSubDiarioCompra(ByVal Direccion As String, ByVal EmpCodigo As Long, ByVal EmpDescripcion As String, ByVal SucCodigo As Long, ByVal SucDescripcion As String, ByVal Criterio As Short, ByVal Desde_Numero As Long, ByVal Hasta_Numero As Long, ByVal Desde_Fecha_Grabacion As String, ByVal Hasta_Fecha_Grabacion As String, ByVal Desde_Fecha_Comprobante As String, ByVal Hasta_Fecha_Comprobante As String, ByVal Codigo_De_Proveedor As Long, ByVal Nulo As Integer, ByVal Ordenar As Integer) As DataSet

        ds.Dispose()
        ds = New DataSet
        ds.ReadXml(Direccion)
        Dim i As Long = 0
        Dim dr As DataRow
        'cabecera            
        Do
            dr = ds.Tables("Cabecera").NewRow
            dr.Item("EmpCodigo") = EmpCodigo
            dr.Item("EmpDescripcion") = EmpDescripcion
            dr.Item("SucCodigo") = SucCodigo
            dr.Item("SucDescripcion") = SucDescripcion
            ' The header shows the range that belongs to the criterion. Criterion 4 leaves
            ' Criterio, Desde and Hasta empty.
            Select Case Criterio
                Case 1
                    dr.Item("Criterio") = "Nro. de Compra"
                    dr.Item("Desde") = Desde_Numero
                    dr.Item("Hasta") = Hasta_Numero
                Case 2
                    dr.Item("Criterio") = "Fecha de Compra"
                    dr.Item("Desde") = Desde_Fecha_Comprobante
                    dr.Item("Hasta") = Hasta_Fecha_Comprobante
                Case 3
                    dr.Item("Criterio") = "Fecha de Grabación"
                    dr.Item("Desde") = Desde_Fecha_Grabacion
                    dr.Item("Hasta") = Hasta_Fecha_Grabacion
            End Select
            ds.Tables("Cabecera").Rows.Add(dr)
            i = i + 1
        Loop Until i > 0
        Dim j As Long = 0
        cnn = ser.Abrir
        sql = ""
        ' Correlated subqueries fetch the number and name of the three accounts a posting
        ' references, giving NULL when the account is missing. IMPORTED is exempt plus taxable
        ' base, and IMPORTEH adds the IVA, so each entry balances. Example: exenta 100, base 1000
        ' and IVA 100 give debits of 1100 and 100 against a credit of 1200.
        sql = " SELECT COM.NUMCOMPROBANTE, COM.FECCOMPROBANTE, COM.CODCONCOMPRA, COM.NUMCOMPRA, " & _
                "   COM.CUENTAD, RTRIM((SELECT PLA.NUMPLANCUENTA FROM PLANCUENTAS PLA WHERE PLA.CODPLANCUENTA = COM.CUENTAD)) AS NUMPLANCUENTAD, " & _
                "RTRIM((SELECT PLA.DESPLANCUENTA FROM PLANCUENTAS PLA WHERE PLA.CODPLANCUENTA = COM.CUENTAD)) AS DESPLANCUENTAD, " & _
                "  (COM.IMPORTEEXENTA  + COM.IMPORTEBASEIMPO) AS IMPORTED, " & _
                " RTRIM(COM.COMENTARIOD) AS COMENTARIOD,  " & _
                " COM.CUENTAI, RTRIM((SELECT PLA.NUMPLANCUENTA FROM PLANCUENTAS PLA WHERE PLA.CODPLANCUENTA = COM.CUENTAI)) AS NUMPLANCUENTAI, " & _
                "RTRIM((SELECT PLA.DESPLANCUENTA FROM PLANCUENTAS PLA WHERE PLA.CODPLANCUENTA = COM.CUENTAI)) AS DESPLANCUENTAI, " & _
                "  COM.IMPORTEIVA,  " & _
                " COM.CUENTAH, RTRIM((SELECT PLA.NUMPLANCUENTA FROM PLANCUENTAS PLA WHERE PLA.CODPLANCUENTA = COM.CUENTAH)) AS NUMPLANCUENTAH, " & _
                "RTRIM((SELECT PLA.DESPLANCUENTA FROM PLANCUENTAS PLA WHERE PLA.CODPLANCUENTA = COM.CUENTAH)) AS DESPLANCUENTAH, " & _
                "  (COM.IMPORTEEXENTA + COM.IMPORTEBASEIMPO + COM.IMPORTEIVA) AS IMPORTEH, RTRIM(COM.COMENTARIOH) AS COMENTARIOH  " & _
                " FROM CONCOMPRAS COM   WHERE COM.CODEMPRESA = " & EmpCodigo & "   "
        Select Case Criterio
            Case 1 '( Por rango de nro de Compra)
                ' The Long bounds are written into the text as digits. Criterion 1 also adds the
                ' voucher-date BETWEEN, so both dates are needed for rows to match.
                sql = sql + " " & _
                            " AND COM.NUMCOMPRA BETWEEN " & Desde_Numero & " AND " & Hasta_Numero & " "

                ' The suffixes are appended before the parameters are added further down. The
                ' parameters therefore carry whole-day bounds, while the header row filled earlier
                ' keeps the bare dates.
                Desde_Fecha_Comprobante = Desde_Fecha_Comprobante & " 00:00:00.000"
                Hasta_Fecha_Comprobante = Hasta_Fecha_Comprobante & " 23:59:59.000"
                sql = sql + " AND COM.FECCOMPROBANTE BETWEEN @Desde_Fecha_Comprobante AND @Hasta_Fecha_Comprobante " & _
                            " "
            Case 2 '(Por fecha de Compra)
                Desde_Fecha_Comprobante = Desde_Fecha_Comprobante & " 00:00:00.000"
                Hasta_Fecha_Comprobante = Hasta_Fecha_Comprobante & " 23:59:59.000"
                sql = sql + " AND COM.FECCOMPROBANTE BETWEEN @Desde_Fecha_Comprobante AND @Hasta_Fecha_Comprobante " & _
                            " "
            Case 3 '(Por fecha de Grabacion)
                Desde_Fecha_Grabacion = Desde_Fecha_Grabacion & " 00:00:00.000"
                Hasta_Fecha_Grabacion = Hasta_Fecha_Grabacion & " 23:59:59.000"
                sql = sql + "  and COM.FECGRA between @Desde_Fecha_Grabacion and @Hasta_Fecha_Grabacion "
            ' Provider filter alone: no date window applies in this criterion.
            Case 4 '(Por Proveedor)
                sql = sql + "  AND COM.CODPROVEEDOR =  " & Codigo_De_Proveedor & "" & ""
        End Select
        ' Nulo tests whether the posting already points to a journal entry.
        Select Case Nulo
            Case 1
                sql = sql + " AND COM.CODASIENTO IS NOT NULL "
            Case 2
                sql = sql + " AND COM.CODASIENTO IS NULL "
        End Select
        ' Any Ordenar other than 0 or 1 leaves the rows in whatever order the server returns them.
        Select Case Ordenar
            Case 0 '( Por Fecha )
                sql = sql + " ORDER BY COM.FECCOMPROBANTE, COM.NUMCOMPRA "
            Case 1 '( Por Nro comprobante )
                sql = sql + " ORDER BY COM.NUMCOMPRA, COM.FECCOMPROBANTE "
        End Select
        Try
            cmd = New SqlCommand(sql, cnn)
            ' Every date parameter is supplied; the ones the chosen criterion does not reference
            ' are simply ignored.
            cmd.Parameters.AddWithValue("@Desde_Fecha_Comprobante", If(Desde_Fecha_Comprobante, ""))
            cmd.Parameters.AddWithValue("@Hasta_Fecha_Comprobante", If(Hasta_Fecha_Comprobante, ""))
            cmd.Parameters.AddWithValue("@Desde_Fecha_Grabacion", If(Desde_Fecha_Grabacion, ""))
            cmd.Parameters.AddWithValue("@Hasta_Fecha_Grabacion", If(Hasta_Fecha_Grabacion, ""))
            dar = cmd.ExecuteReader()
            Try
                j = 0
                While dar.Read
                    j = j + 1
                    ' First line: debit to CUENTAD for IMPORTED, credit 0. NroAsiento carries the
                    ' purchase number.
                    dr = ds.Tables("Detalle").NewRow
                    dr.Item("Fecha") = dar("FECCOMPROBANTE")
                    dr.Item("NroAsiento") = dar("NUMCOMPRA")
                    dr.Item("Linea") = j
                    dr.Item("Codigo") = dar("numplancuentad")
                    dr.Item("Descripcion") = dar("desplancuentad")
                    dr.Item("DetalleAsiento") = dar("comentariod")
                    dr.Item("Debito") = dar("imported")
                    dr.Item("Haber") = 0
                    ds.Tables("Detalle").Rows.Add(dr)
                    j = j + 1

                    ' Second line: debit to the IVA account CUENTAI for IMPORTEIVA. It reuses the
                    ' debit comment COMENTARIOD.
                    dr = ds.Tables("Detalle").NewRow()
                    dr.Item("Fecha") = dar("FECCOMPROBANTE")
                    dr.Item("NroAsiento") = dar("NUMCOMPRA")
                    dr.Item("Linea") = j
                    dr.Item("Codigo") = dar("numplancuentai")
                    dr.Item("Descripcion") = dar("desplancuentai")
                    dr.Item("DetalleAsiento") = dar("comentariod")
                    dr.Item("Debito") = dar("importeiva")
                    dr.Item("Haber") = 0
                    ds.Tables("Detalle").Rows.Add(dr)
                    j = j + 1

                    ' Third line: credit to CUENTAH for IMPORTEH, which equals the two debits
                    ' above, with COMENTARIOH as its comment.
                    dr = ds.Tables("Detalle").NewRow()
                    dr.Item("Fecha") = dar("FECCOMPROBANTE")
                    dr.Item("NroAsiento") = dar("NUMCOMPRA")
                    dr.Item("Linea") = j
                    dr.Item("Codigo") = dar("numplancuentah")
                    dr.Item("Descripcion") = dar("desplancuentah")
                    dr.Item("DetalleAsiento") = dar("comentarioh")
                    dr.Item("Debito") = 0
                    dr.Item("Haber") = dar("importeh")

                    ds.Tables("Detalle").Rows.Add(dr)
                End While
            Catch
            Finally
                dar.Close()
                ser.Cerrar(cnn)
                ser.Cerrar(cnn)
            End Try
        Finally
        End Try
        Return ds
    End Function
    ''' <summary>
    ''' Sales counterpart of InfSubDiarioCompra. It reads CONVENTAS, and criterion 4 filters by
    ''' client. Each posting becomes a three-line entry, with NroAsiento holding the sale number.
    ''' </summary>
    Function InfSubDiarioVenta(ByVal Direccion As String, ByVal EmpCodigo As Long, ByVal EmpDescripcion As String, ByVal SucCodigo As Long, ByVal SucDescripcion As String, ByVal Criterio As Short, ByVal Desde_Numero As Long, ByVal Hasta_Numero As Long, ByVal Desde_Fecha_Grabacion As String, ByVal Hasta_Fecha_Grabacion As String, ByVal Desde_Fecha_Comprobante As String, ByVal Hasta_Fecha_Comprobante As String, ByVal Codigo_De_Cliente As Long, ByVal Nulo As Integer, ByVal Ordenar As Integer) As DataSet

        ds.Dispose()
        ds = New DataSet
        ds.ReadXml(Direccion)
        Dim i As Long = 0
        Dim dr As DataRow
        'cabecera            
        Do
            dr = ds.Tables("Cabecera").NewRow
            dr.Item("EmpCodigo") = EmpCodigo
            dr.Item("EmpDescripcion") = EmpDescripcion
            dr.Item("SucCodigo") = SucCodigo
            dr.Item("SucDescripcion") = SucDescripcion
            ' Header labels name the sale criteria. As with purchases, criterion 4 leaves the
            ' range fields empty.
            Select Case Criterio
                Case 1
                    dr.Item("Criterio") = "Nro. de Venta"
                    dr.Item("Desde") = Desde_Numero
                    dr.Item("Hasta") = Hasta_Numero
                Case 2
                    dr.Item("Criterio") = "Fecha de Venta"
                    dr.Item("Desde") = Desde_Fecha_Comprobante
                    dr.Item("Hasta") = Hasta_Fecha_Comprobante
                Case 3
                    dr.Item("Criterio") = "Fecha de Grabación"

                    dr.Item("Desde") = Desde_Fecha_Grabacion
                    dr.Item("Hasta") = Hasta_Fecha_Grabacion
            End Select
            ds.Tables("Cabecera").Rows.Add(dr)
            i = i + 1
        Loop Until i > 0
        Dim j As Long = 0
        cnn = ser.Abrir
        sql = ""
        ' Same account lookups and amounts as the purchase query: IMPORTED is exempt plus taxable
        ' base, and IMPORTEH adds the IVA so the three lines balance.
        sql = " SELECT COM.NUMCOMPROBANTE, COM.FECCOMPROBANTE, COM.CODCONVENTAS, COM.NUMVENTA, " & _
                "   COM.CUENTAD, RTRIM((SELECT PLA.NUMPLANCUENTA FROM PLANCUENTAS PLA WHERE PLA.CODPLANCUENTA = COM.CUENTAD)) AS NUMPLANCUENTAD, " & _
                "RTRIM((SELECT PLA.DESPLANCUENTA FROM PLANCUENTAS PLA WHERE PLA.CODPLANCUENTA = COM.CUENTAD)) AS DESPLANCUENTAD, " & _
                "  (COM.IMPORTEEXENTA  + COM.IMPORTEBASEIMPO) AS IMPORTED, " & _
                " RTRIM(COM.COMENTARIOD) AS COMENTARIOD,  " & _
                " COM.CUENTAI, RTRIM((SELECT PLA.NUMPLANCUENTA FROM PLANCUENTAS PLA WHERE PLA.CODPLANCUENTA = COM.CUENTAI)) AS NUMPLANCUENTAI, " & _
                "RTRIM((SELECT PLA.DESPLANCUENTA FROM PLANCUENTAS PLA WHERE PLA.CODPLANCUENTA = COM.CUENTAI)) AS DESPLANCUENTAI, " & _
                "  COM.IMPORTEIVA,  " & _
                " COM.CUENTAH, RTRIM((SELECT PLA.NUMPLANCUENTA FROM PLANCUENTAS PLA WHERE PLA.CODPLANCUENTA = COM.CUENTAH)) AS NUMPLANCUENTAH, " & _
                "RTRIM((SELECT PLA.DESPLANCUENTA FROM PLANCUENTAS PLA WHERE PLA.CODPLANCUENTA = COM.CUENTAH)) AS DESPLANCUENTAH, " & _
                "  (COM.IMPORTEEXENTA + COM.IMPORTEBASEIMPO + COM.IMPORTEIVA) AS IMPORTEH, RTRIM(COM.COMENTARIOH) AS COMENTARIOH  " & _
                " FROM CONVENTAS COM   WHERE COM.CODEMPRESA = " & EmpCodigo & "   "
        ' Criterion 1 combines the sale-number range with the voucher-date window; criteria 2 and
        ' 3 use dates alone.
        Select Case Criterio
            Case 1 '( Por rango de nro de Venta)
                sql = sql + " " & _
                            " AND COM.NUMVENTA BETWEEN " & Desde_Numero & " AND " & Hasta_Numero & " "

                ' The whole-day suffixes go onto the parameter values only; the header above
                ' already holds the plain dates.
                Desde_Fecha_Comprobante = Desde_Fecha_Comprobante & " 00:00:00.000"
                Hasta_Fecha_Comprobante = Hasta_Fecha_Comprobante & " 23:59:59.000"

                sql = sql + " AND COM.FECCOMPROBANTE BETWEEN @Desde_Fecha_Comprobante AND @Hasta_Fecha_Comprobante " & _
                            " "
            Case 2 '(Por Fecha de Venta)
                Desde_Fecha_Comprobante = Desde_Fecha_Comprobante & " 00:00:00.000"
                Hasta_Fecha_Comprobante = Hasta_Fecha_Comprobante & " 23:59:59.000"
                sql = sql + " AND COM.FECCOMPROBANTE BETWEEN @Desde_Fecha_Comprobante AND @Hasta_Fecha_Comprobante " & _
                             " "
            Case 3 '(Por fecha de Grabacion)
                Desde_Fecha_Grabacion = Desde_Fecha_Grabacion & " 00:00:00.000"
                Hasta_Fecha_Grabacion = Hasta_Fecha_Grabacion & " 23:59:59.000"
                sql = sql + "  and COM.FECGRA between @Desde_Fecha_Grabacion and @Hasta_Fecha_Grabacion "
            ' The client filter uses the Long code written into the text and applies no date
            ' window.
            Case 4 '(Por Cliente)
                sql = sql + "  AND COM.CODCLIENTE =  " & Codigo_De_Cliente & "" & ""
        End Select
        Select Case Nulo
            Case 1
                sql = sql + " AND COM.CODASIENTO IS NOT NULL "
            Case 2
                sql = sql + " AND COM.CODASIENTO IS NULL "
        End Select
        Select Case Ordenar
            Case 0 '( Por Fecha )
                sql = sql + " ORDER BY COM.FECCOMPROBANTE, COM.NUMVENTA "
            Case 1 '( Por Nro comprobante )
                sql = sql + " ORDER BY COM.NUMVENTA, COM.FECCOMPROBANTE "

        End Select
        Try
            cmd = New SqlCommand(sql, cnn)
            cmd.Parameters.AddWithValue("@Desde_Fecha_Comprobante", If(Desde_Fecha_Comprobante, ""))
            cmd.Parameters.AddWithValue("@Hasta_Fecha_Comprobante", If(Hasta_Fecha_Comprobante, ""))
            cmd.Parameters.AddWithValue("@Desde_Fecha_Grabacion", If(Desde_Fecha_Grabacion, ""))
            cmd.Parameters.AddWithValue("@Hasta_Fecha_Grabacion", If(Hasta_Fecha_Grabacion, ""))
            dar = cmd.ExecuteReader()
            Try
                j = 0
                ' j numbering continues across sales exactly as in the purchase sub-journal: 1–3
                ' for the first sale, 4–6 for the next.
                While dar.Read
                    j = j + 1
                    dr = ds.Tables("Detalle").NewRow
                    dr.Item("Fecha") = dar("FECCOMPROBANTE")
                    dr.Item("NroAsiento") = dar("NUMVENTA")
                    dr.Item("Linea") = j
                    dr.Item("Codigo") = dar("numplancuentad")
                    dr.Item("Descripcion") = dar("desplancuentad")
                    dr.Item("DetalleAsiento") = dar("comentariod")
                    dr.Item("Debito") = dar("imported")
                    dr.Item("Haber") = 0
                    ds.Tables("Detalle").Rows.Add(dr)
                    j = j + 1

                    ' Second line debits the IVA account and repeats COMENTARIOD, as in the
                    ' purchase version.
                    dr = ds.Tables("Detalle").NewRow()
                    dr.Item("Fecha") = dar("FECCOMPROBANTE")
                    dr.Item("NroAsiento") = dar("NUMVENTA")
                    dr.Item("Linea") = j
                    dr.Item("Codigo") = dar("numplancuentai")
                    dr.Item("Descripcion") = dar("desplancuentai")
                    dr.Item("DetalleAsiento") = dar("comentariod")
                    dr.Item("Debito") = dar("importeiva")
                    dr.Item("Haber") = 0
                    ds.Tables("Detalle").Rows.Add(dr)
                    j = j + 1

                    ' Closing credit line for the full amount, so debits and credits of each sale
                    ' sum to the same value.
                    dr = ds.Tables("Detalle").NewRow()
                    dr.Item("Fecha") = dar("FECCOMPROBANTE")
                    dr.Item("NroAsiento") = dar("NUMVENTA")
                    dr.Item("Linea") = j
                    dr.Item("Codigo") = dar("numplancuentah")
                    dr.Item("Descripcion") = dar("desplancuentah")
                    dr.Item("DetalleAsiento") = dar("comentarioh")
                    dr.Item("Debito") = 0
                    dr.Item("Haber") = dar("importeh")

                    ds.Tables("Detalle").Rows.Add(dr)
                End While
            Catch
            Finally
                dar.Close()
                ser.Cerrar(cnn)
                ser.Cerrar(cnn)
            End Try
        Finally
        End Try
        Return ds
    End Function
    ''' <summary>
    ''' Purchase book for a voucher-date range. Each CONCOMPRAS posting joined to its provider
    ''' becomes one Detalle row with taxed, IVA and exempt amounts and their TOTAL, plus the month
    ''' name, year and month number. The header repeats EmpDescripcion in Campo1 and Campo2.
    ''' </summary>
    Function InfLibroCompra(ByVal Direccion As String, ByVal EmpCodigo As Long, ByVal EmpDescripcion As String, ByVal SucCodigo As Long, ByVal SucDescripcion As String, ByVal Fecha_Desde As String, ByVal Fecha_Hasta As String, ByVal Nulo As Integer) As DataSet
        ds.Dispose()
        ds = New DataSet()
        ds.ReadXml(Direccion)
        ' A new ABD instance replaces the shared field before the connection is opened.
        ser = New ABD()
        cnn = ser.Abrir
        Try
            ' " 23:59:59.997" is the last instant SQL Server's datetime type can hold before
            ' midnight, since its precision steps to .997 and then to the next day. BETWEEN
            ' therefore takes in the whole end day.
            Fecha_Desde = Fecha_Desde + " 00:00:00.000"
            Fecha_Hasta = Fecha_Hasta + " 23:59:59.997"

            sql = ""
            ' The provider join sits in the WHERE clause, so a posting whose provider row is
            ' missing is left out. TOTAL is IMPORTEGRABADA + IMPORTEIVA + IMPORTEEXENTA.
            sql = " SELECT COM.NUMCOMPROBANTE, COM.FECCOMPROBANTE, COM.CODCONCOMPRA, COM.NUMCOMPRA, " & _
                    "   (RTRIM(PRO.APELLIDO) + ' ' + RTRIM(PRO.NOMBRE)) AS PROVEEDOR, PRO.RUC, " & _
                    "   COM.IMPORTEGRABADA  AS GRAVADAS, COM.IMPORTEIVA  AS IMPUESTOS, COM.IMPORTEEXENTA  AS EXENTAS,   " & _
                    "(COM.IMPORTEGRABADA + COM.IMPORTEIVA + COM.IMPORTEEXENTA) AS TOTAL " & _
                    " FROM CONCOMPRAS COM, PROVEEDOR PRO   WHERE COM.CODEMPRESA = " & EmpCodigo & "  AND PRO.CODPROVEEDOR = COM.CODPROVEEDOR "

            ' Nulo 1 keeps postings linked to an entry, 2 unlinked ones, and any other value both.
            Select Case Nulo
                Case 1
                    sql = sql + " AND COM.CODASIENTO IS NOT NULL "
                Case 2
                    sql = sql + " AND COM.CODASIENTO IS NULL "
            End Select
            ' The date window and the ORDER BY are appended together, so they come after the Nulo
            ' filter in the text.
            sql = sql + " AND COM.FECCOMPROBANTE BETWEEN @Fecha_Desde AND @Fecha_Hasta  ORDER BY COM.FECCOMPROBANTE, COM.NUMCOMPROBANTE "
            cmd = New SqlCommand(sql, cnn)
            cmd.Parameters.AddWithValue("@Fecha_Desde", Fecha_Desde)
            cmd.Parameters.AddWithValue("@Fecha_Hasta", Fecha_Hasta)
            ' The whole body is in one Try with an empty Catch. On any error the DataSet is
            ' returned as far as it was filled, without a header row.
            dar = cmd.ExecuteReader()

            Dim dr As DataRow
            While dar.Read
                dr = ds.Tables("Detalle").NewRow
                dr.Item("Campo1") = dar("NUMCOMPRA")
                dr.Item("Campo2") = dar("NUMCOMPROBANTE")
                dr.Item("Campo3") = dar("FECCOMPROBANTE")
                ' FECHA feeds three derived fields: Campo6 gets the month's full name in the
                ' current culture, Campo7 the four-digit year, and Numero5 the two-digit month,
                ' for example "03" for a third-month voucher.
                Dim FECHA As Date = CDate(dar("FECCOMPROBANTE"))
                dr.Item("Campo4") = dar("PROVEEDOR")
                dr.Item("Campo5") = dar("RUC")
                dr.Item("Campo6") = Format(FECHA, "MMMM")
                dr.Item("Campo7") = Format(FECHA, "yyyy")
                dr.Item("Numero1") = dar("GRAVADAS")
                dr.Item("Numero2") = dar("IMPUESTOS")
                dr.Item("Numero3") = dar("EXENTAS")
                dr.Item("Numero4") = dar("TOTAL")
                dr.Item("Numero5") = Format(FECHA, "MM")
                ds.Tables("Detalle").Rows.Add(dr)
            End While
            ' The header is added after the loop, so a failure during reading also skips it.
            dr = ds.Tables("Cabecera").NewRow()
            dr.Item("Campo1") = EmpDescripcion
            dr.Item("Campo2") = EmpDescripcion
            ds.Tables("Cabecera").Rows.Add(dr)
        Catch
        End Try
        ' The returned object is the shared field, which the next field-based call disposes.
        Return ds
    End Function
    ''' <summary>
    ''' Sales book, built like InfLibroCompra but joined to CLIENTES. It also carries the ticket
    ''' range of each sale.
    ''' </summary>
    Function InfLibroVenta(ByVal Direccion As String, ByVal EmpCodigo As Long, ByVal EmpDescripcion As String, ByVal SucCodigo As Long, ByVal SucDescripcion As String, ByVal Fecha_Desde As String, ByVal Fecha_Hasta As String, ByVal Nulo As Integer) As DataSet
        ds.Dispose()
        ds = New DataSet()
        ds.ReadXml(Direccion)
        ser = New ABD()
        cnn = ser.Abrir
        Try
            ' Whole-day bounds as in the purchase book: midnight of the start date through the
            ' last datetime instant of the end date.
            Fecha_Desde = Fecha_Desde + " 00:00:00.000"
            Fecha_Hasta = Fecha_Hasta + " 23:59:59.997"
            sql = ""
            ' The client join in the WHERE clause drops sales whose client row is missing. RUC is
            ' trimmed here, unlike in the purchase book.
            sql = " SELECT COM.NUMCOMPROBANTE, COM.FECCOMPROBANTE, COM.CODCONVENTAS, COM.NUMVENTA, " & _
                    "   COM.DESDETICKET, COM.HASTATICKET, (RTRIM(CLI.APELLIDO) + ' ' + RTRIM(CLI.NOMBRE)) AS CLIENTES, RTRIM(CLI.RUC) AS RUC, " & _
                    "   COM.IMPORTEGRABADA  AS GRAVADAS, COM.IMPORTEIVA  AS IMPUESTOS, COM.IMPORTEEXENTA  AS EXENTAS,   " & _
                    "(COM.IMPORTEGRABADA + COM.IMPORTEIVA + COM.IMPORTEEXENTA) AS TOTAL " & _
                    " FROM CONVENTAS COM, CLIENTES CLI   WHERE COM.CODEMPRESA = " & EmpCodigo & "  AND CLI.CODCLIENTE = COM.CODCLIENTE "

            Select Case Nulo
                Case 1
                    sql = sql + " AND COM.CODASIENTO IS NOT NULL "
                Case 2
                    sql = sql + " AND COM.CODASIENTO IS NULL "
            End Select
            sql = sql + " AND COM.FECCOMPROBANTE BETWEEN @Fecha_Desde AND @Fecha_Hasta  ORDER BY COM.FECCOMPROBANTE, COM.NUMCOMPROBANTE "
            cmd = New SqlCommand(sql, cnn)
            cmd.Parameters.AddWithValue("@Fecha_Desde", Fecha_Desde)
            cmd.Parameters.AddWithValue("@Fecha_Hasta", Fecha_Hasta)
            dar = cmd.ExecuteReader()

            Dim dr As DataRow
            While dar.Read
                dr = ds.Tables("Detalle").NewRow
                dr.Item("Campo1") = dar("NUMVENTA")
                dr.Item("Campo2") = dar("NUMCOMPROBANTE")
                dr.Item("Campo3") = dar("FECCOMPROBANTE")
                Dim FECHA As Date = CDate(dar("FECCOMPROBANTE"))
                dr.Item("Campo4") = dar("CLIENTES")
                dr.Item("Campo5") = dar("RUC")
                dr.Item("Campo6") = Format(FECHA, "MMMM")
                dr.Item("Campo7") = Format(FECHA, "yyyy")
                ' DESDETICKET and HASTATICKET go to Campo8 and Campo9 as stored.
                dr.Item("Campo8") = dar("DESDETICKET")
                dr.Item("Campo9") = dar("HASTATICKET")
                dr.Item("Numero1") = dar("GRAVADAS")
                dr.Item("Numero2") = dar("IMPUESTOS")
                dr.Item("Numero3") = dar("EXENTAS")
                dr.Item("Numero4") = dar("TOTAL")
                dr.Item("Numero5") = Format(FECHA, "MM")
                ds.Tables("Detalle").Rows.Add(dr)
            End While
            dr = ds.Tables("Cabecera").NewRow()
            dr.Item("Campo1") = EmpDescripcion
            dr.Item("Campo2") = EmpDescripcion
            ds.Tables("Cabecera").Rows.Add(dr)
        Catch
        End Try
        Return ds
    End Function
    ''' <summary>
    ''' Purchase control list with optional filters. Each range pair applies only when both ends are
    ''' given, meaning non-empty dates and non-zero numbers. The header records only the ranges that
    ''' were applied. Every row also shows the debit and credit account numbers and the linked entry
    ''' number.
    ''' </summary>
    Function InfLibroCompraControl(ByVal Direccion As String, ByVal EmpCodigo As Long, ByVal EmpDescripcion As String, ByVal SucCodigo As Long, ByVal SucDescripcion As String, ByVal Desde_Fecha_Comprobante As String, ByVal Hasta_Fecha_Comprobante As String, ByVal Desde_Numero_Comprobante As Long, ByVal Hasta_Numero_Comprobante As Long, ByVal Desde_Numero_Compra As Long, ByVal Hasta_Numero_Compra As Long, ByVal Desde_Fecha_Grabacion As String, ByVal Hasta_Fecha_Grabacion As String, ByVal Nulo As Integer) As DataSet
        ds.Dispose()
        ds = New DataSet()
        ds.ReadXml(Direccion)
        ser = New ABD()
        cnn = ser.Abrir
        Try
            sql = ""
            ' @EMPRE is declared and set once in the batch, so the subqueries and the main WHERE
            ' share one company value. The vbTab characters are layout inside the SQL text only.
            sql = " DECLARE @EMPRE AS NUMERIC(9)" & vbTab & "      SET @EMPRE = " & EmpCodigo & vbTab & "      " & _
            "SELECT COM.NUMCOMPROBANTE, COM.CODCOMPROBANTE, RTRIM(COMPRO.DESCOMPROBANTE) AS DESCOMPROBANTE, " & _
                    "     COM.FECCOMPROBANTE, COM.CODCONCOMPRA, COM.NUMCOMPRA, " & _
                    " " & vbTab & vbTab & vbTab & vbTab & "       (RTRIM(PRO.APELLIDO) + ' ' + RTRIM(PRO.NOMBRE)) AS PROVEEDOR, PRO.RUC, " & _
                    " " & vbTab & vbTab & "       COM.IMPORTEGRABADA AS GRAVADAS, COM.IMPORTEIVA AS IMPUESTOS, COM.IMPORTEEXENTA AS EXENTAS,  " & _
                    " (COM.IMPORTEGRABADA + COM.IMPORTEIVA + COM.IMPORTEEXENTA) AS TOTAL," & _
                    vbTab & vbTab & vbTab & "       ISNULL((SELECT PLA.NUMPLANCUENTA FROM PLANCUENTAS PLA WHERE PLA.CODPLANCUENTA = COM.CUENTAD AND PLA.CODEMPRESA = @EMPRE),0) AS DEBITO," & _
                    vbTab & "      ISNULL((SELECT PLA.NUMPLANCUENTA FROM PLANCUENTAS PLA WHERE PLA.CODPLANCUENTA = COM.CUENTAH AND PLA.CODEMPRESA = @EMPRE),0) AS CREDITO," & _
                    vbTab & "      ISNULL((SELECT A.NUMASIENTO FROM ASIENTOS A WHERE A.CODEMPRESA = @EMPRE AND A.CODASIENTO = COM.CODASIENTO) " & _
                    "             ,0) AS NRO" & _
                    vbTab & vbTab & "      FROM CONCOMPRAS COM, PROVEEDOR PRO, TIPOCOMPROBANTE COMPRO" & _
                    vbTab & vbTab & vbTab & vbTab & "       WHERE COM.CODEMPRESA = @EMPRE AND PRO.CODPROVEEDOR = COM.CODPROVEEDOR" & _
                    vbTab & vbTab & vbTab & "       AND COM.CODCOMPROBANTE = COMPRO.CODCOMPROBANTE" & _
                    vbTab & vbTab & vbTab & vbTab & vbTab & "      "
            ' Nulo works as in the purchase book: 1 linked to an entry, 2 unlinked, anything else
            ' both.
            Select Case Nulo
                Case 1
                    sql = sql + " AND COM.CODASIENTO IS NOT NULL "
                Case 2
                    sql = sql + " AND COM.CODASIENTO IS NULL "
            End Select
            ' And evaluates both sides; if only one date is given, no voucher-date filter is
            ' added.
            If Desde_Fecha_Comprobante <> "" And Hasta_Fecha_Comprobante <> "" Then
                sql = sql + " AND COM.FECCOMPROBANTE BETWEEN @Desde_Fecha AND @Hasta_Fecha      "
            End If
            ' A zero on either end turns the voucher-number filter off, so 0 cannot serve as a
            ' range end.
            If Desde_Numero_Comprobante <> 0 And Hasta_Numero_Comprobante <> 0 Then _
                sql = sql + " AND COM.NUMCOMPROBANTE BETWEEN " & Desde_Numero_Comprobante & "  AND " & Hasta_Numero_Comprobante & ""
            ' Purchase-number range, under the same both-non-zero rule as the voucher numbers.
            If Desde_Numero_Compra <> 0 And Hasta_Numero_Compra <> 0 Then _
                sql = sql + " AND COM.NUMCOMPRA      BETWEEN " & Desde_Numero_Compra & " AND " & Hasta_Numero_Compra & "   "
            ' Recording-date range, added only when both dates are non-empty.
            If Desde_Fecha_Grabacion <> "" And Hasta_Fecha_Grabacion <> "" Then
                sql = sql + "  AND COM.FECGRA         BETWEEN @Desde_Grabacion AND @Hasta_Grabacion"
            End If
            sql = sql + " ORDER BY COM.FECCOMPROBANTE, COM.CODCOMPROBANTE, " & _
            " COM.NUMCOMPROBANTE  "
            cmd = New SqlCommand(sql, cnn)
            ' The time suffixes are added to the parameter values only. All four parameters are
            ' sent even when their filters were not added.
            cmd.Parameters.AddWithValue("@Desde_Fecha", Desde_Fecha_Comprobante & " 00:00:00.000")
            cmd.Parameters.AddWithValue("@Hasta_Fecha", Hasta_Fecha_Comprobante & " 23:59:59.997")
            cmd.Parameters.AddWithValue("@Desde_Grabacion", Desde_Fecha_Grabacion & " 00:00:00.000")
            cmd.Parameters.AddWithValue("@Hasta_Grabacion", Hasta_Fecha_Grabacion & " 23:59:59.997")
            dar = cmd.ExecuteReader()

            Dim dr As DataRow
            Dim FECHA As Date
            While dar.Read
                dr = ds.Tables("Detalle").NewRow
                ' Numero10/Campo10 get the month number and name, and Numero11/Campo11 the voucher
                ' type code and description.
                FECHA = CDate(dar("FECCOMPROBANTE"))
                dr.Item("Numero10") = Format(FECHA, "MM")
                dr.Item("Campo10") = Format(FECHA, "MMMM")
                dr.Item("Numero11") = dar("CODCOMPROBANTE")
                dr.Item("Campo11") = dar("DESCOMPROBANTE")
                dr.Item("Campo1") = dar("NUMCOMPROBANTE")
                dr.Item("Campo2") = dar("FECCOMPROBANTE")
                dr.Item("Campo3") = dar("PROVEEDOR")
                dr.Item("Campo4") = dar("RUC")
                dr.Item("Campo5") = dar("NUMCOMPRA")
                dr.Item("Numero1") = dar("GRAVADAS")
                dr.Item("Numero2") = dar("IMPUESTOS")
                dr.Item("Numero3") = dar("EXENTAS")
                ' DEBITO, CREDITO and NRO come through ISNULL(..., 0), so a posting with no
                ' matching account or entry shows 0.
                dr.Item("Numero4") = dar("DEBITO")
                dr.Item("Numero5") = dar("CREDITO")
                dr.Item("Numero6") = dar("NRO")
                ds.Tables("Detalle").Rows.Add(dr)
            End While
            ' Header lines are written only for the filters that were applied, and each uses the
            ' values as the caller typed them.
            dr = ds.Tables("Cabecera").NewRow()
            If Desde_Fecha_Comprobante <> "" And Hasta_Fecha_Comprobante <> "" Then
                dr.Item("Campo1") = "Desde Fecha " & Desde_Fecha_Comprobante
                dr.Item("Campo2") = "Hasta Fecha " & Hasta_Fecha_Comprobante
            End If
            If Desde_Numero_Comprobante <> 0 And Hasta_Numero_Comprobante <> 0 Then
                dr.Item("Campo3") = "Desde Nº Comprobante " & Desde_Numero_Comprobante
                dr.Item("Campo4") = "Hasta Nº Comprobante " & Hasta_Numero_Comprobante
            End If
            If Desde_Numero_Compra <> 0 And Hasta_Numero_Compra <> 0 Then
                dr.Item("Campo5") = "Desde Nº Compra " & Desde_Numero_Compra
                dr.Item("Campo6") = "Hasta Nº Compra " & Hasta_Numero_Compra
            End If
            If Desde_Fecha_Grabacion <> "" And Hasta_Fecha_Grabacion <> "" Then
                dr.Item("Campo7") = "Desde Fecha de Grabación " & Desde_Fecha_Grabacion
                dr.Item("Campo8") = "Hasta Fecha de Grabación " & Hasta_Fecha_Grabacion
            End If
            ds.Tables("Cabecera").Rows.Add(dr)
        Catch
        End Try
        Return ds
    End Function
    ''' <summary>
    ''' Returns an open reader over the company's accounts whose padded numbers fall between the
    ''' padded Desde and Hasta, ordered by that padded value.
    ''' </summary>
    Function Cuentas(ByVal EmpCodigo As Long, ByVal Desde As String, ByVal Hasta As String) As SqlDataReader
        cnn = ser.Abrir
        Dim sql As String
        Dim CuentaDesde As String = Desde
        Dim CuentaHasta As String = Hasta
        ' Desde is padded with "0" and Hasta with "9" up to 13 characters: For j = Len To 12
        ' appends 13 − Len characters. For Desde = Hasta = "101", ten characters are added, giving
        ' "1010000000000" and "1019999999999". These bracket "101" and every sub-account under it.
        ' A 13-character value passes unchanged.
        If Len(CuentaDesde) < 14 Then
            Dim j As Integer
            For j = Len(CuentaDesde) To 12
                CuentaDesde = CuentaDesde & "0"
            Next
        End If
        ' Hasta is padded with nines so that the upper bound reaches the last sub-account of the
        ' prefix.
        If Len(CuentaHasta) < 14 Then
            Dim j As Integer
            For j = Len(CuentaHasta) To 12
                CuentaHasta = CuentaHasta & "9"
            Next
        End If
        ' The batch pads stored numbers the same way, with lengths 1, 3, 5, 7 and 10 all reaching
        ' 13 characters, so they compare with the padded bounds as text. @ParamDesde and
        ' @ParamHasta carry the padded values into @CuentaDesde and @CuentaHasta.
        sql = " DECLARE @TransporteDebe decimal(13,5), @TransporteHaber decimal(13,5), " & _
        "   @Inicio datetime, @Fin datetime,  " & _
        " @TransporteSaldoDebe decimal(13,5), @Desde datetime, @Hasta datetime, @TransporteSaldoHaber decimal(13,5),  " & _
        " @CuentaDesde varchar(25), @CuentaHasta varchar(25), @Empre  numeric(9)  " & _
        " set @Empre " & vbTab & vbTab & "= " & EmpCodigo & vbTab & _
        " set @CuentaDesde" & vbTab & "= @ParamDesde " & _
        " " & vbTab & " set @CuentaHasta" & vbTab & "= @ParamHasta " & _
        " " & vbTab & "       /*Todas las cuentas asentables de mi Plan de Cuentas*/  " & _
        " select c.codplancuenta, c.numplancuenta, rtrim(c.desplancuenta) as Desplancuenta, " & _
        " c.NivelCuenta,  " & _
        " (select case len(ppp.numplancuenta) " & _
        "when 1 then cast(ppp.numplancuenta as varchar(18)) + '000000000000' " & _
        "when 3 then cast(ppp.numplancuenta as varchar(18)) + '0000000000' " & _
        "when 5 then cast(ppp.numplancuenta as varchar(18)) + '00000000' " & _
        "when 7 then cast(ppp.numplancuenta as varchar(18)) + '000000' " & _
        "when 10 then cast(ppp.numplancuenta as varchar(18)) + '000' " & _
        "end as Cuenta from plancuentas ppp where ppp.codempresa = @Empre and ppp.codplancuenta = c.codplancuenta) as  Cuenta " & _
        "  from plancuentas c" & " where c.codempresa = @Empre " & _
        vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "    and (select case len(p.numplancuenta) " & _
        "when 1 then cast(p.numplancuenta as varchar(18)) + '000000000000' " & _
        "when 3 then cast(p.numplancuenta as varchar(18)) + '0000000000' " & _
        "when 5 then cast(p.numplancuenta as varchar(18)) + '00000000' " & _
        "when 7 then cast(p.numplancuenta as varchar(18)) + '000000' " & _
        "when 10 then cast(p.numplancuenta as varchar(18)) + '000' " & _
        "end as Cuenta " & _
        "from plancuentas p where p.codempresa = @Empre and p.codplancuenta = c.codplancuenta ) >= @CuentaDesde " & _
        "  and (select case len(p.numplancuenta) " & _
        "when 1 then cast(p.numplancuenta as varchar(18)) + '000000000000' " & _
        "when 3 then cast(p.numplancuenta as varchar(18)) + '0000000000' " & _
        "when 5 then cast(p.numplancuenta as varchar(18)) + '00000000' " & _
        "when 7 then cast(p.numplancuenta as varchar(18)) + '000000' " & _
        "when 10 then cast(p.numplancuenta as varchar(18)) + '000' " & _
        "end as Cuenta " & _
        "from plancuentas p where p.codempresa = @Empre and p.codplancuenta = c.codplancuenta ) <= @CuentaHasta  " & _
        " Order by Cuenta "

        ' The local sql hides the shared field, so that field keeps the text of the last report.
        cmd = New SqlCommand(sql, cnn)
        cmd.Parameters.AddWithValue("@ParamDesde", CuentaDesde)
        cmd.Parameters.AddWithValue("@ParamHasta", CuentaHasta)
        dar = cmd.ExecuteReader()
        ' Assigning to the function name sets the return value. The reader stays open on cnn, so
        ' the caller must finish with it before another call on this instance reassigns cnn or
        ' dar.
        Cuentas = dar
    End Function
#End If
    ' PROPUESTA DE ASIENTOS SIN GENERAR
    Function infPropuestaAsiento(ByVal direccion As String, ByVal empCodigo As Long, ByVal empDescripcion As String, ByVal desdeSucursal As String, ByVal hastaSucursal As String, ByVal Sistema As String, ByVal Movimiento As String, ByVal desdeFecha As String, ByVal hastaFecha As String, ByVal codMoneda As Long, ByVal moneda As String, ByVal cotizacion As String, ByVal canDecimales As Integer, ByVal condiciones As String, ByVal grupoSucursal As Byte, ByVal grupoFecha As Byte, ByVal titulo As Byte) As DataSet

        ' Lists generated entry movements (MOVIASIENTO with their detail lines) selected by the
        ' caller's condiciones. Amounts appear both as stored and divided by cotizacion, rounded
        ' to canDecimales. NUMASIENTO is the number of the accounting entry a movement was posted
        ' to, or 0. The local ds means later calls leave this result alone.
        Dim ds As New DataSet
        ds.ReadXml(direccion)
        cnn = ser.Abrir
        sql = ""
        ' condiciones follows the company filter and precedes ORDER BY, so it must start with AND
        ' or be empty, and may only use the aliases MA, SU, S, MD, P and MO. FECHAASIENTO is
        ' dd/mm/yyyy text (style 103) for display, while FECHAORDEN keeps the datetime for
        ' sorting, since the text would sort by day first.
        sql = "SELECT RTRIM(SU.NUMSUCURSAL) AS NUMSUCURSAL, RTRIM(SU.DESSUCURSAL) AS DESSUCURSAL, " & _
              "RTRIM(S.NUMSISTEMAS) AS NUMSISTEMAS, RTRIM(S.DESSISTEMAS) AS DESSISTEMAS, " & _
              "RTRIM(MO.DESMODULO) AS DESMODULO," & _
              "CONVERT(VARCHAR(10), MA.FECHAASIENTO, 103) AS FECHAASIENTO, " & _
              "CAST(MA.FECHAASIENTO AS DATETIME) AS FECHAORDEN, " & _
              "MA.NUMMOVIMIENTO AS NUMERO, " & _
              "MD.CODDETASIENTO AS CODIGO, " & _
              "P.NUMPLANCUENTA AS PLANCUENTA, RTRIM(P.DESPLANCUENTA) AS DESPLANCUENTA, " & _
              "IMPORTEDEBE AS IMPORTEDEBE, IMPORTEHABER AS IMPORTEHABER, " & _
              "RTRIM(COMENTARIO) AS COMENTARIO,   " & _
              "ISNULL((SELECT A.NUMASIENTO FROM ASIENTOS A WHERE MA.CODASIENTOCONTA = A.CODASIENTO), 0) AS NUMASIENTO " & _
              " FROM MOVIASIENTO MA, SUCURSAL SU, SISTEMAS S, MOVIASIENTODET MD, PLANCUENTAS P, MODULOS MO" & _
              " WHERE MA.CODSUCURSAL = SU.CODSUCURSAL AND MA.CODSISTEMAS = S.CODSISTEMAS" & _
              " AND MA.CODASIENTO = MD.CODASIENTO AND MD.CODPLANCUENTA = P.CODPLANCUENTA" & _
              " AND MO.CODMODULO = MA.CODMODULO AND MA.CODEMPRESA = " & empCodigo & " " & condiciones

        ' Sort keys follow the grouping flags. Both 1 gives module, branch, date, number, line.
        ' Branch only drops the date, and date only drops the branch. Any other combination,
        ' including values other than 0 and 1, gives module, number, line.
        If grupoSucursal = 1 And grupoFecha = 1 Then
            sql = sql + " ORDER BY  DESMODULO, NUMSUCURSAL, FECHAORDEN, NUMERO, CODIGO "
        ElseIf grupoSucursal = 1 And grupoFecha = 0 Then
            sql = sql + " ORDER BY  DESMODULO, NUMSUCURSAL, NUMERO, CODIGO "
        ElseIf grupoSucursal = 0 And grupoFecha = 1 Then
            sql = sql + " ORDER BY  DESMODULO, FECHAORDEN, NUMERO, CODIGO "
        Else
            sql = sql + " ORDER BY  DESMODULO, NUMERO, CODIGO "
        End If
        Try
            Dim i As Long = 0
            Dim dr As DataRow
            cmd = New SqlCommand()
            cmd.Connection = cnn
            ' CommandTimeout is in seconds.
            cmd.CommandTimeout = 600000000
            cmd.CommandText = sql
            ' This later assignment overrides the earlier one, so 999999999 is the value in force.
            cmd.CommandTimeout = 999999999
            dar = cmd.ExecuteReader
            While dar.Read

                dr = ds.Tables("Detalle").NewRow
                dr.Item("Campo1") = dar("NUMSUCURSAL")
                dr.Item("Campo2") = dar("DESSUCURSAL")
                dr.Item("Campo3") = dar("FECHAASIENTO")
                dr.Item("Campo4") = dar("PLANCUENTA")
                dr.Item("Campo5") = dar("DESPLANCUENTA")
                dr.Item("Campo6") = dar("COMENTARIO")
                dr.Item("Campo7") = dar("NUMSISTEMAS")
                dr.Item("Campo8") = dar("DESSISTEMAS")
                dr.Item("Campo9") = dar("DESMODULO")
                dr.Item("Numero1") = dar("NUMERO")
                dr.Item("Numero2") = dar("CODIGO")
                dr.Item("Numero3") = dar("IMPORTEDEBE")
                dr.Item("Numero4") = dar("IMPORTEHABER")
                ' Converts to the chosen currency. cotizacion is text and is converted for the
                ' division: 73000 / "7300" with canDecimales 2 gives 10. Text that is not a number
                ' makes this line throw, which ends in the Catch further down.
                dr.Item("Numero5") = Math.Round(dar("IMPORTEDEBE") / cotizacion, canDecimales)
                dr.Item("Numero6") = Math.Round(dar("IMPORTEHABER") / cotizacion, canDecimales)
                dr.Item("Numero10") = dar("NUMASIENTO")
                ds.Tables("Detalle").Rows.Add(dr)
                ' i records only that at least one row was read: it ends as 1 when Detalle got
                ' rows and 0 otherwise. The header's Numero1 carries it as that flag.
                i = 1
            End While
            ' The header carries the filter texts, exchange rate, grouping flags and title choice,
            ' so the layout can show and group by them.
            dr = ds.Tables("Cabecera").NewRow()
            dr.Item("Campo1") = empDescripcion
            dr.Item("Campo2") = desdeSucursal
            dr.Item("Campo8") = hastaSucursal
            dr.Item("Campo3") = Sistema
            dr.Item("Campo4") = Movimiento
            dr.Item("Campo5") = desdeFecha
            dr.Item("Campo6") = hastaFecha
            dr.Item("Campo7") = moneda
            dr.Item("Numero1") = i
            dr.Item("Numero2") = cotizacion
            dr.Item("Numero3") = grupoSucursal
            dr.Item("Numero4") = grupoFecha
            dr.Item("Numero10") = titulo
            ds.Tables("Cabecera").Rows.Add(dr)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ' The Nothing check is needed because ExecuteReader is inside this Try. The reader is
            ' closed before the connections are released.
            If dar IsNot Nothing Then dar.Close()
            ser.Cerrar(cnn)
            ser.Cerrar(cnn2)
        End Try
        Return ds
    End Function
    ''' <summary>
    ''' Lists sales chosen by condiciones with their total and state, and shows whether each was
    ''' posted. CONTABILIZADO is "Si" when some CONVENTAS row references the sale. NUMASIENTO is the
    ''' number of the entry that posting belongs to, or 0.
    ''' </summary>
    Function infVentasContabilidad(ByVal direccion As String, ByVal empCodigo As Long, ByVal empDescripcion As String, ByVal desdeSucursal As String, ByVal hastaSucursal As String, ByVal desdeFecha As String, ByVal hastaFecha As String, ByVal desSucursal1 As String, ByVal desSucursal2 As String, ByVal condiciones As String) As DataSet

        Dim ds As New DataSet
        ds.ReadXml(direccion)
        cnn = ser.Abrir
        sql = ""
        ' SISTEMA maps ESTADO 0 and 1 to "Stock" and 5 to "Clientes"; any other state gives NULL.
        ' ESTADO 1 is also shown as "Anulado". TOTALFACTURA is exempt plus taxed plus IVA minus
        ' discount, for example 100 + 1000 + 100 − 50 = 1150. condiciones sits directly before
        ' "ORDER BY" with no blank between, so a non-empty value must end with a space.
        sql = "SELECT RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL, RTRIM(S.DESSUCURSAL) AS DESSUCURSAL, " & _
              "RTRIM(TC.NUMTIPOCOMPRO) AS COMPROBANTE, V.NUMVENTA, " & _
              "RTRIM(CL.NUMCLIENTE) AS NUMCLIENTE, " & _
              "(RTRIM(CL.APELLIDO) + ' ' + RTRIM(CL.NOMBRE)) AS CLIENTE, " & _
              "CONVERT(VARCHAR(10), V.FECHAVENTA, 103) AS FECHAVENTA, " & _
              "CAST(V.FECHAVENTA AS DATETIME) AS FECHAORDEN, " & _
              "CASE V.MODALIDADPAGO " & _
              "WHEN 0 THEN 'Contado' " & _
              "WHEN 1 THEN 'Credito' " & _
              "END AS MODALIDADPAGO, " & _
              "CASE V.ESTADO " & _
              "WHEN 0 THEN 'Stock' " & _
              "WHEN 1 THEN 'Stock' " & _
              "WHEN 5 THEN 'Clientes' " & _
              "END AS SISTEMA, " & _
              "CASE V.ESTADO " & _
              "WHEN 1 THEN 'Anulado' " & _
              "ELSE '' " & _
              "END AS ESTADO, RTRIM(M.NUMMONEDA) AS MONEDA,  " & _
              "(V.TOTALEXENTA + V.TOTALGRAVADA + V.TOTALIVA - V.TOTALDESCUENTO) AS TOTALFACTURA, " & _
              "CASE WHEN (SELECT COUNT(CV.CODVENTA) FROM CONVENTAS CV WHERE CV.CODVENTA = V.CODVENTA) > 0 " & _
              "THEN 'Si' " & _
              "ELSE 'No' " & _
              "END AS CONTABILIZADO, " & _
              "  ISNULL((SELECT A.NUMASIENTO FROM  ASIENTOS A " & _
              "INNER JOIN CONVENTAS CV ON CV.CODASIENTO = A.CODASIENTO " & _
              "WHERE CV.CODVENTA = V.CODVENTA), 0) AS NUMASIENTO " & _
              " FROM VENTAS V, SUCURSAL S, TIPOCOMPROBANTE TC, CLIENTES CL, MONEDA M " & _
              "WHERE V.CODSUCURSAL = S.CODSUCURSAL AND V.CODCOMPROBANTE = TC.CODCOMPROBANTE " & _
              "AND V.CODCLIENTE = CL.CODCLIENTE AND V.CODMONEDA = M.CODMONEDA AND V.CODEMPRESA = " & empCodigo & " " & condiciones & _
              "ORDER BY NUMSUCURSAL, SISTEMA, FECHAORDEN"
        Try
            Dim i As Long = 0
            Dim dr As DataRow
            cmd = New SqlCommand()
            cmd.Connection = cnn
            ' The timeout is set before the text; the order of these property assignments does not
            ' matter.
            cmd.CommandTimeout = 999999999
            cmd.CommandText = sql
            dar = cmd.ExecuteReader
            ' One Detalle row per sale. Text fields arrive already trimmed from the query.
            While dar.Read
                dr = ds.Tables("Detalle").NewRow
                dr.Item("Campo1") = dar("NUMSUCURSAL")
                dr.Item("Campo2") = dar("DESSUCURSAL")
                dr.Item("Campo3") = dar("FECHAVENTA")
                dr.Item("Campo4") = dar("COMPROBANTE")
                dr.Item("Campo5") = dar("NUMVENTA")
                dr.Item("Campo6") = dar("NUMCLIENTE")
                dr.Item("Campo7") = dar("CLIENTE")
                dr.Item("Campo8") = dar("SISTEMA")
                dr.Item("Campo9") = dar("ESTADO")
                dr.Item("Campo10") = dar("MODALIDADPAGO")
                dr.Item("Campo11") = dar("MONEDA")
                dr.Item("Campo12") = dar("CONTABILIZADO")
                dr.Item("Numero1") = dar("TOTALFACTURA")
                dr.Item("Numero2") = dar("NUMASIENTO")
                ds.Tables("Detalle").Rows.Add(dr)
                i = 1
            End While
            ' The branch bounds are shown as code and description joined by one space.
            dr = ds.Tables("Cabecera").NewRow()
            dr.Item("Campo1") = empDescripcion
            dr.Item("Campo2") = desdeSucursal & " " & desSucursal1
            dr.Item("Campo3") = hastaSucursal & " " & desSucursal2
            dr.Item("Campo4") = desdeFecha
            dr.Item("Campo5") = hastaFecha
            dr.Item("Numero1") = i
            ds.Tables("Cabecera").Rows.Add(dr)
        Catch ex As Exception
            ' Errors are reported in a message box rather than thrown, and the partly filled
            ' DataSet is still returned.
            MsgBox(ex.ToString)
        Finally
            If dar IsNot Nothing Then dar.Close()
            ser.Cerrar(cnn)
            ser.Cerrar(cnn2)
        End Try
        Return ds
    End Function
    ''' <summary>
    ''' Lists purchases with their posting status in two halves joined by UNION ALL. Purchases with
    ''' ESTADO NULL are labeled "Stock" and count as posted when CODCONCOMPRA is set. Purchases with
    ''' any ESTADO are labeled "Proveedores" and count as posted when a CONCOMPRAS row references
    ''' them.
    ''' </summary>
    Function infComprasContabilidad(ByVal direccion As String, ByVal empCodigo As Long, ByVal empDescripcion As String, ByVal desdeSucursal As String, ByVal hastaSucursal As String, ByVal desdeFecha As String, ByVal hastaFecha As String, ByVal desSucursal1 As String, ByVal desSucursal2 As String, ByVal condiciones As String) As DataSet

        Dim ds As New DataSet
        ds.ReadXml(direccion)
        cnn = ser.Abrir
        sql = ""
        ' condiciones is inserted into both halves, so it must be valid in each and may use only
        ' C, S, TC, P and M. The single ORDER BY at the end sorts the combined rows by branch,
        ' label and date. Both halves list the same columns in the same order, as UNION ALL
        ' requires.
        sql = " /*Compras - Stock */" & vbCrLf & _
              "SELECT RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL, RTRIM(S.DESSUCURSAL) AS DESSUCURSAL, " & vbCrLf & _
              "RTRIM(TC.NUMTIPOCOMPRO) AS COMPROBANTE, RTRIM(TC.DESCOMPROBANTE) AS DESCOMPROBANTE, C.NUMCOMPRA, " & vbCrLf & _
              "RTRIM(P.NUMPROVEEDOR) AS NUMPROVEEDOR, (RTRIM(P.APELLIDO) + ' ' + RTRIM(P.NOMBRE)) AS PROVEEDOR, " & vbCrLf & _
              "CONVERT(VARCHAR(10), C.FECHACOMPRA, 103) AS FECHACOMPRA, " & vbCrLf & _
              "CAST(C.FECHACOMPRA AS DATETIME) AS FECHAORDEN, " & vbCrLf & _
              "CASE C.MODALIDADPAGO " & vbCrLf & _
              "WHEN 0 THEN 'Contado' " & vbCrLf & _
              "WHEN 1 THEN 'Credito' " & vbCrLf & _
              "END AS MODALIDADPAGO, " & vbCrLf & _
              "'Stock' AS SISTEMA, " & vbCrLf & _
              "RTRIM(M.NUMMONEDA) AS MONEDA, " & vbCrLf & _
              "(C.TOTALEXENTA + C.TOTALGRAVADA + C.TOTALIVA - C.TOTALDESCUENTO) AS TOTALFACTURA, " & vbCrLf & _
              "CASE " & vbCrLf & _
              "WHEN C.CODCONCOMPRA IS NOT NULL THEN 'Si' " & vbCrLf & _
              "ELSE 'No' " & vbCrLf & _
              "END AS CONTABILIZADO, " & vbCrLf & _
              " ISNULL((SELECT A.NUMASIENTO FROM  ASIENTOS A " & _
              "INNER JOIN CONCOMPRAS CC ON CC.CODASIENTO = A.CODASIENTO " & _
              "WHERE CC.CODCOMPRA = C.CODCOMPRA), 0) AS NUMASIENTO  " & vbCrLf & _
              "FROM COMPRAS C, SUCURSAL S, TIPOCOMPROBANTE TC, PROVEEDOR P, MONEDA M " & vbCrLf & _
              "WHERE C.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
              "AND C.CODCOMPROBANTE = TC.CODCOMPROBANTE " & vbCrLf & _
              "AND C.CODPROVEEDOR = P.CODPROVEEDOR " & vbCrLf & _
              "AND C.CODMONEDA = M.CODMONEDA " & vbCrLf & _
              "AND C.ESTADO IS NULL " & vbCrLf & _
              "AND C.CODEMPRESA = " & empCodigo & " " & condiciones & " " & vbCrLf & _
              " UNION ALL " & vbCrLf & _
              " /*Compras - Stock */" & vbCrLf & _
              "SELECT RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL, RTRIM(S.DESSUCURSAL) AS DESSUCURSAL, " & vbCrLf & _
              "RTRIM(TC.NUMTIPOCOMPRO) AS COMPROBANTE, RTRIM(TC.DESCOMPROBANTE) AS DESCOMPROBANTE, C.NUMCOMPRA, " & vbCrLf & _
              "RTRIM(P.NUMPROVEEDOR) AS NUMPROVEEDOR, (RTRIM(P.APELLIDO) + ' ' + RTRIM(P.NOMBRE)) AS PROVEEDOR, " & vbCrLf & _
              "CONVERT(VARCHAR(10), C.FECHACOMPRA, 103) AS FECHACOMPRA, " & vbCrLf & _
              "CAST(C.FECHACOMPRA AS DATETIME) AS FECHAORDEN, " & vbCrLf & _
              "CASE C.MODALIDADPAGO " & vbCrLf & _
              "WHEN 0 THEN 'Contado' " & vbCrLf & _
              "WHEN 1 THEN 'Credito' " & vbCrLf & _
              "END AS MODALIDADPAGO, " & vbCrLf & _
              " 'Proveedores' AS SISTEMA, " & vbCrLf & _
              "RTRIM(M.NUMMONEDA) AS MONEDA, " & vbCrLf & _
              "(C.TOTALEXENTA + C.TOTALGRAVADA + C.TOTALIVA - C.TOTALDESCUENTO) AS TOTALFACTURA, " & vbCrLf & _
              "CASE " & vbCrLf & _
              "WHEN (SELECT COUNT(CC.CODCOMPRA) FROM CONCOMPRAS CC WHERE CC.CODCOMPRA = C.CODCOMPRA) > 0 THEN 'Si' " & vbCrLf & _
              "ELSE 'No' " & vbCrLf & _
              "END AS CONTABILIZADO,  " & vbCrLf & _
              " ISNULL((SELECT A.NUMASIENTO FROM  ASIENTOS A " & _
              "INNER JOIN CONCOMPRAS CC ON CC.CODASIENTO = A.CODASIENTO " & _
              "WHERE CC.CODCOMPRA = C.CODCOMPRA), 0) AS NUMASIENTO  " & vbCrLf & _
              "FROM COMPRAS C, SUCURSAL S, TIPOCOMPROBANTE TC, PROVEEDOR P, MONEDA M " & vbCrLf & _
              "WHERE C.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
              "AND C.CODCOMPROBANTE = TC.CODCOMPROBANTE " & vbCrLf & _
              "AND C.CODPROVEEDOR = P.CODPROVEEDOR " & vbCrLf & _
              "AND C.CODMONEDA = M.CODMONEDA " & vbCrLf & _
              "AND C.ESTADO IS NOT NULL " & vbCrLf & _
              "AND C.CODEMPRESA = " & empCodigo & " " & condiciones & " " & vbCrLf & _
              "ORDER BY NUMSUCURSAL, SISTEMA, FECHAORDEN"
        Try
            Dim i As Long = 0
            Dim dr As DataRow
            cmd = New SqlCommand()
            cmd.Connection = cnn
            cmd.CommandText = sql
            cmd.CommandTimeout = 999999999
            dar = cmd.ExecuteReader
            ' The two halves split on ESTADO being NULL or not, so each purchase falls into
            ' exactly one of them and appears once.
            While dar.Read
                dr = ds.Tables("Detalle").NewRow
                dr.Item("Campo1") = dar("NUMSUCURSAL")
                dr.Item("Campo2") = dar("DESSUCURSAL")
                dr.Item("Campo3") = dar("FECHACOMPRA")
                dr.Item("Campo4") = dar("COMPROBANTE")
                dr.Item("Campo5") = dar("DESCOMPROBANTE")
                ' The purchase number goes to Campo6 and the voucher description to Campo5, so the
                ' layout for this report reads them there.
                dr.Item("Campo6") = dar("NUMCOMPRA")
                dr.Item("Campo7") = dar("PROVEEDOR")
                dr.Item("Campo8") = dar("SISTEMA")
                dr.Item("Campo10") = dar("MODALIDADPAGO")
                dr.Item("Campo11") = dar("MONEDA")
                dr.Item("Campo12") = dar("CONTABILIZADO")
                dr.Item("Numero1") = dar("TOTALFACTURA")
                dr.Item("Numero2") = dar("NUMASIENTO")
                ds.Tables("Detalle").Rows.Add(dr)
                i = 1
            End While
            ' The header mirrors the sales list: branch range with descriptions, date range, and
            ' the rows-found flag in Numero1.
            dr = ds.Tables("Cabecera").NewRow()
            dr.Item("Campo1") = empDescripcion
            dr.Item("Campo2") = desdeSucursal & " " & desSucursal1
            dr.Item("Campo3") = hastaSucursal & " " & desSucursal2
            dr.Item("Campo4") = desdeFecha
            dr.Item("Campo5") = hastaFecha
            dr.Item("Numero1") = i
            ds.Tables("Cabecera").Rows.Add(dr)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            If dar IsNot Nothing Then dar.Close()
            ser.Cerrar(cnn)
            ser.Cerrar(cnn2)
        End Try
        Return ds
    End Function
    ''' <summary>
    ''' Runs the same query and copy as infComprasContabilidad; whatever sets this list apart has to
    ''' come in through condiciones.
    ''' </summary>
    Function infComprasContabilidadImportadas(ByVal direccion As String, ByVal empCodigo As Long, ByVal empDescripcion As String, ByVal desdeSucursal As String, ByVal hastaSucursal As String, ByVal desdeFecha As String, ByVal hastaFecha As String, ByVal desSucursal1 As String, ByVal desSucursal2 As String, ByVal condiciones As String) As DataSet

        Dim ds As New DataSet
        ds.ReadXml(direccion)
        cnn = ser.Abrir
        sql = ""
        ' Both halves repeat the posting test and the entry-number lookup, so a purchase shows the
        ' same NUMASIENTO whichever half it falls into.
        sql = " /*Compras - Stock */" & vbCrLf & _
              "SELECT RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL, RTRIM(S.DESSUCURSAL) AS DESSUCURSAL, " & vbCrLf & _
              "RTRIM(TC.NUMTIPOCOMPRO) AS COMPROBANTE, RTRIM(TC.DESCOMPROBANTE) AS DESCOMPROBANTE, C.NUMCOMPRA, " & vbCrLf & _
              "RTRIM(P.NUMPROVEEDOR) AS NUMPROVEEDOR, (RTRIM(P.APELLIDO) + ' ' + RTRIM(P.NOMBRE)) AS PROVEEDOR, " & vbCrLf & _
              "CONVERT(VARCHAR(10), C.FECHACOMPRA, 103) AS FECHACOMPRA, " & vbCrLf & _
              "CAST(C.FECHACOMPRA AS DATETIME) AS FECHAORDEN, " & vbCrLf & _
              "CASE C.MODALIDADPAGO " & vbCrLf & _
              "WHEN 0 THEN 'Contado' " & vbCrLf & _
              "WHEN 1 THEN 'Credito' " & vbCrLf & _
              "END AS MODALIDADPAGO, " & vbCrLf & _
              "'Stock' AS SISTEMA, " & vbCrLf & _
              "RTRIM(M.NUMMONEDA) AS MONEDA, " & vbCrLf & _
              "(C.TOTALEXENTA + C.TOTALGRAVADA + C.TOTALIVA - C.TOTALDESCUENTO) AS TOTALFACTURA, " & vbCrLf & _
              "CASE " & vbCrLf & _
              "WHEN C.CODCONCOMPRA IS NOT NULL THEN 'Si' " & vbCrLf & _
              "ELSE 'No' " & vbCrLf & _
              "END AS CONTABILIZADO, " & vbCrLf & _
              " ISNULL((SELECT A.NUMASIENTO FROM  ASIENTOS A " & _
              "INNER JOIN CONCOMPRAS CC ON CC.CODASIENTO = A.CODASIENTO " & _
              "WHERE CC.CODCOMPRA = C.CODCOMPRA), 0) AS NUMASIENTO  " & vbCrLf & _
              "FROM COMPRAS C, SUCURSAL S, TIPOCOMPROBANTE TC, PROVEEDOR P, MONEDA M " & vbCrLf & _
              "WHERE C.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
              "AND C.CODCOMPROBANTE = TC.CODCOMPROBANTE " & vbCrLf & _
              "AND C.CODPROVEEDOR = P.CODPROVEEDOR " & vbCrLf & _
              "AND C.CODMONEDA = M.CODMONEDA " & vbCrLf & _
              "AND C.ESTADO IS NULL " & vbCrLf & _
              "AND C.CODEMPRESA = " & empCodigo & " " & condiciones & " " & vbCrLf & _
              " UNION ALL " & vbCrLf & _
              " /*Compras - Stock */" & vbCrLf & _
              "SELECT RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL, RTRIM(S.DESSUCURSAL) AS DESSUCURSAL, " & vbCrLf & _
              "RTRIM(TC.NUMTIPOCOMPRO) AS COMPROBANTE, RTRIM(TC.DESCOMPROBANTE) AS DESCOMPROBANTE, C.NUMCOMPRA, " & vbCrLf & _
              "RTRIM(P.NUMPROVEEDOR) AS NUMPROVEEDOR, (RTRIM(P.APELLIDO) + ' ' + RTRIM(P.NOMBRE)) AS PROVEEDOR, " & vbCrLf & _
              "CONVERT(VARCHAR(10), C.FECHACOMPRA, 103) AS FECHACOMPRA, " & vbCrLf & _
              "CAST(C.FECHACOMPRA AS DATETIME) AS FECHAORDEN, " & vbCrLf & _
              "CASE C.MODALIDADPAGO " & vbCrLf & _
              "WHEN 0 THEN 'Contado' " & vbCrLf & _
              "WHEN 1 THEN 'Credito' " & vbCrLf & _
              "END AS MODALIDADPAGO, " & vbCrLf & _
              " 'Proveedores' AS SISTEMA, " & vbCrLf & _
              "RTRIM(M.NUMMONEDA) AS MONEDA, " & vbCrLf & _
              "(C.TOTALEXENTA + C.TOTALGRAVADA + C.TOTALIVA - C.TOTALDESCUENTO) AS TOTALFACTURA, " & vbCrLf & _
              "CASE " & vbCrLf & _
              "WHEN (SELECT COUNT(CC.CODCOMPRA) FROM CONCOMPRAS CC WHERE CC.CODCOMPRA = C.CODCOMPRA) > 0 THEN 'Si' " & vbCrLf & _
              "ELSE 'No' " & vbCrLf & _
              "END AS CONTABILIZADO,  " & vbCrLf & _
              " ISNULL((SELECT A.NUMASIENTO FROM  ASIENTOS A " & _
              "INNER JOIN CONCOMPRAS CC ON CC.CODASIENTO = A.CODASIENTO " & _
              "WHERE CC.CODCOMPRA = C.CODCOMPRA), 0) AS NUMASIENTO  " & vbCrLf & _
              "FROM COMPRAS C, SUCURSAL S, TIPOCOMPROBANTE TC, PROVEEDOR P, MONEDA M " & vbCrLf & _
              "WHERE C.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
              "AND C.CODCOMPROBANTE = TC.CODCOMPROBANTE " & vbCrLf & _
              "AND C.CODPROVEEDOR = P.CODPROVEEDOR " & vbCrLf & _
              "AND C.CODMONEDA = M.CODMONEDA " & vbCrLf & _
              "AND C.ESTADO IS NOT NULL " & vbCrLf & _
              "AND C.CODEMPRESA = " & empCodigo & " " & condiciones & " " & vbCrLf & _
              "ORDER BY NUMSUCURSAL, SISTEMA, FECHAORDEN"
        Try
            Dim i As Long = 0
            Dim dr As DataRow
            cmd = New SqlCommand()
            cmd.Connection = cnn
            cmd.CommandText = sql
            cmd.CommandTimeout = 999999999
            dar = cmd.ExecuteReader
            ' Columns are copied to the same CampoN and NumeroN positions as the general purchase
            ' list, so one layout can serve both.
            While dar.Read
                dr = ds.Tables("Detalle").NewRow
                dr.Item("Campo1") = dar("NUMSUCURSAL")
                dr.Item("Campo2") = dar("DESSUCURSAL")
                dr.Item("Campo3") = dar("FECHACOMPRA")
                dr.Item("Campo4") = dar("COMPROBANTE")
                dr.Item("Campo5") = dar("DESCOMPROBANTE")
                dr.Item("Campo6") = dar("NUMCOMPRA")
                dr.Item("Campo7") = dar("PROVEEDOR")
                dr.Item("Campo8") = dar("SISTEMA")
                dr.Item("Campo10") = dar("MODALIDADPAGO")
                dr.Item("Campo11") = dar("MONEDA")
                dr.Item("Campo12") = dar("CONTABILIZADO")
                dr.Item("Numero1") = dar("TOTALFACTURA")
                dr.Item("Numero2") = dar("NUMASIENTO")
                ds.Tables("Detalle").Rows.Add(dr)
                i = 1
            End While
            dr = ds.Tables("Cabecera").NewRow()
            dr.Item("Campo1") = empDescripcion
            dr.Item("Campo2") = desdeSucursal & " " & desSucursal1
            dr.Item("Campo3") = hastaSucursal & " " & desSucursal2
            dr.Item("Campo4") = desdeFecha
            dr.Item("Campo5") = hastaFecha
            dr.Item("Numero1") = i
            ds.Tables("Cabecera").Rows.Add(dr)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            If dar IsNot Nothing Then dar.Close()
            ser.Cerrar(cnn)
            ser.Cerrar(cnn2)
        End Try
        Return ds
    End Function

    ''' <summary>
    ''' Same query and mapping as infComprasContabilidad. The caller's condiciones decides which
    ''' purchases this list covers.
    ''' </summary>
    Function infComprasContabilidadLocales(ByVal direccion As String, ByVal empCodigo As Long, ByVal empDescripcion As String, ByVal desdeSucursal As String, ByVal hastaSucursal As String, ByVal desdeFecha As String, ByVal hastaFecha As String, ByVal desSucursal1 As String, ByVal desSucursal2 As String, ByVal condiciones As String) As DataSet

        Dim ds As New DataSet
        ds.ReadXml(direccion)
        cnn = ser.Abrir
        sql = ""
        ' The ORDER BY sits after the second half and sorts the union as a whole, not each half.
        sql = " /*Compras - Stock */" & vbCrLf & _
              "SELECT RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL, RTRIM(S.DESSUCURSAL) AS DESSUCURSAL, " & vbCrLf & _
              "RTRIM(TC.NUMTIPOCOMPRO) AS COMPROBANTE, RTRIM(TC.DESCOMPROBANTE) AS DESCOMPROBANTE, C.NUMCOMPRA, " & vbCrLf & _
              "RTRIM(P.NUMPROVEEDOR) AS NUMPROVEEDOR, (RTRIM(P.APELLIDO) + ' ' + RTRIM(P.NOMBRE)) AS PROVEEDOR, " & vbCrLf & _
              "CONVERT(VARCHAR(10), C.FECHACOMPRA, 103) AS FECHACOMPRA, " & vbCrLf & _
              "CAST(C.FECHACOMPRA AS DATETIME) AS FECHAORDEN, " & vbCrLf & _
              "CASE C.MODALIDADPAGO " & vbCrLf & _
              "WHEN 0 THEN 'Contado' " & vbCrLf & _
              "WHEN 1 THEN 'Credito' " & vbCrLf & _
              "END AS MODALIDADPAGO, " & vbCrLf & _
              "'Stock' AS SISTEMA, " & vbCrLf & _
              "RTRIM(M.NUMMONEDA) AS MONEDA, " & vbCrLf & _
              "(C.TOTALEXENTA + C.TOTALGRAVADA + C.TOTALIVA - C.TOTALDESCUENTO) AS TOTALFACTURA, " & vbCrLf & _
              "CASE " & vbCrLf & _
              "WHEN C.CODCONCOMPRA IS NOT NULL THEN 'Si' " & vbCrLf & _
              "ELSE 'No' " & vbCrLf & _
              "END AS CONTABILIZADO, " & vbCrLf & _
              " ISNULL((SELECT A.NUMASIENTO FROM  ASIENTOS A " & _
              "INNER JOIN CONCOMPRAS CC ON CC.CODASIENTO = A.CODASIENTO " & _
              "WHERE CC.CODCOMPRA = C.CODCOMPRA), 0) AS NUMASIENTO  " & vbCrLf & _
              "FROM COMPRAS C, SUCURSAL S, TIPOCOMPROBANTE TC, PROVEEDOR P, MONEDA M " & vbCrLf & _
              "WHERE C.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
              "AND C.CODCOMPROBANTE = TC.CODCOMPROBANTE " & vbCrLf & _
              "AND C.CODPROVEEDOR = P.CODPROVEEDOR " & vbCrLf & _
              "AND C.CODMONEDA = M.CODMONEDA " & vbCrLf & _
              "AND C.ESTADO IS NULL " & vbCrLf & _
              "AND C.CODEMPRESA = " & empCodigo & " " & condiciones & " " & vbCrLf & _
              " UNION ALL " & vbCrLf & _
              " /*Compras - Stock */" & vbCrLf & _
              "SELECT RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL, RTRIM(S.DESSUCURSAL) AS DESSUCURSAL, " & vbCrLf & _
              "RTRIM(TC.NUMTIPOCOMPRO) AS COMPROBANTE, RTRIM(TC.DESCOMPROBANTE) AS DESCOMPROBANTE, C.NUMCOMPRA, " & vbCrLf & _
              "RTRIM(P.NUMPROVEEDOR) AS NUMPROVEEDOR, (RTRIM(P.APELLIDO) + ' ' + RTRIM(P.NOMBRE)) AS PROVEEDOR, " & vbCrLf & _
              "CONVERT(VARCHAR(10), C.FECHACOMPRA, 103) AS FECHACOMPRA, " & vbCrLf & _
              "CAST(C.FECHACOMPRA AS DATETIME) AS FECHAORDEN, " & vbCrLf & _
              "CASE C.MODALIDADPAGO " & vbCrLf & _
              "WHEN 0 THEN 'Contado' " & vbCrLf & _
              "WHEN 1 THEN 'Credito' " & vbCrLf & _
              "END AS MODALIDADPAGO, " & vbCrLf & _
              " 'Proveedores' AS SISTEMA, " & vbCrLf & _
              "RTRIM(M.NUMMONEDA) AS MONEDA, " & vbCrLf & _
              "(C.TOTALEXENTA + C.TOTALGRAVADA + C.TOTALIVA - C.TOTALDESCUENTO) AS TOTALFACTURA, " & vbCrLf & _
              "CASE " & vbCrLf & _
              "WHEN (SELECT COUNT(CC.CODCOMPRA) FROM CONCOMPRAS CC WHERE CC.CODCOMPRA = C.CODCOMPRA) > 0 THEN 'Si' " & vbCrLf & _
              "ELSE 'No' " & vbCrLf & _
              "END AS CONTABILIZADO,  " & vbCrLf & _
              " ISNULL((SELECT A.NUMASIENTO FROM  ASIENTOS A " & _
              "INNER JOIN CONCOMPRAS CC ON CC.CODASIENTO = A.CODASIENTO " & _
              "WHERE CC.CODCOMPRA = C.CODCOMPRA), 0) AS NUMASIENTO  " & vbCrLf & _
              "FROM COMPRAS C, SUCURSAL S, TIPOCOMPROBANTE TC, PROVEEDOR P, MONEDA M " & vbCrLf & _
              "WHERE C.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
              "AND C.CODCOMPROBANTE = TC.CODCOMPROBANTE " & vbCrLf & _
              "AND C.CODPROVEEDOR = P.CODPROVEEDOR " & vbCrLf & _
              "AND C.CODMONEDA = M.CODMONEDA " & vbCrLf & _
              "AND C.ESTADO IS NOT NULL " & vbCrLf & _
              "AND C.CODEMPRESA = " & empCodigo & " " & condiciones & " " & vbCrLf & _
              "ORDER BY NUMSUCURSAL, SISTEMA, FECHAORDEN"
        Try
            Dim i As Long = 0
            Dim dr As DataRow
            cmd = New SqlCommand()
            cmd.Connection = cnn
            cmd.CommandText = sql
            cmd.CommandTimeout = 999999999
            dar = cmd.ExecuteReader
            While dar.Read
                dr = ds.Tables("Detalle").NewRow
                dr.Item("Campo1") = dar("NUMSUCURSAL")
                dr.Item("Campo2") = dar("DESSUCURSAL")
                dr.Item("Campo3") = dar("FECHACOMPRA")
                dr.Item("Campo4") = dar("COMPROBANTE")
                dr.Item("Campo5") = dar("DESCOMPROBANTE")
                dr.Item("Campo6") = dar("NUMCOMPRA")
                dr.Item("Campo7") = dar("PROVEEDOR")
                dr.Item("Campo8") = dar("SISTEMA")
                dr.Item("Campo10") = dar("MODALIDADPAGO")
                dr.Item("Campo11") = dar("MONEDA")
                dr.Item("Campo12") = dar("CONTABILIZADO")
                dr.Item("Numero1") = dar("TOTALFACTURA")
                dr.Item("Numero2") = dar("NUMASIENTO")
                ds.Tables("Detalle").Rows.Add(dr)
                i = 1
            End While
            dr = ds.Tables("Cabecera").NewRow()
            dr.Item("Campo1") = empDescripcion
            dr.Item("Campo2") = desdeSucursal & " " & desSucursal1
            dr.Item("Campo3") = hastaSucursal & " " & desSucursal2
            dr.Item("Campo4") = desdeFecha
            dr.Item("Campo5") = hastaFecha
            dr.Item("Numero1") = i
            ds.Tables("Cabecera").Rows.Add(dr)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            If dar IsNot Nothing Then dar.Close()
            ser.Cerrar(cnn)
            ser.Cerrar(cnn2)
        End Try
        Return ds
    End Function


#If False Then ' Repetida: se compila la copia de Informes.Infclientesconcta.vb
    ''' <summary>
    ''' Lists the company's clients with zone, linked account number and name, and entry date as
    ''' dd/mm/yyyy text. Clients with no linked account get empty text through ISNULL. The header's
    ''' Numero1 is the row count.
    ''' </summary>
    Function Infclientesconcta(ByVal Direccion As String, ByVal Cliente_desde As String, ByVal Cliente_hasta As String, ByVal Zona_desde As String, ByVal Zona_hasta As String, ByVal Fecha_desde As String, ByVal Fecha_hasta As String, ByVal EmpCodigo As Long, ByVal EmpDescripcion As String, Optional ByVal condiciones As String = "") As DataSet
        Dim ds As New DataSet
        ds.ReadXml(Direccion)
        cnn = ser.Abrir
        sql = ""
        ' The INNER JOIN with ZONA leaves out clients whose zone has no row.
        sql = " SELECT C.NUMCLIENTE AS CODIGO, RTRIM(C.NOMBRE)+' '+RTRIM(C.APELLIDO) AS RAZONSOCIAL, " & _
            " Z.DESZONA AS ZONA, " & _
            " ISNULL(CAST((SELECT CP.NUMPLANCUENTA FROM PLANCUENTAS CP WHERE CP.CODPLANCUENTA = C.CODPLANCUENTA)AS VARCHAR), '') AS NUMCUENTACLIENTE, " & _
            " ISNULL((SELECT CP.DESPLANCUENTA FROM PLANCUENTAS CP WHERE CP.CODPLANCUENTA = C.CODPLANCUENTA), '') AS DESCUENTACLIENTE, " & _
            " CONVERT(VARCHAR(10),C.FECHAINGRESO,103) AS FECHAINGRESO " & _
            " FROM CLIENTES C INNER JOIN ZONA Z ON Z.CODZONA = C.CODZONA " & _
            " WHERE C.CODEMPRESA = " & EmpCodigo & "  "
        ' Trim.Length serves as the condition, so any non-blank text is appended. It must
        ' therefore begin with a space and AND. Passing Nothing throws at Trim before the Try.
        If condiciones.Trim.Length Then
            sql += condiciones
        End If
        Try
            cmd = New SqlCommand(sql, cnn)
            dar = cmd.ExecuteReader()
            Try
                Dim dr As DataRow
                Dim fila As Long = 0
                While dar.Read
                    ' "campo6" in lower case still reaches the Campo6 column, because DataRow
                    ' looks up column names without regard to case when no exact match exists.
                    dr = ds.Tables("Detalle").NewRow
                    dr.Item("Campo1") = dar("CODIGO")
                    dr.Item("Campo2") = dar("RAZONSOCIAL")
                    dr.Item("Campo3") = dar("ZONA")
                    dr.Item("Campo4") = dar("NUMCUENTACLIENTE")
                    dr.Item("Campo5") = dar("DESCUENTACLIENTE")
                    dr.Item("campo6") = dar("FECHAINGRESO")
                    ds.Tables("Detalle").Rows.Add(dr)
                    fila = fila + 1
                End While
                ' fila counts copied rows; five clients give Numero1 = 5.
                dr = ds.Tables("Cabecera").NewRow()
                dr.Item("Campo1") = EmpDescripcion
                dr.Item("Numero1") = fila
                ds.Tables("Cabecera").Rows.Add(dr)
            Catch ex As Exception
                MsgBox(ex.ToString)
            Finally
                dar.Close()
                ser.Cerrar(cnn)
                ser.Cerrar(cnn)
            End Try
        Finally
        End Try
        Return ds
    End Function
#End If
    ''' <summary>
    ''' Lists active products (PRODUCTOACTIVO = 1) with family, line and category, and with the
    ''' numbers and names of their merchandise, sales and cost accounts. A missing account gives
    ''' empty text. PRODUCTO1 to PRODUCTO3 are only header texts.
    ''' </summary>
    Function InfProductosCuentaContable(ByVal Direccion As String, ByVal EmpCodigo As Long, ByVal EmpDescripcion As String, Optional ByVal condiciones As String = "", Optional ByVal PRODUCTO1 As String = "", Optional ByVal PRODUCTO2 As String = "", Optional ByVal PRODUCTO3 As String = "") As DataSet
        Dim ds As New DataSet
        ds.ReadXml(Direccion)
        cnn = ser.Abrir
        sql = ""
        ' The CAST makes the account number text, so it and the '' fallback share one type inside
        ' ISNULL. The INNER JOINs leave out products whose family, line or category has no row.
        sql = " SELECT RTRIM(F.DESFAMILIA) AS DESFAMILIA, RTRIM(L.DESLINEA) AS DESLINEA, RTRIM(R.DESRUBRO) AS DESRUBRO, " & _
            " RTRIM(P.CODIGOBARRA) AS CODIGOBARRA, RTRIM(P.DESPRODUCTO) AS DESPRODUCTO, " & _
            " ISNULL(CAST((SELECT C.NUMPLANCUENTA FROM PLANCUENTAS C WHERE C.CODPLANCUENTA = P.CUENTAMERCADERIA)AS VARCHAR), '') AS NUMCUENTAMERCADERIA, " & _
            " ISNULL((SELECT C.DESPLANCUENTA FROM PLANCUENTAS C WHERE C.CODPLANCUENTA = P.CUENTAMERCADERIA), '') AS DESCUENTAMERCADERIA, " & _
            " ISNULL(CAST((SELECT C.NUMPLANCUENTA FROM PLANCUENTAS C WHERE C.CODPLANCUENTA = P.CUENTAVENTA) AS VARCHAR), '') AS NUMCUENTAVENTA, " & _
            " ISNULL((SELECT C.DESPLANCUENTA FROM PLANCUENTAS C WHERE C.CODPLANCUENTA = P.CUENTAVENTA), '') AS DESCUENTAVENTA, " & _
            " ISNULL(CAST((SELECT C.NUMPLANCUENTA FROM PLANCUENTAS C WHERE C.CODPLANCUENTA = P.CUENTACOSTO) AS VARCHAR), '') AS NUMCUENTACOSTO, " & _
            " ISNULL((SELECT C.DESPLANCUENTA FROM PLANCUENTAS C WHERE C.CODPLANCUENTA = P.CUENTACOSTO), '') AS DESCUENTACOSTO " & _
            " FROM PRODUCTOS P INNER JOIN FAMILIA F ON P.CODFAMILIA = F.CODFAMILIA " & _
            " INNER JOIN LINEA L ON P.CODLINEA = L.CODLINEA " & _
            " INNER JOIN RUBRO R ON P.CODRUBRO = R.CODRUBRO " & _
            " WHERE P.CODEMPRESA = " & EmpCodigo & " " & _
            " AND P.PRODUCTOACTIVO = 1 "
        ' Non-blank condiciones is appended as given, so it must start with a space and AND.
        If condiciones.Trim.Length Then
            sql += condiciones
        End If
        Try
            cmd = New SqlCommand(sql, cnn)
            dar = cmd.ExecuteReader()
            Try
                Dim dr As DataRow
                Dim fila As Long = 0
                While dar.Read
                    dr = ds.Tables("Detalle").NewRow
                    dr.Item("Campo1") = dar("CODIGOBARRA")
                    ' The product description goes to Campo11, out of sequence with the other
                    ' fields; the layout reads it there.
                    dr.Item("Campo11") = dar("DESPRODUCTO")
                    dr.Item("Campo2") = dar("DESFAMILIA")
                    dr.Item("Campo3") = dar("DESLINEA")
                    dr.Item("Campo4") = dar("DESRUBRO")
                    dr.Item("Campo5") = dar("NUMCUENTAMERCADERIA")
                    dr.Item("Campo6") = dar("DESCUENTAMERCADERIA")
                    dr.Item("Campo7") = dar("NUMCUENTAVENTA")
                    dr.Item("Campo8") = dar("DESCUENTAVENTA")
                    dr.Item("Campo9") = dar("NUMCUENTACOSTO")
                    dr.Item("Campo10") = dar("DESCUENTACOSTO")
                    ds.Tables("Detalle").Rows.Add(dr)
                    fila = fila + 1
                End While
                ' Header: company name, the three product filter texts and the row count.
                dr = ds.Tables("Cabecera").NewRow()
                dr.Item("Campo1") = EmpDescripcion
                dr.Item("Campo2") = PRODUCTO1
                dr.Item("Campo3") = PRODUCTO2
                dr.Item("Campo4") = PRODUCTO3
                dr.Item("Numero1") = fila
                ds.Tables("Cabecera").Rows.Add(dr)
            Catch ex As Exception
                MsgBox(ex.ToString)
            Finally
                dar.Close()
                ser.Cerrar(cnn)
                ser.Cerrar(cnn)
            End Try
        Catch ex As Exception
            ' The outer Catch reports errors raised before the inner Try, such as an ExecuteReader
            ' that fails on a malformed condiciones.
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(cnn)
        End Try
        Return ds
    End Function
    ''' <summary>
    ''' Lists the company's providers with zone and linked account. The recording date FECGRA is
    ''' shown in the entry-date field. The header's Numero1 counts the rows.
    ''' </summary>
    Function InfProveedoresconcta(ByVal Direccion As String, ByVal Proveedor_desde As String, ByVal proveedor_hasta As String, ByVal zona_desde As String, ByVal zona_hasta As String, ByVal fecha_desde As String, ByVal fecha_hasta As String, ByVal EmpCodigo As Long, ByVal EmpDescripcion As String, Optional ByVal condiciones As String = "") As DataSet
        Dim ds As New DataSet
        ds.ReadXml(Direccion)
        cnn = ser.Abrir
        sql = ""
        ' A provider with no linked account gets empty number and name; the INNER JOIN with ZONA
        ' drops providers whose zone has no row.
        sql = " SELECT P.NUMPROVEEDOR AS CODIGO, RTRIM(P.NOMBRE)+' '+RTRIM(P.APELLIDO) AS RAZONSOCIAL, " & _
            " Z.DESZONA AS ZONA, " & _
            " ISNULL(CAST((SELECT C.NUMPLANCUENTA FROM PLANCUENTAS C WHERE C.CODPLANCUENTA = P.CODPLANCUENTA)AS VARCHAR), '') AS NUMCUENTAPROVEEDOR, " & _
            " ISNULL((SELECT C.DESPLANCUENTA FROM PLANCUENTAS C WHERE C.CODPLANCUENTA = P.CODPLANCUENTA), '') AS DESCUENTAPROVEEDOR, " & _
            " CONVERT(VARCHAR(10),P.FECGRA,103) AS FECHAINGRESO " & _
            " FROM PROVEEDOR P " & _
            " INNER JOIN ZONA Z ON Z.CODZONA = P.CODZONA " & _
            " WHERE P.CODEMPRESA = " & EmpCodigo & "  "
        ' condiciones must begin with a space and AND when present; Nothing would throw at Trim.
        If condiciones.Trim.Length Then
            sql += condiciones
        End If
        Try
            cmd = New SqlCommand(sql, cnn)
            dar = cmd.ExecuteReader()
            Try
                Dim dr As DataRow
                Dim fila As Long = 0
                While dar.Read
                    dr = ds.Tables("Detalle").NewRow
                    dr.Item("Campo1") = dar("CODIGO")
                    dr.Item("Campo2") = dar("RAZONSOCIAL")
                    dr.Item("Campo3") = dar("ZONA")
                    dr.Item("Campo4") = dar("NUMCUENTAPROVEEDOR")
                    dr.Item("Campo5") = dar("DESCUENTAPROVEEDOR")
                    dr.Item("campo6") = dar("FECHAINGRESO")
                    ds.Tables("Detalle").Rows.Add(dr)
                    fila = fila + 1
                End While
                dr = ds.Tables("Cabecera").NewRow()
                dr.Item("Campo1") = EmpDescripcion
                ' fila is the number of providers copied.
                dr.Item("Numero1") = fila
                ds.Tables("Cabecera").Rows.Add(dr)
            Catch ex As Exception
                MsgBox(ex.ToString)
            Finally
                dar.Close()
                ser.Cerrar(cnn)
                ser.Cerrar(cnn)
            End Try
        Finally
            ser.Cerrar(cnn)
        End Try
        Return ds
    End Function
    ''' <summary>
    ''' Lists the company's voucher types with the number and name of the account each is linked to,
    ''' empty when none.
    ''' </summary>
    Function InfComproConCta(ByVal Direccion As String, ByVal Comprobante_desde As String, ByVal Comprobante_hasta As String, ByVal EmpCodigo As Long, ByVal EmpDescripcion As String, Optional ByVal condiciones As String = "") As DataSet
        Dim ds As New DataSet
        ds.ReadXml(Direccion)
        cnn = ser.Abrir
        sql = ""
        ' The company filter is on TIPOCOMPROBANTE itself; the account subqueries match by code
        ' only.
        sql = " SELECT TC.NUMTIPOCOMPRO as CODIGO, RTRIM(TC.DESCOMPROBANTE) AS DESTIPOCOMPRO, " & _
            " ISNULL(CAST((SELECT CP.NUMPLANCUENTA FROM PLANCUENTAS CP WHERE CP.CODPLANCUENTA = TC.CODPLANCUENTA)AS VARCHAR), '') AS NUMCUENTACOMPRO, " & _
            " ISNULL((SELECT CP.DESPLANCUENTA FROM PLANCUENTAS CP WHERE CP.CODPLANCUENTA = TC.CODPLANCUENTA), '') AS DESCUENTACOMPRO " & _
            " FROM TIPOCOMPROBANTE TC " & _
            " WHERE TC.CODEMPRESA = " & EmpCodigo & "  "
        If condiciones.Trim.Length Then
            sql += condiciones
        End If
        Try
            cmd = New SqlCommand(sql, cnn)
            dar = cmd.ExecuteReader()
            Try
                Dim dr As DataRow
                Dim fila As Long = 0
                While dar.Read
                    dr = ds.Tables("Detalle").NewRow
                    dr.Item("Campo1") = dar("CODIGO")
                    dr.Item("Campo2") = dar("DESTIPOCOMPRO")
                    dr.Item("Campo3") = dar("NUMCUENTACOMPRO")
                    dr.Item("Campo4") = dar("DESCUENTACOMPRO")
                    ds.Tables("Detalle").Rows.Add(dr)
                    fila = fila + 1
                End While
                dr = ds.Tables("Cabecera").NewRow()
                dr.Item("Campo1") = EmpDescripcion
                dr.Item("Numero1") = fila
                ds.Tables("Cabecera").Rows.Add(dr)
            Catch ex As Exception
                MsgBox(ex.ToString)
            Finally
                dar.Close()
                ser.Cerrar(cnn)
                ser.Cerrar(cnn)
            End Try
        Finally
            ser.Cerrar(cnn)
        End Try
        Return ds
    End Function
    ''' <summary>
    ''' Lists expense-type details with the account each is linked to. The join to TIPOGASTO keeps
    ''' only details whose parent type exists.
    ''' </summary>
    Function InfGastoConCta(ByVal Direccion As String, ByVal TipoGasto_desde As String, ByVal TipoGasto_hasta As String, ByVal EmpCodigo As Long, ByVal EmpDescripcion As String, Optional ByVal condiciones As String = "") As DataSet
        Dim ds As New DataSet
        ds.ReadXml(Direccion)
        cnn = ser.Abrir
        sql = ""
        ' The company filter applies to the detail rows (TG), not to the parent types.
        sql = " SELECT TG.NUMTIPOGASTODET AS CODIGO, RTRIM(DESTIPOGASTODET) AS DESCRIPCION, " & _
              " ISNULL(CAST((SELECT C.NUMPLANCUENTA FROM PLANCUENTAS C WHERE C.CODPLANCUENTA = TG.CODPLANCUENTA)AS VARCHAR), '') AS NUMCUENTAGASTO, " & _
              " ISNULL((SELECT C.DESPLANCUENTA FROM PLANCUENTAS C WHERE C.CODPLANCUENTA = TG.CODPLANCUENTA), '') AS DESCUENTAGASTO " & _
              " FROM TIPOGASTO G " & _
              " INNER JOIN TIPOGASTODET TG ON TG.CODTIPOGASTO = G.CODTIPOGASTO " & _
              " WHERE TG.CODEMPRESA = " & EmpCodigo & "  "
        ' Any non-blank condiciones is appended and may use the aliases G and TG.
        If condiciones.Trim.Length Then
            sql += condiciones
        End If
        Try
            cmd = New SqlCommand(sql, cnn)
            dar = cmd.ExecuteReader()
            Try
                Dim dr As DataRow
                Dim fila As Long = 0
                While dar.Read
                    dr = ds.Tables("Detalle").NewRow
                    dr.Item("Campo1") = dar("CODIGO")
                    dr.Item("Campo2") = dar("DESCRIPCION")
                    dr.Item("Campo3") = dar("NUMCUENTAGASTO")
                    dr.Item("Campo4") = dar("DESCUENTAGASTO")
                    ds.Tables("Detalle").Rows.Add(dr)
                    fila = fila + 1
                End While
                dr = ds.Tables("Cabecera").NewRow()
                dr.Item("Campo1") = EmpDescripcion
                dr.Item("Numero1") = fila
                ds.Tables("Cabecera").Rows.Add(dr)
            Catch ex As Exception
                MsgBox(ex.ToString)
            Finally
                dar.Close()
                ser.Cerrar(cnn)
                ser.Cerrar(cnn)
            End Try
        Finally
            ser.Cerrar(cnn)
        End Try
        Return ds
    End Function

    ''' <summary>
    ''' Lists credit types with the linked account and whether each is the default. The LEFT OUTER
    ''' JOIN keeps types with no account, which then show empty account text.
    ''' </summary>
    Function infCtaContableTipoCredito(ByVal Direccion As String, ByVal EmpCodigo As Long, ByVal EmpDescripcion As String, ByVal desdeTipoCredito As String, ByVal hastaTipoCredito As String, ByVal titulo As Byte, ByVal condiciones As String, ByVal orden As String, ByVal tipo As Byte) As DataSet
        Dim ds As New DataSet
        ds.ReadXml(Direccion)
        ' Clear empties the rows of every table while keeping their structure; the file is then
        ' read again inside the Try below.
        ds.Clear()
        cnn = ser.Abrir
        sql = ""
        ' NUMERO left-pads the code with zeros to five characters, so "12" becomes "00012" and
        ' sorts before "100". REPLICATE returns NULL for a negative count, so a code longer than
        ' five characters gets NULL and sorts first. A NULL PRIORIDAD fails the = 0 test and shows
        ' "Si".
        sql = "SELECT REPLICATE('0',5-LEN(RTRIM(NUMTIPOCREDITO)))+LTRIM(RTRIM(NUMTIPOCREDITO)) AS NUMERO, " & _
              "RTRIM(NUMTIPOCREDITO) AS CODIGO, " & _
              "RTRIM(DESTIPOCREDITO) AS DESCRIPCION, " & _
              " CASE WHEN T.PRIORIDAD = 0 " & _
              "THEN 'No'" & _
              " ElSE 'Si' " & _
              "END AS PREDETERMINADO, " & _
              "ISNULL(RTRIM(P.NUMPLANCUENTA),'') AS NUMPLANCUENTA, ISNULL(RTRIM(P.DESPLANCUENTA),'') AS DESPLANCUENTA " & _
              "FROM TIPOCREDITO T LEFT OUTER JOIN PLANCUENTAS P ON T.CODPLANCUENTA = P.CODPLANCUENTA " & _
              "WHERE T.CODEMPRESA = " & EmpCodigo & " " & condiciones & " " & _
              "ORDER BY "
        ' tipo 1 sorts by the padded NUMERO (numeric-like order); any other value sorts by the
        ' plain code as text, where "10" comes before "9".
        If tipo = 1 Then
            sql = sql & " NUMERO"
        Else
            sql = sql & " CODIGO"
        End If
        Try
            ' Reading the file inside the Try means a failure here is shown in the message box
            ' instead of escaping.
            ds.ReadXml(Direccion)
            cmd = New SqlCommand(sql, cnn)
            dar = cmd.ExecuteReader()

            Dim dr As DataRow
            While dar.Read
                dr = ds.Tables("Detalle").NewRow
                dr.Item("Campo1") = dar("CODIGO")
                dr.Item("Campo2") = dar("DESCRIPCION")
                ' Account number and name joined by three spaces. Both pass through ISNULL, so a
                ' type with no account yields only the spaces.
                dr.Item("Campo3") = dar("NUMPLANCUENTA") + "   " + dar("DESPLANCUENTA")
                dr.Item("Campo4") = dar("PREDETERMINADO")
                ds.Tables("Detalle").Rows.Add(dr)
            End While
            dr = ds.Tables("Cabecera").NewRow()
            ' The header stores the title choice in Numero2, along with the company and the range
            ' texts.
            dr.Item("Numero2") = titulo
            dr.Item("Campo1") = EmpDescripcion
            dr.Item("Campo2") = desdeTipoCredito
            dr.Item("Campo3") = hastaTipoCredito
            ds.Tables("Cabecera").Rows.Add(dr)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally

            ser.Cerrar(cnn)
        End Try
        Return ds
    End Function
    ''' <summary>
    ''' Debit-type twin of infCtaContableTipoCredito, reading TIPODEBITO with the same padding,
    ''' ordering and default rules.
    ''' </summary>
    Function infCtaContableTipoDebito(ByVal Direccion As String, ByVal EmpCodigo As Long, ByVal EmpDescripcion As String, ByVal desdeTipoCredito As String, ByVal hastaTipoCredito As String, ByVal titulo As Byte, ByVal condiciones As String, ByVal orden As String, ByVal tipo As Byte) As DataSet
        Dim ds As New DataSet
        ds.ReadXml(Direccion)
        ds.Clear()
        cnn = ser.Abrir
        sql = ""
        ' Codes are zero-padded to five characters as for credit types; a code longer than five
        ' gives NULL in NUMERO.
        sql = "SELECT REPLICATE('0',5-LEN(RTRIM(NUMTIPODEBITO)))+LTRIM(RTRIM(NUMTIPODEBITO)) AS NUMERO, " & _
              "RTRIM(NUMTIPODEBITO) AS CODIGO, " & _
              "RTRIM(DESTIPODEBITO) AS DESCRIPCION, " & _
              " CASE WHEN T.PRIORIDAD = 0 " & _
              "THEN 'No'" & _
              " ElSE 'Si' " & _
              "END AS PREDETERMINADO, " & _
              "ISNULL(RTRIM(P.NUMPLANCUENTA),'') AS NUMPLANCUENTA, ISNULL(RTRIM(P.DESPLANCUENTA),'') AS DESPLANCUENTA " & _
              "FROM TIPODEBITO T LEFT OUTER JOIN PLANCUENTAS P ON T.CODPLANCUENTA = P.CODPLANCUENTA " & _
              "WHERE T.CODEMPRESA = " & EmpCodigo & " " & condiciones & " " & _
              "ORDER BY "
        If tipo = 1 Then
            sql = sql & " NUMERO"
        Else
            sql = sql & " CODIGO"
        End If
        Try
            ds.ReadXml(Direccion)
            cmd = New SqlCommand(sql, cnn)
            dar = cmd.ExecuteReader()

            Dim dr As DataRow
            While dar.Read
                dr = ds.Tables("Detalle").NewRow
                dr.Item("Campo1") = dar("CODIGO")
                dr.Item("Campo2") = dar("DESCRIPCION")
                dr.Item("Campo3") = dar("NUMPLANCUENTA") + "   " + dar("DESPLANCUENTA")
                dr.Item("Campo4") = dar("PREDETERMINADO")
                ds.Tables("Detalle").Rows.Add(dr)
            End While
            dr = ds.Tables("Cabecera").NewRow()
            dr.Item("Numero2") = titulo
            dr.Item("Campo1") = EmpDescripcion
            ' desdeTipoCredito and hastaTipoCredito carry the debit-type range shown in this
            ' report's header.
            dr.Item("Campo2") = desdeTipoCredito
            dr.Item("Campo3") = hastaTipoCredito
            ds.Tables("Cabecera").Rows.Add(dr)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally

            ser.Cerrar(cnn)
        End Try
        Return ds
    End Function

    ''' <summary>
    ''' Lists the company's unannulled sales (ESTADO = 0) with their cost, and shows whether a
    ''' MOVIASIENTOMOVI row references each sale.
    ''' </summary>
    Function infControlCostoVentas(ByVal direccion As String, ByVal empCodigo As Long, ByVal empDescripcion As String, ByVal desdeSucursal As String, ByVal hastaSucursal As String, ByVal desdeFecha As String, ByVal hastaFecha As String, ByVal desSucursal1 As String, ByVal desSucursal2 As String, ByVal condiciones As String) As DataSet

        Dim ds As New DataSet
        ds.ReadXml(direccion)
        cnn = ser.Abrir
        sql = ""
        ' TOTALCOSTO sums average cost times quantity over the sale's lines: lines of 4 × 2.5 and
        ' 1 × 10 give 20. A sale with no lines gives NULL. condiciones must end with a space,
        ' because "ORDER BY" follows it directly.
        sql = "SELECT RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL, RTRIM(S.DESSUCURSAL) AS DESSUCURSAL, " & _
              "RTRIM(TC.NUMTIPOCOMPRO) AS COMPROBANTE, V.NUMVENTA, " & _
              "RTRIM(CL.NUMCLIENTE) AS NUMCLIENTE, " & _
              "(RTRIM(CL.APELLIDO) + ' ' + RTRIM(CL.NOMBRE)) AS CLIENTE, " & _
              "CONVERT(VARCHAR(10), V.FECHAVENTA, 103) AS FECHAVENTA, " & _
              "CAST(V.FECHAVENTA AS DATETIME) AS FECHAORDEN, " & _
              "CASE V.MODALIDADPAGO " & _
              "WHEN 0 THEN 'Contado' " & _
              "WHEN 1 THEN 'Credito' " & _
              "END AS MODALIDADPAGO, " & _
               "RTRIM(M.NUMMONEDA) AS MONEDA, " & _
              "(SELECT SUM(D.COSTOPROMEDIO * D.CANTIDADVENTA) FROM VENTASDETALLE D WHERE D.CODVENTA = V.CODVENTA) AS TOTALCOSTO, " & _
              "CASE WHEN (SELECT COUNT(CV.CODVENTA) FROM MOVIASIENTOMOVI CV WHERE CV.CODVENTA = V.CODVENTA) > 0 " & _
              "THEN 'Si' " & _
              "ELSE 'No' " & _
              "END AS CONTABILIZADO " & _
              "FROM VENTAS V, SUCURSAL S, TIPOCOMPROBANTE TC, CLIENTES CL, MONEDA M " & _
              "WHERE V.CODSUCURSAL = S.CODSUCURSAL AND V.CODCOMPROBANTE = TC.CODCOMPROBANTE " & _
              "AND V.CODCLIENTE = CL.CODCLIENTE AND V.CODMONEDA = M.CODMONEDA AND V.ESTADO = 0 AND V.CODEMPRESA = " & empCodigo & " " & condiciones & _
              "ORDER BY NUMSUCURSAL, FECHAORDEN"
        Try
            Dim i As Long = 0
            Dim dr As DataRow
            cmd = New SqlCommand()
            cmd.Connection = cnn
            cmd.CommandText = sql
            cmd.CommandTimeout = 999999999
            dar = cmd.ExecuteReader
            While dar.Read
                dr = ds.Tables("Detalle").NewRow
                dr.Item("Campo1") = dar("NUMSUCURSAL")
                dr.Item("Campo2") = dar("DESSUCURSAL")
                dr.Item("Campo3") = dar("FECHAVENTA")
                dr.Item("Campo4") = dar("COMPROBANTE")
                dr.Item("Campo5") = dar("NUMVENTA")
                dr.Item("Campo6") = dar("NUMCLIENTE")
                dr.Item("Campo7") = dar("CLIENTE")
                dr.Item("Campo10") = dar("MODALIDADPAGO")
                dr.Item("Campo11") = dar("MONEDA")
                dr.Item("Campo12") = dar("CONTABILIZADO")
                ' The cost comes unrounded from the query, so the layout decides how many decimals
                ' to show.
                dr.Item("Numero1") = dar("TOTALCOSTO")
                ds.Tables("Detalle").Rows.Add(dr)
                i = 1
            End While
            dr = ds.Tables("Cabecera").NewRow()
            dr.Item("Campo1") = empDescripcion
            dr.Item("Campo2") = desdeSucursal & " " & desSucursal1
            dr.Item("Campo3") = hastaSucursal & " " & desSucursal2
            dr.Item("Campo4") = desdeFecha
            dr.Item("Campo5") = hastaFecha
            dr.Item("Numero1") = i
            ds.Tables("Cabecera").Rows.Add(dr)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            If dar IsNot Nothing Then dar.Close()
            ser.Cerrar(cnn)
            ser.Cerrar(cnn2)
        End Try
        Return ds
    End Function
    ''' <summary>
    ''' Lists the company's collections, one row per CODCOBRANZA, with receipt amount and posting
    ''' status from MOVIASIENTOMOVI.
    ''' </summary>
    Function infControlCobroClientes(ByVal direccion As String, ByVal empCodigo As Long, ByVal empDescripcion As String, ByVal desdeSucursal As String, ByVal hastaSucursal As String, ByVal desdeFecha As String, ByVal hastaFecha As String, ByVal desSucursal1 As String, ByVal desSucursal2 As String, ByVal condiciones As String) As DataSet

        Dim ds As New DataSet
        ds.ReadXml(direccion)
        cnn = ser.Abrir
        sql = ""
        ' GROUP BY collapses the joined rows of a collection into one. Every other column is
        ' wrapped in MAX because SQL Server only allows grouped columns or aggregates in the
        ' select list. NUMCOBROORDEN zero-pads the receipt number to 20 characters, so "9" sorts
        ' before "10" as text.
        sql = "SELECT REPLICATE('0',20-LEN(RTRIM(MAX(C.NUMCOMPROBANTE)))) + LTRIM(RTRIM(MAX(C.NUMCOMPROBANTE))) AS NUMCOBROORDEN, " & _
              "RTRIM(MAX(S.NUMSUCURSAL)) AS NUMSUCURSAL, RTRIM(MAX(S.DESSUCURSAL)) AS DESSUCURSAL, " & _
              "RTRIM(MAX(TC.NUMTIPOCOMPRO)) AS NUMCOMPROBANTE, RTRIM (MAX(TC.DESCOMPROBANTE)) AS DESCOMPROBANTE, MAX(C.CODMONEDA), " & _
              "RTRIM(MAX(CL.NUMCLIENTE)) AS NUMCLIENTE, RTRIM(MAX(CL.APELLIDO)) + ' ' + RTRIM(MAX(CL.NOMBRE)) AS CLIENTE, " & _
              "CONVERT(VARCHAR(10), MAX(C.FECHACOBRO), 103) AS FECHACOBRO, " & _
              "CAST(MAX(C.FECHACOBRO) AS DATETIME) AS FECHACOBROORDEN, " & _
              "RTRIM(MAX(C.NUMCOMPROBANTE)) AS NUMCOBRO, RTRIM(MAX(M.NUMMONEDA)) AS MONEDA, " & _
              "MAX(C.IMPORTERECIBO)AS IMPORTERECIBO, " & _
              "CASE WHEN (SELECT COUNT(CV.CODCOBRANZA) FROM MOVIASIENTOMOVI CV WHERE CV.CODCOBRANZA = C.CODCOBRANZA) > 0 " & _
              "THEN 'Si' " & _
              "ELSE 'No' " & _
              "END AS CONTABILIZADO " & _
              "FROM COBRANZAS C, SUCURSAL S, TIPOCOMPROBANTE TC, CLIENTES CL, MONEDA M " & _
              "WHERE C.CODSUCURSAL = S.CODSUCURSAL AND C.CODCOMPROBANTE = TC.CODCOMPROBANTE " & _
              "AND C.CODCLIENTE = CL.CODCLIENTE AND C.CODMONEDA = M.CODMONEDA AND C.CODEMPRESA = " & empCodigo & " " & condiciones & _
              "GROUP BY C.CODCOBRANZA ORDER BY NUMSUCURSAL, FECHACOBROORDEN, NUMCOBROORDEN "
        Try
            Dim i As Long = 0
            Dim dr As DataRow
            cmd = New SqlCommand()
            cmd.Connection = cnn
            cmd.CommandText = sql
            cmd.CommandTimeout = 999999999
            dar = cmd.ExecuteReader
            While dar.Read
                dr = ds.Tables("Detalle").NewRow
                ' Campo4 gets the voucher type number, and Campo8 the receipt number.
                dr.Item("Campo1") = dar("NUMSUCURSAL")
                dr.Item("Campo2") = dar("DESSUCURSAL")
                dr.Item("Campo3") = dar("FECHACOBRO")
                dr.Item("Campo4") = dar("NUMCOMPROBANTE")
                dr.Item("Campo6") = dar("NUMCLIENTE")
                dr.Item("Campo7") = dar("CLIENTE")
                dr.Item("Campo8") = dar("NUMCOBRO")
                dr.Item("Campo11") = dar("MONEDA")
                dr.Item("Campo12") = dar("CONTABILIZADO")
                ' IMPORTERECIBO is the MAX over the grouped rows, which is the collection's own
                ' amount when all its rows carry the same value.
                dr.Item("Numero1") = dar("IMPORTERECIBO")
                ds.Tables("Detalle").Rows.Add(dr)
                i = 1
            End While
            dr = ds.Tables("Cabecera").NewRow()
            dr.Item("Campo1") = empDescripcion
            dr.Item("Campo2") = desdeSucursal & " " & desSucursal1
            dr.Item("Campo3") = hastaSucursal & " " & desSucursal2
            dr.Item("Campo4") = desdeFecha
            dr.Item("Campo5") = hastaFecha
            dr.Item("Numero1") = i
            ds.Tables("Cabecera").Rows.Add(dr)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            If dar IsNot Nothing Then dar.Close()
            ser.Cerrar(cnn)
            ser.Cerrar(cnn2)
        End Try
        Return ds
    End Function
    ''' <summary>
    ''' Lists returns on sales with total and posting status. ISNULL(D.ESTADO, 0) = 0 keeps returns
    ''' whose state is 0 or NULL.
    ''' </summary>
    Function infControlDevolucionVentas(ByVal direccion As String, ByVal empCodigo As Long, ByVal empDescripcion As String, ByVal desdeSucursal As String, ByVal hastaSucursal As String, ByVal desdeFecha As String, ByVal hastaFecha As String, ByVal desSucursal1 As String, ByVal desSucursal2 As String, ByVal condiciones As String) As DataSet

        Dim ds As New DataSet
        ds.ReadXml(direccion)
        cnn = ser.Abrir
        sql = ""
        ' NUMDEVOLUCIONORDEN zero-pads the return number to 20 characters so the text sort follows
        ' numeric order. The return number is selected both raw and trimmed under the same name.
        sql = "SELECT REPLICATE('0',20-LEN(RTRIM(D.NUMDEVOLUCION))) + LTRIM(RTRIM(D.NUMDEVOLUCION)) AS NUMDEVOLUCIONORDEN, " & _
              "RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL, RTRIM(S.DESSUCURSAL) AS DESSUCURSAL, " & _
              "RTRIM(TC.NUMTIPOCOMPRO) AS NUMCOMPROBANTE, RTRIM(TC.DESCOMPROBANTE) AS DESCOMPROBANTE, " & _
              "D.NUMDEVOLUCION, " & _
              "RTRIM(CL.NUMCLIENTE) AS NUMCLIENTE, " & _
              "(RTRIM(CL.APELLIDO) + ' ' + RTRIM(CL.NOMBRE)) AS CLIENTE, " & _
              "CONVERT(VARCHAR(10), D.FECHADEVOLUCION, 103) AS FECHADEVOLUCION, " & _
              "CAST(D.FECHADEVOLUCION AS DATETIME) AS FECHADEVOLUCIONORDEN, " & _
              "RTRIM(M.NUMMONEDA) AS MONEDA, " & _
              "D.TOTALDEVOLUCION AS TOTALDEVOLUCION, RTRIM(D.NUMDEVOLUCION) AS NUMDEVOLUCION, " & _
              "CASE WHEN (SELECT COUNT(MA.CODDEVOLUCION) FROM MOVIASIENTOMOVI MA WHERE MA.CODDEVOLUCION = D.CODDEVOLUCION) > 0 " & _
              "THEN 'Si' " & _
              "ELSE 'No' " & _
              "END AS CONTABILIZADO " & _
              "FROM DEVOLUCION D, SUCURSAL S, TIPOCOMPROBANTE TC, CLIENTES CL, MONEDA M " & _
              "WHERE D.CODSUCURSAL = S.CODSUCURSAL AND D.CODCOMPROBANTE = TC.CODCOMPROBANTE " & _
              "AND D.CODCLIENTE = CL.CODCLIENTE AND D.CODMONEDA = M.CODMONEDA and ISNULL(D.ESTADO,0) = 0 AND D.CODEMPRESA = " & empCodigo & " " & condiciones & _
              "ORDER BY NUMSUCURSAL, FECHADEVOLUCIONORDEN, NUMDEVOLUCIONORDEN"
        Try
            Dim i As Long = 0
            Dim dr As DataRow
            cmd = New SqlCommand()
            cmd.Connection = cnn
            ' This report uses 900000000 seconds as its timeout instead of the 999999999 used
            ' elsewhere.
            cmd.CommandTimeout = 900000000
            cmd.CommandText = sql
            dar = cmd.ExecuteReader
            While dar.Read
                dr = ds.Tables("Detalle").NewRow
                dr.Item("Campo1") = dar("NUMSUCURSAL")
                dr.Item("Campo2") = dar("DESSUCURSAL")
                dr.Item("Campo3") = dar("FECHADEVOLUCION")
                dr.Item("Campo4") = dar("NUMCOMPROBANTE")
                dr.Item("Campo5") = dar("NUMDEVOLUCION")
                dr.Item("Campo6") = dar("NUMCLIENTE")
                dr.Item("Campo7") = dar("CLIENTE")
                ' The return number is written to both Campo5 and Campo8, so either position works
                ' in the layout.
                dr.Item("Campo8") = dar("NUMDEVOLUCION")
                dr.Item("Campo11") = dar("MONEDA")
                dr.Item("Campo12") = dar("CONTABILIZADO")
                dr.Item("Numero1") = dar("TOTALDEVOLUCION")
                ds.Tables("Detalle").Rows.Add(dr)
                i = 1
            End While
            dr = ds.Tables("Cabecera").NewRow()
            dr.Item("Campo1") = empDescripcion
            dr.Item("Campo2") = desdeSucursal & " " & desSucursal1
            dr.Item("Campo3") = hastaSucursal & " " & desSucursal2
            dr.Item("Campo4") = desdeFecha
            dr.Item("Campo5") = hastaFecha
            dr.Item("Numero1") = i
            ds.Tables("Cabecera").Rows.Add(dr)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            If dar IsNot Nothing Then dar.Close()
            ser.Cerrar(cnn)
            ser.Cerrar(cnn2)
        End Try
        Return ds
    End Function

    ''' <summary>
    ''' Lists payments to providers, one row per CODPAGANZAS, with amount and posting status from
    ''' MOVIASIENTOMOVI.
    ''' </summary>
    Function infControlPagosProveedores(ByVal direccion As String, ByVal empCodigo As Long, ByVal empDescripcion As String, ByVal desdeSucursal As String, ByVal hastaSucursal As String, ByVal desdeFecha As String, ByVal hastaFecha As String, ByVal desSucursal1 As String, ByVal desSucursal2 As String, ByVal condiciones As String) As DataSet

        Dim ds As New DataSet
        ds.ReadXml(direccion)
        cnn = ser.Abrir
        sql = ""
        ' GROUP BY with MAX on every other column collapses the joined rows of a payment into one.
        ' NUMPAGOORDEN zero-pads the receipt number to 20 characters for sorting. Two columns
        ' share the name NUMCOMPROBANTE: the voucher type number and the receipt number.
        sql = "SELECT REPLICATE('0',20-LEN(RTRIM(MAX(P.NUMCOMPROBANTE)))) + LTRIM(RTRIM(MAX(P.NUMCOMPROBANTE))) AS NUMPAGOORDEN, " & _
              "RTRIM(MAX(S.NUMSUCURSAL)) AS NUMSUCURSAL, RTRIM(MAX(S.DESSUCURSAL)) AS DESSUCURSAL, " & _
              "RTRIM(MAX(TC.NUMTIPOCOMPRO)) AS NUMCOMPROBANTE, RTRIM(MAX(P.NUMCOMPROBANTE))AS NUMCOMPROBANTE, RTRIM (MAX(TC.DESCOMPROBANTE)) AS DESCOMPROBANTE,MAX(P.CODMONEDA), " & _
              "RTRIM(MAX(PR.NUMPROVEEDOR)) AS NUMPROVEEDOR, RTRIM(MAX(PR.APELLIDO)) + ' ' + RTRIM(MAX(PR.NOMBRE)) AS PROVEEDOR, " & _
              "CONVERT(VARCHAR(10), MAX(P.FECHAPAGO), 103) AS FECHAPAGO, " & _
              "CAST(MAX(P.FECHAPAGO) AS DATETIME) AS FECHAPAGOORDEN, " & _
              "RTRIM(MAX(P.NUMCOMPROBANTE)) AS NUMPAGO, RTRIM(MAX(M.NUMMONEDA)) AS MONEDA, " & _
              "MAX(P.IMPORTERECIBO)AS IMPORTERECIBO, " & _
              "CASE WHEN (SELECT COUNT(MA.CODPAGANZAS) FROM MOVIASIENTOMOVI MA WHERE MA.CODPAGANZAS = P.CODPAGANZAS) > 0 " & _
              "THEN 'Si' " & _
              "ELSE 'No' " & _
              "END AS CONTABILIZADO " & _
              "FROM PAGANZAS P, SUCURSAL S, TIPOCOMPROBANTE TC, PROVEEDOR PR, MONEDA M " & _
              "WHERE P.CODSUCURSAL = S.CODSUCURSAL AND P.CODCOMPROBANTE = TC.CODCOMPROBANTE " & _
              "AND P.CODPROVEEDOR = PR.CODPROVEEDOR AND P.CODMONEDA = M.CODMONEDA AND P.CODEMPRESA = " & empCodigo & " " & condiciones & _
              " GROUP BY P.CODPAGANZAS  ORDER BY NUMSUCURSAL, FECHAPAGOORDEN, NUMPAGOORDEN "
        Try
            Dim i As Long = 0
            Dim dr As DataRow
            cmd = New SqlCommand()
            cmd.Connection = cnn
            cmd.CommandText = sql
            cmd.CommandTimeout = 999999999
            dar = cmd.ExecuteReader
            While dar.Read
                dr = ds.Tables("Detalle").NewRow
                dr.Item("Campo1") = dar("NUMSUCURSAL")
                dr.Item("Campo2") = dar("DESSUCURSAL")
                dr.Item("Campo3") = dar("FECHAPAGO")
                ' With two columns named NUMCOMPROBANTE, the reader resolves the name to the first
                ' one, the voucher type number, for both Campo4 and Campo10.
                dr.Item("Campo4") = dar("NUMCOMPROBANTE")
                dr.Item("Campo6") = dar("NUMPROVEEDOR")
                dr.Item("Campo7") = dar("PROVEEDOR")
                dr.Item("Campo8") = dar("NUMPAGO")
                dr.Item("Campo11") = dar("MONEDA")
                dr.Item("Campo10") = dar("NUMCOMPROBANTE")
                dr.Item("Campo12") = dar("CONTABILIZADO")
                dr.Item("Numero1") = dar("IMPORTERECIBO")
                ds.Tables("Detalle").Rows.Add(dr)
                i = 1
            End While
            dr = ds.Tables("Cabecera").NewRow()
            dr.Item("Campo1") = empDescripcion
            dr.Item("Campo2") = desdeSucursal & " " & desSucursal1
            dr.Item("Campo3") = hastaSucursal & " " & desSucursal2
            dr.Item("Campo4") = desdeFecha
            dr.Item("Campo5") = hastaFecha
            dr.Item("Numero1") = i
            ds.Tables("Cabecera").Rows.Add(dr)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            If dar IsNot Nothing Then dar.Close()
            ser.Cerrar(cnn)
            ser.Cerrar(cnn2)
        End Try
        Return ds
    End Function

#If False Then ' Repetida: se compila la copia de Informes.ControlChequesMataderoAjuste.vb
    ''' <summary>
    ''' Lists bank debits with bank, account, due date, slip number, beneficiary, amount and posting
    ''' status. Account and bank come through inner joins, so a debit without a matching account,
    ''' bank, type or currency is not listed.
    ''' </summary>
    Function infControlBancoCheques(ByVal direccion As String, ByVal empCodigo As Long, ByVal empDescripcion As String, ByVal desdeFecha As String, ByVal hastaFecha As String, ByVal condiciones As String) As DataSet

        Dim ds As New DataSet
        ds.ReadXml(direccion)
        cnn = ser.Abrir
        sql = ""
        ' The due date is dd/mm/yyyy text for display, while FECHAVENCIMIENTOORDEN keeps the
        ' datetime for sorting. condiciones must end with a space, since "ORDER BY" follows it
        ' directly.
        sql = "SELECT RTRIM(D.NUMCUENTA) AS NUMCUENTA, CONVERT(VARCHAR(10), D.FECHA, 103) AS FECHAVENCIMIENTO, CAST(D.FECHA AS DATETIME) AS FECHAVENCIMIENTOORDEN, " & _
          "RTRIM(TD.DESTIPODEBITO) AS TIPODEBITO, D.NUMBOLETA AS NUMBOLETA, RTRIM(D.NOMBREBENE) AS BENEFICIARIO, D.IMPORTE AS IMPORTE, " & _
          "RTRIM(B.NUMBANCO) AS NUMBANCO, RTRIM(B.DESBANCO) AS DESBANCO, RTRIM(M.NUMMONEDA) AS NUMMONEDA, RTRIM(M.DESMONEDA) AS DESMONEDA, " & _
          "CASE WHEN (SELECT COUNT(MA.CODDEBITO) FROM MOVIASIENTOMOVI MA WHERE MA.CODDEBITO = D.CODDEBITO) > 0 " & _
          "THEN 'Si' ELSE 'No' " & _
          "END AS CONTABILIZADO " & _
          "FROM DEBITOS D INNER JOIN CUENTABANCARIA CB ON D.CODBANCO = CB.CODBANCO AND D.NUMCUENTA = CB.NUMCUENTA " & _
          "INNER JOIN BANCO B ON B.CODBANCO = CB.CODBANCO INNER JOIN TIPODEBITO TD ON D.CODTIPODEBITO = TD.CODTIPODEBITO " & _
          "INNER JOIN MONEDA M ON CB.CODMONEDA = M.CODMONEDA " & _
          "WHERE D.CODEMPRESA = " & empCodigo & " " & condiciones & "ORDER BY FECHAVENCIMIENTOORDEN, NUMBOLETA "
        Try
            Dim i As Long = 0
            Dim dr As DataRow
            cmd = New SqlCommand()
            cmd.Connection = cnn
            cmd.CommandText = sql
            cmd.CommandTimeout = 999999999
            dar = cmd.ExecuteReader
            While dar.Read
                dr = ds.Tables("Detalle").NewRow
                dr.Item("Campo1") = dar("NUMBANCO")
                dr.Item("Campo2") = dar("DESBANCO")
                dr.Item("Campo3") = dar("FECHAVENCIMIENTO")
                dr.Item("Campo4") = dar("NUMCUENTA")
                dr.Item("Campo8") = dar("NUMBOLETA")
                dr.Item("Campo6") = dar("NUMMONEDA")
                dr.Item("Campo7") = dar("BENEFICIARIO")
                dr.Item("Campo12") = dar("CONTABILIZADO")
                dr.Item("Numero1") = dar("IMPORTE")
                ds.Tables("Detalle").Rows.Add(dr)
                i = 1
            End While
            dr = ds.Tables("Cabecera").NewRow()
            dr.Item("Campo1") = empDescripcion
            dr.Item("Campo4") = desdeFecha
            dr.Item("Campo5") = hastaFecha
            dr.Item("Numero1") = i
            ds.Tables("Cabecera").Rows.Add(dr)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            dar.Close()
            ser.Cerrar(cnn)
            ser.Cerrar(cnn2)
        End Try
        Return ds
    End Function
#End If
    ''' <summary>
    ''' Lists production orders with provider, total cost and posting status from MOVIASIENTOMOVI.
    ''' </summary>
    Function infControlOrdenProduccion(ByVal direccion As String, ByVal empCodigo As Long, ByVal empDescripcion As String, ByVal desdeSucursal As String, ByVal hastaSucursal As String, ByVal desdeFecha As String, ByVal hastaFecha As String, ByVal desSucursal1 As String, ByVal desSucursal2 As String, ByVal condiciones As String) As DataSet

        Dim ds As New DataSet
        ds.ReadXml(direccion)
        cnn = ser.Abrir
        sql = ""
        ' TOTALORDENPRODUCCION sums cost times quantity over the order's lines and rounds to whole
        ' units: 3 × 1.6 = 4.8 becomes 5. An order with no lines gives NULL.
        sql = " SELECT RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL, RTRIM(S.DESSUCURSAL) AS DESSUCURSAL, " & _
              " RTRIM(TC.NUMTIPOCOMPRO) AS NUMCOMPROBANTE, OP.NUMEROOP AS NUMEROOP, " & _
              " RTRIM(PR.NUMPROVEEDOR) AS NUMPROVEEDOR, (RTRIM(PR.APELLIDO) + ' ' + RTRIM(PR.NOMBRE)) AS PROVEEDOR, " & _
              " CONVERT(VARCHAR(10), OP.FECHAOP, 103) AS FECHAOP, " & _
              " CAST(OP.FECHAOP AS DATETIME) AS FECHAOPORDEN, " & _
              " RTRIM(M.NUMMONEDA) AS MONEDA, " & _
              " ROUND((SELECT SUM(D.COSTO * D.CANTIDAD) FROM ORDENPRODUCCIONDETALLE D WHERE D.CODORDENPRODUCCION = OP.CODORDENPRODUCCION),0) AS TOTALORDENPRODUCCION, " & _
              " CASE " & _
              " WHEN (SELECT COUNT(MA.CODORDENPRODUCCION) FROM MOVIASIENTOMOVI MA WHERE MA.CODORDENPRODUCCION = OP.CODORDENPRODUCCION) > 0 THEN 'Si' " & _
              " ELSE 'No' " & _
              " END AS CONTABILIZADO " & _
              " FROM ORDENPRODUCCION OP " & _
              " INNER JOIN SUCURSAL S ON OP.CODSUCURSAL = S.CODSUCURSAL " & _
              " INNER JOIN TIPOCOMPROBANTE TC ON OP.CODCOMPROBANTE = TC.CODCOMPROBANTE " & _
              " INNER JOIN PROVEEDOR PR ON OP.CODPROVEEDOR = PR.CODPROVEEDOR " & _
              " INNER JOIN MONEDA M ON OP.CODMONEDA = M.CODMONEDA " & _
              " WHERE OP.CODEMPRESA = " & empCodigo & "  " & condiciones & _
              "  ORDER BY NUMSUCURSAL, FECHAOPORDEN, NUMEROOP "
        Try
            Dim i As Long = 0
            Dim dr As DataRow
            cmd = New SqlCommand()
            cmd.Connection = cnn
            cmd.CommandText = sql
            cmd.CommandTimeout = 999999999
            dar = cmd.ExecuteReader
            While dar.Read
                dr = ds.Tables("Detalle").NewRow
                dr.Item("Campo1") = dar("NUMSUCURSAL")
                dr.Item("Campo2") = dar("DESSUCURSAL")
                dr.Item("Campo3") = dar("FECHAOP")
                dr.Item("Campo4") = dar("NUMCOMPROBANTE")
                dr.Item("Campo5") = dar("NUMEROOP")
                dr.Item("Campo6") = dar("NUMPROVEEDOR")
                dr.Item("Campo7") = dar("PROVEEDOR")
                dr.Item("Campo11") = dar("MONEDA")
                dr.Item("Campo12") = dar("CONTABILIZADO")
                ' The order number goes to Campo5 and the provider to Campo6 and Campo7.
                dr.Item("Numero1") = dar("TOTALORDENPRODUCCION")
                ds.Tables("Detalle").Rows.Add(dr)
                i = 1
            End While
            dr = ds.Tables("Cabecera").NewRow()
            dr.Item("Campo1") = empDescripcion
            dr.Item("Campo2") = desdeSucursal & " " & desSucursal1
            dr.Item("Campo3") = hastaSucursal & " " & desSucursal2
            dr.Item("Campo4") = desdeFecha
            dr.Item("Campo5") = hastaFecha
            dr.Item("Numero1") = i
            ds.Tables("Cabecera").Rows.Add(dr)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            If dar IsNot Nothing Then dar.Close()
            ser.Cerrar(cnn)
            ser.Cerrar(cnn2)
        End Try
        Return ds
    End Function
#If False Then ' Repetida: se compila la copia de Informes.ControlChequesMataderoAjuste.vb
    ''' <summary>
    ''' Lists slaughterhouse productions with their total value and posting status.
    ''' </summary>
    Function infControlProduccionMatadero(ByVal direccion As String, ByVal empCodigo As Long, ByVal empDescripcion As String, ByVal desdeSucursal As String, ByVal hastaSucursal As String, ByVal desdeFecha As String, ByVal hastaFecha As String, ByVal desSucursal1 As String, ByVal desSucursal2 As String, ByVal condiciones As String) As DataSet

        Dim ds As New DataSet
        ds.ReadXml(direccion)
        cnn = ser.Abrir
        sql = ""
        ' The total adds two rounded sums: weight × cost for intake lines tied to a purchase, and
        ' quantity × cost for the others. Each missing sum counts as 0. Example: 250 × 10 plus 3 ×
        ' 40 gives 2500 + 120 = 2620.
        sql = " SELECT RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL, RTRIM(S.DESSUCURSAL) AS DESSUCURSAL, " & _
              " P.NUMPRODUCCION AS NUMPRODUCCION, " & _
              " CONVERT(VARCHAR(10), P.FECHAPRODUCCION, 103) AS FECHAPRODUCCION, " & _
              " CAST(P.FECHAPRODUCCION AS DATETIME) AS FECHAPRODUCCIONORDEN, " & _
              " RTRIM(M.NUMMONEDA) AS MONEDA, " & _
              " ISNULL(ROUND((SELECT SUM(D.PESO * D.COSTO) FROM PRODUCCIONMATADEROINGRESO D " & _
              " WHERE D.CODPRODUCCION = P.CODPRODUCCION AND D.CODCOMPRA IS NOT NULL),0),0) + " & _
              " ISNULL(ROUND((SELECT SUM(D.CANTIDAD * D.COSTO) FROM PRODUCCIONMATADEROINGRESO D " & _
              " WHERE D.CODPRODUCCION = P.CODPRODUCCION AND D.CODCOMPRA IS NULL),0),0)" & _
              " AS TOTALPRODUCCION, " & _
              " CASE " & _
              " WHEN (SELECT COUNT(MA.CODPRODUCCIONMATADERO) FROM MOVIASIENTOMOVI MA WHERE MA.CODPRODUCCIONMATADERO = P.CODPRODUCCION) > 0 THEN 'Si' " & _
              " ELSE 'No' " & _
              " END AS CONTABILIZADO " & _
              " FROM PRODUCCIONMATADERO P " & _
              " INNER JOIN SUCURSAL S ON P.CODSUCURSAL = S.CODSUCURSAL " & _
              " INNER JOIN MONEDA M ON P.CODMONEDA = M.CODMONEDA " & _
              " WHERE P.CODEMPRESA = " & empCodigo & "  " & condiciones & " " & _
              " ORDER BY NUMSUCURSAL, FECHAPRODUCCION, NUMPRODUCCION "
        Try
            Dim i As Long = 0
            Dim dr As DataRow
            cmd = New SqlCommand()
            cmd.Connection = cnn
            cmd.CommandText = sql
            cmd.CommandTimeout = 999999999
            dar = cmd.ExecuteReader
            While dar.Read
                dr = ds.Tables("Detalle").NewRow
                dr.Item("Campo1") = dar("NUMSUCURSAL")
                dr.Item("Campo2") = dar("DESSUCURSAL")
                dr.Item("Campo3") = dar("FECHAPRODUCCION")
                dr.Item("Campo4") = dar("NUMPRODUCCION")
                dr.Item("Campo11") = dar("MONEDA")
                dr.Item("Campo12") = dar("CONTABILIZADO")
                dr.Item("Numero1") = dar("TOTALPRODUCCION")
                ds.Tables("Detalle").Rows.Add(dr)
                i = 1
            End While
            dr = ds.Tables("Cabecera").NewRow()
            dr.Item("Campo1") = empDescripcion
            dr.Item("Campo2") = desdeSucursal & " " & desSucursal1
            dr.Item("Campo3") = hastaSucursal & " " & desSucursal2
            dr.Item("Campo4") = desdeFecha
            dr.Item("Campo5") = hastaFecha
            dr.Item("Numero1") = i
            ds.Tables("Cabecera").Rows.Add(dr)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            dar.Close()
            ser.Cerrar(cnn)
            ser.Cerrar(cnn2)
        End Try
        Return ds
    End Function
#End If
    ''' <summary>
    ''' Lists bank deposits with account, deposit number, currency, amount, credit type and posting
    ''' status.
    ''' </summary>
    Function infControlBancoDeposito(ByVal direccion As String, ByVal empCodigo As Long, ByVal empDescripcion As String, ByVal desdeFecha As String, ByVal hastaFecha As String, ByVal condiciones As String) As DataSet

        Dim ds As New DataSet
        ds.ReadXml(direccion)
        cnn = ser.Abrir
        sql = ""
        ' IMPORTE adds the deposit's amount and its cash part: 500 + 200 = 700. condiciones must
        ' end with a space, since "ORDER BY" follows it directly.
        sql = "SELECT RTRIM(CB.NUMCUENTA) AS NUMCUENTA, RTRIM(C.NUMDEPOSITO) AS NUMDEPOSITO, " & _
           "RTRIM(M.NUMMONEDA) AS NUMMONEDA, (C.IMPORTE + C.EFECTIVO) AS IMPORTE, RTRIM(TC.DESTIPOCREDITO) AS DESTIPOCREDITO, " & _
           "CONVERT(VARCHAR(10), C.FECHA, 103) AS FECHA, CAST(C.FECHA AS DATETIME) AS FECHAORDEN, " & _
           "CASE WHEN (SELECT COUNT(MA.CODCREDITO) FROM MOVIASIENTOMOVI MA WHERE MA.CODCREDITO = C.CODCREDITO) > 0 " & _
           "THEN 'Si' ELSE 'No' " & _
           "END AS CONTABILIZADO " & _
           "FROM CREDITOS C INNER JOIN CUENTABANCARIA CB ON C.NUMCUENTA = CB.NUMCUENTA AND C.CODBANCO = CB.CODBANCO " & _
           "INNER JOIN BANCO B ON CB.CODBANCO = B.CODBANCO INNER JOIN MONEDA M ON CB.CODMONEDA = M.CODMONEDA " & _
           "INNER JOIN TIPOCREDITO TC ON C.CODTIPOCREDITO = TC.CODTIPOCREDITO " & _
           "WHERE C.CODEMPRESA = " & empCodigo & " " & condiciones & "ORDER BY FECHAORDEN, NUMDEPOSITO "
        Try
            Dim i As Long = 0
            Dim dr As DataRow
            cmd = New SqlCommand()
            cmd.Connection = cnn
            cmd.CommandText = sql
            cmd.CommandTimeout = 999999999
            dar = cmd.ExecuteReader
            While dar.Read
                dr = ds.Tables("Detalle").NewRow
                dr.Item("Campo3") = dar("FECHA")
                dr.Item("Campo8") = dar("NUMCUENTA")
                dr.Item("Campo6") = dar("NUMDEPOSITO")
                dr.Item("Campo10") = dar("NUMMONEDA")
                dr.Item("Campo12") = dar("CONTABILIZADO")
                dr.Item("Numero1") = dar("IMPORTE")
                dr.Item("Campo5") = dar("DESTIPOCREDITO")
                ds.Tables("Detalle").Rows.Add(dr)
                i = 1
            End While
            dr = ds.Tables("Cabecera").NewRow()
            dr.Item("Campo1") = empDescripcion
            dr.Item("Campo4") = desdeFecha
            dr.Item("Campo5") = hastaFecha
            dr.Item("Numero1") = i
            ds.Tables("Cabecera").Rows.Add(dr)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            If dar IsNot Nothing Then dar.Close()
            ser.Cerrar(cnn)
            ser.Cerrar(cnn2)
        End Try
        Return ds
    End Function
#If False Then ' Repetida: se compila la copia de Informes.ControlChequesMataderoAjuste.vb
    Function infControlAjuste(ByVal direccion As String, ByVal empCodigo As Long, ByVal empDescripcion As String, ByVal desdeSucursal As String, ByVal hastaSucursal As String, ByVal desdeFecha As String, ByVal hastaFecha As String, ByVal desSucursal1 As String, ByVal desSucursal2 As String, ByVal condiciones As String) As DataSet

        ' Lists stock adjustments with concept, currency, total cost and posting status.
        Dim ds As New DataSet
        ds.ReadXml(direccion)
        cnn = ser.Abrir
        sql = ""
        ' The inner joins drop adjustments whose voucher type, branch, concept or currency has no
        ' row.
        sql = "SELECT RTRIM(TC.NUMTIPOCOMPRO) AS NUMCOMPROBANTE, RTRIM(A.NUMAJUSTE) AS NUMAJUSTE, " & _
              "RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL, RTRIM(S.DESSUCURSAL) AS DESSUCURSAL," & _
              "RTRIM(C.DESCONCEPTO) AS DESCONCEPTO, " & _
              "RTRIM(M.NUMMONEDA) AS MONEDA, A.TOTALCOSTOAJUSTE AS TOTALAJUSTE, " & _
              "CONVERT(VARCHAR(10), A.FECHAAJUSTE, 103) AS FECHAAJUSTE, " & _
              "CASE WHEN (SELECT COUNT(MA.CODAJUSTE) FROM MOVIASIENTOMOVI MA " & _
              "WHERE MA.CODAJUSTE = A.CODAJUSTE) > 0 " & _
              "THEN 'Si' " & _
              "ELSE 'No' " & _
              "END AS CONTABILIZADO " & _
              "FROM AJUSTE A " & _
              "INNER JOIN TIPOCOMPROBANTE TC ON A.CODCOMPROBANTE = TC.CODCOMPROBANTE " & _
              "INNER JOIN SUCURSAL S ON A.CODSUCURSAL = S.CODSUCURSAL " & _
              "INNER JOIN CONCEPTO C ON A.CODCONCEPTO = C.CODCONCEPTO " & _
              "INNER JOIN MONEDA M ON A.CODMONEDA = M.CODMONEDA " & _
              "WHERE A.CODEMPRESA = " & empCodigo & " " & condiciones & "ORDER BY NUMSUCURSAL, FECHAAJUSTE, NUMAJUSTE "
        Try
            Dim i As Long = 0
            Dim dr As DataRow
            cmd = New SqlCommand()
            cmd.Connection = cnn
            cmd.CommandText = sql
            cmd.CommandTimeout = 999999999
            dar = cmd.ExecuteReader
            While dar.Read
                dr = ds.Tables("Detalle").NewRow
                dr.Item("Campo1") = dar("NUMSUCURSAL")
                dr.Item("Campo2") = dar("DESSUCURSAL")
                dr.Item("Campo3") = dar("FECHAAJUSTE")
                dr.Item("Campo4") = dar("NUMCOMPROBANTE")
                dr.Item("Campo5") = dar("NUMAJUSTE")
                dr.Item("Campo7") = dar("DESCONCEPTO")
                dr.Item("Campo11") = dar("MONEDA")
                dr.Item("Campo12") = dar("CONTABILIZADO")
                dr.Item("Numero1") = dar("TOTALAJUSTE")
                ds.Tables("Detalle").Rows.Add(dr)
                i = 1
            End While
            dr = ds.Tables("Cabecera").NewRow()
            dr.Item("Campo1") = empDescripcion
            dr.Item("Campo2") = desdeSucursal & " " & desSucursal1
            dr.Item("Campo3") = hastaSucursal & " " & desSucursal2
            dr.Item("Campo4") = desdeFecha
            dr.Item("Campo5") = hastaFecha
            dr.Item("Numero1") = i
            ds.Tables("Cabecera").Rows.Add(dr)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            dar.Close()
            ser.Cerrar(cnn)
            ser.Cerrar(cnn2)
        End Try
        Return ds
    End Function
#End If
    ''' <summary>
    ''' Lists branch transfers with origin and destination branches, total cost and posting status.
    ''' </summary>
    Function infControlTransferencia(ByVal direccion As String, ByVal empCodigo As Long, ByVal empDescripcion As String, ByVal desdeSucursal As String, ByVal hastaSucursal As String, ByVal desdeFecha As String, ByVal hastaFecha As String, ByVal desSucursal1 As String, ByVal desSucursal2 As String, ByVal condiciones As String) As DataSet

        Dim ds As New DataSet
        ds.ReadXml(direccion)
        cnn = ser.Abrir
        sql = ""
        ' The total is average cost times transferred quantity summed over the lines and rounded
        ' to whole units. SD supplies the destination branch name through SUCURSALDESTINO.
        sql = "SELECT RTRIM(TC.NUMTIPOCOMPRO) AS NUMCOMPROBANTE, RTRIM(TC.DESCOMPROBANTE) AS DESCOMPROBANTE, RTRIM(TR.NUMTRANSFERENCIA) AS NUMTRANSFERENCIA, " & _
              "RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL, RTRIM(S.DESSUCURSAL) AS DESSUCURSAL,RTRIM(SD.DESSUCURSAL) AS DESSUCURSALDESTINO, " & _
              "RTRIM(M.NUMMONEDA) AS NUMMONEDA, ROUND((SELECT SUM(TRD.COSTOPROMEDIO * TRD.CANTIDADTRANFERENCIA) FROM TRANSFERENCIASDETALLE TRD " & _
              "WHERE TRD.CODTRANSFERENCIA = TR.CODTRANSFERENCIA),0) AS TOTALTRANSFERENCIA, " & _
              "CONVERT(VARCHAR(10), TR.FECHATRANSFERENCIA, 103) AS FECHATRANSFERENCIA, CAST(TR.FECHATRANSFERENCIA AS DATETIME) AS FECHATRANSFERENCIAORDEN, " & _
              "CASE WHEN (SELECT COUNT(MA.CODTRANSFERENCIA) FROM MOVIASIENTOMOVI MA WHERE MA.CODTRANSFERENCIA = TR.CODTRANSFERENCIA) > 0 " & _
              "THEN 'Si' ELSE 'No' " & _
              "END AS CONTABILIZADO " & _
              "FROM TRANFERENCIA TR INNER JOIN TIPOCOMPROBANTE TC ON TR.CODCOMPROBANTE = TC.CODCOMPROBANTE " & _
              "INNER JOIN SUCURSAL S ON TR.CODSUCURSAL = S.CODSUCURSAL INNER JOIN MONEDA M ON TR.CODMONEDA = M.CODMONEDA " & _
              "INNER JOIN SUCURSAL SU ON TR.CODSUCURSAL = SU.CODSUCURSAL INNER JOIN SUCURSAL SD ON TR.SUCURSALDESTINO = SD.CODSUCURSAL " & _
              "WHERE TR.CODEMPRESA = " & empCodigo & " " & condiciones & "ORDER BY NUMSUCURSAL, FECHATRANSFERENCIAORDEN, NUMTRANSFERENCIA"
        Try
            Dim i As Long = 0
            Dim dr As DataRow
            cmd = New SqlCommand()
            cmd.Connection = cnn
            cmd.CommandText = sql
            cmd.CommandTimeout = 999999999
            dar = cmd.ExecuteReader
            While dar.Read
                dr = ds.Tables("Detalle").NewRow
                dr.Item("Campo1") = dar("NUMSUCURSAL")
                dr.Item("Campo2") = dar("DESSUCURSAL")
                dr.Item("Campo3") = dar("FECHATRANSFERENCIA")
                dr.Item("Campo4") = dar("NUMCOMPROBANTE")
                dr.Item("Campo6") = dar("DESCOMPROBANTE")
                dr.Item("Campo5") = dar("NUMTRANSFERENCIA")
                ' The destination branch name goes to Campo7, next to the origin branch in Campo1
                ' and Campo2.
                dr.Item("Campo7") = dar("DESSUCURSALDESTINO")
                dr.Item("Campo11") = dar("NUMMONEDA")
                dr.Item("Campo12") = dar("CONTABILIZADO")
                dr.Item("Numero1") = dar("TOTALTRANSFERENCIA")
                ds.Tables("Detalle").Rows.Add(dr)
                i = 1
            End While
            dr = ds.Tables("Cabecera").NewRow()
            dr.Item("Campo1") = empDescripcion
            dr.Item("Campo2") = desdeSucursal & " " & desSucursal1
            dr.Item("Campo3") = hastaSucursal & " " & desSucursal2
            dr.Item("Campo4") = desdeFecha
            dr.Item("Campo5") = hastaFecha
            dr.Item("Numero1") = i
            ds.Tables("Cabecera").Rows.Add(dr)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            If dar IsNot Nothing Then dar.Close()
            ser.Cerrar(cnn)
            ser.Cerrar(cnn2)
        End Try
        Return ds
    End Function

    ''' <summary>
    ''' Lists returns to providers with total and posting status.
    ''' MOVIASIENTOMOVI.CODDEVOLUCIONCOMPRA is matched against the return's code.
    ''' </summary>
    Function infControlDevolucionCompras(ByVal direccion As String, ByVal empCodigo As Long, ByVal empDescripcion As String, ByVal desdeSucursal As String, ByVal hastaSucursal As String, ByVal desdeFecha As String, ByVal hastaFecha As String, ByVal desSucursal1 As String, ByVal desSucursal2 As String, ByVal condiciones As String) As DataSet

        Dim ds As New DataSet
        ds.ReadXml(direccion)
        cnn = ser.Abrir
        sql = ""
        ' Same 20-character zero padding of the return number as the sales-return report, used as
        ' the last sort key.
        sql = "SELECT REPLICATE('0',20-LEN(RTRIM(D.NUMDEVOLUCION))) + LTRIM(RTRIM(D.NUMDEVOLUCION)) AS NUMDEVOLUCIONORDEN, " & _
              "RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL, RTRIM(S.DESSUCURSAL) AS DESSUCURSAL, " & _
              "RTRIM(TC.NUMTIPOCOMPRO) AS NUMCOMPROBANTE, RTRIM(TC.DESCOMPROBANTE) AS DESCOMPROBANTE, " & _
              "D.NUMDEVOLUCION, " & _
              "RTRIM(PR.NUMPROVEEDOR) AS NUMPROVEEDOR, " & _
              "(RTRIM(PR.APELLIDO) + ' ' + RTRIM(PR.NOMBRE)) AS PROVEEDOR, " & _
              "CONVERT(VARCHAR(10), D.FECHADEVOLUCION, 103) AS FECHADEVOLUCION, " & _
              "CAST(D.FECHADEVOLUCION AS DATETIME) AS FECHADEVOLUCIONORDEN, " & _
              "RTRIM(M.NUMMONEDA) AS MONEDA, " & _
              "D.TOTALDEVOLUCION AS TOTALDEVOLUCION, RTRIM(D.NUMDEVOLUCION) AS NUMDEVOLUCION, " & _
              "CASE WHEN (SELECT COUNT(MA.CODDEVOLUCIONCOMPRA) FROM MOVIASIENTOMOVI MA WHERE MA.CODDEVOLUCIONCOMPRA = D.CODDEVOLUCION) > 0 " & _
              "THEN 'Si' " & _
              "ELSE 'No' " & _
              "END AS CONTABILIZADO " & _
              "FROM DEVOLUCIONCOMPRA D, SUCURSAL S, TIPOCOMPROBANTE TC, PROVEEDOR PR, MONEDA M " & _
              "WHERE D.CODSUCURSAL = S.CODSUCURSAL AND D.CODCOMPROBANTE = TC.CODCOMPROBANTE " & _
              "AND D.CODPROVEEDOR = PR.CODPROVEEDOR AND D.CODMONEDA = M.CODMONEDA AND D.CODEMPRESA = " & empCodigo & " " & condiciones & _
              "ORDER BY NUMSUCURSAL, FECHADEVOLUCIONORDEN, NUMDEVOLUCIONORDEN"
        Try
            Dim i As Long = 0
            Dim dr As DataRow
            cmd = New SqlCommand()
            cmd.Connection = cnn
            cmd.CommandText = sql
            cmd.CommandTimeout = 999999999
            dar = cmd.ExecuteReader
            While dar.Read
                dr = ds.Tables("Detalle").NewRow
                dr.Item("Campo1") = dar("NUMSUCURSAL")
                dr.Item("Campo2") = dar("DESSUCURSAL")
                dr.Item("Campo3") = dar("FECHADEVOLUCION")
                dr.Item("Campo4") = dar("NUMCOMPROBANTE")
                dr.Item("Campo5") = dar("NUMDEVOLUCION")
                dr.Item("Campo6") = dar("NUMPROVEEDOR")
                dr.Item("Campo7") = dar("PROVEEDOR")
                dr.Item("Campo8") = dar("NUMDEVOLUCION")
                dr.Item("Campo11") = dar("MONEDA")
                dr.Item("Campo12") = dar("CONTABILIZADO")
                dr.Item("Numero1") = dar("TOTALDEVOLUCION")
                ds.Tables("Detalle").Rows.Add(dr)
                i = 1
            End While
            dr = ds.Tables("Cabecera").NewRow()
            dr.Item("Campo1") = empDescripcion
            dr.Item("Campo2") = desdeSucursal & " " & desSucursal1
            dr.Item("Campo3") = hastaSucursal & " " & desSucursal2
            dr.Item("Campo4") = desdeFecha
            dr.Item("Campo5") = hastaFecha
            dr.Item("Numero1") = i
            ds.Tables("Cabecera").Rows.Add(dr)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            If dar IsNot Nothing Then dar.Close()
            ser.Cerrar(cnn)
        End Try
        Return ds
    End Function

End Class
