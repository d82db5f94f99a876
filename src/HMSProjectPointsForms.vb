''' <summary>
''' Holds a single ProjectPoints reference in its own Shared m_Form field; callers get Nothing until
''' it is set, and each assignment replaces the stored reference.
''' </summary>
Public Class HMSProjectPointsForms
    ''' <summary>
    ''' stores instance of newProjectPoints
    ''' </summary>
    Public Shared Property projectPointsForm() As ProjectPoints
        Get
            Return m_Form
        End Get
        Set(ByVal Value As ProjectPoints)
            m_Form = Value
        End Set
    End Property
    Private Shared m_Form As ProjectPoints
End Class
