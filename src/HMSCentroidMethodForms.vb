''' <summary>
''' Keeps a single CentroidMethod reference in a Shared field that every caller reads and writes;
''' the getter returns Nothing until a value is set, and setting replaces the earlier reference
''' without disposing it.
''' </summary>
Public Class HMSCentroidMethodForms

#Region "Property Procedures"
    ''' <summary>
    ''' stores instance of CentroidMethodForm
    ''' </summary>
    Public Shared Property CentroidMethodForm() As CentroidMethod
        Get
            Return m_CentroidMethodForm
        End Get
        Set(ByVal Value As CentroidMethod)
            m_CentroidMethodForm = Value
        End Set
    End Property
#End Region

#Region "Class Constructors"
    Private Shared m_CentroidMethodForm As CentroidMethod
#End Region
End Class
