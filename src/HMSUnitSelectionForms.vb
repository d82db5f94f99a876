''' <summary>
''' Keeps one HMSUnitSelection reference in a Shared field, so all callers share the same instance;
''' the getter returns Nothing until something assigns it, and each assignment replaces the stored
''' reference without disposing it.
''' </summary>
Public Class HMSUnitSelectionForms

#Region "Property Procedures"
    ''' <summary>
    ''' stores instance of UnitSelectionForm
    ''' </summary>
    Public Shared Property UnitSelectionForm() As HMSUnitSelection
        Get
            Return m_UnitSelectionForm
        End Get
        Set(ByVal Value As HMSUnitSelection)
            m_UnitSelectionForm = Value
        End Set
    End Property
#End Region

#Region "Class Constructors"
    Private Shared m_UnitSelectionForm As HMSUnitSelection
#End Region

End Class
