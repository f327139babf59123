' Mirrors a device's parameter model and drives its group and parameter-list transfers. Each read
' or write entry point records the call origin in m_CallContext, marks the device as
' communicating, wraps the request in a transaction client and usually reads the validate list
' first. DoneValidate checks that list and hands over to the transaction, which starts the real
' read or write; that transfer ends in DoneOrder and the Done handlers. ConfirmInit parses the
' group, block, user-level and main tables and must run before GetParameter, Validate and the
' main-table lookups. The SDC table exists only between OnConnectDevice and OnDisconnectDevice,
' and cyclic reads run as scheduled jobs keyed by invoke id.
Imports ICS.Libraries.Core
Imports ICS.Libraries.ProcessModel
Imports ICS.Libraries.VirtDatabase
Imports ICS.Libraries.IpcNet
Imports MIDETRA.DTM.Model.DataModel
Imports IPC = ICS.Libraries.ProcessModel

Public MustInherit Class CMirror
  Inherits ICS.Libraries.ProcessModel.CProcessMirror
  Implements MIDETRA.DTM.Model.DataModel.IMirrorGlobalData
  Implements IFunctionNotify
  Implements IParameterNotify

#Region "Member Variables"
  ''' <summary>
  ''' Chooses how a group fills a controling list. vParam collects the group's own parameters
  ''' through BuildControlingParams. vTree walks the group tree, children included, through
  ''' BuildControling.
  ''' </summary>
  Private Enum eView
    vParam
    vTree
  End Enum

  ''' <summary>
  ''' ParseCompleted copies these four collections from the parser. CreateParser hands them back to
  ''' a new parser when abAdd is True. They stay Nothing until a parse has completed.
  ''' </summary>
  Private m_LabelTables As Hashtable = Nothing
  ''' <summary>
  ''' SetLanguage walks this table on every language switch and returns False while it is still
  ''' Nothing.
  ''' </summary>
  Private m_LangDependences As Hashtable = Nothing
  Private m_FuncDependences As Hashtable = Nothing
  Private m_Dependences As Hashtable = Nothing

  ''' <summary>
  ''' Stays Nothing until SetLanguage succeeds. Until then the dictionary lookups return their keys
  ''' unchanged and LanguageId is empty.
  ''' </summary>
  Private m_LanguageTable As CLanguageTable = Nothing
  ''' <summary>
  ''' Parsed in ConfirmInit when the main table opens. GetMainTableItems reads it without a null
  ''' check, so it depends on a successful init.
  ''' </summary>
  Private m_MainTable As CZenvitecDependTable = Nothing
  ''' <summary>
  ''' Overwritten every time ValidateParamList is read.
  ''' </summary>
  Private m_ValidateParamList As CProcessTagList = Nothing
  ''' <summary>
  ''' Taken from the model database at the end of ConfirmInit. Validate compares version-checked
  ''' parameters against it.
  ''' </summary>
  Private m_VersionRange As CProcessRange = Nothing
  ''' <summary>
  ''' Holds at most one job per invoke id, so StartReadGroupCyclic restarts an existing job instead
  ''' of adding a second. OnDisconnectDevice stops the whole scheduler.
  ''' </summary>
  Private m_JobScheduler As New CJobScheduler
  ''' <summary>
  ''' Built in ConfirmInit from the main table's global-validate row. ResolveTags checks it for
  ''' Nothing, but NotifyGlobalValidate and DoGlobalValidate call it directly.
  ''' </summary>
  Private m_GlobalValidate As CGlobalValidate = Nothing

  ''' <summary>
  ''' Built by CreateSDCTable during OnConnectDevice and reset to Nothing by CloseSDCTable on
  ''' disconnect, so SDC lookups return empty strings while no device is connected.
  ''' </summary>
  Private m_SDCTable As CZenvitecDependTable = Nothing

#End Region
#Region "Protected Member Variables"
  ''' <summary>
  ''' Assigned from the transfer server in the constructor and passed to every dependency parser by
  ''' CreateDependParser.
  ''' </summary>
  Protected m_DependParseProvider As IDependParseProvider
  ''' <summary>
  ''' The same server object as m_DependParseProvider. Every transfer entry point calls
  ''' OnDoTransaction on it, and DoneOrder, DoneReadGroup and StopReadGroupCyclic call
  ''' OnTransactionDone.
  ''' </summary>
  Protected m_DeviceProvider As IDeviceProvider

  ''' <summary>
  ''' Created and parsed in ConfirmInit. SetUserLevelFromUserRole maps user roles to level ids
  ''' through it.
  ''' </summary>
  Protected m_UserLevelTable As CUserLevelTable
  Protected m_nUserLevel As Integer
  ''' <summary>
  ''' Assigned only by the Environment property getter. SetLanguage, SetUserLevelFromUserRole,
  ''' SetInstanceInfo and the connect handlers use the field directly, so Environment must have been
  ''' read once before they run.
  ''' </summary>
  Protected m_Environment As CAppEnvironment = Nothing

  ''' <summary>
  ''' Each read and write entry point sets OriginAction here before marking the device as
  ''' communicating. Trigger writes also set it in IFunctionNotify_Notify.
  ''' </summary>
  Protected m_CallContext As New CCallContext
#End Region

#Region "Construktor"
  ''' <summary>
  ''' The server passed in is used as the base's server and as both the dependency-parse provider
  ''' and the device provider, so it has to implement both interfaces.
  ''' </summary>
  Public Sub New(ByVal aServer As CTransServer)
    MyBase.New(aServer)
    m_DependParseProvider = aServer
    m_DeviceProvider = aServer
  End Sub
#End Region

