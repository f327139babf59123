' Stand-in for the library ICS.Libraries.ProcessModel (process orders and their clients):
' a small working replacement written for this project, not the original library.

Namespace ICS.Libraries.ProcessModel

	''' <summary>Whoever asked for an order; the invoke id names its transaction.</summary>
	Public Interface IProcessObject
		ReadOnly Property InvokeId() As String
	End Interface

	''' <summary>Called when an order is done, with the client that asked for it.</summary>
	Public Delegate Sub ProcessDoneDelegate(ByVal aOrder As CProcessOrder, ByVal aClient As IProcessObject)

	''' <summary>Hands a finished order back to its client.</summary>
	Public Class CProcessOrderClient
		Private m_Client As IProcessObject
		Private m_pDone As ProcessDoneDelegate

		Public Sub New(ByVal aClient As IProcessObject, ByVal apDone As ProcessDoneDelegate)
			m_Client = aClient
			m_pDone = apDone
		End Sub

		Public ReadOnly Property Client() As IProcessObject
			Get
				Return m_Client
			End Get
		End Property

		Public Sub Done(ByVal aOrder As CProcessOrder)
			m_pDone(aOrder, m_Client)
		End Sub
	End Class

	''' <summary>A read or write of a list of tags, posted by a mirror to its server.</summary>
	Public Class CProcessOrder
		Public Enum eState
			Unknown = 0
			Waiting = 1
			WaitingAndPending = 2
			Done = 3
			Cancel = 4
		End Enum

		''' <summary>Called by the server when it has processed the order.</summary>
		Public Delegate Sub ProcessCallbackDelegate(ByVal aOrder As CProcessOrder)

		Private m_nMirrorId As Integer
		Private m_strOwnId As String = Guid.NewGuid.ToString
		Private m_Tags As New CProcessTagList
		Private m_Client As CProcessOrderClient = Nothing
		Private m_TransArgs() As Object = New Object() {}
		Private m_bRead As Boolean = True
		Private m_bSyncRegistered As Boolean = False
		Private m_bCanceled As Boolean = False
		Private m_nSuspended As Integer = 0
		Private m_bSubmitted As Boolean = False
		Private m_bWaitProcessed As Boolean = False
		Private m_nDone As Integer = 0

		Public Sub New(ByVal anMirrorId As Integer)
			m_nMirrorId = anMirrorId
		End Sub

		''' <summary>Fills a new order; the trans args are kept as they are for the derived orders.</summary>
		Public Sub Create(ByVal aTags As CProcessTagList, ByVal aClient As CProcessOrderClient, ByVal abRead As Boolean, ByVal aTransArgs() As Object)
			m_Tags = aTags
			m_Client = aClient
			m_bRead = abRead
			If Not aTransArgs Is Nothing Then m_TransArgs = aTransArgs
		End Sub

		Public ReadOnly Property MirrorId() As Integer
			Get
				Return m_nMirrorId
			End Get
		End Property

		''' <summary>The client's invoke id, or an id of this order when the client has none.</summary>
		Public ReadOnly Property InvokeId() As String
			Get
				If m_Client Is Nothing OrElse m_Client.Client Is Nothing OrElse String.IsNullOrEmpty(m_Client.Client.InvokeId) Then Return m_strOwnId
				Return m_Client.Client.InvokeId
			End Get
		End Property

		Public ReadOnly Property Tags() As CProcessTagList
			Get
				Return m_Tags
			End Get
		End Property

		Public ReadOnly Property Client() As CProcessOrderClient
			Get
				Return m_Client
			End Get
		End Property

		Public ReadOnly Property TransArgs() As Object()
			Get
				Return m_TransArgs
			End Get
		End Property

		''' <summary>The tags' ids; a write transfers the tags' values, a read none.</summary>
		Public Overridable ReadOnly Property TransIdList() As CProcessTransIdList
			Get
				Dim aIds(m_Tags.Count - 1) As IProcessTransId
				Dim aValues(m_Tags.Count - 1) As CProcessValue
				For i As Integer = 0 To m_Tags.Count - 1
					aIds(i) = m_Tags(i).TransId
					If Not m_bRead Then aValues(i) = m_Tags(i).Value
				Next
				Return New CProcessTransIdList(aIds, aValues)
			End Get
		End Property

		Public ReadOnly Property IsRead() As Boolean
			Get
				Return m_bRead
			End Get
		End Property

		Public ReadOnly Property IsWrite() As Boolean
			Get
				Return Not m_bRead
			End Get
		End Property

		Public ReadOnly Property IsSyncRegistered() As Boolean
			Get
				Return m_bSyncRegistered
			End Get
		End Property

		''' <summary>Cancelled by the user: such an order reports nothing.</summary>
		Public ReadOnly Property IsCanceled() As Boolean
			Get
				Return m_bCanceled
			End Get
		End Property

		Public ReadOnly Property IsProcCanceled() As Boolean
			Get
				Return m_bCanceled
			End Get
		End Property

		Public ReadOnly Property IsAnyFailed() As Boolean
			Get
				For i As Integer = 0 To m_Tags.Count - 1
					If m_Tags(i).ErrorCode.IsFailed Then Return True
				Next
				Return False
			End Get
		End Property

		''' <summary>0 unless the order was held back; such an order is not carried out.</summary>
		Public Property Suspended() As Integer
			Get
				Return m_nSuspended
			End Get
			Set(ByVal Value As Integer)
				m_nSuspended = Value
			End Set
		End Property

		Public ReadOnly Property IsSubmitted() As Boolean
			Get
				Return m_bSubmitted
			End Get
		End Property

		Public ReadOnly Property IsWaitProcessed() As Boolean
			Get
				Return m_bWaitProcessed
			End Get
		End Property

		Public Sub SetWaitProcessed()
			m_bWaitProcessed = True
		End Sub

		Public Sub SetSubmitted()
			m_bSubmitted = True
		End Sub

		Public Sub Cancel()
			m_bCanceled = True
		End Sub

		''' <summary>Turns a read into a write of the same tags; abSyncRegister marks it for the virtual store.</summary>
		Public Function ConvertToWrite(ByVal abSyncRegister As Boolean) As Boolean
			If Not m_bRead Then Return False
			m_bRead = False
			m_bSyncRegistered = abSyncRegister
			Return True
		End Function

		''' <summary>True only the first time: an order is completed once.</summary>
		Friend Function SetDone() As Boolean
			Return Threading.Interlocked.Exchange(m_nDone, 1) = 0
		End Function
	End Class

End Namespace
