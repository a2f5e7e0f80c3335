Imports System.ComponentModel
Imports System.Xml
Imports System.IO

Namespace Integracion_Contable
''' <summary>
''' Pantalla modelo del programa: el degradado de los dos selectores de color, el estado de la
''' ventana y sus colores en ElriVo.xml bajo el nombre del formulario (Madre, MadreColor1,
''' MadreColor2), Esc para salir y los avisos de WinPopup1. La heredan las pantallas de Configuración,
''' Monedas y Usuarios, las de informes (PantallaInforme) y las de integración (frmIntegracionContable).
''' </summary>
Public Class Madre

    Private Sub ColorChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TopLeftColor.ColorChanged, BottomRightColor.ColorChanged
        Me.Refresh()
    End Sub

    Protected Overrides Sub OnPaintBackground(ByVal e As PaintEventArgs)
        Dim gradient As Brush
        Try
            ' An empty client area, as when minimized, makes the brush constructor throw; the
            ' background is then left unpainted.
            gradient = New Drawing2D.LinearGradientBrush(Me.ClientRectangle, TopLeftColor.Color, BottomRightColor.Color, Drawing2D.LinearGradientMode.ForwardDiagonal)
            e.Graphics.FillRectangle(gradient, Me.ClientRectangle)
        Catch
        Finally
            If Not gradient Is Nothing Then gradient.Dispose()
        End Try
    End Sub

    Private Sub _Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        Me.Refresh()
    End Sub

    'La ruta del Archivo de Configuracion, junto al programa
    Private Function ArchivoXml() As String
        Return Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly.Location) & "\" & "ElriVo.xml"
    End Function

    Private Sub Configuraciones()
        Dim XmlDoc As New XmlDocument
        XmlDoc.Load(ArchivoXml())
        For Each ElemNode As XmlNode In XmlDoc.Item("configuration").Item("Usuario")
            If ElemNode.Name = "add" Then
                Dim valor As String = ElemNode.Attributes.GetNamedItem("value").Value
                Select Case ElemNode.Attributes.GetNamedItem("key").Value
                    Case Me.Name
                        If valor = "1" Then Me.WindowState = FormWindowState.Maximized Else Me.WindowState = FormWindowState.Normal
                    Case Me.Name & "Color1"
                        TopLeftColor.Color = Color.FromName(valor)
                    Case Me.Name & "Color2"
                        BottomRightColor.Color = Color.FromName(valor)
                End Select
            End If
        Next
    End Sub

    ''' <summary>
    ''' Only the keys already in the file are updated, then the file is saved over.
    ''' </summary>
    Private Sub _Closing(ByVal sender As Object, ByVal e As CancelEventArgs) Handles MyBase.Closing
        Dim XmlDoc As New XmlDocument
        XmlDoc.Load(ArchivoXml())
        For Each ElemNode As XmlNode In XmlDoc.Item("configuration").Item("Usuario")
            If ElemNode.Name = "add" Then
                Dim valor As XmlNode = ElemNode.Attributes.GetNamedItem("value")
                Select Case ElemNode.Attributes.GetNamedItem("key").Value
                    Case Me.Name
                        If Me.WindowState = FormWindowState.Maximized Then valor.Value = "1" Else valor.Value = "0"
                    Case Me.Name & "Color1"
                        valor.Value = TopLeftColor.Color.Name
                    Case Me.Name & "Color2"
                        valor.Value = BottomRightColor.Color.Name
                End Select
            End If
        Next
        XmlDoc.Save(ArchivoXml())
    End Sub

    Private Sub Salir(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles MyBase.KeyPress
        ' 27 is Escape.
        If Asc(e.KeyChar) = 27 Then Me.Close()
    End Sub

    Protected Sub Mensaje(ByVal mensaje_desplegar As String)
        ' "0" means there is nothing to show.
        If mensaje_desplegar <> "0" Then
            WinPopup1.WinPopupTitulo = "ElriVo"
            WinPopup1.WinPopupMensaje = mensaje_desplegar
            WinPopup1.WinPopupAutoHide = True
            WinPopup1.WinPopupGosthSpeed = 25
            WinPopup1.WinPopupAutoShow = True
            WinPopup1.WinPopupGosth = True
        End If
    End Sub

    ''' <summary>Pregunta con frmMensaje; True si el usuario respondió que sí.</summary>
    Protected Function Confirmar(ByVal pregunta As String) As Boolean
        Dim frm As New frmMensaje
        frm.lblMensaje.Text = pregunta
        frm.ShowDialog()
        Confirmar = frm.DialogResult = DialogResult.Yes
        frm.Dispose()
    End Function

    Private Sub _Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Call Principal.AsignarEventos(Me)
        Call Configuraciones()
    End Sub

End Class
End Namespace