#Region "Abstract Functions"
  ''' <summary>
  ''' Called only from the Environment getter, the first time that property is read.
  ''' </summary>
  Protected MustOverride Function CreateEnvironment() As CAppEnvironment
  ''' <summary>
  ''' BuildParamListFromFlowClass calls this once per server key of a flow-class statement, with a
  ''' transfer id built from that key.
  ''' </summary>
  Protected MustOverride Function CreateIComParameter(ByVal aTransId As IPC.IProcessTransId) As IPC.CProcessTag
  ''' <summary>
  ''' ResolveTags calls this with the integer value of the main parameter
  ''' _MAIN.SUPRESS_FRAME_MESSAGES, and only when that parameter exists.
  ''' </summary>
  Protected MustOverride Sub SetLogErrorMode(ByVal anLogErrorsMode As Integer)
  ''' <summary>
  ''' Gate for WriteGroup and GetWriteGroupValidatedOrder. A False result stops the transfer before
  ''' the call context or the device state changes.
  ''' </summary>
  Protected MustOverride Function CheckGroupWriteCondition(ByVal aGroup As CGroup, ByVal abWriteChildren As Boolean, ByVal aProgress As CCommunicationProgress) As Boolean
  ''' <summary>
  ''' Gate for ReadGroup and GetReadGroupValidatedOrder, including every tick of a cyclic read. A
  ''' False result stops a cyclic job through ReadGroupScheduler.
  ''' </summary>
  Protected MustOverride Function CheckGroupReadCondition(ByVal aGroup As CGroup, ByVal abReadChildren As Boolean, ByVal aProgress As CCommunicationProgress) As Boolean
#End Region

#Region "CPP"
  ''' <summary>
  ''' Registers the trigger for every block entry of the list. A Nothing list counts as success, and
  ''' so does a list with no entries, which registers nothing.
  ''' </summary>
  Private Function RegisterControling(ByVal aParamList As CControlingParamList, ByVal aTrigger As CProcessTrigger) As Boolean
    If aParamList Is Nothing Then
      Return True
    End If

    Dim bResult As Boolean = True
    Dim aBlockKey As CProcessKey
    Dim aParamNames() As String
    For i As Integer = 0 To aParamList.Count - 1
      aBlockKey = aParamList.BlockKey(i)
      aParamNames = aParamList.ParamNames(i)
      ' And does not short-circuit, so the remaining entries are still registered after one fails,
      ' and the result is False if any failed. The last flag is True only on the final entry, e.g.
      ' entries 0, 1 and 2 pass False, False and True.
      bResult = bResult And Register(aBlockKey, aParamNames, aTrigger, (i = aParamList.Count - 1))
    Next
    Return bResult
  End Function

  ''' <summary>
  ''' Mirror of the registering overload: it deregisters every entry, ANDs the results, and treats
  ''' Nothing or an empty list as success.
  ''' </summary>
  Private Function DeregisterControling(ByVal aParamList As CControlingParamList, ByVal aTrigger As CProcessTrigger) As Boolean
    If aParamList Is Nothing Then
      Return True
    End If

    Dim bResult As Boolean = True
    Dim aBlockKey As CProcessKey
    Dim aParamNames() As String
    For i As Integer = 0 To aParamList.Count - 1
      aBlockKey = aParamList.BlockKey(i)
      aParamNames = aParamList.ParamNames(i)
      bResult = bResult And Deregister(aBlockKey, aParamNames, aTrigger, (i = aParamList.Count - 1))
    Next
    Return bResult
  End Function

  ''' <summary>
  ''' Builds a controling list from the group, if one is given, and from extra tags, registers the
  ''' trigger for it, and stores the list under a key made from context, client id and trigger so
  ''' that DeregisterControling can find it again. A Nothing trigger returns False before anything
  ''' is built.
  ''' </summary>
  Private Function RegisterControling(ByVal anContext As CParameter.eControlingContext, ByVal astrClientId As String, ByVal aTrigger As IPC.CProcessTrigger, ByVal group As CGroup, ByVal aView As eView, ByVal aParamList As IPC.CProcessTagList) As Boolean
    If aTrigger Is Nothing Then
      Return False
    End If

    'create control
    Dim aControl As New CControlingParamList(GetDeviceBlockList())
    If Not group Is Nothing Then
      If aView = eView.vParam Then
        group.BuildControlingParams(aControl, anContext)
      Else
        group.BuildControling(aControl, True, anContext)
      End If
    End If

    'add paramList
    Dim bSucceeded As Boolean = True
    ' Extra tags are appended after the group's entries. RegisterGlobalUpdate uses this to add the
    ' validate list to the tree view.
    If Not aParamList Is Nothing Then
      If aParamList.Count > 0 Then
        bSucceeded = aControl.Add(aParamList)
      End If
    End If

    'register control
    If Not RegisterControling(aControl, aTrigger) Then
      Return False
    End If

    ' A key that already exists keeps the list stored first. The trigger is still registered for
    ' the new list, but only the stored list is found and deregistered later.
    Dim strKey As String = CControlingParamList.CreateKey(anContext, astrClientId, aTrigger)
    If Not m_ControlingList.Contains(strKey) Then
      m_ControlingList.Add(strKey, aControl)
    End If
    Return True
  End Function
#End Region

#Region "Trigger ExtendedState"
  ''' <summary>
  ''' Counts value updates on the state-trigger parameter and writes the value back so that
  ''' subscribers see a change. It wraps instead of growing past Integer.MaxValue.
  ''' </summary>
  Private Sub IncTriggerState()
    Dim dValue As Double
    Dim aValue As CProcessValue = m_StateTrigger.Value
    aValue.GetValue(dValue)
    ' For example, 2147483646 becomes 2147483647. On the next call the value is no longer below
    ' Integer.MaxValue, so it restarts at 0.
    If dValue < Integer.MaxValue Then
      dValue = dValue + 1
    Else
      dValue = 0
    End If
    aValue.SetValue(dValue)
    m_StateTrigger.Value = aValue
  End Sub
#End Region
#Region "Read Group: validate -> providerCmd, no validate -> providerCmd"
  ''' <summary>
  ''' Core group read used by the public overloads and by the scheduler. It returns True once the
  ''' first asynchronous step has been posted, not when the data has arrived; the result comes later
  ''' through DoneValidate, DoneOrder and DoneReadGroup.
  ''' </summary>
  Private Function ReadGroup(ByVal astrInvokeId As String, ByVal aGroup As CGroup, ByVal abReadChilds As Boolean, ByVal abValidate As Boolean, ByVal abIsComplete As Boolean, ByVal abIsPrivateFunc As Boolean, ByVal aProgress As CCommunicationProgress, ByVal aJob As CScheduledJob) As Boolean
    If Not CheckGroupReadCondition(aGroup, abReadChilds, aProgress) Then Return False

    ' Static locals in an instance method live once per object, so these delegates bound to Me are
    ' created on the first call and then reused by later reads of the same mirror.
    Static pOnValidateParamListSucceeded As New CTransClient.DispatchDelegate(AddressOf OnValidateParamListSucceeded)
    Static pOnValidateParamListFailed As New CTransClient.DispatchDelegate(AddressOf OnValidateParamListFailed)
    Static pDoneReadGroup As New CTransClient.DispatchDelegate(AddressOf DoneReadGroup)

    'Validiere die Parameterliste
    Dim aValidateList As CProcessTagList = Nothing
    ' With validation requested, a Nothing validate list aborts before the call context or the
    ' device state is touched.
    If abValidate Then
      aValidateList = ValidateParamList
      If aValidateList Is Nothing Then Return False
    End If

    ' Set before OnDoTransaction, so the origin is recorded even if the device then refuses the
    ' transaction.
    m_CallContext.OriginAction = CCallContext.eAction.caGroupRead

    'Markiere die Das Device als 'communicating'
    If Not m_DeviceProvider.OnDoTransaction(aProgress) Then
      Return False
    End If

    'erstelle die Transaction des Clients
    Dim aTransClient As CTransGroup = CreateTransGroup(pOnValidateParamListSucceeded, pOnValidateParamListFailed, pDoneReadGroup, astrInvokeId, aGroup, abReadChilds, CGroup.eTransDirection.Read, aJob)

    ' A job is passed only by the scheduler, so the progress is marked cyclic for timed reads and
    ' one-time otherwise.
    aProgress.IsCyclic = (Not aJob Is Nothing)
    ' Without validation, or with an empty validate list, the group read starts directly. If the
    ' group yields no parameters, OnValidateParamListSucceeded returns False after the device has
    ' already been marked as communicating.
    If abValidate = False OrElse aValidateList.Count = 0 Then
      'Keine Parameter vorhanden; Abgeschlossen
      Return OnValidateParamListSucceeded(aTransClient, abIsComplete, abIsPrivateFunc, aProgress)
    End If

    'Validiere
    Dim aValidateClient As New CProcessOrderClient(aTransClient, AddressOf DoneValidate)
    ' Validation type, completeness, private flag and progress travel inside the order. The
    ' order-based callbacks read them back from the COrder, for example IsComplete in
    ' OnValidateParamListSucceeded.
    Dim aValidateArgs() As Object = COrder.PackTransArgs(COrder.eValidateType.Read, abIsComplete, abIsPrivateFunc, aProgress)
    Return AsyncReadTagList(aValidateList, aValidateClient, aValidateArgs)
  End Function

  ''' <summary>
  ''' Builds a confirmed read order for the root group without starting it, and returns Nothing
  ''' wherever ReadGroup would return False. The transaction is created with New rather than
  ''' CreateTransGroup, so an override of CreateTransGroup and any job are not used here.
  ''' </summary>
  Private Function GetReadGroupValidatedOrder(ByVal astrInvokeId As String, ByVal aGroup As CGroup, ByVal abReadChilds As Boolean, ByVal abValidate As Boolean, ByVal abIsComplete As Boolean, ByVal abIsPrivateFunc As Boolean, ByVal aProgress As CCommunicationProgress) As CProcessOrder
    If Not CheckGroupReadCondition(aGroup, abReadChilds, aProgress) Then Return Nothing

    Static pOnValidateParamListSucceeded As New CTransClient.DispatchDelegate(AddressOf OnValidateParamListSucceeded)
    Static pOnValidateParamListFailed As New CTransClient.DispatchDelegate(AddressOf OnValidateParamListFailed)
    Static pDoneReadGroup As New CTransClient.DispatchDelegate(AddressOf DoneReadGroup)

    ' Validiere die Parameterliste
    Dim aValidateList As CProcessTagList = Nothing
    If abValidate Then
      aValidateList = ValidateParamList
      If aValidateList Is Nothing Then Return Nothing
    End If

    m_CallContext.OriginAction = CCallContext.eAction.caGroupRead

    'Markiere die Das Device als 'communicating'
    If Not m_DeviceProvider.OnDoTransaction(aProgress) Then
      Return Nothing
    End If

    'erstelle die Transaction des Clients
    Dim aTransGroup As New CTransGroup(pOnValidateParamListSucceeded, pOnValidateParamListFailed, pDoneReadGroup, astrInvokeId, aGroup, abReadChilds, CGroup.eTransDirection.Read)
    Dim aOrderClient As CProcessOrderClient = Nothing
    Dim eValidateType As COrder.eValidateType = COrder.eValidateType.Read
    Dim aParamList As CProcessTagList = aValidateList
    ' Without validation, the order reads the group's own parameters and finishes in DoneOrder,
    ' with validation type None. Otherwise it reads the validate list and finishes in
    ' DoneValidate.
    If abValidate = False OrElse aValidateList.Count = 0 Then
      'Keine Parameter vorhanden; Abgeschlossen
      aOrderClient = New CProcessOrderClient(aTransGroup, AddressOf DoneOrder)
      eValidateType = COrder.eValidateType.None
      aParamList = aTransGroup.GetParamList(True)
    Else
      'Validiere
      aOrderClient = New CProcessOrderClient(aTransGroup, AddressOf DoneValidate)
    End If

    ' The order is always marked complete and non-private and is confirmed before it is returned.
    ' The caller must start it.
    Return GetConfirmedAsyncOrder(aParamList, aOrderClient, True, eValidateType, CGroup.eTransDirection.Read, aProgress)
  End Function
#End Region

#Region "Write Group: validate -> providerCmd, no validate -> providerCmd"
  ''' <summary>
  ''' Core group write. Unlike ReadGroup it always validates first, reading the validate list
  ''' whenever that list has entries.
  ''' </summary>
  Private Function WriteGroup(ByVal astrInvokeId As String, ByVal aGroup As CGroup, ByVal abWriteChilds As Boolean, ByVal abIsComplete As Boolean, ByVal abIsPrivateFunc As Boolean, ByVal aProgress As CCommunicationProgress) As Boolean
    If Not CheckGroupWriteCondition(aGroup, abWriteChilds, aProgress) Then Return False

    Static pOnValidateParamListSucceeded As New CTransClient.DispatchDelegate(AddressOf OnValidateParamListSucceeded)
    Static pOnValidateParamListFailed As New CTransClient.DispatchDelegate(AddressOf OnValidateParamListFailed)
    Static pDoneWriteGroup As New CTransClient.DispatchDelegate(AddressOf DoneWriteGroup)

    'Validiere die Parameterliste
    Dim aValidateList As CProcessTagList = ValidateParamList
    If aValidateList Is Nothing Then Return False

    m_CallContext.OriginAction = CCallContext.eAction.caGroupWrite

    'Markiere die Das Device als 'communicating'
    If Not m_DeviceProvider.OnDoTransaction(aProgress) Then
      Return False
    End If

    'erstelle die Transaction des Clients
    Dim aTransClient As CTransGroup = CreateTransGroup(pOnValidateParamListSucceeded, pOnValidateParamListFailed, pDoneWriteGroup, astrInvokeId, aGroup, abWriteChilds, CGroup.eTransDirection.Write, Nothing)

    ' An empty validate list starts the write at once. A group without parameters then returns
    ' False from OnValidateParamListSucceeded.
    If aValidateList.Count = 0 Then
      'Keine Parameter vorhanden; Abgeschlossen
      Return OnValidateParamListSucceeded(aTransClient, abIsComplete, abIsPrivateFunc, aProgress)
    End If

    'Validiere
    Dim aValidateClient As New CProcessOrderClient(aTransClient, AddressOf DoneValidate)
    Dim aValidateArgs() As Object = COrder.PackTransArgs(COrder.eValidateType.Write, abIsComplete, abIsPrivateFunc, aProgress)
    ' Validation is a read of the validate list even for a write. The group's values are written
    ' only after DoneValidate accepts them.
    Return AsyncReadTagList(aValidateList, aValidateClient, aValidateArgs)
  End Function

  ''' <summary>
  ''' Builds a confirmed but unstarted order for writing the root group, mirroring
  ''' GetReadGroupValidatedOrder. Validation cannot be switched off here.
  ''' </summary>
  Private Function GetWriteGroupValidatedOrder(ByVal astrInvokeId As String, ByVal aGroup As CGroup, ByVal abWriteChilds As Boolean, ByVal abIsComplete As Boolean, ByVal abIsPrivateFunc As Boolean, ByVal aProgress As CCommunicationProgress) As CProcessOrder
    If Not CheckGroupWriteCondition(aGroup, abWriteChilds, aProgress) Then Return Nothing

    Static pOnValidateParamListSucceeded As New CTransClient.DispatchDelegate(AddressOf OnValidateParamListSucceeded)
    Static pOnValidateParamListFailed As New CTransClient.DispatchDelegate(AddressOf OnValidateParamListFailed)
    Static pDoneWriteGroup As New CTransClient.DispatchDelegate(AddressOf DoneWriteGroup)

    'Validiere die Parameterliste
    Dim aValidateList As CProcessTagList = ValidateParamList
    If aValidateList Is Nothing Then Return Nothing

    m_CallContext.OriginAction = CCallContext.eAction.caGroupWrite

    'Markiere die Das Device als 'communicating'
    If Not m_DeviceProvider.OnDoTransaction(aProgress) Then
      Return Nothing
    End If

    'erstelle die Transaction des Clients
    Dim aTransClient As New CTransGroup(pOnValidateParamListSucceeded, pOnValidateParamListFailed, pDoneWriteGroup, astrInvokeId, aGroup, abWriteChilds, CGroup.eTransDirection.Write)

    Dim aOrderClient As CProcessOrderClient = Nothing
    Dim eValidateType As COrder.eValidateType = COrder.eValidateType.Write
    Dim aParamList As CProcessTagList = aValidateList
    ' Nothing to validate: the returned order writes the group's parameters directly and finishes
    ' in DoneOrder.
    If aValidateList.Count = 0 Then
      'Keine Parameter vorhanden; Abgeschlossen
      aOrderClient = New CProcessOrderClient(aTransClient, AddressOf DoneOrder)
      eValidateType = COrder.eValidateType.None
      aParamList = aTransClient.GetParamList(True)
      Return GetConfirmedAsyncOrder(aParamList, aOrderClient, True, eValidateType, CGroup.eTransDirection.Write, aProgress)
    Else
      'Validiere
      aOrderClient = New CProcessOrderClient(aTransClient, AddressOf DoneValidate)
    End If

    ' The validating order reads the validate list, so its direction is Read although the group
    ' transfer it leads to is a write.
    Return GetConfirmedAsyncOrder(aParamList, aOrderClient, True, eValidateType, CGroup.eTransDirection.Read, aProgress)
  End Function
#End Region

#Region "Read Group Cyclic: validate -> providerCmd, no validate -> providerCmd"
  ''' <summary>
  ''' Job callback of StartReadGroupCyclic. The argument slots follow the array built there: invoke
  ''' id, group, read-children flag, progress and validate-once flag.
  ''' </summary>
  Private Function ReadGroupScheduler(ByVal aArgs() As Object, ByVal aJob As CScheduledJob, ByRef aNextStep As CScheduledJob.eNextStep) As CScheduledJob.eWorkState
    Dim astrInvokeId As String = DirectCast(aArgs(0), String)
    Dim aGroup As CGroup = DirectCast(aArgs(1), CGroup)
    Dim abReadChilds As Boolean = DirectCast(aArgs(2), Boolean)
    Dim aProgress As CCommunicationProgress = aArgs(3)
    'let it everytime validate, the faster validate in synchronize not work so be pessimisti
    '1 average + in super case
    'its necessary for context recognize
    Dim abValidateOnce As Boolean = DirectCast(aArgs(4), Boolean)
    Dim abValidate As Boolean = True
    ' Validation is skipped only when validate-once was requested and the job's signal is not
    ' Reset. For example, with validate-once False every tick validates; with validate-once True
    ' only ticks whose signal is Reset validate.
    If (abValidateOnce AndAlso aJob.SignalState <> CScheduledJob.eSignalState.Reset) Then
      abValidate = False
    End If
    ' Working means a read was posted. DoneReadGroup reports the end of the tick through
    ' aJob.WorkDone, continuing or discarding the job.
    If ReadGroup(astrInvokeId, aGroup, abReadChilds, abValidate, False, False, aProgress, aJob) Then
      Return CScheduledJob.eWorkState.Working
    End If
    'when read or validate  error, stop job
    aNextStep = CScheduledJob.eNextStep.Discard
    Return CScheduledJob.eWorkState.Done
  End Function
#End Region

  'Validate

  Private Function DoneValidate(ByVal aOrder As CProcessOrder) As Boolean
    ' Decides whether a finished validating read is acceptable. A failed or canceled transfer
    ' returns False without cancelling the command order, because the order already carries its
    ' error; a suspended order or values rejected by Validate cancel it with coValidateFailed.
    If aOrder Is Nothing Then Return False
    Dim aDoOrder As COrder = aOrder

    ' Any failed tag, a failed order error code or a canceled process counts as a failed
    ' validation, and each of them alone is enough.
    Dim bValidateFailed As Boolean = aOrder.IsAnyFailed OrElse _
                                     (aDoOrder.ErrorCode.IsFailed) OrElse aOrder.IsProcCanceled
    If bValidateFailed Then Return False

    ' A non-zero Suspended count is treated like a rejected validation, and the values are then
    ' not checked.
    Dim bCancel As Boolean = (aOrder.Suspended <> 0)
    If bCancel = False Then
      ' ValidateParamList rebuilds the list from the root group on each access, and Validate
      ' checks the values it holds at this moment.
      Dim aValidateList As CProcessTagList = ValidateParamList
      bCancel = Not Validate(aValidateList)
    End If

    If bCancel Then
      ' CancelCommandOrder only sets the error, and responds only for non-validating, non-private
      ' orders. A validating order is not answered here; the failure is passed on through
      ' OnValidateFailed and DoneOrder.
      CancelCommandOrder(aOrder, CCommandOrder.eResponseCode.coValidateFailed)
    End If

    Return (bCancel = False)
  End Function

  ''' <summary>
  ''' Completion callback of every validating order client. It always ends either in Synchronize or
  ''' in DoneOrder, so the device's communicating state is released on the failure path.
  ''' </summary>
  Private Sub DoneValidate(ByVal aOrder As CProcessOrder, ByVal aClient As IPC.IProcessObject)
    If aClient Is Nothing Then Exit Sub
    If aOrder Is Nothing Then
      Exit Sub
    End If

    ' A Nothing client or order leaves this handler before this point, so no Done handler runs and
    ' OnTransactionDone is not called for it.
    Dim bValidated As Boolean = DoneValidate(aOrder)

    Dim aTransClient As CTransClient = aClient
    Dim aDoOrder As COrder = aOrder

    If bValidated Then
      ' Global validation runs before the transaction continues. It uses the action stored in the
      ' order, so the dependent checks see the current values first.
      DoGlobalValidate(aDoOrder.CurrentAction)
      ' The transaction's answer replaces the validation result. If it cannot start the real
      ' transfer, the order goes to DoneOrder like a rejected validation.
      bValidated = aTransClient.OnValidateSucceeded(aOrder)
    Else
      aTransClient.OnValidateFailed(aOrder)
    End If

    If bValidated Then
      ' Synchronize turns the validating read into a write order and submits it through the
      ' provider.
      Synchronize(aOrder)
    Else
      ' Validation failed or the follow-up could not start, so the pending transaction is closed
      ' and the client is told that the order is complete.
      DoneOrder(aOrder, aClient)
    End If
  End Sub

  ''' <summary>
  ''' Final step for direct transfers and failed validations. It releases the pending transaction
  ''' and, except for cyclic jobs, the device's communicating state, then passes the order to the
  ''' client, whose completion delegate is one of the Done handlers.
  ''' </summary>
  Private Sub DoneOrder(ByVal aOrder As CProcessOrder, ByVal aClient As IPC.IProcessObject)
    Dim aTransClient As CTransClient = aClient
    Dim aDoOrder As COrder = aOrder

    ' The pending transaction is cancelled before the client is notified, so completion handlers
    ' never see it still pending.
    m_DeviceProvider.CancelPendingTransaction(aDoOrder)
    Dim aProgress As CCommunicationProgress = CCommunicationProgress.TryCast(aDoOrder.Progress)
    ' A cyclic job keeps the device marked as communicating between ticks. For jobs, DoneReadGroup
    ' and StopReadGroupCyclic call OnTransactionDone instead.
    If Not CTransGroup.IsCyclicJob(aTransClient) Then
      m_DeviceProvider.OnTransactionDone(aProgress)
    End If

    aTransClient.OnCompleteOrder(aOrder)
  End Sub

  ''' <summary>
  ''' Answers a cancelled command order unless it is sync-registered or already canceled. Calling
  ''' MyBase skips the MustConfirm check of this class's ResponseOrder override.
  ''' </summary>
  Private Sub ResponseCanceledOrder(ByVal aOrder As CProcessOrder)
    If aOrder.IsSyncRegistered Then Exit Sub
    If Not aOrder.IsCanceled Then
      MyBase.ResponseOrder(aOrder)
    End If
  End Sub

  'Validate Clients
  Private Function OnValidateParamListSucceeded(ByVal aTransClient As CTransClient, ByVal abIsComplete As Boolean, ByVal abIsPrivateFunc As Boolean, ByVal aProgress As IWorkProgress) As Boolean

    'prepare l4identtaglist
    Dim aParamList As CProcessTagList = aTransClient.GetParamList(True)
    ' Starts the real transfer after validation, or without it, using the transaction's full
    ' parameter list and a client that finishes in DoneOrder. An empty list returns False and
    ' posts nothing; the order-based overload turns that into a coCommError cancel.
    If aParamList.Count = 0 Then
      Return False
    End If

    Dim aDoClient As New CProcessOrderClient(aTransClient, AddressOf DoneOrder)
    Dim aTransArgs() As Object = COrder.PackTransArgs(COrder.eValidateType.None, abIsComplete, abIsPrivateFunc, aProgress)

    ' The transaction's direction, not the validating order, decides between reading and writing.
    ' A write therefore still starts here after a validating read.
    If aTransClient.Direction = CGroup.eTransDirection.Read Then
      Return AsyncReadTagList(aParamList, aDoClient, aTransArgs)
    Else
      Return AsyncWriteTagList(aParamList, aDoClient, aTransArgs)
    End If
  End Function

  ''' <summary>
  ''' Overload used as the transaction's success delegate. It recovers the completeness, private
  ''' flag and progress that the entry point packed into the validating order.
  ''' </summary>
  Private Function OnValidateParamListSucceeded(ByVal aTransClient As CTransClient, ByVal aOrder As CProcessOrder) As Boolean

    Dim aDoOrder As COrder = aOrder
    If Not OnValidateParamListSucceeded(aTransClient, aDoOrder.IsComplete, aDoOrder.IsPrivateFunc, aDoOrder.Progress) Then
      ' On failure the order gets coCommError. The Boolean result is what DoneValidate uses to
      ' choose DoneOrder instead of Synchronize.
      CancelCommandOrder(aOrder, CCommandOrder.eResponseCode.coCommError)
      Return False
    End If
    Return True
  End Function

  ''' <summary>
  ''' Failure delegate of the parameter-list transactions. The order gets a chance to replace the
  ''' failed validation with its own handling of the parameter list; only when it does so is the
  ''' failure treated as handled.
  ''' </summary>
  Private Function OnValidateParamListFailed(ByVal aTransClient As CTransClient, ByVal aOrder As CProcessOrder) As Boolean
    Dim aDoOrder As COrder = aOrder
    Dim aParamList As CProcessTagList = aTransClient.GetParamList(False)
    If Not aDoOrder.OverrideOnValidateFailed(aParamList) Then Return False
    'Group don't generate SUCCEEDED or FAILED  as response
    If Not aDoOrder.IsPrivateFunc Then
      ' Private-function orders are not reported as completed here, so their caller gets no
      ' completion from this path.
      OrderCompleted(aOrder)
    End If
    Return True
  End Function

  'CommandFlowClass

  Private Function OnValidateCommandFlowClassSucceeded(ByVal aTransClient As CTransClient, ByVal aProgress As IWorkProgress) As CCommandOrder.eResponseCode
    ' Starts the flow-class transfer and reports the outcome as a response code rather than a
    ' Boolean: coNoParameters for an empty list, coBusy when no order could be created, coSuccess
    ' when the order was posted and coCommError when posting failed.
    Dim aErrorCode As CCommandOrder.eResponseCode = CCommandOrder.eResponseCode.coSuccess

    'prepare paramlist
    Dim aParamList As CProcessTagList = aTransClient.GetParamList(False)
    If aParamList.Count = 0 Then
      Return CCommandOrder.eResponseCode.coNoParameters
    End If

    'ReadParamList
    Dim aClient As New CProcessOrderClient(aTransClient, AddressOf Me.DoneOrder)
    ' Flow-class orders are marked private and incomplete, so OnValidateParamListFailed does not
    ' call OrderCompleted for them.
    Dim aTransArgs() As Object = COrder.PackTransArgs(COrder.eValidateType.None, False, True, aProgress)

    'Read or write
    Dim aOrder As CProcessOrder = Nothing
    If aTransClient.Direction = CGroup.eTransDirection.Read Then
      aOrder = GetAsyncReadOrder(aParamList, aClient, aTransArgs)
    Else
      aOrder = GetAsyncWriteOrder(aParamList, aClient, aTransArgs)
    End If
    ' No order means the base could not create one at this time, reported as coBusy.
    If aOrder Is Nothing Then
      Return CCommandOrder.eResponseCode.coBusy
    End If

    'write FirstFlowCommand
    Dim aTrans As CTransCommandFlowClass = aTransClient
    Dim aFlowClass As CCommandFlowClass = aTrans.CommandFlowClass
    Dim aCommandOrder As CCommandOrder = aOrder
    ' The flow class's first command is attached before posting, so the order already carries it
    ' when it is sent.
    aCommandOrder.FirstCommand(aFlowClass)
    If PostOrder(aCommandOrder) Then
      Return CCommandOrder.eResponseCode.coSuccess
    End If

    Return CCommandOrder.eResponseCode.coCommError
  End Function

  ''' <summary>
  ''' Order-based overload used as the transaction's success delegate. Any code other than coSuccess
  ''' cancels the order with that code and returns False.
  ''' </summary>
  Private Function OnValidateCommandFlowClassSucceeded(ByVal aTransClient As CTransClient, ByVal aOrder As CProcessOrder) As Boolean
    Dim aDstErrorCode As CCommandOrder.eResponseCode

    Dim aDoOrder As COrder = aOrder
    aDstErrorCode = OnValidateCommandFlowClassSucceeded(aTransClient, aDoOrder.Progress)

    If aDstErrorCode = CCommandOrder.eResponseCode.coSuccess Then
      Return True
    End If

    CancelCommandOrder(aOrder, aDstErrorCode)
    Return False
  End Function

  ''' <summary>
  ''' Flow-class validation failures follow exactly the parameter-list failure path.
  ''' </summary>
  Private Function OnValidateCommandFlowClassFailed(ByVal aTransClient As CTransClient, ByVal aOrder As CProcessOrder) As Boolean
    Return OnValidateParamListFailed(aTransClient, aOrder)
  End Function

