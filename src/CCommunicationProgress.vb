Imports ICS.Libraries.Core

''' <summary>
''' The progress of one transaction, under the transaction's invoke id. SetMessage moves the
''' progress too; Finished ends it.
''' </summary>
Public Class CCommunicationProgress
	Implements IWorkProgress

	Private m_strKey As String
	Private m_nProgress As Integer = 0
	Private m_nPhase As Integer = 0
	Private m_strMessage As String = String.Empty
	Private m_bFinished As Boolean = False
	Private m_bCyclic As Boolean = False

	Public Sub New(ByVal astrKey As String)
		m_strKey = astrKey
	End Sub

	Public ReadOnly Property Key() As String
		Get
			Return m_strKey
		End Get
	End Property

	Public ReadOnly Property Message() As String
		Get
			Return m_strMessage
		End Get
	End Property

	Public ReadOnly Property IsFinished() As Boolean
		Get
			Return m_bFinished
		End Get
	End Property

	''' <summary>True while a cyclic job drives the transaction.</summary>
	Public Property IsCyclic() As Boolean
		Get
			Return m_bCyclic
		End Get
		Set(ByVal Value As Boolean)
			m_bCyclic = Value
		End Set
	End Property

	Protected Overridable Property IWorkProgress_Progress() As Integer Implements IWorkProgress.Progress
		Get
			Return m_nProgress
		End Get
		Set(ByVal Value As Integer)
			m_nProgress = Value
		End Set
	End Property

	Protected Overridable Sub IWorkProgress_SetMessage(ByVal anProgress As Integer, ByVal astrMessage As String) Implements IWorkProgress.SetMessage
		m_nProgress = anProgress
		m_strMessage = astrMessage
	End Sub

	Protected Overridable Property IWorkProgress_Phase() As Integer Implements IWorkProgress.Phase
		Get
			Return m_nPhase
		End Get
		Set(ByVal Value As Integer)
			m_nPhase = Value
		End Set
	End Property

	Protected Overridable Sub IWorkProgress_Finished(ByVal abSucceeded As Boolean) Implements IWorkProgress.Finished
		m_bFinished = True
	End Sub

	''' <summary>The progress as a CCommunicationProgress, Nothing if it is none.</summary>
	Public Shared Function [TryCast](ByVal aProgress As IWorkProgress) As CCommunicationProgress
		Return TryCast(aProgress, CCommunicationProgress)
	End Function
End Class
