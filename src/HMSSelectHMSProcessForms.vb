''' <summary>
''' Holds one SelectHMSProcess reference in a Shared field; it reads as Nothing until assigned, and
''' each set overwrites it.
''' </summary>
Public Class HMSSelectHMSProcessForms
    Public Shared Property SelectHMSProcessForm() As SelectHMSProcess
        Get
            Return m_selectHMSProcess
        End Get
        Set(ByVal value As SelectHMSProcess)
            m_selectHMSProcess = value
        End Set
    End Property
    Private Shared m_selectHMSProcess As SelectHMSProcess
End Class
