Imports MIDETRA.DTM.Model.CommunicationModel
Imports MIDETRA.DTM.Model.ChannelModel
Imports ICS.Libraries.Core
Imports ICS.Libraries.Virtdatabase
Imports ICS.Libraries.IpcNet
Imports ICS.Libraries.ProcessModel
Imports ICS.Libraries.EventLog
Imports System.Collections
Imports MIDETRA.DTM.Model.DataModel
Imports MIDETRA.DTM.PrivateFunctions
Imports System.Diagnostics
Imports System.Windows.Forms

''' <summary>
''' This class do managing the download interaction over different communication 
''' links (serial, msg, ...)
''' </summary>
''' <remarks></remarks>
Public MustInherit Class CTransServer
	Inherits CVirtualTransServer
	Implements MIDETRA.DTM.Model.DataModel.IDependParseProvider
	Implements IDeviceProvider
	Implements ICommunicationRemote

	''' <summary>Connection enumeration</summary>
	Public Enum eConnectState
		''' <summary>
		''' This is the initial state, until StartCommunication runs.
		''' </summary>
		csNotConnected = 0
		''' <summary>
		''' StopCommunication sets this state.
		''' </summary>
		csVirtual = 1
		csConnected = 2
	End Enum

	''' <summary>
	''' This table is set only inside CreateCommunicationModule, around ReadServerTransId.
	''' </summary>
	Private m_ParamTable As CSDCParameterTable = Nothing			' for Downloading/Uploading BufferParameterElements to the com-device
	Private m_ConnectState As eConnectState = eConnectState.csNotConnected
	Private m_ProgressManager As CProgressManager = Nothing
	''' <summary>
	''' This table maps ServerInvokeId to each running CAsyncCommandList. Entries are added in
	''' ExecuteCommandList and removed in ExecuteCompleted.
	''' </summary>
	Private m_CurrentExecuted As Hashtable = New Hashtable
	Private m_LanguageTable As CLanguageTable = Nothing			' activated language table
	Private m_ICSyncControl As Control = Nothing
	''' <summary>
	''' This setting controls whether ExecuteAsyncGroup validates. openConnection sets it and
	''' closeConnection resets it.
	''' </summary>
	Private m_nValidateType As TValidateType = TValidateType.csValidationNotStarted
	''' <summary>
	''' This field is Nothing before CreateCommunicationModule and after StopCommunication. Read
	''' and write orders check for it.
	''' </summary>
	Protected m_ComModule As CZenvitecCommunicationModule = Nothing
	Protected m_ChannelModule As CZenvitecChannelModule = Nothing

	Private Event ICommunication_ReadAsyncEvent As ReadResultEventHandler Implements ICommunication.ReadAsyncEvent
	Private Event ICommunication_WriteAsyncEvent As CommunicationResultEventHandler Implements ICommunication.WriteAsyncEvent
	Private Event ICommunication_ErrorAsyncEvent As CommunicationResultEventHandler Implements ICommunication.ErrorAsyncEvent
	Private Event ICommunicationRemote_OnDisconnect As ICommunicationRemote.OnDisconnectEventHandler Implements ICommunicationRemote.OnDisconnect
	Private Event ICommunicationRemote_CreateEventStream As ICommunicationRemote.CreateEventStreamEventHandler Implements ICommunicationRemote.CreateEventStream

	Sub New()

	End Sub

	''' <summary>Calls error events for all communication items</summary>
	''' <param name="aItems">Communication items</param>
	Private Sub RaiseErrorEvents(ByVal aItems As ICommunicationItemEventArgs())
		If aItems Is Nothing Then Exit Sub
		Dim i As Integer
		For i = 0 To aItems.Length - 1
			' An exception from a handler is traced, and the remaining items are still raised.
			Try
				RaiseEvent ICommunication_ErrorAsyncEvent(aItems(i))
			Catch ex As Exception
				CTraceLog.TraceErrorExceptionCC(Me.EventLog, ex)
			End Try
		Next i
	End Sub

	''' <summary>Calls write events for all communication items</summary>
	''' <param name="aItems">Communication items</param>
	Private Sub RaiseWriteEvents(ByVal aItems As ICommunicationItemEventArgs())
		If aItems Is Nothing Then Exit Sub
		Dim i As Integer
		For i = 0 To aItems.Length - 1
			Try
				RaiseEvent ICommunication_WriteAsyncEvent(aItems(i))
			Catch ex As Exception
				CTraceLog.TraceErrorExceptionCC(Me.EventLog, ex)
			End Try
		Next i
	End Sub

	''' <summary>Calls read events for all read items</summary>
	''' <param name="aItems">Read items</param>
	Private Sub RaiseReadEvents(ByVal aItems As IReadItemEventArgs())
		If aItems Is Nothing Then Exit Sub
		Dim i As Integer
		For i = 0 To aItems.Length - 1
			Try
				RaiseEvent ICommunication_ReadAsyncEvent(aItems(i))
			Catch ex As Exception
				CTraceLog.TraceErrorExceptionCC(Me.EventLog, ex)
			End Try
		Next i
	End Sub

	Private Function SyncPrivateFunctionReadCallback(ByVal aTransClient As CTransClient, ByVal aOrder As CProcessOrder) As Boolean
		' A canceled order raises no events at all, neither results nor errors.
		If aOrder.IsCanceled Then Return True

		Dim aErrors As ICommunicationItemEventArgs() = Nothing
		Dim aReads As IReadItemEventArgs() = Nothing
		CType(aOrder, CCommandOrder).GetReadItems(aReads, aErrors)
		' GetReadItems must set both arrays, because their lengths are read directly. Two
		' reads and one error give a stream of 3 events.
		Dim aCount As Integer = aReads.Length + aErrors.Length
		If aCount = 0 Then Return True

		' The stream is announced with the total count before any event, and all reads come
		' before all errors.
		RaiseEvent ICommunicationRemote_CreateEventStream(aCount)
		RaiseReadEvents(aReads)
		RaiseErrorEvents(aErrors)
		Return True
	End Function

	Private Function PrivateFunctionReadCallback(ByVal aTransClient As CTransClient, ByVal aOrder As CProcessOrder) As Boolean
		If Not m_ICSyncControl Is Nothing Then
			If m_ICSyncControl.InvokeRequired Then
				' The delegate is created once per instance and reused. Invoke blocks the
				' calling thread until the read events have been raised on the thread that
				' owns m_ICSyncControl.
				Static pReadCallback As CTransClient.DispatchDelegate = New CTransClient.DispatchDelegate(AddressOf SyncPrivateFunctionReadCallback)
				m_ICSyncControl.Invoke(pReadCallback, New Object() {aTransClient, aOrder})
			Else
				SyncPrivateFunctionReadCallback(aTransClient, aOrder)
			End If
		Else
			SyncPrivateFunctionReadCallback(aTransClient, aOrder)
		End If
		Return True
	End Function

	Private Function SyncPrivateFunctionWriteCallback(ByVal aTransClient As CTransClient, ByVal aOrder As CProcessOrder) As Boolean
		If aOrder.IsCanceled Then Return True

		Dim aErrors As ICommunicationItemEventArgs() = Nothing
		Dim aWrites As ICommunicationItemEventArgs() = Nothing
		CType(aOrder, CCommandOrder).GetWriteItems(aWrites, aErrors)
		' GetWriteItems must set both arrays. The announced count covers writes plus errors,
		' and writes are raised first.
		Dim aCount As Integer = aWrites.Length + aErrors.Length
		If aCount = 0 Then Return True

		RaiseEvent ICommunicationRemote_CreateEventStream(aCount)
		RaiseWriteEvents(aWrites)
		RaiseErrorEvents(aErrors)
		Return True
	End Function

	Private Function PrivateFunctionWriteCallback(ByVal aTransClient As CTransClient, ByVal aOrder As CProcessOrder) As Boolean
		If Not m_ICSyncControl Is Nothing Then
			If m_ICSyncControl.InvokeRequired Then
				' The delegate is created once per instance and reused. Invoke blocks the
				' calling thread until the write events have been raised on the thread that
				' owns m_ICSyncControl.
				Static pWriteCallback As CTransClient.DispatchDelegate = New CTransClient.DispatchDelegate(AddressOf SyncPrivateFunctionWriteCallback)
				m_ICSyncControl.Invoke(pWriteCallback, New Object() {aTransClient, aOrder})
			Else
				SyncPrivateFunctionWriteCallback(aTransClient, aOrder)
			End If
		Else
			SyncPrivateFunctionWriteCallback(aTransClient, aOrder)
		End If
		Return True
	End Function

	''' <summary>
	''' Creates the async command list
	''' </summary>
	''' <param name="aCmdType"></param>
	''' <param name="aOrder"></param>
	''' <param name="apCallback"></param>
	''' <param name="anRes">Result if method failed</param>
	''' <returns>Async command list or null if failed</returns>
	''' <remarks>anRes has no meaning if result is not null</remarks>
	Private Function CreateAsyncCommandList(ByVal aCmdType As CCommand.eType, ByVal aOrder As CProcessOrder, ByVal apCallback As CProcessOrder.ProcessCallbackDelegate, ByRef anRes As CProcessOrder.eState) As CAsyncCommandList
		Dim aList As CAsyncCommandList
		Dim aOrderIdList As CProcessTransIdList
		Dim aCmdList As CCommandList
		aOrderIdList = aOrder.TransIdList
		aCmdList = m_ComModule.GetMultiCommands(aOrderIdList, aCmdType)
		' An order without any command is canceled as coNoCommand. anRes is set only on the
		' paths that return Nothing.
		If aCmdList Is Nothing OrElse aCmdList.Count = 0 Then
			anRes = CancelCommandOrder(aOrder, apCallback, CCommandOrder.eResponseCode.coNoCommand)
			Return Nothing
		End If
		aList = CAsyncCommandList.CreateFrom(aCmdList, aOrder, apCallback)
		' A failure to build the async list is reported as coValidateFailed, not as
		' coNoCommand.
		If aList Is Nothing Then
			anRes = CancelCommandOrder(aOrder, apCallback, CCommandOrder.eResponseCode.coValidateFailed)
			'I do not like this way to check if a list of commands is completely empty or has at least a read/write command in it.
			'For the moment we have no alternative. Therefore, a special error code "No Command" has been created.
			Return Nothing
		End If
		Return aList
	End Function

	Private Function CreateValidateCommandList(ByVal aOrder As CProcessOrder, ByVal apCallback As CProcessOrder.ProcessCallbackDelegate, ByRef anRes As CProcessOrder.eState) As CAsyncCommandList
		Dim aList As CAsyncCommandList
		Dim aOrderIdList As CProcessTransIdList
		Dim aCmdList As CCommandList

		' A suspended order cannot be validated and is canceled right away.
		If aOrder.Suspended > 0 Then
			anRes = CancelCommandOrder(aOrder, apCallback, CCommandOrder.eResponseCode.coValidateFailed)
			Return Nothing
		End If
		aOrderIdList = aOrder.TransIdList
		' Validation always builds read commands, whatever command type the caller asked for.
		aCmdList = m_ComModule.GetCommands(aOrderIdList, CCommand.eType.ctRead)
		If aCmdList Is Nothing OrElse aCmdList.Count = 0 Then
			anRes = CancelCommandOrder(aOrder, apCallback, CCommandOrder.eResponseCode.coValidateFailed)
			Return Nothing
		End If
		aList = CAsyncCommandList.CreateFrom(aCmdList, aOrder, apCallback)
		If aList Is Nothing Then
			anRes = CancelCommandOrder(aOrder, apCallback, CCommandOrder.eResponseCode.coValidateFailed)
			Return Nothing
		End If
		Return aList
	End Function

	''' <summary>
	''' Cancels process order and calls the callback with an error code
	''' </summary>
	''' <param name="aOrder"></param>
	''' <param name="apCallback"></param>
	''' <param name="anErrorCode"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Protected Function CancelCommandOrder(ByVal aOrder As CProcessOrder, ByVal apCallback As CProcessOrder.ProcessCallbackDelegate, ByVal anErrorCode As CCommandOrder.eResponseCode) As CProcessOrder.eState
		Dim aMirror As CMirror
		aMirror = Me.Mirror
		aMirror.CancelCommandOrder(aOrder, anErrorCode)
		Return CProcessOrder.eState.Cancel
	End Function

	''' <summary>Cancels a given list</summary>
	''' <param name="aAsyncCommandList"></param>
	''' <param name="anErrorCode">Error code</param>
	''' <returns></returns>
	Protected Function CancelCommandList(ByVal aAsyncCommandList As CAsyncCommandList, ByVal anErrorCode As CCommandOrder.eResponseCode) As CProcessOrder.eState
		Return CancelCommandOrder(aAsyncCommandList.Order, aAsyncCommandList.Callback, anErrorCode)
	End Function

	''' <summary>
	''' Executes a given command list
	''' </summary>
	''' <param name="aAsyncCommandList">The command list to execute</param>
	''' <returns>The state of the list</returns>
	Protected Function ExecuteCommandList(ByVal aAsyncCommandList As CAsyncCommandList) As CProcessOrder.eState
		Dim bOk As Boolean

		' The list is registered in m_CurrentExecuted only after StartCommunicate succeeds.
		' Registration happens before the read or write starts, so CancelTransaction,
		' abortAllAsync and ExecuteCompleted can find it. Hashtable.Add throws if the same
		' ServerInvokeId is already running.
		bOk = m_ComModule.StartCommunicate(aAsyncCommandList)
		If bOk Then
			Dim aOrder As CProcessOrder = aAsyncCommandList.Order
			aOrder.SetWaitProcessed()
			m_CurrentExecuted.Add(aAsyncCommandList.ServerInvokeId, aAsyncCommandList)
			If aOrder.IsRead Then
				bOk = ReadCommandList(aAsyncCommandList)
			Else
				bOk = WriteCommandList(aAsyncCommandList)
			End If
			' If the read or write fails after start, the list stays registered and the order
			' is not canceled here.
			If Not bOk Then Return CProcessOrder.eState.WaitingAndPending
		End If
		' Only a failed StartCommunicate reaches this cancel with coCommError.
		If Not bOk Then
			Return CancelCommandList(aAsyncCommandList, CCommandOrder.eResponseCode.coCommError)
		End If
		Return CProcessOrder.eState.Waiting
	End Function

	''' <summary>Executes a given process order</summary>
	''' <param name="aOrder">The process order to execute</param>
	''' <returns>The state of the order.</returns>
	Protected Function ExecuteProcessOrder(ByVal aCmdType As CCommand.eType, ByVal aOrder As CProcessOrder, ByVal apCallback As CProcessOrder.ProcessCallbackDelegate) As CProcessOrder.eState
		Dim aDoOrder As COrder = aOrder
		Dim aList As CAsyncCommandList
		' This is the result if list creation fails without setting anRes.
		Dim anResult As CProcessOrder.eState = CProcessOrder.eState.Cancel
		aList = Nothing
		' Orders without a validate type use the requested command type. All other orders go
		' through the validation read.
		If aDoOrder.ValidateType = COrder.eValidateType.None Then
			aList = CreateAsyncCommandList(aCmdType, aOrder, apCallback, anResult)
		Else
			aList = CreateValidateCommandList(aOrder, apCallback, anResult)
		End If
		If aList Is Nothing Then
			Return anResult
		End If
		Return ExecuteCommandList(aList)
	End Function

	''' <summary>Executes a given statement to the device</summary>
	''' <param name="aCmdType">The command type</param>
	''' <param name="aStatement">The statement</param>
	Protected Sub ExecuteAsyncGroup(ByVal aCmdType As CCommand.eType, ByVal aStatement As CCommandStatement)
		Dim aFlowClass As New CCommandFlowClass
		Dim nRes As CCommandOrder.eResponseCode = CCommandOrder.eResponseCode.coSuccess
		Dim aMirror As CMirror = Me.Mirror
		If aFlowClass.Create(aCmdType, aStatement) Then
			Dim strInvokeId As String = Guid.NewGuid.ToString
			' Only the first group call after openConnection with csValidationNotYet
			' validates. After that the state becomes csValidationNotDown and later calls skip
			' validation. Every other state validates on each call.
			Dim bValidate As Boolean = (m_nValidateType <> TValidateType.csValidationNotDown)
			If m_nValidateType = TValidateType.csValidationNotYet Then m_nValidateType = TValidateType.csValidationNotDown
			If aCmdType = CCommand.eType.ctRead Then
				nRes = aMirror.ReadCommandFlowClass(strInvokeId, aFlowClass, bValidate, AddressOf PrivateFunctionReadCallback)
			Else
				nRes = aMirror.WriteCommandFlowClass(strInvokeId, aFlowClass, bValidate, AddressOf PrivateFunctionWriteCallback)
			End If
		Else
			' A statement that cannot be turned into a flow class is reported as a wrong
			' number of values.
			nRes = CCommandOrder.eResponseCode.coInvNumOfValues
		End If
		' A failure is reported as one error event per server key of the statement, with
		' translated text. No event stream is announced first.
		If nRes <> CCommandOrder.eResponseCode.coSuccess Then
			Dim aText As String = aMirror.GetDictonaryText(CCommandOrder.GetResponseCodeKey(nRes))
			Dim aError As CProcessTagErrorCode = New CProcessTagErrorCode(nRes, CProcessTagErrorCode.eTier.tError, aText)
			RaiseErrorEvents(CCommunicationItem.CreateFrom(aStatement.ServerKeys, aError))
		End If
	End Sub

	''' <summary>Enabels or disables the registration for a given control</summary>
	''' <param name="anContext">The context</param>
	''' <param name="aTrigger">The trigger to allow</param>
	''' <returns>The result</returns>
	Protected Function RegisterGlobalUpdate(ByVal anContext As CParameter.eControlingContext, ByVal aTrigger As CProcessTrigger) As Boolean
		Dim aMirror As CMirror
		If aTrigger Is Nothing Then Return False
		aMirror = Me.Mirror
		Return aMirror.RegisterGlobalUpdate(anContext, aTrigger)
	End Function

	''' <summary>Enabels or disables the registration for a given control</summary>
	''' <param name="anContext">The context</param>
	''' <param name="aTrigger">The trigger to allow</param>
	''' <returns>The result</returns>
	Protected Function DeregisterGlobalUpdate(ByVal anContext As CParameter.eControlingContext, ByVal aTrigger As CProcessTrigger) As Boolean
		Dim aMirror As CMirror
		If aTrigger Is Nothing Then Return False
		aMirror = Me.Mirror
		Return aMirror.DeregisterGlobalUpdate(anContext, aTrigger)
	End Function

	''' <summary>Starts the communication to the device</summary>
	''' <param name="aModelBase"></param>
	''' <returns></returns>
	Protected Function StartCommunication(ByVal aModelBase As CModelBase) As Boolean
		Dim aMirror As CMirror

		aMirror = Me.Mirror
		' The connected state and a fresh progress manager are set before OnConnectDevice
		' receives this server. Transaction callbacks made from there are therefore accepted.
		m_ConnectState = eConnectState.csConnected
		m_ProgressManager = New CProgressManager
		Return aMirror.OnConnectDevice(aModelBase, Me)
	End Function

	''' <summary>
	''' This function is called to indicate that the GUI does loose connection. No
	''' termination possible.
	''' </summary>
	''' <remarks></remarks>
	Protected Sub OnTerminateGUI()
           ' False tells clients that the connection was lost on the GUI side and cannot be
           ' terminated.
           RaiseEvent ICommunicationRemote_OnDisconnect(False)
	End Sub

	''' <summary>This method will be called as soon as a list has been completed</summary>
	''' <param name="aAsyncCommandList">The command list which has been completed</param>
	''' <param name="aResult">The result</param>
	''' <returns>True if succeded, False if error occured</returns>
	Protected Overridable Function ExecuteCompleted(ByVal aAsyncCommandList As CAsyncCommandList, ByVal aResult As CCommandList.eTransResult) As Boolean
		Dim bOk As Boolean
		' Both StopCommunicate and Invoke always run, because And does not short-circuit. The
		' list is unregistered even when either fails.
		bOk = m_ComModule.StopCommunicate(aAsyncCommandList)
		m_CurrentExecuted.Remove(aAsyncCommandList.ServerInvokeId)
		bOk = bOk And aAsyncCommandList.Invoke(aResult)
		' Any result other than Success reports False, even if stopping and invoking worked.
		If Not bOk OrElse aResult <> CCommandList.eTransResult.Success Then
			Return False
		End If
		Return True
	End Function

	''' <summary>Inits the module in the connected state</summary>
	''' <returns></returns>
	Protected Overrides Function InitASR() As Boolean
		Dim aMirror As CMirror
		If Not MyBase.InitASR Then Return False
		aMirror = Me.Mirror
		aMirror.NotifyGlobalValidate(CCallContext.eAction.Download)
		Return True
	End Function

	''' <summary>Reads the values of the process order in the device</summary>
	''' <param name="aOrder">The order to read from</param>
	''' <returns>The state of the order after command</returns>
	Protected Overrides Function ReadProcessOrder(ByVal aOrder As CProcessOrder, ByVal apCallback As CProcessOrder.ProcessCallbackDelegate) As CProcessOrder.eState
		' Sync-registered orders, and all orders while no communication module exists, are
		' handled by the base class.
		If aOrder.IsSyncRegistered OrElse m_ComModule Is Nothing Then Return MyBase.ReadProcessOrder(aOrder, apCallback)
		Return ExecuteProcessOrder(CCommand.eType.ctRead, aOrder, apCallback)
	End Function

	''' <summary>Writes the values of the process order to the device</summary>
	''' <param name="aOrder">The order to write</param>
	''' <returns>The state of the order after command</returns>
	Protected Overrides Function WriteProcessOrder(ByVal aOrder As CProcessOrder, ByVal apCallback As CProcessOrder.ProcessCallbackDelegate) As CProcessOrder.eState
		' Sync-registered orders, and all orders while no communication module exists, are
		' handled by the base class.
		If aOrder.IsSyncRegistered OrElse m_ComModule Is Nothing Then Return MyBase.WriteProcessOrder(aOrder, apCallback)
		Return ExecuteProcessOrder(CCommand.eType.ctWrite, aOrder, apCallback)
	End Function

	''' <summary>
	''' Cancels an transaction
	''' </summary>
	''' <param name="astrInvokeId">The id of the transaction</param>
	''' <returns></returns>
	''' <remarks></remarks>
	Protected Overrides Function CancelTransaction(ByVal astrInvokeId As String) As Boolean
		Dim aList As CAsyncCommandList
		' Hashtable.Item returns Nothing for an unknown id, so unknown or finished
		' transactions are ignored. The result is always True.
		aList = m_CurrentExecuted.Item(astrInvokeId)
		If Not aList Is Nothing Then CancelExecutingCommandList(aList)
		Return True
	End Function

	''' <summary>Gets a translated name</summary>
	''' <param name="astrKey">The key of the name</param>
	''' <returns>The translated text (or astrKey if not defined)</returns>
	Public Function GetLanguageText(ByVal astrKey As String) As String
		Dim aMirror As CMirror = Me.Mirror
		' A language table set while no mirror existed takes precedence over the mirror's
		' dictionary.
		If Not m_LanguageTable Is Nothing OrElse aMirror Is Nothing Then
			Return CMirror.GetDictonaryText(m_LanguageTable, astrKey)
		Else
			Return aMirror.GetDictonaryText(astrKey)
		End If
	End Function

	''' <summary>Gets a translated name</summary>
	''' <param name="astrKey">The key of the name</param>
	''' <returns>The translated text (or astrKey if not defined)</returns>
	Public Function GetAllDictonaryText(ByVal astrKey As String) As String
		Dim aMirror As CMirror = Me.Mirror
		If Not m_LanguageTable Is Nothing OrElse aMirror Is Nothing Then
			Return CMirror.GetAllDictonaryText(m_LanguageTable, astrKey)
		Else
			Return aMirror.GetAllDictonaryText(astrKey)
		End If
	End Function

	''' <summary>Gets a list of texts from a given disctionary</summary>
	''' <param name="aDictionary">The dictionary (or empty)</param>
	''' <param name="aKeys">The keys to get the values for</param>
	''' <returns>The texts or the keys</returns>
	Public Function GetDictionaryTexts(ByVal aDictionary As String, ByVal aKeys As String()) As String()
		' An empty key array gives an empty result, since aValues(-1) has zero elements.
		Dim aValues(aKeys.Length - 1) As String
		Dim i As Integer = 0
		For i = 0 To aKeys.Length - 1
			' Only an empty dictionary name selects the all-dictionary lookup. Any other name
			' uses the active language, and the name itself is not used.
			If aDictionary = String.Empty Then
				aValues(i) = GetAllDictonaryText(aKeys(i))
			Else
				aValues(i) = GetLanguageText(aKeys(i))
			End If
		Next i
		Return aValues
	End Function

	''' <summary>Creates the communication server from this mirror server</summary>
	Public Function CreateCommunicationModule() As Boolean
		Dim aModelBase As CModelBase
		Dim aComBase As CCommunicationBase
		Dim aMirror As CMirror
		Dim aTransIdArray As CProcessTransIdArray
		Dim aValidateParamList As CProcessTagList

		aModelBase = Me.CreateModelBase
		If Not aModelBase.Open Then Return False
		aComBase = aModelBase.CreateCommunicationBase
		If aComBase Is Nothing Then
			aModelBase.Close()
			Return False
		End If
		If Not aComBase.Open Then
			CTraceLog.TraceErrorCC(Me.EventLog, "Error opening communication database {0}", aComBase.Name)
			aModelBase.Close()
			Return False
		End If
		m_ComModule = aModelBase.CreateCommunicationModule
		If m_ComModule Is Nothing Then
			aModelBase.Close()
			Return False
		End If
		' The function name serves as the result variable. The model base is closed on every
		' path after a successful Open.
		CreateCommunicationModule = False
		If m_ComModule.Create(aComBase) Then
			aMirror = Me.Mirror
			' m_ParamTable exists only while ReadServerTransId runs. GetTransId resolves
			' server keys only during that call.
			m_ParamTable = New CSDCParameterTable(aModelBase, m_ComModule.Protocol)
			aMirror.ReadServerTransId()
			m_ParamTable = Nothing
			aTransIdArray = Me.Mirror.TransIdArray
			If m_ComModule.Init(aComBase, aTransIdArray) Then
				aValidateParamList = aMirror.ValidateParamList
				' Without a validate parameter list the device cannot be validated, so
				' creation fails.
				CreateCommunicationModule = Not aValidateParamList Is Nothing
				If Not CreateCommunicationModule Then
					CTraceLog.TraceErrorCC(Me.EventLog, "Validating the device is not possible")
				End If
			End If
			' On any failure after Create, StopCommunication clears the module and raises
			' OnDisconnect(True).
			If CreateCommunicationModule Then CreateCommunicationModule = StartCommunication(aModelBase)
			If Not CreateCommunicationModule Then StopCommunication()
		End If
		aModelBase.Close()
		Return CreateCommunicationModule
	End Function

	''' <summary>Creates the communication server from this mirror server</summary>
	Public Function CreateChannelModule() As Boolean
		Dim aModelBase As CModelBase
		Dim aChnBase As CChannelBase

		aModelBase = Me.CreateModelBase
		If Not aModelBase.Open Then Return False
		aChnBase = aModelBase.CreateChannelBase
		If aChnBase Is Nothing Then
			aModelBase.Close()
			Return False
		End If
		If Not aChnBase.Open Then
			CTraceLog.TraceErrorCC(Me.EventLog, "Error opening channel database {0}", aChnBase.Name)
			aModelBase.Close()
			Return False
		End If
		m_ChannelModule = aModelBase.CreateChannelModule()
		If m_ChannelModule Is Nothing Then
			aModelBase.Close()
			Return False
		End If
		CreateChannelModule = False
		' AndAlso means Init runs only after Create has succeeded.
		If m_ChannelModule.Create(aChnBase) AndAlso m_ChannelModule.Init(aChnBase) Then
			CreateChannelModule = True
		End If
		aModelBase.Close()
		Return CreateChannelModule
	End Function

	''' <summary>Stops the communication and frees communication server</summary>
	Public Function StopCommunication() As Boolean
		Dim aMirror As CMirror
		' The module and progress manager are cleared, and the state becomes virtual, before
		' the mirror and clients are told of the disconnect.
		m_ComModule = Nothing
		m_ConnectState = eConnectState.csVirtual
		m_ProgressManager = Nothing
		aMirror = Me.Mirror
		aMirror.OnDisconnectDevice()
           ' True marks a disconnect from this side. OnTerminateGUI raises False.
           RaiseEvent ICommunicationRemote_OnDisconnect(True)
		Return True
	End Function

	''' <summary>Get the async command list for reading</summary>
	''' <param name="astrInvokeId">A unique invoke id</param>
	''' <param name="abReadChilds">True if child groups should be included</param>
	''' <returns>The command list</returns>
	Public Function GetReadValidatedCommandList(ByVal astrInvokeId As String, ByVal astrGroupPath As String, ByVal abReadChilds As Boolean) As CAsyncCommandList
		Dim aOrder As COrder
		Dim aMirror As CMirror = Me.Mirror

		aOrder = aMirror.GetReadGroupValidatedOrder(astrInvokeId, astrGroupPath, abReadChilds)
		If aOrder Is Nothing Then Return Nothing
		Dim anResult As CProcessOrder.eState = CProcessOrder.eState.Unknown
		' A validated order always yields read commands, the same as in the write variant.
		If aOrder.ValidateType = COrder.eValidateType.None Then
			Return CreateAsyncCommandList(CCommand.eType.ctRead, aOrder, Nothing, anResult)
		Else
			Return CreateValidateCommandList(aOrder, Nothing, anResult)
		End If
	End Function

	''' <summary>Get the async command list for writing</summary>
	''' <param name="astrInvokeId">A unique order id for the server step</param>
	''' <param name="astrGroupPath">The path of the group to write</param>
	''' <param name="abWriteChilds">True if child groups should be included</param>
	''' <returns>The command list</returns>
	Public Function GetWriteValidatedCommandList(ByVal astrInvokeId As String, ByVal astrGroupPath As String, ByVal abWriteChilds As Boolean) As CAsyncCommandList
		Dim aOrder As COrder
		Dim aMirror As CMirror = Me.Mirror

		aOrder = aMirror.GetWriteGroupValidatedOrder(astrInvokeId, astrGroupPath, abWriteChilds)
		If aOrder Is Nothing Then Return Nothing
		Dim anResult As CProcessOrder.eState = CProcessOrder.eState.Unknown
		' A validated order yields read commands here too, not write commands.
		If aOrder.ValidateType = COrder.eValidateType.None Then
			Return CreateAsyncCommandList(CCommand.eType.ctWrite, aOrder, Nothing, anResult)
		Else
			Return CreateValidateCommandList(aOrder, Nothing, anResult)
		End If
	End Function

	''' <summary>Writes a group to the device</summary>
	''' <param name="astrInvokeId">A unique order id for the server step</param>
	''' <param name="astrGroupPath">The path of the group to write</param>
	''' <param name="abWriteChilds">True if child groups should be included</param>
	''' <returns>The result</returns>
	Public Function WriteGroup(ByVal astrInvokeId As String, ByVal astrGroupPath As String, ByVal abWriteChilds As Boolean) As Boolean
		Dim aMirror As CMirror = Me.Mirror
		WriteGroup = aMirror.WriteGroup(astrInvokeId, astrGroupPath, abWriteChilds)
	End Function


	''' <summary>Fires all context actions</summary>
	''' <param name="aAction"></param>
	Public Sub DoGlobalValidate(ByVal aAction As CCallContext.eAction)
		Dim aMirror As CMirror = Me.Mirror
		aMirror.DoGlobalValidate(aAction)
	End Sub

	''' <summary>
	''' Returns the connected channels
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Public ReadOnly Property ChannelModule() As CChannelModule
		Get
			Return m_ChannelModule
		End Get
	End Property

	''' <summary>Activates a given language</summary>
	''' <param name="anLCID"></param>
	''' <returns></returns>
	Public Overridable Function SetLanguage(ByVal anLCID As Integer) As Boolean
		Dim aModelBase As CModelBase
		Dim aComBase As CCommunicationBase
		Dim aChnBase As CChannelBase
		Dim aMirror As CMirror
		Dim aLanguageTable As CLanguageTable

		aModelBase = Me.CreateModelBase
		If Not aModelBase.Open Then Return False
		' The communication and channel bases are opened only for modules that exist, because
		' their language tables are needed below.
		If Not m_ComModule Is Nothing Then
			aComBase = aModelBase.CreateCommunicationBase
			If aComBase Is Nothing OrElse Not aComBase.Open Then
				aModelBase.Close()
				Return False
			End If
		End If
		If Not m_ChannelModule Is Nothing Then
			aChnBase = aModelBase.CreateChannelBase
			If aChnBase Is Nothing OrElse Not aChnBase.Open Then
				aModelBase.Close()
				Return False
			End If
		End If
		SetLanguage = aModelBase.OpenLanguage(anLCID)
		If SetLanguage Then
			aLanguageTable = aModelBase.LanguageTable
			aMirror = Me.Mirror
			' Without a mirror the table is kept locally for GetLanguageText. With a mirror
			' the local table is cleared so the mirror's dictionary is used.
			If aMirror Is Nothing Then
				m_LanguageTable = aLanguageTable
			Else
				m_LanguageTable = Nothing
				aMirror.SetLanguage(aLanguageTable)
				' The communication and channel modules each get their own language table from
				' the model base.
				If Not m_ComModule Is Nothing Then
					aLanguageTable = aModelBase.ComLanguageTable
					m_ComModule.SetLanguage(aLanguageTable)
				End If
				If Not m_ChannelModule Is Nothing Then
					aLanguageTable = aModelBase.ChannelLanguageTable
					m_ChannelModule.SetLanguage(aLanguageTable)
				End If
			End If
		End If
		aModelBase.Close()
		Return SetLanguage
	End Function

	''' <summary>connection state</summary>
	Public Overrides ReadOnly Property ConnectState() As Integer
		Get
			Return m_ConnectState
		End Get
	End Property

	''' <summary>creates orders when the a client wants to read or write</summary>
	''' <returns>The order</returns>
	Public Overrides Function CreateProcessOrder() As CProcessOrder
		' Each order starts from the mirror id of the mirror's highest transaction id.
		Return New CCommandOrder(Me.Mirror.MaxTransId.MirrorId, Me.Mirror)
	End Function

	''' <summary>save the read original values</summary>
	Public Overrides Function GetTransId(ByVal astrBlockName As String, ByVal astrTagAdress As String, ByVal aType As System.TypeCode, ByVal aTransId As IProcessTransId) As IProcessTransId
		' An undefined id is created by the base class and wrapped as a CSDCTransId.
		If Not aTransId.IsDefined Then
			Return New CSDCTransId(MyBase.GetTransId(astrBlockName, astrTagAdress, aType, aTransId))
		End If
		' Defined ids are changed only during ReadServerTransId in CreateCommunicationModule.
		' Outside that call they are returned unchanged.
		If m_ComModule Is Nothing Then Return aTransId
		If m_ParamTable Is Nothing Then Return aTransId
		Dim astrRefBlocks As String()
		Dim strServerKey As String
		Dim aMirror As CMirror
		astrRefBlocks = Nothing
		strServerKey = m_ParamTable.GetServerKey(astrBlockName, astrTagAdress, astrRefBlocks)
		' Blocks referenced by this parameter are registered with the mirror before the server
		' key is assigned.
		If Not astrRefBlocks Is Nothing AndAlso astrRefBlocks.Length > 0 Then
			aMirror = Me.Mirror
			aMirror.AddComRefParams(aTransId, astrBlockName, astrRefBlocks)
		End If
		aTransId.ServerKey = strServerKey
		Return aTransId
	End Function

	Protected Overridable Function IDeviceProvider_Connect(ByVal astrProtcol As String) As Boolean Implements IDeviceProvider.Connect
		Return False
	End Function

	Protected Overridable Function IDeviceProvider_Disconnect() As Boolean Implements IDeviceProvider.Disconnect
		Return False
	End Function

	Protected Overridable Function IDeviceProvider_OnDoTransaction(ByVal aProgress As CCommunicationProgress) As Boolean Implements IDeviceProvider.OnDoTransaction
		' Progress is tracked only while connected. m_ProgressManager exists only between
		' StartCommunication and StopCommunication.
		If (m_ConnectState <> eConnectState.csConnected) Then Return False
		Return m_ProgressManager.StartTransaction(aProgress)
	End Function

	Protected Overridable Function IDeviceProvider_OnTransactionDone(ByVal aProgress As CCommunicationProgress) As Boolean Implements IDeviceProvider.OnTransactionDone
		' Finished transactions are ignored unless connected, matching OnDoTransaction.
		If (m_ConnectState <> eConnectState.csConnected) Then Return False
		Return m_ProgressManager.TransactionFinished(aProgress)
	End Function

	Protected Overridable Sub IDeviceProvider_CancelPendingTransaction(ByVal aOrder As COrder) Implements IDeviceProvider.CancelPendingTransaction
	End Sub

	''' <summary>Creates a SDC depend parser and opens the model base (not async)</summary>
	''' <returns>A depend parser or nothing if not possible</returns>
	Private Function IDependParseProvider_Create() As CZenvitecDependParser Implements MIDETRA.DTM.Model.DataModel.IDependParseProvider.Create
		Dim aModelBase As CProcessModelBase = Me.CreateModelBase
		Dim aMirror As CMirror

		If Not aModelBase.Open Then Return Nothing
		aMirror = Me.Mirror
		IDependParseProvider_Create = aMirror.CreateParser(aModelBase, True)
		' The model base stays open when a parser is returned. IDependParseProvider_Completed
		' closes it through the parser.
		If IDependParseProvider_Create Is Nothing Then aModelBase.Close()
	End Function

	''' <summary>Signalizes the end of the parsing</summary>
	''' <param name="aParser"></param>
	Private Sub IDependParseProvider_Completed(ByVal aParser As CZenvitecDependParser) Implements IDependParseProvider.Completed
		Dim aMirror As CMirror = Me.Mirror
		aMirror.ParseCompleted(aParser)
		' The mirror is told first, and the model base opened in IDependParseProvider_Create
		' is closed afterwards.
		aParser.CloseModelBase()
	End Sub

	Private Sub ICommunication_abortAllAsync() Implements ICommunication.abortAllAsync
		Dim aKeys As New ArrayList
		' The keys are copied first, so the loop stays valid if cancelling removes entries
		' from m_CurrentExecuted.
		aKeys.AddRange(m_CurrentExecuted.Keys)

		For i As Integer = 0 To aKeys.Count - 1
			Dim key As String = aKeys.Item(i)
			Dim list As CAsyncCommandList = m_CurrentExecuted.Item(key)
			' Only lists marked IsPrivateFunc are aborted. Other running lists are left alone.
			If Not list Is Nothing AndAlso list.IsPrivateFunc Then CancelExecutingCommandList(list)
		Next
	End Sub

	Private Property ICommunication_invokeControl() As System.Windows.Forms.Control Implements ICommunication.invokeControl
		Get
			Return m_ICSyncControl
		End Get
		Set(ByVal Value As System.Windows.Forms.Control)
			m_ICSyncControl = Value
		End Set
	End Property

	Private Sub ICommunication_readAsync(ByVal a_strItem As String) Implements ICommunication.readAsync
		Me.ICommunication_readAsyncGroup(New String() {a_strItem})
	End Sub

	Private Sub ICommunication_readAsync(ByVal a_strRequestParameters() As String, ByVal a_strRequestParameterValues() As String, ByVal a_strItem As String) Implements ICommunication.readAsync
		Me.ICommunication_readAsyncGroup(a_strRequestParameters, a_strRequestParameterValues, New String() {a_strItem})
	End Sub

	Private Sub ICommunication_readAsyncGroup(ByVal a_strItems() As String) Implements ICommunication.readAsyncGroup
		ExecuteAsyncGroup(CCommand.eType.ctRead, New CCommandStatement(a_strItems, Nothing))
	End Sub

	Private Sub ICommunication_readAsyncGroup(ByVal a_strRequestParameters() As String, ByVal a_strRequestParameterValues() As String, ByVal a_strItems() As String) Implements ICommunication.readAsyncGroup
		Dim values As CProcessValue() = CCommandOrder.Convert(a_strRequestParameterValues)
		Dim aCommand As CMultiEnumeratedStatement = New CMultiEnumeratedStatement(a_strRequestParameters, values, _
		 New CCommandStatement(a_strItems, Nothing))
		ExecuteAsyncGroup(CCommand.eType.ctRead, aCommand)
	End Sub

	Private Sub ICommunication_readCompleteDeviceAsync(ByVal a_ProgressDelegate As ProgressDelegate) Implements ICommunication.readCompleteDeviceAsync
		Dim aMirror As CMirror = Me.Mirror
		Dim aInvokeId As String = Guid.NewGuid.ToString
		aMirror.ReadGroup(aInvokeId, String.Empty, True, New CPrivateFunctionsProgress(aInvokeId, a_ProgressDelegate))
	End Sub

	Public Sub writeAsync(ByVal a_strItem As String, ByVal a_strValue As String) Implements ICommunication.writeAsync
		ICommunication_writeAsyncGroup(New String() {a_strItem}, New String() {a_strValue})
	End Sub

	Private Sub ICommunication_writeAsyncGroup(ByVal a_strItems() As String, ByVal a_strValues() As String) Implements ICommunication.writeAsyncGroup
		Dim values As CProcessValue() = CCommandOrder.Convert(a_strValues)
		ExecuteAsyncGroup(CCommand.eType.ctWrite, New CCommandStatement(a_strItems, values))
	End Sub

	Private Sub ICommunication_writeCompleteDeviceAsync(ByVal a_ProgressDelegate As ProgressDelegate) Implements ICommunication.writeCompleteDeviceAsync
		Dim aMirror As CMirror = Me.Mirror
		Dim aInvokeId As String = Guid.NewGuid.ToString
		aMirror.WriteGroup(aInvokeId, String.Empty, True, New CPrivateFunctionsProgress(aInvokeId, a_ProgressDelegate))
	End Sub

	Private Function ICommunication_openConnection(ByVal anValidate As TValidateType) As Boolean Implements ICommunication.openConnection
		' Opening is refused unless the server is connected. The validate type is stored
		' before OpenConnection so the next group call uses it.
		If m_ConnectState <> eConnectState.csConnected Then Return False
		m_nValidateType = anValidate
		Return OpenConnection()
	End Function

	Private Sub ICommunication_closeConnection() Implements ICommunication.closeConnection
		' The validate type is reset even when the server is not connected. CloseConnection
		' runs only when connected.
		m_nValidateType = TValidateType.csValidationNotStarted
		If m_ConnectState = eConnectState.csConnected Then CloseConnection()
	End Sub

	Protected MustOverride Function OpenConnection() As Boolean
	Protected MustOverride Sub CloseConnection()
	Protected MustOverride Function ReadCommandList(ByVal aCommandList As CAsyncCommandList) As Boolean
	Protected MustOverride Function WriteCommandList(ByVal aCommandList As CAsyncCommandList) As Boolean
	Protected MustOverride Function CancelExecutingCommandList(ByVal aCommandList As CAsyncCommandList) As Boolean

End Class
