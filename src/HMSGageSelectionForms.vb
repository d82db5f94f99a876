''' <summary>
''' Holds one GageSelection reference in a Shared field; the getter assigns the field to the
''' property name, which returns the same value as Return, giving Nothing before any set.
''' </summary>
Public Class HMSGageSelectionForms
    ''' <summary>
    ''' stores instance of GageSelectionForm
    ''' </summary>
    Public Shared Property GageSelectionForm() As GageSelection
        Get
            GageSelectionForm = m_GageSelectionForm
        End Get
        Set(ByVal Value As GageSelection)
            m_GageSelectionForm = Value
        End Set
    End Property
    Private Shared m_GageSelectionForm As GageSelection
End Class
