' Builds report DataSets for the company list, the chart of accounts, journal-entry listings and
' the purchase subjournal. Each function loads a table layout from the XML file at Direccion and
' writes its filter parameters into a header table. It then fills a detail table from a SQL query
' over a connection opened by ser.Abrir, and returns the DataSet. The connection, command, reader
' and SQL text live in the instance fields cnn, cmd, dar and sql, so only one of these functions
' may run at a time on a given Informes object. The journal and subjournal functions also reuse
' the instance field ds and call Dispose on the DataSet that the previous such call left there.
Imports System.Data.SqlClient
Partial Public Class Informes

#Region "   Variables   "

#If False Then ' Campos repetidos: se declaran en Informes.vb
    Private ser As New BD.ABD

    Private Funcion As New Funcion.Funcion
    Private sentFuncion As New Funcion.Cadenas
    Private sentfuncion1 As New Funcion.Funcion
#End If
    Private Orden As Int64

    'Tablas Temporales para informes

#End Region

#Region "   Informe de Empresa   "
    ''' <summary>
    ''' Lists every row of EMPRESA, with no filter on company, into table Detalle as Campo1 to
    ''' Campo7. It then adds one Cabecera row holding EmpDescripcion and the number of companies
    ''' read. The XML at Direccion must define both tables with those column names, or the row
    ''' assignments throw.
    ''' </summary>
    Public Function InfEmpresa(ByVal Direccion As String, ByVal EmpCodigo As Int64, ByVal EmpDescripcion As String, ByVal SucCodigo As Int64, ByVal SucDescripcion As String) As DataSet
        Dim ds As New DataSet
        ' ReadXml supplies the table and column layout; any rows the file already holds stay in
        ' the DataSet ahead of those added below.
        ds.ReadXml(Direccion)

        cnn = ser.Abrir
        sql = "" : sql = "SELECT CODEMPRESA, RTRIM(NOMFANTASIA) AS NOMFANTASIA, RTRIM(NOMCONTRIBUYENTE) AS NOMCONTRIBUYENTE, RTRIM(RUCCONTRIBUYENTE) AS RUCCONTRIBUYENTE, " & _
        " RTRIM(DESEMPRESA) AS DESEMPRESA, RTRIM(DIRECCION) AS DIRECCION, RTRIM(TELEFONO) AS TELEFONO FROM EMPRESA"
        With cmd
            cmd = New SqlClient.SqlCommand(sql, cnn)
            dar = Nothing
            Dim drow As System.Data.DataRow
            Dim cont As Int64 = 0
            Try
                dar = cmd.ExecuteReader
                While dar.Read = True
                    drow = ds.Tables("Detalle").NewRow
                    drow("Campo1") = dar("CODEMPRESA")
                    drow("Campo2") = dar("NOMFANTASIA")
                    drow("Campo3") = dar("NOMCONTRIBUYENTE")
                    drow("Campo4") = dar("RUCCONTRIBUYENTE")
                    drow("Campo5") = dar("DESEMPRESA")
                    drow("Campo6") = dar("DIRECCION")
                    drow("Campo7") = dar("TELEFONO")
                    ds.Tables("Detalle").Rows.Add(drow)
                    ' cont ends as the number of companies copied; with an empty EMPRESA it stays
                    ' 0 and the header still gets its row.
                    cont = cont + 1
                End While
                drow = ds.Tables("Cabecera").NewRow

                drow("Campo1") = EmpDescripcion
                drow("Numero1") = cont
                ds.Tables("Cabecera").Rows.Add(drow)

            Catch
                Throw
            Finally
                ' Runs on success and on error: the reader is closed before the connection is
                ' handed to ser.Cerrar. The Catch above only rethrows, so a database error reaches
                ' the caller after this cleanup.
                If dar IsNot Nothing Then dar.Close()
                ser.Cerrar(cnn)
            End Try
        End With
        Return ds
    End Function
#End Region

