''' <summary>
''' Stores one SelectFileLocation reference in a Shared field under a property of the same name;
''' reads give Nothing until assigned, and assignments overwrite it.
''' </summary>
Public Class HMSSelectFileForms
    ''' <summary>
    ''' stores instance of the SelectFile form
    ''' </summary>
    Public Shared Property SelectFileLocation() As SelectFileLocation
        Get
            Return m_SelectFileLocation
        End Get
        Set(ByVal value As SelectFileLocation)
            m_SelectFileLocation = value
        End Set
    End Property
    Private Shared m_SelectFileLocation As SelectFileLocation
End Class
