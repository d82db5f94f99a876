''' <summary>
''' Holds one DssFileSelection reference in a Shared field for the whole application; it reads as
''' Nothing until assigned, and each new assignment overwrites the old one.
''' </summary>
Public Class HMSDSSFileSelectionForms
    ''' <summary>
    ''' stores instance of DSSFilePathForm
    ''' </summary>
    Public Shared Property DSSFilePathForm() As DssFileSelection
        Get
            Return m_DSSFilePathForm
        End Get
        Set(ByVal Value As DssFileSelection)
            m_DSSFilePathForm = Value
        End Set
    End Property
    Private Shared m_DSSFilePathForm As DssFileSelection
End Class
