Imports System.Windows.Forms
Imports Example

''' <summary>The example as a person starts it: its main window run by Application.Run, commands clicked from its menus.</summary>
Public Class ExampleTests

    ''' <summary>
    ''' Searches depth-first in menu order: an item's own caption is tested before the items of its
    ''' drop-down, so the first match wins. Captions are compared exactly, so any "&amp;" must be
    ''' part of the caption passed in. Returns Nothing when no item at any depth matches.
    ''' </summary>
    Private Shared Function MenuItem(ByVal items As IEnumerable, ByVal caption As String) As ToolStripItem
        For Each item As ToolStripItem In items
            If item.Text = caption Then Return item
            If TypeOf item Is ToolStripDropDownItem Then
                Dim inner = MenuItem(CType(item, ToolStripDropDownItem).DropDownItems, caption)
                If inner IsNot Nothing Then Return inner
            End If
        Next
        Return Nothing
    End Function

    <Fact>
    Public Sub TheMainWindowTakesInputAgainAfterAFormThatHidesItselfOnOK()
        Dim host As New Host
        Dim folder = NewFolder()
        Dim subbasins = AddLayer(host, folder, "Subbasin", "HydroID:Integer", {Square(0, 0), 1})
        AddLayer(host, folder, "River", "HydroID:Integer", {"LINESTRING(0 0, 5 5)", 3})
        Dim main As New MainForm(host)
        ' Mono keeps whether a window takes input in its own window record.
        Dim isEnabled = GetType(Form).Assembly.GetType("System.Windows.Forms.XplatUI").GetMethod("IsEnabled", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
        Dim takesInput As Boolean
        Dim failure As Exception = Nothing
        Dim start As New Timer With {.Interval = 100}
        ' The command runs from a tick inside Application.Run so that the main window is shown and
        ' a message loop pumps the Dialogs timer and its BeginInvoke answers. The timer is stopped
        ' first so the body runs only once.
        AddHandler start.Tick, Sub()
                                   start.Stop()
                                   Try
                                       ' Answers go out in the order the dialogs open: the first
                                       ' gets OK, and the second has SCS chosen in cboLoss before
                                       ' OK.
                                       Using New Dialogs(Dialogs.Click("OK"),
                                                         Sub(f)
                                                             Dialogs.Find(Of ComboBox)(f, Function(c) c.Name = "cboLoss").SelectedItem = "SCS"
                                                             Dialogs.Click("OK")(f)
                                                         End Sub)
                                           MenuItem(main.Controls.OfType(Of ToolStrip).SelectMany(Function(s) s.Items.Cast(Of ToolStripItem)), "Select HMS Processes").PerformClick()
                                       End Using
                                       takesInput = main.Enabled AndAlso CBool(isEnabled.Invoke(Nothing, {main.Handle}))
                                   Catch ex As Exception
                                       ' The exception is kept and rethrown after Application.Run
                                       ' returns, because one escaping the tick would not reach
                                       ' the test. ExitThread below runs in either case, so Run
                                       ' returns.
                                       failure = ex
                                   End Try
                                   Application.ExitThread()
                               End Sub
        start.Start()
        Application.Run(main)
        If failure IsNot Nothing Then Throw failure
        Assert.Equal({"2"}, Values(subbasins, "LossMet"))
        Assert.True(takesInput)
    End Sub

End Class
