Imports System.Globalization

''' <summary>
''' Cuadro de texto para fechas. Acepta día, mes y año separados por "/", "-" o "." (o sólo los
''' dígitos ddmmaaaa) y, al validar, deja la fecha escrita como dd/mm/aaaa con el Separador de la
''' empresa. Una fecha vacía o inválida se lee como FechaCadena = "".
''' </summary>
Public Class Fecha
    Inherits TextBox

    Private separadorFecha As String = "/"
    Private Shared ReadOnly formatos() As String = {"d/M/yyyy", "d/M/yy", "ddMMyyyy", "ddMMyy"}

    ''' <summary>Separador entre día, mes y año (el tercer carácter de FORMATOFECHA).</summary>
    Public Property Separador() As String
        Get
            Return separadorFecha
        End Get
        Set(ByVal value As String)
            Dim dia As Date
            Dim valida As Boolean = Leer(dia)
            separadorFecha = If(String.IsNullOrEmpty(value), "/", value)
            If valida Then Text = Escribir(dia)
        End Set
    End Property

    ''' <summary>La fecha escrita como dd/mm/aaaa, o "" si está vacía o no es una fecha.</summary>
    Public ReadOnly Property FechaCadena() As String
        Get
            Dim dia As Date
            If Not Leer(dia) Then Return ""
            Return Escribir(dia)
        End Get
    End Property

    ''' <summary>La fecha escrita; al asignarla se muestra en el cuadro.</summary>
    Public Property FechaDate() As Date
        Get
            Dim dia As Date
            Leer(dia)
            Return dia
        End Get
        Set(ByVal value As Date)
            Text = Escribir(value)
        End Set
    End Property

    ''' <summary>Lo que hay que decir al usuario sobre la fecha escrita; "0" si no hay nada que decir.</summary>
    Public ReadOnly Property Mensaje() As String
        Get
            If Text.Trim = "" OrElse FechaCadena <> "" Then Return "0"
            Return "Fecha inválida, escriba día, mes y año (dd" & separadorFecha & "mm" & separadorFecha & "aaaa)"
        End Get
    End Property

    Private Function Leer(ByRef dia As Date) As Boolean
        Dim texto As String = Text.Trim.Replace(separadorFecha, "/").Replace("-", "/").Replace(".", "/")
        Return Date.TryParseExact(texto, formatos, CultureInfo.InvariantCulture, DateTimeStyles.None, dia)
    End Function

    Private Function Escribir(ByVal dia As Date) As String
        Return dia.ToString("dd'" & separadorFecha & "'MM'" & separadorFecha & "'yyyy", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>Al dejar el cuadro, una fecha válida queda escrita en el formato de la empresa.</summary>
    Protected Overrides Sub OnValidating(ByVal e As System.ComponentModel.CancelEventArgs)
        Dim dia As Date
        If Leer(dia) Then Text = Escribir(dia)
        MyBase.OnValidating(e)
    End Sub

End Class
