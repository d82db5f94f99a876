''' <summary>
''' Fixed, topmost form with one label used to display a message.
''' </summary>
Public Class DisplayBoard

    Public Sub New()
        'This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub

    Private Sub DisplayBoard_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub
End Class
