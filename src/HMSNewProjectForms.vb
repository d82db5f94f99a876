''' <summary>
''' Stores one DefineNewProject reference in the Shared field m_Form; the getter returns Nothing
''' until set, and each later set overwrites the stored instance.
''' </summary>
Public Class HMSNewProjectForms
    ''' <summary>
    ''' stores instance of newProjectForm
    ''' </summary>
    Public Shared Property newProjectForm() As DefineNewProject
        Get
            Return m_Form
        End Get
        Set(ByVal Value As DefineNewProject)
            m_Form = Value
        End Set
    End Property
    Private Shared m_Form As DefineNewProject
End Class
