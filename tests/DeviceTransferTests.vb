Imports System.Threading
Imports ICS.Libraries.ProcessModel
Imports MIDETRA.DTM.Model.DataModel
Imports MIDETRA.DTM.Model.DataServer
Imports MIDETRA.DTM.PrivateFunctions
Imports Xunit

''' <summary>Whole-device and group transfers, cyclic reads, triggers, notifications, the parse provider, the communication language.</summary>
Public Class DeviceTransferTests

	''' <summary>Reaches the mirror's protected call context.</summary>
	Private Class CContextMirror
		Inherits Example.CExampleMirror
		''' <summary>
		''' Hands the server to the base mirror unchanged; the class exists only to expose the
		''' protected call context through Origin.
		''' </summary>
		Public Sub New(ByVal aServer As Example.CExampleServer)
			MyBase.New(aServer)
		End Sub
		''' <summary>
		''' Reads and writes CallContext.OriginAction, so a test can check which action the notify
		''' path recorded, and can preset one to see whether a later notification overwrites it.
		''' </summary>
		Public Property Origin() As CCallContext.eAction
			Get
				Return CallContext.OriginAction
			End Get
			Set(ByVal Value As CCallContext.eAction)
				CallContext.OriginAction = Value
			End Set
		End Property
	End Class

	''' <summary>Reaches the server's protected RegisterGlobalUpdate.</summary>
	Private Class CRegisterServer
		Inherits Example.CExampleServer
		Public Sub New()
			MyBase.New(Example.Program.ModelPath, Example.Program.CreateDevice())
		End Sub
		''' <summary>
		''' Forwards to the protected RegisterGlobalUpdate, always for the TagNames context; the
		''' result is the one asserted: True for a trigger, False for Nothing.
		''' </summary>
		Public Function Register(ByVal aTrigger As CProcessTrigger) As Boolean
			Return RegisterGlobalUpdate(CParameter.eControlingContext.TagNames, aTrigger)
		End Function
	End Class

	''' <summary>
	''' Reads _MAIN.STATE_TRIGGER as a Double; d starts at -1, a value none of the compared counts
	''' (1 and 2) can match by accident.
	''' </summary>
	Private Shared Function StateTrigger(ByVal aMirror As CMirror) As Double
		Dim d As Double = -1
		aMirror.GetParameter("_MAIN.STATE_TRIGGER").Value.GetConvertValue(d)
		Return d
	End Function

	''' <summary>
	''' Compares values as their ToString text, so asserts use strings such as "21.7" rather than
	''' numbers.
	''' </summary>
	Private Shared Function Value(ByVal b As CTestBench, ByVal astrName As String) As String
		Return b.Mirror.GetParameter(astrName).Value.ToString()
	End Function

	''' <summary>Runs a whole-device transfer and returns the progress it reported once it reached 100.</summary>
	Private Shared Function Transfer(ByVal aStart As Action(Of ProgressDelegate)) As List(Of String)
		' The progress delegate adds to this list while WaitFor polls it, so each Add is done
		' under a lock on the list itself.
		Dim aSteps As New List(Of String)
		' Each report becomes "<percent> <message>", for example 0 and "Transaction started" give
		' "0 Transaction started", the form that the assertions compare.
		aStart(Sub(n, strMessage)
				   SyncLock aSteps
					   aSteps.Add(n & " " & strMessage)
				   End SyncLock
			   End Sub)
		' Fails the test if WaitFor gives up before the final "100 Transaction finished" entry
		' arrives; the returned list holds every step reported up to then.
		Assert.True(CTestBench.WaitFor(Function() aSteps.Contains("100 Transaction finished")))
		Return aSteps
	End Function

	<Fact>
	Public Sub ReadCompleteDevice_ReportsProgress_LoadsModel_CountsTrigger_FillsVirtualStore()
		Dim b As New CTestBench()
		Dim aSteps = Transfer(AddressOf b.Communication.readCompleteDeviceAsync)
		' Exactly two progress reports are expected, the start at 0 and the finish at 100, with
		' nothing in between.
		Assert.Equal(New String() {"0 Transaction started", "100 Transaction finished"}, aSteps.ToArray())
		' The full read counts the state trigger, so after one read it reads 1.
		Assert.True(CTestBench.WaitFor(Function() StateTrigger(b.Mirror) = 1))
		' TEMP now holds the device value 21.7 instead of the model start value 20.5.
		Assert.Equal("21.7", Value(b, "TEMP"))

		' With communication stopped, the async read of TEMP must be answered from the store the
		' full read filled: the 1 set locally is replaced by 21.7.
		b.Server.StopCommunication()
		Dim aTemp As CParameter = b.Mirror.GetParameter("TEMP")
		aTemp.Value = New CProcessValue("1")
		Dim aList As New CProcessTagList
		aList.Add(aTemp)
		Assert.True(b.Mirror.AsyncReadTagList(aList, Nothing, Nothing))
		Assert.Equal("21.7", aTemp.Value.ToString())
	End Sub

	<Fact>
	Public Sub WriteCompleteDevice_WritesModelValues()
		Dim b As New CTestBench()
		b.Mirror.GetParameter("RANGE").Value = New CProcessValue("175")
		Dim aSteps = Transfer(AddressOf b.Communication.writeCompleteDeviceAsync)
		' Only the first step is checked; Transfer has already waited for the last one.
		Assert.Equal("0 Transaction started", aSteps(0))
		Assert.Equal("175", b.Device.GetValue("0x0103"))
	End Sub

	<Fact>
	Public Sub WriteCompleteDevice_OtherDeviceType_WritesNothing()
		Dim b As New CTestBench()
		' Device item 0x0002 = 18 is the same change that fails validation in TransferTests, so
		' the device no longer fits the model.
		b.Device.SetValue("0x0002", "18")
		b.Mirror.GetParameter("RANGE").Value = New CProcessValue("175")
		Transfer(AddressOf b.Communication.writeCompleteDeviceAsync)
		' Gives any write that might still be queued time to reach the device before counting.
		Thread.Sleep(100)
		Assert.Equal("150", b.Device.GetValue("0x0103"))
		' The transfer still reaches 100, but RANGE keeps its device value 150 and only two
		' requests arrive, the same count as the two keys of GetReadValidatedCommandList.
		Assert.Equal(2, b.Device.RequestCount)
	End Sub

	<Fact>
	Public Sub ReadGroup_ChildGroupReadsOnlyItsOwn_RootWithChildrenReadsAll()
		Dim b As New CTestBench()
		' Sets a device value for TAG so the test can tell whether the Identification group was
		' read.
		b.Device.SetValue("0x0003", "PT-7")
		Dim aProgress As New CCommunicationProgress("m")
		' False reads only Measurement's own tags; the progress object lets the test wait for the
		' end of the read.
		Assert.True(b.Mirror.ReadGroup("m", DirectCast(b.Mirror.GetGroup("Measurement"), CGroup), False, aProgress))
		Assert.True(CTestBench.WaitFor(Function() aProgress.IsFinished))
		Assert.Equal("21.7", Value(b, "TEMP"))
		' TAG is in Identification, so the child read leaves it at TT-101 although the device
		' holds PT-7.
		Assert.Equal("TT-101", Value(b, "TAG"))

		' The root group with True also reads its children, so TAG finally takes the device's
		' PT-7.
		Assert.True(b.Mirror.ReadGroup("r", DirectCast(b.Mirror.GetRootGroup("DTMZenvitecGroup"), CGroup), True))
		Assert.True(CTestBench.WaitFor(Function() Value(b, "TAG") = "PT-7"))
	End Sub

	<Fact>
	Public Sub WriteParameter_WritesTheModelValue()
		Dim b As New CTestBench()
		b.Mirror.GetParameter("RANGE").Value = New CProcessValue("175")
		Assert.True(b.Mirror.WriteParameter("w", "RANGE"))
		' WriteParameter only starts the transfer, so the device value is polled until it arrives.
		Assert.True(CTestBench.WaitFor(Function() b.Device.GetValue("0x0103") = "175"))
	End Sub

	<Fact>
	Public Sub WriteParameter_RefusesInvalidValueAndTagWithoutTransId()
		Dim b As New CTestBench()
		' A non-numeric RANGE value is refused before any request is made.
		b.Mirror.GetParameter("RANGE").Value = New CProcessValue("abc")
		Assert.False(b.Mirror.WriteParameter("w", "RANGE"))
		' The state trigger has no device command, so it cannot be written.
		Assert.False(b.Mirror.WriteParameter("w", "_MAIN.STATE_TRIGGER"))
		' Emptying the ServerKey leaves UNIT with no item to address, so the write is refused.
		b.Mirror.GetParameter("UNIT").TransId.ServerKey = String.Empty
		Assert.False(b.Mirror.WriteParameter("w", "UNIT"))
		Thread.Sleep(100)
		' None of the three refused writes reached the device.
		Assert.Equal(0, b.Device.RequestCount)
	End Sub

	<Fact>
	Public Sub CyclicRead_RepeatsValidatingOnlyFirst_StopsOnStop_RefusesZeroInterval()
		Dim b As New CTestBench()
		Dim aGroup As CGroup = b.Mirror.GetGroup("Measurement")
		' An interval of 0 is refused.
		Assert.False(b.Mirror.StartReadGroupCyclic("zero", aGroup, False, True, 0))
		' The version the first, validating cycle reads; VERSION is not in Measurement, so only
		' validation fills it.
		b.Device.SetValue("0x0001", "4")
		Assert.True(b.Mirror.StartReadGroupCyclic("cyc", aGroup, False, True, 100))
		Assert.True(CTestBench.WaitFor(Function() Value(b, "TEMP") = "21.7"))
		Assert.Equal("4", Value(b, "VERSION"))
		b.Device.SetValue("0x0001", "5")
		b.Device.SetValue("0x0101", "30")
		Dim nCount As Integer = b.Device.RequestCount
		Thread.Sleep(500)
		' At a 100 ms interval, 500 ms must add at least six requests.
		Assert.True(b.Device.RequestCount >= nCount + 6, "requests " & nCount & " -> " & b.Device.RequestCount)
		' TEMP follows the device change, but VERSION stays 4: later cycles do not validate again,
		' so 0x0001 is not read again.
		Assert.Equal("30", Value(b, "TEMP"))
		Assert.Equal("4", Value(b, "VERSION"))

		Assert.True(b.Mirror.StopReadGroupCyclic("cyc", False))
		' Lets a cycle that is already running finish before the baseline count is taken.
		Thread.Sleep(100)
		nCount = b.Device.RequestCount
		Thread.Sleep(400)
		' No request arrives after the stop.
		Assert.Equal(nCount, b.Device.RequestCount)
	End Sub

	<Fact>
	Public Sub CyclicRead_StartAgain_TakesTheNewInterval()
		Dim b As New CTestBench()
		Dim aGroup As CGroup = b.Mirror.GetGroup("Measurement")
		Assert.True(b.Mirror.StartReadGroupCyclic("cyc", aGroup, False, True, 100))
		Assert.True(CTestBench.WaitFor(Function() Value(b, "TEMP") = "21.7"))
		' Starting the same id again replaces the 100 ms interval with 60000 ms instead of adding
		' a second job.
		Assert.True(b.Mirror.StartReadGroupCyclic("cyc", aGroup, False, True, 60000))
		' Lets the cycle that was already due finish; after that, no request should come within
		' the long interval.
		Thread.Sleep(300)
		Dim nCount As Integer = b.Device.RequestCount
		Thread.Sleep(500)
		Assert.Equal(nCount, b.Device.RequestCount)
		b.Mirror.StopReadGroupCyclic("cyc", False)
	End Sub

	''' <summary>A restart while a cycle reads runs a validating cycle as soon as that one ends.</summary>
	<Fact>
	Public Sub CyclicRead_RestartDuringCycle_NextCycleValidates()
		Dim b As New CTestBench()
		Dim aGroup As CGroup = b.Mirror.GetGroup("Measurement")
		' Each answer takes 300 ms, so the restart below lands while the first cycle is still
		' reading.
		b.Device.ResponseDelay = 300
		Assert.True(b.Mirror.StartReadGroupCyclic("cyc", aGroup, False, True, 100))
		' The validate list is answered; the cycle's group read is still in flight.
		Assert.True(CTestBench.WaitFor(Function() b.Device.RequestCount > 0))
		' Restarting with 1000 ms while the first cycle is in flight.
		Assert.True(b.Mirror.StartReadGroupCyclic("cyc", aGroup, False, True, 1000))
		Assert.True(CTestBench.WaitFor(Function() Value(b, "TEMP") = "21.7"))
		' Requests taken by the first, validating cycle.
		Dim nValidatingCycle As Integer = b.Device.RequestCount
		b.Device.SetValue("0x0101", "30")
		Assert.True(CTestBench.WaitFor(Function() Value(b, "TEMP") = "30"))
		' The next cycle costs the same number of requests again, so it validated too.
		Assert.Equal(2 * nValidatingCycle, b.Device.RequestCount)
		b.Mirror.StopReadGroupCyclic("cyc", False)
	End Sub

	<Fact>
	Public Sub CyclicRead_FailedCycle_DiscardsTheJob()
		Dim b As New CTestBench()
		Assert.True(b.Mirror.StartReadGroupCyclic("cyc", b.Mirror.GetGroup("Measurement"), False, True, 100))
		Assert.True(CTestBench.WaitFor(Function() Value(b, "TEMP") = "21.7"))
		Dim nCount As Integer = b.Device.RequestCount
		' Taking the device offline makes the next cycle fail.
		b.Device.IsOffline = True
		Assert.True(CTestBench.WaitFor(Function() b.Device.RequestCount > nCount))
		' Lets the failing cycle end before the baseline is taken.
		Thread.Sleep(300)
		nCount = b.Device.RequestCount
		b.Device.IsOffline = False
		Thread.Sleep(400)
		' Even with the device back online no further cycle runs: the failed job was discarded.
		Assert.Equal(nCount, b.Device.RequestCount)
	End Sub

	<Fact>
	Public Sub GlobalUpdate_TagNamesFollowStateTrigger_TreeNamesFollowTree()
		Dim b As New CTestBench()
		Dim aTrigger As New CProcessTrigger
		Assert.True(b.Mirror.RegisterGlobalUpdate(CParameter.eControlingContext.TagNames, aTrigger))
		Transfer(AddressOf b.Communication.readCompleteDeviceAsync)
		' A full read signals a trigger registered for TagNames.
		Assert.True(CTestBench.WaitFor(Function() aTrigger.SignalCount > 0))

		Assert.True(b.Mirror.DeregisterGlobalUpdate(CParameter.eControlingContext.TagNames, aTrigger))
		Dim nSignals As Integer = aTrigger.SignalCount
		Transfer(AddressOf b.Communication.readCompleteDeviceAsync)
		' The second full read raises the state trigger to 2, yet the deregistered trigger gets no
		' more signals.
		Assert.True(CTestBench.WaitFor(Function() StateTrigger(b.Mirror) = 2))
		Assert.Equal(nSignals, aTrigger.SignalCount)

		Dim aTree As New CProcessTrigger
		Assert.True(b.Mirror.RegisterGlobalUpdate(CParameter.eControlingContext.TreeNames, aTree))
		b.Mirror.GetParameter("TEMP").Value = New CProcessValue("1")
		' A trigger registered for TreeNames is signalled exactly once by a direct value change,
		' and at once, with no waiting.
		Assert.Equal(1, aTree.SignalCount)
	End Sub

	<Fact>
	Public Sub ServerGlobalUpdate_RegistersThroughTheMirror_RefusesNoTrigger()
		Dim aServer As New CRegisterServer()
		' The mirror is built on the server and initialised before the server registers through
		' it.
		Assert.True(New Example.CExampleMirror(aServer).Init())
		Assert.True(aServer.Register(New CProcessTrigger))
		Assert.False(aServer.Register(Nothing))
	End Sub

	<Fact>
	Public Sub Notify_CountsTriggerAndRecordsTriggerWrite_SetValueSets()
		Dim aMirror As New CContextMirror(New Example.CExampleServer(Example.Program.ModelPath, Example.Program.CreateDevice()))
		Assert.True(aMirror.Init())
		Dim aNotify As IFunctionNotify = aMirror
		' A value-update notification counts the state trigger, but leaves the call origin at
		' caNone.
		aNotify.Notify(IFunctionNotify.ftEvent.enTriggerValueUpdate)
		Assert.Equal(1.0, StateTrigger(aMirror))
		Assert.Equal(CCallContext.eAction.caNone, aMirror.Origin)
		' A trigger-write notification records caTriggerWrite as origin without counting.
		aNotify.Notify(IFunctionNotify.ftEvent.enTriggerWrite)
		Assert.Equal(1.0, StateTrigger(aMirror))
		Assert.Equal(CCallContext.eAction.caTriggerWrite, aMirror.Origin)
		' Presets another origin to show the combined flags both count (1 to 2) and overwrite the
		' origin.
		aMirror.Origin = CCallContext.eAction.caGroupRead
		aNotify.Notify(IFunctionNotify.ftEvent.enTriggerWrite Or IFunctionNotify.ftEvent.enTriggerValueUpdate)
		Assert.Equal(2.0, StateTrigger(aMirror))
		Assert.Equal(CCallContext.eAction.caTriggerWrite, aMirror.Origin)

		Dim aTemp As CParameter = aMirror.GetParameter("TEMP")
		' SetValue through IParameterNotify stores the value in the parameter.
		Assert.True(DirectCast(aMirror, IParameterNotify).SetValue(aTemp, New CProcessValue("5")))
		Assert.Equal("5", aTemp.Value.ToString())
		Dim aGlobal As IMirrorGlobalData = aMirror
		' The mirror serves as its own IMirrorGlobalData, with the same Environment and itself as
		' ParameterNotify.
		Assert.Same(aMirror.Environment, aGlobal.Environment)
		Assert.Same(aMirror, aGlobal.ParameterNotify)
	End Sub

	<Fact>
	Public Sub DependParseProvider_LendsTheMirrorsCollections_TakesThemBackAndCloses()
		Dim b As New CTestBench(False)
		Dim aProvider As IDependParseProvider = b.Server
		' Each parser is created holding the mirror's collections, with language dependences
		' present and separators parsed.
		Dim aParser As CZenvitecDependParser = aProvider.Create()
		Assert.True(aParser.Dependences.LangDependences.Count > 0)
		Assert.NotNull(aParser.ParseSeparators())

		Dim aLang As New Hashtable
		' Puts a new collection, holding only a language table, into the parser so the test can
		' see that Completed takes back whatever the parser holds.
		aParser.Dependences = New CParserCollection(Nothing, aLang, Nothing, Nothing)
		aProvider.Completed(aParser)
		' After Completed the parser is closed and gives no separators.
		Assert.Null(aParser.ParseSeparators())
		Dim aNext As CZenvitecDependParser = aProvider.Create()
		' The next parser is handed the very table the previous one returned.
		Assert.Same(aLang, aNext.Dependences.LangDependences)
		aProvider.Completed(aNext)
	End Sub

	<Fact>
	Public Sub SetLanguage_WhileConnected_SwitchesTheCommunicationTexts()
		Dim b As New CTestBench()
		Assert.True(b.Server.SetLanguage(1031))
		' Request value 3 for 0x0106 into 0x0105 makes the device answer with an error, whose text
		' is looked up in the language just set.
		b.Communication.readAsync(New String() {"0x0106"}, New String() {"3"}, "0x0105")
		Assert.True(b.WaitEvents(1))
		Assert.Equal("Ungültige Auswahl", b.Errors(0).ResponseCodeText)
	End Sub
End Class
