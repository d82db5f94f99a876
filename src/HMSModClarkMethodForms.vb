''' <summary>
''' Keeps one ModClarkMethod reference in a Shared field that every caller reads and writes; it is
''' Nothing until assigned, and each set replaces the earlier reference without disposing it.
''' </summary>
Public Class HMSModClarkMethodForms

#Region "Property Procedures"
	''' <summary>
	''' stores instance of newModClarkMethodForm
	''' </summary>
	Public Shared Property ModClarkMethodForm() As ModClarkMethod
		Get
			Return m_ModClarkMethodForm
		End Get
		Set(ByVal Value As ModClarkMethod)
			m_ModClarkMethodForm = Value
		End Set
	End Property
#End Region

#Region "Class Constructors"
	Private Shared m_ModClarkMethodForm As ModClarkMethod
#End Region
End Class