#Region "Helper Methods to create COrder Confirmed"
  ''' <summary>
  ''' Creates a read or write order through the base, without this class's overrides, confirms it
  ''' and returns it unstarted. A Nothing order from the base is returned as Nothing without
  ''' confirming.
  ''' </summary>
  Private Function GetConfirmedAsyncOrder(ByVal aParamList As CProcessTagList, ByVal aClient As CProcessOrderClient, ByVal abIsComplete As Boolean, _
                                          ByVal aValidate As COrder.eValidateType, ByVal anDirection As CGroup.eTransDirection, ByVal aProgress As CCommunicationProgress) As CProcessOrder
    Dim aOrder As CProcessOrder = Nothing
    If anDirection = CGroup.eTransDirection.Write Then
      ' The private flag is always False for orders built here.
      aOrder = MyBase.GetAsyncWriteOrder(aParamList, aClient, COrder.PackTransArgs(aValidate, abIsComplete, False, aProgress))
    Else
      aOrder = MyBase.GetAsyncReadOrder(aParamList, aClient, COrder.PackTransArgs(aValidate, abIsComplete, False, aProgress))
    End If
    If aOrder Is Nothing Then Return Nothing

    ' MyBase.ConfirmOrder skips this class's override, so the sync-registered, connect-state and
    ' MustConfirm checks are not applied to these orders.
    MyBase.ConfirmOrder(aOrder)
    Return aOrder
  End Function
#End Region

#Region "MainTableItems"
  ''' <summary>
  ''' Returns the named tag only if it is a CParameter. A Nothing block, a missing tag or another
  ''' tag type all give Nothing.
  ''' </summary>
  Private Function GetBlockParameter(ByVal aBlock As IPC.CProcessBlock, ByVal astrParamName As String) As CParameter
    If aBlock Is Nothing Then
      Return Nothing
    End If

    Dim aTag As IPC.CProcessTag = aBlock.GetTag(astrParamName)
    If TypeOf aTag Is CParameter Then
      Return DirectCast(aTag, CParameter)
    End If
    Return Nothing
  End Function

  ''' <summary>
  ''' Looks up a main-table parameter and reports through astrDepend the name its PARAMCLASS
  ''' property refers to. astrDepend is empty when the name is not defined, the parameter is missing
  ''' or PARAMCLASS holds no reference.
  ''' </summary>
  Private Function GetMainParameter(ByVal astrName As String, ByRef astrDepend As String) As CParameter
    astrDepend = String.Empty
    ' Names not known to the main parameter table return Nothing at once, without touching the
    ' blocks.
    Dim bIsDefined As Boolean = CMainParameterTable.IsDefined(astrName)
    If bIsDefined = False Then Return Nothing

    'Get Main MainParameter
    Dim aBlock As IPC.CProcessBlock = GetBlock(CMainParameterTable.BlockKey)
    Dim aParameter As CParameter = GetBlockParameter(aBlock, astrName)
    If aParameter Is Nothing Then
      Return Nothing
    End If

    Dim strParamClass As String
    strParamClass = aParameter.GetPropertyString("PARAMCLASS")
    ' Only reference values are followed; a plain PARAMCLASS value leaves astrDepend empty and the
    ' main parameter is returned as it is.
    If CZenvitecDependParser.IsParamRef(strParamClass) Then
      astrDepend = CZenvitecDependParser.GetNameFromRef(strParamClass)
    End If
    Return aParameter
  End Function
#End Region

#Region "Properties"

  ''' <summary>
  ''' Empty until a language table has been set through SetLanguage.
  ''' </summary>
  Protected ReadOnly Property LanguageId() As String
    Get
      If m_LanguageTable Is Nothing Then Return String.Empty
      Return m_LanguageTable.LanguageId
    End Get
  End Property
#End Region

#Region "Command FlowClass"
  ''' <summary>
  ''' Turns the flow class's current statement into a tag list with one ICom parameter per server
  ''' key. Any empty server key aborts with coSDCEmpty. A Nothing statement returns Nothing and
  ''' leaves anErrorCode at coSuccess.
  ''' </summary>
  Protected Function BuildParamListFromFlowClass(ByVal aCommandClass As CCommandFlowClass, ByRef anErrorCode As CCommandOrder.eResponseCode) As CProcessTagList
    anErrorCode = CCommandOrder.eResponseCode.coSuccess

    Dim aICommand As ICommandStatement = aCommandClass.CurrentStatement
    If aICommand Is Nothing Then
      Return Nothing 'coReadFailed 
    End If

    'build ParamList
    Dim astrServerKeys() As String = aICommand.ServerKeys
    Dim aValues() As CProcessValue = aICommand.Values

    Dim aParamList As New CProcessTagList
    ' Room is reserved for every key up front, e.g. three server keys reserve three entries.
    aParamList.Alloc(astrServerKeys.Length)

    Dim aTag As IPC.CProcessTag
    Dim aTransId As IPC.IProcessTransId
    For i As Integer = 0 To astrServerKeys.Length - 1
      ' An empty key aborts the whole list, even if earlier keys already produced tags.
      If astrServerKeys(i) = String.Empty Then
        anErrorCode = CCommandOrder.eResponseCode.coSDCEmpty
        Return Nothing
      End If
      aTransId = CSDCTransId.CreateFromServerKey(astrServerKeys(i))
      aTag = CreateIComParameter(aTransId)
      aParamList.Add(aTag)
    Next

    'halt everything if paramlist empty
    If aParamList.Count = 0 Then
      anErrorCode = CCommandOrder.eResponseCode.coNoParameters
      Return Nothing
    End If

    Return aParamList
  End Function
