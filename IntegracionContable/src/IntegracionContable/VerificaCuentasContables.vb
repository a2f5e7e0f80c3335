' Form with Yes and Cancel buttons, painted with a diagonal gradient background, that keeps its
' look between runs. On Load, Configuraciones reads ElriVo.xml from the assembly folder to restore
' the window state and the two gradient colors. On Closing the same file is reloaded, the current
' state and the color names recorded by ColorChanged are written into the matching keys, and the
' file is saved. Any color change or resize forces Refresh, and OnPaintBackground redraws the
' gradient from the two color controls. MakeTableDetalle and MakeStyleDetalle build a two-column
' string table and a read-only grid style linked to it by the table name dtDetalle.
Imports System.Xml 'Libreria para Archivos XML
Imports System.ComponentModel
Namespace IntegracionContable
Public Class VerificaCuentasContables

    Dim dtDetalle As DataTable
    Dim newRow1 As DataRow
    Dim i As Integer

    ''' <summary>
    ''' Color names captured on each color change and written back to ElriVo.xml by _Closing.
    ''' </summary>
    Dim Color1, Color2 As String
    ''' <summary>
    ''' Column names the grid style binds to; they must be set before MakeStyleDetalle runs.
    ''' </summary>
    Dim TextoColumna1, TextoColumna2 As String

    Private Sub ColorChanged(ByVal sender As Object, ByVal e As EventArgs) _
        Handles BottomRightColor.ColorChanged, TopLeftColor.ColorChanged
        ' The gradient covers the whole form, so a full repaint is forced before the new names are
        ' recorded.
        Me.Refresh()
        Color1 = TopLeftColor.Color.Name.ToString
        Color2 = BottomRightColor.Color.Name.ToString
    End Sub

    Protected Overrides Sub OnPaintBackground(ByVal e As PaintEventArgs)

        Dim oBrush As Drawing.Brush = Nothing
        Try
            ' ForwardDiagonal runs from the top-left color to the bottom-right color. An empty
            ' client rectangle, as when the form is minimized, makes this constructor throw, and
            ' the empty Catch then skips painting.
            oBrush = New System.Drawing.Drawing2D.LinearGradientBrush(Me.ClientRectangle, _
             TopLeftColor.Color, BottomRightColor.Color, Drawing.Drawing2D.LinearGradientMode.ForwardDiagonal)
            e.Graphics.FillRectangle(oBrush, Me.ClientRectangle)
        Catch
        Finally
            ' Disposing in Finally releases the GDI+ brush even when construction or the fill
            ' fails.
            If Not oBrush Is Nothing Then oBrush.Dispose()
        End Try
    End Sub
    Private Sub _Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        ' The gradient is stretched over the current client size, so every resize needs a full
        ' repaint rather than painting only the newly exposed area.
        Me.Refresh()
    End Sub
    ''' <summary>
    ''' Reads ElriVo.xml from the assembly folder; Load throws if the file is missing. Every "add"
    ''' element under configuration/Usuario must carry key and value attributes.
    ''' </summary>
    Private Sub Configuraciones()
        Dim Archiv As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
        Dim aPath As String = Archiv.Location
        Dim Direct As String = aPath
        Direct = System.IO.Path.GetDirectoryName(aPath)
        ' The path is built beside the running assembly, so _Closing rewrites the same file that
        ' is read here.
        Dim fXml As New IO.FileInfo(Direct & "\ElriVo.xml") 'Ruta Archivo XML
        Dim xmlDoc As New XmlDocument                    'Crea Archivo XML
        xmlDoc.Load(fXml.FullName)

        'recorre elemento por elemento
        Dim xmlNode As XmlNode

        ' Only the direct children of Usuario are scanned, and keys not matched below are ignored.
        For Each xmlNode In xmlDoc("configuration")("Usuario")
            'Evalua todos los elementos diferentes al configSections
            If xmlNode.Name = "add" Then
                If xmlNode.Attributes.GetNamedItem("key").Value = "frmMensaje" Then
                    ' Only the exact string "1" maximizes the form; any other value, for example
                    ' "0" or "yes", gives Normal.
                    If xmlNode.Attributes.GetNamedItem("value").Value = "1" Then
                        Me.WindowState = FormWindowState.Maximized
                    Else
                        Me.WindowState = FormWindowState.Normal
                    End If
                End If
                If xmlNode.Attributes.GetNamedItem("key").Value = "frmMensajeColor1" Then
                    ' Color.FromName expects a known color name such as "SteelBlue"; an
                    ' unrecognized name yields a color whose ARGB components are all zero.
                    TopLeftColor.Color = Drawing.Color.FromName(xmlNode.Attributes.GetNamedItem("value").Value.ToString)
                End If
                If xmlNode.Attributes.GetNamedItem("key").Value = "frmMensajeColor2" Then
                    BottomRightColor.Color = Drawing.Color.FromName(xmlNode.Attributes.GetNamedItem("value").Value.ToString)
                End If
            End If
        Next

    End Sub
    Private Sub _Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        'Guarda los colores y el estado de la ventana
        Dim Archiv As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
        Dim aPath As String = Archiv.Location
        Dim Direct As String = aPath
        Direct = System.IO.Path.GetDirectoryName(aPath)
        Dim fXml As New IO.FileInfo(Direct & "\ElriVo.xml") 'Ruta Archivo XML
        Dim xmlDoc As New XmlDocument                    'Crea Archivo XML
        xmlDoc.Load(fXml.FullName)

        'recorre elemento por elemento
        Dim xmlNode As XmlNode

        ' Only existing add elements are updated, so a key absent from the file is not created and
        ' its value is not saved.
        For Each xmlNode In xmlDoc("configuration")("Usuario")
            'Evalua todos los elementos diferentes al configSections
            If xmlNode.Name = "add" Then
                If xmlNode.Attributes.GetNamedItem("key").Value = "frmMensaje" Then
                    If Me.WindowState = FormWindowState.Maximized Then
                        xmlNode.Attributes.GetNamedItem("value").Value = "1"
                    Else
                        xmlNode.Attributes.GetNamedItem("value").Value = "0"
                    End If
                End If
                If xmlNode.Attributes.GetNamedItem("key").Value = "frmMensajeColor1" Then
                    xmlNode.Attributes.GetNamedItem("value").Value = Color1
                End If
                If xmlNode.Attributes.GetNamedItem("key").Value = "frmMensajeColor2" Then
                    xmlNode.Attributes.GetNamedItem("value").Value = Color2
                End If
            End If
        Next
        ' Save rewrites the whole file in place, so the next Load reads the settings from this
        ' close.
        xmlDoc.Save(fXml.FullName)
    End Sub
    Private Sub _Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Responsable de cargar los colores y lo demas
        Principal.AsignarEventos(Me)
        ' This runs before the form is first shown, so the restored window state and colors apply
        ' on first display.
        Configuraciones()
        ' With these values, either button closes a modally shown form and returns Yes or Cancel
        ' to the caller of ShowDialog.
        Me.cmdSi.DialogResult = Windows.Forms.DialogResult.Yes
        Me.cmdNo.DialogResult = Windows.Forms.DialogResult.Cancel
    End Sub
    Private Sub MakeTableDetalle()
        ' The table name must stay "dtDetalle", because the style in MakeStyleDetalle matches the
        ' grid's table by this name.
        dtDetalle = New DataTable("dtDetalle")
        dtDetalle.Clear()
        Dim myDataColumn As DataColumn
        myDataColumn = New DataColumn("LIN", GetType(System.Int64))
        Dim myDataColumnFx As DataColumn
        myDataColumnFx = New DataColumn("COLUMNA1", GetType(System.String))
        Dim myDataColumnTasa As DataColumn
        myDataColumnTasa = New DataColumn("COLUMNA2", GetType(System.String))
        dtDetalle.Columns.Add(myDataColumnFx)
        dtDetalle.Columns.Add(myDataColumnTasa)
    End Sub
    Private Sub MakeStyleDetalle()
        'Se crea el estilo de una tabla del grid
        Dim TS4 As New DataGridTableStyle
        ' A DataGrid applies a table style only to a table whose name equals MappingName.
        TS4.MappingName = "dtDetalle"
        TS4.AlternatingBackColor = System.Drawing.Color.LightGray 'color repetido
        TS4.AllowSorting = False 'No permite ordenarse por click 
        TS4.ReadOnly = True
        'Asignacion de Columnas del grid-----------------------------------------
        Dim TextoColumna As DataGridTextBoxColumn
        Dim TextoColumna3 As DataGridTextBoxColumn
        TextoColumna = New DataGridTextBoxColumn
        ' If this is Nothing or names no column of the bound table, for example anything other
        ' than "COLUMNA1", the column style matches nothing and the column is left out.
        TextoColumna.MappingName = Me.TextoColumna1
        TextoColumna.HeaderText = "COLUMNA1"
        TextoColumna.Width = 100
        TS4.GridColumnStyles.Add(TextoColumna)
        TextoColumna3 = New DataGridTextBoxColumn
        TextoColumna3.MappingName = Me.TextoColumna2
        TextoColumna3.HeaderText = "COLUMNA2"
        TextoColumna3.Width = 100
        TS4.GridColumnStyles.Add(TextoColumna3)
        'Color para la selección de una linea del grid
        TS4.SelectionBackColor = System.Drawing.Color.SteelBlue
        'Bloquea el grid
        dgDetalle.ReadOnly = True
        ' A grid cannot hold two styles with the same MappingName, so clearing first lets this
        ' method run more than once without an ArgumentException.
        dgDetalle.TableStyles.Clear()
        'Se agrega el estilo al grid
        dgDetalle.TableStyles.Add(TS4)
    End Sub
End Class
End Namespace
