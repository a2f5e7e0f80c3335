Imports System.Data.SqlClient
Imports Funcion
Imports BD
Imports SentLibroCompra
Imports GarnoVio
Imports SentParametros
Imports SentAuditoria
Imports System.Math


Namespace WelriTix
''' <summary>
''' Clase que gestiona la Integración Contable de la empresa
''' </summary>
Partial Public Class IntegracionContable

    'Declaración de Variables locales
    Dim cmd As New SqlCommand
    Dim cmd1 As New SqlCommand
    Dim cmd3 As New SqlCommand
    'Declaración de Objetos locales a la clase
    Private sentFuncion As New Funcion.Funcion
    Private garnoVio As New LibroVenta
    Private auditoria As New Auditoria

    Public condicionSuc As String
    Public condicionSucursal As String
    Public codIva As Long


End Class


End Namespace
