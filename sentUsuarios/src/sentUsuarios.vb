Imports System.Data.SqlClient

''' <summary>
''' Data access for users, modules, systems and per-user module permissions. Each write method gets
''' an open connection from ser.Abrir, starts a named ReadCommitted transaction, binds the shared
''' cmd to it, runs one statement, commits and returns True. On an exception it tries a rollback and
''' returns False. ser.Cerrar closes the connection in Finally. Because sqlc, cmd, myTrans, da, dr
''' and both DataTables are instance fields that every method reassigns, two calls running at once
''' on one instance would overwrite each other's connection, command and transaction.
''' </summary>
Public Class sentUsuarios

#Region "REFERENCIAS A OTRAS CLASES: DE TIPO PRIVATE PARA NO VERLAS DESDE LAS CAPAS SUPERIORES"

    Private funcion As New Funcion.Funcion
    ''' <summary>
    ''' Source of connections: Abrir hands back a connection that is already open, since
    ''' BeginTransaction and ExecuteReader are called on it directly, and Cerrar receives that same
    ''' connection in every Finally block.
    ''' </summary>
    Private ser As New BD.ABD
    Private sqlc As SqlConnection
    ''' <summary>
    ''' One command object serves every method, and each call reassigns its Connection and
    ''' CommandText. Write methods also set its Transaction.
    ''' </summary>
    Private cmd As SqlCommand
    Private myTrans As SqlTransaction
    Private sql As String

#End Region

#Region "VARIABLES DE USOS EN LOS DATASADEPTER, DATAREADER, DATATABLE, ENTRE OTROS"
    ''' <summary>
    ''' Returned by reference to callers and cleared at the start of the next DsRecorrerCodigo call,
    ''' so a table a caller still holds is emptied and refilled by that call.
    ''' </summary>
    Private dtCodigo As DataTable = New DataTable("CODIGO")
    ''' <summary>
    ''' Same sharing rule as dtCodigo, for DsRecorrerDescripcion.
    ''' </summary>
    Private dtDescripcion As DataTable = New DataTable("DESCRIPCION")
    Private dr As SqlDataReader
    Private da As SqlDataAdapter

