''' <summary>
''' Exposes one TerrainPreProSelection reference as TerrainMethodForm, backed by a Shared field; it
''' stays Nothing until assigned, and each later assignment replaces the stored instance.
''' </summary>
Public Class HMSTerrainPreproSelectionForms
    ''' <summary>
    ''' stores instance of TerrainPreProForm
    ''' </summary>
    Public Shared Property TerrainMethodForm() As TerrainPreProSelection
        Get
            Return m_TerrainMethodForm
        End Get
        Set(ByVal Value As TerrainPreProSelection)
            m_TerrainMethodForm = Value
        End Set
    End Property
    Private Shared m_TerrainMethodForm As TerrainPreProSelection
End Class