#End Region
#Region "Block List"
  ''' <summary>
  ''' Picks the blocks that count as device blocks. An empty list and a single block not named
  ''' _MAINPARAMTABLE are returned as they are. In the remaining cases a one-entry list holding
  ''' Blocks(1) is returned, so callers that take (0) get the second block.
  ''' </summary>
  Protected Function GetDeviceBlockList() As CProcessBlockList
    If Blocks.Count = 0 Then Return Blocks

    If Blocks.Count = 1 AndAlso _
       Blocks(0).Name <> "_MAINPARAMTABLE" Then Return Blocks

    'Bei mehr als einem Eintrag ist die Blockliste gültig
    Dim aGenericBlocks As New CProcessBlockList
    aGenericBlocks.Alloc(1, False)
    aGenericBlocks.Add(Blocks(1))
    Return aGenericBlocks

  End Function
#End Region

#Region "Zenvitec ModelDatabase"
  ''' <summary>
  ''' Unwraps the model base's model database to its underlying database. The casts assume the model
  ''' base and its database are of the derived types used here.
  ''' </summary>
  Protected Function GetZenvitecDatabase(ByVal aModelBase As IPC.CProcessModelBase) As CZenvitecDatabase
    Dim aDataModelBase As CModelBase = aModelBase
    Dim aZenvitecModelDatabase As CZenvitecModelDatabase = aDataModelBase.ModelDatabase
    Return aZenvitecModelDatabase.Database
  End Function

  ''' <summary>
  ''' Builds the SDC table on connect. A parser is created without the existing dependency
  ''' collections, the main table is opened to learn the primary protocol, and the SDC table opened
  ''' for that protocol is parsed into m_SDCTable. Any step that fails returns False and leaves
  ''' m_SDCTable unchanged.
  ''' </summary>
  Protected Function CreateSDCTable(ByVal aModelBase As CModelBase) As Boolean
    Dim aParser As CZenvitecDependParser = CreateParser(aModelBase, False)
    If aParser Is Nothing Then
      Return False
    End If

    Dim aMainTable As New CZenvitecMainTable
    If aMainTable.Open(aModelBase.ModelDatabase) = False Then
      Return False
    End If
    Dim aSDCTable As New CZenvitecSDCTable
    ' The SDC table depends on the main table's primary protocol, so the main table must open
    ' first.
    If aSDCTable.Open(aModelBase.ModelDatabase, aMainTable.PrimProtocol) = False Then
      Return False
    End If

    ' Success is judged only by whether the parser produced a table.
    m_SDCTable = aParser.ParseBlockLinkedTable(aSDCTable)
    Return (m_SDCTable Is Nothing) = False
  End Function
#End Region
#Region "open param table IPC.dll 160"
  ''' <summary>
  ''' Creation hook. It creates the joined tree table with the singleton block name as its only self
  ''' name, then creates the main block from MainBlockDesc.
  ''' </summary>
  Protected Overrides Function ConfirmCreate(ByVal aModelBase As IPC.CProcessModelBase) As Boolean
    Dim aDataModelBase As CModelBase = aModelBase
    Dim aZenvitecModelDatabase As CZenvitecModelDatabase = aDataModelBase.ModelDatabase
    Dim aDatabase As CZenvitecDatabase = aZenvitecModelDatabase.Database

    Dim strSelfNames(0) As String
    strSelfNames(0) = aZenvitecModelDatabase.SingletonBlockName
    ' A one-element array is needed because the table creator takes a list of self names.
    CZenvitecJoinedTreeTable.Create(aZenvitecModelDatabase, strSelfNames)

    'Create Main Param Table
    Return aDatabase.CreateMainBlock(MainBlockDesc)
  End Function

#End Region
#Region "Init Parser"
#Region "Init() : Parse SDC"
  ''' <summary>
  ''' Initialisation hook. It opens the block table, creates a parser, prepares every CGroup from
  ''' the parsed group and separator tables and every CBlock from its parsed depend table, then
  ''' builds the user-level table, the main table and the global validation, and copies the parser's
  ''' collections through ParseCompleted. Any exception yields False.
  ''' </summary>
  Protected Overrides Function ConfirmInit(ByVal aModelBase As IPC.CProcessModelBase) As Boolean
    Dim bSucceeded As Boolean = False

    Dim aTable As IPC.CProcessBlockTable = aModelBase.CreateBlockTable
    Try
      ' A block table that does not open returns before the parser is created.
      If aTable.Open = False Then Return False

      'Create Parser and m_Dependences
      Dim aParser As CZenvitecDependParser = CreateParser(aModelBase, False)
      If aParser Is Nothing Then
        aTable.Close()
        Return False
      End If

      'Parse Group Tables
      Dim aGroupsTable As CZenvitecDependTable = aParser.ParseGroups
      ' Separators are parsed apart from the groups and handed to each group together with the
      ' separator rows taken from the group table.
      Dim aSeparatorTable As CZenvitecDependTable = aParser.ParseSeparators

      If Not aGroupsTable Is Nothing Then
        'separate the depend tables in _directory, _parameter, _separator 
        Dim aSelect As CSelectCondition
        ' The group table mixes directory, parameter and separator rows. They are split by the
        ' "From Table" column so that each group receives them as separate tables.
        aSelect = New CSelectEqual("From Table", "_DIRECTORY")
        Dim aDirectoryTable As CZenvitecDependTable = aGroupsTable.Select(aSelect, String.Empty)
        aSelect = New CSelectEqual("From Table", "_PARAMETER")
        Dim aParameterTable As CZenvitecDependTable = aGroupsTable.Select(aSelect, String.Empty)
        aSelect = New CSelectEqual("From Table", "_SEPARATOR")
        Dim aSeparatorItems As CZenvitecDependTable = aGroupsTable.Select(aSelect, String.Empty)

        Dim aGroups As CProcessGroupList = GetGroups(String.Empty)
        ' One hashtable is shared by the PrepareInit calls of all groups, so what one group
        ' records in it is visible to the groups after it.
        Dim aHT As New Hashtable
        For i As Integer = 0 To aGroups.Count - 1
          Dim aGroup As CProcessGroup = aGroups(i)

          If TypeOf aGroup Is CGroup Then
            Dim aGroupX As CGroup = aGroup
            'parameters initalisieren
            aGroupX.PrepareInit(aDirectoryTable, aParameterTable, aSeparatorItems, aSeparatorTable, aHT)
          End If
        Next
      End If

      'Parse Block Tables
      'create ModelDatabse
      Dim aDataModelBase As CModelBase = aModelBase
      Dim aModelDatabase As CModelDatabase = aDataModelBase.ModelDatabase

      Dim aBlockKey As IPC.CProcessKey = IPC.CProcessKey.cEmptyKey
      Dim aBlockName As String = String.Empty
      ' Every block listed in the table is looked up among the mirror's blocks. Only CBlock
      ' instances are parsed; other block types are skipped.
      For i As Integer = 0 To aTable.BlockCount - 1
        aTable.GetBlockInfo(i, aBlockKey, aBlockName)
        Dim aProcessBlock As IPC.CProcessBlock = GetBlock(aBlockKey)
        If TypeOf aProcessBlock Is CBlock Then
          Dim aBlock As CBlock = aProcessBlock
          'parse _onej table
          Dim aDependTable As CZenvitecDependTable = aParser.ParseBlock(aBlock)
          ' A block whose table cannot be parsed is neither prepared nor registered with the model
          ' base.
          If aDependTable Is Nothing Then
            bSucceeded = False
          Else
            aBlock.PrepareInit(aDependTable)
            ' The model base keeps each block's depend table under the block key for later use.
            aDataModelBase.AddBlockDependTable(aBlockKey, aDependTable)
          End If
        End If
      Next

      'Prepare UserLevelTable
      m_UserLevelTable = New CUserLevelTable
      ' The user-level table is parsed only if it could be created; otherwise it stays empty.
      If m_UserLevelTable.Create(aModelDatabase) = True Then
        m_UserLevelTable.Parse(aParser)
      End If

      'Parse MainTable
      Dim aMainTable As New CZenvitecMainTable
      If aMainTable.Open(aModelDatabase) = True Then
        ' The main table is parsed with the same parser, and m_GlobalValidate is then built from
        ' the dependency of the table's global-validate row.
        m_MainTable = aParser.ParseTable(aMainTable, String.Empty, False)

        m_GlobalValidate = New CGlobalValidate(m_MainTable.GetDepend(aMainTable.GlobalValidateRow, "Name"))
      End If

      'Read Main Depend Table
      ParseCompleted(aParser)

      ' The version interval is read after parsing; Validate needs it for version-checked
      ' parameters.
      m_VersionRange = aModelDatabase.VersionRange
      bSucceeded = True
    Catch e As Exception
      bSucceeded = False
    End Try
    ' The table is closed after the Try block, so it is also closed after a caught exception.
    aTable.Close()
    Return bSucceeded
  End Function
#End Region
  ''' <summary>
  ''' Runs after initialisation, looking up the state trigger and the range tolerance by name
  ''' through GetParameter. Either stays Nothing if not found, which disables IncTriggerState from
  ''' notifications and makes RangeTolerance return the default interval.
  ''' </summary>
  Protected Overrides Function InitCompleted(ByVal aModelBase As IPC.CProcessModelBase) As Boolean
    m_StateTrigger = GetParameter("_MAIN.STATE_TRIGGER")
    m_RangeTolerance = GetParameter("_MAIN.PRECISION")
    Return True
  End Function

  ''' <summary>
  ''' The block named EVENTS maps to an empty generic name; every other name is used as it is.
  ''' </summary>
  Protected Overrides Function GetGenericBlockName(ByVal name As String) As String
    If name = "EVENTS" Then Return String.Empty
    Return name
  End Function


#End Region

#Region "Register Unregister"
  ''' <summary>
  ''' After the base resolves the tags, global validation runs with the register action, and the
  ''' log-error mode is read from _MAIN.SUPRESS_FRAME_MESSAGES. If that parameter is missing, the
  ''' mode is left unchanged and True is returned.
  ''' </summary>
  Protected Overrides Function ResolveTags(ByVal abForced As Boolean) As Boolean
    MyBase.ResolveTags(abForced)
    If m_GlobalValidate Is Nothing = False Then
      m_GlobalValidate.Execute(CCallContext.eAction.caRegister)
    End If
    Dim aParameter As CParameter = GetParameter("_MAIN.SUPRESS_FRAME_MESSAGES")
    If aParameter Is Nothing Then Return True

    Dim aValue As CProcessValue = aParameter.Value
    Dim nLogErrorsMode As Integer = 0
    ' The value is converted to Integer, and 0 is used if nothing is converted, e.g. a stored
    ' value of 1 passes 1 to SetLogErrorMode.
    aValue.GetConvertValue(nLogErrorsMode)
    SetLogErrorMode(nLogErrorsMode)
    Return True
  End Function
#End Region

