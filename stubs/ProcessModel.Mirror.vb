' Stand-in for the library ICS.Libraries.ProcessModel (the process mirror: the in-memory device
' model and the orders it posts to its server): a small working replacement written for this project.
Imports ICS.Libraries.EventLog

Namespace ICS.Libraries.ProcessModel

	''' <summary>What a mirror needs of its server. CVirtualTransServer implements it.</summary>
	Public Interface IProcessProvider
		ReadOnly Property ConnectState() As Integer
		ReadOnly Property EventLog() As IEventLog
		Function CreateModelBase() As CProcessModelBase
		Function CreateProcessOrder() As CProcessOrder
		Function GetTransId(ByVal astrBlockName As String, ByVal astrTagName As String, ByVal aType As System.TypeCode, ByVal aTransId As IProcessTransId) As IProcessTransId
		Function InitASR() As Boolean
		Function ReadProcessOrder(ByVal aOrder As CProcessOrder, ByVal apCallback As CProcessOrder.ProcessCallbackDelegate) As CProcessOrder.eState
		Function WriteProcessOrder(ByVal aOrder As CProcessOrder, ByVal apCallback As CProcessOrder.ProcessCallbackDelegate) As CProcessOrder.eState
		''' <summary>Writes an order without a callback; True unless it was cancelled.</summary>
		Function WriteProcessOrder(ByVal aOrder As CProcessOrder) As Boolean
		Function CancelTransaction(ByVal astrInvokeId As String) As Boolean
	End Interface

	''' <summary>The in-memory device model (blocks of tags and a group tree) of one server.</summary>
	Public MustInherit Class CProcessMirror
		Private Shared s_nLastMirrorId As Integer = 0

		Protected m_Provider As IProcessProvider
		Private m_nMirrorId As Integer
		Private m_Blocks As New CProcessBlockList
		Private m_Groups As New CProcessGroupList
		Private m_MaxTransId As IProcessTransId
		Private m_ConfirmedOrders As New Hashtable

		Public Sub New(ByVal aServer As CVirtualTransServer)
			m_nMirrorId = Threading.Interlocked.Increment(s_nLastMirrorId)
			m_MaxTransId = New CProcessTransId(m_nMirrorId)
			m_Provider = aServer
			aServer.SetMirror(Me)
		End Sub

#Region "Initialisation"
		''' <summary>Loads the device model from the server's model base: blocks, groups, start values.</summary>
		Public Function Init() As Boolean
			Dim aModelBase As CProcessModelBase = m_Provider.CreateModelBase()
			If aModelBase Is Nothing OrElse Not aModelBase.Open() Then Return False
			Dim bOk As Boolean = False
			Try
				bOk = ConfirmCreate(aModelBase) AndAlso LoadBlocks(aModelBase) AndAlso LoadGroups(aModelBase) _
					  AndAlso ConfirmInit(aModelBase) AndAlso LoadStartValues(aModelBase)
			Finally
				aModelBase.Close()
			End Try
			Return bOk AndAlso InitCompleted(aModelBase) AndAlso ResolveTags(True)
		End Function

		Private Function LoadBlocks(ByVal aModelBase As CProcessModelBase) As Boolean
			Dim aTable As CProcessBlockTable = aModelBase.CreateBlockTable()
			If aTable Is Nothing OrElse Not aTable.Open() Then Return False
			Dim aDesc As CProcessBlockDesc = aModelBase.CreateBlockDesc()
			Dim aBlocks As New CProcessBlockList
			aBlocks.Alloc(aTable.BlockCount, True)
			Dim aKey As CProcessKey = CProcessKey.cEmptyKey
			Dim strName As String = String.Empty
			For i As Integer = 0 To aTable.BlockCount - 1
				aTable.GetBlockInfo(i, aKey, strName)
				If GetGenericBlockName(strName) <> String.Empty Then
					Dim aBlock As CProcessBlock = aDesc.CreateBlock(aKey, strName)
					If aBlock Is Nothing Then
						aTable.Close()
						Return False
					End If
					aBlocks.Add(aBlock)
				End If
			Next
			aTable.Close()
			m_Blocks = aBlocks
			Return True
		End Function

		Private Function LoadGroups(ByVal aModelBase As CProcessModelBase) As Boolean
			Dim aTable As CProcessGroupTable = aModelBase.GetGroupTable()
			Dim aDesc As CProcessGroupDesc = aModelBase.CreateGroupDesc()
			Dim aGroups As New CProcessGroupList
			Dim strName As String = String.Empty
			Dim strParent As String = String.Empty
			For i As Integer = 0 To aTable.GroupCount - 1
				aTable.GetGroupInfo(i, strName, strParent)
				Dim aGroup As CProcessGroup = aDesc.CreateGroup(strName)
				If aGroup Is Nothing Then Return False
				If strParent <> String.Empty Then
					Dim aParent As CProcessGroup = FindGroup(aGroups, strParent)
					If aParent Is Nothing Then Return False
					aParent.AddChild(aGroup)
				End If
				aGroups.Add(aGroup)
			Next
			m_Groups = aGroups
			Return True
		End Function

		Private Function LoadStartValues(ByVal aModelBase As CProcessModelBase) As Boolean
			If Not aModelBase.IsWriteStartValues Then Return True
			Dim aData As CProcessBlockData = aModelBase.CreateBlockData()
			For Each aBlock As CProcessBlock In m_Blocks
				If Not aData.Load(aBlock) Then Return False
			Next
			Return True
		End Function

		Protected Overridable Function ConfirmCreate(ByVal aModelBase As CProcessModelBase) As Boolean
			Return True
		End Function

		Protected Overridable Function ConfirmInit(ByVal aModelBase As CProcessModelBase) As Boolean
			Return True
		End Function

		Protected Overridable Function InitCompleted(ByVal aModelBase As CProcessModelBase) As Boolean
			Return True
		End Function

		''' <summary>The mirror's name of a model block; an empty name leaves the block out.</summary>
		Protected Overridable Function GetGenericBlockName(ByVal astrName As String) As String
			Return astrName
		End Function

		''' <summary>Gives every tag without a transaction id one from the server.</summary>
		Protected Overridable Function ResolveTags(ByVal abForced As Boolean) As Boolean
			For Each aTag As CProcessTag In AllTags()
				If aTag.TransId Is Nothing Then
					aTag.TransId = m_Provider.GetTransId(aTag.Block.Name, aTag.Name, aTag.TypeCode, New CProcessTransId(m_nMirrorId))
					m_MaxTransId = aTag.TransId
				End If
			Next
			Return True
		End Function

		Private Iterator Function AllTags() As IEnumerable(Of CProcessTag)
			For Each aBlock As CProcessBlock In m_Blocks
				For Each aTag As CProcessTag In aBlock.Tags
					Yield aTag
				Next
			Next
		End Function

		Public Function ResolveTagsWait(ByVal abForced As Boolean) As Boolean
			SyncLock m_Blocks
				Return ResolveTags(abForced)
			End SyncLock
		End Function