#Region "   Informe de Plan de Cuentas   "

    ''' <summary>
    ''' Returns the company's chart of accounts. Table 0 gets one parameter row, and table 1 gets
    ''' one row per plancuentas account of EmpCodigo, sorted by a padded account key and with
    ''' descriptions indented by level.
    ''' </summary>
    Public Function InfPlanDeCuentas(ByVal Direccion As String, _
                                        ByVal EmpCodigo As Int64, _
                                        ByVal EmpDescripcion As String, _
                                        ByVal SucCodigo As Int64, _
                                        ByVal SucDescripcion As String) As DataSet

        Dim ds As New DataSet
        ds.ReadXml(Direccion)

        'Ingreso manualmente los Parametros 
        Dim Cont As Int64 = 0
        Dim drow As DataRow
        ' The body runs exactly once, since Cont is 1 after the first pass, so table 0 always gets
        ' a single parameter row.
        Do
            drow = ds.Tables(0).NewRow
            drow("EmpCodigo") = EmpCodigo
            drow("EmpDescripcion") = EmpDescripcion
            drow("SucCodigo") = SucCodigo
            drow("SucDescripcion") = SucDescripcion
            ds.Tables(0).Rows.Add(drow)
            Cont = Cont + 1
        Loop Until Cont > 0

        Dim Cont1 As Int64 = 0
        cnn = ser.Abrir
        ' Cuenta right-pads numplancuenta with zeros so that text order follows the account tree.
        ' Lengths 1, 3, 5 and 7 all reach 13 characters, so 1 becomes 1000000000000 and 101
        ' becomes 1010000000000, which sorts right after its parent. Length 10 is kept as is; any
        ' other length matches no WHEN, gives NULL and sorts first. NivelCuenta is the level digit
        ' behind four spaces. A tipocuenta or asentable of 1 gives Sí; anything else, NULL
        ' included, gives No.
        sql = "" : sql = "select codplancuenta, numplancuenta, " & _
        "case len(numplancuenta) " & _
          "when 1 then cast(numplancuenta as varchar(18)) + '000000000000' " & _
                 "when 3 then cast(numplancuenta as varchar(18)) + '0000000000' " & _
                 "when 5 then cast(numplancuenta as varchar(18)) + '00000000' " & _
                 "when 7 then cast(numplancuenta as varchar(18)) + '000000' " & _
                 "when 10 then cast(numplancuenta as varchar(18)) + '' end as Cuenta, " & _
            "'    ' + cast(nivelcuenta as varchar(1)) as NivelCuenta, " & _
            "rtrim(desplancuenta) as desplancuenta, " & _
            "case tipocuenta when 1 then '   Sí' else '   No' end as Orden,  " & _
            "case asentable when 1 then '      Sí' else '      No' end as Imputable " & _
            "from plancuentas where codempresa = " & EmpCodigo & " order by Cuenta"
        With cmd
            cmd = New SqlClient.SqlCommand(sql, cnn)
            dar = Nothing
            Try
                dar = cmd.ExecuteReader
                Cont1 = 0
                While dar.Read = True
                    drow = ds.Tables(1).NewRow
                    ' CodCuenta takes the raw account number; the padded Cuenta only drives the
                    ' ORDER BY.
                    drow("CodCuenta") = dar("NumPlanCuenta")
                    drow("DesCuenta") = dar("DesPlanCuenta")
                    drow("Orden") = dar("Orden")
                    drow("Imputable") = dar("Imputable")
                    drow("Nivel") = dar("NivelCuenta")
                    ds.Tables(1).Rows.Add(drow)
                    Cont1 = Cont1 + 1
                End While
            Catch
                Throw
            Finally
                If dar IsNot Nothing Then dar.Close()
                ser.Cerrar(cnn)
                ser.Cerrar(cnn)
            End Try
        End With
        ' Second pass indents each description by level so the report shows the tree: level 2 gets
        ' 3 leading spaces, 3 gets 7, 4 gets 11 and 5 gets 15, four more per level. Level 1 and
        ' any other value are left unchanged.
        Dim x As Integer = 0
        For x = 0 To ds.Tables(1).Rows.Count - 1
            Select Case ds.Tables(1).Rows(x).Item("Nivel")

                Case 2
                    ds.Tables(1).Rows(x).Item("DesCuenta") = "   " & ds.Tables(1).Rows(x).Item("DesCuenta")
                Case 3
                    ds.Tables(1).Rows(x).Item("DesCuenta") = "       " & ds.Tables(1).Rows(x).Item("DesCuenta")
                Case 4
                    ds.Tables(1).Rows(x).Item("DesCuenta") = "           " & ds.Tables(1).Rows(x).Item("DesCuenta")
                Case 5
                    ds.Tables(1).Rows(x).Item("DesCuenta") = "               " & ds.Tables(1).Rows(x).Item("DesCuenta")
            End Select
        Next

        Return ds

    End Function

    ''' <summary>
    ''' Same report as InfPlanDeCuentas, but for a model chart in table planes selected by
    ''' Codigo_de_Modelo. The model code and description go into the header's EmpCodigo and
    ''' EmpDescripcion columns, so one XML layout serves both reports.
    ''' </summary>
    Public Function InfPlanDeCuentasModelo(ByVal Direccion As String, _
                                           ByVal EmpCodigo As Int64, _
                                           ByVal EmpDescripcion As String, _
                                           ByVal SucCodigo As Int64, _
                                           ByVal SucDescripcion As String, _
                                           ByVal Codigo_de_Modelo As Int64, _
                                           ByVal Descripcion_Modelo As String) As DataSet

        Dim ds As New DataSet
        ds.ReadXml(Direccion)

        'Ingreso manualmente los Parametros 
        Dim Cont As Int64 = 0
        Dim drow As DataRow
        Do
            drow = ds.Tables(0).NewRow
            drow("EmpCodigo") = Codigo_de_Modelo
            drow("EmpDescripcion") = Descripcion_Modelo
            drow("SucCodigo") = SucCodigo
            drow("SucDescripcion") = SucDescripcion
            ds.Tables(0).Rows.Add(drow)
            Cont = Cont + 1
        Loop Until Cont > 0

        Dim cont1 As Int64 = 0
        cnn = ser.Abrir
        ' Every column is aliased to the names read by InfPlanDeCuentas (numplancuenta,
        ' desplancuenta, NivelCuenta, Orden, Imputable), so the row copy below is identical. The
        ' zero padding, level text and Sí/No rules are the same as there.
        sql = "" : sql = "select codplancuentamod as codplancuenta, numplancuentamod as numplancuenta, " & _
            " case len(numplancuentamod) " & _
            "when 1 then cast(numplancuentamod as varchar(18)) + '000000000000' " & _
            "when 3 then cast(numplancuentamod as varchar(18)) + '0000000000' " & _
            "when 5 then cast(numplancuentamod as varchar(18)) + '00000000' " & _
            "when 7 then cast(numplancuentamod as varchar(18)) + '000000' " & _
            "when 10 then cast(numplancuentamod as varchar(18)) + '' end as Cuenta, " & _
            " '    ' + cast(nivelcuentamod as varchar(1)) as NivelCuenta, " & _
            "rtrim(desplancuentamod) as desplancuenta, " & _
            " case tipocuentamod when 1 then '   Sí' else '   No' end as Orden, " & _
            "  case asentablemod when 1 then '      Sí' else '      No' end as Imputable" & _
            " from planes  where codmodelo = " & Codigo_de_Modelo & "  order by Cuenta "


        With cmd

            cmd = New SqlClient.SqlCommand(sql, cnn)
            dar = Nothing
            Try
                dar = cmd.ExecuteReader
                cont1 = 0
                While dar.Read = True
                    drow = ds.Tables(1).NewRow
                    drow("CodCuenta") = dar("NumPlanCuenta")
                    drow("DesCuenta") = dar("DesPlanCuenta")
                    drow("Orden") = dar("Orden")
                    drow("Imputable") = dar("Imputable")
                    drow("Nivel") = dar("NivelCuenta")
                    ds.Tables(1).Rows.Add(drow)
                    cont1 = cont1 + 1
                End While
            Catch
                Throw
            Finally
                If dar IsNot Nothing Then dar.Close()
                ser.Cerrar(cnn)
                ser.Cerrar(cnn)
            End Try
        End With
        Dim x As Integer = 0
        For x = 0 To ds.Tables(1).Rows.Count - 1
            ' Same level indentation as in InfPlanDeCuentas: 3, 7, 11 or 15 spaces for levels 2 to
            ' 5.
            Select Case ds.Tables(1).Rows(x).Item("Nivel")

                Case 2
                    ds.Tables(1).Rows(x).Item("DesCuenta") = "   " & ds.Tables(1).Rows(x).Item("DesCuenta")
                Case 3
                    ds.Tables(1).Rows(x).Item("DesCuenta") = "       " & ds.Tables(1).Rows(x).Item("DesCuenta")
                Case 4
                    ds.Tables(1).Rows(x).Item("DesCuenta") = "           " & ds.Tables(1).Rows(x).Item("DesCuenta")
                Case 5
                    ds.Tables(1).Rows(x).Item("DesCuenta") = "               " & ds.Tables(1).Rows(x).Item("DesCuenta")
            End Select
        Next
        Return ds

    End Function