#Region "Confirm Response COrder"
  ''' <summary>
  ''' Sync-registered orders and a connect state other than csConnected return 0. Return Nothing
  ''' in an Integer function also yields 0, so orders that need no confirmation give the same
  ''' result.
  ''' </summary>
  Protected Overrides Function ConfirmOrder(ByVal aOrder As CProcessOrder) As Integer
    If aOrder.IsSyncRegistered OrElse (m_Provider.ConnectState <> CTransServer.eConnectState.csConnected) Then
      Return 0
    End If

    Dim aDoOrder As COrder = aOrder
    If aDoOrder.MustConfirm Then
      Return MyBase.ConfirmOrder(aOrder)
    End If
    Return Nothing
  End Function

  ''' <summary>
  ''' Completion is forwarded to the base only for orders that are not sync-registered and must be
  ''' confirmed.
  ''' </summary>
  Protected Overrides Sub OrderCompleted(ByVal aOrder As CProcessOrder)
    If aOrder.IsSyncRegistered Then Exit Sub

    Dim aDoOrder As COrder = aOrder
    If aDoOrder.MustConfirm Then
      MyBase.OrderCompleted(aOrder)
    End If
  End Sub

  ''' <summary>
  ''' Responses follow the same filter as OrderCompleted: sync-registered orders and orders without
  ''' MustConfirm get no response through this path.
  ''' </summary>
  Protected Overrides Sub ResponseOrder(ByVal aOrder As CProcessOrder)
    If aOrder.IsSyncRegistered Then Exit Sub

    Dim aDoOrder As COrder = aOrder
    If aDoOrder.MustConfirm Then
      MyBase.ResponseOrder(aOrder)
    End If
  End Sub
#End Region

#Region "Register Unregister Controling"

  ''' <summary>
  ''' registered a trigger to update driver attributes from other devices on the hart biss backplane
  ''' </summary>
  Protected Function RegisterControling(ByVal anContext As CParameter.eControlingContext, ByVal astrGroupId As String, ByVal aTrigger As IPC.CProcessTrigger) As Boolean
    'one template fu update
    Dim aGroup As CGroup = MyBase.GetGroup(astrGroupId)
    Return RegisterControling(anContext, astrGroupId, aTrigger, aGroup, eView.vParam, Nothing)
  End Function

  ''' <summary>
  ''' Finds the list stored under the key built from context, client id and trigger, removes it and
  ''' deregisters its entries. A key that is not stored makes the Hashtable indexer return Nothing,
  ''' and the method returns False.
  ''' </summary>
  Protected Function DeregisterControling(ByVal anContext As CParameter.eControlingContext, ByVal astrClientId As String, ByVal aTrigger As IPC.CProcessTrigger) As Boolean
    Dim strKey As String = CControlingParamList.CreateKey(anContext, astrClientId, aTrigger)
    Dim aControl As CControlingParamList = m_ControlingList(strKey)
    If aControl Is Nothing Then Return False

    m_ControlingList.Remove(strKey)
    'source, logTag,ParamList
    Return DeregisterControling(aControl, aTrigger)
  End Function
#End Region
#Region "Synchronize all paramBValues"
  ''' <summary>
  ''' Turns a finished read order into a write order and submits it through the provider. Write
  ''' orders and orders that cannot be converted return False without submitting.
  ''' </summary>
  Protected Function Synchronize(ByVal aOrder As CProcessOrder) As Boolean
    If aOrder.IsWrite Then
      Return False
    End If
    ' The order is converted in place, so after this call the same object describes a write.
    If Not aOrder.ConvertToWrite(True) Then
      Return False
    End If
    ' The converted order is confirmed through the base before it is marked submitted and handed
    ' to the provider.
    MyBase.ConfirmOrder(aOrder)
    aOrder.SetSubmitted()
    Return m_Provider.WriteProcessOrder(aOrder)
  End Function
#End Region

#Region "Parser Member"
  ''' <summary>
  ''' Each access returns a new default description. Derived classes can override it to change the
  ''' main block that ConfirmCreate creates.
  ''' </summary>
  Protected Overridable ReadOnly Property MainBlockDesc() As CMainBlockDesc
    Get
      MainBlockDesc = New CMainBlockDesc
    End Get
  End Property

#End Region
#Region "Specific Cyclic Time"
  ''' <summary>
  ''' A value of zero or less means no fixed cycle, so StartReadGroupCyclic uses the caller's
  ''' interval. A positive override replaces that interval for every cyclic read.
  ''' </summary>
  Protected Overridable ReadOnly Property CycleTime() As Double
    Get
      Return -1
    End Get
  End Property

#End Region

#Region "Create Parser"
  ''' <summary>
  ''' Overridable factory used by CreateParser. The parser gets the model database, the parse
  ''' provider and the event log.
  ''' </summary>
  Protected Overridable Function CreateDependParser(ByVal aModelDatabase As CZenvitecModelDatabase) As CZenvitecDependParser
    Return New CZenvitecDependParser(aModelDatabase, m_DependParseProvider, EventLog)
  End Function
#End Region

#Region "Check Paramlist is writeable"
#End Region

#Region "Create Transaction"
  ''' <summary>
  ''' Rejects the list as soon as one parameter is marked invalid-modified. Every entry must be a
  ''' CParameter. An empty list is writeable, and the progress is not used here.
  ''' </summary>
  Protected Overridable Function IsParamListWriteable(ByVal aParamList As CProcessTagList, ByVal aProgress As CCommunicationProgress) As Boolean
    For i As Integer = 0 To aParamList.Count - 1
      Dim aParam As CParameter = aParamList(i)
      If aParam.IsInvalidModified Then
        Return False
      End If
    Next
    Return True
  End Function
  ''' <summary>
  ''' Overridable factory for group transactions, used by ReadGroup and WriteGroup. The
  ''' Validated-order methods construct CTransGroup directly and do not call it.
  ''' </summary>
  Protected Overridable Function CreateTransGroup(ByVal apOnValidateSucceeded As CTransClient.DispatchDelegate, ByVal apOnValidateFailed As CTransClient.DispatchDelegate, ByVal apOnCompleteOrder As CTransClient.DispatchDelegate, ByVal astrInvokeId As String, ByVal aGroup As CGroup, ByVal abIncludeChilds As Boolean, ByVal anDirection As CGroup.eTransDirection, ByVal aJob As CScheduledJob) As CTransGroup
    Return New CTransGroup(apOnValidateSucceeded, apOnValidateFailed, apOnCompleteOrder, astrInvokeId, aGroup, abIncludeChilds, anDirection, aJob)
  End Function
#End Region

#Region "Done Transaction"
  ''' <summary>
  ''' Completion delegate of group reads. On success it loads the values into the group, runs global
  ''' validation, synchronizes and bumps the state trigger. For a cyclic job it then continues or
  ''' discards the job. It returns True whenever the client is a CTransGroup and the order is given.
  ''' </summary>
  Protected Overridable Function DoneReadGroup(ByVal aTransClient As CTransClient, ByVal aOrder As CProcessOrder) As Boolean
    If aTransClient Is Nothing OrElse aOrder Is Nothing OrElse Not (TypeOf aTransClient Is CTransGroup) Then Return False
    Dim aTrans As CTransGroup = aTransClient
    Dim aDoOrder As COrder = aOrder

    'OnCompleteOrder -> Done -> UISystem cleanup
    Dim bDone As Boolean = aDoOrder.IsSucceeded
    ' bDone starts as the order's success and is then replaced by the Synchronize result, so a
    ' read that cannot be synchronized discards a cyclic job.
    If bDone Then
      Dim aGroup As CGroup = aTrans.Group
      aGroup.ResponseLoad(CGroup.eTransDirection.Read, False)

      DoGlobalValidate(CCallContext.eAction.caGroupRead)

      'synchronize
      bDone = Synchronize(aOrder)

      ' The state trigger is bumped after synchronizing, so subscribers are notified once the
      ' group's values are loaded.
      IncTriggerState()
    End If

    'order submitted
    'stop cyclic job, update response to false
    'functional transaction
    Dim aJob As CScheduledJob = aTrans.Job
    ' Only cyclic reads carry a job, and a one-time read ends here without touching the device
    ' state.
    If Not aJob Is Nothing Then
      Dim eNext As CScheduledJob.eNextStep = CScheduledJob.eNextStep.ContinueWork
      If bDone = False Then
        eNext = CScheduledJob.eNextStep.Discard
      End If
      aJob.WorkDone(eNext)

      'one time read
      If Not bDone Then
        ' DoneOrder skips OnTransactionDone for cyclic jobs, so a failed tick releases the
        ' communicating state here after discarding the job.
        m_DeviceProvider.OnTransactionDone(CCommunicationProgress.TryCast(aDoOrder.Progress))
      End If
    End If
    Return True
  End Function

  ''' <summary>
  ''' Completion delegate of parameter-list reads. On success it runs global validation and
  ''' synchronizes; the return value is True for any non-Nothing client and order, whatever the
  ''' outcome.
  ''' </summary>
  Protected Overridable Function DoneReadParamList(ByVal aTransClient As CTransClient, ByVal aOrder As CProcessOrder) As Boolean
    If aTransClient Is Nothing OrElse aOrder Is Nothing Then Return False
    Dim aDoOrder As COrder = aOrder

    'OnCompleteOrder -> Done
    Dim bDone As Boolean = aDoOrder.IsSucceeded
    If bDone Then
      DoGlobalValidate(CCallContext.eAction.caGroupRead)

      'synchronize
      bDone = Synchronize(aOrder)
    End If
    Return True
  End Function

  ''' <summary>
  ''' Completion delegate of group writes. On success the written values are loaded back into the
  ''' group; unlike reads, there is no global validation or synchronizing here.
  ''' </summary>
  Protected Overridable Function DoneWriteGroup(ByVal aTransClient As CTransClient, ByVal aOrder As CProcessOrder) As Boolean
    If aTransClient Is Nothing OrElse aOrder Is Nothing OrElse Not (TypeOf aTransClient Is CTransGroup) Then Return False
    Dim aTrans As CTransGroup = aTransClient
    Dim aDoOrder As COrder = aOrder

    'OnCompleteOrder -> Done
    Dim bDone As Boolean = aDoOrder.IsSucceeded
    If bDone Then
      Dim aGroup As CGroup = aTrans.Group
      aGroup.ResponseLoad(CGroup.eTransDirection.Write, False)
    End If
    Return True
  End Function

  ''' <summary>
  ''' Completion delegate of parameter-list writes. It only checks its arguments.
  ''' </summary>
  Protected Overridable Function DoneWriteParamList(ByVal aTransClient As CTransClient, ByVal aOrder As CProcessOrder) As Boolean
    If aTransClient Is Nothing OrElse aOrder Is Nothing Then Return False
    Return True
  End Function

  ''' <summary>
  ''' Forwards a completed flow-class order to its transaction client.
  ''' </summary>
  Protected Overridable Sub DoneReadCommandFlowClass(ByVal aOrder As CProcessOrder, ByVal aClient As IPC.IProcessObject)
    Dim aTransClient As CTransClient = aClient
    aTransClient.OnCompleteOrder(aOrder)
  End Sub

  ''' <summary>
  ''' Empty hook passed to the scheduler for terminated jobs; derived classes can override it.
  ''' </summary>
  Protected Overridable Sub OnJobTerminated(ByVal aJob As CScheduledJob)
  End Sub

#End Region
#Region "Create a Paramlist to read all Params"
#Region "Get ICom for PropertyHandling, do not actually read with IComRead"
  ''' <summary>
  ''' Resolves a name to a parameter. A defined main parameter whose PARAMCLASS is a reference is
  ''' replaced by the referenced parameter of the device block. A main parameter without a reference
  ''' is returned itself. A name that is not a main parameter is looked up directly in the device
  ''' block.
  ''' </summary>
  Public Function GetParameter(ByVal astrName As String) As CParameter
    Dim aDeviceBlock As CProcessBlock
    Dim strDepend As String = String.Empty

    Dim aMainParameter As CParameter = GetMainParameter(astrName, strDepend)
    ' For example, a main parameter whose PARAMCLASS refers to name N returns N from the device
    ' block, while a name not in the main table is searched in the device block under that same
    ' name.
    If strDepend = String.Empty Then
      If aMainParameter Is Nothing Then
        strDepend = astrName
      Else
        Return aMainParameter
      End If
    End If

    'get paramter from device block
    aDeviceBlock = GetDeviceBlockList()(0)
    Return GetBlockParameter(aDeviceBlock, strDepend)
  End Function
#End Region
#End Region

#Region "string get"
  ''' <summary>
  ''' Looks the key up in the _STRING section. Without a language table the key comes back
  ''' unchanged, and a Nothing key yields the marker "#NDEF#".
  ''' </summary>
  Public Shared Function GetDictonaryText(ByVal aLanguageTable As CLanguageTable, ByVal astrKey As String) As String
    If aLanguageTable Is Nothing Then Return astrKey
    ' The null-key check comes after the table check, so with no table a Nothing key is returned
    ' as Nothing.
    If astrKey Is Nothing Then Return "#NDEF#"
    Return aLanguageTable.GetText("_STRING", astrKey)
  End Function

  ''' <summary>
  ''' Same guards as GetDictonaryText, but the text comes from GetTextFromFirst instead of the
  ''' _STRING section.
  ''' </summary>
  Public Shared Function GetAllDictonaryText(ByVal aLanguageTable As CLanguageTable, ByVal astrKey As String) As String
    If aLanguageTable Is Nothing Then Return astrKey
    If astrKey Is Nothing Then Return "#NDEF#"
    Return aLanguageTable.GetTextFromFirst(astrKey)
  End Function

  ''' <summary>
  ''' Switches every language-dependent statement to the new table and then re-resolves the tags and
  ''' functions, waiting for that to finish. Nothing is changed if the table is Nothing or no parse
  ''' has filled m_LangDependences.
  ''' </summary>
  Public Function SetLanguage(ByVal aLanguageTable As CLanguageTable) As Boolean
    If aLanguageTable Is Nothing OrElse m_LangDependences Is Nothing Then
      Return False
    End If

    'Language is swithed, therefore all _STRING & _LANGUAGE statements are changes
    m_LanguageTable = aLanguageTable
    ' m_Environment must already exist, i.e. Environment must have been read before the first
    ' language switch.
    m_Environment.SetLanguageId(m_LanguageTable.LanguageId)

    ' Every collected language dependency gets the same new table before the tags are resolved.
    Dim aLangDependEnum As IDictionaryEnumerator = m_LangDependences.GetEnumerator
    Do While aLangDependEnum.MoveNext
      Dim aLangDepend As CLangDepend = aLangDependEnum.Value
      aLangDepend.SetLanguage(aLanguageTable)
    Loop

    'Resolve Functions and Tag to apply language
    Return ResolveTagsWait(True)
  End Function
#End Region

#Region "handling userlevel"
  ''' <summary>
  ''' Maps the role to a level id through the table parsed in ConfirmInit and passes the level on to
  ''' the environment. Both must exist when this is called.
  ''' </summary>
  Public Sub SetUserLevelFromUserRole(ByVal anUserRole As Integer)
    m_nUserLevel = m_UserLevelTable.GetLevelID(anUserRole)
    m_Environment.SetUserLevel(m_nUserLevel)
  End Sub
#End Region
#Region "SET INSTANCE INFO"
  ''' <summary>
  ''' Passes the system tag and version text straight to the environment, which must already have
  ''' been created through Environment.
  ''' </summary>
  Public Sub SetInstanceInfo(ByVal astrSystemTag As String, ByVal astrVersionInformation As String)
    m_Environment.SetInstanceInfo(astrSystemTag, astrVersionInformation)
  End Sub
#End Region

#Region "Read all Params Group or List"

  ''' <summary>
  ''' Interface form of the dictionary lookup, using the current language table.
  ''' </summary>
  Public Function GetDictonaryText(ByVal astrKey As String) As String Implements MIDETRA.DTM.Model.DataModel.IMirrorGlobalData.GetDictonaryText
    Return GetDictonaryText(m_LanguageTable, astrKey)
  End Function


  Public Function GetAllDictonaryText(ByVal astrKey As String) As String
    Return GetAllDictonaryText(m_LanguageTable, astrKey)
  End Function

  ''' <summary>
  ''' A non-empty INVALIDVERSION entry of the main table overrides the dictionary text, whatever key
  ''' is asked for.
  ''' </summary>
  Public Function GetValidateErrorText(ByVal astrKey As String) As String
    Dim astrVersionNode As String

    astrVersionNode = GetMainTableItem("INVALIDVERSION")
    If astrVersionNode <> String.Empty Then
      Return astrVersionNode
    End If
    Return GetDictonaryText(m_LanguageTable, astrKey)
  End Function
