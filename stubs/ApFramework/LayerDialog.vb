' Part of the stand-in for the Ap framework library (ApFramework9): the layer dialog that
' ApProgWorkMgr.GetApLayersByCollection shows. One row per requested layer: an input gets a
' ComboBox of the map's layers, an output a TextBox with the name of the dataset to create; each
' box is named after the layer's tag. Buttons OK, Cancel and Help.
Imports System.Drawing
Imports System.Windows.Forms

Namespace ApFramework9

    ''' <summary>A layer or table of the map offered in the dialog.</summary>
    Friend Class LayerChoice
        Friend ReadOnly Name As String
        Friend ReadOnly Item As Object

        Friend Sub New(ByVal name As String, ByVal item As Object)
            Me.Name = name
            Me.Item = item
        End Sub

        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class

    Friend Class LayerDialog
        Inherits Form

        ''' <summary>The text shown for "no layer".</summary>
        Friend Const NoLayer As String = "<None>"

        Private Const RowHeight As Integer = 30
        Private Const ButtonsHeight As Integer = 36

        Private ReadOnly m_table As TableLayoutPanel
        Private ReadOnly m_choices As New Dictionary(Of ApLayer, ComboBox)
        Private ReadOnly m_names As New Dictionary(Of ApLayer, TextBox)
        Private ReadOnly m_helpFile As String
        Private ReadOnly m_helpTopic As String

        Friend Sub New(ByVal title As String, ByVal helpFile As String, ByVal helpTopic As String)
            m_helpFile = helpFile
            m_helpTopic = helpTopic

            Me.Text = If(title, "")
            Me.FormBorderStyle = FormBorderStyle.FixedDialog
            Me.MaximizeBox = False
            Me.MinimizeBox = False
            Me.ShowInTaskbar = False
            Me.StartPosition = FormStartPosition.CenterScreen
            Me.Padding = New Padding(8)

            m_table = New TableLayoutPanel
            m_table.Name = "Layers"
            m_table.ColumnCount = 2
            m_table.Dock = DockStyle.Fill
            m_table.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 40))
            m_table.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 60))

            Dim okButton As Button = MakeButton("OK", DialogResult.OK)
            Dim cancelButton As Button = MakeButton("Cancel", DialogResult.Cancel)
            Dim helpButton As Button = MakeButton("Help", DialogResult.None)
            AddHandler helpButton.Click, AddressOf OnHelp

            Dim buttons As New FlowLayoutPanel
            buttons.Name = "Buttons"
            buttons.FlowDirection = FlowDirection.RightToLeft
            buttons.Height = ButtonsHeight
            buttons.Dock = DockStyle.Bottom
            buttons.Controls.Add(helpButton)
            buttons.Controls.Add(cancelButton)
            buttons.Controls.Add(okButton)

            Me.Controls.Add(m_table)
            Me.Controls.Add(buttons)
            Me.AcceptButton = okButton
            Me.CancelButton = cancelButton
        End Sub

        Private Shared Function MakeButton(ByVal name As String, ByVal result As DialogResult) As Button
            Dim b As New Button
            b.Name = name
            b.Text = name
            b.DialogResult = result
            Return b
        End Function

        ''' <summary>Adds the row of an input: the layers offered, and the one preselected (or Nothing).</summary>
        Friend Sub AddInput(ByVal layer As ApLayer, ByVal choices As List(Of LayerChoice), ByVal selected As LayerChoice)
            Dim box As New ComboBox
            box.Name = layer.TagName
            box.DropDownStyle = ComboBoxStyle.DropDownList
            box.Dock = DockStyle.Fill
            box.Items.Add(New LayerChoice(NoLayer, Nothing))
            For Each choice As LayerChoice In choices
                box.Items.Add(choice)
            Next
            box.SelectedIndex = If(selected Is Nothing, 0, box.Items.IndexOf(selected))
            AddRow(layer.TagName, box)
            m_choices(layer) = box
        End Sub

        ''' <summary>Adds the row of an output: the name of the dataset to create.</summary>
        Friend Sub AddOutput(ByVal layer As ApLayer, ByVal defaultName As String)
            Dim box As New TextBox
            box.Name = layer.TagName
            box.Text = defaultName
            box.Dock = DockStyle.Fill
            AddRow(layer.TagName & " (new)", box)
            m_names(layer) = box
        End Sub

        Private Sub AddRow(ByVal caption As String, ByVal box As Control)
            Dim label As New Label
            label.Text = caption
            label.AutoSize = True
            label.Anchor = AnchorStyles.Left
            m_table.RowCount += 1
            m_table.RowStyles.Add(New RowStyle(SizeType.Absolute, RowHeight))
            m_table.Controls.Add(label, 0, m_table.RowCount - 1)
            m_table.Controls.Add(box, 1, m_table.RowCount - 1)
            Me.ClientSize = New Size(460, m_table.RowCount * RowHeight + ButtonsHeight + 24)
        End Sub

        ''' <summary>The layer or table chosen for an input (Nothing for none).</summary>
        Friend Function ChosenItem(ByVal layer As ApLayer) As Object
            Dim box As ComboBox = Nothing
            If Not m_choices.TryGetValue(layer, box) Then Return Nothing
            Dim choice As LayerChoice = TryCast(box.SelectedItem, LayerChoice)
            If choice Is Nothing Then Return Nothing
            Return choice.Item
        End Function

        ''' <summary>The name given to an output.</summary>
        Friend Function ChosenName(ByVal layer As ApLayer) As String
            Dim box As TextBox = Nothing
            If Not m_names.TryGetValue(layer, box) Then Return ""
            Return box.Text.Trim()
        End Function

        Private Sub OnHelp(ByVal sender As Object, ByVal e As EventArgs)
            Dim utils As New ApUtilsGen
            utils.OpenHelpFile(esriHelpContentEnum.hcHTML, m_helpFile, m_helpTopic)
        End Sub
    End Class

End Namespace
