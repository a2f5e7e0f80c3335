Imports System.Data.SqlClient
Imports System.Data
Imports System.Data.OleDb
Imports BD
Imports Funcion.Funcion
Public Class Usuario

#Region "Declaración de variables"
    Dim ser As New ABD
    ''' <summary>
    ''' Supplies MaximoMas1, whose result Insertar and InsertarModulo use as the code of the new
    ''' row. It is called on the open connection before the transaction starts.
    ''' </summary>
    Dim sentFuncion As New Funcion.Funcion
    ''' <summary>
    ''' sql, cmd, ds, dr, da and cnn are instance fields shared by every method and overwritten on
    ''' each call, so one Usuario instance must not run two methods at the same time.
    ''' </summary>
    Dim sql As String
    Dim cmd As SqlCommand
    Dim ds As DataSet
    Dim dr As SqlDataReader
    Dim da As SqlDataAdapter
    Dim cnn As SqlConnection
    ''' <summary>
    ''' Holds the code chosen by Insertar from the moment it is obtained until it is written and
    ''' returned.
    ''' </summary>
    Dim tempUsuario As Long

    Dim myTrans As SqlTransaction
    ''' <summary>
    ''' strFecha is the text written into FECGRA by the methods that insert or update USUARIO and
    ''' MODULOUSUARIO rows; fechaSistema is the parsed date it comes from.
    ''' </summary>
    Dim strFecha As String
    ''' <summary>
    ''' The es-PY culture is used only to parse the text of Now back into a Date; the second
    ''' argument lets user overrides of that culture apply.
    ''' </summary>
    Dim formato As New System.Globalization.CultureInfo("es-PY", True)
    Dim fecha, fechaSistema As Date
#End Region

#Region "Insertar Usuario"

    ''' <summary>
    ''' Adds a USUARIO row for the company and returns its new CODUSUARIO. It returns 0 when the
    ''' insert or commit fails after the transaction has started. Failures before that point are
    ''' rethrown instead. A successful call never returns 0, because an obtained code of 0 becomes
    ''' 1, so callers can test the result against 0.
    ''' </summary>
    Public Function Insertar(ByVal Codigo_De_Empresa As Long, _
                             ByVal Descripcion_De_Usuario As String, _
                             ByVal Contraseña As String, _
                             ByVal Nivel As Integer, _
                             ByVal Usuario_De_Grabación As String) As Long


        ' The new SqlConnection is replaced at once by the connection Abrir returns, and that
        ' returned connection is the one all later steps and Cerrar use.
        cnn = New SqlConnection
        cnn = ser.Abrir
        Dim sqlcommand As SqlCommand = cnn.CreateCommand
        Dim trans As SqlTransaction = Nothing
        Try
            ' Now is turned to text with the thread's current culture and parsed with es-PY. CStr
            ' turns the result back to text with the current culture, and that text goes between
            ' quotes into FECGRA, so the server has to read dates in that format.
            fechaSistema = Date.Parse(CStr(Now), formato)
            strFecha = CStr(fechaSistema)
            ''Obtener Nuevo Código
            tempUsuario = sentFuncion.MaximoMas1("CODUSUARIO", "USUARIO", cnn)

            ' A result of 0 is mapped to 1, so the first user gets code 1 and the return value
            ' stays distinct from the failure value 0.
            If tempUsuario = 0 Then
                tempUsuario = 1
            End If

            'Inicia la transacción
            trans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "InsertarUsuario")
        Catch
            ' Opening, numbering or starting the transaction failed. The connection is handed to
            ' Cerrar here and the exception is rethrown, because the second Try, whose Finally
            ' would do that, is never entered.
            ser.Cerrar(cnn)
            Throw
        End Try
        sqlcommand.Connection = cnn
        sqlcommand.Transaction = trans

        Try
            sql = ""
            ' Numbers are written straight into the text while the three strings go through
            ' parameters. For example, code 7, company 2 and level 1 give VALUES (7, 2,
            ' @DESUSUARIO, @PASSUSUARIO, 1, @USUGRA, followed by strFecha in quotes.
            sql = "INSERT INTO USUARIO(CODUSUARIO, CODEMPRESA, DESUSUARIO, PASSUSUARIO, NIVELCUENTA, USUGRA, FECGRA) " & _
                  " VALUES (" & tempUsuario & ", " & _
                                Codigo_De_Empresa & ", @DESUSUARIO, @PASSUSUARIO, " & _
                                Nivel & ", @USUGRA, '" & _
                                strFecha & "')"

            'Ejecutar codigo SQL
            sqlcommand.CommandText = sql
            ' A Nothing string is sent as an empty string, so the column receives '' rather than
            ' NULL. AddWithValue takes the parameter type from the .NET String value.
            sqlcommand.Parameters.AddWithValue("@DESUSUARIO", If(Descripcion_De_Usuario, ""))
            sqlcommand.Parameters.AddWithValue("@PASSUSUARIO", If(Contraseña, ""))
            sqlcommand.Parameters.AddWithValue("@USUGRA", If(Usuario_De_Grabación, ""))
            'ejecutar la consulta
            sqlcommand.ExecuteNonQuery()

            'Confirmar cambios
            trans.Commit()

            ' This line is reached only after Commit succeeds, so a returned code means the row is
            ' stored.
            Return tempUsuario

        Catch ex As Exception
            ' The rollback uses the same transaction name given to BeginTransaction. A
            ' SqlException from the rollback still ends in 0 on either branch. Any other exception
            ' type raised by Rollback is not caught here and leaves the method once the Finally
            ' has run.
            Try
                ' Atrapar cualquier error
                trans.Rollback("InsertarUsuario")

            Catch sqlex As SqlException
                'Error de SQL
                If Not trans.Connection Is Nothing Then
                    Return 0
                End If
            End Try
            Return 0
        Finally
            'Cerrar conexion
            ser.Cerrar(cnn)
        End Try

    End Function

