' Part of the stand-in for the Ap framework library (ApFramework9): the window that ShowMsgBox and
' OpenHelpFile show, a read-only text box with a Close button.
Imports System.Drawing
Imports System.Windows.Forms

Namespace ApFramework9

    Friend Class TextWindow
        Inherits Form

        Friend Sub New(ByVal title As String, ByVal text As String, ByVal scrollTo As Integer)
            Me.Text = If(title, "")
            Me.Size = New Size(640, 480)
            Me.StartPosition = FormStartPosition.CenterScreen
            Me.ShowInTaskbar = False

            Dim box As New TextBox
            box.Name = "Text"
            box.Multiline = True
            box.ReadOnly = True
            box.ScrollBars = ScrollBars.Both
            box.WordWrap = True
            box.Dock = DockStyle.Fill
            box.Text = If(text, "")

            Dim closeButton As New Button
            closeButton.Name = "Close"
            closeButton.Text = "Close"
            closeButton.DialogResult = DialogResult.OK
            closeButton.Dock = DockStyle.Bottom
            AddHandler closeButton.Click, Sub() Me.Close()

            Me.Controls.Add(box)
            Me.Controls.Add(closeButton)
            Me.AcceptButton = closeButton
            Me.CancelButton = closeButton

            Dim position As Integer = Math.Max(0, Math.Min(scrollTo, box.Text.Length))
            AddHandler Me.Shown, Sub()
                                     box.SelectionStart = position
                                     box.SelectionLength = 0
                                     box.ScrollToCaret()
                                 End Sub
        End Sub
    End Class

End Namespace
