' Stores and reads sales ledger rows in the CONVENTAS table of a SQL Server database, and copies
' an accounting entry with its detail lines into the ASIENTOSELI and DETASIENTOELI tables inside
' one transaction. Insertar gets a key for a new row from MaximoMas1 and a per-company sale number
' from NuevaVenta, then writes the row. Modificar, Eliminar and the DsRecorrer methods update,
' delete and query rows by that key. Every method opens a connection through BD.ABD.Abrir and
' keeps the connection, command, reader, adapter and SQL text in shared instance fields, so calls
' on one instance must run one at a time. Amount strings are bound as parameters, while most codes
' and dates are written straight into the SQL text.
Imports System.Globalization
Imports System.Math
Imports Funcion

''' <summary>
''' Instances carry no sale data between calls: each public method takes what it writes as arguments
''' and returns its result, and the fields below are only scratch storage that the next call
''' overwrites.
''' </summary>
Public Class LibroVenta

    ''' <summary>
    ''' NuevoComprobante and EliminarAsiento replace this instance with a new one before opening, so
    ''' any later method that uses ser works with that replacement.
    ''' </summary>
    Dim ser As New BD.ABD
    ''' <summary>
    ''' Kept separate so that NuevaVenta, which Insertar calls while cnn is already open, opens its
    ''' own second connection cnn2 instead of replacing cnn.
    ''' </summary>
    Dim ser2 As New BD.ABD
    ''' <summary>
    ''' Supplies MaximoMas1 for the CONVENTAS key in Insertar and Maximo for the ASIENTOSELI key in
    ''' EliminarAsiento.
    ''' </summary>
    Dim sentFuncion As New Funcion.Funcion
    Dim SentFuncion2 As New Funcion.Cadenas

    ''' <summary>
    ''' Shared statement text: NuevaVenta and NuevoComprobante assign it too, so a caller must build
    ''' its own statement only after those calls return, as Insertar does.
    ''' </summary>
    Dim sql As String
    Dim cmd As SqlClient.SqlCommand
    Dim ds As DataSet
    Dim dr As SqlClient.SqlDataReader
    Dim da As SqlClient.SqlDataAdapter
    ''' <summary>
    ''' Every method except NuevaVenta reassigns cnn, and NuevaVenta uses cnn2, which lets both
    ''' connections be open during Insertar.
    ''' </summary>
    Dim cnn As SqlClient.SqlConnection
    Dim cnn2 As SqlClient.SqlConnection

    Dim codCentroCosto As Long
    Dim CodVentas As Long
    Dim NumVentas As Long

    Dim strFecha As String
    ''' <summary>
    ''' Used only to parse the current time in Insertar, Modificar and EliminarAsiento; strFecha is
    ''' then produced by CStr, which follows the thread's current culture rather than this one.
    ''' </summary>
    Dim formato As New CultureInfo("es-PY", True)
    Dim fecha As Date
    Dim fechaSistema As Date

    ''' <summary>
    ''' Inserts one CONVENTAS row and returns a two-element array holding its key and sale number as
    ''' text, or "-1" in both slots when the insert throws. The key is computed inside and replaces
    ''' whatever CodVentas was passed.
    ''' </summary>
    Public Function Insertar(ByVal CodVentas As Long, ByVal codUsuario As Long, ByVal codEmpresa As Long, ByVal codComprobante As String, ByVal codSucursal As String, _
       ByVal codMoneda As String, ByVal codCliente As String, ByVal cuentaH As String, ByVal cuentaD As String, ByVal cuentaI As String, ByVal numComprobante As String, _
       ByVal fecComprobante As String, ByVal tipoIva As String, ByVal importeExenta As String, ByVal importeRetencion As String, ByVal importeGrabada As String, _
       ByVal importeIva As String, ByVal Cotizacion1 As String, ByVal Cotizacion2 As String, ByVal importeBaseImpo As String, ByVal codCentro As Long, _
       ByVal DesdeTicket As String, ByVal HastaTicket As String, ByVal codIva As Long, ByVal porcentajeIva As String, ByVal coheficienteIva As String, ByVal Anulado As Integer, ByVal Comentario_Debe As String, ByVal Comentario_Haber As String, ByVal Generar As Integer) As String()

        'necesario para devolver los id y si hay error en el insertar
        Dim Retorno(1) As String
        cnn = New SqlClient.SqlConnection
        ' Opened before NuevaVenta runs, which is why NuevaVenta has to use cnn2 rather than this
        ' field.
        cnn = ser.Abrir()
        ' Now goes through text and back with the es-PY culture; the resulting strFecha is written
        ' as a quoted literal into FECGRA.
        fechaSistema = Date.Parse(Now, formato)
        strFecha = CStr(fechaSistema)

        CodVentas = sentFuncion.MaximoMas1("CODCONVENTAS", "CONVENTAS", cnn)
        ' A 0 from MaximoMas1 is replaced by 1, so a key of 0 is never written.
        If CodVentas = 0 Then
            CodVentas = 1
        End If

        'aumentamos 1
        NumVentas = NuevaVenta(codEmpresa)


        ' NuevaVenta ran before this Try, so an error while it opens or queries its connection
        ' reaches the caller instead of producing the -1 result.
        Try


            'modificamos la insercion , ya no funciona por id_identity
            If Anulado = 0 Then
                ' Three statement shapes: not voided with a number; not voided without one, where
                ' NUMCOMPROBANTE is stored as NULL and both comments are left out; and voided,
                ' where the three accounts are stored as NULL and the comments are left out. Len
                ' returns 0 for Nothing, so a missing number also takes the second shape.
                If (Len(numComprobante) > 0) Then
                    sql = ""
                    ' CODCONVENTAS, NUMVENTA, user, company, FECGRA, CODCENTRO, CODIVA and ANULADO
                    ' go in as quoted text literals and ACCION unquoted, leaving SQL Server to
                    ' convert them to the column types.
                    sql = "INSERT INTO CONVENTAS(CODCONVENTAS, NUMVENTA, CODUSUARIO, CODEMPRESA, CODCOMPROBANTE, CODSUCURSAL, CODMONEDA, CODCLIENTE, CUENTAH, CUENTAD, CUENTAI, NUMCOMPROBANTE, FECCOMPROBANTE, TIPOIVA, IMPORTEEXENTA, IMPORTERETENCION, IMPORTEGRABADA, IMPORTEIVA, COTIZACION1, COTIZACION2, FECGRA, IMPORTEBASEIMPO, CODCENTRO, DESDETICKET, HASTATICKET, CODIVA, PORCENTAJEIVA, COHEFICIENTE, ANULADO, COMENTARIOD, COMENTARIOH, ACCION) VALUES('" & CodVentas & "', '" & NumVentas & "', '" & codUsuario & "', '" & codEmpresa & "', @codComprobante, @codSucursal, @codMoneda, @codCliente, @cuentaH, @cuentaD, @cuentaI, @numComprobante, @fecComprobante, @tipoIva, @importeExenta, @importeRetencion, @importeGrabada, @importeIva, @Cotizacion1, @Cotizacion2, '" & strFecha & "', @importeBaseImpo, '" & codCentro & "', @DesdeTicket, @HastaTicket, '" & codIva & "', @porcentajeIva, @coheficienteIva, '" & Anulado & "', @Comentario_Debe, @Comentario_Haber, " & Generar & ")"
                Else
                    sql = ""
                    sql = "INSERT INTO CONVENTAS(CODCONVENTAS, NUMVENTA, CODUSUARIO, CODEMPRESA, CODCOMPROBANTE, CODSUCURSAL, CODMONEDA, CODCLIENTE, CUENTAH, CUENTAD, CUENTAI, NUMCOMPROBANTE, FECCOMPROBANTE, TIPOIVA, IMPORTEEXENTA, IMPORTERETENCION, IMPORTEGRABADA, IMPORTEIVA, COTIZACION1, COTIZACION2, FECGRA, IMPORTEBASEIMPO, CODCENTRO, DESDETICKET, HASTATICKET, CODIVA, PORCENTAJEIVA, COHEFICIENTE, ANULADO, ACCION) VALUES('" & CodVentas & "', '" & NumVentas & "', '" & codUsuario & "', '" & codEmpresa & "', @codComprobante, @codSucursal, @codMoneda, @codCliente, @cuentaH, @cuentaD, @cuentaI, null, @fecComprobante, @tipoIva, @importeExenta, @importeRetencion, @importeGrabada, @importeIva, @Cotizacion1, @Cotizacion2, '" & strFecha & "', @importeBaseImpo, '" & codCentro & "', @DesdeTicket, @HastaTicket, '" & codIva & "', @porcentajeIva, @coheficienteIva, '" & Anulado & "',  " & Generar & ")"
                End If
            Else
                sql = ""
                ' CUENTAH, CUENTAD and CUENTAI are forced to NULL here whatever account arguments
                ' were passed.
                sql = "INSERT INTO CONVENTAS(CODCONVENTAS, NUMVENTA, CODUSUARIO, CODEMPRESA, CODCOMPROBANTE, CODSUCURSAL, CODMONEDA, CODCLIENTE, CUENTAH, CUENTAD, CUENTAI, NUMCOMPROBANTE, FECCOMPROBANTE, TIPOIVA, IMPORTEEXENTA, IMPORTERETENCION, IMPORTEGRABADA, IMPORTEIVA, COTIZACION1, COTIZACION2, FECGRA, IMPORTEBASEIMPO, CODCENTRO, DESDETICKET, HASTATICKET, CODIVA, PORCENTAJEIVA, COHEFICIENTE, ANULADO, ACCION) VALUES('" & CodVentas & "', '" & NumVentas & "', '" & codUsuario & "', '" & codEmpresa & "', @codComprobante, @codSucursal, @codMoneda, @codCliente, NULL, NULL, NULL, @numComprobante, @fecComprobante, @tipoIva, @importeExenta, @importeRetencion, @importeGrabada, @importeIva,@Cotizacion1, @Cotizacion2, '" & strFecha & "', @importeBaseImpo, '" & codCentro & "', @DesdeTicket, @HastaTicket, '" & codIva & "', @porcentajeIva, @coheficienteIva, '" & Anulado & "',  " & Generar & ")"
            End If


            '-- ejecutamos la funcion para insertar en la BD
            cmd = New SqlClient.SqlCommand(sql, cnn)
            ' Each string argument falls back to an empty string when Nothing, because
            ' AddWithValue with a null value leaves the parameter unsupplied and the command would
            ' fail.
            cmd.Parameters.AddWithValue("@codComprobante", If(codComprobante, ""))
            cmd.Parameters.AddWithValue("@codSucursal", If(codSucursal, ""))
            cmd.Parameters.AddWithValue("@codMoneda", If(codMoneda, ""))
            cmd.Parameters.AddWithValue("@codCliente", If(codCliente, ""))
            cmd.Parameters.AddWithValue("@cuentaH", If(cuentaH, ""))
            cmd.Parameters.AddWithValue("@cuentaD", If(cuentaD, ""))
            cmd.Parameters.AddWithValue("@cuentaI", If(cuentaI, ""))
            cmd.Parameters.AddWithValue("@numComprobante", If(numComprobante, ""))
            cmd.Parameters.AddWithValue("@fecComprobante", If(fecComprobante, ""))
            cmd.Parameters.AddWithValue("@tipoIva", If(tipoIva, ""))
            ' Numeric arguments are passed through Cadenas.Reemplazar with "," and "." before
            ' binding, and the If fallback applies to what that call returns.
            cmd.Parameters.AddWithValue("@importeExenta", If(Funcion.Cadenas.Reemplazar(importeExenta, ",", "."), ""))
            cmd.Parameters.AddWithValue("@importeRetencion", If(Funcion.Cadenas.Reemplazar(importeRetencion, ",", "."), ""))
            cmd.Parameters.AddWithValue("@importeGrabada", If(Funcion.Cadenas.Reemplazar(importeGrabada, ",", "."), ""))
            cmd.Parameters.AddWithValue("@importeIva", If(Funcion.Cadenas.Reemplazar(importeIva, ",", "."), ""))
            cmd.Parameters.AddWithValue("@Cotizacion1", If(Funcion.Cadenas.Reemplazar(Cotizacion1, ",", "."), ""))
            cmd.Parameters.AddWithValue("@Cotizacion2", If(Funcion.Cadenas.Reemplazar(Cotizacion2, ",", "."), ""))
            cmd.Parameters.AddWithValue("@importeBaseImpo", If(Funcion.Cadenas.Reemplazar(importeBaseImpo, ",", "."), ""))
            cmd.Parameters.AddWithValue("@DesdeTicket", If(DesdeTicket, ""))
            cmd.Parameters.AddWithValue("@HastaTicket", If(HastaTicket, ""))
            cmd.Parameters.AddWithValue("@porcentajeIva", If(Funcion.Cadenas.Reemplazar(porcentajeIva, ",", "."), ""))
            cmd.Parameters.AddWithValue("@coheficienteIva", If(Funcion.Cadenas.Reemplazar(coheficienteIva, ",", "."), ""))
            ' Both comment parameters are added even for the two statement shapes that do not
            ' reference them.
            cmd.Parameters.AddWithValue("@Comentario_Debe", If(Comentario_Debe, ""))
            cmd.Parameters.AddWithValue("@Comentario_Haber", If(Comentario_Haber, ""))
            ' The affected-row count is not read; only an exception marks the insert as failed.
            cmd.ExecuteNonQuery()

        Catch ex As Exception

            ' -1 is converted to the string "-1" in both slots, and the Finally block still runs
            ' before this Return leaves the method.
            Retorno(0) = -1
            Retorno(1) = -1
            Return Retorno
        Finally

            ' Runs on success and on failure: the connection is closed, disposed, and then handed
            ' to ser.Cerrar, in that order.
            cnn.Close()
            cnn.Dispose()
            ser.Cerrar(cnn)

        End Try

        ' Example: MaximoMas1 gives 57 and NuevaVenta gives 12, so the caller receives "57" and
        ' "12".
        Retorno(0) = CodVentas
        Retorno(1) = NumVentas

        Return Retorno


    End Function

    ''' <summary>
    ''' Returns the next sale number for a company: one more than the highest NUMVENTA whose
    ''' FECCOMPROBANTE lies between the inicio and fin values of that company's conparametro row.
    ''' Example: a highest value of 41 gives 42, and no matching rows give ISNULL 0, so 1.
    ''' </summary>
    Public Function NuevaVenta(ByVal codigo_empresa As Long) As Long

        Dim Retorno As Long = 1
        ' A fresh instance for each call; its connection is closed in the inner Finally once
        ' ExecuteReader has succeeded.
        ser2 = New BD.ABD
        cnn2 = ser2.Abrir()

        ' If the company has no conparametro row, @Inicio and @Fin are NULL, BETWEEN matches
        ' nothing and the result is 1.
        sql = " declare @Inicio char(30), @Fin char(20), @Emp numeric(9)  set @emp    = " & codigo_empresa & "  set @Inicio = (select pa.inicio from conparametro pa where codempresa = @emp)  set @Fin    = (select pa.fin from conparametro pa where codempresa = @emp)    SELECT isnull(MAX(NUMVENTA), 0) AS maximo FROM CONVENTAS WHERE CODEMPRESA = @emp and FECCOMPROBANTE between @inicio and @fin"

        Try
            cmd = New SqlClient.SqlCommand(sql, cnn2)
            dr = cmd.ExecuteReader()
            Try
                ' The Read result is not checked, because an aggregate query without GROUP BY
                ' always returns one row; any failure to read or convert it falls to the Catch,
                ' which returns the default 1.
                dr.Read()
                Retorno = dr("maximo") + 1
                Return Retorno
            Catch
                Return Retorno
            Finally
                dr.Close()
                cnn2.Close()
                ser2.Cerrar(cnn2)
            End Try

        Finally


        End Try

    End Function

    ''' <summary>
    ''' Applies the same period rule as NuevaVenta to NUMCOMPROBANTE cast to NUMERIC(10) and returns
    ''' the highest number plus one, or 1 when there is none. Every NUMCOMPROBANTE of that company
    ''' in the range must be castable, or the query fails.
    ''' </summary>
    Public Function NuevoComprobante(ByVal codigo_empresa As Long) As Long

        Dim Retorno As Long = 1
        ' Replaces the shared ser and takes over cnn, so it must not run while Insertar, Modificar
        ' or another method using cnn is in progress on this instance.
        ser = New BD.ABD
        cnn = ser.Abrir()

        sql = " declare @Inicio char(30), @Fin char(20), @Emp numeric(9)  set @emp    = " & codigo_empresa & "  set @Inicio = (select pa.inicio from conparametro pa where codempresa = @emp)  set @Fin    = (select pa.fin from conparametro pa where codempresa = @emp)    SELECT isnull(MAX(CAST(NUMCOMPROBANTE AS NUMERIC(10))), 0) AS maximo FROM CONVENTAS WHERE CODEMPRESA = @emp and FECCOMPROBANTE between @inicio and @fin"

        Try
            cmd = New SqlClient.SqlCommand(sql, cnn)
            dr = cmd.ExecuteReader()
            Try
                dr.Read()
                Retorno = dr("maximo") + 1
                Return Retorno
            Catch
                Return Retorno
            Finally
                dr.Close()
                ser.Cerrar(cnn)
            End Try

        Finally


        End Try

    End Function

    ''' <summary>
    ''' Rewrites every column of the row whose CODCONVENTAS equals CodVentas except the key,
    ''' NUMVENTA and CODEMPRESA, since codEmpresa is not part of the statement. Returns False only
    ''' when an exception occurs; a key that matches no row still returns True.
    ''' </summary>
    Public Function Modificar(ByVal CodVentas As Long, ByVal codUsuario As Long, ByVal codEmpresa As Long, ByVal codComprobante As String, ByVal codSucursal As String, _
  ByVal codMoneda As String, ByVal codCliente As String, ByVal cuentaH As String, ByVal cuentaD As String, ByVal cuentaI As String, ByVal numComprobante As String, _
  ByVal fecComprobante As String, ByVal tipoIva As String, ByVal importeExenta As String, ByVal importeRetencion As String, ByVal importeGrabada As String, _
  ByVal importeIva As String, ByVal Cotizacion1 As String, ByVal Cotizacion2 As String, ByVal importeBaseImpo As String, ByVal codCentro As Long, _
  ByVal DesdeTicket As String, ByVal HastaTicket As String, ByVal codIva As Long, ByVal porcentajeIva As String, ByVal coheficienteIva As String, ByVal Anulado As Integer, ByVal Comentario_Debe As String, ByVal Comentario_Haber As String, ByVal Generar As Integer) As Boolean

        cnn = New SqlClient.SqlConnection
        cnn = ser.Abrir()

        fechaSistema = Date.Parse(Now, formato)
        strFecha = CStr(fechaSistema)

        Try

            ' Unlike Insertar, an empty numComprobante is stored as an empty string rather than
            ' NULL and both comments are written in either shape; a voided row again gets NULL
            ' accounts.
            If (Anulado = 0) Then
                sql = ""
                ' FECGRA takes the server's GETDATE() here, while Insertar writes the client-side
                ' strFecha.
                sql = "UPDATE CONVENTAS SET CODMONEDA = @codMoneda, CODSUCURSAL = @codSucursal,  CODIVA = " & codIva & ", CODUSUARIO = " & codUsuario & ", CODCLIENTE = @codCliente,  CODCOMPROBANTE = @codComprobante, CODCENTRO = " & codCentro & ", CUENTAH = @cuentaH, CUENTAD = @cuentaD, CUENTAI = @cuentaI, NUMCOMPROBANTE = @numComprobante, DESDETICKET = @DesdeTicket, HASTATICKET = @HastaTicket, FECCOMPROBANTE = @fecComprobante, TIPOIVA = @tipoIva, IMPORTEEXENTA = @importeExenta, IMPORTERETENCION = @importeRetencion, IMPORTEGRABADA = @importeGrabada, IMPORTEIVA = @importeIva, COTIZACION1 = @Cotizacion1, COTIZACION2 = @Cotizacion2, FECGRA = GETDATE(),  IMPORTEBASEIMPO = @importeBaseImpo, PORCENTAJEIVA = @porcentajeIva, COHEFICIENTE = @coheficienteIva, ANULADO = '" & Anulado & "', COMENTARIOD = @Comentario_Debe, COMENTARIOH = @Comentario_Haber, ACCION = " & Generar & " WHERE CODCONVENTAS = " & CodVentas & ""
            Else
                sql = ""
                sql = "UPDATE CONVENTAS SET CODMONEDA = @codMoneda, CODSUCURSAL = @codSucursal,  CODIVA = " & codIva & ", CODUSUARIO = " & codUsuario & ", CODCLIENTE = @codCliente,  CODCOMPROBANTE = @codComprobante, CODCENTRO = " & codCentro & ", CUENTAH = NULL, CUENTAD = NULL, CUENTAI = NULL, NUMCOMPROBANTE = @numComprobante, DESDETICKET = @DesdeTicket, HASTATICKET = @HastaTicket, FECCOMPROBANTE = @fecComprobante, TIPOIVA = @tipoIva, IMPORTEEXENTA = @importeExenta, IMPORTERETENCION = @importeRetencion, IMPORTEGRABADA = @importeGrabada, IMPORTEIVA = @importeIva, COTIZACION1 = @Cotizacion1, COTIZACION2 = @Cotizacion2, FECGRA = GETDATE(),  IMPORTEBASEIMPO = @importeBaseImpo, PORCENTAJEIVA = @porcentajeIva, COHEFICIENTE = @coheficienteIva, ANULADO = '" & Anulado & "', COMENTARIOD = @Comentario_Debe, COMENTARIOH = @Comentario_Haber, ACCION = " & Generar & " WHERE CODCONVENTAS = " & CodVentas & ""
            End If

            cmd = New SqlClient.SqlCommand(sql, cnn)
            ' The parameters are added in a different order from their use in the statement, which
            ' works because SqlClient matches named parameters by name.
            cmd.Parameters.AddWithValue("@codMoneda", If(codMoneda, ""))
            cmd.Parameters.AddWithValue("@codSucursal", If(codSucursal, ""))
            cmd.Parameters.AddWithValue("@codCliente", If(codCliente, ""))
            cmd.Parameters.AddWithValue("@codComprobante", If(codComprobante, ""))
            cmd.Parameters.AddWithValue("@cuentaH", If(cuentaH, ""))
            cmd.Parameters.AddWithValue("@cuentaD", If(cuentaD, ""))
            cmd.Parameters.AddWithValue("@cuentaI", If(cuentaI, ""))
            cmd.Parameters.AddWithValue("@tipoIva", If(tipoIva, ""))
            cmd.Parameters.AddWithValue("@numComprobante", If(numComprobante, ""))
            cmd.Parameters.AddWithValue("@DesdeTicket", If(DesdeTicket, ""))
            cmd.Parameters.AddWithValue("@HastaTicket", If(HastaTicket, ""))
            cmd.Parameters.AddWithValue("@fecComprobante", If(fecComprobante, ""))
            cmd.Parameters.AddWithValue("@importeExenta", If(Funcion.Cadenas.Reemplazar(importeExenta, ",", "."), ""))
            cmd.Parameters.AddWithValue("@importeRetencion", If(Funcion.Cadenas.Reemplazar(importeRetencion, ",", "."), ""))
            cmd.Parameters.AddWithValue("@importeGrabada", If(Funcion.Cadenas.Reemplazar(importeGrabada, ",", "."), ""))
            cmd.Parameters.AddWithValue("@importeIva", If(Funcion.Cadenas.Reemplazar(importeIva, ",", "."), ""))
            cmd.Parameters.AddWithValue("@Cotizacion1", If(Funcion.Cadenas.Reemplazar(Cotizacion1, ",", "."), ""))
            cmd.Parameters.AddWithValue("@Cotizacion2", If(Funcion.Cadenas.Reemplazar(Cotizacion2, ",", "."), ""))
            cmd.Parameters.AddWithValue("@importeBaseImpo", If(Funcion.Cadenas.Reemplazar(importeBaseImpo, ",", "."), ""))
            cmd.Parameters.AddWithValue("@porcentajeIva", If(Funcion.Cadenas.Reemplazar(porcentajeIva, ",", "."), ""))
            cmd.Parameters.AddWithValue("@coheficienteIva", If(Funcion.Cadenas.Reemplazar(coheficienteIva, ",", "."), ""))
            cmd.Parameters.AddWithValue("@Comentario_Debe", If(Comentario_Debe, ""))
            cmd.Parameters.AddWithValue("@Comentario_Haber", If(Comentario_Haber, ""))
            ' The row count is ignored, so success means only that no exception was thrown.
            cmd.ExecuteNonQuery()

        Catch ex As Exception

            Return False

        Finally

            cnn.Close()

        End Try

        Return True

    End Function

    ''' <summary>
    ''' Deletes the CONVENTAS row whose key equals the trimmed argument, which is bound as text and
    ''' compared with CODCONVENTAS. Returns True even when no row matched, and False on any
    ''' exception, including a Nothing argument, since Trim then throws inside the Try.
    ''' </summary>
    Public Function Eliminar(ByVal valor_de_la_clave_primaria As String) As Boolean

        'defino la conexion
        cnn = ser.Abrir()
        sql = ""
        Try

            sql = "DELETE FROM CONVENTAS WHERE CODCONVENTAS = @clave"
            cmd = New SqlClient.SqlCommand(sql, cnn)
            cmd.Parameters.AddWithValue("@clave", valor_de_la_clave_primaria.Trim)
            cmd.ExecuteNonQuery()


        Catch

            Return False

        Finally

            ' Reached on both paths, before either Return takes effect.
            cnn.Close()

        End Try

        Return True

    End Function

    ''' <summary>
    ''' Returns a DataSet whose single table lists the CODCONVENTAS keys of one company with
    ''' FECCOMPROBANTE between the two period values, or an empty table when none match. Exceptions
    ''' from opening or filling are not caught here.
    ''' </summary>
    Public Function DsRecorrerCodigo(ByVal codigo_empresa As Long, ByVal Periodo_Inicio As String, Periodo_Fin As String) As DataSet

        cnn = New SqlClient.SqlConnection
        cnn = ser.Abrir()

        da = New SqlClient.SqlDataAdapter
        da = New SqlClient.SqlDataAdapter("SELECT CODCONVENTAS FROM CONVENTAS WHERE CODEMPRESA = " & codigo_empresa & " AND FECCOMPROBANTE BETWEEN @Inicio AND @Fin  ", cnn)
        ' Both period bounds are bound as text, and Nothing becomes an empty string.
        da.SelectCommand.Parameters.AddWithValue("@Inicio", If(Periodo_Inicio, ""))
        da.SelectCommand.Parameters.AddWithValue("@Fin", If(Periodo_Fin, ""))
        ds = New DataSet
        ' The connection is already open, so Fill leaves it open and the Close below is what
        ' releases it.
        da.Fill(ds)

        cnn.Close()

        Return ds

    End Function

    ''' <summary>
    ''' Returns the display data of one sale of one company. It first reads the sale's ANULADO flag
    ''' and total to set a state, then fills a DataSet from the joined query chosen by that state.
    ''' </summary>
    Public Function DsRecorrerDescripcion(ByVal codigo_de_busqueda As Long, ByVal codigo_empresa As Long) As DataSet

        cnn = New SqlClient.SqlConnection
        cnn = ser.Abrir()


        da = New SqlClient.SqlDataAdapter

        sql = ""
        ' A NULL in any of the three amounts makes the sum NULL in SQL, so ISNULL reports the
        ' total as 0.
        sql = "SELECT ISNULL(ANULADO,0) as anulado, ISNULL((IMPORTEEXENTA+IMPORTEBASEIMPO+IMPORTEIVA),0) AS total " & _
            " FROM CONVENTAS WHERE " & _
            " CODCONVENTAS = " & codigo_de_busqueda & _
            " AND CODEMPRESA = " & codigo_empresa & ""

        cmd = New SqlClient.SqlCommand(sql, cnn)
        ' ExecuteReader runs outside the Try, so a failing first query propagates to the caller.
        dr = cmd.ExecuteReader()

        Dim estado As Integer = 0

        Try

            ' When no row matches, Read returns False and the next line throws; the empty Catch
            ' swallows this and estado stays 0.
            dr.Read()

            ' Example: anulado 0 gives 0; anulado 1 with total 150000 gives 0; anulado 1 with
            ' total 0, or anulado 2, gives 1. VB's Or and And do not short-circuit, so every
            ' comparison is evaluated.
            If (dr("anulado") = 0 Or ((dr("anulado") = 1) And (dr("total") > 0))) Then
                estado = 0
            Else
                estado = 1
            End If

        Catch
        Finally
        End Try

        If (estado = 0 Or estado = 1) Then

            ' The reader has to be closed before the adapter reuses cnn for the final query.
            dr.Close()

            sql = ""
            ' The comma-separated FROM acts as an inner join, so a sale with no matching row in
            ' MONEDA, CLIENTES, TIPOCOMPROBANTE, CENTROCOSTO or IVA yields an empty table. The
            ' scalar subqueries turn each account code into its PLANCUENTAS number and
            ' description, giving 0 or '' when the account is NULL or not found.
            sql = "SELECT C.CODCONVENTAS, C.CODSUCURSAL, C.FECCOMPROBANTE, C.TIPOIVA, " & _
            "C.DESDETICKET, C.HASTATICKET, C.CODCENTRO, C.CODCLIENTE, C.NUMVENTA, " & _
            "RTRIM(C.COMENTARIOH) AS COMENTARIOH, RTRIM(C.COMENTARIOD) AS COMENTARIOD, " & _
            "C.IMPORTEEXENTA, C.IMPORTERETENCION, C.IMPORTEGRABADA, C.IMPORTEIVA, " & _
            "C.IMPORTEBASEIMPO, C.CODMONEDA, " & _
            "ISNULL(C.CUENTAH, 0) AS CODCTAH, ISNULL(C.CUENTAD, 0) AS CODCTAD, ISNULL(C.CUENTAI, 0) AS CODCTAI, " & _
            "C.ANULADO, C.COTIZACION1, " & _
            "C.COTIZACION2, C.ACCION, RTRIM(M.NUMMONEDA) AS NUMMONEDA, RTRIM(M.DESMONEDA) AS DESMONEDA, " & _
            "RTRIM(TC.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO, RTRIM(C.NUMCOMPROBANTE) AS NUMCOMPROBANTE, " & _
            "C.CODCOMPROBANTE, RTRIM(TC.DESCOMPROBANTE) AS DESCOMPROBANTE, RTRIM(P.NUMCLIENTE)AS NUMCLIENTE, " & _
            "RTRIM(P.RUC) AS RUC,(RTRIM(P.APELLIDO)+', '+ RTRIM(P.NOMBRE)) AS NOMBRE, " & _
            "(C.IMPORTEEXENTA+C.IMPORTEBASEIMPO+C.IMPORTEIVA) AS TOTALCOMPROBANTE, " & _
            "RTRIM(CC.NUMCENTRO) AS NUMCENTRO, RTRIM(CC.DESCENTRO) AS DESCENTRO, " & _
            "C.CODIVA, RTRIM(I.NUMIVA) AS NUMIVA, RTRIM(I.DESIVA) AS DESIVA, " & _
            "C.PORCENTAJEIVA, C.COHEFICIENTE, " & _
            "ISNULL((SELECT RTRIM(PLA.NUMPLANCUENTA) AS CUENTA1 FROM PLANCUENTAS PLA WHERE C.CUENTAH = PLA.CODPLANCUENTA),0) AS CUENTAH, " & _
            "ISNULL((SELECT RTRIM(PLA.NUMPLANCUENTA) AS Cuenta2 FROM PLANCUENTAS PLA WHERE C.CUENTAD = PLA.CODPLANCUENTA),0) AS CUENTAD, " & _
            "ISNULL((SELECT RTRIM(PLA.NUMPLANCUENTA) AS Cuenta3 FROM PLANCUENTAS PLA WHERE C.CUENTAI = PLA.CODPLANCUENTA),0) AS CUENTAI, " & _
            "ISNULL((SELECT RTRIM(PLA.DESPLANCUENTA) AS COD1 FROM PLANCUENTAS PLA WHERE C.CUENTAH = PLA.CODPLANCUENTA),'') AS DESCUENTAH, " & _
            "ISNULL((SELECT RTRIM(PLA.DESPLANCUENTA) AS COD2 FROM PLANCUENTAS PLA WHERE C.CUENTAD = PLA.CODPLANCUENTA),'') AS DESCUENTAD, " & _
            "ISNULL((SELECT RTRIM(PLA.DESPLANCUENTA) AS COD3 FROM PLANCUENTAS PLA WHERE C.CUENTAI = PLA.CODPLANCUENTA),'') AS DESCUENTAI " & _
            "FROM CONVENTAS C, MONEDA M, CLIENTES P, TIPOCOMPROBANTE TC, CENTROCOSTO CC, IVA I " & _
            "WHERE C.CODCONVENTAS = " & codigo_de_busqueda & " " & _
            "AND C.CODEMPRESA = " & codigo_empresa & _
            " AND C.CODMONEDA = M.CODMONEDA " & _
            "AND C.CODCLIENTE = P.CODCLIENTE " & _
            "AND C.CODCOMPROBANTE = TC.CODCOMPROBANTE " & _
            "AND C.CODCENTRO = CC.CODCENTRO " & _
            "AND C.CODIVA = I.CODIVA"

        Else

            dr.Close()

            sql = ""
            ' This shape returns CUENTAI as the raw CODCTAI without ISNULL and leaves out the
            ' PLANCUENTAS number and description lookups.
            sql = "SELECT C.CODCONVENTAS, C.CODSUCURSAL, C.FECCOMPROBANTE, C.TIPOIVA, " & _
            "C.DESDETICKET, C.HASTATICKET, C.CODCENTRO, C.CODCLIENTE, C.NUMVENTA, " & _
            "RTRIM(C.COMENTARIOH) AS COMENTARIOH, RTRIM(C.COMENTARIOD) AS COMENTARIOD, " & _
            "C.IMPORTEEXENTA, C.IMPORTERETENCION, C.IMPORTEGRABADA, C.IMPORTEIVA, " & _
            "C.IMPORTEBASEIMPO, C.CODMONEDA, ISNULL(C.CUENTAH,0) AS CODCTAH, ISNULL(C.CUENTAD, 0) AS CODCTAD, " & _
            "C.CUENTAI AS CODCTAI, " & _
            "C.ANULADO, C.COTIZACION1, C.COTIZACION2, C.ACCION, " & _
            "RTRIM(M.NUMMONEDA) AS NUMMONEDA, RTRIM(M.DESMONEDA) AS DESMONEDA, " & _
            "RTRIM(TC.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO, RTRIM(C.NUMCOMPROBANTE) AS NUMCOMPROBANTE, " & _
            "C.CODCOMPROBANTE, RTRIM(TC.DESCOMPROBANTE) AS DESCOMPROBANTE, RTRIM(P.NUMCLIENTE)AS NUMCLIENTE, " & _
            "RTRIM(P.RUC) AS RUC,(RTRIM(P.APELLIDO)+', '+ RTRIM(P.NOMBRE)) AS NOMBRE, " & _
            "(C.IMPORTEEXENTA+C.IMPORTEBASEIMPO+C.IMPORTEIVA) AS TOTALCOMPROBANTE, " & _
            "RTRIM(CC.NUMCENTRO) AS NUMCENTRO, RTRIM(CC.DESCENTRO) AS DESCENTRO, " & _
            "C.CODIVA, RTRIM(I.NUMIVA) AS NUMIVA, RTRIM(I.DESIVA) AS DESIVA, " & _
            "C.PORCENTAJEIVA, C.COHEFICIENTE, " & _
            "C.ACCION " & _
            "FROM CONVENTAS C, MONEDA M, CLIENTES P, TIPOCOMPROBANTE TC, CENTROCOSTO CC, IVA I " & _
            "WHERE C.CODCONVENTAS = " & codigo_de_busqueda & " " & _
            "AND C.CODEMPRESA = " & codigo_empresa & _
            " AND C.CODMONEDA = M.CODMONEDA " & _
            "AND  C.CODCLIENTE = P.CODCLIENTE " & _
            "AND C.CODCOMPROBANTE = TC.CODCOMPROBANTE " & _
            "AND C.CODCENTRO = CC.CODCENTRO " & _
            "AND C.CODIVA = I.CODIVA"

        End If

        ' Fill runs on the still-open cnn and produces one table; the reader from the first query
        ' was closed in whichever branch ran.
        da = New SqlClient.SqlDataAdapter(sql, cnn)
        ds = New DataSet
        da.Fill(ds)

        cnn.Close()

        Return ds

    End Function

    ''' <summary>
    ''' Looks up a sale by receipt type, receipt number and company, and returns its CODCONVENTAS,
    ''' or 0 when none exists, so a non-zero result means the number is already in use for that type
    ''' and company. If several rows match, the first one the reader returns is used.
    ''' </summary>
    Public Function Existe_Comprobante(ByVal CodComprobante As Long, ByVal NumComprobante As String, ByVal CodEmpresa As Long) As Long

        cnn = New SqlClient.SqlConnection
        cnn = ser.Abrir()

        da = New SqlClient.SqlDataAdapter
        sql = ""
        sql = "SELECT CODCONVENTAS as maximo FROM CONVENTAS " & _
        "WHERE  CODCOMPROBANTE = " & CodComprobante & " AND " & _
         "NUMCOMPROBANTE = @NumComprobante AND " & _
        "CODEMPRESA = " & CodEmpresa & ""

        Try
            cmd = New SqlClient.SqlCommand(sql, cnn)
            cmd.Parameters.AddWithValue("@NumComprobante", If(NumComprobante, ""))
            dr = cmd.ExecuteReader()
            Try
                ' With no row, Read returns False and reading the column throws; the Catch turns
                ' that into 0.
                dr.Read()
                ' The column value is converted to Long on return, and the Finally closes dr and
                ' cnn before the value reaches the caller.
                Return dr("maximo")
            Catch
                Return 0
            Finally
                dr.Close()
                cnn.Close()
            End Try

        Finally

        End Try

    End Function

    ''' <summary>
    ''' Copies the ASIENTOS row with key codigo_asiento into ASIENTOSELI, and each of its DETASIENTO
    ''' lines into DETASIENTOELI, inside one transaction, stamping the copy with the current time,
    ''' codigo_usuario and the eliminado value. Returns the new CODASIENTOELI on commit, or 0 after
    ''' rolling back.
    ''' </summary>
    Public Function EliminarAsiento(ByVal codigo_asiento As Long, ByVal codigo_usuario As Long, codigo_empresa As Long, eliminado As Integer) As Long
        cnn = New SqlClient.SqlConnection
        ser = New BD.ABD
        cnn = ser.Abrir

        Dim cmd10 As SqlClient.SqlCommand = cnn.CreateCommand
        Dim cmd11 As SqlClient.SqlCommand = cnn.CreateCommand

        fechaSistema = Date.Parse(Now, formato)
        strFecha = CStr(fechaSistema)

        Dim tran As SqlClient.SqlTransaction
        ' SqlClient refuses to run a command that lacks this transaction on a connection with a
        ' pending local transaction, which is why all the work below goes through cmd10.
        tran = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "AsientosContablesEliminar")

        cmd10.Connection = cnn
        cmd11.Connection = cnn

        cmd10.Transaction = tran

        Try

            ' Computed once before any statement runs and reused for the header copy and every
            ' detail line.
            Dim codAsientoEli As Long = sentFuncion.Maximo("CODASIENTOELI", "AsientosEli") + 1

            '----------buscamos los datos del asiento 
            sql = ""
            sql = "select * from asientos where codasiento = " & codigo_asiento & ""
            cmd10.CommandText = sql

            dr = cmd10.ExecuteReader
            ' The Read result is not checked: if no ASIENTOS row has this key, the first column
            ' read below throws and the copy is rolled back with result 0.
            dr.Read()

            'recogemos datos
            Dim codasiento As Long = dr("CODASIENTO")
            Dim codmoneda As Long = dr("CODMONEDA")
            Dim codusuario As Long = dr("CODUSUARIO")
            Dim codcentroAsiento As Long = dr("CODCENTRO")
            Dim codsucursal As Long = dr("CODSUCURSAL")
            Dim numasiento As Long = dr("NUMASIENTO")
            Dim codempresa As Long = dr("CODEMPRESA")
            Dim fechaasiento As Date = dr("FECHAASIENTO")
            ' A DBNull in any of these columns throws on conversion, which also rolls back.
            Dim cotizacion1 As String = dr("COTIZACION1")
            Dim cotizacion2 As String = dr("COTIZACION2")
            Dim marcacierre As Integer = dr("MARCACIERRE")
            Dim generado As Integer = dr("GENERADO")
            Dim historico As Integer = dr("HISTORICO")
            Dim fecgra As Date = dr("FECGRA")
            Dim eliminado_db As Integer = dr("ELIMINADO")



            ' Example: "7250,5" becomes "7250.5", which is then written unquoted into the INSERT
            ' as a numeric literal.
            cotizacion1 = cotizacion1.Replace(",", ".")
            cotizacion2 = cotizacion2.Replace(",", ".")

            '--------------insertamos en ASIENTOSELI
            sql = ""
            ' fechaasiento and fecgra are inserted as quoted text from the current culture's
            ' Date-to-string conversion, and strFecha becomes FECELIMINADO.
            sql = "INSERT INTO ASIENTOSELI(CODASIENTOELI, CODASIENTO, CODMONEDA, CODUSUARIO, " & _
            "CODCENTRO, CODSUCURSAL, NUMASIENTO, CODEMPRESA, " & _
            "FECHAASIENTO, COTIZACION1, COTIZACION2, MARCACIERRE, GENERADO, " & _
            "HISTORICO, FECGRA, FECELIMINADO, USUELIMINADO, ELIMINADO) " & _
            " VALUES (" & codAsientoEli & ", " & codasiento & ", " & codmoneda & ", " & codusuario & ", " & _
            codcentroAsiento & ", " & codsucursal & ", " & numasiento & ", " & codempresa & ", '" & fechaasiento & "'," & cotizacion1 & ", " & cotizacion2 & ", " & _
            marcacierre & ", " & generado & "," & historico & ", '" & fecgra & "', '" & strFecha & "'," & codigo_usuario & ", " & eliminado & ")"

            'cerramos el dr
            dr.Close()
            cmd10.CommandText = sql
            cmd10.ExecuteNonQuery()


            'buscamos los detalles del asiento
            sql = ""
            sql = "select * from detasiento where codasiento = " & codigo_asiento & ""
            cmd10.CommandText = sql

            dr = cmd10.ExecuteReader()

            'creamos el datatable 
            Dim dt As New DataTable("detalles")

            ' The detail lines are held in memory so the reader can be closed before the
            ' DETASIENTOELI inserts run on the same connection.
            Dim LIN_C As New DataColumn("Lin", GetType(Long))
            Dim coCTA_C As New DataColumn("CodCuenta", GetType(Long))
            Dim dES_C As New DataColumn("Descripcion", GetType(String))
            Dim dEBE_C As New DataColumn("Debe", GetType(String))
            Dim hABER_C As New DataColumn("Haber", GetType(String))
            Dim COMENTARIO_C As New DataColumn("Comentario", GetType(String))

            'agregamos las columnas al detalle
            dt.Columns.Add(LIN_C)
            dt.Columns.Add(dES_C)
            dt.Columns.Add(dEBE_C)
            dt.Columns.Add(hABER_C)
            dt.Columns.Add(COMENTARIO_C)
            dt.Columns.Add(coCTA_C)

            Dim fila As DataRow
            Dim c As Integer
            While (dr.Read())
                ' c is the 1-based line number; for example, with two rows already added, c is 3
                ' and the values go into Rows(2).
                c = dt.Rows.Count + 1
                fila = dt.NewRow()
                fila("Lin") = c
                dt.Rows.Add(fila)
                dt.Rows(c - 1)("CodCuenta") = dr("CODPLANCUENTA")
                ' Debe and Haber are String columns, so the amounts are kept as text for the comma
                ' swap below.
                dt.Rows(c - 1)("Debe") = dr("ImporteD")
                dt.Rows(c - 1)("Haber") = dr("ImporteH")
                dt.Rows(c - 1)("Comentario") = dr("COMENTARIO")
            End While

            dr.Close()

            'insertamos los detalles en la tabla DETASIENTOELI
            Dim i As Integer
            For i = 1 To dt.Rows.Count
                sql = ""

                ' A DBNull amount stays DBNull in the table and makes this String conversion
                ' throw, which rolls back everything.
                Dim deb As String = dt.Rows(i - 1)("Debe")
                Dim hab As String = dt.Rows(i - 1)("Haber")

                deb = deb.Replace(",", ".")
                hab = hab.Replace(",", ".")
                ' CODDETASIENTOELI restarts at 1 for each copied entry; the account code and
                ' amounts go into the text, and only the comment is bound.
                sql = "INSERT INTO DETASIENTOELI(CODDETASIENTOELI, CODASIENTOELI, " & _
                " CODASIENTO, CODPLANCUENTA, IMPORTED, IMPORTEH, COMENTARIO) " & _
                " VALUES (" & i & ", " & codAsientoEli & ", " & codigo_asiento & "," & _
                dt.Rows(i - 1)("CodCuenta") & ", " & deb & ", " & hab & ", @comentario)"

                cmd10.CommandText = sql
                ' Needed because cmd10 is reused: without clearing, each pass would add another
                ' @comentario to the same command.
                cmd10.Parameters.Clear()
                cmd10.Parameters.AddWithValue("@comentario", dt.Rows(i - 1)("Comentario").ToString())
                ' Allows each detail insert up to 500 seconds.
                cmd10.CommandTimeout = 500
                cmd10.ExecuteNonQuery()

            Next

            ' The commit comes only after every line is inserted, so the copy is all or nothing.
            tran.Commit()
            Return codAsientoEli

        Catch ex As Exception
            ' The full exception text is shown in a message box before the rollback, so a failure
            ' waits on the user.
            MsgBox(ex.ToString)
            Try
                ' Any open reader is closed first, since the rollback cannot run on the connection
                ' while a reader is open on it.
                If Not dr Is Nothing AndAlso Not dr.IsClosed Then dr.Close()
                ' Rolls back by the name given to BeginTransaction, undoing the ASIENTOSELI and
                ' DETASIENTOELI inserts.
                tran.Rollback("AsientosContablesEliminar")
            Catch ex2 As SqlClient.SqlException
                ' The result is 0 whether or not the rollback itself fails.
                If Not tran.Connection Is Nothing Then
                    Return 0
                End If
            End Try
            Return 0
        Finally
            ' Runs after the commit and its Return as well as after the rollback.
            cnn.Close()
        End Try

    End Function

End Class
