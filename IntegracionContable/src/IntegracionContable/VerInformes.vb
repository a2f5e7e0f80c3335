Namespace IntegracionContable
Public Class VerInformes
    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' Backing field, set only through the write-only DataSetInforme property, so code outside the
    ''' form can assign the dataset but never read it back.
    ''' </summary>
    Dim mvarDataSetInforme As DataSet
    Dim NombreDelInforme As String

    Friend WriteOnly Property DataSetInforme() As DataSet
        Set(ByVal Value As DataSet)
            mvarDataSetInforme = Value
        End Set
    End Property
    ''' <summary>
    ''' Write-only like DataSetInforme; the value lands in NombreDelInforme.
    ''' </summary>
    Friend WriteOnly Property NombreInforme() As String
        Set(ByVal Value As String)
            NombreDelInforme = Value
        End Set
    End Property

    Private Sub VerInformes_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' KeyPreview is set, so Escape reaches the form even while the report viewer has focus.
        AddHandler Me.KeyPress, AddressOf Salir
    End Sub

    ''' <summary>
    ''' Asc yields the character's code, which fits in a Short, so the CShort conversion cannot
    ''' overflow.
    ''' </summary>
    Private Sub TextBox1_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)
        Dim code As Short
        code = CShort(Asc(e.KeyChar))
        If code = 27 Then Me.Close()
    End Sub
    ''' <summary>
    ''' Attached to the form's KeyPress in the Load handler, so it runs for every key press the form
    ''' receives.
    ''' </summary>
    Private Sub Salir(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)
        Dim code As Short
        code = CShort(Asc(e.KeyChar))
        ' Character code 27 is Escape.
        If code = 27 Then Me.Close()
    End Sub
End Class
End Namespace