#End Region

#Region "Eliminar Usuario"
    ''' <summary>
    ''' Deletes the user that matches both the company code and the user code inside a transaction.
    ''' The result is True after Commit even when no row matched, since the count from
    ''' ExecuteNonQuery is not checked. It is False when the delete or commit fails.
    ''' </summary>
    Public Function Eliminar(ByVal Codigo_De_Usuario As Long, _
                             ByVal Codigo_De_Empresa As Long) As Boolean
        cnn = New SqlConnection
        cnn = ser.Abrir

        Dim sqlcommand As SqlCommand = cnn.CreateCommand
        fechaSistema = Date.Parse(CStr(Now), formato)
        strFecha = CStr(fechaSistema)
        'Inicia la transacción
        Dim trans As SqlTransaction = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "EliminarUsuario")
        sqlcommand.Connection = cnn
        sqlcommand.Transaction = trans

        Try
            sql = ""
            ' Both codes are Long, so the text is always two numeric comparisons. For example,
            ' company 3 and user 12 give DELETE FROM USUARIO WHERE CODEMPRESA = 3 AND CODUSUARIO =
            ' 12.
            sql = "DELETE FROM USUARIO WHERE CODEMPRESA = " & Codigo_De_Empresa & _
                    " AND CODUSUARIO = " & Codigo_De_Usuario & _
                    ""
            'Ejecutar codigo SQL
            sqlcommand.CommandText = sql
            'ejecutar la consulta
            sqlcommand.ExecuteNonQuery()

            'Confirmar cambios
            trans.Commit()

            Return True
        Catch ex As Exception
            ' As in Insertar, a SqlException from Rollback is absorbed and the result is False.
            ' Other exception types from Rollback propagate after Cerrar runs.
            Try
                ' Atrapar cualquier error
                trans.Rollback("EliminarUsuario")

            Catch sqlex As SqlException
                'Error de SQL
                If Not trans.Connection Is Nothing Then
                    Return False
                End If
            End Try
            Return False
        Finally
            'Cerrar conexion
            ser.Cerrar(cnn)
        End Try
    End Function

#End Region

#Region "Modificar Usuario"

    ''' <summary>
    ''' Rewrites the name, password, level, recording user and FECGRA of one user of a company
    ''' inside a transaction. True means the update committed, which also happens when no row
    ''' matched. False means the update or commit failed and a rollback was tried.
    ''' </summary>
    Public Function Modificar(ByVal Codigo_De_Usuario As Long, _
                              ByVal Codigo_De_Empresa As Long, _
                              ByVal Descripcion_De_Usuario As String, _
                              ByVal Contrasena As String, _
                              ByVal Nivel As Integer, _
                              ByVal Usuario_De_Grabacion As Long) As Boolean
        cnn = New SqlConnection
        cnn = ser.Abrir
        Dim sqlcommand As SqlCommand = cnn.CreateCommand
        fechaSistema = Date.Parse(CStr(Now), formato)
        strFecha = CStr(fechaSistema)
        'Inicia la transacción
        Dim trans As SqlTransaction = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "ModificarUsuario")
        sqlcommand.Connection = cnn
        sqlcommand.Transaction = trans

        Try
            sql = ""
            'Crear cadena SQL
            sql = "UPDATE USUARIO SET DESUSUARIO = @DESUSUARIO, PASSUSUARIO = @PASSUSUARIO" & _
                    ", NIVELCUENTA = " & Nivel & ", USUGRA = " & Usuario_De_Grabacion & _
                    ", FECGRA = '" & strFecha & _
                    "' WHERE CODEMPRESA  = " & Codigo_De_Empresa & " AND CODUSUARIO = " & Codigo_De_Usuario & _
                    ""
            'Ejecutar codigo SQL
            sqlcommand.CommandText = sql
            ' Only the name and password are parameters, and each Nothing becomes ''. Unlike
            ' Insertar there is no @USUGRA, because that value is already part of the text.
            sqlcommand.Parameters.AddWithValue("@DESUSUARIO", If(Descripcion_De_Usuario, ""))
            sqlcommand.Parameters.AddWithValue("@PASSUSUARIO", If(Contrasena, ""))
            'ejecutar la consulta
            sqlcommand.ExecuteNonQuery()

            'Confirmar cambios
            trans.Commit()

            Return True

        Catch ex As Exception
            Try
                ' Atrapar cualquier error
                trans.Rollback("ModificarUsuario")

            Catch sqlex As SqlException
                'Error de SQL
                If Not trans.Connection Is Nothing Then
                    Return False
                End If
            End Try
            Return False
        Finally
            'Cerrar conexion
            ser.Cerrar(cnn)

        End Try
    End Function

