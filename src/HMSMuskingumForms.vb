''' <summary>
''' Holds a single MuskingumParam reference in a Shared field reachable from any code through
''' MuskingumForm; it reads as Nothing until something assigns it, and each assignment replaces the
''' previous one.
''' </summary>
Public Class HMSMuskingumForms

#Region "Property Procedures"
    ''' <summary>
    ''' stores instance of newMuskingumForm
    ''' </summary>
    Public Shared Property MuskingumForm() As MuskingumParam
        Get
            Return m_MuskingumForm
        End Get
        Set(ByVal Value As MuskingumParam)
            m_MuskingumForm = Value
        End Set
    End Property
#End Region

#Region "Class Constructors"
    Private Shared m_MuskingumForm As MuskingumParam
#End Region
End Class
