Imports System.Threading
Imports System.Windows.Forms
Imports ICS.Libraries.ProcessModel
Imports MIDETRA.DTM.Model.CommunicationModel
Imports MIDETRA.DTM.Model.DataModel
Imports MIDETRA.DTM.Model.DataServer
Imports MIDETRA.DTM.PrivateFunctions
Imports Xunit

''' <summary>Item reads and writes, validation mode, process orders and cancelling, through the example server.</summary>
Public Class TransferTests

	Private Shared Function ReadOf(ByVal aBench As CTestBench, ByVal astrItem As String) As IReadItemEventArgs
		' Single fails the test unless exactly one read was reported for the item.
		Return aBench.Reads.Single(Function(r) r.Item = astrItem)
	End Function

	''' <summary>
	''' Checks the failed flag, the error class, a code array holding only anCode, and the
	''' translated text.
	''' </summary>
	Private Shared Sub AssertError(ByVal aItem As ICommunicationItemEventArgs, ByVal anCode As CCommandOrder.eResponseCode, ByVal astrText As String)
		Assert.True(aItem.IsFailed)
		Assert.Equal(TResponseCodeClass.ERROR_CODE, aItem.ResponseCodeClass)
		Assert.Equal(New Integer() {CInt(anCode)}, aItem.ResponseCode)
		Assert.Equal(astrText, aItem.ResponseCodeText)
	End Sub

	<Fact>
	Public Sub ReadItems_GroupAnnouncesStreamAndReportsDeviceValues()
		Dim aBench As New CTestBench()
		' A two-item group read records a single stream entry, 2, before the test reads the
		' values.
		aBench.Communication.readAsyncGroup(New String() {"0x0101", "0x0102"})
		Assert.True(aBench.WaitEvents(2))
		Assert.Equal(New Integer() {2}, aBench.Streams.ToArray())
		Assert.Equal(21.7, ReadOf(aBench, "0x0101").DoubleValue)
		Assert.Equal(32, ReadOf(aBench, "0x0102").IntValue)
	End Sub

	<Fact>
	Public Sub ReadItems_EachRequestParameterSetReportsItsItem()
		Dim aBench As New CTestBench()
		' Each of the two request values 1 and 2 for 0x0106 gives one read, both reported for
		' 0x0105 (11.5 and 12.5).
		aBench.Communication.readAsyncGroup(New String() {"0x0106"}, New String() {"1", "2"}, New String() {"0x0105"})
		Assert.True(aBench.WaitEvents(2))
		Assert.Equal(New Double() {11.5, 12.5}, aBench.Reads.Select(Function(r) r.DoubleValue).ToArray())
		Assert.True(aBench.Reads.All(Function(r) r.Item = "0x0105"))
	End Sub

	<Fact>
	Public Sub WriteItems_DeviceTakesValuesAndReadGivesThemBack()
		Dim aBench As New CTestBench()
		' Keys and values pair by position: 0x0102 gets 33 and 0x0103 gets 175.
		aBench.Communication.writeAsyncGroup(New String() {"0x0102", "0x0103"}, New String() {"33", "175"})
		Assert.True(aBench.WaitEvents(2))
		Assert.True(aBench.Writes.All(Function(w) w.IsSucceeded))
		Assert.Equal("33", aBench.Device.GetValue("0x0102"))
		Assert.Equal("175", aBench.Device.GetValue("0x0103"))
		aBench.Communication.readAsync("0x0102")
		Assert.True(aBench.WaitEvents(3))
		Assert.Equal(33, ReadOf(aBench, "0x0102").IntValue)
	End Sub

	' Error paths of item transfers
	<Fact>
	Public Sub ItemErrors_UnknownEmptyAndWrongValueCount()
		Dim aBench As New CTestBench()
		aBench.Communication.readAsync("0x9999")
		Assert.True(aBench.WaitEvents(1))
		AssertError(aBench.Errors.Single(Function(e) e.Item = "0x9999"), CCommandOrder.eResponseCode.coNoCommand, "The device has no such item")

		' In a group, only the unknown item fails, with the same translated text.
		aBench.Communication.readAsyncGroup(New String() {"0x0101", "0x9999"})
		Assert.True(aBench.WaitEvents(3))
		Assert.Equal(21.7, ReadOf(aBench, "0x0101").DoubleValue)
		AssertError(aBench.Errors.Last(), CCommandOrder.eResponseCode.coNoCommand, "The device has no such item")
		Assert.Equal("0x9999", aBench.Errors.Last().Item)

		' An empty key fails the whole group: 0x0101 and "" both get coSDCEmpty, bringing the
		' events to 5.
		aBench.Communication.readAsyncGroup(New String() {"0x0101", ""})
		Assert.True(aBench.WaitEvents(5))
		For Each strKey As String In New String() {"0x0101", ""}
			AssertError(aBench.Errors.Single(Function(e) e.Item = strKey), CCommandOrder.eResponseCode.coSDCEmpty, "Empty item key")
		Next

		' Three values for two keys fail as a single error on 0x0105; Reads still holds only the
		' one read from the first group.
		aBench.Communication.readAsyncGroup(New String() {"0x0106", "0x0103"}, New String() {"1", "2", "3"}, New String() {"0x0105"})
		Assert.True(aBench.WaitEvents(6))
		AssertError(aBench.Errors.Single(Function(e) e.Item = "0x0105"), CCommandOrder.eResponseCode.coInvNumOfValues, "Wrong number of values")
		Assert.Single(aBench.Reads)
	End Sub

	<Fact>
	Public Sub ItemErrors_NotConnected()
		' A bench built with False answers reads with a communication error, and openConnection is
		' refused.
		Dim aBench As New CTestBench(False)
		aBench.Communication.readAsync("0x0101")
		Assert.True(aBench.WaitEvents(1))
		AssertError(aBench.Errors.Single(), CCommandOrder.eResponseCode.coCommError, "Communication error")
		Assert.False(aBench.Communication.openConnection(TValidateType.csValidationNotYet))
	End Sub

	''' <summary>The device requests a read of 0x0101 costs: 3 when validated, 1 when not.</summary>
	Private Shared Function ReadCost(ByVal aBench As CTestBench) As Integer
		' Counts the device requests that a single read of 0x0101 adds, waiting for its one event
		' first.
		Dim nBefore As Integer = aBench.Device.RequestCount
		Dim nEvents As Integer = aBench.EventCount
		aBench.Communication.readAsync("0x0101")
		Assert.True(aBench.WaitEvents(nEvents + 1))
		Return aBench.Device.RequestCount - nBefore
	End Function

	<Fact>
	Public Sub ValidationMode_OnceAfterNotYet_EveryCallOtherwise()
		Dim aBench As New CTestBench()
		' After csValidationNotYet only the first read validates (3 requests), and later ones cost
		' 1.
		Assert.True(aBench.Communication.openConnection(TValidateType.csValidationNotYet))
		Assert.Equal(3, ReadCost(aBench))
		Assert.Equal(1, ReadCost(aBench))
		aBench.Communication.closeConnection()
		' After closeConnection reads still succeed, but each one validates again.
		Assert.Equal(3, ReadCost(aBench))
		Assert.Equal(3, ReadCost(aBench))
		' With csValidationNotStarted every read validates.
		Assert.True(aBench.Communication.openConnection(TValidateType.csValidationNotStarted))
		Assert.Equal(3, ReadCost(aBench))
		Assert.Equal(3, ReadCost(aBench))
		' All six reads succeeded.
		Assert.Equal(6, aBench.Reads.Count)
	End Sub

	<Theory>
	<InlineData("0x0002", "18")>
	<InlineData("0x0001", "7")>
	Public Sub ValidationMode_DeviceNotFittingTheModelFailsTheItem(ByVal astrKey As String, ByVal astrValue As String)
		Dim aBench As New CTestBench()
		' Either device type 18 or version 7 makes the device not fit the model.
		aBench.Device.SetValue(astrKey, astrValue)
		aBench.Communication.readAsync("0x0101")
		Assert.True(aBench.WaitEvents(1))
		' The failure is reported on the item that was read, not on the validated keys.
		AssertError(aBench.Errors.Single(), CCommandOrder.eResponseCode.coValidateFailed, "Device version not supported")
		Assert.Equal("0x0101", aBench.Errors(0).Item)
	End Sub

	Private Class CClient
		Implements IProcessObject
		''' <summary>
		''' The order client needs an IProcessObject; an empty InvokeId is all these orders require.
		''' </summary>
		Public ReadOnly Property InvokeId() As String Implements IProcessObject.InvokeId
			Get
				Return String.Empty
			End Get
		End Property
	End Class

	''' <summary>Posts an order of the tag built through the mirror and waits until its client is called.</summary>
	Private Shared Function Post(ByVal aBench As CTestBench, ByVal astrTag As String, ByVal abRead As Boolean) As COrder
		Dim aTags As New CProcessTagList
		aTags.Add(aBench.Mirror.GetParameter(astrTag))
		Dim aDone As COrder = Nothing
		' The callback stores the finished order; WaitFor polls for it, which fails the test if
		' the client is never called.
		Dim aClient As New CProcessOrderClient(New CClient, Sub(o, c) aDone = DirectCast(o, COrder))
		' Orders are packed with no validation, so a connected read costs exactly one request.
		Dim aArgs() As Object = COrder.PackTransArgs(COrder.eValidateType.None, False, False, Nothing)
		Dim aOrder As CProcessOrder = If(abRead, aBench.Mirror.GetAsyncReadOrder(aTags, aClient, aArgs), aBench.Mirror.GetAsyncWriteOrder(aTags, aClient, aArgs))
		' The mirror builds a CCommandOrder for both reads and writes.
		Assert.IsType(Of CCommandOrder)(aOrder)
		Assert.True(aBench.Mirror.PostOrder(aOrder))
		Assert.True(CTestBench.WaitFor(Function() Not aDone Is Nothing))
		Return aDone
	End Function

	<Fact>
	Public Sub ProcessOrders_GoToTheDeviceWhenConnected()
		Dim aBench As New CTestBench()
		Assert.True(Post(aBench, "TEMP", True).IsSucceeded)
		Assert.Equal("21.7", aBench.Mirror.GetParameter("TEMP").Value.ToString())
		' With no validation, the read costs exactly one request.
		Assert.Equal(1, aBench.Device.RequestCount)
	End Sub

	<Fact>
	Public Sub ProcessOrders_GoToTheVirtualStoreWhenNotConnected()
		Dim aBench As New CTestBench(False)
		Dim aTemp As CParameter = aBench.Mirror.GetParameter("TEMP")
		Post(aBench, "TEMP", True)
		' Without a connection the read is served from the virtual store, which starts at the
		' model value 20.5.
		Assert.Equal("20.5", aTemp.Value.ToString())
		' The write stores 30; the model value is then set to 0 so the last read shows that the 30
		' comes from the store.
		aBench.Mirror.SetValue(aTemp, New CProcessValue("30"))
		Post(aBench, "TEMP", False)
		aBench.Mirror.SetValue(aTemp, New CProcessValue("0"))
		Post(aBench, "TEMP", True)
		Assert.Equal("30", aTemp.Value.ToString())
		Assert.Equal(0, aBench.Device.RequestCount)
	End Sub

	<Fact>
	Public Sub ProcessOrders_ValidatedCommandListIsBuiltWithoutStarting()
		Dim aBench As New CTestBench()
		' Builds the validate list, whose keys are 0x0001 and 0x0002, without sending anything to
		' the device.
		Dim aList As CAsyncCommandList = aBench.Server.GetReadValidatedCommandList("id", "", True)
		Assert.Equal(New String() {"0x0001", "0x0002"}, Enumerable.Range(0, aList.Count).Select(Function(i) aList(i).ServerKey).ToArray())
		Thread.Sleep(100)
		Assert.Equal(0, aBench.Device.RequestCount)
	End Sub

	<Fact>
	Public Sub ProcessOrders_OrderWithoutCommandIsCancelledAsNoCommand()
		Dim aBench As New CTestBench()
		Dim aOrder As COrder = Post(aBench, "_MAIN.STATE_TRIGGER", True)
		' The state trigger has no device command, so its order ends with coNoCommand and its
		' text.
		Assert.Equal(CInt(CCommandOrder.eResponseCode.coNoCommand), aOrder.ErrorCode.Code)
		Assert.Equal("The device has no such item", aOrder.ErrorCode.ErrorText)
	End Sub

	<Fact>
	Public Sub Cancel_AbortAllSilencesRunningItemReads()
		Dim aBench As New CTestBench()
		' The 300 ms delay lets the abort land before any answer.
		aBench.Device.ResponseDelay = 300
		aBench.Communication.readAsync("0x0101")
		aBench.Communication.abortAllAsync()
		Thread.Sleep(900)
		' The aborted read raises no event, announces no stream and adds no request.
		Assert.Equal(0, aBench.EventCount)
		Assert.Empty(aBench.Streams)
		Assert.Equal(0, aBench.Device.RequestCount)
	End Sub

	<Fact>
	Public Sub Cancel_TransactionByIdKeepsTheModelValue()
		Dim aBench As New CTestBench()
		aBench.Device.ResponseDelay = 300
		Assert.True(aBench.Mirror.ReadGroup("job-1", DirectCast(aBench.Mirror.GetGroup("Measurement"), CGroup), False))
		' Cancelling by the transaction id stops the group read, so TEMP keeps the model value
		' 20.5.
		Assert.True(aBench.Mirror.CancelTransaction("job-1"))
		Thread.Sleep(900)
		Assert.Equal("20.5", aBench.Mirror.GetParameter("TEMP").Value.ToString())
		Assert.Equal(0, aBench.Device.RequestCount)
	End Sub

	<Fact>
	Public Sub Cancel_UnknownIdIsIgnored()
		Dim aBench As New CTestBench()
		aBench.Device.ResponseDelay = 200
		aBench.Communication.readAsync("0x0101")
		' An unknown id is accepted and leaves the running read alone.
		Assert.True(aBench.Mirror.CancelTransaction("unknown"))
		Assert.True(aBench.WaitEvents(1))
		Assert.Equal(21.7, ReadOf(aBench, "0x0101").DoubleValue)
	End Sub

	' invokeControl
	<Fact>
	Public Sub InvokeControl_RaisesReadEventsOnTheControlsThread()
		Dim aBench As New CTestBench()
		Using aControl As New Control()
			' Reading Handle creates the control on the test thread, so events marshalled to it
			' run there.
			Dim hHandle As IntPtr = aControl.Handle
			aBench.Communication.invokeControl = aControl
			Dim nThread As Integer = 0
			AddHandler aBench.Communication.ReadAsyncEvent, Sub(a) nThread = Thread.CurrentThread.ManagedThreadId
			aBench.Communication.readAsync("0x0101")
			Dim aWatch As Stopwatch = Stopwatch.StartNew()
			While aBench.Reads.Count = 0 AndAlso aWatch.ElapsedMilliseconds < 5000
				' Pumps the message queue so the marshalled event can run while the loop waits,
				' for at most 5 seconds.
				Application.DoEvents()
				Thread.Sleep(5)
			End While
			Assert.Equal(21.7, ReadOf(aBench, "0x0101").DoubleValue)
			' The handler ran on the same thread as the test, the one that owns the control.
			Assert.Equal(Thread.CurrentThread.ManagedThreadId, nThread)
		End Using
	End Sub
End Class
