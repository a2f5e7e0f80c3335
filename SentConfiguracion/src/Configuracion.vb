' Reads and writes rows of the CONFIGURACION table, where each row ties a company to its settings:
' decimal places, currencies, colours, sizes, date format, default concepts and ledger accounts.
' Insertar and Modificar take the settings as strings, replace a value meaning none with the
' marker "NULL", and bind everything through ValorNumerico or ValorTexto, which send the marker or
' an empty string to the database as NULL. DsRecorrerDescripcion, DsRecorrerDescripcionconf and
' BuscarConfiguracion run the same SELECT, which swaps NULLs for defaults and looks up currency
' and account codes in MONEDA and PLANCUENTAS. Every method takes its connection from BD.ABD and
' works through shared instance fields, so calls on one instance must not overlap.
Imports System.Data.SqlClient
Imports BD.ABD
Imports Funcion.Funcion
Public Class Configuracion

    ''' <summary>
    ''' Source of connections. Each method calls Abrir on it and closes the result itself, except
    ''' BuscarConfiguracion, which passes that duty to the reader it returns and also replaces this
    ''' object with a new BD.ABD.
    ''' </summary>
    Dim ser As New BD.ABD
    ''' <summary>
    ''' Used only by Insertar, whose MaximoMas1 call supplies the code for a new row.
    ''' </summary>
    Dim max As New Funcion.Funcion
    ''' <summary>
    ''' sql, cmd, ds, dr, da and cnn are scratch fields that every method overwrites. A value one
    ''' method leaves here, such as the DataSet in ds, is replaced by the next call on the same
    ''' instance.
    ''' </summary>
    Dim sql As String
    Dim cmd As SqlCommand
    Dim ds As DataSet
    Dim dr As SqlDataReader
    Dim da As SqlDataAdapter
    Dim cnn As SqlConnection
    Dim codPlanes As Long
    Dim strFecha As String
    ''' <summary>
    ''' es-PY culture with user overrides enabled. Its only use is parsing the text of Now in
    ''' Insertar and Modificar.
    ''' </summary>
    Dim formato As New System.Globalization.CultureInfo("es-PY", True)
    Dim fecha As Date
    Dim fechaSistema As Date
    ''' <summary>
    ''' A single table named DESCRIPCION that lives as long as the instance.
    ''' DsRecorrerDescripcionconf clears and refills it on each call and returns this same object
    ''' every time.
    ''' </summary>
    Dim dt As New DataTable("DESCRIPCION")

    ''' <summary>
    ''' Inserts one configuration row and returns its code, or 0 when anything inside the Try fails.
    ''' The codConfiguracion argument is never used as passed, because the code from MaximoMas1
    ''' overwrites it. Most numeric settings go through a Val test that turns zero into the marker
    ''' "NULL", and ValorNumerico later turns that marker into DBNull.
    ''' </summary>
    Public Function Insertar(ByVal codConfiguracion As Long, ByVal codigo_usuario As Integer, ByVal codigo_empresa As Long, _
    ByVal canDecimalesImporte As String, ByVal canDecimalesCantidad As String, ByVal Moneda1 As String, ByVal Moneda2 As String, _
     ByVal Producto1 As String, ByVal Producto2 As String, ByVal Producto3 As String, _
     ByVal CalcIva As String, ByVal CalcDesc As String, ByVal PorcenDesc As String, ByVal ConCostopp As String, _
      ByVal Costuc As String, ByVal Color1 As String, ByVal Color2 As String, _
      ByVal Color3 As String, ByVal Color4 As String, ByVal Color5 As String, _
      ByVal Color6 As String, ByVal Color7 As String, ByVal Color8 As String, _
      ByVal Color9 As String, ByVal Color10 As String, ByVal Tamano1 As String, _
      ByVal Tamano2 As String, ByVal Tamano3 As String, ByVal Tamano4 As String, _
      ByVal Tamano5 As String, ByVal Tamano6 As String, ByVal FormatoFecha As String, _
 ByVal ConCompras As String, ByVal ConVentas As String, ByVal ConCaja As String, _
 ByVal ConCobros As String, ByVal ConPagos As String, ByVal ConBancos As String, _
 ByVal ConDevo As String, ByVal ConTransfer As String, ByVal ConAjuste As String, _
 ByVal ConTarje As String, ByVal ConDebito As String, ByVal ConCredito As String, _
 ByVal ConRetenPro As String, ByVal ConRetenCli As String, ByVal CueDifCamPago As String, _
         ByVal CueDifCamCobro As String, ByVal CuentaPollosFaenados As String, ByVal CuentaVentaPollosFaenados As String, ByVal CuentaImportacion As String, ByVal CuentaFuturo2 As String, _
         ByVal CuentaCaja As String, ByVal CuentaFuturo4 As String) As Long
        ' The SqlConnection created here is replaced at once by the one Abrir returns. Abrir runs
        ' before the Try, so a failure to connect reaches the caller as an exception rather than
        ' as a return value of 0.
        cnn = New SqlConnection
        cnn = ser.Abrir
        Try
            ' The row's key comes from MaximoMas1 over CODCONFIGURACION in CONFIGURACION on the
            ' open connection, whatever value the caller passed in.
            codConfiguracion = max.MaximoMas1("CODCONFIGURACION", "CONFIGURACION", cnn)
            ' A result of 0 becomes 1, so this method never produces 0 as a code. That keeps 0
            ' free to signal failure in the Catch below.
            If codConfiguracion = 0 Then codConfiguracion = 1
            ' Now is turned into text with the current culture and read back with the es-PY culture.
            ' Both cultures must agree on day and month order for this to give today's date. It runs
            ' inside the Try, as does the code lookup above, so an exception here returns 0.
            fechaSistema = Date.Parse(Now, formato)
            ' Assigning the Date to a String converts it with the current culture's date and time
            ' patterns. SQL Server must then parse that text under its own date settings when it
            ' stores FECGRA.
            strFecha = fechaSistema

            ' Val reads only the leading number, so "", "0", "0.00" and "abc" all give 0 and
            ' become "NULL", which is stored as NULL. "2" passes unchanged. "12abc" also passes,
            ' because Val reads 12, but the text "12abc" is what gets sent, and a numeric column
            ' rejects it, which makes the insert return 0.
            If Val(canDecimalesImporte) = 0 Then
                canDecimalesImporte = "NULL"
            Else

            End If
            If Val(canDecimalesCantidad) = 0 Then
                canDecimalesCantidad = "NULL"
            Else

            End If
            If Val(Moneda1) = 0 Then
                Moneda1 = "NULL"
            Else

            End If
            If Val(Moneda2) = 0 Then
                Moneda2 = "NULL"
            Else

            End If
            ' By the same Val rule, a flag passed as "0" is stored as NULL rather than 0. The
            ' reading queries map a NULL flag back to "0" with isnull.
            If Val(CalcIva) = 0 Then
                CalcIva = "NULL"
            Else

            End If
            If Val(CalcDesc) = 0 Then
                CalcDesc = "NULL"
            Else

            End If
            If Val(PorcenDesc) = 0 Then
                PorcenDesc = "NULL"
            Else

            End If
            If Val(ConCostopp) = 0 Then
                ConCostopp = "NULL"
            Else

            End If
            If Val(Costuc) = 0 Then
                Costuc = "NULL"
            Else

            End If
            ' A size of 0 or blank is stored as NULL. The reading queries return NULL sizes as 8,
            ' so a size saved as "0" reads back as "8".
            If Val(Tamano1) = 0 Then
                Tamano1 = "NULL"
            Else

            End If
            If Val(Tamano2) = 0 Then
                Tamano2 = "NULL"
            Else

            End If
            If Val(Tamano3) = 0 Then
                Tamano3 = "NULL"
            Else

            End If
            If Val(Tamano4) = 0 Then
                Tamano4 = "NULL"
            Else

            End If
            If Val(Tamano5) = 0 Then
                Tamano5 = "NULL"
            Else

            End If
            If Val(Tamano6) = 0 Then
                Tamano6 = "NULL"
            Else

            End If
            ' Concept codes of 0 are stored as NULL. The reading queries show a NULL concept as
            ' "0".
            If Val(ConCompras) = 0 Then
                ConCompras = "NULL"
            Else

            End If
            If Val(ConVentas) = 0 Then
                ConVentas = "NULL"
            Else

            End If
            If Val(ConCaja) = 0 Then
                ConCaja = "NULL"
            Else

            End If
            If Val(ConCobros) = 0 Then
                ConCobros = "NULL"
            Else

            End If
            If Val(ConPagos) = 0 Then
                ConPagos = "NULL"
            Else

            End If
            If Val(ConBancos) = 0 Then
                ConBancos = "NULL"
            Else

            End If
            If Val(ConDevo) = 0 Then
                ConDevo = "NULL"
            Else

            End If
            If Val(ConTransfer) = 0 Then
                ConTransfer = "NULL"
            Else

            End If
            If Val(ConAjuste) = 0 Then
                ConAjuste = "NULL"
            Else

            End If
            If Val(ConTarje) = 0 Then
                ConTarje = "NULL"
            Else

            End If
            If Val(ConDebito) = 0 Then
                ConDebito = "NULL"
            Else

            End If
            If Val(ConCredito) = 0 Then
                ConCredito = "NULL"
            Else

            End If
            If Val(ConRetenPro) = 0 Then
                ConRetenPro = "NULL"
            Else

            End If
            If Val(ConRetenCli) = 0 Then
                ConRetenCli = "NULL"
            Else

            End If
            ' Exchange-difference accounts of 0 become NULL. The readers resolve a stored account
            ' through PLANCUENTAS and show 0 when there is none.
            If Val(CueDifCamPago) = 0 Then
                CueDifCamPago = "NULL"
            Else

            End If
            If Val(CueDifCamCobro) = 0 Then
                CueDifCamCobro = "NULL"
            Else

            End If

            ' These account fields are compared with the exact text "0" instead of going through
            ' Val. An empty string still ends up as DBNull through ValorNumerico, but "0.0" or "
            ' 0" are sent as they are and SQL Server converts them when it stores them.
            If CuentaPollosFaenados = "0" Then
                CuentaPollosFaenados = "NULL"
            End If
            If CuentaVentaPollosFaenados = "0" Then
                CuentaVentaPollosFaenados = "NULL"
            End If
            If CuentaImportacion = "0" Then
                CuentaImportacion = "NULL"
            End If
            If CuentaFuturo2 = "0" Then
                CuentaFuturo2 = "NULL"
            End If
            If CuentaCaja = "0" Then
                CuentaCaja = "NULL"
            End If
            If CuentaFuturo4 = "0" Then
                CuentaFuturo4 = "NULL"
            End If

            sql = ""
            ' Named-parameter INSERT whose column list and VALUES list run in the same order.
            ' Adding a setting means changing both lists and adding a matching AddWithValue below.
            sql = "INSERT INTO CONFIGURACION(CODCONFIGURACION, CODUSUARIO, CODEMPRESA, CANDECIMALESIMPORTE, " + _
            "CANDECIMALESCANTIDAD, MONEDA1, MONEDA2, PRODUCTO1, PRODUCTO2, PRODUCTO3, CALCIVA, CALCDESC, PORCENDESC," + _
            "COSTOPP, COSTOUC, COLOR1, COLOR2, COLOR3, COLOR4, COLOR5, COLOR6, COLOR7, COLOR8, COLOR9, COLOR10, TAMANO1, " + _
            "TAMANO2, TAMANO3, TAMANO4, TAMANO5, TAMANO6, FORMATOFECHA, FECGRA, CONCOMPRAS, CONVENTAS, CONCAJA, CONCOBROS, " + _
            "CONPAGOS, CONBANCOS, CONDEVO, CONTRANSFER, CONAJUSTE, CONTARJE, CONNDEBITO, CONNCREDITO, CONRETENPRO, CONRETENCLI, " + _
            "CUEDIFCAMPAGO, CUEDIFCAMCOBRO, CUENTAPOLLOFAENADO, CUENTAVENTAPOLLOFAENADO, CUENTAIMPORTACION, CUENTACAJA)" + _
            " VALUES (@CODCONFIGURACION, @CODUSUARIO, @CODEMPRESA, @CANDECIMALESIMPORTE, " + _
            "@CANDECIMALESCANTIDAD, @MONEDA1, @MONEDA2, @PRODUCTO1, @PRODUCTO2, @PRODUCTO3, @CALCIVA, @CALCDESC, @PORCENDESC, " + _
            "@COSTOPP, @COSTOUC, @COLOR1, @COLOR2, @COLOR3, @COLOR4, @COLOR5, " + _
            "@COLOR6, @COLOR7, @COLOR8, @COLOR9, @COLOR10, @TAMANO1, @TAMANO2, " + _
            "@TAMANO3, @TAMANO4, @TAMANO5, @TAMANO6, @FORMATOFECHA, @FECGRA, @CONCOMPRAS, " + _
            "@CONVENTAS, @CONCAJA, @CONCOBROS, @CONPAGOS, @CONBANCOS, @CONDEVO, @CONTRANSFER, " + _
            "@CONAJUSTE, @CONTARJE, @CONNDEBITO, @CONNCREDITO, @CONRETENPRO, @CONRETENCLI, @CUEDIFCAMPAGO, @CUEDIFCAMCOBRO, @CUENTAPOLLOFAENADO, @CUENTAVENTAPOLLOFAENADO, @CUENTAIMPORTACION, @CUENTACAJA)"

            ' The parameters are bound by name. AddWithValue with a String argument sends text, so
            ' SQL Server converts each numeric setting to its column's type. Text it cannot
            ' convert raises an error, and the Catch turns that into 0.
            cmd = New SqlCommand(sql, cnn)
            cmd.Parameters.AddWithValue("@CODCONFIGURACION", codConfiguracion)
            cmd.Parameters.AddWithValue("@CODUSUARIO", codigo_usuario)
            cmd.Parameters.AddWithValue("@CODEMPRESA", codigo_empresa)
            ' ValorNumerico turns the "NULL" marker from the checks above, or an empty string,
            ' into DBNull. Any other text is passed on as it is.
            cmd.Parameters.AddWithValue("@CANDECIMALESIMPORTE", ValorNumerico(canDecimalesImporte))
            cmd.Parameters.AddWithValue("@CANDECIMALESCANTIDAD", ValorNumerico(canDecimalesCantidad))
            cmd.Parameters.AddWithValue("@MONEDA1", ValorNumerico(Moneda1))
            cmd.Parameters.AddWithValue("@MONEDA2", ValorNumerico(Moneda2))
            ' Product and colour names go through ValorTexto, so only an empty string becomes
            ' NULL. A value of "0" is stored as the text "0".
            cmd.Parameters.AddWithValue("@PRODUCTO1", ValorTexto(Producto1))
            cmd.Parameters.AddWithValue("@PRODUCTO2", ValorTexto(Producto2))
            cmd.Parameters.AddWithValue("@PRODUCTO3", ValorTexto(Producto3))
            cmd.Parameters.AddWithValue("@CALCIVA", ValorNumerico(CalcIva))
            cmd.Parameters.AddWithValue("@CALCDESC", ValorNumerico(CalcDesc))
            cmd.Parameters.AddWithValue("@PORCENDESC", ValorNumerico(PorcenDesc))
            cmd.Parameters.AddWithValue("@COSTOPP", ValorNumerico(ConCostopp))
            cmd.Parameters.AddWithValue("@COSTOUC", ValorNumerico(Costuc))
            cmd.Parameters.AddWithValue("@COLOR1", ValorTexto(Color1))
            cmd.Parameters.AddWithValue("@COLOR2", ValorTexto(Color2))
            cmd.Parameters.AddWithValue("@COLOR3", ValorTexto(Color3))
            cmd.Parameters.AddWithValue("@COLOR4", ValorTexto(Color4))
            cmd.Parameters.AddWithValue("@COLOR5", ValorTexto(Color5))
            cmd.Parameters.AddWithValue("@COLOR6", ValorTexto(Color6))
            cmd.Parameters.AddWithValue("@COLOR7", ValorTexto(Color7))
            cmd.Parameters.AddWithValue("@COLOR8", ValorTexto(Color8))
            cmd.Parameters.AddWithValue("@COLOR9", ValorTexto(Color9))
            cmd.Parameters.AddWithValue("@COLOR10", ValorTexto(Color10))
            cmd.Parameters.AddWithValue("@TAMANO1", ValorNumerico(Tamano1))
            cmd.Parameters.AddWithValue("@TAMANO2", ValorNumerico(Tamano2))
            cmd.Parameters.AddWithValue("@TAMANO3", ValorNumerico(Tamano3))
            cmd.Parameters.AddWithValue("@TAMANO4", ValorNumerico(Tamano4))
            cmd.Parameters.AddWithValue("@TAMANO5", ValorNumerico(Tamano5))
            cmd.Parameters.AddWithValue("@TAMANO6", ValorNumerico(Tamano6))
            ' The date format text has no zero test. An empty value is stored as NULL, and the
            ' reading queries return FORMATOFECHA without an isnull default, so callers then get
            ' DBNull.
            cmd.Parameters.AddWithValue("@FORMATOFECHA", ValorTexto(FormatoFecha))
            ' The culture-formatted text from strFecha, built before the zero checks.
            cmd.Parameters.AddWithValue("@FECGRA", strFecha)
            cmd.Parameters.AddWithValue("@CONCOMPRAS", ValorNumerico(ConCompras))
            cmd.Parameters.AddWithValue("@CONVENTAS", ValorNumerico(ConVentas))
            cmd.Parameters.AddWithValue("@CONCAJA", ValorNumerico(ConCaja))
            cmd.Parameters.AddWithValue("@CONCOBROS", ValorNumerico(ConCobros))
            cmd.Parameters.AddWithValue("@CONPAGOS", ValorNumerico(ConPagos))
            cmd.Parameters.AddWithValue("@CONBANCOS", ValorNumerico(ConBancos))
            cmd.Parameters.AddWithValue("@CONDEVO", ValorNumerico(ConDevo))
            cmd.Parameters.AddWithValue("@CONTRANSFER", ValorNumerico(ConTransfer))
            cmd.Parameters.AddWithValue("@CONAJUSTE", ValorNumerico(ConAjuste))
            cmd.Parameters.AddWithValue("@CONTARJE", ValorNumerico(ConTarje))
            cmd.Parameters.AddWithValue("@CONNDEBITO", ValorNumerico(ConDebito))
            cmd.Parameters.AddWithValue("@CONNCREDITO", ValorNumerico(ConCredito))
            cmd.Parameters.AddWithValue("@CONRETENPRO", ValorNumerico(ConRetenPro))
            cmd.Parameters.AddWithValue("@CONRETENCLI", ValorNumerico(ConRetenCli))
            cmd.Parameters.AddWithValue("@CUEDIFCAMPAGO", ValorNumerico(CueDifCamPago))
            cmd.Parameters.AddWithValue("@CUEDIFCAMCOBRO", ValorNumerico(CueDifCamCobro))
            cmd.Parameters.AddWithValue("@CUENTAPOLLOFAENADO", ValorNumerico(CuentaPollosFaenados))
            cmd.Parameters.AddWithValue("@CUENTAVENTAPOLLOFAENADO", ValorNumerico(CuentaVentaPollosFaenados))
            cmd.Parameters.AddWithValue("@CUENTAIMPORTACION", ValorNumerico(CuentaImportacion))
            cmd.Parameters.AddWithValue("@CUENTACAJA", ValorNumerico(CuentaCaja))
            ' Any database error here, such as a duplicate key or a failed conversion, goes to the
            ' bare Catch.
            cmd.ExecuteNonQuery()
        Catch
            ' Every exception is swallowed without a message. Callers find out about a failure
            ' only from the 0 return.
            Insertar = 0
            Exit Function
        Finally
            ' The Finally block runs even after Exit Function in the Catch, so the connection is
            ' closed on both the success path and the failure path.
            cnn.Close()
        End Try
        ' On success, returns the generated code, which the caller needs for later calls such as
        ' Modificar or Eliminar.
        Insertar = codConfiguracion
    End Function

    ''' <summary>
    ''' The match on "NULL" is case-sensitive, so "null" is passed on as text. VB's = treats Nothing
    ''' as equal to "", so a Nothing argument also becomes DBNull. Anything else is returned as the
    ''' same String for SQL Server to convert, for example "12" into an int column.
    ''' </summary>
    Private Function ValorNumerico(ByVal valor As String) As Object
        If valor = "" OrElse valor = "NULL" Then Return DBNull.Value
        Return valor
    End Function

    ''' <summary>
    ''' Only an empty string or Nothing becomes DBNull. "NULL", "0" and strings of spaces are kept
    ''' as literal text.
    ''' </summary>
    Private Function ValorTexto(ByVal valor As String) As Object
        If valor = "" Then Return DBNull.Value
        Return valor
    End Function

    ''' <summary>
    ''' Deletes by configuration code alone, without checking the company. The key is trimmed, so "
    ''' 7 " becomes "7", and sent as text for SQL Server to compare. The result is True whenever the
    ''' command runs, even if no row matched, because the affected-row count is ignored.
    ''' </summary>
    Public Function Eliminar(ByVal valor_de_la_clave_primaria As String) As Boolean
        ' Abrir runs outside the Try, so a connection failure propagates instead of returning
        ' False.
        cnn = ser.Abrir
        sql = ""

        Try
            sql = "DELETE FROM CONFIGURACION WHERE CODCONFIGURACION = @CODCONFIGURACION"
            cmd = New SqlCommand(sql, cnn)
            cmd.Parameters.AddWithValue("@CODCONFIGURACION", valor_de_la_clave_primaria.Trim)
            cmd.ExecuteNonQuery()
        Catch e As Exception
            ' The exception is discarded without a message, and the function returns False.
            Eliminar = False
            Exit Function
        Finally
            cnn.Close()
        End Try
        Eliminar = True
    End Function

    ''' <summary>
    ''' Updates the row whose code is codConfiguracion. It takes the same arguments as Insertar but
    ''' applies different zero rules. CODEMPRESA is not in the SET list, so a row keeps its company.
    ''' The result is True whenever the command runs, even if no row matched.
    ''' </summary>
    Public Function Modificar(ByVal codConfiguracion As Long, ByVal codigo_usuario As Integer, ByVal codigo_empresa As Long, _
    ByVal canDecimalesImporte As String, ByVal canDecimalesCantidad As String, ByVal Moneda1 As String, ByVal Moneda2 As String, _
     ByVal Producto1 As String, ByVal Producto2 As String, ByVal Producto3 As String, _
     ByVal CalcIva As String, ByVal CalcDesc As String, ByVal PorcenDesc As String, ByVal ConCostopp As String, _
      ByVal Costuc As String, ByVal Color1 As String, ByVal Color2 As String, _
      ByVal Color3 As String, ByVal Color4 As String, ByVal Color5 As String, _
      ByVal Color6 As String, ByVal Color7 As String, ByVal Color8 As String, _
      ByVal Color9 As String, ByVal Color10 As String, ByVal Tamano1 As String, _
      ByVal Tamano2 As String, ByVal Tamano3 As String, ByVal Tamano4 As String, _
      ByVal Tamano5 As String, ByVal Tamano6 As String, ByVal FormatoFecha As String, _
 ByVal ConCompras As String, ByVal ConVentas As String, ByVal ConCaja As String, _
 ByVal ConCobros As String, ByVal ConPagos As String, ByVal ConBancos As String, _
 ByVal ConDevo As String, ByVal ConTransfer As String, ByVal ConAjuste As String, _
 ByVal ConTarje As String, ByVal ConDebito As String, ByVal ConCredito As String, _
 ByVal ConRetenPro As String, ByVal ConRetenCli As String, ByVal CueDifCamPago As String, _
         ByVal CueDifCamCobro As String, ByVal CuentaPollosFaenados As String, ByVal CuentaVentaPollosFaenados As String, ByVal CuentaImportacion As String, ByVal CuentaFuturo2 As String, _
         ByVal CuentaCaja As String, ByVal CuentaFuturo4 As String) As Boolean
        ' As in Insertar, the new SqlConnection is replaced by the one Abrir returns, and both
        ' steps sit outside the Try.
        cnn = New SqlConnection
        cnn = ser.Abrir
        ' Unlike in Insertar, the parse runs before the Try, so an error here reaches the caller
        ' as an exception instead of a False return.
        fechaSistema = Date.Parse(Now, formato)
        strFecha = fechaSistema
        Try

            ' Values here are compared with the exact text "0", not tested with Val. "0" becomes
            ' NULL, "" becomes DBNull through ValorNumerico, but "0.00" is sent as text and stored
            ' as its converted value. Insertar would turn that same "0.00" into NULL.
            If canDecimalesImporte = "0" Then
                canDecimalesImporte = "NULL"
            Else

            End If
            If canDecimalesCantidad = "0" Then
                canDecimalesCantidad = "NULL"
            Else

            End If
            If Moneda1 = "0" Then
                Moneda1 = "NULL"
            Else

            End If
            If Moneda2 = "0" Then
                Moneda2 = "NULL"
            Else

            End If
            If CalcIva = "0" Then
                CalcIva = "NULL"
            Else

            End If
            If CalcDesc = "0" Then
                CalcDesc = "NULL"
            Else

            End If
            ' PorcenDesc is tested for an empty string, not "0". A discount of "0" is therefore
            ' stored as 0 here, while Insertar stores it as NULL.
            If PorcenDesc = "" Then
                PorcenDesc = "NULL"
            Else

            End If
            If ConCostopp = "0" Then
                ConCostopp = "NULL"
            Else

            End If
            If Costuc = "0" Then
                Costuc = "NULL"
            Else

            End If
            If Tamano1 = "0" Then
                Tamano1 = "NULL"
            Else

            End If
            If Tamano2 = "0" Then
                Tamano2 = "NULL"
            Else

            End If
            If Tamano3 = "0" Then
                Tamano3 = "NULL"
            Else

            End If
            If Tamano4 = "0" Then
                Tamano4 = "NULL"
            Else

            End If
            If Tamano5 = "0" Then
                Tamano5 = "NULL"
            Else

            End If
            If Tamano6 = "0" Then
                Tamano6 = "NULL"
            Else

            End If
            If ConCompras = "0" Then
                ConCompras = "NULL"
            Else

            End If
            If ConVentas = "0" Then
                ConVentas = "NULL"
            Else

            End If
            If ConCaja = "0" Then
                ConCaja = "NULL"
            Else

            End If
            If ConCobros = "0" Then
                ConCobros = "NULL"
            Else

            End If
            If ConPagos = "0" Then
                ConPagos = "NULL"
            Else

            End If
            If ConBancos = "0" Then
                ConBancos = "NULL"
            Else

            End If
            If ConDevo = "0" Then
                ConDevo = "NULL"
            Else

            End If
            If ConTransfer = "0" Then
                ConTransfer = "NULL"
            Else

            End If
            If ConAjuste = "0" Then
                ConAjuste = "NULL"
            Else

            End If
            If ConTarje = "0" Then
                ConTarje = "NULL"
            Else

            End If
            If ConDebito = "0" Then
                ConDebito = "NULL"
            Else

            End If
            If ConCredito = "0" Then
                ConCredito = "NULL"
            Else

            End If
            If ConRetenPro = "0" Then
                ConRetenPro = "NULL"
            Else

            End If
            If ConRetenCli = "0" Then
                ConRetenCli = "NULL"
            Else

            End If
            If CueDifCamPago = "0" Then
                CueDifCamPago = "NULL"
            Else

            End If
            If CueDifCamCobro = "0" Then
                CueDifCamCobro = "NULL"
            Else

            End If
            ' Account fields follow the same exact-"0" rule as in Insertar.
            If CuentaPollosFaenados = "0" Then
                CuentaPollosFaenados = "NULL"
            End If
            If CuentaVentaPollosFaenados = "0" Then
                CuentaVentaPollosFaenados = "NULL"
            End If
            If CuentaImportacion = "0" Then
                CuentaImportacion = "NULL"
            End If
            If CuentaFuturo2 = "0" Then
                CuentaFuturo2 = "NULL"
            End If
            If CuentaCaja = "0" Then
                CuentaCaja = "NULL"
            End If
            If CuentaFuturo4 = "0" Then
                CuentaFuturo4 = "NULL"
            End If

            sql = ""
            ' Every setting column is rewritten on each call, so a blank argument writes NULL over
            ' whatever was stored before. The only filter is the configuration code in the WHERE
            ' clause.
            sql = "UPDATE CONFIGURACION SET CODUSUARIO = @CODUSUARIO, " + _
            "CANDECIMALESIMPORTE = @CANDECIMALESIMPORTE, CANDECIMALESCANTIDAD = @CANDECIMALESCANTIDAD, " + _
            "MONEDA1  = @MONEDA1 ,  MONEDA2 = @MONEDA2 , PRODUCTO1  = @PRODUCTO1, PRODUCTO2 = @PRODUCTO2 , " + _
            "PRODUCTO3 = @PRODUCTO3, CALCIVA = @CALCIVA, CALCDESC = @CALCDESC , PORCENDESC = @PORCENDESC, " + _
            "COSTOPP = @COSTOPP, COSTOUC = @COSTOUC , COLOR1 = @COLOR1, COLOR2 = @COLOR2, COLOR3 = @COLOR3, " + _
            "COLOR4 = @COLOR4, COLOR5 = @COLOR5, COLOR6 = @COLOR6, COLOR7 = @COLOR7, COLOR8 = @COLOR8, " + _
            "COLOR9 = @COLOR9, COLOR10 = @COLOR10 , TAMANO1 = @TAMANO1, TAMANO2 = @TAMANO2, TAMANO3 = @TAMANO3, " + _
            "TAMANO4 = @TAMANO4, TAMANO5 = @TAMANO5, TAMANO6 = @TAMANO6, FORMATOFECHA = @FORMATOFECHA, " + _
            "FECGRA = @FECGRA, CUEDIFCAMPAGO = @CUEDIFCAMPAGO, " + _
            "CUEDIFCAMCOBRO = @CUEDIFCAMCOBRO, CONCOMPRAS = @CONCOMPRAS , CONVENTAS = @CONVENTAS, " + _
            "CONCAJA = @CONCAJA, CONCOBROS = @CONCOBROS, CONPAGOS = @CONPAGOS, CONBANCOS = @CONBANCOS, " + _
            "CONDEVO = @CONDEVO, CONTRANSFER = @CONTRANSFER , CONAJUSTE = @CONAJUSTE, CONTARJE = @CONTARJE, " + _
            "CONNDEBITO = @CONNDEBITO, CONNCREDITO = @CONNCREDITO, CONRETENPRO = @CONRETENPRO, CONRETENCLI = @CONRETENCLI, " + _
            "CUENTAPOLLOFAENADO = @CUENTAPOLLOFAENADO, CUENTAVENTAPOLLOFAENADO = @CUENTAVENTAPOLLOFAENADO, " + _
            "CUENTAIMPORTACION = @CUENTAIMPORTACION, CUENTACAJA = @CUENTACAJA   WHERE CODCONFIGURACION = @CODCONFIGURACION"

            ' SqlClient binds parameters by name, so the order of the AddWithValue calls does not
            ' have to match the order in the SQL text. For example, @CODCONFIGURACION is added
            ' last.
            cmd = New SqlCommand(sql, cnn)
            cmd.Parameters.AddWithValue("@CODUSUARIO", codigo_usuario)
            cmd.Parameters.AddWithValue("@CANDECIMALESIMPORTE", ValorNumerico(canDecimalesImporte))
            cmd.Parameters.AddWithValue("@CANDECIMALESCANTIDAD", ValorNumerico(canDecimalesCantidad))
            cmd.Parameters.AddWithValue("@MONEDA1", ValorNumerico(Moneda1))
            cmd.Parameters.AddWithValue("@MONEDA2", ValorNumerico(Moneda2))
            cmd.Parameters.AddWithValue("@PRODUCTO1", ValorTexto(Producto1))
            cmd.Parameters.AddWithValue("@PRODUCTO2", ValorTexto(Producto2))
            cmd.Parameters.AddWithValue("@PRODUCTO3", ValorTexto(Producto3))
            cmd.Parameters.AddWithValue("@CALCIVA", ValorNumerico(CalcIva))
            cmd.Parameters.AddWithValue("@CALCDESC", ValorNumerico(CalcDesc))
            cmd.Parameters.AddWithValue("@PORCENDESC", ValorNumerico(PorcenDesc))
            cmd.Parameters.AddWithValue("@COSTOPP", ValorNumerico(ConCostopp))
            cmd.Parameters.AddWithValue("@COSTOUC", ValorNumerico(Costuc))
            cmd.Parameters.AddWithValue("@COLOR1", ValorTexto(Color1))
            cmd.Parameters.AddWithValue("@COLOR2", ValorTexto(Color2))
            cmd.Parameters.AddWithValue("@COLOR3", ValorTexto(Color3))
            cmd.Parameters.AddWithValue("@COLOR4", ValorTexto(Color4))
            cmd.Parameters.AddWithValue("@COLOR5", ValorTexto(Color5))
            cmd.Parameters.AddWithValue("@COLOR6", ValorTexto(Color6))
            cmd.Parameters.AddWithValue("@COLOR7", ValorTexto(Color7))
            cmd.Parameters.AddWithValue("@COLOR8", ValorTexto(Color8))
            cmd.Parameters.AddWithValue("@COLOR9", ValorTexto(Color9))
            cmd.Parameters.AddWithValue("@COLOR10", ValorTexto(Color10))
            cmd.Parameters.AddWithValue("@TAMANO1", ValorNumerico(Tamano1))
            cmd.Parameters.AddWithValue("@TAMANO2", ValorNumerico(Tamano2))
            cmd.Parameters.AddWithValue("@TAMANO3", ValorNumerico(Tamano3))
            cmd.Parameters.AddWithValue("@TAMANO4", ValorNumerico(Tamano4))
            cmd.Parameters.AddWithValue("@TAMANO5", ValorNumerico(Tamano5))
            cmd.Parameters.AddWithValue("@TAMANO6", ValorNumerico(Tamano6))
            cmd.Parameters.AddWithValue("@FORMATOFECHA", ValorTexto(FormatoFecha))
            cmd.Parameters.AddWithValue("@FECGRA", strFecha)
            cmd.Parameters.AddWithValue("@CUEDIFCAMPAGO", ValorNumerico(CueDifCamPago))
            cmd.Parameters.AddWithValue("@CUEDIFCAMCOBRO", ValorNumerico(CueDifCamCobro))
            cmd.Parameters.AddWithValue("@CONCOMPRAS", ValorNumerico(ConCompras))
            cmd.Parameters.AddWithValue("@CONVENTAS", ValorNumerico(ConVentas))
            cmd.Parameters.AddWithValue("@CONCAJA", ValorNumerico(ConCaja))
            cmd.Parameters.AddWithValue("@CONCOBROS", ValorNumerico(ConCobros))
            cmd.Parameters.AddWithValue("@CONPAGOS", ValorNumerico(ConPagos))
            cmd.Parameters.AddWithValue("@CONBANCOS", ValorNumerico(ConBancos))
            cmd.Parameters.AddWithValue("@CONDEVO", ValorNumerico(ConDevo))
            cmd.Parameters.AddWithValue("@CONTRANSFER", ValorNumerico(ConTransfer))
            cmd.Parameters.AddWithValue("@CONAJUSTE", ValorNumerico(ConAjuste))
            cmd.Parameters.AddWithValue("@CONTARJE", ValorNumerico(ConTarje))
            cmd.Parameters.AddWithValue("@CONNDEBITO", ValorNumerico(ConDebito))
            cmd.Parameters.AddWithValue("@CONNCREDITO", ValorNumerico(ConCredito))
            cmd.Parameters.AddWithValue("@CONRETENPRO", ValorNumerico(ConRetenPro))
            cmd.Parameters.AddWithValue("@CONRETENCLI", ValorNumerico(ConRetenCli))
            cmd.Parameters.AddWithValue("@CUENTAPOLLOFAENADO", ValorNumerico(CuentaPollosFaenados))
            cmd.Parameters.AddWithValue("@CUENTAVENTAPOLLOFAENADO", ValorNumerico(CuentaVentaPollosFaenados))
            cmd.Parameters.AddWithValue("@CUENTAIMPORTACION", ValorNumerico(CuentaImportacion))
            cmd.Parameters.AddWithValue("@CUENTACAJA", ValorNumerico(CuentaCaja))
            ' The key for the WHERE clause, used exactly as passed, with no code lookup.
            cmd.Parameters.AddWithValue("@CODCONFIGURACION", codConfiguracion)
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            ' Shows the full exception text, including the stack trace, in a modal box. The method
            ' then returns False after the user closes the box.
            MsgBox(ex.ToString)
            Modificar = False
            Exit Function
        Finally
            ' The Finally block closes the connection on both the success path and the error path.
            cnn.Close()
        End Try
        Modificar = True
    End Function

    ''' <summary>
    ''' Lists the configuration codes of one company. CStr of the Long gives plain digits, so 5
    ''' produces "WHERE CODEMPRESA = 5". There is no ORDER BY, so the row order is not fixed, and a
    ''' company without configurations gives an empty table, not Nothing.
    ''' </summary>
    Public Function DsRecorrerCodigo(ByVal codigo_empresa As Long) As DataSet
        cnn = New SqlConnection
        cnn = ser.Abrir
        da = New SqlDataAdapter
        da = New SqlDataAdapter("SELECT CODCONFIGURACION FROM CONFIGURACION WHERE CODEMPRESA = " + CStr(codigo_empresa) + "", cnn)
        ds = New DataSet
        ' There is no Catch, so a Fill error reaches the caller after the Finally closes the
        ' connection.
        Try
            da.Fill(ds)
        Finally
            cnn.Close()
        End Try
        Return ds
    End Function

    ''' <summary>
    ''' Returns the single configuration that matches both company and code, as display-ready
    ''' values. MONEDA1 and MONEDA2 hold the currency's NUMMONEDA, not its code. CUEDIFCAMPAGO and
    ''' CUEDIFCAMCOBRO come from a PLANCUENTAS lookup, so a stored account missing from PLANCUENTAS
    ''' shows 0. The COD* columns for the other accounts show the stored value, with their NUM and
    ''' DES found by lookup.
    ''' </summary>
    Public Function DsRecorrerDescripcion(ByVal codigo_de_busqueda As Long, ByVal codigo_empresa As Long) As DataSet
        Try
            ' Creating a connection inside the Try means the Finally has a non-Nothing object to
            ' Close if Abrir throws. Without it, cnn could still be Nothing on a first call.
            cnn = New SqlConnection
            cnn = ser.Abrir
            da = New SqlDataAdapter
            sql = ""
            ' rtrim turns numeric columns into text, so most values come back as strings, while
            ' CANDECIMALESCANTIDAD and the COD* account columns keep their numeric types. isnull
            ' defaults are 0 for numbers, 8 for sizes and ' ' for text. Since rtrim of ' ' is
            ' empty, NULL text comes back as "".
            sql = "SELECT C.CODCONFIGURACION, C.CODEMPRESA, rtrim(isnull(C.CANDECIMALESIMPORTE,0)) as CANDECIMALESIMPORTE , " + _
            "isnull(C.CANDECIMALESCANTIDAD, 0) as CANDECIMALESCANTIDAD, " + _
            " rtrim(isnull(C.PRODUCTO1, ' ')) as PRODUCTO1, rtrim(isnull(C.PRODUCTO2, ' ')) as PRODUCTO2, rtrim(isnull(C.PRODUCTO3, ' ')) as PRODUCTO3, " + _
            " rtrim(isnull((SELECT RTRIM(M.NUMMONEDA) AS MONEDA11 FROM MONEDA M WHERE C.MONEDA1 = M.CODMONEDA), ' ')) AS MONEDA1, " + _
            " rtrim(isnull((SELECT RTRIM(M.NUMMONEDA) AS MONEDA11 FROM MONEDA M WHERE C.MONEDA1 = M.CODMONEDA), ' ')) AS MONEDA1, " + _
            " rtrim(isnull((SELECT RTRIM(M.NUMMONEDA) AS MONEDA12 FROM MONEDA M WHERE C.MONEDA2 = M.CODMONEDA), ' ')) AS MONEDA2, " + _
            " rtrim(isnull(C.CALCIVA, 0)) as CALCIVA, rtrim(isnull(C. CALCDESC, 0)) as CALCDESC, rtrim(isnull(C.PORCENDESC, 0 )) as PORCENDESC,  " + _
            " rtrim(isnull(C.COSTOPP, 0)) as COSTOPP, rtrim(isnull(C.COSTOUC, 0)) as COSTOUC, rtrim(isnull(C.COLOR1, ' ')) as COLOR1, " + _
            " rtrim(isnull(C.COLOR2, ' ')) as COLOR2, rtrim(isnull(C.COLOR3, ' ')) as COLOR3, rtrim(isnull(C.COLOR4, ' ')) as COLOR4, " + _
            " rtrim(isnull(C.COLOR5, ' ')) as COLOR5, rtrim(isnull(C.COLOR6, ' ')) as COLOR6, rtrim(isnull(C.COLOR7, ' ')) as COLOR7, rtrim(isnull(C.COLOR8, ' ')) " + _
            "as COLOR8, rtrim(isnull(C.COLOR9, ' ')) as COLOR9, rtrim(isnull(C.COLOR10, ' ')) as COLOR10, " + _
            " rtrim(isnull(C.TAMANO1, 8)) as TAMANO1, rtrim(isnull(C.TAMANO2, 8)) as TAMANO2, rtrim(isnull(C.TAMANO3, 8)) as TAMANO3, rtrim(isnull(C.TAMANO4, 8)) " + _
            "as TAMANO4, rtrim(isnull(C.TAMANO5, 8)) as TAMANO5, rtrim(isnull(C.TAMANO6, 8)) as TAMANO6,rtrim(C.FORMATOFECHA) as FORMATOFECHA, " + _
            "rtrim(isnull(C.CONCOMPRAS, 0)) as CONCOMPRAS, rtrim(isnull(C.CONVENTAS, 0)) as CONVENTAS, " + _
            " rtrim(isnull(C.CONCAJA, 0)) as CONCAJA, rtrim(isnull(C.CONCOBROS, 0)) as CONCOBROS, rtrim(isnull(C.CONPAGOS, 0)) as CONPAGOS, rtrim(isnull(C.CONBANCOS, 0)) " + _
            "as CONBANCOS, rtrim(isnull(C.CONDEVO, 0)) as CONDEVO, rtrim(isnull(C.CONTRANSFER, 0)) as CONTRANSFER, rtrim(isnull(C.CONAJUSTE, 0)) as CONAJUSTE, " + _
            "rtrim(isnull(C.CONTARJE, 0)) as CONTARJE, rtrim(isnull(C.CONNDEBITO, 0)) as CONNDEBITO, " + _
            "rtrim(isnull(C.CONNCREDITO, 0)) AS CONNCREDITO, rtrim(isnull(C.CONRETENPRO, 0)) AS CONRETENPRO, " + _
            "rtrim(isnull(C.CONRETENCLI, 0)) AS CONRETENCLI, " + _
            " rtrim(isnull((SELECT RTRIM(PLA.CODPLANCUENTA) AS CodCuenta1 FROM PLANCUENTAS PLA WHERE C.CUEDIFCAMPAGO = PLA.CODPLANCUENTA), 0)) " + _
            " AS CUEDIFCAMPAGO, " + _
            "  rtrim(isnull((SELECT RTRIM(PLA.NUMPLANCUENTA) AS Cuenta1 FROM PLANCUENTAS PLA WHERE C.CUEDIFCAMPAGO = PLA.CODPLANCUENTA), 0)) " + _
            " AS NUMDIFCAMPAGO, " + _
            " rtrim(isnull((SELECT RTRIM(PLA.DESPLANCUENTA) AS Descripcion FROM PLANCUENTAS PLA WHERE C.CUEDIFCAMPAGO = PLA.CODPLANCUENTA), ' ')) " + _
            " AS DesDIFCAMPAGO, " + _
            " rtrim(isnull((SELECT RTRIM(PLA.CODPLANCUENTA) AS Cuenta3 FROM PLANCUENTAS PLA WHERE C.CUEDIFCAMCOBRO = PLA.CODPLANCUENTA), 0)) AS CUEDIFCAMCOBRO," + _
            "rtrim(isnull((SELECT RTRIM(PLA.NUMPLANCUENTA) AS Cuenta3 FROM PLANCUENTAS PLA WHERE C.CUEDIFCAMCOBRO = PLA.CODPLANCUENTA), 0)) " + _
            " AS NUMDIFCAMCOBRO, " + _
            " rtrim(isnull((SELECT RTRIM(PLA.DESPLANCUENTA) AS Descripcion FROM PLANCUENTAS PLA WHERE C.CUEDIFCAMCOBRO = PLA.CODPLANCUENTA), ' ')) " + _
            " AS DesDIFCAMCOBRO, " + _
            " ISNULL(C.CUENTAPOLLOFAENADO, 0) AS CODCUENTAPOLLOSFAENADOS, RTRIM(ISNULL((SELECT NUMPLANCUENTA FROM PLANCUENTAS WHERE CODPLANCUENTA = C.CUENTAPOLLOFAENADO),0)) AS NUMCUENTAPOLLOSFAENADOS," + _
            " RTRIM(ISNULL((SELECT DESPLANCUENTA FROM PLANCUENTAS WHERE CODPLANCUENTA = C.CUENTAPOLLOFAENADO),'')) AS DESCUENTAPOLLOSFAENADOS, " + _
            " ISNULL(C.CUENTAVENTAPOLLOFAENADO, 0) AS CODCUENTAVENTAPOLLOSFAENADOS, RTRIM(ISNULL((SELECT NUMPLANCUENTA FROM PLANCUENTAS WHERE CODPLANCUENTA = C.CUENTAVENTAPOLLOFAENADO),0)) AS NUMCUENTAVENTAPOLLOSFAENADOS, " + _
            " RTRIM(ISNULL((SELECT DESPLANCUENTA FROM PLANCUENTAS WHERE CODPLANCUENTA = C.CUENTAVENTAPOLLOFAENADO),'')) AS DESCUENTAVENTAPOLLOSFAENADOS, " + _
            " ISNULL(C.CUENTAIMPORTACION, 0) AS CODCUENTAIMPORTACION, RTRIM(ISNULL((SELECT NUMPLANCUENTA FROM PLANCUENTAS WHERE CODPLANCUENTA = C.CUENTAIMPORTACION),0)) AS NUMCUENTAIMPORTACION, " + _
            " RTRIM(ISNULL((SELECT DESPLANCUENTA FROM PLANCUENTAS WHERE CODPLANCUENTA = C.CUENTAIMPORTACION),'')) AS DESCUENTAIMPORTACION, " + _
            " ISNULL(C.CUENTACAJA, 0) AS CODCUENTACAJA, RTRIM(ISNULL((SELECT NUMPLANCUENTA FROM PLANCUENTAS WHERE CODPLANCUENTA = C.CUENTACAJA),0)) AS NUMCUENTACAJA, " + _
            " RTRIM(ISNULL((SELECT DESPLANCUENTA FROM PLANCUENTAS WHERE CODPLANCUENTA = C.CUENTACAJA),'')) AS DESCUENTACAJA " + _
            " FROM CONFIGURACION C WHERE C.CODEMPRESA = " + CStr(codigo_empresa) + " AND C.CODCONFIGURACION = " + CStr(codigo_de_busqueda) + " "
            da = New SqlDataAdapter(sql, cnn)
            ds = New DataSet
            ' Fill puts the result into a single table. If the company and code match nothing,
            ' that table has no rows.
            da.Fill(ds)
        Catch ex As Exception
            MsgBox(ex.ToString)
            ' Nothing tells the caller that the query failed, as opposed to an empty match.
            ds = Nothing
        Finally
            cnn.Close()
        End Try
        ' If opening the connection or Fill fails, this returns Nothing.
        Return ds
    End Function

    ''' <summary>
    ''' Runs the same query as DsRecorrerDescripcion but fills the shared dt field instead of a new
    ''' DataSet. Each call returns that same DataTable object.
    ''' </summary>
    Public Function DsRecorrerDescripcionconf(ByVal codigo_de_busqueda As Long, ByVal codigo_empresa As Long) As DataTable
        ' Clearing rows keeps the columns from earlier calls. It also empties any table a caller
        ' is still holding from a previous call on this instance.
        dt.Rows.Clear()
        Try
            ' As in DsRecorrerDescripcion, this gives the Finally a closable object if Abrir
            ' throws.
            cnn = New SqlConnection
            cnn = ser.Abrir
            da = New SqlDataAdapter
            sql = ""
            ' The column list must stay the same as in the other two queries, because all three
            ' feed the same kind of caller.
            sql = "SELECT C.CODCONFIGURACION, C.CODEMPRESA, rtrim(isnull(C.CANDECIMALESIMPORTE,0)) as CANDECIMALESIMPORTE , " + _
            "isnull(C.CANDECIMALESCANTIDAD, 0) as CANDECIMALESCANTIDAD, " + _
            " rtrim(isnull(C.PRODUCTO1, ' ')) as PRODUCTO1, rtrim(isnull(C.PRODUCTO2, ' ')) as PRODUCTO2, rtrim(isnull(C.PRODUCTO3, ' ')) as PRODUCTO3, " + _
            " rtrim(isnull((SELECT RTRIM(M.NUMMONEDA) AS MONEDA11 FROM MONEDA M WHERE C.MONEDA1 = M.CODMONEDA), ' ')) AS MONEDA1, " + _
            " rtrim(isnull((SELECT RTRIM(M.NUMMONEDA) AS MONEDA11 FROM MONEDA M WHERE C.MONEDA1 = M.CODMONEDA), ' ')) AS MONEDA1, " + _
            " rtrim(isnull((SELECT RTRIM(M.NUMMONEDA) AS MONEDA12 FROM MONEDA M WHERE C.MONEDA2 = M.CODMONEDA), ' ')) AS MONEDA2, " + _
            " rtrim(isnull(C.CALCIVA, 0)) as CALCIVA, rtrim(isnull(C. CALCDESC, 0)) as CALCDESC, rtrim(isnull(C.PORCENDESC, 0 )) as PORCENDESC,  " + _
            " rtrim(isnull(C.COSTOPP, 0)) as COSTOPP, rtrim(isnull(C.COSTOUC, 0)) as COSTOUC, rtrim(isnull(C.COLOR1, ' ')) as COLOR1, " + _
            " rtrim(isnull(C.COLOR2, ' ')) as COLOR2, rtrim(isnull(C.COLOR3, ' ')) as COLOR3, rtrim(isnull(C.COLOR4, ' ')) as COLOR4, " + _
            " rtrim(isnull(C.COLOR5, ' ')) as COLOR5, rtrim(isnull(C.COLOR6, ' ')) as COLOR6, rtrim(isnull(C.COLOR7, ' ')) as COLOR7, rtrim(isnull(C.COLOR8, ' ')) " + _
            "as COLOR8, rtrim(isnull(C.COLOR9, ' ')) as COLOR9, rtrim(isnull(C.COLOR10, ' ')) as COLOR10, " + _
            " rtrim(isnull(C.TAMANO1, 8)) as TAMANO1, rtrim(isnull(C.TAMANO2, 8)) as TAMANO2, rtrim(isnull(C.TAMANO3, 8)) as TAMANO3, rtrim(isnull(C.TAMANO4, 8)) " + _
            "as TAMANO4, rtrim(isnull(C.TAMANO5, 8)) as TAMANO5, rtrim(isnull(C.TAMANO6, 8)) as TAMANO6, rtrim(C.FORMATOFECHA) as FORMATOFECHA, " + _
            "rtrim(isnull(C.CONCOMPRAS, 0)) as CONCOMPRAS, rtrim(isnull(C.CONVENTAS, 0)) as CONVENTAS, " + _
            " rtrim(isnull(C.CONCAJA, 0)) as CONCAJA, rtrim(isnull(C.CONCOBROS, 0)) as CONCOBROS, rtrim(isnull(C.CONPAGOS, 0)) as CONPAGOS, rtrim(isnull(C.CONBANCOS, 0)) " + _
            "as CONBANCOS, rtrim(isnull(C.CONDEVO, 0)) as CONDEVO, rtrim(isnull(C.CONTRANSFER, 0)) as CONTRANSFER, rtrim(isnull(C.CONAJUSTE, 0)) as CONAJUSTE, " + _
            "rtrim(isnull(C.CONTARJE, 0)) as CONTARJE, rtrim(isnull(C.CONNDEBITO, 0)) as CONNDEBITO, " + _
            "rtrim(isnull(C.CONNCREDITO, 0)) AS CONNCREDITO, rtrim(isnull(C.CONRETENPRO, 0)) AS CONRETENPRO, " + _
            "rtrim(isnull(C.CONRETENCLI, 0)) AS CONRETENCLI, " + _
            " rtrim(isnull((SELECT RTRIM(PLA.CODPLANCUENTA) AS CodCuenta1 FROM PLANCUENTAS PLA WHERE C.CUEDIFCAMPAGO = PLA.CODPLANCUENTA), 0)) " + _
            " AS CUEDIFCAMPAGO, " + _
            "  rtrim(isnull((SELECT RTRIM(PLA.NUMPLANCUENTA) AS Cuenta1 FROM PLANCUENTAS PLA WHERE C.CUEDIFCAMPAGO = PLA.CODPLANCUENTA), 0)) " + _
            " AS NUMDIFCAMPAGO, " + _
            " rtrim(isnull((SELECT RTRIM(PLA.DESPLANCUENTA) AS Descripcion FROM PLANCUENTAS PLA WHERE C.CUEDIFCAMPAGO = PLA.CODPLANCUENTA), ' ')) " + _
            " AS DesDIFCAMPAGO, " + _
            " rtrim(isnull((SELECT RTRIM(PLA.CODPLANCUENTA) AS Cuenta3 FROM PLANCUENTAS PLA WHERE C.CUEDIFCAMCOBRO = PLA.CODPLANCUENTA), 0)) AS CUEDIFCAMCOBRO, " + _
            "rtrim(isnull((SELECT RTRIM(PLA.NUMPLANCUENTA) AS Cuenta3 FROM PLANCUENTAS PLA WHERE C.CUEDIFCAMCOBRO = PLA.CODPLANCUENTA), 0)) AS NUMDIFCAMCOBRO, " + _
            "rtrim(isnull((SELECT RTRIM(PLA.DESPLANCUENTA) AS Descripcion FROM PLANCUENTAS PLA WHERE C.CUEDIFCAMCOBRO = PLA.CODPLANCUENTA), ' ')) " + _
            " AS DesDIFCAMCOBRO,  " + _
            " ISNULL(C.CUENTAPOLLOFAENADO, 0) AS CODCUENTAPOLLOSFAENADOS, RTRIM(ISNULL((SELECT NUMPLANCUENTA FROM PLANCUENTAS WHERE CODPLANCUENTA = C.CUENTAPOLLOFAENADO),0)) AS NUMCUENTAPOLLOSFAENADOS," + _
            " RTRIM(ISNULL((SELECT DESPLANCUENTA FROM PLANCUENTAS WHERE CODPLANCUENTA = C.CUENTAPOLLOFAENADO),'')) AS DESCUENTAPOLLOSFAENADOS, " + _
            "ISNULL(C.CUENTAVENTAPOLLOFAENADO, 0) AS CODCUENTAVENTAPOLLOSFAENADOS, RTRIM(ISNULL((SELECT NUMPLANCUENTA FROM PLANCUENTAS WHERE CODPLANCUENTA = C.CUENTAVENTAPOLLOFAENADO),0)) AS NUMCUENTAVENTAPOLLOSFAENADOS, " + _
            "RTRIM(ISNULL((SELECT DESPLANCUENTA FROM PLANCUENTAS WHERE CODPLANCUENTA = C.CUENTAVENTAPOLLOFAENADO),'')) AS DESCUENTAVENTAPOLLOSFAENADOS, " + _
            "ISNULL(C.CUENTAIMPORTACION, 0) AS CODCUENTAIMPORTACION, RTRIM(ISNULL((SELECT NUMPLANCUENTA FROM PLANCUENTAS WHERE CODPLANCUENTA = C.CUENTAIMPORTACION),0)) AS NUMCUENTAIMPORTACION, " + _
            "RTRIM(ISNULL((SELECT DESPLANCUENTA FROM PLANCUENTAS WHERE CODPLANCUENTA = C.CUENTAIMPORTACION),'')) AS DESCUENTAIMPORTACION, " + _
            "ISNULL(C.CUENTACAJA, 0) AS CODCUENTACAJA, RTRIM(ISNULL((SELECT NUMPLANCUENTA FROM PLANCUENTAS WHERE CODPLANCUENTA = C.CUENTACAJA),0)) AS NUMCUENTACAJA, " + _
            "RTRIM(ISNULL((SELECT DESPLANCUENTA FROM PLANCUENTAS WHERE CODPLANCUENTA = C.CUENTACAJA),'')) AS DESCUENTACAJA " + _
            "FROM CONFIGURACION C WHERE C.CODEMPRESA = " + CStr(codigo_empresa) + " AND C.CODCONFIGURACION = " + CStr(codigo_de_busqueda) + " "
            da = New SqlDataAdapter(sql, cnn)
            ' On the first call Fill adds the columns to dt. Later calls match incoming columns to
            ' the existing ones by name.
            da.Fill(dt)
        Catch ex As Exception
            ' The error is shown, but dt is still returned with its rows already cleared. A caller
            ' cannot tell a failure from an empty match by the return value.
            MsgBox(ex.ToString)
        Finally
            cnn.Close()
        End Try
        Return dt
    End Function


    ''' <summary>
    ''' Returns a forward-only reader over every configuration of the company, possibly several rows
    ''' in no fixed order. The connection stays open until the caller closes the reader.
    ''' </summary>
    Public Function BuscarConfiguracion(ByVal Codigo_Empresa As Long) As SqlDataReader
        ' Replaces the shared BD.ABD object, so later calls on this instance use the new one.
        ser = New BD.ABD
        ' Abrir runs outside the Try, so a connection failure reaches the caller as an exception.
        cnn = ser.Abrir()
        sql = ""
        ' This is the same SELECT as the other readers, but it filters only by company.
        sql = "SELECT C.CODCONFIGURACION, C.CODEMPRESA, rtrim(isnull(C.CANDECIMALESIMPORTE,0)) as CANDECIMALESIMPORTE , " + _
            "isnull(C.CANDECIMALESCANTIDAD, 0) as CANDECIMALESCANTIDAD, " + _
            " rtrim(isnull(C.PRODUCTO1, ' ')) as PRODUCTO1, rtrim(isnull(C.PRODUCTO2, ' ')) as PRODUCTO2, rtrim(isnull(C.PRODUCTO3, ' ')) as PRODUCTO3, " + _
            " rtrim(isnull((SELECT RTRIM(M.NUMMONEDA) AS MONEDA11 FROM MONEDA M WHERE C.MONEDA1 = M.CODMONEDA), ' ')) AS MONEDA1, " + _
            " rtrim(isnull((SELECT RTRIM(M.NUMMONEDA) AS MONEDA11 FROM MONEDA M WHERE C.MONEDA1 = M.CODMONEDA), ' ')) AS MONEDA1, " + _
            " rtrim(isnull((SELECT RTRIM(M.NUMMONEDA) AS MONEDA12 FROM MONEDA M WHERE C.MONEDA2 = M.CODMONEDA), ' ')) AS MONEDA2, " + _
            " rtrim(isnull(C.CALCIVA, 0)) as CALCIVA, rtrim(isnull(C. CALCDESC, 0)) as CALCDESC, rtrim(isnull(C.PORCENDESC, 0 )) as PORCENDESC,  " + _
            " rtrim(isnull(C.COSTOPP, 0)) as COSTOPP, rtrim(isnull(C.COSTOUC, 0)) as COSTOUC, rtrim(isnull(C.COLOR1, ' ')) as COLOR1, " + _
            " rtrim(isnull(C.COLOR2, ' ')) as COLOR2, rtrim(isnull(C.COLOR3, ' ')) as COLOR3, rtrim(isnull(C.COLOR4, ' ')) as COLOR4, " + _
            " rtrim(isnull(C.COLOR5, ' ')) as COLOR5, rtrim(isnull(C.COLOR6, ' ')) as COLOR6, rtrim(isnull(C.COLOR7, ' ')) as COLOR7, rtrim(isnull(C.COLOR8, ' ')) " + _
            "as COLOR8, rtrim(isnull(C.COLOR9, ' ')) as COLOR9, rtrim(isnull(C.COLOR10, ' ')) as COLOR10, " + _
            " rtrim(isnull(C.TAMANO1, 8)) as TAMANO1, rtrim(isnull(C.TAMANO2, 8)) as TAMANO2, rtrim(isnull(C.TAMANO3, 8)) as TAMANO3, rtrim(isnull(C.TAMANO4, 8)) " + _
            "as TAMANO4, rtrim(isnull(C.TAMANO5, 8)) as TAMANO5, rtrim(isnull(C.TAMANO6, 8)) as TAMANO6, rtrim(C.FORMATOFECHA) as FORMATOFECHA, " + _
            "rtrim(isnull(C.CONCOMPRAS, 0)) as CONCOMPRAS, rtrim(isnull(C.CONVENTAS, 0)) as CONVENTAS, " + _
            " rtrim(isnull(C.CONCAJA, 0)) as CONCAJA, rtrim(isnull(C.CONCOBROS, 0)) as CONCOBROS, rtrim(isnull(C.CONPAGOS, 0)) as CONPAGOS, rtrim(isnull(C.CONBANCOS, 0)) " + _
            "as CONBANCOS, rtrim(isnull(C.CONDEVO, 0)) as CONDEVO, rtrim(isnull(C.CONTRANSFER, 0)) as CONTRANSFER, rtrim(isnull(C.CONAJUSTE, 0)) as CONAJUSTE, " + _
            "rtrim(isnull(C.CONTARJE, 0)) as CONTARJE, rtrim(isnull(C.CONNDEBITO, 0)) as CONNDEBITO, " + _
            "rtrim(isnull(C.CONNCREDITO, 0)) AS CONNCREDITO, rtrim(isnull(C.CONRETENPRO, 0)) AS CONRETENPRO, " + _
            "rtrim(isnull(C.CONRETENCLI, 0)) AS CONRETENCLI, " + _
            " rtrim(isnull((SELECT RTRIM(PLA.CODPLANCUENTA) AS CodCuenta1 FROM PLANCUENTAS PLA WHERE C.CUEDIFCAMPAGO = PLA.CODPLANCUENTA), 0)) " + _
            " AS CUEDIFCAMPAGO, " + _
            "  rtrim(isnull((SELECT RTRIM(PLA.NUMPLANCUENTA) AS Cuenta1 FROM PLANCUENTAS PLA WHERE C.CUEDIFCAMPAGO = PLA.CODPLANCUENTA), 0)) " + _
            " AS NUMDIFCAMPAGO, " + _
            " rtrim(isnull((SELECT RTRIM(PLA.DESPLANCUENTA) AS Descripcion FROM PLANCUENTAS PLA WHERE C.CUEDIFCAMPAGO = PLA.CODPLANCUENTA), ' ')) " + _
            " AS DesDIFCAMPAGO, " + _
            " rtrim(isnull((SELECT RTRIM(PLA.CODPLANCUENTA) AS Cuenta3 FROM PLANCUENTAS PLA WHERE C.CUEDIFCAMCOBRO = PLA.CODPLANCUENTA), 0)) AS CUEDIFCAMCOBRO, " + _
            "rtrim(isnull((SELECT RTRIM(PLA.NUMPLANCUENTA) AS Cuenta3 FROM PLANCUENTAS PLA WHERE C.CUEDIFCAMCOBRO = PLA.CODPLANCUENTA), 0)) AS NUMDIFCAMCOBRO, " + _
            "rtrim(isnull((SELECT RTRIM(PLA.DESPLANCUENTA) AS Descripcion FROM PLANCUENTAS PLA WHERE C.CUEDIFCAMCOBRO = PLA.CODPLANCUENTA), ' ')) " + _
            " AS DesDIFCAMCOBRO,  " + _
            " ISNULL(C.CUENTAPOLLOFAENADO, 0) AS CODCUENTAPOLLOSFAENADOS, RTRIM(ISNULL((SELECT NUMPLANCUENTA FROM PLANCUENTAS WHERE CODPLANCUENTA = C.CUENTAPOLLOFAENADO),0)) AS NUMCUENTAPOLLOSFAENADOS," + _
            " RTRIM(ISNULL((SELECT DESPLANCUENTA FROM PLANCUENTAS WHERE CODPLANCUENTA = C.CUENTAPOLLOFAENADO),'')) AS DESCUENTAPOLLOSFAENADOS, " + _
            "ISNULL(C.CUENTAVENTAPOLLOFAENADO, 0) AS CODCUENTAVENTAPOLLOSFAENADOS, RTRIM(ISNULL((SELECT NUMPLANCUENTA FROM PLANCUENTAS WHERE CODPLANCUENTA = C.CUENTAVENTAPOLLOFAENADO),0)) AS NUMCUENTAVENTAPOLLOSFAENADOS, " + _
            "RTRIM(ISNULL((SELECT DESPLANCUENTA FROM PLANCUENTAS WHERE CODPLANCUENTA = C.CUENTAVENTAPOLLOFAENADO),'')) AS DESCUENTAVENTAPOLLOSFAENADOS, " + _
            "ISNULL(C.CUENTAIMPORTACION, 0) AS CODCUENTAIMPORTACION, RTRIM(ISNULL((SELECT NUMPLANCUENTA FROM PLANCUENTAS WHERE CODPLANCUENTA = C.CUENTAIMPORTACION),0)) AS NUMCUENTAIMPORTACION, " + _
            "RTRIM(ISNULL((SELECT DESPLANCUENTA FROM PLANCUENTAS WHERE CODPLANCUENTA = C.CUENTAIMPORTACION),'')) AS DESCUENTAIMPORTACION, " + _
            "ISNULL(C.CUENTACAJA, 0) AS CODCUENTACAJA, RTRIM(ISNULL((SELECT NUMPLANCUENTA FROM PLANCUENTAS WHERE CODPLANCUENTA = C.CUENTACAJA),0)) AS NUMCUENTACAJA, " + _
            "RTRIM(ISNULL((SELECT DESPLANCUENTA FROM PLANCUENTAS WHERE CODPLANCUENTA = C.CUENTACAJA),'')) AS DESCUENTACAJA " + _
            "FROM CONFIGURACION C WHERE C.CODEMPRESA = " + CStr(Codigo_Empresa) + " "
        Try
            cmd = New SqlCommand(sql, cnn)
            ' ExecuteReader is called with CommandBehavior.CloseConnection, so closing the
            ' reader also closes the connection. The connection is the one left in the cnn
            ' field.
            dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
            ' If the command fails, the error is shown in a message box, the connection is closed
            ' and the function returns Nothing. Callers must check for Nothing before reading.
            Return dr
        Catch ex As Exception
            MsgBox(ex.ToString)
            ' Closes the connection that the failed command was using.
            cnn.Close()
        Finally
        End Try
    End Function


End Class
