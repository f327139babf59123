' Stand-in for the library ICS.Libraries.Core (work progress, language tables, scheduled jobs):
' a small working replacement written for this project, not the original library.

Namespace ICS.Libraries.Core

	''' <summary>The progress of a piece of work: percent, phase, messages and its end.</summary>
	Public Interface IWorkProgress
		Property Progress() As Integer
		Property Phase() As Integer
		Sub SetMessage(ByVal anProgress As Integer, ByVal astrMessage As String)
		Sub Finished(ByVal abSucceeded As Boolean)
	End Interface

	''' <summary>The texts of one language, in named tables of key and text.</summary>
	Public Class CLanguageTable
		Private m_strLanguageId As String
		Private m_Tables As New Collections.Specialized.OrderedDictionary

		Public Sub New(ByVal astrLanguageId As String)
			m_strLanguageId = astrLanguageId
		End Sub

		Public ReadOnly Property LanguageId() As String
			Get
				Return m_strLanguageId
			End Get
		End Property

		Public Sub AddText(ByVal astrTable As String, ByVal astrKey As String, ByVal astrText As String)
			If Not m_Tables.Contains(astrTable) Then m_Tables.Add(astrTable, New Hashtable)
			DirectCast(m_Tables(astrTable), Hashtable)(astrKey) = astrText
		End Sub

		''' <summary>The text of the key in the table, or the key itself when it has none.</summary>
		Public Function GetText(ByVal astrTable As String, ByVal astrKey As String) As String
			Dim aTable As Hashtable = DirectCast(m_Tables(astrTable), Hashtable)
			If aTable Is Nothing OrElse Not aTable.Contains(astrKey) Then Return astrKey
			Return DirectCast(aTable(astrKey), String)
		End Function

		''' <summary>The text of the key in the first table that has it, or the key itself.</summary>
		Public Function GetTextFromFirst(ByVal astrKey As String) As String
			For Each aTable As Hashtable In m_Tables.Values
				If aTable.Contains(astrKey) Then Return DirectCast(aTable(astrKey), String)
			Next
			Return astrKey
		End Function
	End Class

	''' <summary>
	''' A piece of work run every span on a timer. A step that returns Working is finished later
	''' through WorkDone; Discard as the next step ends the job.
	''' </summary>
	Public Class CScheduledJob
		Public Enum eNextStep
			ContinueWork
			Discard
		End Enum

		Public Enum eWorkState
			Working
			Done
		End Enum

		''' <summary>Reset until the first step after a start has finished.</summary>
		Public Enum eSignalState
			Reset
			Signaled
		End Enum

		Public Delegate Function DoWorkDelegate(ByVal aArgs() As Object, ByVal aJob As CScheduledJob, ByRef aNextStep As eNextStep) As eWorkState

		Private m_Span As TimeSpan
		Private m_pDoWork As DoWorkDelegate
		Private m_Args() As Object
		Private m_strKey As String = String.Empty
		Private m_pTerminated As CJobScheduler.JobTerminatedDelegate = Nothing
		Private m_Timer As Threading.Timer = Nothing
		Private m_nSignalState As eSignalState = eSignalState.Reset
		Private m_bWorking As Boolean = False
		Private m_bRunning As Boolean = False
		Private m_bRestart As Boolean = False

		Public Sub New(ByVal aSpan As TimeSpan, ByVal apDoWork As DoWorkDelegate, ByVal aArgs() As Object)
			m_Span = aSpan
			m_pDoWork = apDoWork
			m_Args = aArgs
		End Sub

		Public ReadOnly Property Key() As String
			Get
				Return m_strKey
			End Get
		End Property

		Public ReadOnly Property Span() As TimeSpan
			Get
				Return m_Span
			End Get
		End Property

		Public ReadOnly Property SignalState() As eSignalState
			Get
				Return m_nSignalState
			End Get
		End Property

		Friend Sub Attach(ByVal astrKey As String, ByVal apTerminated As CJobScheduler.JobTerminatedDelegate)
			m_strKey = astrKey
			m_pTerminated = apTerminated
		End Sub

		''' <summary>
		''' (Re)starts the job with the span: the first step runs at once and validates again; while
		''' a step is working, as soon as that step ends.
		''' </summary>
		Public Function Start(ByVal aSpan As TimeSpan) As Boolean
			SyncLock Me
				m_Span = aSpan
				m_nSignalState = eSignalState.Reset
				m_bRestart = m_bWorking
				m_bRunning = True
				If m_Timer Is Nothing Then m_Timer = New Threading.Timer(AddressOf OnTimer)
				m_Timer.Change(TimeSpan.Zero, m_Span)
			End SyncLock
			Return True
		End Function

		Public Function [Stop]() As Boolean
			SyncLock Me
				m_bRunning = False
				If Not m_Timer Is Nothing Then m_Timer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
			End SyncLock
			Return True
		End Function

		Private Sub OnTimer(ByVal aState As Object)
			SyncLock Me
				If Not m_bRunning OrElse m_bWorking Then Return
				m_bWorking = True
			End SyncLock
			Dim nNext As eNextStep = eNextStep.ContinueWork
			If m_pDoWork(m_Args, Me, nNext) = eWorkState.Done Then WorkDone(nNext)
		End Sub

		''' <summary>Ends the current step.</summary>
		Public Sub WorkDone(ByVal anNextStep As eNextStep)
			SyncLock Me
				m_bWorking = False
				If Not m_bRestart Then m_nSignalState = eSignalState.Signaled
				If m_bRestart AndAlso m_bRunning Then m_Timer.Change(TimeSpan.Zero, m_Span)
				m_bRestart = False
			End SyncLock
			If anNextStep = eNextStep.Discard Then
				[Stop]()
				If Not m_pTerminated Is Nothing Then m_pTerminated(Me)
			End If
		End Sub
	End Class

	''' <summary>Runs scheduled jobs under a key until they are stopped or discard themselves.</summary>
	Public Class CJobScheduler
		Public Delegate Sub JobTerminatedDelegate(ByVal aJob As CScheduledJob)

		Private m_Jobs As New Hashtable

		''' <summary>The job under the key, Nothing if there is none.</summary>
		Public Function Job(ByVal astrKey As String) As CScheduledJob
			SyncLock m_Jobs
				Return DirectCast(m_Jobs(astrKey), CScheduledJob)
			End SyncLock
		End Function

		Public Function StartJob(ByVal astrKey As String, ByVal aJob As CScheduledJob, ByVal apTerminated As JobTerminatedDelegate) As Boolean
			SyncLock m_Jobs
				m_Jobs(astrKey) = aJob
			End SyncLock
			aJob.Attach(astrKey, Sub(aDone As CScheduledJob)
									 SyncLock m_Jobs
										 m_Jobs.Remove(aDone.Key)
									 End SyncLock
									 If Not apTerminated Is Nothing Then apTerminated(aDone)
								 End Sub)
			Return aJob.Start(aJob.Span)
		End Function

		''' <summary>Stops and forgets all jobs.</summary>
		Public Sub [Stop]()
			Dim aJobs() As Object
			SyncLock m_Jobs
				aJobs = New ArrayList(m_Jobs.Values).ToArray()
				m_Jobs.Clear()
			End SyncLock
			For Each aJob As CScheduledJob In aJobs
				aJob.Stop()
			Next
		End Sub
	End Class

End Namespace