#End Region
#Region "Read or Write All Section ReadGroup"
  ''' <summary>
  ''' Group read with validation, as an incomplete, non-private and non-cyclic transfer.
  ''' </summary>
  Public Function ReadGroup(ByVal astrInvokeId As String, ByVal aGroup As CGroup, ByVal abReadChilds As Boolean, ByVal aProgress As CCommunicationProgress) As Boolean
    Return ReadGroup(astrInvokeId, aGroup, abReadChilds, True, False, False, aProgress, Nothing)
  End Function

  ''' <summary>
  ''' A new progress object is made for the invoke id.
  ''' </summary>
  Public Function ReadGroup(ByVal astrInvokeId As String, ByVal aGroup As CGroup, ByVal abReadChilds As Boolean) As Boolean
    Return ReadGroup(astrInvokeId, aGroup, abReadChilds, New CCommunicationProgress(astrInvokeId))
  End Function

  ''' <summary>
  ''' Works on the root group "DTMZenvitecGroup" with an empty invoke id, as a complete transfer.
  ''' The private flag is taken from the progress type.
  ''' </summary>
  Public Function ReadGroup(ByVal astrInvokeId As String, ByVal astrGroupPath As String, ByVal abReadChilds As Boolean, ByVal aProgress As CCommunicationProgress) As Boolean
    'GetGroup By Path
    '!se this buy by index
    Dim aRoot As CGroup = GetRootGroup("DTMZenvitecGroup")
    Dim bIsPrivateFunction As Boolean = TypeOf aProgress Is CPrivateFunctionsProgress
    Return ReadGroup(String.Empty, aRoot, abReadChilds, True, True, bIsPrivateFunction, aProgress, Nothing)
  End Function

  Public Function ReadGroup(ByVal astrInvokeId As String, ByVal astrGroupPath As String, ByVal abReadChilds As Boolean) As Boolean
    Return ReadGroup(astrInvokeId, astrGroupPath, abReadChilds, New CCommunicationProgress(astrInvokeId))
  End Function

#Region "Get Validated ReadOrder, without start"
  ''' <summary>
  ''' Builds an unstarted, validated read order for the whole root group, as a complete, non-private
  ''' transfer with a fresh progress.
  ''' </summary>
  Public Function GetReadGroupValidatedOrder(ByVal astrInvokeId As String, ByVal astrGroupPath As String, ByVal abReadChilds As Boolean) As CProcessOrder

    Dim aRoot As CGroup = GetRootGroup("DTMZenvitecGroup")
    Return GetReadGroupValidatedOrder(astrInvokeId, aRoot, abReadChilds, True, True, False, New CCommunicationProgress(astrInvokeId))
  End Function
#End Region

#End Region
#Region "Read A Paramlist"
  ''' <summary>
  ''' Reads an arbitrary tag list. Validation runs whenever the validate list has entries, and there
  ''' is no group read condition to pass. The data read finishes in DoneReadParamList.
  ''' </summary>
  Public Function ReadParamList(ByVal astrInvokeId As String, ByVal aParamList As CProcessTagList, ByVal aProgress As CCommunicationProgress) As Boolean
    Static pOnValidateParamListSucceeded As New CTransClient.DispatchDelegate(AddressOf OnValidateParamListSucceeded)
    Static pOnValidateParamListFailed As New CTransClient.DispatchDelegate(AddressOf OnValidateParamListFailed)
    Static pDoneReadParamList As New CTransClient.DispatchDelegate(AddressOf DoneReadParamList)

    'Validiere die Parameterliste
    Dim aValidateList As CProcessTagList = ValidateParamList
    If aValidateList Is Nothing Then Return False

    m_CallContext.OriginAction = CCallContext.eAction.caGroupRead

    'Markiere die Das Device als 'communicating'
    If Not m_DeviceProvider.OnDoTransaction(aProgress) Then
      Return False
    End If

    'erstelle die Transaction des Clients
    Dim aTransParamList As New CTransParamList(pOnValidateParamListSucceeded, pOnValidateParamListFailed, pDoneReadParamList, astrInvokeId, aParamList, CGroup.eTransDirection.Read)

    ' An empty validate list starts the read directly; an empty tag list then returns False.
    If aValidateList.Count = 0 Then
      'Keine Parameter vorhanden; Abgeschlossen
      Return OnValidateParamListSucceeded(aTransParamList, False, False, aProgress)
    End If

    'Validiere
    Dim aValidateClient As New CProcessOrderClient(aTransParamList, AddressOf DoneValidate)
    Dim aValidateArgs() As Object = COrder.PackTransArgs(COrder.eValidateType.Read, False, False, aProgress)
    Return AsyncReadTagList(aValidateList, aValidateClient, aValidateArgs)
  End Function

  ''' <summary>
  ''' Convenience overload with a new progress for the invoke id.
  ''' </summary>
  Public Function ReadParamList(ByVal astrInvokeId As String, ByVal aParamList As CProcessTagList) As Boolean
    Return ReadParamList(astrInvokeId, aParamList, New CCommunicationProgress(astrInvokeId))
  End Function
#End Region
#Region "Write Group"
  ''' <summary>
  ''' Group write as an incomplete, non-private transfer.
  ''' </summary>
  Public Function WriteGroup(ByVal astrInvokeId As String, ByVal aGroup As CGroup, ByVal abWriteChilds As Boolean, ByVal aProgress As CCommunicationProgress) As Boolean
    Return WriteGroup(astrInvokeId, aGroup, abWriteChilds, False, False, aProgress)
  End Function

  Public Function WriteGroup(ByVal astrInvokeId As String, ByVal aGroup As CGroup, ByVal abWriteChilds As Boolean) As Boolean
    Return WriteGroup(astrInvokeId, aGroup, abWriteChilds, New CCommunicationProgress(astrInvokeId))
  End Function

  ''' <summary>
  ''' Works on the root group "DTMZenvitecGroup" with an empty invoke id and as a complete write.
  ''' The private flag is taken from the progress type.
  ''' </summary>
  Public Function WriteGroup(ByVal astrInvokeId As String, ByVal astrGroupPath As String, ByVal abWriteChilds As Boolean, ByVal aProgress As CCommunicationProgress) As Boolean
    'GetGroup By Path
    '!se this buy by index
    Dim aRoot As CGroup = GetRootGroup("DTMZenvitecGroup")
    Dim bIsPrivateFunction As Boolean = TypeOf aProgress Is CPrivateFunctionsProgress
    Return WriteGroup(String.Empty, aRoot, abWriteChilds, True, bIsPrivateFunction, aProgress)
  End Function

  Public Function WriteGroup(ByVal astrInvokeId As String, ByVal astrGroupPath As String, ByVal abWriteChilds As Boolean) As Boolean
    Return WriteGroup(astrInvokeId, astrGroupPath, abWriteChilds, New CCommunicationProgress(astrInvokeId))
  End Function
#End Region
#Region "Write Group"
  Public Function GetWriteGroupValidatedOrder(ByVal astrInvokeId As String, ByVal astrGroupPath As String, ByVal abWriteChilds As Boolean) As CProcessOrder
    'GetGroup By Path
    '!se this buy by index
    Dim aRoot As CGroup = GetRootGroup("DTMZenvitecGroup")
    Return GetWriteGroupValidatedOrder(astrInvokeId, aRoot, abWriteChilds, True, False, New CCommunicationProgress(astrInvokeId))
  End Function
#End Region
#Region "Write a paramlist"
  ''' <summary>
  ''' Writes an arbitrary tag list after checking that it is writeable. The check comes first, so a
  ''' rejected list leaves the call context and the device state untouched. The write finishes in
  ''' DoneWriteParamList.
  ''' </summary>
  Public Function WriteParamList(ByVal astrInvokeId As String, ByVal aParamList As CProcessTagList, ByVal aProgress As CCommunicationProgress) As Boolean

    'Check all Parameter have an ValidText
    If Not IsParamListWriteable(aParamList, aProgress) Then
      Return False
    End If

    Static pOnValidateParamListSucceeded As New CTransClient.DispatchDelegate(AddressOf OnValidateParamListSucceeded)
    Static pOnValidateParamListFailed As New CTransClient.DispatchDelegate(AddressOf OnValidateParamListFailed)
    Static pDoneWriteParamList As New CTransClient.DispatchDelegate(AddressOf DoneWriteParamList)

    'Validiere die Parameterliste
    Dim aValidateList As CProcessTagList = ValidateParamList
    If aValidateList Is Nothing Then Return False

    m_CallContext.OriginAction = CCallContext.eAction.caGroupWrite

    'Markiere die Das Device als 'communicating'
    If Not m_DeviceProvider.OnDoTransaction(aProgress) Then
      Return False
    End If

    'erstelle die Transaction des Clients
    Dim aTransParamList As New CTransParamList(pOnValidateParamListSucceeded, pOnValidateParamListFailed, pDoneWriteParamList, astrInvokeId, aParamList, CGroup.eTransDirection.Write)

    If aValidateList.Count = 0 Then
      'Keine Parameter vorhanden; Abgeschlossen
      Return OnValidateParamListSucceeded(aTransParamList, False, False, aProgress)
    End If

    'Validiere
    Dim aValidateClient As New CProcessOrderClient(aTransParamList, AddressOf DoneValidate)
    Dim aValidateArgs() As Object = COrder.PackTransArgs(COrder.eValidateType.Write, False, False, aProgress)
    Return AsyncReadTagList(aValidateList, aValidateClient, aValidateArgs)
  End Function

  Public Function WriteParamList(ByVal astrInvokeId As String, ByVal aParamList As CProcessTagList) As Boolean
    Return WriteParamList(astrInvokeId, aParamList, New CCommunicationProgress(astrInvokeId))
  End Function
#End Region
#Region "WriteParameter immediate"
  ''' <summary>
  ''' Writes a single named tag of the device block through WriteParamList, with a new progress. A
  ''' missing block, a missing tag or a tag without a valid transfer id returns False before any
  ''' transfer.
  ''' </summary>
  Public Function WriteParameter(ByVal astrInvokeId As String, ByVal astrName As String) As Boolean
    'Get Device Block
    Dim aBlock As IPC.CProcessBlock = GetDeviceBlockList()(0)
    If aBlock Is Nothing Then Return False

    'Locate Tag in Block
    Dim aTag As IPC.CProcessTag = aBlock.GetTag(astrName)
    If aTag Is Nothing Then Return False

    'check for valid TransID
    Dim aTransId As IPC.IProcessTransId = aTag.TransId
    ' Tags without a valid transfer id cannot be addressed on the device, so they are rejected
    ' here.
    If aTransId.IsValid = False Then Return False

    'create ParamList
    Dim aParamList As New CProcessTagList
    aParamList.Alloc(1, False)
    aParamList.Add(aTag)

    'call WriteParamlist
    Return WriteParamList(astrInvokeId, aParamList)
  End Function
