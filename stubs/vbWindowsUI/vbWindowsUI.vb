' Stand-in for the vbWindowsUI control toolkit: plain WinForms controls with a flat look under the
' short class names the program's styling code matches on (GetType().Name).

''' <summary>Stand-in: a CheckBox drawn flat.</summary>
Public Class FlatCheckBox
    Inherits CheckBox

    Public Sub New()
        FlatStyle = FlatStyle.Flat
    End Sub
End Class

''' <summary>Stand-in: a ComboBox drawn flat.</summary>
Public Class FlatComboBox
    Inherits ComboBox

    Public Sub New()
        FlatStyle = FlatStyle.Flat
    End Sub

    ''' <summary>Like the original control, it takes a DataSet with "Table.Column" members: it binds to that table.</summary>
    Public Shadows Property DisplayMember() As String
        Get
            Return MyBase.DisplayMember
        End Get
        Set(ByVal value As String)
            MyBase.DisplayMember = Columna(value)
        End Set
    End Property

    Public Shadows Property ValueMember() As String
        Get
            Return MyBase.ValueMember
        End Get
        Set(ByVal value As String)
            MyBase.ValueMember = Columna(value)
        End Set
    End Property

    Private Function Columna(ByVal miembro As String) As String
        Dim punto As Integer = miembro.IndexOf("."c)
        If punto < 0 Then Return miembro
        Dim tabla As String = miembro.Substring(0, punto)
        If TypeOf DataSource Is System.Data.DataSet Then DataSource = CType(DataSource, System.Data.DataSet).Tables(tabla)
        If TypeOf DataSource Is System.Data.DataTable AndAlso CType(DataSource, System.Data.DataTable).TableName = tabla Then Return miembro.Substring(punto + 1)
        Return miembro
    End Function
End Class

''' <summary>Stand-in for the menu-painting component: it joins the form's components and paints nothing.</summary>
Public Class VSNetMenuProvider
    Inherits System.ComponentModel.Component

    Public Sub New(ByVal container As System.ComponentModel.IContainer)
        If container IsNot Nothing Then container.Add(Me)
    End Sub
End Class
