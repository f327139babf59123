' Stand-in for the library MIDETRA.DTM.Model.CommunicationModel (communication bases, modules,
' commands and response codes): a small working replacement written for this project.
Imports ICS.Libraries.Core
Imports ICS.Libraries.EventLog
Imports ICS.Libraries.ProcessModel
Imports MIDETRA.DTM.Model.DataModel

Namespace MIDETRA.DTM.Model.CommunicationModel

	''' <summary>A device's answer to a command: communication status, device status and command responses.</summary>
	Public Class CResponseCode
		Inherits CProcessTagErrorCode

		''' <summary>A communication status makes a PROC_ERROR, a device status a PROC_DEVICEERROR and a
		''' command response a PROC_ALERT; all 0 is success.</summary>
		Public Sub New(ByVal anCommunicationStatus As Integer, ByVal anDeviceStatus As Integer, ByVal anCommandResponse() As Integer, ByVal astrText As String)
			MyBase.New(FirstFailure(anCommunicationStatus, anDeviceStatus, anCommandResponse), eTier.Device, astrText, _
					   ClassOf(anCommunicationStatus, anDeviceStatus, anCommandResponse), anCommandResponse, anCommunicationStatus, anDeviceStatus)
		End Sub

		Private Shared Function FirstFailure(ByVal anCommunicationStatus As Integer, ByVal anDeviceStatus As Integer, ByVal anCommandResponse() As Integer) As Integer
			If anCommunicationStatus <> 0 Then Return anCommunicationStatus
			If anDeviceStatus <> 0 Then Return anDeviceStatus
			For Each nResponse As Integer In anCommandResponse
				If nResponse <> 0 Then Return nResponse
			Next
			Return 0
		End Function

		Private Shared Function ClassOf(ByVal anCommunicationStatus As Integer, ByVal anDeviceStatus As Integer, ByVal anCommandResponse() As Integer) As eClass
			If anCommunicationStatus <> 0 Then Return eClass.PROC_ERROR
			If anDeviceStatus <> 0 Then Return eClass.PROC_DEVICEERROR
			If FirstFailure(0, 0, anCommandResponse) <> 0 Then Return eClass.PROC_ALERT
			Return eClass.PROC_OK
		End Function
	End Class

	''' <summary>The communication part of a model: a database file of the model's kind whose
	''' _COMMANDS table (ServerKey, Command, Access) lists what the device understands.</summary>
	Public MustInherit Class CCommunicationBase
		Inherits CModelFile

		Protected Sub New(ByVal aDatabase As CModelDatabase, ByVal astrProtocol As String)
			MyBase.New(aDatabase, astrProtocol)
		End Sub
	End Class

	Public Class CZenvitecCommunicationBase
		Inherits CCommunicationBase

		Public Sub New(ByVal aDatabase As CModelDatabase, ByVal astrProtocol As String)
			MyBase.New(aDatabase, astrProtocol)
		End Sub
	End Class

	Public MustInherit Class CCommunicationModule
	End Class

	''' <summary>Builds the commands of orders for the server keys its communication base defines.</summary>
	Public Class CZenvitecCommunicationModule
		Inherits CCommunicationModule

		Private m_EventLog As IEventLog
		Private m_Base As CZenvitecCommunicationBase = Nothing
		Private m_Access As New Hashtable
		Private m_LanguageTable As CLanguageTable = Nothing

		Public Sub New(ByVal aEventLog As IEventLog)
			m_EventLog = aEventLog
		End Sub

		Public Function Create(ByVal aBase As CCommunicationBase) As Boolean
			m_Base = TryCast(aBase, CZenvitecCommunicationBase)
			Return Not m_Base Is Nothing AndAlso m_Base.ModelDatabase.IsOpen
		End Function

		''' <summary>One command per server key of the ids that the base defines.</summary>
		Public Function Init(ByVal aBase As CCommunicationBase, ByVal aTransIds As CProcessTransIdArray) As Boolean
			Dim aCommands As DataTable = aBase.ModelDatabase.Table("_COMMANDS")
			If aCommands Is Nothing Then
				CTraceLog.TraceErrorCC(m_EventLog, "no _COMMANDS in {0}", aBase.Name)
				Return False
			End If
			m_Access.Clear()
			For i As Integer = 0 To aTransIds.Count - 1
				Dim strKey As String = aTransIds(i).ServerKey
				For Each aRow As DataRow In aCommands.Rows
					If strKey <> String.Empty AndAlso CModelDatabase.Item(aRow, "ServerKey") = strKey Then m_Access(strKey) = CModelDatabase.Item(aRow, "Access")
				Next
			Next
			m_LanguageTable = aBase.LanguageTable
			Return True
		End Function

		Public ReadOnly Property Protocol() As String
			Get
				Return m_Base.Protocol
			End Get
		End Property

		''' <summary>Response texts come from this table's _STRING texts.</summary>
		Public Sub SetLanguage(ByVal aLanguageTable As CLanguageTable)
			m_LanguageTable = aLanguageTable
		End Sub

		Private Function Allows(ByVal astrKey As String, ByVal aType As CCommand.eType) As Boolean
			If astrKey Is Nothing OrElse Not m_Access.Contains(astrKey) Then Return False
			Return DirectCast(m_Access(astrKey), String).Contains(If(aType = CCommand.eType.ctRead, "R", "W"))
		End Function

		''' <summary>
		''' A write gets one command per value. In a read, the ids that carry a value are request
		''' parameters: each read command of the others carries them all.
		''' </summary>
		Public Function GetMultiCommands(ByVal aIds As CProcessTransIdList, ByVal aType As CCommand.eType) As CCommandList
			Dim aKeys As New ArrayList
			Dim aValues As New ArrayList
			If aType = CCommand.eType.ctRead Then
				For i As Integer = 0 To aIds.Count - 1
					If Not aIds.Value(i) Is Nothing Then
						aKeys.Add(aIds(i).ServerKey)
						aValues.Add(aIds.Value(i))
					End If
				Next
			End If
			Dim aList As New CCommandList
			For i As Integer = 0 To aIds.Count - 1
				If aType = CCommand.eType.ctRead AndAlso Not aIds.Value(i) Is Nothing Then Continue For
				If Allows(aIds(i).ServerKey, aType) Then
					aList.Add(New CCommand(aIds(i).ServerKey, aType, i, aIds.Value(i), DirectCast(aKeys.ToArray(GetType(String)), String()), _
										   DirectCast(aValues.ToArray(GetType(CProcessValue)), CProcessValue()), m_LanguageTable))
				End If
			Next
			Return aList
		End Function

		''' <summary>One command of the type per id, without request parameters.</summary>
		Public Function GetCommands(ByVal aIds As CProcessTransIdList, ByVal aType As CCommand.eType) As CCommandList
			Dim aList As New CCommandList
			For i As Integer = 0 To aIds.Count - 1
				If Allows(aIds(i).ServerKey, aType) Then
					aList.Add(New CCommand(aIds(i).ServerKey, aType, i, aIds.Value(i), New String() {}, New CProcessValue() {}, m_LanguageTable))
				End If
			Next
			Return aList
		End Function

		Public Function StartCommunicate(ByVal aList As CAsyncCommandList) As Boolean
			Return Not m_Base Is Nothing AndAlso aList.Start()
		End Function

		Public Function StopCommunicate(ByVal aList As CAsyncCommandList) As Boolean
			Return aList.Stop()
		End Function
	End Class

	''' <summary>One command to the device for one server key, and the device's answer.</summary>
	Public Class CCommand
		Public Enum eType
			ctNone = 0
			ctRead = 1
			ctWrite = 2
		End Enum

		Private m_strServerKey As String
		Private m_nType As eType
		Private m_nIndex As Integer
		Private m_Value As CProcessValue
		Private m_strRequestKeys() As String
		Private m_RequestValues() As CProcessValue
		Private m_LanguageTable As CLanguageTable
		Private m_Response As CResponseCode = Nothing

		Public Sub New(ByVal astrServerKey As String, ByVal aType As eType, ByVal anIndex As Integer, ByVal aValue As CProcessValue, _
					   ByVal astrRequestKeys() As String, ByVal aRequestValues() As CProcessValue, ByVal aLanguageTable As CLanguageTable)
			m_strServerKey = astrServerKey
			m_nType = aType
			m_nIndex = anIndex
			m_Value = aValue
			m_strRequestKeys = astrRequestKeys
			m_RequestValues = aRequestValues
			m_LanguageTable = aLanguageTable
		End Sub

		Public ReadOnly Property ServerKey() As String
			Get
				Return m_strServerKey
			End Get
		End Property

		Public ReadOnly Property Type() As eType
			Get
				Return m_nType
			End Get
		End Property

		''' <summary>The index of the order's tag the command belongs to.</summary>
		Public ReadOnly Property Index() As Integer
			Get
				Return m_nIndex
			End Get
		End Property

		''' <summary>The value to write, or the value read.</summary>
		Public ReadOnly Property Value() As CProcessValue
			Get
				Return m_Value
			End Get
		End Property

		Public ReadOnly Property RequestKeys() As String()
			Get
				Return m_strRequestKeys
			End Get
		End Property

		Public ReadOnly Property RequestValues() As CProcessValue()
			Get
				Return m_RequestValues
			End Get
		End Property

		''' <summary>Nothing until the device answered.</summary>
		Public ReadOnly Property ResponseCode() As CResponseCode
			Get
				Return m_Response
			End Get
		End Property

		''' <summary>Takes the device's answer; its text is the _STRING text COMM_n, DEVICE_n or RESPONSE_n.</summary>
		Public Sub SetResponse(ByVal anCommunicationStatus As Integer, ByVal anDeviceStatus As Integer, ByVal anResponse As Integer, ByVal aValue As CProcessValue)
			Dim strKey As String = String.Empty
			If anCommunicationStatus <> 0 Then
				strKey = "COMM_" & anCommunicationStatus
			ElseIf anDeviceStatus <> 0 Then
				strKey = "DEVICE_" & anDeviceStatus
			ElseIf anResponse <> 0 Then
				strKey = "RESPONSE_" & anResponse
			End If
			Dim strText As String = strKey
			If strKey <> String.Empty AndAlso Not m_LanguageTable Is Nothing Then strText = m_LanguageTable.GetText("_STRING", strKey)
			m_Response = New CResponseCode(anCommunicationStatus, anDeviceStatus, New Integer() {anResponse}, strText)
			If Not aValue Is Nothing Then m_Value = aValue
		End Sub
	End Class

	Public Class CCommandList
		Inherits List(Of CCommand)

		Public Enum eTransResult
			Success = 0
			Failed = 1
			Canceled = 2
		End Enum
	End Class

	''' <summary>The commands of one order while they run; Invoke hands the answers to the order.</summary>
	Public Class CAsyncCommandList
		Inherits CCommandList

		Private m_Order As CProcessOrder
		Private m_pCallback As CProcessOrder.ProcessCallbackDelegate
		Private m_bRunning As Boolean = False

		Private Sub New(ByVal aOrder As CProcessOrder, ByVal apCallback As CProcessOrder.ProcessCallbackDelegate)
			m_Order = aOrder
			m_pCallback = apCallback
		End Sub

		''' <summary>Nothing without commands or order.</summary>
		Public Shared Function CreateFrom(ByVal aList As CCommandList, ByVal aOrder As CProcessOrder, ByVal apCallback As CProcessOrder.ProcessCallbackDelegate) As CAsyncCommandList
			If aList Is Nothing OrElse aList.Count = 0 OrElse aOrder Is Nothing Then Return Nothing
			Dim aAsync As New CAsyncCommandList(aOrder, apCallback)
			aAsync.AddRange(aList)
			Return aAsync
		End Function

		Public ReadOnly Property Order() As CProcessOrder
			Get
				Return m_Order
			End Get
		End Property

		Public ReadOnly Property Callback() As CProcessOrder.ProcessCallbackDelegate
			Get
				Return m_pCallback
			End Get
		End Property

		''' <summary>The invoke id of the order's transaction.</summary>
		Public ReadOnly Property ServerInvokeId() As String
			Get
				Return m_Order.InvokeId
			End Get
		End Property

		''' <summary>The third trans arg of the order.</summary>
		Public ReadOnly Property IsPrivateFunc() As Boolean
			Get
				Return m_Order.TransArgs.Length > 2 AndAlso CBool(m_Order.TransArgs(2))
			End Get
		End Property

		Friend Function Start() As Boolean
			SyncLock Me
				If m_bRunning Then Return False
				m_bRunning = True
				Return True
			End SyncLock
		End Function

		Friend Function [Stop]() As Boolean
			SyncLock Me
				Dim bWasRunning As Boolean = m_bRunning
				m_bRunning = False
				Return bWasRunning
			End SyncLock
		End Function

		''' <summary>
		''' Puts the answers (values of reads, response codes) into the order's tags; a command
		''' left unanswered gets communication status 1. A cancelled list cancels the order. Then
		''' the callback gets the order.
		''' </summary>
		Public Function Invoke(ByVal aResult As CCommandList.eTransResult) As Boolean
			For Each aCommand As CCommand In Me
				If aCommand.ResponseCode Is Nothing Then aCommand.SetResponse(1, 0, 0, Nothing)
				Dim aTag As CProcessTag = m_Order.Tags(aCommand.Index)
				aTag.ErrorCode = aCommand.ResponseCode
				If aCommand.Type = CCommand.eType.ctRead AndAlso aCommand.ResponseCode.IsSucceeded Then aTag.Value = aCommand.Value
			Next
			If aResult = eTransResult.Canceled Then m_Order.Cancel()
			If Not m_pCallback Is Nothing Then m_pCallback(m_Order)
			Return True
		End Function
	End Class

End Namespace