#End Region

#Region "Model"
		Protected ReadOnly Property EventLog() As IEventLog
			Get
				Return m_Provider.EventLog
			End Get
		End Property

		Public ReadOnly Property Blocks() As CProcessBlockList
			Get
				Return m_Blocks
			End Get
		End Property

		Public Function GetBlock(ByVal aKey As CProcessKey) As CProcessBlock
			Return m_Blocks.Find(Function(aBlock) aBlock.Key.Equals(aKey))
		End Function

		Private Shared Function FindGroup(ByVal aGroups As CProcessGroupList, ByVal astrName As String) As CProcessGroup
			Return aGroups.Find(Function(aGroup) aGroup.Name = astrName)
		End Function

		Public Function GetGroup(ByVal astrName As String) As CProcessGroup
			Return FindGroup(m_Groups, astrName)
		End Function

		''' <summary>All groups for an empty path, else the named group and the groups below it.</summary>
		Public Function GetGroups(ByVal astrPath As String) As CProcessGroupList
			If astrPath = String.Empty Then Return m_Groups
			Dim aList As New CProcessGroupList
			Dim aGroup As CProcessGroup = GetGroup(astrPath)
			If Not aGroup Is Nothing Then AddTree(aList, aGroup)
			Return aList
		End Function

		Private Shared Sub AddTree(ByVal aList As CProcessGroupList, ByVal aGroup As CProcessGroup)
			aList.Add(aGroup)
			For Each aChild As CProcessGroup In aGroup.Children
				AddTree(aList, aChild)
			Next
		End Sub

		Public Function GetRootGroup(ByVal astrName As String) As CProcessGroup
			Dim aGroup As CProcessGroup = GetGroup(astrName)
			If aGroup Is Nothing OrElse Not aGroup.Parent Is Nothing Then Return Nothing
			Return aGroup
		End Function

		Public Function SetValue(ByVal aTag As CProcessTag, ByVal aValue As CProcessValue) As Boolean
			If aTag Is Nothing Then Return False
			aTag.Value = aValue
			Return True
		End Function

		Public Overridable ReadOnly Property RangeTolerance() As CValueInterval
			Get
				Return CProcessTag.cInterval
			End Get
		End Property
#End Region

#Region "Triggers"
		''' <summary>Registers the trigger on the named tags of a block; False if a tag is missing.</summary>
		Public Function Register(ByVal aBlockKey As CProcessKey, ByVal astrTagNames() As String, ByVal aTrigger As CProcessTrigger, ByVal abLast As Boolean) As Boolean
			Return ForEachTag(aBlockKey, astrTagNames, aTrigger, True)
		End Function

		Public Function Deregister(ByVal aBlockKey As CProcessKey, ByVal astrTagNames() As String, ByVal aTrigger As CProcessTrigger, ByVal abLast As Boolean) As Boolean
			Return ForEachTag(aBlockKey, astrTagNames, aTrigger, False)
		End Function

		Private Function ForEachTag(ByVal aBlockKey As CProcessKey, ByVal astrTagNames() As String, ByVal aTrigger As CProcessTrigger, ByVal abAdd As Boolean) As Boolean
			Dim aBlock As CProcessBlock = GetBlock(aBlockKey)
			If aBlock Is Nothing OrElse aTrigger Is Nothing Then Return False
			Dim bResult As Boolean = True
			For Each strName As String In astrTagNames
				Dim aTag As CProcessTag = aBlock.GetTag(strName)
				If aTag Is Nothing Then
					bResult = False
				ElseIf abAdd Then
					aTag.AddTrigger(aTrigger)
				Else
					aTag.RemoveTrigger(aTrigger)
				End If
			Next
			Return bResult
		End Function
