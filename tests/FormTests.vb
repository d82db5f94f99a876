Imports System.Reflection
Imports System.Windows.Forms
Imports ESRI.ArcGIS.Geodatabase
Imports Example
Imports QuareVik

''' <summary>
''' Every form of the extension opens, as its callers make it: OK leaves a dialog in its holder
''' with its OK flag set; Cancel clears the holder or the flag. The River Profile window's control
''' is handed to the example's list of dockable windows.
''' </summary>
Public Class FormTests

    <Fact>
    Public Sub EveryFormOpensAndClosesWithItsOKAndCancel()
        Dim host As New Host
        Dim domain As New CodedValueDomain
        domain.AddCode(1, "English")
        Dim choices As New Hashtable From {{"Design", "model"}}
        Dim made As New Dictionary(Of Type, Func(Of Form)) From {
            {GetType(HMSUnitSelection), Function() New HMSUnitSelection(domain)},
            {GetType(SelectHMSProcess), Function() New SelectHMSProcess(domain, domain, domain, domain)},
            {GetType(ModClarkMethod), Function() New ModClarkMethod(Nothing)},
            {GetType(StreamThreshold), Function() New StreamThreshold(Nothing, 500, 30)},
            {GetType(DssFileSelection), Function() New DssFileSelection("")},
            {GetType(ProjectPoints), Function() New ProjectPoints(True)},
            {GetType(SelectLookupParam), Function() New SelectLookupParam(choices)},
            {GetType(GageSelection), Function() New GageSelection(choices)},
            {GetType(AsciiToDSSForm), Function() New AsciiToDSSForm("in.asc", "out.dss")},
            {GetType(TerrainPreProSelection), Function() New TerrainPreProSelection With {.m_hash = choices}}}
        ' The holder classes HMS...Forms: one shared property each, typed with its form.
        Dim types = GetType(HMSConfig).Assembly.GetTypes()
        Dim holders = types.Where(Function(t) t.Name Like "HMS*Forms").Select(Function(t) t.GetProperties().Single()).ToList()
        Assert.Equal(types.Where(Function(t) GetType(Form).IsAssignableFrom(t)).Select(Function(t) t.Name).OrderBy(Function(n) n),
                     holders.Select(Function(p) p.PropertyType.Name).OrderBy(Function(n) n))
        For Each holder In holders
            Dim make As Func(Of Form) = If(made.ContainsKey(holder.PropertyType), made(holder.PropertyType), Function() CType(Activator.CreateInstance(holder.PropertyType), Form))
            Dim form = make()
            holder.SetValue(Nothing, form)
            Dim hasButtons = Dialogs.Find(Of Button)(form, Function(b) b.Text = "Cancel") IsNot Nothing
            Assert.Equal({form.Text}, Shown(form, If(hasButtons, Dialogs.Click("Cancel"), Sub(f) f.Close())))
            If Not hasButtons Then Continue For
            Assert.True(holder.GetValue(Nothing) Is Nothing OrElse Confirmed(form) = False, form.Name & " Cancel")
            form = make()
            holder.SetValue(Nothing, form)
            Shown(form, Sub(f)
                            For Each box In {"txtDSSFile", "txtCells"}
                                Dim t = Dialogs.Find(Of TextBox)(f, Function(c) c.Name = box)
                                If t IsNot Nothing Then t.Text = "5"
                            Next
                            Dialogs.Click("OK")(f)
                        End Sub)
            Assert.Same(form, holder.GetValue(Nothing))
            Assert.NotEqual(False, Confirmed(form))
        Next
        Dim window = host.DockableWindows().OfType(Of RiverProfileWin)().Single()
        Assert.IsType(Of frmProfileWin)(window.UserData)
        Assert.Same(window.UserData, Control.FromHandle(New IntPtr(window.ChildHWND)))
    End Sub

    ''' <summary>The titles of the dialogs shown while the form is open, answered by answer.</summary>
    Private Shared Function Shown(ByVal form As Form, ByVal answer As Action(Of Form)) As List(Of String)
        Using dialogs As New Dialogs(answer)
            form.ShowDialog()
            Return dialogs.Messages
        End Using
    End Function

    ''' <summary>The form's OK flag (bOK, m_bOK, or not bCancelled); Nothing when it has none.</summary>
    Private Shared Function Confirmed(ByVal form As Form) As Boolean?
        Dim flags = BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase
        Dim field = If(form.GetType().GetField("bOK", flags), form.GetType().GetField("m_bOK", flags))
        If field IsNot Nothing Then Return CBool(field.GetValue(form))
        field = form.GetType().GetField("bCancelled", flags)
        If field IsNot Nothing Then Return Not CBool(field.GetValue(form))
        Return Nothing
    End Function

End Class
