Imports Xunit
Imports ICS.Libraries.Core
Imports ICS.Libraries.ProcessModel
Imports MIDETRA.DTM.Model.CommunicationModel
Imports MIDETRA.DTM.PrivateFunctions
Imports MIDETRA.DTM.Model.DataServer

' SetToIntArrayHandler changes process-wide state: this collection runs alone.
<CollectionDefinition("ToIntArray", DisableParallelization:=True)>
Public Class ToIntArrayCollection
End Class

''' <summary>
''' The tests share this collection because one of them replaces a process-wide converter that the
''' other item tests rely on.
''' </summary>
<Collection("ToIntArray")>
Public Class CommunicationItemTests
	Private Shared Function TransId() As IProcessTransId
		Dim aId As New CProcessTransId(1, 1)
		aId.ServerKey = "0x0101"
		Return aId
	End Function

	''' <summary>
	''' The arguments are the communication status, the device status and then one response code per
	''' command; the text is always "text".
	''' </summary>
	Private Shared Function Code(ByVal anComm As Integer, ByVal anDevice As Integer, ParamArray anResponses() As Integer) As CResponseCode
		Return New CResponseCode(anComm, anDevice, anResponses, "text")
	End Function

	<Fact>
	Public Sub ItemReportsFailedAndSucceededResults()
		' Statuses 3 and 4 with responses {0, 5} are expected to give a failed item of class
		' ERROR_CODE.
		Dim aFailed As New CCommunicationItem(TransId(), Code(3, 4, 0, 5))
		Assert.True(aFailed.IsFailed)
		Assert.False(aFailed.IsSucceeded)
		Assert.Equal("0x0101", aFailed.Item)
		Assert.Equal(New Integer() {0, 5}, aFailed.ResponseCode)
		' Writing into the returned array must not reach the item: the next read still gives {0,
		' 5}.
		aFailed.ResponseCode(1) = 9
		Assert.Equal(New Integer() {0, 5}, aFailed.ResponseCode)
		Assert.Equal(TResponseCodeClass.ERROR_CODE, aFailed.ResponseCodeClass)
		Assert.Equal("text", aFailed.ResponseCodeText)
		Assert.Equal(3, aFailed.CommunicationStatus)
		Assert.Equal(4, aFailed.DeviceStatus)
		' All zeros are expected to count as success with class INFO_CODE.
		Dim aOk As New CCommunicationItem(TransId(), Code(0, 0, 0))
		Assert.True(aOk.IsSucceeded)
		Assert.False(aOk.IsFailed)
		Assert.Equal(TResponseCodeClass.INFO_CODE, aOk.ResponseCodeClass)
	End Sub

	<Fact>
	Public Sub ResponseCodeClassFollowsErrorClass()
		' Device status 2 alone is expected to give FATAL_CODE, and a nonzero response 7 with zero
		' statuses WARNING_CODE.
		Assert.Equal(TResponseCodeClass.FATAL_CODE, New CCommunicationItem(TransId(), Code(0, 2, 0)).ResponseCodeClass)
		Assert.Equal(TResponseCodeClass.WARNING_CODE, New CCommunicationItem(TransId(), Code(0, 0, 0, 7)).ResponseCodeClass)
	End Sub

	<Fact>
	Public Sub CreateFromGivesOneItemPerKeySharingTheCode()
		' Code 5 builds a PROC_ERROR error code whose CommandResponse is {5}, and every item made
		' from the two keys is expected to carry it.
		Dim aItems() As CCommunicationItem = CCommunicationItem.CreateFrom(New String() {"a", "b"}, New CProcessTagErrorCode(5, CProcessTagErrorCode.eTier.App, "text"))
		Assert.Equal(New String() {"a", "b"}, Array.ConvertAll(aItems, Function(x) x.Item))
		For Each x As CCommunicationItem In aItems
			Assert.True(x.IsFailed)
			Assert.Equal(New Integer() {5}, x.ResponseCode)
			Assert.Equal("text", x.ResponseCodeText)
		Next
	End Sub

	<Fact>
	Public Sub ReadItemConvertsValueOrGivesDefaults()
		Dim r As New CReadCommunicationItem(TransId(), Code(0, 0, 0), New CProcessValue("21.5"))
		Assert.Equal(21.5, r.DoubleValue)
		' The expected 22 matches VB's CInt on 21.5, which rounds a half to the even neighbour.
		Assert.Equal(22, r.IntValue)
		Assert.Equal("21.5", r.Value)
		' With no value, the numeric views are expected to fall back to 0 and the text to "".
		r = New CReadCommunicationItem(TransId(), Code(0, 0, 0), Nothing)
		Assert.Equal(0.0, r.DoubleValue)
		Assert.Equal(0, r.IntValue)
		Assert.Equal("", r.Value)
	End Sub

	<Fact>
	Public Sub ToIntArrayHandlerReplacesConverter()
		' Finally puts the default converter back even when the assertion fails, since the handler
		' stays set for the whole process.
		Try
			' The handler ignores its input, so response {1} must come out as {42}.
			CCommunicationItem.SetToIntArrayHandler(Function(c) New Integer() {42})
			Assert.Equal(New Integer() {42}, New CCommunicationItem(TransId(), Code(0, 0, 1)).ResponseCode)
		Finally
			DefaultConverter.Restore()
		End Try
	End Sub

	' Reaches the Protected Shared default converter to put it back.
	Private Class DefaultConverter
		Inherits CCommunicationItem
		''' <summary>
		''' Never called; the class exists only to inherit access to the Protected Shared members.
		''' </summary>
		Private Sub New()
			MyBase.New(String.Empty, Nothing)
		End Sub
		Public Shared Sub Restore()
			SetToIntArrayHandler(AddressOf ConvertToIntArray)
		End Sub
	End Class
End Class

Public Class PrivateFunctionsProgressTests
	<Fact>
	Public Sub ProgressAndMessagesReachDelegate()
		Dim aLog As New List(Of String)
		' A plain Progress assignment reaches the delegate with an empty message, hence "40:".
		Dim p As IWorkProgress = New CPrivateFunctionsProgress("k", Sub(n, m) aLog.Add(n & ":" & m))
		p.Progress = 40
		p.SetMessage(70, "msg")
		Assert.Equal(New String() {"40:", "70:msg"}, aLog.ToArray())
	End Sub
End Class
