' Opens a modal grid search over a named table and keeps the row the user picks in module-level
' fields. Buscar_Tabla resets the seven result fields and puts the table and column names on
' Principal. It hands the filter and grouping clauses and up to four extra column/label pairs to
' the dialog. It copies the returned parametros values back only when the dialog closes with OK,
' and callers read the fields after the call returns.
Namespace IntegracionContable
Module MdBuscador
    ''' <summary>
    ''' These result fields are shared by all callers, and each call overwrites them.
    ''' </summary>
    Public Campo_clave_tablas As String
    Public Campo_numero_tablas As String 'Campo codigo numerico de la tabla de empresas , clientes, productos
    Public Campo_descripcion_tablas As String
    Public Campo1_clave As String
    Public Campo2_clave As String
    Public Campo3_clave As String
    Public Campo4_clave As String

    Public Sub Buscar_Tabla(nombre_tabla As String, nombre_campo_descripcion As String, nombre_campo_codigo As String, nombre_campo_numcodigo As String, Optional Titulo_Buscador As String = "",
  Optional sentencia_where As String = "", Optional group_by As String = "", Optional having As String = "", Optional opCampo1 As String = "",
  Optional opCampo1Text As String = "", Optional opCampo2 As String = "", Optional opCampo2Text As String = "", Optional opCampo3 As String = "",
  Optional opCampo3Text As String = "", Optional opCampo4 As String = "", Optional opCampo4Text As String = "", Optional PrimerasPalabras As String = "")

        Dim Buscador As New BuscadoresGrilla

        ' Assigning 0 to these String fields stores "0", so after a cancelled search every field
        ' reads "0" instead of keeping an earlier pick.
        Campo_clave_tablas = 0
        Campo_numero_tablas = 0
        Campo_descripcion_tablas = 0
        Campo1_clave = 0
        Campo2_clave = 0
        Campo3_clave = 0
        Campo4_clave = 0

        ' The names are set on Principal before the dialog opens and replace those from any
        ' earlier search.
        Principal.CodigoBus = nombre_campo_codigo
        Principal.NumCodigoBus = nombre_campo_numcodigo
        Principal.DescripcionBus = nombre_campo_descripcion
        Principal.NombretablaBus = nombre_tabla

        Buscador.Titulo_Buscador = Titulo_Buscador
        Buscador.sentencia_where = sentencia_where
        Buscador.group_by = group_by
        Buscador.having = having

        Buscador.opCampo1 = opCampo1
        Buscador.opCampo2 = opCampo2
        Buscador.opCampo3 = opCampo3
        Buscador.opCampo4 = opCampo4

        Buscador.opCampo1Text = opCampo1Text
        Buscador.opCampo2Text = opCampo2Text
        Buscador.opCampo3Text = opCampo3Text
        Buscador.opCampo4Text = opCampo4Text

        Buscador.PrimerasPalabras = PrimerasPalabras

        ' ShowDialog blocks until the user closes the dialog.
        Buscador.ShowDialog()
        If Buscador.DialogResult = DialogResult.OK Then
            Dim Result As parametros = Buscador.ResultadoBusqueda
            Campo_clave_tablas = Result.CodigoBuscar
            Campo_numero_tablas = Result.NumeroBuscar
            Campo_descripcion_tablas = Result.DescripcionBuscar
            Campo1_clave = Result.Campo1
            Campo2_clave = Result.Campo2
            Campo3_clave = Result.Campo3
            Campo4_clave = Result.Campo4
        End If
        ' A form shown modally is not disposed when it closes, so it is released here after its
        ' result has been copied.
        Buscador.Dispose()

    End Sub

End Module
End Namespace