#End Region
#Region "cyclic read write all parameters f2 cfc, vfc"
  ''' <summary>
  ''' Reads the values named by the flow class's current statement. It returns coSuccess once the
  ''' validating read, or the direct read, has been posted; completion reaches apCallback through
  ''' the transaction.
  ''' </summary>
  Public Function ReadCommandFlowClass(ByVal astrInvokeId As String, ByVal aCommandFlowClass As CCommandFlowClass, ByVal abValidate As Boolean, ByVal apCallback As CTransClient.DispatchDelegate) As CCommandOrder.eResponseCode
    Dim nErrorCode As CCommandOrder.eResponseCode = CCommandOrder.eResponseCode.coSuccess
    'Build paramList from Flowclass
    Dim aParamList As CProcessTagList = BuildParamListFromFlowClass(aCommandFlowClass, nErrorCode)
    If aParamList Is Nothing Then
      Return nErrorCode
    End If

    If aParamList.Count = 0 Then
      Return CCommandOrder.eResponseCode.coNoParameters
    End If

    Static pOnValidateCommandFlowClassSucceeded As New CTransClient.DispatchDelegate(AddressOf OnValidateCommandFlowClassSucceeded)
    Static pOnValidateCommandFlowClassFailed As New CTransClient.DispatchDelegate(AddressOf OnValidateCommandFlowClassFailed)

    'Validiere die Parameterliste
    Dim aValidateList As CProcessTagList = ValidateParamList
    ' A Nothing validate list is reported as a validation failure, before the device is marked as
    ' communicating.
    If aValidateList Is Nothing Then Return CCommandOrder.eResponseCode.coValidateFailed

    'Create Transaction
    Dim aParamClient As New CTransCommandFlowClass(pOnValidateCommandFlowClassSucceeded, pOnValidateCommandFlowClassFailed, apCallback, astrInvokeId, aParamList, aCommandFlowClass)

    ' The read is recorded with the group-read origin, and a new progress is created for the
    ' invoke id.
    m_CallContext.OriginAction = CCallContext.eAction.caGroupRead
    Dim aProgress As New CCommunicationProgress(astrInvokeId)
    If Not m_DeviceProvider.OnDoTransaction(aProgress) Then
      Return CCommandOrder.eResponseCode.coCommError
    End If

    ' Without validation, or with nothing to validate, the flow class starts at once and its
    ' response code is returned directly.
    If abValidate = False OrElse aValidateList.Count = 0 Then
      'Keine Parameter vorhanden; Abgeschlossen
      Return OnValidateCommandFlowClassSucceeded(aParamClient, aProgress)
    End If

    'Validiere
    Dim aValidateClient As New CProcessOrderClient(aParamClient, AddressOf DoneValidate)
    Dim aValidateArgs() As Object = COrder.PackTransArgs(COrder.eValidateType.Read, False, True, aProgress)
    If Not AsyncReadTagList(aValidateList, aValidateClient, aValidateArgs) Then
      Return CCommandOrder.eResponseCode.coCommError
    End If

    ' coSuccess here means the validating read was posted; the flow command is posted later from
    ' OnValidateCommandFlowClassSucceeded.
    Return CCommandOrder.eResponseCode.coSuccess
  End Function

  ''' <summary>
  ''' Write counterpart of ReadCommandFlowClass. The validating order is tagged as a write
  ''' validation, and the transaction's direction decides the final transfer.
  ''' </summary>
  Public Function WriteCommandFlowClass(ByVal astrInvokeId As String, ByVal aCommandFlowClass As CCommandFlowClass, ByVal abValidate As Boolean, ByVal apCallback As CTransClient.DispatchDelegate) As CCommandOrder.eResponseCode
    Dim nErrorCode As CCommandOrder.eResponseCode = CCommandOrder.eResponseCode.coSuccess
    'Build paramList from Flowclass
    Dim aParamList As CProcessTagList = BuildParamListFromFlowClass(aCommandFlowClass, nErrorCode)
    If aParamList Is Nothing Then
      Return nErrorCode
    End If
    If aParamList.Count = 0 Then
      Return CCommandOrder.eResponseCode.coNoParameters
    End If

    Static pOnValidateCommandFlowClassSucceeded As New CTransClient.DispatchDelegate(AddressOf OnValidateCommandFlowClassSucceeded)
    Static pOnValidateCommandFlowClassFailed As New CTransClient.DispatchDelegate(AddressOf OnValidateCommandFlowClassFailed)

    Dim aValidateList As CProcessTagList = ValidateParamList
    If aValidateList Is Nothing Then Return CCommandOrder.eResponseCode.coValidateFailed

    'Create Transaction
    Dim aParamClient As New CTransCommandFlowClass(pOnValidateCommandFlowClassSucceeded, pOnValidateCommandFlowClassFailed, apCallback, astrInvokeId, aParamList, aCommandFlowClass)

    m_CallContext.OriginAction = CCallContext.eAction.caGroupRead
    Dim aProgress As New CCommunicationProgress(astrInvokeId)
    If Not m_DeviceProvider.OnDoTransaction(aProgress) Then
      Return CCommandOrder.eResponseCode.coCommError
    End If

    If abValidate = False OrElse aValidateList.Count = 0 Then
      'Keine Parameter vorhanden; Abgeschlossen
      Return OnValidateCommandFlowClassSucceeded(aParamClient, aProgress)
    End If

    'Validiere
    Dim aValidateClient As New CProcessOrderClient(aParamClient, AddressOf DoneValidate)
    Dim aValidateArgs() As Object = COrder.PackTransArgs(COrder.eValidateType.Write, False, True, aProgress)
    If Not AsyncReadTagList(aValidateList, aValidateClient, aValidateArgs) Then
      Return CCommandOrder.eResponseCode.coCommError
    End If

    Return CCommandOrder.eResponseCode.coSuccess
  End Function
#End Region
#Region "Cyclic Read Write"
  ''' <summary>
  ''' Starts or restarts the cyclic read for an invoke id. The interval must be positive, and a
  ''' positive CycleTime replaces it. An existing job is only restarted with the new interval, so
  ''' the group and flags given when it was first created stay in effect.
  ''' </summary>
  Public Function StartReadGroupCyclic(ByVal astrInvokeId As String, ByVal aGroup As CGroup, ByVal abReadChilds As Boolean, ByVal abValidateOnce As Boolean, ByVal anMilliseconds As Integer) As Boolean
    If anMilliseconds <= 0 Then
      Return False
    End If
    Dim aTimeSpan As TimeSpan
    Dim dCycleTime As Double = Me.CycleTime
    ' For example, 500 ms with CycleTime at -1 gives a 500 ms cycle, while an override of 200
    ' gives 200 ms whatever is passed.
    If dCycleTime <= 0 Then
      dCycleTime = anMilliseconds
    End If
    aTimeSpan = TimeSpan.FromMilliseconds(dCycleTime)

    ' The scheduler returns Nothing for an unknown invoke id, which creates a new job.
    Dim aJob As CScheduledJob = m_JobScheduler.Job(astrInvokeId)
    If aJob Is Nothing Then
      Dim doDelegate As CScheduledJob.DoWorkDelegate = AddressOf ReadGroupScheduler
      Dim aProgress As New CCommunicationProgress(astrInvokeId)
      Dim aOrderArgs() As Object = {astrInvokeId, aGroup, abReadChilds, aProgress, abValidateOnce}
      aJob = New CScheduledJob(aTimeSpan, doDelegate, aOrderArgs)
      m_JobScheduler.StartJob(astrInvokeId, aJob, AddressOf OnJobTerminated)
      Return True
    Else
      ' Restarting keeps the job's original arguments; only the interval changes.
      Return aJob.Start(aTimeSpan)
    End If
  End Function

  ''' <summary>
  ''' Stops the cyclic read of an invoke id. An unknown id counts as already stopped. A forced stop
  ''' also cancels the running transaction. The device is then marked as no longer communicating,
  ''' because DoneOrder does not do that for cyclic jobs.
  ''' </summary>
  Public Function StopReadGroupCyclic(ByVal astrInvokeId As String, ByVal abForced As Boolean) As Boolean
    Dim aJob As CScheduledJob = m_JobScheduler.Job(astrInvokeId)
    If aJob Is Nothing Then
      Return True
    End If

    If abForced Then
      CancelTransaction(astrInvokeId)
    End If
    ' A new progress with the same invoke id stands for the job's transaction when the device is
    ' released.
    m_DeviceProvider.OnTransactionDone(New CCommunicationProgress(astrInvokeId))

    'method emulate device provider without ldp per group - returns true
    Return aJob.Stop
  End Function
#End Region

#Region "Cancel Functions"
  ''' <summary>
  ''' Forwards to the provider, which cancels by invoke id.
  ''' </summary>
  Public Function CancelTransaction(ByVal astrInvokeId As String) As Boolean
    Return m_Provider.CancelTransaction(astrInvokeId)
  End Function

  ''' <summary>
  ''' Sets an application-tier error with localized text on a command order. Validation failures use
  ''' GetValidateErrorText, so a main-table INVALIDVERSION text takes precedence. Only
  ''' non-validating, non-private orders are answered at once.
  ''' </summary>
  Public Sub CancelCommandOrder(ByVal aOrder As CProcessOrder, ByVal anErrorCode As CCommandOrder.eResponseCode)
    Dim aDoOrder As CCommandOrder = aOrder
    Dim astrErrorText As String = String.Empty
    If anErrorCode = CCommandOrder.eResponseCode.coValidateFailed Then
      astrErrorText = GetValidateErrorText(CCommandOrder.GetResponseCodeKey(anErrorCode))
    Else
      astrErrorText = Me.GetDictonaryText(CCommandOrder.GetResponseCodeKey(anErrorCode))
    End If
    aDoOrder.ErrorCode = New CProcessTagErrorCode(anErrorCode, CProcessTagErrorCode.eTier.App, astrErrorText)
    ' Validating and private orders are not answered here; their failure runs on through the
    ' validation callbacks.
    If aDoOrder.ValidateType = CCommandOrder.eValidateType.None AndAlso Not aDoOrder.IsPrivateFunc Then
      ResponseCanceledOrder(aOrder)
    End If
  End Sub
#End Region

#Region "Parameter Validate"
  ''' <summary>
  ''' Rebuilt from the root group on every access, so repeated reads reflect the current tree; the
  ''' field keeps the latest build.
  ''' </summary>
  Public Overridable ReadOnly Property ValidateParamList() As IPC.CProcessTagList
    Get
      Dim aRoot As CGroup = GetRootGroup("DTMZenvitecGroup")
      m_ValidateParamList = aRoot.BuildValidateList()
      Return m_ValidateParamList
    End Get
  End Property

  ''' <summary>
  ''' Accepts the list only if every parameter's error code is fine and each non-job parameter is
  ''' either within the version range, when it is version-checked, or equal to its Default property
  ''' value. The first failure returns False, and an empty list is accepted.
  ''' </summary>
  Public Function Validate(ByVal aValidateParamList As IPC.CProcessTagList) As Boolean
    If aValidateParamList Is Nothing Then Return False

    'Prüfe die Information ob die Version upgebbar ist
    Dim aParameter As CParameter
    Dim aValue As CProcessValue
    Dim aDefault As CProcessValue
    For i As Integer = 0 To aValidateParamList.Count - 1
      aParameter = aValidateParamList(i)
      ' Every entry is treated as a CParameter. An error on any parameter, including a job,
      ' rejects the whole list.
      If aParameter.ErrorCode.IsFailed Then Return False
      If aParameter.IsJob Then Continue For

      'Prüfe ob Parameter in akzeptables Versionsintervall liegt
      aValue = aParameter.Value
      ' m_VersionRange comes from ConfirmInit and must be set before version-checked parameters
      ' are validated.
      If aParameter.IsCheckVersion Then
        If m_VersionRange.IsBetween(aValue) = False Then Return False
      Else
        ' Parameters that are not version-checked must still hold their Default value, so any
        ' change to such a value rejects the validation.
        aDefault = aParameter.GetPropertyValue("Default")
        If Not aValue.Equals(aDefault) Then Return False
      End If
    Next
    Return True
  End Function

  Public ReadOnly Property UserLevel() As Integer
    Get
      Return m_nUserLevel
    End Get
  End Property

#End Region
#Region "Parameter Validate"
  ''' <summary>
  ''' Returns the Name of the main-table row whose Type equals the key, or an empty string before
  ''' init. GLOBALVALIDATE is hidden, matching GetMainTableItems.
  ''' </summary>
  Public Function GetMainTableItem(ByVal astrKey As String) As String
    If m_MainTable Is Nothing Then Return String.Empty
    If astrKey = "GLOBALVALIDATE" Then Return String.Empty
    Return m_MainTable.GetRefItem("Type", "Name", astrKey)
  End Function
#End Region
#Region "GetMainTableInfosHT for CMainTableItem"
  ''' <summary>
  ''' Builds a Type to Name map of the main table, leaving out GLOBALVALIDATE, and also rows with an
  ''' empty Type when aIgnoreEmptyKeys is set. m_MainTable must have been parsed.
  ''' </summary>
  Public Function GetMainTableItems(ByVal aIgnoreEmptyKeys As Boolean) As Hashtable

    Dim aHT As New Hashtable
    For i As Integer = 0 To m_MainTable.RowCount - 1
      Dim strType As String
      strType = m_MainTable.GetItem(i, "Type")
      ' For example, with aIgnoreEmptyKeys False a row with an empty Type is still added under the
      ' empty key.
      If Not ((strType = String.Empty AndAlso aIgnoreEmptyKeys) OrElse _
              strType = "GLOBALVALIDATE") Then
        Dim strValue As String
        strValue = m_MainTable.GetItem(i, "Name")
        ' Hashtable.Add throws on a duplicate key, so two rows with the same Type raise an
        ' ArgumentException here.
        aHT.Add(strType, strValue)
      End If
    Next
    Return aHT
  End Function
#End Region