#End Region

#Region "DataSet Recorrer Usuario"

    ''' <summary>
    ''' Returns a DataSet whose single table holds only CODUSUARIO for every user of the company, in
    ''' whatever order the server returns them. The connection goes to Cerrar after Fill.
    ''' </summary>
    Public Function DsRecorrerUsuario(ByVal Codigo_De_Empresa As Long) As DataSet
        cnn = New SqlConnection
        cnn = ser.Abrir
        da = New SqlDataAdapter
        sql = ""
        sql = "SELECT CODUSUARIO FROM USUARIO WHERE CODEMPRESA = " & Codigo_De_Empresa

        da = New SqlDataAdapter(sql, cnn)

        ds = New DataSet

        ' Fill runs the SELECT on the connection already opened by Abrir and creates a table named
        ' Table inside ds.
        da.Fill(ds)

        ser.Cerrar(cnn)

        Return ds

    End Function

#End Region

#Region "DataSet Recorrer Usuario Descripcion"

    ''' <summary>
    ''' Looks up one user by code alone, without a company condition, and returns the trimmed name
    ''' and password plus the level. RTRIM turns NIVELCUENTA into text, so readers of that column
    ''' get a String.
    ''' </summary>
    Public Function DsRecorrerUsuarioDescripcion(ByVal Codigo_De_Usuario As Long) As DataSet

        cnn = New SqlConnection
        cnn = ser.Abrir
        da = New SqlDataAdapter
        sql = ""
        sql = "SELECT RTRIM(U.DESUSUARIO) AS DESUSUARIO, RTRIM(U.PASSUSUARIO) AS PASSUSUARIO, " & _
              "RTRIM(U.NIVELCUENTA)AS NIVELCUENTA " & _
              "FROM USUARIO U " & _
              "WHERE U.CODUSUARIO = " & Codigo_De_Usuario & _
              " ORDER BY DESUSUARIO"

        da = New SqlDataAdapter(sql, cnn)

        ds = New DataSet

        da.Fill(ds)

        ser.Cerrar(cnn)

        Return ds

    End Function

#End Region

#Region "DataSet Recorrer Sistemas"

    ''' <summary>
    ''' Lists the company's SISTEMAS rows with trimmed number and description. ORDER BY resolves to
    ''' the trimmed text alias, so the sort is textual and '10' comes before '9'.
    ''' </summary>
    Public Function DsRecorrerSistemas(ByVal Codigo_De_Empresa As Long) As DataSet
        cnn = New SqlConnection
        cnn = ser.Abrir
        da = New SqlDataAdapter
        sql = ""
        sql = "SELECT CODSISTEMAS, RTRIM(NUMSISTEMAS) AS NUMSISTEMAS, " & _
              "RTRIM(DESSISTEMAS) AS DESSISTEMAS " & _
              "FROM SISTEMAS WHERE  CODEMPRESA = " & Codigo_De_Empresa & " ORDER BY NUMSISTEMAS "

        da = New SqlDataAdapter(sql, cnn)

        ds = New DataSet

        da.Fill(ds)

        ser.Cerrar(cnn)

        Return ds

    End Function
#End Region

#Region "DataSet Recorrer Sistemas1"
    ''' <summary>
    ''' Returns the same columns as DsRecorrerSistemas narrowed to one CODSISTEMAS, so only rows
    ''' with that code in that company come back.
    ''' </summary>
    Public Function DsRecorrerSistemas1(ByVal Codigo_De_Empresa As Long, _
                                        ByVal Codigo_Sistema As Long) As DataSet
        cnn = New SqlConnection
        cnn = ser.Abrir
        da = New SqlDataAdapter
        sql = ""
        sql = "SELECT CODSISTEMAS, RTRIM(NUMSISTEMAS) AS NUMSISTEMAS, " & _
              "RTRIM(DESSISTEMAS) AS DESSISTEMAS " & _
              "FROM SISTEMAS WHERE  CODEMPRESA = " & Codigo_De_Empresa & " AND CODSISTEMAS = " & Codigo_Sistema & " ORDER BY NUMSISTEMAS "

        da = New SqlDataAdapter(sql, cnn)

        ds = New DataSet

        da.Fill(ds)

        ser.Cerrar(cnn)

        Return ds
    End Function
#End Region

#Region "DataSet Recorrer Modulos"

    ''' <summary>
    ''' Lists the code and description of the modules of one system in one company. Both values come
    ''' back as trimmed text, and with no ORDER BY the row order is whatever the server returns.
    ''' </summary>
    Public Function DsRecorrerModulos(ByVal Codigo_De_Sistemas As Long, ByVal Codigo_De_Empresa As Long) As DataSet
        cnn = New SqlConnection
        cnn = ser.Abrir
        da = New SqlDataAdapter
        sql = ""
        sql = "SELECT RTRIM(CODMODULO) As CODMODULO, RTRIM(DESMODULO) AS DESMODULO " & _
              "FROM MODULOS WHERE CODSISTEMAS = " & Codigo_De_Sistemas & " AND CODEMPRESA = " & Codigo_De_Empresa & " "
        da = New SqlDataAdapter(sql, cnn)
        ds = New DataSet
        da.Fill(ds)
        ser.Cerrar(cnn)
        Return ds
    End Function

#End Region

#Region "DataSet Recorrer Modulos Descripcion"
    ''' <summary>
    ''' Fetches one module by CODMODULO, joined to its system through CODSISTEMAS only, with no
    ''' company condition. A module whose system row is missing gives an empty table.
    ''' </summary>
    Public Function DsRecorrerModulosDescripcion(ByVal Codigo_De_Modulo As Long) As DataSet
        cnn = New SqlConnection
        cnn = ser.Abrir
        da = New SqlDataAdapter
        sql = ""
        sql = "SELECT RTRIM(M.CODMODULO)AS CODMODULO, RTRIM(M.DESMODULO) AS DESMODULO, " & _
              "RTRIM(S.DESSISTEMAS)AS DESSISTEMAS, RTRIM(M.CODSISTEMAS)AS CODSISTEMAS, " & _
              "RTRIM(S.NUMSISTEMAS) AS NUMSISTEMAS, RTRIM(M.USUARIO)AS USUARIO " & _
              "FROM MODULOS M, SISTEMAS S  " & _
              "WHERE M.CODSISTEMAS=S.CODSISTEMAS AND  " & _
              "M.CODMODULO = " & Codigo_De_Modulo & " "
        da = New SqlDataAdapter(sql, cnn)
        ds = New DataSet
        da.Fill(ds)
        ser.Cerrar(cnn)
        Return ds
    End Function


#End Region

#Region "DataSet Recorrer Modulos  Usuarios"
    ''' <summary>
    ''' Reads one user's permission row for one module of one system and company. The permission
    ''' columns have reserved-word names, which is why they are bracketed, and they are renamed with
    ''' a trailing S (SELECTS, INSERTS, ...), so callers must read them by those aliases. Every
    ''' value, the flags included, comes back as trimmed text.
    ''' </summary>
    Public Function DsRecorrerModulosUsuarios(ByVal Codigo_De_Sistemas As Long, _
                                              ByVal Codigo_De_Usuario As Long, _
                                              ByVal Codigo_De_Modulo As Long, _
                                              ByVal Codigo_De_Empresa As Long) As DataSet
        cnn = New SqlConnection
        cnn = ser.Abrir
        da = New SqlDataAdapter
        sql = ""
        sql = "SELECT RTRIM(MU.CODMODULO)AS CODMODULO, RTRIM(MU.[SELECT])AS SELECTS, " & _
            "RTRIM(MU.[INSERT])AS INSERTS, " & _
            "RTRIM(MU.[UPDATE])AS UPDATES, " & _
            "RTRIM(MU.[DELETE])AS DELETES, " & _
            "RTRIM(MU.[PRINT])AS PRINTS, " & _
            "RTRIM(MU.LIMITECREDITO)AS LIMITECREDITO, " & _
            "RTRIM(MU.[DESC])AS DESCS, " & _
            "RTRIM(MU.VENCIDAS)AS VENCIDAS, " & _
            "RTRIM(MU.ANULAR)AS ANULAR, " & _
            "RTRIM(M.DESMODULO)AS DESMODULO " & _
            "FROM MODULOS M, MODULOUSUARIO MU " & _
            "WHERE M.CODSISTEMAS = " & Codigo_De_Sistemas & " AND " & _
            "MU.CODMODULO = M.CODMODULO AND MU.CODUSUARIO = " & Codigo_De_Usuario & " AND MU.CODMODULO = " & Codigo_De_Modulo & _
            " AND MU.CODEMPRESA = " & Codigo_De_Empresa & " "

        da = New SqlDataAdapter(sql, cnn)
        ds = New DataSet
        da.Fill(ds)
        ser.Cerrar(cnn)

        Return ds
    End Function
#End Region

#Region "Todos los Usuarios"

    ''' <summary>
    ''' Returns an open reader over the distinct name, password and level combinations of the
    ''' company's users, sorted by name. The caller owns the reader and must close it, and closing
    ''' it also closes the connection because of CommandBehavior.CloseConnection.
    ''' </summary>
    Public Function TodosLosUsuarios(ByVal Codigo_De_Empresa As Long) As SqlDataReader
        ser = New ABD
        cnn = ser.Abrir
        sql = ""
        ' DISTINCT together with GROUP BY on the same three columns yields one row per
        ' combination. The password is trimmed in the output and the name is not.
        sql = "SELECT DISTINCT DESUSUARIO AS Descripcion, RTRIM(PASSUSUARIO) AS PASSWORD, NIVELCUENTA AS NIVEL " & _
                "FROM USUARIO WHERE CODEMPRESA = @CODEMPRESA GROUP BY DESUSUARIO, PASSUSUARIO, NIVELCUENTA ORDER BY DESUSUARIO "

        Try
            'Creando Comando SQL
            cmd = New SqlCommand(sql, cnn)
            cmd.Parameters.AddWithValue("@CODEMPRESA", Codigo_De_Empresa)

            ''Ejecutando el datareader
            dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)

            ' The method returns inside the Try with the connection still open so the reader can
            ' use it; nothing in this method closes it.
            Return dr

        Finally
        End Try
    End Function

