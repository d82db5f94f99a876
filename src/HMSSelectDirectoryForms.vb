''' <summary>
''' Keeps one SelectDirectory reference in a Shared field shared by all callers; it is Nothing until
''' assigned, and each set replaces the previous reference without disposing it.
''' </summary>
Public Class HMSSelectDirectoryForms
    ''' <summary>
    ''' stores instance of SelectDirectory form
    ''' </summary>
    Public Shared Property SelectDirectoryForm() As SelectDirectory
        Get
            Return m_selectDirectoryForm
        End Get
        Set(ByVal value As SelectDirectory)
            m_selectDirectoryForm = value
        End Set
    End Property
    Private Shared m_selectDirectoryForm As SelectDirectory
End Class