#Region "DoGlobalValidate"
  ''' <summary>
  ''' Both global-validate calls need m_GlobalValidate, which ConfirmInit creates only when the main
  ''' table opens.
  ''' </summary>
  Public Sub NotifyGlobalValidate(ByVal aAction As CCallContext.eAction)
    m_GlobalValidate.NotifyAction(aAction)
  End Sub

  Public Sub DoGlobalValidate(ByVal aAction As CCallContext.eAction)
    m_GlobalValidate.Execute(aAction)
  End Sub
#End Region

#Region "TABLE SDC"
  ''' <summary>
  ''' Returns the Name of the SDC row whose Type equals the key. It is empty while no device is
  ''' connected.
  ''' </summary>
  Public Function GetSDCTableItem(ByVal astrKey As String) As String
    If m_SDCTable Is Nothing Then
      Return String.Empty
    End If
    Return m_SDCTable.GetRefItem("Type", "Name", astrKey)
  End Function

  Public Sub CloseSDCTable()
    m_SDCTable = Nothing
  End Sub

#End Region
#Region "Create COM_REF PARAMTERS"
  ''' <summary>
  ''' Adds communication-reference parameters to the named block for the parameter found by transfer
  ''' id. A missing parameter or block returns Nothing, which an Integer function returns as 0.
  ''' </summary>
  Public Function AddComRefParams(ByVal aTransId As IPC.IProcessTransId, ByVal astrBlockName As String, ByVal astrTagNames() As String) As Integer
    Dim aParameter As CParameter = Blocks.GetTag(aTransId)
    If aParameter Is Nothing Then
      Return Nothing
    End If
    Dim aBlockKey As IPC.CProcessKey
    ' Only the middle part of the key is filled, with the block name; the other two parts stay
    ' empty.
    aBlockKey = New IPC.CProcessKey(String.Empty, astrBlockName, String.Empty)
    Dim aBlock As CBlock = GetBlock(aBlockKey)
    If aBlock Is Nothing Then
      Return Nothing
    End If
    Return aBlock.AddComRefParams(aParameter, astrTagNames)
  End Function
#End Region
#Region "Depend Table"
  ''' <summary>
  ''' Creates a dependency parser over all groups and blocks, with the device block's key and this
  ''' mirror in both provider roles. With abAdd set, it continues from the collections of an earlier
  ''' parse. Any exception or failed Create returns Nothing.
  ''' </summary>
  Public Function CreateParser(ByVal aModelBase As CProcessModelBase, ByVal abAdd As Boolean) As CZenvitecDependParser
    Try
      Dim aGroupList As CProcessGroupList = GetGroups(String.Empty)
      Dim aBlock As CProcessBlock = GetDeviceBlockList()(0)
      If (aBlock Is Nothing) Then Return Nothing

      Dim aDataModelBase As CModelBase = aModelBase
      Dim aZenvitecModelDatabase As CZenvitecModelDatabase = aDataModelBase.ModelDatabase
      Dim aDependParser As CZenvitecDependParser = CreateDependParser(aZenvitecModelDatabase)

      If aDependParser.Create(aGroupList, Blocks, aBlock.Key, Me, Me) = False Then
        Return Nothing
      End If

      If abAdd Then
        ' Only initialisation passes False, so the parser there starts without the previous
        ' collections; ParseCompleted then replaces them with the parser's.
        aDependParser.Dependences = New CParserCollection(m_Dependences, m_LangDependences, m_FuncDependences, m_LabelTables)
      End If
      Return aDependParser
    Catch e As Exception
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Copies the parser's four collections into the mirror. An exception is swallowed and leaves the
  ''' earlier collections in place.
  ''' </summary>
  Public Sub ParseCompleted(ByVal aParser As CZenvitecDependParser)
    Try
      Dim aParserCollection As CParserCollection = aParser.Dependences
      m_LabelTables = aParserCollection.DependenceTables
      m_LangDependences = aParserCollection.LangDependences
      m_FuncDependences = aParserCollection.FuncDependences
      m_Dependences = aParserCollection.Dependences
    Catch e As Exception
    End Try

  End Sub
#End Region

#Region "register of Global"
  ''' <summary>
  ''' TagNames registers the state trigger and the additional info line under client id
  ''' "_MAINPARAMTABLE". TreeNames registers the root tree plus the validate list under
  ''' "DTMZenvitecGroup". Other contexts return False.
  ''' </summary>
  Public Function RegisterGlobalUpdate(ByVal anContext As CParameter.eControlingContext, ByVal aTrigger As IPC.CProcessTrigger) As Boolean
    If aTrigger Is Nothing Then
      Return False
    End If

    If anContext = CParameter.eControlingContext.TagNames Then
      ' The tag-name registration builds its list by hand from the two main-table tags instead of
      ' from a group.
      Dim aControl As New CControlingParamList(GetDeviceBlockList())
      aControl.Add("_MAINPARAMTABLE", "_MAIN.STATE_TRIGGER")
      aControl.Add("_MAINPARAMTABLE", "_MAIN.ADDITIONAL_INFO_LINE")
      If Not RegisterControling(aControl, aTrigger) Then
        Return False
      End If

      Dim strKey As String = CControlingParamList.CreateKey(anContext, "_MAINPARAMTABLE", aTrigger)
      If Not m_ControlingList.Contains(strKey) Then
        m_ControlingList.Add(strKey, aControl)
      End If
      Return True
    ElseIf anContext = CParameter.eControlingContext.TreeNames Then
      Dim aParamList As CProcessTagList = ValidateParamList
      Dim aRoot As CGroup = GetRootGroup("DTMZenvitecGroup")
      Return RegisterControling(anContext, "DTMZenvitecGroup", aTrigger, aRoot, eView.vTree, aParamList)
    End If
    Return False
  End Function

  ''' <summary>
  ''' Deregisters under the same client ids RegisterGlobalUpdate used. Any other context falls off
  ''' the end and returns the Boolean default, False.
  ''' </summary>
  Public Function DeregisterGlobalUpdate(ByVal anContext As CParameter.eControlingContext, ByVal aTrigger As IPC.CProcessTrigger) As Boolean
    If anContext = CParameter.eControlingContext.TagNames Then
      Return DeregisterControling(anContext, "_MAINPARAMTABLE", aTrigger)
    ElseIf anContext = CParameter.eControlingContext.TreeNames Then
      Return DeregisterControling(anContext, "DTMZenvitecGroup", aTrigger)
    End If
  End Function
  ''' <summary>
  ''' True only for a defined main parameter whose PARAMCLASS refers to another name, the case in
  ''' which GetParameter follows the reference.
  ''' </summary>
  Public Function IsReferencedMainParameter(ByVal astrName As String) As Boolean
    'get Depend 
    Dim aParameter As CParameter
    Dim strDepend As String = String.Empty
    aParameter = GetMainParameter(astrName, strDepend)

    '!order? CoType
    If aParameter Is Nothing OrElse _
      strDepend = String.Empty Then Return False
    Return True
  End Function
#End Region

#Region "Hooked Call outs from background layer. execute transaction in communication, copy fingerprint, initialize table"
  ''' <summary>
  ''' Connect hook. The SDC table must be built first; if that fails, or the model base is Nothing,
  ''' False is returned and the environment keeps its previous communication object.
  ''' </summary>
  Public Overridable Function OnConnectDevice(ByVal aModelBase As CModelBase, ByVal aCommunication As MIDETRA.DTM.PrivateFunctions.ICommunication) As Boolean
    If aModelBase Is Nothing OrElse Not CreateSDCTable(aModelBase) Then
      Return False
    End If

    'notify application layer
    m_Environment.SetCommunication(aCommunication)

    'notifyOnConnect before scanning, expect Scan absolutly necessary , by this gol4 channel can't read device
    Return True
  End Function

  ''' <summary>
  ''' Disconnect hook. It stops all cyclic jobs, drops the SDC table and the server transfer ids,
  ''' clears the communication references of every block and detaches the environment's
  ''' communication object.
  ''' </summary>
  Public Overridable Sub OnDisconnectDevice()
    m_JobScheduler.Stop()
    'redundant the dithers calling this  before disconnect
    CloseSDCTable()
    ' Stopping the jobs first means no scheduled read starts while the transfer ids are being
    ' cleared.
    ClearServerTransId()


    'clear ComRefParams
    Dim aBlock As CBlock
    ' Every block is treated as a CBlock when its communication references are cleared.
    For i As Integer = 0 To Blocks.Count - 1
      aBlock = Blocks(i)
      aBlock.ClearComRefParam()
    Next

    'notify application layer
    m_Environment.SetCommunication(Nothing)
  End Sub
#End Region

#Region "Range Tolerance"
  ''' <summary>
  ''' The tolerance is built from the current value of _MAIN.PRECISION as resolved in InitCompleted.
  ''' Without that parameter the process tag's default interval is used.
  ''' </summary>
  Public Overrides ReadOnly Property RangeTolerance() As CValueInterval
    Get
      If m_RangeTolerance Is Nothing Then
        Return ICS.Libraries.ProcessModel.CProcessTag.cInterval
      Else
        Return New CValueInterval(m_RangeTolerance.Value)
      End If
    End Get
  End Property
#End Region

#Region "Member Variables"
  ''' <summary>
  ''' Set in InitCompleted from _MAIN.STATE_TRIGGER. While it is Nothing, value-update notifications
  ''' are ignored.
  ''' </summary>
  Private m_StateTrigger As CProcessTag = Nothing
  ''' <summary>
  ''' Set in InitCompleted from _MAIN.PRECISION; RangeTolerance builds a fresh interval from its
  ''' value on each read.
  ''' </summary>
  Private m_RangeTolerance As IPC.CProcessTag = Nothing
  ''' <summary>
  ''' Controling lists keyed by context, client id and trigger, filled by RegisterControling and
  ''' RegisterGlobalUpdate and emptied entry by entry by DeregisterControling.
  ''' </summary>
  Private m_ControlingList As New Hashtable
#End Region

#Region "IMirrorGlobalData"

  ''' <summary>
  ''' Resolves a _LANGUAGE text reference through the current language table. Without a table the
  ''' key is returned unchanged. A key that is not a text reference returns whatever IsTextRef
  ''' placed in aTextId.
  ''' </summary>
  Private Function IMirrorGlobalData_GetLanguageText(ByVal astrKey As String) As String Implements MIDETRA.DTM.Model.DataModel.IMirrorGlobalData.GetLanguageText
    If m_LanguageTable Is Nothing Then Return astrKey
    Dim aTextId As String = String.Empty
    ' IsTextRef reports whether the key is a reference and passes the extracted text id back
    ' through aTextId.
    If CZenvitecLanguageTable.IsTextRef(astrKey, aTextId) = False Then
      Return aTextId
    End If

    Return m_LanguageTable.GetText("_LANGUAGE", aTextId)
  End Function

  ''' <summary>
  ''' Creates the environment on first access through CreateEnvironment and reuses it afterwards;
  ''' this getter is the only place that assigns m_Environment.
  ''' </summary>
  Public ReadOnly Property Environment() As CAppEnvironment Implements MIDETRA.DTM.Model.DataModel.IMirrorGlobalData.Environment
    Get
      If m_Environment Is Nothing Then
        m_Environment = CreateEnvironment()
      End If
      Return m_Environment
    End Get
  End Property

  ''' <summary>
  ''' The mirror itself serves as the parameter-notify target, so parameter value changes come back
  ''' through IParameterNotify_SetValue.
  ''' </summary>
  Private ReadOnly Property IMirrorGlobalData_ParameterNotify() As IParameterNotify Implements MIDETRA.DTM.Model.DataModel.IMirrorGlobalData.ParameterNotify
    Get
      Return Me
    End Get
  End Property

  'The callcontext is used to prevent that CPreventGroupNotify is called more than once per parameter 
  'when there is more than one event raised (e.g. Execute() und WriteParameter() ) 

  'see function DoGlobalValidate

  Protected ReadOnly Property CallContext() As CCallContext
    Get
      Return m_CallContext
    End Get
  End Property


  ''' <summary>
  ''' The event id is a bit set, so one notification can both record a trigger write and bump the
  ''' state trigger. The write part runs even when no state trigger exists.
  ''' </summary>
  Private Sub IFunctionNotify_Notify(ByVal anEventId As IFunctionNotify.ftEvent) Implements IFunctionNotify.Notify
    'Action could be:
    'IFunctionNotify.ftEvent.enTriggerWrite Or IFunctionNotify.ftEvent.enTriggerExecute
    If (anEventId And IFunctionNotify.ftEvent.enTriggerWrite) = IFunctionNotify.ftEvent.enTriggerWrite Then
      m_CallContext.OriginAction = CCallContext.eAction.caTriggerWrite
      NotifyGlobalValidate(CCallContext.eAction.caTriggerWrite)
    End If

    'only for _MAIN.STATE_TRIGGER
    If m_StateTrigger Is Nothing Then Exit Sub

    'try to increment _MAIN.STATE_TRIGGER
    If (anEventId And IFunctionNotify.ftEvent.enTriggerValueUpdate) = IFunctionNotify.ftEvent.enTriggerValueUpdate Then
      ' Each value-update notification adds one to the state trigger, wrapping to 0 after
      ' Integer.MaxValue.
      IncTriggerState()
    End If
  End Sub

  ''' <summary>
  ''' Forwards the value change to SetValue and returns its result.
  ''' </summary>
  Private Function IParameterNotify_SetValue(ByVal aParameter As CParameter, ByVal aValue As CProcessValue) As Boolean Implements IParameterNotify.SetValue
    Return SetValue(aParameter, aValue)
  End Function

#End Region

End Class
