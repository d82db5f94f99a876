''' <summary>
''' Keeps one frmHMSParamsVector reference in a Shared field; the getter assigns the field to the
''' property name, returning the stored instance, which is Nothing until assigned.
''' </summary>
Public Class HMSParamsVectorForms
    ''' <summary>
    ''' stores instance of ParamsVectorForms
    ''' </summary>
    Public Shared Property ParamsVectorForm() As frmHMSParamsVector
        Get
            ParamsVectorForm = m_ParamsVectorForm
        End Get
        Set(ByVal Value As frmHMSParamsVector)
            m_ParamsVectorForm = Value
        End Set
    End Property
    Private Shared m_ParamsVectorForm As frmHMSParamsVector
End Class
