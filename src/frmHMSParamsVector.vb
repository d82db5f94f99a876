' Presents a dialog for choosing a parameter polygon layer and one of its numeric fields, plus a
' subbasin layer and an intersect layer, all taken from the polygon feature layers of m_map. m_map
' must be set before the form loads, because Load fills the three layer combos from it. Choosing a
' parameter layer refills the field combo. OK sets m_bOK and only hides the form so the caller can
' still read its selections, while Cancel or a user close clears the shared
' HMSParamsVectorForms.ParamsVectorForm reference.
Option Explicit On

Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geometry

Public Class frmHMSParamsVector
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Stays False unless OK is pressed; the caller checks it after the form is hidden.
    ''' </summary>
    Public m_bOK As Boolean ' Did the user select OK or Cancel
    Public m_map As ESRI.ArcGIS.Carto.IMap

    ''' <summary>
    ''' Appended to the application path and help file name to open this topic inside the help file.
    ''' </summary>
    Private m_helptopic As String = "::/BrinoDor4.2.htm#Subbasin_Parameters_from_Features"

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        m_bOK = True
        Me.Hide()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        HMSParamsVectorForms.ParamsVectorForm = Nothing
        Me.Close()
    End Sub

    Private Sub btnHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnHelp.Click
        Dim utils As ApFramework9.ApUtilsGen = ApConfig.apProgMgr.pUtils
        utils.OpenHelpFile(0, ApConfigBasic.getAppPath() + ApConfig.helpFileName + m_helptopic, "")
    End Sub

    Private Sub frmHMSParamsVector_FormClosing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' OK hides the form; under Mono that closes a modal form too, already hidden, so only a
        ' visible form is closed by the user.
        If e.CloseReason = CloseReason.UserClosing AndAlso Me.Visible Then
            HMSParamsVectorForms.ParamsVectorForm = Nothing
        End If
    End Sub

    Private Sub frmHMSParamsVector_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ' Filling cboParamLayer first selects its first entry, which raises
            ' SelectedIndexChanged and fills the field combo before the other two combos are
            ' filled.
            AddPolyLayersToCombo(Me.cboParamLayer)
            AddPolyLayersToCombo(Me.cboSubbasin)
            AddPolyLayersToCombo(Me.cboIntersectLayer)
        Catch ex As Exception

        End Try
    End Sub


    Private Sub AddPolyLayersToCombo(ByVal cbo As ComboBox)
        Dim FC As IFeatureClass
        Dim flyr As IFeatureLayer
        Dim lyr As ILayer

        Try
            'Set up a combo box with a list of available polygon layers.
            For i As Integer = 0 To m_map.LayerCount() - 1
                lyr = m_map.Layer(i)
                If TypeOf lyr Is IFeatureLayer Then
                    flyr = lyr
                    ' A layer whose data source is broken has no feature class and is not listed.
                    If flyr.FeatureClass IsNot Nothing AndAlso flyr.FeatureClass.ShapeType = esriGeometryType.esriGeometryPolygon Then
                        FC = flyr.FeatureClass
                        cbo.Items.Add(FC.AliasName)
                    End If
                End If
            Next

            ' With no polygon layers the combo is empty and setting index 0 throws; the catch then
            ' leaves it with no selection.
            cbo.SelectedIndex = 0
        Catch ex As Exception

        End Try

    End Sub

    Private Sub cboParamLayer_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboParamLayer.SelectedIndexChanged
        Try
            Dim fLayer As IFeatureLayer, pFC As IFeatureClass
            Dim fld As IField

            cboParamField.Items.Clear()

            ' Any failure from here on, such as no matching layer, is swallowed and leaves the
            ' field combo cleared.
            fLayer = HMSConfig.ReturnFeatureLayerByDatabaseName(m_map, cboParamLayer.Text)
            pFC = fLayer.FeatureClass

            For f As Integer = 0 To pFC.Fields.FieldCount() - 1
                fld = pFC.Fields.Field(f)
                ' Field types ordered before string in esriFieldType are the numeric ones (small
                ' integer, integer, single, double), so only those are offered.
                If fld.Type < esriFieldType.esriFieldTypeString Then
                    If fld.Editable Then
                        If fld.Name <> pFC.ShapeFieldName Then
                            cboParamField.Items.Add(fld.Name)
                        End If
                    End If
                End If
            Next
        Catch ex As Exception

        End Try

    End Sub
End Class
