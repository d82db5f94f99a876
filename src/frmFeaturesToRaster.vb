''' <summary>
''' The form of the Features to Raster command, which is not part of this program. Only its
''' type is used here, by the holder HMSFeaturesToRasterForms, so it is a plain empty form.
''' </summary>
Public Class frmFeaturesToRaster
    Inherits System.Windows.Forms.Form
End Class
