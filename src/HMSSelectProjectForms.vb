''' <summary>
''' Keeps one SelectProject reference in a Shared field; the getter assigns the field to the
''' property name, so callers receive the stored instance, or Nothing before any set.
''' </summary>
Public Class HMSSelectProjectForms
    ''' <summary>
    ''' stores instance of SelectProjectForm
    ''' </summary>
    Public Shared Property hmsSelectProjectForm() As SelectProject
        Get
            hmsSelectProjectForm = m_SelectProjectForm
        End Get
        Set(ByVal Value As SelectProject)
            m_SelectProjectForm = Value
        End Set
    End Property
    Private Shared m_SelectProjectForm As SelectProject
End Class