#End Region

#Region "Existe Usuario"

    ''' <summary>
    ''' Checks whether any user of the company has exactly this name and password. MAX over the
    ''' matching codes always yields one row. With a match the value is a number, CLng succeeds and
    ''' the result is True. With no match it is NULL, CLng of DBNull throws, and the Catch turns
    ''' that into False. The value itself is discarded.
    ''' </summary>
    Public Function ExisteUsuario(ByVal Descripcion As String, ByVal Contrasenha As String, ByVal Codigo_De_Empresa As Long) As Boolean
        ser = New ABD
        cnn = ser.Abrir
        sql = ""
        sql = "select max(codusuario) as maximo from usuario where desusuario = @desusuario" & _
               " AND passusuario = @passusuario and codempresa = " & Codigo_De_Empresa & ""

        Try
            'Creando Comando SQL
            cmd = New SqlCommand(sql, cnn)
            ' Nothing becomes an empty string, so a missing name or password is compared as '' and
            ' never matches a NULL column.
            cmd.Parameters.AddWithValue("@desusuario", If(Descripcion, ""))
            cmd.Parameters.AddWithValue("@passusuario", If(Contrasenha, ""))

            'Ejecutando el datareader
            dr = cmd.ExecuteReader()
            ' The inner Finally closes the reader and then hands the connection to Cerrar, in that
            ' order, on both the True and the False paths.
            Try
                dr.Read()
                Dim max As Long = CLng(dr("maximo"))
                Return True
            Catch
                Return False
            Finally
                dr.Close()
                ser.Cerrar(cnn)
            End Try
        Finally
        End Try

    End Function