#End Region


    ''' <summary>
    ''' These objects are placeholders; every method replaces sqlc with a fresh connection from
    ''' ser.Abrir before using it.
    ''' </summary>
    Public Sub New()
        cmd = New SqlCommand
        sqlc = New SqlConnection
    End Sub

    ''' <summary>
    ''' Turns a caller-supplied column name into a bracketed identifier for ModificarModuloPermiso,
    ''' whose column cannot be passed as a SQL parameter. Nothing becomes "", and surrounding spaces
    ''' and any run of leading "[" or trailing "]" are removed. Example: " [PRINT] " becomes "PRINT"
    ''' and is returned as "[PRINT]".
    ''' </summary>
    Private Function ColumnaSegura(ByVal columna As String) As String
        Dim nombre As String = If(columna, "").Trim().TrimStart("["c).TrimEnd("]"c)
        ' Only letters, digits and underscore pass; Char.IsLetterOrDigit also accepts non-ASCII
        ' letters. Examples: "DESC x" fails on the space and throws ArgumentException, and an
        ' empty or all-bracket name also throws.
        If nombre = "" OrElse Not nombre.All(Function(c) Char.IsLetterOrDigit(c) OrElse c = "_"c) Then
            Throw New ArgumentException("Columna no válida: " & columna)
        End If
        Return "[" & nombre & "]"
    End Function

    Public Function Insertar(ByVal DescripcionUsuario As String,
                             ByVal Contraseña As String, ByVal Nivel As Integer, ByVal UsuarioGra As String, ByVal CodEmpresa As Long) As Boolean
        sqlc = ser.Abrir
        ' The transaction is named so the Catch block can roll back by the same name.
        ' cmd.Transaction must be set because SqlCommand refuses to run on a connection with a
        ' pending local transaction unless it is enlisted.
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "InsertarUsuario")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans

        Try
            sql = ""

            ' The next user code is computed in the same batch as the INSERT. ISNULL makes an
            ' empty table start at 1; if the highest CODUSUARIO is 7, the new row gets 8. Nivel
            ' and CodEmpresa are concatenated as numbers, while the three text values go in as
            ' parameters.
            sql = "DECLARE @CODIGO AS NUMERIC(18) SET @CODIGO = (SELECT ISNULL(MAX(CODUSUARIO), 0) + 1 FROM USUARIO) " _
                & "INSERT INTO USUARIO(CODUSUARIO, DESUSUARIO, PASSUSUARIO, NIVELCUENTA, USUGRA,  CODEMPRESA, FECGRA) " _
                & " VALUES (@CODIGO, @DESUSUARIO, @PASSUSUARIO, " & Nivel & ", @USUGRA, " & CodEmpresa & ", GETDATE())"
            cmd.Parameters.Clear()
            ' Nothing is replaced by an empty string so each parameter always carries a value.
            cmd.Parameters.AddWithValue("@DESUSUARIO", If(DescripcionUsuario, ""))
            cmd.Parameters.AddWithValue("@PASSUSUARIO", If(Contraseña, ""))
            cmd.Parameters.AddWithValue("@USUGRA", If(UsuarioGra, ""))
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            ' The commit is reached only if ExecuteNonQuery did not throw, so a failed insert
            ' leaves no partial row.
            myTrans.Commit()
            Return True

        Catch ex As Exception
            ' Whether the rollback succeeds or throws a SqlException, the caller gets False. Any
            ' other exception from Rollback escapes this method, after Finally closes the
            ' connection.
            Try
                myTrans.Rollback("InsertarUsuario")
            Catch es As SqlException
                If myTrans.Connection IsNot Nothing Then

                    Return False
                End If
            End Try
            Return False
        Finally
            ' Runs on every path, including the Return statements inside Try and Catch.
            ser.Cerrar(sqlc)
        End Try

    End Function

    ''' <summary>
    ''' Rewrites name, password, level, recording user and timestamp for the row matching both
    ''' company and user code. UsuarioGra is numeric here and is concatenated into the statement.
    ''' The affected-row count is not checked, so an update that matches no row still returns True.
    ''' </summary>
    Public Function Modificar(ByVal CodigoUsuario As Long, ByVal DescripcionUsuario As String, ByVal Contrasena As String,
                              ByVal Nivel As Integer, ByVal UsuarioGra As Long, ByVal CodEmpresa As Long) As Boolean
        sqlc = ser.Abrir
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "ModificarUsuario")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans
        Try

            sql = ""

            sql = "UPDATE USUARIO SET DESUSUARIO = @DESUSUARIO, " _
                & " PASSUSUARIO = @PASSUSUARIO, NIVELCUENTA = " & Nivel & ", " _
                & " USUGRA = " & UsuarioGra & ", FECGRA = GETDATE() " _
                & " WHERE CODEMPRESA  = " & CodEmpresa & " AND CODUSUARIO = " & CodigoUsuario & " "
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@DESUSUARIO", If(DescripcionUsuario, ""))
            cmd.Parameters.AddWithValue("@PASSUSUARIO", If(Contrasena, ""))

            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            myTrans.Commit()
            Return True

        Catch ex As Exception
            Try
                myTrans.Rollback("ModificarUsuario")
            Catch ee As Exception
                If myTrans.Connection IsNot Nothing Then
                    Return False
                End If
            End Try
            ' Unlike Insertar, a failure here also shows the full exception text in a message box
            ' before returning False.
            MsgBox(ex.ToString)
            Return False
        Finally
            ser.Cerrar(sqlc)
        End Try
    End Function

    ''' <summary>
    ''' Deletes the user row matching both company and user code. As in Modificar, a delete that
    ''' matches nothing still returns True.
    ''' </summary>
    Public Function Eliminar(ByVal codigoUsuario As Long, ByVal codEmpresa As Long) As Boolean
        sqlc = ser.Abrir
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "EliminarUsuario")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans
        Try
            sql = ""

            sql = "DELETE FROM USUARIO WHERE CODEMPRESA = " & codEmpresa & " AND CODUSUARIO = " & codigoUsuario & ""
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            myTrans.Commit()
            Return True
        Catch ex As Exception
            Try
                myTrans.Rollback("EliminarUsuario")
            Catch ee As Exception
                If myTrans.Connection IsNot Nothing Then
                    Return False
                End If
            End Try
            Return False
        Finally
            ser.Cerrar(sqlc)
        End Try

    End Function

    ''' <summary>
    ''' Lists the user codes for one company; the codigo argument is compared with CODEMPRESA. No
    ''' transaction is started, and errors from the query are swallowed, so the caller receives
    ''' whatever rows were filled, possibly none. Exceptions from ser.Abrir happen before Try and do
    ''' propagate.
    ''' </summary>
    Public Function DsRecorrerCodigo(ByVal codigo As Long) As DataTable

        ' Clearing before the query means a failed Fill yields an empty table rather than the
        ' previous call's rows.
        dtCodigo.Rows.Clear()
        sqlc = ser.Abrir
        sql = ""
        sql = "SELECT CODUSUARIO FROM USUARIO WHERE CODEMPRESA = " & codigo & ""

        Try
            Me.cmd.Connection = sqlc
            Me.cmd.CommandText = sql
            ' The connection is already open, so Fill uses it as is and leaves closing it to the
            ' Finally block.
            Me.da = New SqlDataAdapter(Me.cmd)
            Me.da.Fill(dtCodigo)

        Catch ex As Exception

        Finally
            ser.Cerrar(sqlc)
        End Try

        Return dtCodigo
    End Function

    ''' <summary>
    ''' Returns name, password and level for one user code, filtered by user code only and not by
    ''' company. RTRIM strips the trailing padding, and applying it to NIVELCUENTA makes SQL Server
    ''' return that column as text.
    ''' </summary>
    Public Function DsRecorrerDescripcion(ByVal codigoUsuario As Long) As DataTable
        dtDescripcion.Rows.Clear()
        sqlc = ser.Abrir
        sql = ""
        sql = "SELECT RTRIM(U.DESUSUARIO) AS DESUSUARIO, RTRIM(U.PASSUSUARIO) AS PASSUSUARIO, RTRIM(U.NIVELCUENTA)AS NIVELCUENTA FROM USUARIO U WHERE U.CODUSUARIO = " & codigoUsuario & " ORDER BY DESUSUARIO"

        Try
            Me.cmd.Connection = sqlc
            Me.cmd.CommandText = sql
            Me.da = New SqlDataAdapter(Me.cmd)
            Me.da.Fill(dtDescripcion)

        Catch ex As Exception

        Finally
            ser.Cerrar(sqlc)
        End Try

        Return dtDescripcion
    End Function

    ''' <summary>
    ''' Adds a module under a system and company unless one with the same description already exists
    ''' there. The IF NOT EXISTS guard makes a repeat call a no-op that still commits and returns
    ''' True.
    ''' </summary>
    Public Function InsertarModulos(ByVal codEmpresa As Long, ByVal codUsuario As Long, ByVal sistema As Long, ByVal modulo As String) As Boolean
        sqlc = ser.Abrir
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "InsertarModulo")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans
        Try
            sql = ""

            ' @CODIGO is computed even when the insert is skipped. Example: if MAX(CODMODULO) is
            ' 12 and the module is new, it is stored with code 13.
            sql = "DECLARE @CODIGO AS NUMERIC(18) SET @CODIGO = (SELECT ISNULL(MAX(CODMODULO), 0) + 1 FROM MODULOS) " _
                & "IF NOT EXISTS(SELECT DESMODULO FROM MODULOS WHERE CODSISTEMAS = " & sistema & " AND DESMODULO = @DESMODULO AND CODEMPRESA = " & codEmpresa & ") " & vbCrLf _
                & "BEGIN " & vbCrLf _
                & "   INSERT INTO MODULOS(CODMODULO, CODSISTEMAS, CODEMPRESA, DESMODULO, USUARIO, FECGRA) " _
                & "   VALUES (@CODIGO, " & sistema & ", " & codEmpresa & ", @DESMODULO, " _
                & "   " & codUsuario & ", GETDATE()) END"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@DESMODULO", If(modulo, ""))
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            myTrans.Commit()
            Return True

        Catch ex As Exception
            Try
                myTrans.Rollback("InsertarModulo")
            Catch es As SqlException
                If myTrans.Connection IsNot Nothing Then

                    Return False
                End If
            End Try
            Return False
        Finally
            ser.Cerrar(sqlc)
        End Try

    End Function

    ''' <summary>
    ''' Adds a system unless the same NUMSISTEMAS already exists for the company. The description is
    ''' not part of that check, so a repeat number with a different description is silently skipped
    ''' and True is still returned.
    ''' </summary>
    Public Function InsertarSistemas(ByVal codEmpresa As Long, ByVal codUsuario As Long, ByVal numSistema As String, ByVal desSistema As String) As Boolean
        sqlc = ser.Abrir
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "InsertarSistema")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans
        Try
            sql = ""

            sql = "DECLARE @CODIGO AS NUMERIC(18) SET @CODIGO = (SELECT ISNULL(MAX(CODSISTEMAS), 0) + 1 FROM SISTEMAS) " _
                & "IF NOT EXISTS(SELECT DESSISTEMAS FROM SISTEMAS WHERE NUMSISTEMAS = @NUMSISTEMAS AND CODEMPRESA = " & codEmpresa & ") " & vbCrLf _
                & "BEGIN " & vbCrLf _
                & "   INSERT INTO SISTEMAS(CODSISTEMAS, NUMSISTEMAS, CODEMPRESA, DESSISTEMAS, CODUSUARIO, FECGRA) " _
                & "   VALUES (@CODIGO, @NUMSISTEMAS, " & codEmpresa & ", @DESSISTEMAS, " _
                & "   " & codUsuario & ", GETDATE()) END"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@NUMSISTEMAS", If(numSistema, ""))
            cmd.Parameters.AddWithValue("@DESSISTEMAS", If(desSistema, ""))
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            myTrans.Commit()
            Return True

        Catch ex As Exception
            Try
                myTrans.Rollback("InsertarSistema")
            Catch es As SqlException
                If myTrans.Connection IsNot Nothing Then

                    Return False
                End If
            End Try
            Return False
        Finally
            ser.Cerrar(sqlc)
        End Try
    End Function

    ''' <summary>
    ''' Returns CODMODULO when a permission row exists for the module, user and company, and 0
    ''' otherwise. With no matching rows, MAX yields one NULL row, CLng on DBNull throws, and the
    ''' inner Catch turns that into 0. Example: a match for module 5 returns 5. Callers can use this
    ''' to choose between InsertarModuloUsuario and ModificarModuloUsuario.
    ''' </summary>
    Public Function ExisteModuloUsuario(ByVal CodSistema As Long, ByVal CodUsuario As Long, ByVal CodModulo As Long,
                                 ByVal CodEmpresa As Long) As Long
        sqlc = ser.Abrir
        sql = ""
        sql = "SELECT MAX(CODMODULO) as CODIGO FROM MODULOUSUARIO WHERE CODMODULO = " & CodModulo & " AND CODUSUARIO = " & CodUsuario _
            & " AND CODEMPRESA = " & CodEmpresa & " "
        Try
            cmd.CommandText = sql
            cmd.Connection = sqlc
            dr = cmd.ExecuteReader()
            Try
                dr.Read()
                Return CLng(dr.Item("CODIGO"))
            Catch ex As Exception
                Return 0
            Finally
                ' The reader is closed before the connection so the shared cmd is free for the
                ' next call.
                dr.Close()
                ser.Cerrar(sqlc)
            End Try
        Finally
        End Try

    End Function

    ''' <summary>
    ''' Overwrites all nine permission flags of a module for a user. The flag columns are bracketed
    ''' because SELECT, INSERT, UPDATE, DELETE, PRINT and DESC are T-SQL reserved words. The WHERE
    ''' clause matches on module and user only.
    ''' </summary>
    Public Function ModificarModuloUsuario(ByVal CodModulo As Long, ByVal CodUsuario As Long,
                                           ByVal ModSelect As Integer, ByVal ModInsert As Integer,
                                           ByVal ModUpdate As Integer, ByVal ModDelete As Integer,
                                           ByVal ModPrint As Integer, ByVal ModVencidas As Integer,
                                           ByVal ModLimiteCredito As Integer, ByVal ModDescuentos As Integer,
                                           ByVal ModAnular As Integer, ByVal CodEmpresa As Long) As Boolean
        sqlc = ser.Abrir
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "ModificarModuloUsuario")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans
        Try
            sql = ""

            ' Each flag is an Integer concatenated as text. Example: ModSelect 1 and ModInsert 0
            ' produce "[SELECT] = 1, [INSERT] = 0".
            sql = "UPDATE MODULOUSUARIO SET [SELECT] = " & ModSelect & ", " _
                & " [INSERT] = " & ModInsert & ", [UPDATE] = " & ModUpdate & ", " _
                & " [DELETE] = " & ModDelete & ", [PRINT] = " & ModPrint & ", " _
                & " VENCIDAS = " & ModVencidas & ", LIMITECREDITO = " & ModLimiteCredito & ", " _
                & "  [DESC] = " & ModDescuentos & ", ANULAR = " & ModAnular & " WHERE CODMODULO = " & CodModulo & " AND " _
                & "CODUSUARIO = " & CodUsuario & ""

            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            myTrans.Commit()
            Return True

        Catch ex As Exception
            Try
                myTrans.Rollback("ModificarModuloUsuario")
            Catch ee As Exception
                If myTrans.Connection IsNot Nothing Then
                    Return False
                End If
            End Try
            MsgBox(ex.ToString)
            Return False
        Finally
            ser.Cerrar(sqlc)
        End Try
    End Function


    ''' <summary>
    ''' Inserts one permission row with all nine flags and does not check for an existing row.
    ''' FECGRA is set by the server with GETDATE().
    ''' </summary>
    Public Function InsertarModuloUsuario(ByVal CodModulo As Long, ByVal CodUsuario As Long, ByVal ModSelect As Integer, ByVal ModInsert As Integer,
                                          ByVal ModUpdate As Integer, ByVal ModDelete As Integer, ByVal ModPrint As Integer,
                                          ByVal ModVencidas As Integer, ByVal ModLimiteCredito As Integer, ByVal ModDescuentos As Integer,
                                          ByVal ModAnular As Integer, ByVal CodEmpresa As Long) As Boolean
        sqlc = ser.Abrir
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "InsertarModuloUsuario")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans
        Try
            sql = ""

            sql = "INSERT INTO MODULOUSUARIO(CODUSUARIO, CODEMPRESA, CODMODULO, [SELECT], [INSERT], [UPDATE], [DELETE], [PRINT], VENCIDAS, LIMITECREDITO, [DESC], ANULAR, FECGRA) " _
                & "VALUES (" & CodUsuario & ", " & CodEmpresa & ", " & CodModulo & ", " & ModSelect & ", " & ModInsert & ", " & ModUpdate & ", " _
                & "" & ModDelete & ", " & ModPrint & ", " & ModVencidas & ", " & ModLimiteCredito & ", " & ModDescuentos & ", " & ModAnular & ",GETDATE()) "
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            myTrans.Commit()
            Return True

        Catch ex As Exception
            Try
                myTrans.Rollback("InsertarModuloUsuario")
            Catch es As SqlException
                If myTrans.Connection IsNot Nothing Then

                    Return False
                End If
            End Try
            Return False
        Finally
            ser.Cerrar(sqlc)
        End Try
    End Function

    ''' <summary>
    ''' Removes the permission rows for the given module, user and company. On failure the exception
    ''' text is shown in a message box and False is returned.
    ''' </summary>
    Public Function EliminarModuloUsuario(ByVal codigoUsuario As Long, ByVal codModulo As Long, ByVal codEmpresa As Long) As Boolean
        sqlc = ser.Abrir
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "EliminarModuloUsuario")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans
        Try
            sql = ""

            sql = "DELETE FROM MODULOUSUARIO WHERE CODMODULO = " & codModulo & " AND " _
                & " CODUSUARIO = " & codigoUsuario & " AND CODEMPRESA = " & codEmpresa & " "
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            myTrans.Commit()
            Return True
        Catch ex As Exception
            Try
                myTrans.Rollback("EliminarModuloUsuario")
            Catch ee As Exception
                If myTrans.Connection IsNot Nothing Then
                    Return False
                End If
            End Try
            MsgBox(ex.ToString)
            Return False
        Finally
            ser.Cerrar(sqlc)
        End Try
    End Function

    ''' <summary>
    ''' Changes one permission flag whose column is chosen at run time. Example: columna "ANULAR"
    ''' and permiso 1 give "UPDATE MODULOUSUARIO SET [ANULAR] = 1 WHERE ...".
    ''' </summary>
    Public Function ModificarModuloPermiso(ByVal CodModulo As Long, ByVal CodUsuario As Long, ByVal columna As String, ByVal permiso As Integer, ByVal CodEmpresa As Long) As Boolean
        sqlc = ser.Abrir
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "ModificarModuloPermiso")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans
        Try
            sql = ""

            ' ColumnaSegura runs inside Try, so a rejected column name leads to rollback, the
            ' message box and a False result rather than an exception reaching the caller.
            sql = "UPDATE MODULOUSUARIO SET " & ColumnaSegura(columna) & " = " & permiso & "  WHERE CODMODULO = " & CodModulo & " AND " _
                & "CODUSUARIO = " & CodUsuario & " AND CODEMPRESA = " & CodEmpresa & " "

            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            myTrans.Commit()
            Return True

        Catch ex As Exception
            Try
                myTrans.Rollback("ModificarModuloPermiso")
            Catch ee As Exception
                If myTrans.Connection IsNot Nothing Then
                    Return False
                End If
            End Try
            MsgBox(ex.ToString)
            Return False
        Finally
            ser.Cerrar(sqlc)
        End Try

    End Function
End Class
