''' <summary>
''' Shares one AsciiToDSSForm reference among all callers through a Shared field; reads give Nothing
''' until something assigns it, and each assignment overwrites it.
''' </summary>
Public Class HMSASCIIToDSSForms
    ''' <summary>
    ''' stores instance of AsciiToDSSForm
    ''' </summary>
    Public Shared Property AsciiToDSSForm() As AsciiToDSSForm
        Get
            Return m_AsciiToDSSForm
        End Get
        Set(ByVal Value As AsciiToDSSForm)
            m_AsciiToDSSForm = Value
        End Set
    End Property
    Private Shared m_AsciiToDSSForm As AsciiToDSSForm
End Class