#End Region

#Region "DataSet Recorrer Modulos Usuarios 1"
    ''' <summary>
    ''' Returns the same columns as DsRecorrerModulosUsuarios for every module of the system that
    ''' has a MODULOUSUARIO row for the user. There is no module or company filter, so the table has
    ''' one row per matching permission row.
    ''' </summary>
    Public Function DsRecorrerModulos1(ByVal Codigo_De_Sistemas As Long, _
                                       ByVal Codigo_De_Usuario As Long) As DataSet
        cnn = New SqlConnection
        cnn = ser.Abrir
        da = New SqlDataAdapter
        sql = ""
        sql = "SELECT RTRIM(MU.CODMODULO)AS CODMODULO, RTRIM(MU.[SELECT])AS SELECTS, " & _
            "RTRIM(MU.[INSERT])AS INSERTS, " & _
            "RTRIM(MU.[UPDATE])AS UPDATES, " & _
            "RTRIM(MU.[DELETE])AS DELETES, " & _
            "RTRIM(MU.[PRINT])AS PRINTS, " & _
            "RTRIM(MU.LIMITECREDITO)AS LIMITECREDITO, " & _
            "RTRIM(MU.[DESC])AS DESCS, " & _
            "RTRIM(MU.VENCIDAS)AS VENCIDAS, " & _
            "RTRIM(MU.ANULAR)AS ANULAR, " & _
            "RTRIM(M.DESMODULO)AS DESMODULO " & _
            "FROM MODULOS M, MODULOUSUARIO MU " & _
            "WHERE M.CODSISTEMAS = " & Codigo_De_Sistemas & " AND " & _
            "MU.CODMODULO = M.CODMODULO AND MU.CODUSUARIO = " & Codigo_De_Usuario & " "

        da = New SqlDataAdapter(sql, cnn)
        ds = New DataSet
        da.Fill(ds)
        ser.Cerrar(cnn)

        Return ds
    End Function
#End Region

#Region "Insertar Modulos Usuario"

    ''' <summary>
    ''' Adds one MODULOUSUARIO row that links a user to a module with nine integer flags. The result
    ''' is True after Commit and False after any failure of the insert or commit.
    ''' </summary>
    Public Function InsertarModulosUsuario(ByVal Codigo_De_Modulo As Long, _
                                           ByVal Codigo_De_Usuario As Long, _
                                           ByVal ModSelect As Integer, _
                                           ByVal ModInsert As Integer, _
                                           ByVal ModUpdate As Integer, _
                                           ByVal ModDelete As Integer, _
                                           ByVal ModPrint As Integer, _
                                           ByVal ModVencidas As Integer, _
                                           ByVal ModLimiteCredito As Integer, _
                                           ByVal ModDesc As Integer, _
                                           ByVal ModAnular As Integer, _
                                           ByVal Codigo_De_Empresa As Long) As Boolean
        cnn = New SqlConnection
        cnn = ser.Abrir
        Dim sqlcommand As SqlCommand = cnn.CreateCommand

        fechaSistema = Date.Parse(CStr(Now), formato)
        strFecha = CStr(fechaSistema)
        'Inicia la transacción
        Dim trans As SqlTransaction = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "InsertarModuloUsuario")
        sqlcommand.Connection = cnn
        sqlcommand.Transaction = trans

        Try
            ' The flags are written as bare integers in column order. For example, select 1 and
            ' insert 0 put 1, 0 right after the three codes, which come first as user, company,
            ' module; FECGRA from strFecha comes last.
            sql = "INSERT INTO MODULOUSUARIO(CODUSUARIO, CODEMPRESA, CODMODULO, [SELECT], " & _
                  "[INSERT], [UPDATE], [DELETE], [PRINT], VENCIDAS, LIMITECREDITO, [DESC], ANULAR, FECGRA) " & _
                  "VALUES (" & Codigo_De_Usuario & ", " & Codigo_De_Empresa & ", " & Codigo_De_Modulo & ", " & _
                           ModSelect & ", " & ModInsert & ", " & ModUpdate & ", " & ModDelete & ", " & ModPrint & ", " & _
                           ModVencidas & ", " & ModLimiteCredito & ", " & ModDesc & ", " & ModAnular & ", '" & strFecha & "') "

            'Ejecutar codigo SQL
            sqlcommand.CommandText = sql
            'ejecutar la consulta
            sqlcommand.ExecuteNonQuery()

            'Confirmar cambios
            trans.Commit()

            Return True

        Catch ex As Exception
            ' The message box appears before the rollback, so the transaction stays open until the
            ' user dismisses it.
            MsgBox("Error" & vbCrLf & ex.Message)

            Try
                ' Atrapar cualquier error
                trans.Rollback("InsertarModuloUsuario")

            Catch sqlex As SqlException
                'Error de SQL
                If Not trans.Connection Is Nothing Then

                    Return False
                End If
            End Try
            Return False
        Finally
            'Cerrar conexion
            ser.Cerrar(cnn)

        End Try

    End Function

#End Region

#Region "Modificar Modulos Usuario"
    ''' <summary>
    ''' Overwrites all nine flags of the permission rows that match the module and user. The WHERE
    ''' has no company condition, so matching rows in any company change. FECGRA is left as it was.
    ''' </summary>
    Public Function ModificarModulosUsuario(ByVal Codigo_De_Modulo As Long, _
                                           ByVal Codigo_De_Usuario As Long, _
                                           ByVal ModSelect As Integer, _
                                           ByVal ModInsert As Integer, _
                                           ByVal ModUpdate As Integer, _
                                           ByVal ModDelete As Integer, _
                                           ByVal ModPrint As Integer, _
                                           ByVal ModVencidas As Integer, _
                                           ByVal ModLimiteCredito As Integer, _
                                           ByVal ModDesc As Integer, _
                                           ByVal ModAnular As Integer, _
                                           ByVal Codigo_De_Empresa As Long) As Boolean

        cnn = New SqlConnection
        cnn = ser.Abrir
        Dim sqlcommand As SqlCommand = cnn.CreateCommand
        fechaSistema = Date.Parse(CStr(Now), formato)
        strFecha = CStr(fechaSistema)
        'Inicia la transacción
        Dim trans As SqlTransaction = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "UpdateModuloUsuario")
        sqlcommand.Connection = cnn
        sqlcommand.Transaction = trans

        Try
            'Crear cadena SQL
            sql = "UPDATE MODULOUSUARIO SET " & _
                  "[SELECT] = " & ModSelect & ", " & _
                  "[INSERT] = " & ModInsert & ", " & _
                  "[UPDATE] = " & ModUpdate & ", " & _
                  "[DELETE] = " & ModDelete & ", " & _
                  "[PRINT] = " & ModPrint & ", " & _
                  "VENCIDAS = " & ModVencidas & ", " & _
                  "LIMITECREDITO = " & ModLimiteCredito & ", " & _
                  "[DESC] = " & ModDesc & ", " & _
                  "ANULAR = " & ModAnular & _
                  " WHERE CODMODULO = " & Codigo_De_Modulo & " AND CODUSUARIO = " & Codigo_De_Usuario & _
                  ""

            'Ejecutar codigo SQL
            sqlcommand.CommandText = sql
            'ejecutar la consulta
            sqlcommand.ExecuteNonQuery()

            'Confirmar cambios
            trans.Commit()

            Return True
        Catch ex As Exception
            ' As in InsertarModulosUsuario, the dialog is shown before Rollback, so the
            ' transaction stays open while it is on screen.
            MsgBox("Error" & vbCrLf & ex.Message)
            Try
                ' Atrapar cualquier error
                trans.Rollback("UpdateModuloUsuario")

            Catch sqlex As SqlException
                'Error de SQL
                If Not trans.Connection Is Nothing Then
                    Return False
                End If
            End Try
            Return False
        Finally
            'Cerrar conexion
            ser.Cerrar(cnn)
        End Try
    End Function

#End Region

#Region "Existe Modulo Usuario"
    ''' <summary>
    ''' Applies the same MAX-then-CLng test as ExisteUsuario to MODULOUSUARIO, filtered by module
    ''' and user. The result is True when a permission row exists and False when MAX is NULL.
    ''' </summary>
    Public Function ExisteModuloUsuario(ByVal Codigo_De_Sistemas As Long, _
                                        ByVal Codigo_De_Usuario As Long, _
                                        ByVal Codigo_De_Modulo As Long, _
                                        ByVal Codigo_De_Empresa As Long) As Boolean
        ser = New ABD
        cnn = ser.Abrir
        sql = ""
        sql = "select max(codmodulo) as maximo from modulousuario " & _
              "WHERE CODMODULO = " & Codigo_De_Modulo & " AND CODUSUARIO = " & Codigo_De_Usuario & ""

        Try
            'Creando Comando SQL
            cmd = New SqlCommand(sql, cnn)

            'Ejecutando el datareader
            dr = cmd.ExecuteReader()

            Try
                dr.Read()
                Dim max As Long = CLng(dr("maximo"))

                Return True
            Catch
                Return False
            Finally
                dr.Close()
                ser.Cerrar(cnn)
            End Try
        Finally
        End Try
    End Function

#End Region

#Region "Existe Modulo"
    ''' <summary>
    ''' Tests for a module of the system and company whose description matches the parameter under
    ''' LIKE, so % and _ in the description act as wildcards. Only the first row is read: a positive
    ''' CODMODULO gives True, and zero or less gives False. With no rows, reading the column throws,
    ''' the empty Catch absorbs it, and the function ends without a Return, which yields False.
    ''' </summary>
    Public Function ExisteModulo(ByVal Descripcion_De_Modulo As String, _
                                 ByVal codigo_De_Sistema As Long, _
                                 ByVal Codigo_De_Empresa As Long) As Boolean
        ser = New ABD
        cnn = ser.Abrir
        sql = "SELECT CODMODULO AS CODIGO FROM MODULOS WHERE DESMODULO Like(@DESMODULO) " & _
              "AND CODSISTEMAS = " & codigo_De_Sistema & " AND CODEMPRESA = " & Codigo_De_Empresa & ""

        Try
            'Creando Comando SQL
            cmd = New SqlCommand(sql, cnn)
            cmd.Parameters.AddWithValue("@DESMODULO", If(Descripcion_De_Modulo, ""))

            ''Ejecutando el datareader
            dr = cmd.ExecuteReader()
            Try
                dr.Read()
                ' The alias CODIGO is read as Codigo, which the reader matches without regard to
                ' case. The comparison with 0 is late-bound on the Object value.
                If dr("Codigo") > 0 Then
                    Return True
                Else
                    Return False
                End If
            Catch
            Finally
                dr.Close()
                ser.Cerrar(cnn)
            End Try

        Finally
        End Try

    End Function

#End Region

#Region "Insertar Modulos"

    ''' <summary>
    ''' Creates a MODULOS row coded by MaximoMas1. Unlike Insertar there is no 0-to-1 adjustment,
    ''' and the result is True or False rather than the code. FECGRA comes from GETDATE() on the
    ''' server instead of strFecha.
    ''' </summary>
    Public Function InsertarModulo(ByVal Descripcion_De_Modulo As String, _
                                   ByVal Codigo_De_Sistemas As Long, _
                                   ByVal Codigo_De_Usuario As Long, _
                                   ByVal Codigo_De_Empresa As Long) As Boolean
        cnn = New SqlConnection
        cnn = ser.Abrir
        Dim sqlcommand As SqlCommand = cnn.CreateCommand
        ''Obtener Nuevo Código
        Dim tempModulos As Long = sentFuncion.MaximoMas1("CODMODULO", "MODULOS", cnn)

        'Inicia la transacción
        Dim trans As SqlTransaction = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "InsertarModulos")
        sqlcommand.Connection = cnn
        sqlcommand.Transaction = trans

        Try
            sql = ""
            sql = "INSERT INTO MODULOS(CODMODULO, CODSISTEMAS, CODEMPRESA, DESMODULO, USUARIO, FECGRA) " & _
                  " VALUES (" & tempModulos & ", " & _
                                Codigo_De_Sistemas & ", " & _
                                Codigo_De_Empresa & ", @DESMODULO, " & _
                                Codigo_De_Usuario & ", " & _
                                "GETDATE())"

            'Ejecutar codigo SQL
            sqlcommand.CommandText = sql
            ' Only the description is a parameter, and Nothing becomes ''.
            sqlcommand.Parameters.AddWithValue("@DESMODULO", If(Descripcion_De_Modulo, ""))
            'ejecutar la consulta
            sqlcommand.ExecuteNonQuery()

            'Confirmar cambios
            trans.Commit()

            Return True

        Catch ex As Exception
            Try
                ' Atrapar cualquier error
                trans.Rollback("InsertarModulos")

            Catch sqlex As SqlException
                'Error de SQL
                If Not trans.Connection Is Nothing Then
                    Return False
                End If
            End Try
            Return False
        Finally
            'Cerrar conexion
            ser.Cerrar(cnn)
        End Try
    End Function

#End Region

End Class
