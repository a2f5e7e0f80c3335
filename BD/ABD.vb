Imports System.Data.SqlClient

''' <summary>
''' Acceso a la base de datos: entrega conexiones abiertas al SQL Server de la empresa. La cadena de
''' conexión se lee de ElriVo.xml (configuration/BD, clave Conexion), junto al ejecutable.
''' </summary>
Public Class ABD

    Private Shared cadenaConexion As String

    Private Shared Function Conexion() As String
        If cadenaConexion Is Nothing Then
            Dim DocumentoXML As New System.Xml.XmlDocument
            DocumentoXML.Load(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ElriVo.xml"))
            cadenaConexion = DocumentoXML.SelectSingleNode("configuration/BD/add[@key='Conexion']").Attributes("value").Value
        End If
        Return cadenaConexion
    End Function

    ''' <summary>Devuelve una conexión nueva ya abierta.</summary>
    Public Function Abrir() As SqlConnection
        Dim cnn As New SqlConnection(Conexion())
        cnn.Open()
        Return cnn
    End Function

    ''' <summary>Abre la conexión recibida; si no tiene cadena de conexión, le pone la de la empresa.</summary>
    Public Sub Abrir(ByRef cnn As SqlConnection)
        If cnn Is Nothing Then cnn = New SqlConnection
        If cnn.State <> ConnectionState.Closed Then Exit Sub
        If cnn.ConnectionString = "" Then cnn.ConnectionString = Conexion()
        cnn.Open()
    End Sub

    ''' <summary>Cierra la conexión, también cuando ya estaba cerrada.</summary>
    Public Sub Cerrar(ByRef cnn As SqlConnection)
        If cnn Is Nothing Then Exit Sub
        cnn.Close()
    End Sub

End Class
