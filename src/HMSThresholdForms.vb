''' <summary>
''' Holds a single StreamThreshold reference in a Shared field that every caller reads and writes;
''' the getter returns Nothing until a value is set, and setting overwrites the earlier reference
''' without disposing it.
''' </summary>
Public Class HMSThresholdForms

#Region "Property Procedures"
    ''' <summary>
    ''' stores instance of NewThresholdForm
    ''' </summary>
    Public Shared Property ThresholdForm() As StreamThreshold
        Get
            Return m_ThresholdForm
        End Get
        Set(ByVal Value As StreamThreshold)
            m_ThresholdForm = Value
        End Set
    End Property
#End Region

#Region "Class Constructors"
    Private Shared m_ThresholdForm As StreamThreshold
#End Region

End Class
