Imports System.Data.SqlClient

<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Órdenes sueltas contra la base de prueba para preparar y revisar las filas de cada prueba. Cada
''' proyecto de pruebas usa sus propias claves (aquí la empresa 81 y claves 81xx), que borra antes de cargarlas.
''' </summary>
Module Base

    ''' <summary>Ejecuta la orden con los valores dados en @0, @1...</summary>
    Sub Ejecutar(ByVal sql As String, ByVal ParamArray valores() As Object)
        Consultar(sql, valores)
    End Sub

    ''' <summary>Filas que devuelve la consulta con los valores dados en @0, @1...</summary>
    Function Consultar(ByVal sql As String, ByVal ParamArray valores() As Object) As DataRowCollection
        Dim ser As New BD.ABD
        Dim cnn As SqlConnection = ser.Abrir
        Try
            Dim da As New SqlDataAdapter(sql, cnn)
            For i As Integer = 0 To valores.Length - 1
                da.SelectCommand.Parameters.AddWithValue("@" & i, If(valores(i), DBNull.Value))
            Next
            Dim dt As New DataTable
            da.Fill(dt)
            Return dt.Rows
        Finally
            ser.Cerrar(cnn)
        End Try
    End Function

    ''' <summary>Primer valor de la consulta.</summary>
    Function Valor(ByVal sql As String, ByVal ParamArray valores() As Object) As Object
        Return Consultar(sql, valores)(0)(0)
    End Function

    ''' <summary>Borra la fila con esa clave (primera columna) y la vuelve a cargar con los valores dados.</summary>
    Sub Fila(ByVal tabla As String, ByVal columnas As String, ByVal ParamArray valores() As Object)
        Dim nombres() As String = columnas.Split(","c)
        Ejecutar("DELETE FROM " & tabla & " WHERE " & nombres(0) & " = @0; INSERT INTO " & tabla & " (" & columnas & ") VALUES (@" & String.Join(", @", Enumerable.Range(0, nombres.Length)) & ")", valores)
    End Sub

End Module