#End Region

#Region "   Informe Control de Asientos   "

    ''' <summary>
    ''' Lists every entry line (detasiento) joined to its account and its journal entry for
    ''' EmpCodigo, filtered by Criterio. Criterio 1 uses the entry number range plus the entry date
    ''' range, 2 the entry date and 3 the save date (fecgra). Cabecera gets one row with the
    ''' parameters and a readable criterion name. Detalle gets one row per entry line, ordered by
    ''' date, entry number and line.
    ''' </summary>
    Function InfControlDeAsientos(ByVal Direccion As String, _
                                  ByVal EmpCodigo As Int64, _
                                  ByVal EmpDescripcion As String, _
                                  ByVal SucCodigo As Int64, _
                                  ByVal SucDescripcion As String, _
                                  ByVal Criterio As Int16, _
                                  ByVal Desde As String, _
                                  ByVal Hasta As String, _
                                  Optional ByVal Desde_Fecha As String = "", _
                                  Optional ByVal Hasta_Fecha As String = "") As DataSet

        ' ds is the instance field, so the DataSet from the previous call is disposed here and a
        ' fresh one is loaded from the XML layout.
        ds.Dispose()
        ds = New DataSet
        ds.ReadXml(Direccion)
        'Ingreso manualmente los Parametros 
        Dim Cont As Int64 = 0
        Dim drow As DataRow
        Do
            drow = ds.Tables("Cabecera").NewRow
            drow("EmpCodigo") = EmpCodigo
            drow("EmpDescripcion") = EmpDescripcion
            drow("SucCodigo") = SucCodigo
            drow("SucDescripcion") = SucDescripcion
            ' A Criterio outside 1 to 3 leaves the Criterio column unset and, further down, adds
            ' no range filter, so every entry line of the company is listed.
            Select Case Criterio
                Case 1 : drow("Criterio") = "Nro. de Asiento"
                Case 2 : drow("Criterio") = "Fecha de Asiento"
                Case 3 : drow("Criterio") = "Fecha de Grabación"
            End Select
            drow("Desde") = Desde
            drow("Hasta") = Hasta
            ds.Tables("Cabecera").Rows.Add(drow)
            Cont = Cont + 1
        Loop Until Cont > 0

        Dim Cont2 As Int64 = 0

        cnn = ser.Abrir
        sql = ""
        ' The three tables are joined in the WHERE clause. EmpCodigo is an Int64 and enters the
        ' text as a number, while the range values go in as parameters.
        sql = "select asie.fechaasiento, d.codasiento, asie.numasiento, d.coddetasiento, p.numplancuenta, " & _
          "rtrim(p.desplancuenta) as desplancuenta, rtrim(d.comentario) as comentario, d.imported, d.importeh " & _
          "from detasiento d, plancuentas p, asientos asie " & _
          "where p.codplancuenta = d.codplancuenta and d.codasiento = asie.codasiento " & _
          " and asie.codempresa = " & EmpCodigo & " "

        Select Case Criterio
            Case 1 'Nro de Asiento
                sql += "  and asie.numasiento >= @Desde" & _
                  " and asie.numasiento <= @Hasta "
                ' With Criterio 1 the range from Desde_Fecha and Hasta_Fecha applies on top of the
                ' entry number range.
                sql += "  and asie.fechaasiento >= @DesdeFecha" & _
                   " and asie.fechaasiento <= @HastaFecha "
            Case 2 'Fecha de Asiento
                sql += "  and asie.fechaasiento >= @Desde" & _
                   " and asie.fechaasiento <= @Hasta "
            Case 3 'Fecha de Grabacion
                ' The upper bound is midnight at the start of the day after @Hasta. DATEDIFF(day,
                ' 0, @Hasta) counts whole days, and adding one and converting back drops any time
                ' part. A record saved at 18:30 on the Hasta day therefore still falls below the
                ' bound.
                sql += "  and asie.fecgra >= @Desde" & _
                   " and asie.fecgra < DATEADD(day, DATEDIFF(day, 0, @Hasta) + 1, 0) "
        End Select

        sql += "  order by  asie.fechaasiento, asie.numasiento, d.coddetasiento "

        With cmd
            cmd = New SqlClient.SqlCommand(sql, cnn)
            ' All four parameters are added whatever the criterion, and the query text decides
            ' which ones it reads. Nothing is turned into an empty string so each parameter has a
            ' value. They are sent as strings, and SQL Server converts them when comparing them to
            ' the columns.
            cmd.Parameters.AddWithValue("@Desde", If(Desde, ""))
            cmd.Parameters.AddWithValue("@Hasta", If(Hasta, ""))
            cmd.Parameters.AddWithValue("@DesdeFecha", If(Desde_Fecha, ""))
            cmd.Parameters.AddWithValue("@HastaFecha", If(Hasta_Fecha, ""))
            dar = Nothing
            Try
                dar = cmd.ExecuteReader
                Cont2 = 0
                While dar.Read = True
                    drow = ds.Tables("Detalle").NewRow
                    drow("Fecha") = dar("fechaasiento")
                    drow("NroAsiento") = dar("numasiento")
                    drow("Linea") = dar("coddetasiento")
                    drow("Codigo") = dar("numplancuenta")
                    drow("Descripcion") = dar("desplancuenta")
                    drow("DetalleAsiento") = dar("comentario")
                    drow("Debito") = dar("imported")
                    drow("Haber") = dar("importeh")
                    ds.Tables("Detalle").Rows.Add(drow)
                    Cont2 = Cont2 + 1
                End While
            Catch
                Throw
            Finally
                If dar IsNot Nothing Then dar.Close()
                ser.Cerrar(cnn)
                ser.Cerrar(cnn)
            End Try
        End With

        Return ds
    End Function

#End Region

#Region "   Informe Libro Diario    "

    ''' <summary>
    ''' Same query and header as InfControlDeAsientos. Here the date criteria use BETWEEN with
    ''' explicit start and end times instead of DATEADD, and the Criterio 1 date range also uses
    ''' BETWEEN.
    ''' </summary>
    Function InfLibroDiario(ByVal Direccion As String, _
                            ByVal EmpCodigo As Int64, _
                            ByVal EmpDescripcion As String, _
                            ByVal SucCodigo As Int64, _
                            ByVal SucDescripcion As String, _
                                  ByVal Criterio As Int16, _
                                  ByVal Desde As String, _
                                  ByVal Hasta As String, _
                                  Optional ByVal Desde_Fecha As String = "", _
                                  Optional ByVal Hasta_Fecha As String = "") As DataSet

        ' Disposes the DataSet left in the ds field by the previous call before loading a fresh
        ' layout.
        ds.Dispose()
        ds = New DataSet
        ds.ReadXml(Direccion)
        'Ingreso manualmente los Parametros 
        Dim Cont As Int64 = 0
        Dim drow As DataRow
        Do
            drow = ds.Tables("Cabecera").NewRow
            drow("EmpCodigo") = EmpCodigo
            drow("EmpDescripcion") = EmpDescripcion
            drow("SucCodigo") = SucCodigo
            drow("SucDescripcion") = SucDescripcion
            Select Case Criterio
                Case 1 : drow("Criterio") = "Nro. de Asiento"
                Case 2 : drow("Criterio") = "Fecha de Asiento"
                Case 3 : drow("Criterio") = "Fecha de Grabación"
            End Select
            drow("Desde") = Desde
            drow("Hasta") = Hasta
            ds.Tables("Cabecera").Rows.Add(drow)
            Cont = Cont + 1
        Loop Until Cont > 0

        Dim Cont2 As Int64 = 0

        cnn = ser.Abrir
        sql = ""
        sql = "select asie.fechaasiento, d.codasiento, asie.numasiento, d.coddetasiento, p.numplancuenta, " & _
          "rtrim(p.desplancuenta) as desplancuenta, rtrim(d.comentario) as comentario, d.imported, d.importeh " & _
          "from detasiento d, plancuentas p, asientos asie " & _
          "where p.codplancuenta = d.codplancuenta and d.codasiento = asie.codasiento " & _
          " and asie.codempresa = " & EmpCodigo & " "

        Select Case Criterio
            Case 1 'Nro de Asiento
                sql += "  and asie.numasiento >= @Desde" & _
                  " and asie.numasiento <= @Hasta "
                ' Desde_Fecha and Hasta_Fecha get no time suffix, so they are compared exactly as
                ' passed.
                sql += "  and asie.fechaasiento BETWEEN @DesdeFecha" & _
                   " and  @HastaFecha "
            Case 2 'Fecha de Asiento
                ' The time suffixes are added after the header row was filled, so the report shows
                ' the plain values while the query gets full-day bounds: a day D becomes D
                ' 00:00:00.000 to D 23:59:59.000. This must stay before the parameters are built
                ' below, which read the changed strings.
                Desde += " 00:00:00.000"
                Hasta += " 23:59:59.000"
                sql += "  and asie.fechaasiento BETWEEN @Desde" & _
                   " and  @Hasta "
            Case 3 'Fecha de Grabacion
                Desde += " 00:00:00.000"
                Hasta += " 23:59:59.000"
                sql += "  and asie.fecgra BETWEEN @Desde" & _
                   " and  @Hasta "
        End Select

        sql += "  order by  asie.fechaasiento, asie.numasiento, d.coddetasiento "

        With cmd
            cmd = New SqlClient.SqlCommand(sql, cnn)
            ' Desde and Hasta here carry the suffixes added for criteria 2 and 3.
            cmd.Parameters.AddWithValue("@Desde", If(Desde, ""))
            cmd.Parameters.AddWithValue("@Hasta", If(Hasta, ""))
            cmd.Parameters.AddWithValue("@DesdeFecha", If(Desde_Fecha, ""))
            cmd.Parameters.AddWithValue("@HastaFecha", If(Hasta_Fecha, ""))
            dar = Nothing
            Try
                dar = cmd.ExecuteReader
                Cont2 = 0
                While dar.Read = True
                    drow = ds.Tables("Detalle").NewRow
                    drow("Fecha") = dar("fechaasiento")
                    drow("NroAsiento") = dar("numasiento")
                    drow("Linea") = dar("coddetasiento")
                    drow("Codigo") = dar("numplancuenta")
                    drow("Descripcion") = dar("desplancuenta")
                    drow("DetalleAsiento") = dar("comentario")
                    drow("Debito") = dar("imported")
                    drow("Haber") = dar("importeh")
                    ds.Tables("Detalle").Rows.Add(drow)
                    Cont2 = Cont2 + 1
                End While
            Catch
                Throw
            Finally
                If dar IsNot Nothing Then dar.Close()
                ser.Cerrar(cnn)
                ser.Cerrar(cnn)
            End Try
        End With

        Return ds
    End Function


