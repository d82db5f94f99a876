''' <summary>
''' Keeps one DisplayBoard reference in a Shared field, so all callers see the same instance; the
''' getter returns Nothing until set, and assigning replaces the stored reference without closing
''' it.
''' </summary>
Public Class HMSDisplayBoardForms

#Region "Property Procedures"
    ''' <summary>
    ''' stores instance of newDisplayBoard
    ''' </summary>
    Public Shared Property DisplayBoardForm() As DisplayBoard
        Get
            Return m_DisplayBoardForm
        End Get
        Set(ByVal Value As DisplayBoard)
            m_DisplayBoardForm = Value
        End Set
    End Property
#End Region

#Region "Class Constructors"
    Private Shared m_DisplayBoardForm As DisplayBoard
#End Region

End Class
