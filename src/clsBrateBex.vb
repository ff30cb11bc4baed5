''' <summary>
''' Collects connection settings, login details and record identifiers through plain properties and
''' hands them to a frmRetrieve form. Callers set the properties first and then call Display.
''' Display copies every stored value onto a new form instance and calls that form's own Display.
''' The class keeps no other state and does no checking of the values.
''' </summary>
Public Class clsBrateBex

	''' <summary>
	''' Every setting starts empty, 0 or False. The values are read only when Display copies them,
	''' so they can be set in any order before that call.
	''' </summary>
	Private m_sCommURL As String = ""
	Private m_sSQLServer As String = ""
	Private m_sDSN As String = ""
	Private m_sDBUserName As String = ""
	Private m_sDBPassword As String = ""
	Private m_sSite As String = ""
	Private m_sSI_ID As String = ""

	Private m_sUserName As String = ""
	Private m_sPassword As String = ""

	Private m_sTop_D_ID As String = ""
	Private m_sParent_D_ID As String = ""
	Private m_sD_ID As String = ""

	Private m_lSearchId As Long = 0
	Private m_bLocal As Boolean = False

	Property CommURL() As String
		Get
			Return m_sCommURL
		End Get
		Set(ByVal sCommURL As String)
			m_sCommURL = sCommURL
		End Set
	End Property

	Property SQLServer() As String
		Get
			Return m_sSQLServer
		End Get
		Set(ByVal sSQLServer As String)
			m_sSQLServer = sSQLServer
		End Set
	End Property

	Property DSN() As String
		Get
			Return m_sDSN
		End Get
		Set(ByVal sDSN As String)
			m_sDSN = sDSN
		End Set
	End Property

	Property DBUserName() As String
		Get
			Return m_sDBUserName
		End Get
		Set(ByVal sDBUserName As String)
			m_sDBUserName = sDBUserName
		End Set
	End Property

	Property DBPassword() As String
		Get
			Return m_sDBPassword
		End Get
		Set(ByVal sDBPassword As String)
			m_sDBPassword = sDBPassword
		End Set
	End Property

	Property Site() As String
		Get
			Return m_sSite
		End Get
		Set(ByVal sSite As String)
			m_sSite = sSite
		End Set
	End Property

	Property SI_ID() As String
		Get
			Return m_sSI_ID
		End Get
		Set(ByVal sSI_ID As String)
			m_sSI_ID = sSI_ID
		End Set
	End Property

	Property UserName() As String
		Get
			Return m_sUserName
		End Get
		Set(ByVal sUserName As String)
			m_sUserName = sUserName
		End Set
	End Property

	Property Password() As String
		Get
			Return m_sPassword
		End Get
		Set(ByVal sPassword As String)
			m_sPassword = sPassword
		End Set
	End Property

	Property Top_D_ID() As String
		Get
			Return m_sTop_D_ID
		End Get
		Set(ByVal sTop_D_ID As String)
			m_sTop_D_ID = sTop_D_ID
		End Set
	End Property

	Property Parent_D_ID() As String
		Get
			Return m_sParent_D_ID
		End Get
		Set(ByVal sParent_D_ID As String)
			m_sParent_D_ID = sParent_D_ID
		End Set
	End Property

	Property D_ID() As String
		Get
			Return m_sD_ID
		End Get
		Set(ByVal sD_ID As String)
			m_sD_ID = sD_ID
		End Set
	End Property

	Property SearchId() As Long
		Get
			Return m_lSearchId
		End Get
		Set(ByVal lSearchId As Long)
			m_lSearchId = lSearchId
		End Set
	End Property

	Property Local() As Long
		Get
			' The Boolean field widens to Long here, so True reads back as -1 and False as 0.
			Return m_bLocal
		End Get
		Set(ByVal bLocal As Long)
			' Narrowing to Boolean stores True for any nonzero value. Setting 5 then reading gives
			' -1, not 5.
			m_bLocal = bLocal
		End Set
	End Property

	Public Sub Display()

		' Each call creates a separate form. It gets the values as they stand at that moment, and
		' later property changes do not reach it.
		Dim frmDataViewer As New frmRetrieve

		frmDataViewer.CommURL = m_sCommURL
		frmDataViewer.SQLServer = m_sSQLServer
		frmDataViewer.DSN = m_sDSN
		frmDataViewer.DBUserName = m_sDBUserName
		frmDataViewer.DBPassword = m_sDBPassword

		frmDataViewer.UserName = m_sUserName
		frmDataViewer.Password = m_sPassword
		frmDataViewer.Site = m_sSite
		frmDataViewer.SI_ID = m_sSI_ID
		frmDataViewer.Top_D_ID = m_sTop_D_ID
		frmDataViewer.Parent_D_ID = m_sParent_D_ID
		frmDataViewer.D_ID = m_sD_ID

		frmDataViewer.SearchId = m_lSearchId
		frmDataViewer.Local = m_bLocal

		' This runs only after all fourteen values are assigned, so the form's Display sees the
		' full set.
		frmDataViewer.Display()

	End Sub

End Class