#End Region

#Region "Server keys"
		''' <summary>Asks the server for the server key of every tag, then lets it set up the connected state.</summary>
		Public Sub ReadServerTransId()
			For Each aTag As CProcessTag In AllTags()
				aTag.TransId = m_Provider.GetTransId(aTag.Block.Name, aTag.Name, aTag.TypeCode, aTag.TransId)
			Next
			m_Provider.InitASR()
		End Sub

		Public Sub ClearServerTransId()
			For Each aTag As CProcessTag In AllTags()
				If Not aTag.TransId Is Nothing Then aTag.TransId.ServerKey = String.Empty
			Next
		End Sub

		Public ReadOnly Property TransIdArray() As CProcessTransIdArray
			Get
				Dim aArray As New CProcessTransIdArray
				For Each aTag As CProcessTag In AllTags()
					aArray.Add(aTag.TransId)
				Next
				Return aArray
			End Get
		End Property

		''' <summary>The transaction id given out last.</summary>
		Public ReadOnly Property MaxTransId() As IProcessTransId
			Get
				Return m_MaxTransId
			End Get
		End Property
#End Region

#Region "Orders"
		Public Function GetAsyncReadOrder(ByVal aTags As CProcessTagList, ByVal aClient As CProcessOrderClient, ByVal aTransArgs() As Object) As CProcessOrder
			Return CreateOrder(aTags, aClient, True, aTransArgs)
		End Function

		Public Function GetAsyncWriteOrder(ByVal aTags As CProcessTagList, ByVal aClient As CProcessOrderClient, ByVal aTransArgs() As Object) As CProcessOrder
			Return CreateOrder(aTags, aClient, False, aTransArgs)
		End Function

		Private Function CreateOrder(ByVal aTags As CProcessTagList, ByVal aClient As CProcessOrderClient, ByVal abRead As Boolean, ByVal aTransArgs() As Object) As CProcessOrder
			If aTags Is Nothing Then Return Nothing
			Dim aOrder As CProcessOrder = m_Provider.CreateProcessOrder()
			If Not aOrder Is Nothing Then aOrder.Create(aTags, aClient, abRead, aTransArgs)
			Return aOrder
		End Function

		Public Function AsyncReadTagList(ByVal aTags As CProcessTagList, ByVal aClient As CProcessOrderClient, ByVal aTransArgs() As Object) As Boolean
			Return ConfirmAndPost(GetAsyncReadOrder(aTags, aClient, aTransArgs))
		End Function

		Public Function AsyncWriteTagList(ByVal aTags As CProcessTagList, ByVal aClient As CProcessOrderClient, ByVal aTransArgs() As Object) As Boolean
			Return ConfirmAndPost(GetAsyncWriteOrder(aTags, aClient, aTransArgs))
		End Function

		Private Function ConfirmAndPost(ByVal aOrder As CProcessOrder) As Boolean
			If aOrder Is Nothing Then Return False
			ConfirmOrder(aOrder)
			Return PostOrder(aOrder)
		End Function

		''' <summary>Hands the order to the server. An order the server cancels at once is completed here.</summary>
		Public Function PostOrder(ByVal aOrder As CProcessOrder) As Boolean
			If aOrder Is Nothing Then Return False
			Dim nState As CProcessOrder.eState
			If aOrder.IsRead Then
				nState = m_Provider.ReadProcessOrder(aOrder, AddressOf OrderProcessed)
			Else
				nState = m_Provider.WriteProcessOrder(aOrder, AddressOf OrderProcessed)
			End If
			If nState = CProcessOrder.eState.Cancel Then OrderProcessed(aOrder)
			Return True
		End Function

		Private Sub OrderProcessed(ByVal aOrder As CProcessOrder)
			If Not aOrder.SetDone() Then Return
			ResponseOrder(aOrder)
			If Not aOrder.Client Is Nothing Then aOrder.Client.Done(aOrder)
			OrderCompleted(aOrder)
		End Sub

		''' <summary>Keeps the order until it is responded to or completed; returns the number kept.</summary>
		Protected Overridable Function ConfirmOrder(ByVal aOrder As CProcessOrder) As Integer
			SyncLock m_ConfirmedOrders
				m_ConfirmedOrders(aOrder) = aOrder.InvokeId
				Return m_ConfirmedOrders.Count
			End SyncLock
		End Function

		Protected Overridable Sub ResponseOrder(ByVal aOrder As CProcessOrder)
			SyncLock m_ConfirmedOrders
				m_ConfirmedOrders.Remove(aOrder)
			End SyncLock
		End Sub

		Protected Overridable Sub OrderCompleted(ByVal aOrder As CProcessOrder)
			SyncLock m_ConfirmedOrders
				m_ConfirmedOrders.Remove(aOrder)
			End SyncLock
		End Sub
#End Region

	End Class

End Namespace
