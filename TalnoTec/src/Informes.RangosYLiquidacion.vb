Imports System.Data.SqlClient
Partial Public Class Informes

#Region " Apoyo "

    ''' <summary>
    ''' Dato de la sesión abierta (EmpCodigo, EmpDescripcion), leído de ElriVo.xml junto al programa
    ''' como lo lee Principal. Lo usan los informes que la pantalla pide sin la empresa.
    ''' </summary>
    Private Function Sesion(ByVal clave As String) As String
        ' Reads the whole ElriVo.xml from the program folder on every call, so each report reloads
        ' it once for EmpCodigo and again for EmpDescripcion.
        Dim DocumentoXML As New System.Xml.XmlDocument
        DocumentoXML.Load(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ElriVo.xml"))
        ' Finds the add element whose key attribute equals clave under configuration/Usuario and
        ' returns its value attribute. The key text goes straight into the XPath expression. When
        ' no element matches, SelectSingleNode returns Nothing and reading Attributes throws.
        Return DocumentoXML.SelectSingleNode("configuration/Usuario/add[@key='" & clave & "']").Attributes("value").Value
    End Function

    ''' <summary>DataSet vacío con el formato de los informes (DsBalance.xsd, junto al programa).</summary>
    Private Function Formato() As DataSet
        ' A new DataSet for each report, so rows from one report never carry into the next. Every
        ' caller then relies on it having a Detalle table and a Cabecera table with the CampoN and
        ' NumeroN columns named in the calls below.
        Dim ds As New DataSet
        ds.ReadXml(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DsBalance.xsd"))
        Return ds
    End Function

    ''' <summary>Comando de un informe con la empresa de la sesión en @EMPRESA.</summary>
    Private Function Consulta(ByVal texto As String, ByVal empCodigo As Long) As SqlCommand
        ' The command has no connection yet; LlenarDetalle attaches one just before running it.
        ' @EMPRESA is added from a Long, so AddWithValue sends it as bigint. Every query in this
        ' class filters on it.
        Dim comando As New SqlCommand(texto)
        comando.Parameters.AddWithValue("@EMPRESA", empCodigo)
        Return comando
    End Function

    ''' <summary>
    ''' Corre la consulta y agrega una fila a Detalle por registro, copiando las columnas dadas de a
    ''' pares: columna de Detalle, columna de la consulta. Devuelve la cantidad de filas.
    ''' </summary>
    Private Function LlenarDetalle(ByVal ds As DataSet, ByVal comando As SqlCommand, ByVal ParamArray columnas() As String) As Long
        Dim fila As DataRow
        ' Counts rows as they are added, so after an error the count still matches the rows
        ' already in Detalle.
        Dim cant As Long = 0
        ' The connection comes from ser.Abrir and is handed back to ser.Cerrar in the Finally, so
        ' it is returned whether the read ends normally or by an error.
        cnn = ser.Abrir
        Try
            comando.Connection = cnn
            ' Results are read forward only, one record at a time, into the shared dar field.
            dar = comando.ExecuteReader
            While dar.Read
                fila = ds.Tables("Detalle").NewRow
                ' columnas must alternate Detalle column and query column. For example "Campo1",
                ' "NUMSUCURSAL" copies the query's NUMSUCURSAL into Campo1. An odd count fails at
                ' i + 1 and ends in the Catch below. Query columns not named here, such as
                ' FECHAORDEN, are used only for sorting.
                For i As Integer = 0 To columnas.Length - 1 Step 2
                    ' Values are copied as they come, including DBNull, so the matching Detalle
                    ' column must accept the database type.
                    fila(columnas(i)) = dar(columnas(i + 1))
                Next
                ds.Tables("Detalle").Rows.Add(fila)
                cant = cant + 1
            End While
        Catch ex As Exception
            ' Any error, whether from the SQL, a missing column or the pairs, is shown to the user
            ' and not rethrown. The report then comes back with the rows read so far, and Cabecera
            ' still gets that count.
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(cnn)
        End Try
        ' This count becomes Numero1 of Cabecera in every caller, so the header always carries the
        ' number of Detalle rows.
        Return cant
    End Function

    ''' <summary>Agrega la fila de Cabecera con los valores dados de a pares: columna, valor.</summary>
    Private Sub Cabecera(ByVal ds As DataSet, ByVal ParamArray valores() As Object)
        ' Adds exactly one header row per call. The reports call this once, after LlenarDetalle
        ' has already run as one of its arguments.
        Dim fila As DataRow = ds.Tables("Cabecera").NewRow
        ' Even positions are column names, converted with CStr, and odd positions are their
        ' values. Boxed numbers such as a Long count or a Byte title go into the Numero columns as
        ' given.
        For i As Integer = 0 To valores.Length - 1 Step 2
            fila(CStr(valores(i))) = valores(i + 1)
        Next
        ds.Tables("Cabecera").Rows.Add(fila)
    End Sub

    ''' <summary>Agrega a la consulta la moneda, la cotización y los decimales del informe.</summary>
    Private Sub ParametrosMoneda(ByVal comando As SqlCommand, ByVal codMoneda As Long, ByVal cotizacion As Decimal, ByVal canDecimales As Integer)
        ' These three parameters feed the ROUND(... / @COTIZACION, @DECIMALES) and CASE WHEN ... =
        ' @MONEDA expressions. They are only needed by queries that reference them, and those
        ' queries fail without this call.
        comando.Parameters.AddWithValue("@MONEDA", codMoneda)
        comando.Parameters.AddWithValue("@COTIZACION", cotizacion)
        comando.Parameters.AddWithValue("@DECIMALES", canDecimales)
    End Sub

#End Region

#Region " Propuesta de asientos "

    ' Renglones de las propuestas de asiento (MOVIASIENTO) con sus importes en la moneda elegida.
    Public Function infRangoPropuestaAsiento(ByVal desdeSucursal As String, ByVal hastaSucursal As String, ByVal desdeSistema As String, ByVal hastaSistema As String, ByVal modulo As String, ByVal desdeFecha As String, ByVal hastaFecha As String, ByVal codMoneda As Long, ByVal moneda As String, ByVal cotizacion As Decimal, ByVal canDecimales As Integer, ByVal titulo As Byte, ByVal condiciones As String) As DataSet
        ' Reads all movements of proposed entries for the session company, one Detalle row per
        ' MOVIASIENTODET line, and puts the filter labels in the header.
        Dim ds As DataSet = Formato()
        Dim comando As SqlCommand
        ' condiciones is pasted after the company filter, so it must be empty or begin with AND.
        ' FECHAASIENTO is text in dd/mm/yyyy (style 103) for display, which would sort by day
        ' first, so FECHAORDEN keeps the datetime for ORDER BY. The amount in the chosen currency
        ' divides by @COTIZACION and rounds. For example, debe 14600 with cotización 7300 and 2
        ' decimals gives 2.00. NUMASIENTO is 0 when no ASIENTOS row matches CODASIENTOCONTA.
        sql = "SELECT RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL, RTRIM(S.DESSUCURSAL) AS DESSUCURSAL, " & _
              "RTRIM(SI.NUMSISTEMAS) AS NUMSISTEMAS, RTRIM(SI.DESSISTEMAS) AS DESSISTEMAS, RTRIM(MO.DESMODULO) AS DESMODULO, " & _
              "CONVERT(VARCHAR(10), M.FECHAASIENTO, 103) AS FECHAASIENTO, CAST(M.FECHAASIENTO AS DATETIME) AS FECHAORDEN, " & _
              "M.NUMMOVIMIENTO AS NUMERO, MD.CODDETASIENTO AS CODIGO, " & _
              "RTRIM(P.NUMPLANCUENTA) AS PLANCUENTA, RTRIM(P.DESPLANCUENTA) AS DESPLANCUENTA, RTRIM(MD.COMENTARIO) AS COMENTARIO, " & _
              "MD.IMPORTEDEBE AS IMPORTEDEBE, MD.IMPORTEHABER AS IMPORTEHABER, " & _
              "ROUND(MD.IMPORTEDEBE / @COTIZACION, @DECIMALES) AS DEBEMONEDA, ROUND(MD.IMPORTEHABER / @COTIZACION, @DECIMALES) AS HABERMONEDA, " & _
              "ISNULL((SELECT A.NUMASIENTO FROM ASIENTOS A WHERE M.CODASIENTOCONTA = A.CODASIENTO), 0) AS NUMASIENTO " & _
              "FROM MOVIASIENTO M INNER JOIN SUCURSAL S ON M.CODSUCURSAL = S.CODSUCURSAL " & _
              "INNER JOIN SISTEMAS SI ON M.CODSISTEMAS = SI.CODSISTEMAS " & _
              "INNER JOIN MODULOS MO ON M.CODMODULO = MO.CODMODULO " & _
              "INNER JOIN MOVIASIENTODET MD ON M.CODASIENTO = MD.CODASIENTO " & _
              "INNER JOIN PLANCUENTAS P ON MD.CODPLANCUENTA = P.CODPLANCUENTA " & _
              "WHERE M.CODEMPRESA = @EMPRESA " & condiciones & " " & _
              "ORDER BY DESMODULO, NUMSUCURSAL, FECHAORDEN, NUMERO, CODIGO "
        ' The company comes from the session file, not from the screen.
        comando = Consulta(sql, CLng(Sesion("EmpCodigo")))
        ' Must run before LlenarDetalle, which executes the command and needs @COTIZACION and
        ' @DECIMALES.
        ParametrosMoneda(comando, codMoneda, cotizacion, canDecimales)
        ' The header slots do not follow the parameter order: Campo8 holds hastaSucursal while
        ' Campo3 and Campo9 hold the system range. Any change must match the positions the report
        ' layout reads. Numero1 is the row count and Numero10 the title flag.
        Cabecera(ds, "Numero1", LlenarDetalle(ds, comando, "Campo1", "NUMSUCURSAL", "Campo2", "DESSUCURSAL", "Campo3", "FECHAASIENTO", _
                     "Campo4", "PLANCUENTA", "Campo5", "DESPLANCUENTA", "Campo6", "COMENTARIO", "Campo7", "NUMSISTEMAS", "Campo8", "DESSISTEMAS", _
                     "Campo9", "DESMODULO", "Numero1", "NUMERO", "Numero2", "CODIGO", "Numero3", "IMPORTEDEBE", "Numero4", "IMPORTEHABER", _
                     "Numero5", "DEBEMONEDA", "Numero6", "HABERMONEDA", "Numero10", "NUMASIENTO"), _
                  "Campo1", Sesion("EmpDescripcion"), "Campo2", desdeSucursal, "Campo8", hastaSucursal, "Campo3", desdeSistema, _
                  "Campo9", hastaSistema, "Campo4", modulo, "Campo5", desdeFecha, "Campo6", hastaFecha, "Campo7", moneda, _
                  "Numero2", cotizacion, "Numero10", titulo)
        Return ds
    End Function

#End Region

#Region " Bancos "

    ' Créditos bancarios (CREDITOS), uno por renglón.
    Public Function infRangoControlCargaCreditosDetalle(ByVal banco As String, ByVal desdeCuenta As String, ByVal desCuenta1 As String, ByVal hastaCuenta As String, ByVal desCuenta2 As String, ByVal desdeTipo As String, ByVal hastaTipo As String, ByVal desdeFecha As String, ByVal hastaFecha As String, ByVal codMoneda As Long, ByVal moneda As String, ByVal cotizacion As String, ByVal canDecimales As Integer, ByVal condiciones As String, ByVal valorCombo As Byte) As DataSet
        ' Same report as the summary version but with resumen False, giving one Detalle row per
        ' credit with its date and deposit number.
        Return ControlCargaCreditos(False, banco, desdeCuenta, desCuenta1, hastaCuenta, desCuenta2, desdeTipo, hastaTipo, desdeFecha, hastaFecha, codMoneda, moneda, cotizacion, canDecimales, condiciones, valorCombo)
    End Function

    ' Créditos bancarios sumados por banco, cuenta y tipo de crédito.
    Public Function infRangoControlCargaCreditos(ByVal banco As String, ByVal desdeCuenta As String, ByVal desCuenta1 As String, ByVal hastaCuenta As String, ByVal desCuenta2 As String, ByVal desdeTipo As String, ByVal hastaTipo As String, ByVal desdeFecha As String, ByVal hastaFecha As String, ByVal codMoneda As Long, ByVal moneda As String, ByVal cotizacion As String, ByVal canDecimales As Integer, ByVal condiciones As String, ByVal valorCombo As Byte) As DataSet
        ' resumen True sums the credits per bank, account and credit type, and counts them in
        ' CANTIDAD.
        Return ControlCargaCreditos(True, banco, desdeCuenta, desCuenta1, hastaCuenta, desCuenta2, desdeTipo, hastaTipo, desdeFecha, hastaFecha, codMoneda, moneda, cotizacion, canDecimales, condiciones, valorCombo)
    End Function

    ''' <summary>
    ''' Both modes return the same column names, so one LlenarDetalle mapping serves both. The
    ''' summary fills FECHA and NUMDEPOSITO with '' and uses COUNT(*) for CANTIDAD, while the detail
    ''' mode uses 1 per row.
    ''' </summary>
    Private Function ControlCargaCreditos(ByVal resumen As Boolean, ByVal banco As String, ByVal desdeCuenta As String, ByVal desCuenta1 As String, ByVal hastaCuenta As String, ByVal desCuenta2 As String, ByVal desdeTipo As String, ByVal hastaTipo As String, ByVal desdeFecha As String, ByVal hastaFecha As String, ByVal codMoneda As Long, ByVal moneda As String, ByVal cotizacion As String, ByVal canDecimales As Integer, ByVal condiciones As String, ByVal valorCombo As Byte) As DataSet
        Dim ds As DataSet = Formato()
        Dim comando As SqlCommand
        ' Un crédito en la moneda elegida va por su importe; en otra, pasa por su cotización y la del informe.
        Dim importe As String = "(ISNULL(C.IMPORTE,0) + ISNULL(C.EFECTIVO,0))"
        ' IMPORTE and EFECTIVO each count as 0 when NULL, so a credit with only 50 in efectivo
        ' adds 50. When the account's currency is not @MONEDA, the amount is multiplied by the
        ' credit's COTIZACION1 and divided by @COTIZACION. For example, 100 at 7000 over 7000
        ' gives 100, rounded to @DECIMALES.
        Dim importeMoneda As String = "CASE WHEN CB.CODMONEDA = @MONEDA THEN " & importe & " ELSE ROUND(" & importe & " * C.COTIZACION1 / @COTIZACION, @DECIMALES) END"
        ' Shared FROM and WHERE text for both modes. condiciones must be empty or start with AND.
        ' The trailing space lets GROUP BY or ORDER BY follow directly.
        Dim desde As String = "FROM CREDITOS C INNER JOIN CUENTABANCARIA CB ON C.CODBANCO = CB.CODBANCO AND C.NUMCUENTA = CB.NUMCUENTA " & _
              "INNER JOIN BANCO B ON CB.CODBANCO = B.CODBANCO INNER JOIN MONEDA M ON CB.CODMONEDA = M.CODMONEDA " & _
              "INNER JOIN TIPOCREDITO TC ON C.CODTIPOCREDITO = TC.CODTIPOCREDITO " & _
              "WHERE C.CODEMPRESA = @EMPRESA " & condiciones & " "
        If resumen Then
            ' Every non-aggregated column is in the GROUP BY, and the currency code is one of the
            ' grouping columns, so each summary row stays in one account currency.
            sql = "SELECT RTRIM(B.NUMBANCO) AS NUMBANCO, RTRIM(B.DESBANCO) AS DESBANCO, RTRIM(CB.NUMCUENTA) AS NUMCUENTA, " & _
                  "RTRIM(TC.NUMTIPOCREDITO) AS NUMTIPOCREDITO, RTRIM(TC.DESTIPOCREDITO) AS DESTIPOCREDITO, RTRIM(M.NUMMONEDA) AS NUMMONEDA, " & _
                  "'' AS FECHA, '' AS NUMDEPOSITO, SUM(" & importe & ") AS IMPORTE, SUM(" & importeMoneda & ") AS IMPORTEMONEDA, COUNT(*) AS CANTIDAD " & _
                  desde & "GROUP BY B.NUMBANCO, B.DESBANCO, CB.NUMCUENTA, TC.NUMTIPOCREDITO, TC.DESTIPOCREDITO, M.NUMMONEDA " & _
                  "ORDER BY NUMBANCO, NUMCUENTA, NUMTIPOCREDITO "
        Else
            ' FECHAORDEN is selected only so the rows sort by the real date rather than the
            ' dd/mm/yyyy text.
            sql = "SELECT RTRIM(B.NUMBANCO) AS NUMBANCO, RTRIM(B.DESBANCO) AS DESBANCO, RTRIM(CB.NUMCUENTA) AS NUMCUENTA, " & _
                  "RTRIM(TC.NUMTIPOCREDITO) AS NUMTIPOCREDITO, RTRIM(TC.DESTIPOCREDITO) AS DESTIPOCREDITO, RTRIM(M.NUMMONEDA) AS NUMMONEDA, " & _
                  "CONVERT(VARCHAR(10), C.FECHA, 103) AS FECHA, CAST(C.FECHA AS DATETIME) AS FECHAORDEN, RTRIM(C.NUMDEPOSITO) AS NUMDEPOSITO, " & _
                  importe & " AS IMPORTE, " & importeMoneda & " AS IMPORTEMONEDA, 1 AS CANTIDAD " & _
                  desde & "ORDER BY NUMBANCO, NUMCUENTA, FECHAORDEN, NUMDEPOSITO "
        End If
        comando = Consulta(sql, CLng(Sesion("EmpCodigo")))
        ' cotizacion arrives as text and CDec parses it with the current culture, so the screen
        ' must send it with that culture's decimal separator. Text that does not parse throws
        ' here, before any query runs.
        ParametrosMoneda(comando, codMoneda, CDec(cotizacion), canDecimales)
        ' Campo3 and Campo4 join each account number with its description, separated by a space.
        ' Numero3 of the header carries valorCombo.
        Cabecera(ds, "Numero1", LlenarDetalle(ds, comando, "Campo1", "NUMBANCO", "Campo2", "DESBANCO", "Campo3", "FECHA", "Campo4", "NUMCUENTA", _
                     "Campo5", "DESTIPOCREDITO", "Campo6", "NUMDEPOSITO", "Campo7", "NUMTIPOCREDITO", "Campo10", "NUMMONEDA", _
                     "Numero1", "IMPORTE", "Numero2", "IMPORTEMONEDA", "Numero3", "CANTIDAD"), _
                  "Campo1", Sesion("EmpDescripcion"), "Campo2", banco, "Campo3", desdeCuenta & " " & desCuenta1, "Campo4", hastaCuenta & " " & desCuenta2, _
                  "Campo5", desdeTipo, "Campo6", hastaTipo, "Campo7", desdeFecha, "Campo8", hastaFecha, "Campo9", moneda, _
                  "Numero2", CDec(cotizacion), "Numero3", valorCombo)
        Return ds
    End Function

    ' Débitos bancarios (DEBITOS), uno por renglón; estado es lo que la pantalla eligió (TODOS, DEBITADO...).
    Public Function infRangoControlCargaDebito(ByVal banco As String, ByVal desdeCuenta As String, ByVal desCuenta1 As String, ByVal hastaCuenta As String, ByVal desCuenta2 As String, ByVal desdeTipo As String, ByVal hastaTipo As String, ByVal desdeFecha As String, ByVal hastaFecha As String, ByVal codMoneda As Long, ByVal moneda As String, ByVal cotizacion As String, ByVal canDecimales As Integer, ByVal condiciones As String, ByVal estado As String, ByVal valorCombo As Byte) As DataSet
        ' estado does not take part in the query. It only goes to header Campo10, so the filter
        ' the screen chose must already be inside condiciones.
        Dim ds As DataSet = Formato()
        Dim comando As SqlCommand
        ' Debits convert to the chosen currency with the same rule as credits: the amount as is in
        ' the account's own currency, otherwise times COTIZACION1 divided by @COTIZACION.
        ' FECHAVENCIMIENTO is display text only and is not used for sorting.
        sql = "SELECT RTRIM(B.NUMBANCO) AS NUMBANCO, RTRIM(B.DESBANCO) AS DESBANCO, RTRIM(CB.NUMCUENTA) AS NUMCUENTA, " & _
              "RTRIM(TD.NUMTIPODEBITO) AS NUMTIPODEBITO, RTRIM(TD.DESTIPODEBITO) AS DESTIPODEBITO, RTRIM(M.NUMMONEDA) AS NUMMONEDA, " & _
              "CONVERT(VARCHAR(10), D.FECHA, 103) AS FECHA, CAST(D.FECHA AS DATETIME) AS FECHAORDEN, " & _
              "CONVERT(VARCHAR(10), D.FECHAVENCIMIENTO, 103) AS FECHAVENCIMIENTO, RTRIM(D.NUMBOLETA) AS NUMBOLETA, RTRIM(D.NOMBREBENE) AS BENEFICIARIO, " & _
              "D.IMPORTE AS IMPORTE, " & _
              "CASE WHEN CB.CODMONEDA = @MONEDA THEN D.IMPORTE ELSE ROUND(D.IMPORTE * D.COTIZACION1 / @COTIZACION, @DECIMALES) END AS IMPORTEMONEDA " & _
              "FROM DEBITOS D INNER JOIN CUENTABANCARIA CB ON D.CODBANCO = CB.CODBANCO AND D.NUMCUENTA = CB.NUMCUENTA " & _
              "INNER JOIN BANCO B ON CB.CODBANCO = B.CODBANCO INNER JOIN MONEDA M ON CB.CODMONEDA = M.CODMONEDA " & _
              "INNER JOIN TIPODEBITO TD ON D.CODTIPODEBITO = TD.CODTIPODEBITO " & _
              "WHERE D.CODEMPRESA = @EMPRESA " & condiciones & " " & _
              "ORDER BY NUMBANCO, NUMCUENTA, FECHAORDEN, NUMBOLETA "
        comando = Consulta(sql, CLng(Sesion("EmpCodigo")))
        ' Runs before LlenarDetalle so that @MONEDA, @COTIZACION and @DECIMALES exist when the
        ' command executes.
        ParametrosMoneda(comando, codMoneda, CDec(cotizacion), canDecimales)
        Cabecera(ds, "Numero1", LlenarDetalle(ds, comando, "Campo1", "NUMBANCO", "Campo2", "DESBANCO", "Campo3", "FECHA", "Campo4", "NUMCUENTA", _
                     "Campo5", "DESTIPODEBITO", "Campo6", "NUMBOLETA", "Campo7", "BENEFICIARIO", "Campo8", "FECHAVENCIMIENTO", _
                     "Campo9", "NUMTIPODEBITO", "Campo10", "NUMMONEDA", "Numero1", "IMPORTE", "Numero2", "IMPORTEMONEDA"), _
                  "Campo1", Sesion("EmpDescripcion"), "Campo2", banco, "Campo3", desdeCuenta & " " & desCuenta1, "Campo4", hastaCuenta & " " & desCuenta2, _
                  "Campo5", desdeTipo, "Campo6", hastaTipo, "Campo7", desdeFecha, "Campo8", hastaFecha, "Campo9", moneda, "Campo10", estado, _
                  "Numero2", CDec(cotizacion), "Numero3", valorCombo)
        Return ds
    End Function

#End Region

#Region " Cuentas contables "

    ' Asociaciones con sus seis cuentas contables.
    Public Function infRangoCtaContableAsociacion(ByVal desdeAsociacion As String, ByVal hastaAsociacion As String, ByVal desdeDepartamento As String, ByVal hastaDepartamento As String, ByVal desdeCiudad As String, ByVal hastaCiudad As String, ByVal desdeZona As String, ByVal hastaZona As String, ByVal desdeFecha As String, ByVal hastaFecha As String, ByVal titulo As Byte, ByVal condiciones As String, ByVal orden As String, ByVal tipo As Byte) As DataSet
        ' Builds the account list per association without currency parameters, so it calls
        ' Consulta directly without ParametrosMoneda.
        Dim ds As DataSet = Formato()
        ' A template reused for five of the six account columns. {0} names both the ASOCIACION
        ' column and its alias, and the trailing comma lets the next column follow. A missing
        ' account gives ''.
        Dim cuenta As String = "ISNULL((SELECT RTRIM(P.NUMPLANCUENTA) FROM PLANCUENTAS P WHERE P.CODPLANCUENTA = A.{0}), '') AS {0}, "
        ' ORDENASOCIACION left-pads the number with zeros to 10 characters, so "42" becomes
        ' "0000000042" and text order follows numeric order. The sixth account is written out
        ' without the template because it is the last column before FROM and must not end in a
        ' comma. Deleted rows (ELIMINADO = 0) are left out. orden is appended right after
        ' A.CODEMPRESA, so it must be empty or begin with a comma, as in ", ORDENASOCIACION".
        sql = "SELECT RTRIM(A.NUMASOCIACION) AS NUMASOCIACION, REPLICATE('0',10-LEN(RTRIM(A.NUMASOCIACION)))+RTRIM(A.NUMASOCIACION) AS ORDENASOCIACION, " & _
              "RTRIM(A.DESCRIPCION) AS DESCRIPCION, ISNULL(RTRIM(A.RUC),'') AS RUC, " & _
              "CONVERT(VARCHAR(10), A.FECHAINGRESO, 103) AS FECHAINGRESO, CAST(A.FECHAINGRESO AS DATETIME) AS ORDENFECHAINGRESO, " & _
              "ISNULL(RTRIM(D.DESDEPARTAMENTO),'') AS DEPARTAMENTO, ISNULL(RTRIM(CI.DESCIUDAD),'') AS CIUDAD, ISNULL(RTRIM(Z.DESZONA),'') AS ZONA, " & _
              String.Format(cuenta, "CTACLIENTE") & String.Format(cuenta, "CTAINTERESAVENCER") & String.Format(cuenta, "CTABONIFIPAGADA") & _
              String.Format(cuenta, "CTAINTDOCADEVENGAR") & String.Format(cuenta, "CTAINTERESCOBRADO") & _
              "ISNULL((SELECT RTRIM(P.NUMPLANCUENTA) FROM PLANCUENTAS P WHERE P.CODPLANCUENTA = A.CTADEUDORESVARIOS), '') AS CTADEUDORESVARIOS " & _
              "FROM ASOCIACION A LEFT OUTER JOIN DEPARTAMENTO D ON A.CODDEPARTAMENTO = D.CODDEPARTAMENTO " & _
              "LEFT OUTER JOIN CIUDAD CI ON A.CODCIUDAD = CI.CODCIUDAD LEFT OUTER JOIN ZONA Z ON A.CODZONA = Z.CODZONA " & _
              "WHERE A.ELIMINADO = 0 AND A.CODEMPRESA = @EMPRESA " & condiciones & " " & _
              "ORDER BY A.CODEMPRESA " & orden
        ' Each CampoN of Detalle takes one selected column in the order shown. The header passes
        ' titulo in Numero2 and tipo in Numero3.
        Cabecera(ds, "Numero1", LlenarDetalle(ds, Consulta(sql, CLng(Sesion("EmpCodigo"))), "Campo1", "NUMASOCIACION", "Campo2", "DESCRIPCION", _
                     "Campo3", "RUC", "Campo4", "FECHAINGRESO", "Campo5", "DEPARTAMENTO", "Campo6", "CIUDAD", "Campo7", "ZONA", _
                     "Campo8", "CTACLIENTE", "Campo9", "CTAINTERESAVENCER", "Campo10", "CTABONIFIPAGADA", "Campo11", "CTAINTDOCADEVENGAR", _
                     "Campo12", "CTAINTERESCOBRADO", "Campo13", "CTADEUDORESVARIOS"), _
                  "Campo1", Sesion("EmpDescripcion"), "Campo2", desdeAsociacion, "Campo3", hastaAsociacion, "Campo4", desdeDepartamento, _
                  "Campo5", hastaDepartamento, "Campo6", desdeCiudad, "Campo7", hastaCiudad, "Campo8", desdeZona, "Campo9", hastaZona, _
                  "Campo10", desdeFecha, "Campo11", hastaFecha, "Numero2", titulo, "Numero3", tipo)
        Return ds
    End Function

    ' Clientes de préstamos (PRESTAMOCLIENTE) con su cuenta contable.
    Public Function infRangoCtaContableCliente(ByVal desdeCliente As String, ByVal hastaCliente As String, ByVal desdeDepartamento As String, ByVal hastaDepartamento As String, ByVal desdeCiudad As String, ByVal hastaCiudad As String, ByVal desdeZona As String, ByVal hastaZona As String, ByVal desdeFecha As String, ByVal hastaFecha As String, ByVal titulo As Byte, ByVal condiciones As String, ByVal orden As String, ByVal valor As Byte, ByVal tipo As Byte) As DataSet
        Dim ds As DataSet = Formato()
        ' The LEFT JOINs keep clients with no department, city, zone or account, and ISNULL turns
        ' the missing names into ''. As with associations, orden must be empty or start with a
        ' comma, because it follows PC.CODEMPRESA directly.
        sql = "SELECT RTRIM(PC.NUMCLIENTE) AS NUMCLIENTE, RTRIM(PC.APELLIDO) + ' ' + RTRIM(PC.NOMBRE) AS CLIENTE, ISNULL(RTRIM(PC.RUC),'') AS RUC, " & _
              "CONVERT(VARCHAR(10), PC.FECHAINGRESO, 103) AS FECHAINGRESO, CAST(PC.FECHAINGRESO AS DATETIME) AS ORDENFECHAINGRESO, " & _
              "ISNULL(RTRIM(D.DESDEPARTAMENTO),'') AS DEPARTAMENTO, ISNULL(RTRIM(C.DESCIUDAD),'') AS CIUDAD, ISNULL(RTRIM(Z.DESZONA),'') AS ZONA, " & _
              "ISNULL(RTRIM(P.NUMPLANCUENTA),'') AS NUMPLANCUENTA, ISNULL(RTRIM(P.DESPLANCUENTA),'') AS DESPLANCUENTA " & _
              "FROM PRESTAMOCLIENTE PC LEFT OUTER JOIN DEPARTAMENTO D ON PC.CODDEPARTAMENTO = D.CODDEPARTAMENTO " & _
              "LEFT OUTER JOIN CIUDAD C ON PC.CODCIUDAD = C.CODCIUDAD LEFT OUTER JOIN ZONA Z ON PC.CODZONA = Z.CODZONA " & _
              "LEFT OUTER JOIN PLANCUENTAS P ON PC.CODPLANCUENTA = P.CODPLANCUENTA " & _
              "WHERE PC.ELIMINADO = 0 AND PC.CODEMPRESA = @EMPRESA " & condiciones & " " & _
              "ORDER BY PC.CODEMPRESA " & orden
        ' valor goes to header Numero4, after titulo in Numero2 and tipo in Numero3.
        Cabecera(ds, "Numero1", LlenarDetalle(ds, Consulta(sql, CLng(Sesion("EmpCodigo"))), "Campo1", "NUMCLIENTE", "Campo2", "CLIENTE", _
                     "Campo3", "RUC", "Campo4", "FECHAINGRESO", "Campo5", "DEPARTAMENTO", "Campo6", "CIUDAD", "Campo7", "ZONA", _
                     "Campo8", "NUMPLANCUENTA", "Campo9", "DESPLANCUENTA"), _
                  "Campo1", Sesion("EmpDescripcion"), "Campo2", desdeCliente, "Campo3", hastaCliente, "Campo4", desdeDepartamento, _
                  "Campo5", hastaDepartamento, "Campo6", desdeCiudad, "Campo7", hastaCiudad, "Campo8", desdeZona, "Campo9", hastaZona, _
                  "Campo10", desdeFecha, "Campo11", hastaFecha, "Numero2", titulo, "Numero3", tipo, "Numero4", valor)
        Return ds
    End Function

    ' Conceptos de caja (PRESTAMOCAJACONCEPTO) con su cuenta contable; tipo 1 ordena por número.
    Public Function infCtaContableConceptoCaja(ByVal desdeConcepto As String, ByVal hastaConcepto As String, ByVal titulo As Byte, ByVal condiciones As String, ByVal orden As String, ByVal tipo As Byte) As DataSet
        Dim ds As DataSet = Formato()
        ' NUMERO pads the concept number to 5 characters, so "7" becomes "00007" and sorts before
        ' "00012". CODIGO, unpadded, sorts "12" before "7". CUENTA joins number and description,
        ' and is '' when the concept has no account. The text ends in ORDER BY, so one of the two
        ' branches below must complete it.
        sql = "SELECT REPLICATE('0',5-LEN(RTRIM(C.NUMCONCEPTO)))+LTRIM(RTRIM(C.NUMCONCEPTO)) AS NUMERO, " & _
              "RTRIM(C.NUMCONCEPTO) AS CODIGO, RTRIM(C.DESCONCEPTO) AS DESCRIPCION, " & _
              "ISNULL(RTRIM(P.NUMPLANCUENTA) + '   ' + RTRIM(P.DESPLANCUENTA),'') AS CUENTA " & _
              "FROM PRESTAMOCAJACONCEPTO C LEFT OUTER JOIN PLANCUENTAS P ON C.CODPLANCUENTA = P.CODPLANCUENTA " & _
              "WHERE C.CODEMPRESA = @EMPRESA " & condiciones & " ORDER BY "
        If tipo = 1 Then
            sql = sql & "NUMERO"
        Else
            sql = sql & "CODIGO"
        End If
        ' Only three Detalle columns are filled. NUMERO is used for sorting alone.
        Cabecera(ds, "Numero1", LlenarDetalle(ds, Consulta(sql, CLng(Sesion("EmpCodigo"))), "Campo1", "CODIGO", "Campo2", "DESCRIPCION", "Campo3", "CUENTA"), _
                  "Campo1", Sesion("EmpDescripcion"), "Campo2", desdeConcepto, "Campo3", hastaConcepto, "Numero2", titulo)
        Return ds
    End Function

    ' Tipos de crédito con su cuenta contable, para la empresa de la sesión.
    Public Function infCtaContableTipoCredito(ByVal desdeTipoCredito As String, ByVal hastaTipoCredito As String, ByVal titulo As Byte, ByVal condiciones As String, ByVal orden As String, ByVal tipo As Byte) As DataSet
        ' Passes the DsBalance.xsd path and the session's company code and description to the
        ' overload that takes them explicitly, so screens need not supply the company.
        Return infCtaContableTipoCredito(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DsBalance.xsd"), CLng(Sesion("EmpCodigo")), Sesion("EmpDescripcion"), desdeTipoCredito, hastaTipoCredito, titulo, condiciones, orden, tipo)
    End Function

#End Region

#Region " Caja "

    ' Egresos varios de caja (PRESTAMOCAJAEGRESO) con sus importes en la moneda elegida.
    Public Function infRangoEgresosVarios(ByVal desdeSucursal As String, ByVal hastaSucursal As String, ByVal desdeFecha As String, ByVal hastaFecha As String, ByVal codMoneda As Long, ByVal moneda As String, ByVal cotizacion As String, ByVal canDecimales As Integer, ByVal titulo As Byte, ByVal condiciones As String, ByVal tipo As Byte) As DataSet
        ' Writes only the SELECT, FROM and WHERE part into the shared sql field, ending in a
        ' space. RegistrosCaja appends the ORDER BY and runs it, so these two calls must stay in
        ' this order with nothing else writing sql in between. The amount converts from the
        ' egreso's own currency using its COTIZACION1. ORDENSUCURSAL pads the branch number to 5
        ' digits for tipo 1.
        sql = "SELECT RTRIM(SU.NUMSUCURSAL) AS NUMSUCURSAL, RTRIM(SU.DESSUCURSAL) AS DESSUCURSAL, " & _
              "REPLICATE('0',5-LEN(RTRIM(SU.NUMSUCURSAL)))+RTRIM(SU.NUMSUCURSAL) AS ORDENSUCURSAL, " & _
              "CONVERT(VARCHAR(10), E.FECHAEGRESO, 103) AS FECHA, CAST(E.FECHAEGRESO AS DATETIME) AS FECHAORDEN, E.CODEGRESO AS NUMERO, " & _
              "RTRIM(CO.NUMCONCEPTO) AS NUMCONCEPTO, RTRIM(CO.DESCONCEPTO) AS DESCONCEPTO, RTRIM(M.NUMMONEDA) AS NUMMONEDA, E.IMPORTE AS IMPORTE, " & _
              "CASE WHEN E.CODMONEDA = @MONEDA THEN E.IMPORTE ELSE ROUND(E.IMPORTE * E.COTIZACION1 / @COTIZACION, @DECIMALES) END AS IMPORTEMONEDA " & _
              "FROM PRESTAMOCAJAEGRESO E INNER JOIN SUCURSAL SU ON E.CODSUCURSAL = SU.CODSUCURSAL " & _
              "INNER JOIN PRESTAMOCAJACONCEPTO CO ON E.CODCONCEPTO = CO.CODCONCEPTO INNER JOIN MONEDA M ON E.CODMONEDA = M.CODMONEDA " & _
              "WHERE E.ELIMINADO = 0 AND E.CODEMPRESA = @EMPRESA " & condiciones & " "
        Return RegistrosCaja(desdeSucursal, hastaSucursal, desdeFecha, hastaFecha, codMoneda, moneda, cotizacion, canDecimales, titulo, tipo)
    End Function

    ' Ingresos varios de caja (PRESTAMOCAJAINGRESOCAB y su detalle por concepto) en la moneda elegida.
    Public Function infRangoIngresosVarios(ByVal desdeSucursal As String, ByVal hastaSucursal As String, ByVal desdeFecha As String, ByVal hastaFecha As String, ByVal codMoneda As Long, ByVal moneda As String, ByVal cotizacion As String, ByVal canDecimales As Integer, ByVal titulo As Byte, ByVal condiciones As String, ByVal tipo As Byte) As DataSet
        ' Gives one row per detail line, so an ingreso with several concepts repeats its NUMERO
        ' with each concept's IMPORTE. The currency and COTIZACION1 used for conversion come from
        ' the header row, not the detail. Like the egresos query, it returns the same column names
        ' so RegistrosCaja can map either one.
        sql = "SELECT RTRIM(SU.NUMSUCURSAL) AS NUMSUCURSAL, RTRIM(SU.DESSUCURSAL) AS DESSUCURSAL, " & _
              "REPLICATE('0',5-LEN(RTRIM(SU.NUMSUCURSAL)))+RTRIM(SU.NUMSUCURSAL) AS ORDENSUCURSAL, " & _
              "CONVERT(VARCHAR(10), I.FECHAINGRESO, 103) AS FECHA, CAST(I.FECHAINGRESO AS DATETIME) AS FECHAORDEN, I.CODINGRESO AS NUMERO, " & _
              "RTRIM(CO.NUMCONCEPTO) AS NUMCONCEPTO, RTRIM(CO.DESCONCEPTO) AS DESCONCEPTO, RTRIM(M.NUMMONEDA) AS NUMMONEDA, IDE.IMPORTE AS IMPORTE, " & _
              "CASE WHEN I.CODMONEDA = @MONEDA THEN IDE.IMPORTE ELSE ROUND(IDE.IMPORTE * I.COTIZACION1 / @COTIZACION, @DECIMALES) END AS IMPORTEMONEDA " & _
              "FROM PRESTAMOCAJAINGRESOCAB I INNER JOIN PRESTAMOCAJAINGRESODET IDE ON I.CODINGRESO = IDE.CODINGRESO " & _
              "INNER JOIN SUCURSAL SU ON I.CODSUCURSAL = SU.CODSUCURSAL " & _
              "INNER JOIN PRESTAMOCAJACONCEPTO CO ON IDE.CODCONCEPTO = CO.CODCONCEPTO INNER JOIN MONEDA M ON I.CODMONEDA = M.CODMONEDA " & _
              "WHERE I.ELIMINADO = 0 AND I.CODEMPRESA = @EMPRESA " & condiciones & " "
        Return RegistrosCaja(desdeSucursal, hastaSucursal, desdeFecha, hastaFecha, codMoneda, moneda, cotizacion, canDecimales, titulo, tipo)
    End Function

    ' Ordena y lee la consulta de egresos o ingresos varios que quedó en sql; tipo 1 ordena las
    ' sucursales por número, 0 por su código como texto.
    Private Function RegistrosCaja(ByVal desdeSucursal As String, ByVal hastaSucursal As String, ByVal desdeFecha As String, ByVal hastaFecha As String, ByVal codMoneda As Long, ByVal moneda As String, ByVal cotizacion As String, ByVal canDecimales As Integer, ByVal titulo As Byte, ByVal tipo As Byte) As DataSet
        ' Relies on sql already holding a query that ends after its WHERE clause with a space.
        ' Running it on its own would append ORDER BY to whatever sql last held.
        Dim ds As DataSet = Formato()
        Dim comando As SqlCommand
        ' tipo 1 orders by the zero-padded ORDENSUCURSAL, so "2" sorts before "10". Any other
        ' value sorts NUMSUCURSAL as text, so "10" comes before "2".
        If tipo = 1 Then
            sql = sql & "ORDER BY ORDENSUCURSAL, FECHAORDEN, NUMERO "
        Else
            sql = sql & "ORDER BY NUMSUCURSAL, FECHAORDEN, NUMERO "
        End If
        comando = Consulta(sql, CLng(Sesion("EmpCodigo")))
        ParametrosMoneda(comando, codMoneda, CDec(cotizacion), canDecimales)
        ' Numero1 of the header is the row count, Numero2 the report's cotización, and Numero3 the
        ' title flag. Here titulo goes in Numero3, unlike other reports that put it in Numero2.
        Cabecera(ds, "Numero1", LlenarDetalle(ds, comando, "Campo1", "NUMSUCURSAL", "Campo2", "DESSUCURSAL", "Campo3", "FECHA", _
                     "Campo4", "NUMCONCEPTO", "Campo5", "DESCONCEPTO", "Campo10", "NUMMONEDA", "Numero1", "NUMERO", "Numero2", "IMPORTE", "Numero3", "IMPORTEMONEDA"), _
                  "Campo1", Sesion("EmpDescripcion"), "Campo2", desdeSucursal, "Campo3", hastaSucursal, "Campo4", desdeFecha, "Campo5", hastaFecha, _
                  "Campo6", moneda, "Numero2", CDec(cotizacion), "Numero3", titulo)
        Return ds
    End Function

#End Region

#Region " Sueldos "

    ' Cierres de liquidación de sueldos (PROCESOCIERRE), uno por cierre, con haberes, descuentos y si
    ' ya se contabilizó.
    Public Function infControlLiquidacion1(ByVal direccion As String, ByVal empCodigo As Long, ByVal empDescripcion As String, ByVal desdeSucursal As String, ByVal hastaSucursal As String, ByVal desdeFecha As String, ByVal hastaFecha As String, ByVal desSucursal1 As String, ByVal desSucursal2 As String, ByVal condiciones As String) As DataSet
        ' One row per closing. The columns of the other variant are filled with '', so both share
        ' one mapping. TIPOCIERRE turns codes 2 to 6 into the labels shown, and any other code
        ' into ''. CONTABILIZADO is 'Si' when any MOVIASIENTOMOVI row points to the closing
        ' through either closing column. The text ends in ", " so ControlLiquidacion can continue
        ' the column list.
        sql = "SELECT PC.CODCIERRE AS CODCIERRE, '' AS NUMTIPOMOV, '' AS DESTIPOMOV, " & _
              "CASE MAX(PC.TIPOCIERRE) WHEN 2 THEN 'Anticipo' WHEN 3 THEN 'Salario' WHEN 4 THEN 'Complemento' WHEN 5 THEN 'Aguinaldo' WHEN 6 THEN 'Extraordinarios' ELSE '' END AS TIPOCIERRE, " & _
              "CASE WHEN (SELECT COUNT(MA.CODASIENTO) FROM MOVIASIENTOMOVI MA WHERE MA.CODCIERRESUELDOLIQ = PC.CODCIERRE OR MA.CODCIERRESUELDO = PC.CODCIERRE) > 0 THEN 'Si' ELSE 'No' END AS CONTABILIZADO, "
        ' Grouping only by CODCIERRE is why every other column in ControlLiquidacion is wrapped in
        ' MAX or SUM.
        Return ControlLiquidacion(" GROUP BY PC.CODCIERRE ORDER BY NUMSUCURSAL, FECHAORDEN, CODCIERRE ", direccion, empCodigo, empDescripcion, desdeSucursal, hastaSucursal, desdeFecha, hastaFecha, desSucursal1, desSucursal2, condiciones)
    End Function

    ' Los mismos cierres abiertos por tipo de movimiento de sueldo.
    Public Function infControlLiquidacion2(ByVal direccion As String, ByVal empCodigo As Long, ByVal empDescripcion As String, ByVal desdeSucursal As String, ByVal hastaSucursal As String, ByVal desdeFecha As String, ByVal hastaFecha As String, ByVal desSucursal1 As String, ByVal desSucursal2 As String, ByVal condiciones As String) As DataSet
        ' Splits each closing by movement type. NUMTIPOMOV is grouped, so it needs no MAX, while
        ' its description does. TIPOCIERRE and CONTABILIZADO stay '' in this variant.
        sql = "SELECT PC.CODCIERRE AS CODCIERRE, RTRIM(TM.NUMTIPOMOV) AS NUMTIPOMOV, MAX(RTRIM(TM.DESTIPOMOV)) AS DESTIPOMOV, '' AS TIPOCIERRE, '' AS CONTABILIZADO, "
        Return ControlLiquidacion(" GROUP BY PC.CODCIERRE, TM.NUMTIPOMOV ORDER BY NUMSUCURSAL, FECHAORDEN, CODCIERRE, NUMTIPOMOV ", direccion, empCodigo, empDescripcion, desdeSucursal, hastaSucursal, desdeFecha, hastaFecha, desSucursal1, desSucursal2, condiciones)
    End Function

    ' Completa la consulta de cierres que quedó en sql (haberes suman con SUMARESTA = 1, descuentos
    ' restan con 0) y la lee.
    Private Function ControlLiquidacion(ByVal agrupar As String, ByVal direccion As String, ByVal empCodigo As Long, ByVal empDescripcion As String, ByVal desdeSucursal As String, ByVal hastaSucursal As String, ByVal desdeFecha As String, ByVal hastaFecha As String, ByVal desSucursal1 As String, ByVal desSucursal2 As String, ByVal condiciones As String) As DataSet
        ' Unlike the other reports, this uses the schema file at direccion and the company given
        ' by the caller instead of the session file.
        Dim ds As New DataSet
        ds.ReadXml(direccion)
        ' Appends to the partial SELECT left in sql by the caller. Movements with SUMARESTA 1 add
        ' to HABERES and those with 0 to DESCUENTOS. NETO adds the first and subtracts every other
        ' movement: 1000 in haberes and 200 in descuentos give a NETO of 800. condiciones is
        ' followed directly by agrupar, which starts with a space.
        sql = sql & "MAX(RTRIM(S.NUMSUCURSAL)) AS NUMSUCURSAL, MAX(RTRIM(S.DESSUCURSAL)) AS DESSUCURSAL, " & _
              "CONVERT(VARCHAR(10), MAX(PC.FECHADESDE), 103) AS FECHADESDE, CONVERT(VARCHAR(10), MAX(PC.FECHAHASTA), 103) AS FECHAHASTA, " & _
              "MAX(PC.FECHADESDE) AS FECHAORDEN, " & _
              "SUM(CASE WHEN PC.SUMARESTA = 1 THEN PC.IMPORTEMOV ELSE 0 END) AS HABERES, " & _
              "SUM(CASE WHEN PC.SUMARESTA = 0 THEN PC.IMPORTEMOV ELSE 0 END) AS DESCUENTOS, " & _
              "SUM(CASE WHEN PC.SUMARESTA = 1 THEN PC.IMPORTEMOV ELSE -PC.IMPORTEMOV END) AS NETO " & _
              "FROM PROCESOCIERRE PC INNER JOIN SUCURSAL S ON PC.CODSUCURSAL = S.CODSUCURSAL " & _
              "INNER JOIN TIPOMOVIMIENTOSUELDO TM ON PC.CODTIPOMOV = TM.CODTIPOMOV " & _
              "WHERE PC.CODEMPRESA = @EMPRESA " & condiciones & agrupar
        ' Campo6, Campo7 and Campo12 carry the columns that only one of the two variants fills,
        ' and Numero1 of Detalle is the closing code. The header receives only the company and the
        ' branch and date ranges. Each branch range joins the code and the description with a
        ' space.
        Cabecera(ds, "Numero1", LlenarDetalle(ds, Consulta(sql, empCodigo), "Campo1", "NUMSUCURSAL", "Campo2", "DESSUCURSAL", _
                     "Campo3", "FECHADESDE", "Campo4", "FECHAHASTA", "Campo5", "TIPOCIERRE", "Campo6", "NUMTIPOMOV", "Campo7", "DESTIPOMOV", _
                     "Campo12", "CONTABILIZADO", "Numero1", "CODCIERRE", "Numero2", "HABERES", "Numero3", "DESCUENTOS", "Numero4", "NETO"), _
                  "Campo1", empDescripcion, "Campo2", desdeSucursal & " " & desSucursal1, "Campo3", hastaSucursal & " " & desSucursal2, _
                  "Campo4", desdeFecha, "Campo5", hastaFecha)
        Return ds
    End Function

#End Region

End Class
