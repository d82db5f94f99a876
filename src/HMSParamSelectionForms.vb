Public Class HMSParamSelectionForms
    ''' <summary>
    ''' Stores instance of the lookup parameter selection Form
    ''' </summary>
    Public Shared Property SelectLookupForm() As SelectLookupParam
        Get
            Return m_SelectLookupForm
        End Get
        Set(ByVal Value As SelectLookupParam)
            m_SelectLookupForm = Value
        End Set
    End Property
    ''' <summary>
    ''' Shared by all callers in the AppDomain; Nothing until a SelectLookupParam is assigned.
    ''' </summary>
    Private Shared m_SelectLookupForm As SelectLookupParam
End Class
