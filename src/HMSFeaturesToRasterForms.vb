''' <summary>
''' Exposes one frmFeaturesToRaster reference through the FeaturesSelection property, backed by a
''' Shared field; it stays Nothing until assigned, and later assignments replace the stored
''' instance.
''' </summary>
Public Class HMSFeaturesToRasterForms
    ''' <summary>
    '''  stores instance of frmFeaturesToRaster
    ''' </summary>
    Public Shared Property FeaturesSelection() As frmFeaturesToRaster
        Get
            Return m_FeaturesToRasterForm
        End Get
        Set(ByVal Value As frmFeaturesToRaster)
            m_FeaturesToRasterForm = Value
        End Set
    End Property
    Private Shared m_FeaturesToRasterForm As frmFeaturesToRaster
End Class
