''' <summary>
''' The control the River Profile dockable window hosts: the drawing area for the elevation
''' profile of a river. Nothing in this program draws on it (RiverProfileWin.OnSelectionChanged
''' is empty; the tool that fills it is not part of this program).
''' </summary>
Public Class frmProfileWin
    Inherits System.Windows.Forms.UserControl

    Public Sub New()
        MyBase.New()
        Me.Name = "frmProfileWin"
        Me.BackColor = System.Drawing.Color.White
        Me.Size = New System.Drawing.Size(300, 200)
    End Sub
End Class
