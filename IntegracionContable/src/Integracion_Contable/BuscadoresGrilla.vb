Imports System.Data.SqlClient
Namespace Integracion_Contable
''' <summary>
''' Búsqueda en grilla: lista código, número y descripción (y hasta cuatro campos más) de la tabla
''' que dejan Principal.NombretablaBus, CodigoBus, NumCodigoBus y DescripcionBus, filtra por lo que
''' se escribe y devuelve la fila elegida en ResultadoBusqueda con DialogResult OK.
''' </summary>
Public Class BuscadoresGrilla

    Public Titulo_Buscador, sentencia_where, group_by, having As String
    Public opCampo1, opCampo2, opCampo3, opCampo4 As String
    Public opCampo1Text, opCampo2Text, opCampo3Text, opCampo4Text As String
    ''' <summary>Texto con el que empieza la búsqueda.</summary>
    Public PrimerasPalabras As String

    Dim dtBuscar As New DataTable
    Dim resultado As New Parametros

    Public ReadOnly Property ResultadoBusqueda() As Parametros
        Get
            Return resultado
        End Get
    End Property

    Private Sub BuscadoresGrilla_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Titulo_Buscador & "" <> "" Then Me.Text = Titulo_Buscador
        CargarGrilla()
        txtBuscar.Text = PrimerasPalabras & ""
    End Sub

    ''' <summary>
    ''' La condición dada termina en "CODEMPRESA = " (o falta, y se usa esa); la empresa va como
    ''' parámetro.
    ''' </summary>
    Private Sub CargarGrilla()
        Dim ser As New BD.ABD
        Dim cnn As SqlConnection = ser.Abrir()
        Dim campos() As String = {opCampo1, opCampo2, opCampo3, opCampo4}
        Dim titulos() As String = {opCampo1Text, opCampo2Text, opCampo3Text, opCampo4Text}
        Dim sql As String = "SELECT " & CodigoBus & " AS CODIGO, " & NumCodigoBus & " AS NUMERO, " & DescripcionBus & " AS DESCRIPCION"
        For i As Integer = 0 To 3
            If campos(i) & "" <> "" Then sql &= ", " & campos(i) & " AS CAMPO" & (i + 1)
        Next
        sql &= " FROM " & NombretablaBus & " WHERE " & If(sentencia_where & "" = "", "CODEMPRESA = ", sentencia_where) & "@CODEMPRESA"
        If group_by & "" <> "" Then sql &= " GROUP BY " & group_by
        If having & "" <> "" Then sql &= " HAVING " & having
        sql &= " ORDER BY DESCRIPCION"
        Try
            Dim da As New SqlDataAdapter(sql, cnn)
            da.SelectCommand.Parameters.AddWithValue("@CODEMPRESA", EmpCodigo)
            da.Fill(dtBuscar)
        Finally
            ser.Cerrar(cnn)
        End Try

        dgBuscar.DataSource = dtBuscar.DefaultView
        dgBuscar.Columns("CODIGO").Visible = False
        dgBuscar.Columns("NUMERO").HeaderText = "Número"
        dgBuscar.Columns("DESCRIPCION").HeaderText = "Descripción"
        dgBuscar.Columns("DESCRIPCION").AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        For i As Integer = 0 To 3
            If campos(i) & "" <> "" Then dgBuscar.Columns("CAMPO" & (i + 1)).HeaderText = titulos(i)
        Next
    End Sub

    ''' <summary>Deja las filas cuyo número o descripción contienen lo escrito.</summary>
    Private Sub txtBuscar_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtBuscar.TextChanged
        Dim texto As String = ""
        For Each letra As Char In txtBuscar.Text.Trim
            If "[]*%".IndexOf(letra) >= 0 Then
                texto &= "[" & letra & "]"
            ElseIf letra = "'"c Then
                texto &= "''"
            Else
                texto &= letra
            End If
        Next
        dtBuscar.DefaultView.RowFilter = "Convert(NUMERO, 'System.String') LIKE '*" & texto & "*' OR Convert(DESCRIPCION, 'System.String') LIKE '*" & texto & "*'"
    End Sub

    Private Sub cmdAceptar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAceptar.Click
        If dgBuscar.CurrentRow Is Nothing Then Exit Sub
        Dim fila As DataRowView = CType(dgBuscar.CurrentRow.DataBoundItem, DataRowView)
        resultado.CodigoBuscar = Valor(fila, "CODIGO")
        resultado.NumeroBuscar = Valor(fila, "NUMERO")
        resultado.DescripcionBuscar = Valor(fila, "DESCRIPCION")
        resultado.Campo1 = Valor(fila, "CAMPO1")
        resultado.Campo2 = Valor(fila, "CAMPO2")
        resultado.Campo3 = Valor(fila, "CAMPO3")
        resultado.Campo4 = Valor(fila, "CAMPO4")
        Me.DialogResult = DialogResult.OK
    End Sub

    Private Function Valor(ByVal fila As DataRowView, ByVal columna As String) As String
        If Not dtBuscar.Columns.Contains(columna) Then Return ""
        Return (fila(columna) & "").Trim
    End Function

    Private Sub dgBuscar_CellDoubleClick(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs) Handles dgBuscar.CellDoubleClick
        If e.RowIndex >= 0 Then cmdAceptar.PerformClick()
    End Sub

    ''' <summary>Enter en la grilla elige la fila en vez de bajar a la siguiente.</summary>
    Private Sub dgBuscar_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles dgBuscar.KeyDown
        If e.KeyCode = Keys.Enter Then
            e.Handled = True
            cmdAceptar.PerformClick()
        End If
    End Sub

    ''' <summary>Flecha abajo pasa de lo escrito a la grilla.</summary>
    Private Sub txtBuscar_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles txtBuscar.KeyDown
        If e.KeyCode = Keys.Down Then dgBuscar.Focus()
    End Sub

End Class

''' <summary>La fila elegida en una búsqueda.</summary>
Public Class Parametros
    Public CodigoBuscar, NumeroBuscar, DescripcionBuscar As String
    Public Campo1, Campo2, Campo3, Campo4 As String

    ''' <summary>El código, como lo lee la búsqueda anterior (BuscarCodigo).</summary>
    Public ReadOnly Property CodBuscar() As String
        Get
            Return CodigoBuscar
        End Get
    End Property
End Class
End Namespace