#End Region

#Region "   Informe Subdiario de Compras  "

    ''' <summary>
    ''' Builds the purchase subjournal from CONCOMPRAS for EmpCodigo, turning each purchase into a
    ''' three-line entry: debit account, VAT account and credit account. Criterio picks the range: 1
    ''' purchase number plus receipt date, 2 receipt date, 3 save date, 4 supplier. Nulo filters on
    ''' whether the purchase has a journal entry, and Ordenar sets the sort.
    ''' </summary>
    Function InfSubDiarioCompra(ByVal Direccion As String, _
                                ByVal EmpCodigo As Int64, _
                                ByVal EmpDescripcion As String, _
                                ByVal SucCodigo As Int64, _
                                ByVal SucDescripcion As String, _
                                ByVal Criterio As Int16, _
                                ByVal Desde_Numero As Int64, _
                                ByVal Hasta_Numero As Int64, _
                                ByVal Desde_Fecha_Grabacion As String, _
                                ByVal Hasta_Fecha_Grabacion As String, _
                                ByVal Desde_Fecha_Comprobante As String, _
                                ByVal Hasta_Fecha_Comprobante As String, _
                                ByVal Codigo_De_Proveedor As Int64, _
                                ByVal Nulo As Integer, _
                                ByVal Ordenar As Integer) As DataSet

        ds.Dispose()
        ds = New DataSet
        ds.ReadXml(Direccion)
        'Ingreso manualmente los Parametros 
        Dim Cont As Int64 = 0
        Dim drow As DataRow
        Do
            drow = ds.Tables("Cabecera").NewRow
            drow("EmpCodigo") = EmpCodigo
            drow("EmpDescripcion") = EmpDescripcion
            drow("SucCodigo") = SucCodigo
            drow("SucDescripcion") = SucDescripcion
            ' The header's Desde and Hasta come from the pair that matches the criterion; for
            ' Criterio 4 neither the criterion name nor the range is set.
            Select Case Criterio
                Case 1
                    drow("Criterio") = "Nro. de Compra"
                    drow("Desde") = Desde_Numero
                    drow("Hasta") = Hasta_Numero
                Case 2
                    drow("Criterio") = "Fecha de Compra"
                    drow("Desde") = Desde_Fecha_Comprobante
                    drow("Hasta") = Hasta_Fecha_Comprobante
                Case 3
                    drow("Criterio") = "Fecha de Grabación"
                    drow("Desde") = Desde_Fecha_Grabacion
                    drow("Hasta") = Hasta_Fecha_Grabacion
            End Select
            ds.Tables("Cabecera").Rows.Add(drow)
            Cont = Cont + 1
        Loop Until Cont > 0

        Dim cont2 As Int64 = 0
        cnn = ser.Abrir

        sql = ""
        ' Each account code (CUENTAD, CUENTAI, CUENTAH) is resolved to its number and description
        ' by a subquery on PLANCUENTAS, and no match gives NULL. IMPORTED is the exempt amount
        ' plus the taxable base, and IMPORTEH adds the VAT, so debit plus VAT equals credit. An
        ' exempt 100, base 200 and VAT 20 give 300, 20 and 320.
        sql = " SELECT COM.NUMCOMPROBANTE, COM.FECCOMPROBANTE, COM.CODCONCOMPRA, COM.NUMCOMPRA,  " & _
              "  COM.CUENTAD, RTRIM((SELECT PLA.NUMPLANCUENTA FROM PLANCUENTAS PLA WHERE PLA.CODPLANCUENTA = COM.CUENTAD)) AS NUMPLANCUENTAD, RTRIM((SELECT PLA.DESPLANCUENTA FROM PLANCUENTAS PLA WHERE PLA.CODPLANCUENTA = COM.CUENTAD)) AS DESPLANCUENTAD,  " & _
             " (COM.IMPORTEEXENTA  + COM.IMPORTEBASEIMPO) AS IMPORTED, " & _
             " RTRIM(COM.COMENTARIOD) AS COMENTARIOD,  " & _
             " COM.CUENTAI, RTRIM((SELECT PLA.NUMPLANCUENTA FROM PLANCUENTAS PLA WHERE PLA.CODPLANCUENTA = COM.CUENTAI)) AS NUMPLANCUENTAI, RTRIM((SELECT PLA.DESPLANCUENTA FROM PLANCUENTAS PLA WHERE PLA.CODPLANCUENTA = COM.CUENTAI)) AS DESPLANCUENTAI,  " & _
             " COM.IMPORTEIVA,  " & _
             " COM.CUENTAH, RTRIM((SELECT PLA.NUMPLANCUENTA FROM PLANCUENTAS PLA WHERE PLA.CODPLANCUENTA = COM.CUENTAH)) AS NUMPLANCUENTAH, RTRIM((SELECT PLA.DESPLANCUENTA FROM PLANCUENTAS PLA WHERE PLA.CODPLANCUENTA = COM.CUENTAH)) AS DESPLANCUENTAH,  " & _
             " (COM.IMPORTEEXENTA + COM.IMPORTEBASEIMPO + COM.IMPORTEIVA) AS IMPORTEH, RTRIM(COM.COMENTARIOH) AS COMENTARIOH  " & _
             " FROM CONCOMPRAS COM  " & _
            " WHERE COM.CODEMPRESA = " & EmpCodigo & "   "

        Select Case Criterio
            Case 1 'Nro de Compra
                ' The numbers are Int64 and are concatenated straight into the text. Criterio 1
                ' also restricts the receipt date range, with the same whole-day suffixes as
                ' Criterio 2.
                sql += "  AND COM.NUMCOMPRA BETWEEN " & Desde_Numero & " AND " & Hasta_Numero & " "
                Desde_Fecha_Comprobante += " 00:00:00.000"
                Hasta_Fecha_Comprobante += " 23:59:59.000"
                sql += " AND COM.FECCOMPROBANTE BETWEEN @DesdeComprobante" & _
                " AND @HastaComprobante  "
            Case 2 'Fecha de Compra
                Desde_Fecha_Comprobante += " 00:00:00.000"
                Hasta_Fecha_Comprobante += " 23:59:59.000"
                sql += " AND COM.FECCOMPROBANTE BETWEEN @DesdeComprobante" & _
                " AND @HastaComprobante  "
            Case 3 'Fecha de Grabacion
                ' The suffixes are appended after the header row was filled, so the header keeps
                ' the dates as passed, and before the parameters are built, which read the changed
                ' strings.
                Desde_Fecha_Grabacion += " 00:00:00.000"
                Hasta_Fecha_Grabacion += " 23:59:59.000"
                sql += "  and COM.FECGRA between @DesdeGrabacion" & _
                        " and @HastaGrabacion "
            ' Criterio 4 adds no date filter, so the date parameters stay unsuffixed and are not
            ' read by the query.
            Case 4 'Proveedor
                sql += "  AND COM.CODPROVEEDOR =  " & Codigo_De_Proveedor & ""
        End Select

        ' Nulo 1 keeps purchases already posted to an entry (CODASIENTO set), 2 keeps only those
        ' not posted, and any other value applies no filter.
        Select Case Nulo
            Case 1 'No esta nulo en asiento
                sql += " AND COM.CODASIENTO IS NOT NULL "
            Case 2 'Si esta nulo en asiento
                sql += " AND COM.CODASIENTO IS NULL "
        End Select

        ' Ordenar 0 sorts by receipt date then number and 1 by number then date; any other value
        ' adds no ORDER BY.
        Select Case Ordenar
            Case 0
                sql += " ORDER BY COM.FECCOMPROBANTE, COM.NUMCOMPRA "
            Case 1
                sql += " ORDER BY COM.NUMCOMPRA, COM.FECCOMPROBANTE "
        End Select
        With cmd
            cmd = New SqlClient.SqlCommand(sql, cnn)
            ' All four date parameters are always added; for criteria whose text does not name
            ' them they are bound but not read.
            cmd.Parameters.AddWithValue("@DesdeComprobante", If(Desde_Fecha_Comprobante, ""))
            cmd.Parameters.AddWithValue("@HastaComprobante", If(Hasta_Fecha_Comprobante, ""))
            cmd.Parameters.AddWithValue("@DesdeGrabacion", If(Desde_Fecha_Grabacion, ""))
            cmd.Parameters.AddWithValue("@HastaGrabacion", If(Hasta_Fecha_Grabacion, ""))
            dar = Nothing
            Try
                dar = cmd.ExecuteReader
                cont2 = 0
                While dar.Read = True
                    ' First of three Detalle rows per purchase: the debit account with IMPORTED in
                    ' Debito and zero in Haber.
                    drow = ds.Tables("Detalle").NewRow
                    drow("Fecha") = dar("FECCOMPROBANTE")
                    drow("NroAsiento") = dar("NUMCOMPRA")
                    drow("Linea") = cont2
                    drow("Codigo") = dar("numplancuentad")
                    drow("Descripcion") = dar("desplancuentad")
                    drow("DetalleAsiento") = dar("comentariod")
                    drow("Debito") = dar("imported")
                    drow("Haber") = 0
                    ds.Tables("Detalle").Rows.Add(drow)
                    cont2 = cont2 + 1

                    ' Second row: the VAT account with IMPORTEIVA as debit; it reuses the debit
                    ' comment COMENTARIOD.
                    drow = ds.Tables("Detalle").NewRow

                    drow("Fecha") = dar("FECCOMPROBANTE")
                    drow("NroAsiento") = dar("NUMCOMPRA")
                    drow("Linea") = cont2
                    drow("Codigo") = dar("numplancuentai")
                    drow("Descripcion") = dar("desplancuentai")
                    drow("DetalleAsiento") = dar("comentariod")
                    drow("Debito") = dar("importeiva")
                    drow("Haber") = 0
                    ds.Tables("Detalle").Rows.Add(drow)

                    cont2 = cont2 + 1

                    ' Third row: the credit account with IMPORTEH in Haber, which balances the two
                    ' debit rows.
                    drow = ds.Tables("Detalle").NewRow

                    drow("Fecha") = dar("FECCOMPROBANTE")
                    drow("NroAsiento") = dar("NUMCOMPRA")
                    drow("Linea") = cont2
                    drow("Codigo") = dar("numplancuentah")
                    drow("Descripcion") = dar("desplancuentah")
                    drow("DetalleAsiento") = dar("comentarioh")
                    drow("Debito") = 0
                    drow("Haber") = dar("importeh")
                    ds.Tables("Detalle").Rows.Add(drow)
                    cont2 = cont2 + 1
                End While
            Catch
                Throw
            Finally
                ' Cleanup runs whether or not reading failed; the rethrown error reaches the
                ' caller only after the reader and the connection are closed.
                If dar IsNot Nothing Then dar.Close()
                ser.Cerrar(cnn)
                ser.Cerrar(cnn)
            End Try
        End With

        Return ds

    End Function

#End Region

End Class
