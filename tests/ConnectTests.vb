Imports System.IO
Imports System.Text.RegularExpressions
Imports MIDETRA.DTM.Model.ChannelModel
Imports MIDETRA.DTM.Model.DataModel
Imports MIDETRA.DTM.Model.DataServer
Imports MIDETRA.DTM.PrivateFunctions
Imports Xunit

''' <summary>Connecting the device, its channels and disconnecting.</summary>
Public Class ConnectTests
	''' <summary>
	''' Each space-separated pair names a model parameter and the server key a connect is expected
	''' to give it.
	''' </summary>
	Private Const SdcKeys As String = "VERSION=0x0001 DEVTYPE=0x0002 TAG=0x0003 TEMP=0x0101 UNIT=0x0102 RANGE=0x0103 CHVALUE=0x0105 CHINDEX=0x0106"

	''' <summary>
	''' The second block of the mirror, whose reference-parameter count rises on connect and falls
	''' to 0 on stop.
	''' </summary>
	Private Shared Function SensorBlock(ByVal aBench As CTestBench) As CBlock
		Return DirectCast(aBench.Mirror.Blocks(1), CBlock)
	End Function

	<Fact>
	Public Sub ConnectGivesServerKeysSdcItemsAndCommunication()
		' The bench is built without connecting, so the state can be checked before and after
		' CreateCommunicationModule.
		Dim aBench As New CTestBench(False)
		Assert.Equal(0, aBench.Server.ConnectState)
		Assert.True(aBench.Server.CreateCommunicationModule())
		Assert.Equal(CInt(CTransServer.eConnectState.csConnected), aBench.Server.ConnectState)
		For Each strPair As String In SdcKeys.Split(" "c)
			Dim aTransId = aBench.Mirror.GetParameter(strPair.Split("="c)(0)).TransId
			Assert.Equal(strPair.Split("="c)(1), aTransId.ServerKey)
			Assert.True(aTransId.IsValid)
		Next
		' A parameter outside the pairs above is expected to keep an empty server key after the
		' connect.
		Assert.Equal("", aBench.Mirror.GetParameter("_MAIN.STATE_TRIGGER").TransId.ServerKey)
		Assert.Equal("1200", aBench.Mirror.GetSDCTableItem("BAUDRATE"))
		Assert.Same(aBench.Server, aBench.Mirror.Environment.Communication)
		Assert.Equal(1, SensorBlock(aBench).ComRefParamCount)
	End Sub

	<Fact>
	Public Sub ChannelModuleListsChannelsInTheCurrentLanguage()
		Dim aBench As New CTestBench()
		Assert.True(aBench.Server.CreateChannelModule())
		Dim aChannels As CZenvitecChannelModule = Assert.IsType(Of CZenvitecChannelModule)(aBench.Server.ChannelModule)
		Assert.Equal(2, aChannels.ChannelCount)
		Assert.Equal("PV", aChannels.ChannelName(0))
		Assert.Equal("SV", aChannels.ChannelName(1))
		Assert.Equal("Primary variable", aChannels.ChannelLabel(0))
		' The same module object returns German labels after the switch, so its labels are
		' expected to follow the current language.
		Assert.True(aBench.Server.SetLanguage(1031))
		Assert.Equal("Primärwert", aChannels.ChannelLabel(0))
		Assert.Equal("Sekundärwert", aChannels.ChannelLabel(1))
	End Sub

	<Fact>
	Public Sub StopCommunicationUndoesTheConnect()
		Dim aBench As New CTestBench()
		' The test expects the stop to drop to csVirtual, raise OnDisconnect once with True, clear
		' the server keys and SDC items, and detach the mirror's communication.
		Assert.True(aBench.Server.StopCommunication())
		Assert.Equal(CInt(CTransServer.eConnectState.csVirtual), aBench.Server.ConnectState)
		Assert.Equal(New Boolean() {True}, aBench.Disconnects.ToArray())
		Assert.Equal("", aBench.Mirror.GetParameter("TEMP").TransId.ServerKey)
		Assert.Equal(0, SensorBlock(aBench).ComRefParamCount)
		Assert.Equal("", aBench.Mirror.GetSDCTableItem("BAUDRATE"))
		Assert.Null(aBench.Mirror.Environment.Communication)
	End Sub

	''' <summary>
	''' Exposes the protected OnTerminateGUI so the test can raise a lost GUI from outside.
	''' </summary>
	Private Class CGuiServer
		Inherits Example.CExampleServer
		Public Sub New()
			MyBase.New(Example.Program.ModelPath, Example.Program.CreateDevice())
		End Sub
		Public Sub TerminateGUI()
			OnTerminateGUI()
		End Sub
	End Class

	<Fact>
	Public Sub LosingTheGuiRaisesOnDisconnectFalse()
		Dim aServer As New CGuiServer
		Dim aDisconnects As New List(Of Boolean)
		AddHandler DirectCast(aServer, ICommunicationRemote).OnDisconnect, Sub(bTerminated) aDisconnects.Add(bTerminated)
		aServer.TerminateGUI()
		' Losing the GUI is expected to report False, unlike StopCommunication, which reports
		' True.
		Assert.Equal(New Boolean() {False}, aDisconnects.ToArray())
	End Sub

	''' <summary>A copy of the sample model in a fresh folder, with a pattern replaced in one file (the file deleted if the replacement is Nothing).</summary>
	Private Shared Function ChangedModel(ByVal astrFile As String, ByVal astrOld As String, ByVal astrNew As String) As String
		' A fresh GUID-named folder per call keeps the theory cases from changing each other's
		' model files.
		Dim strPath As String = Path.Combine(Path.GetTempPath(), "ConnectTests_" & Guid.NewGuid().ToString("N"))
		Directory.CreateDirectory(strPath)
		For Each strFile As String In Directory.GetFiles(Example.Program.ModelPath)
			File.Copy(strFile, Path.Combine(strPath, Path.GetFileName(strFile)))
		Next
		Dim strTarget As String = Path.Combine(strPath, astrFile)
		If astrNew Is Nothing Then
			File.Delete(strTarget)
		Else
			Dim strText As String = File.ReadAllText(strTarget)
			' Checking the match first makes a pattern that no longer fits the model fail here,
			' instead of leaving the copy unchanged and the case testing nothing.
			Assert.Matches(astrOld, strText)
			File.WriteAllText(strTarget, Regex.Replace(strText, astrOld, astrNew))
		End If
		Return strPath
	End Function

	''' <summary>A failure before the module exists leaves the state untouched (0); one after it stops the communication (1).</summary>
	<Theory>
	<InlineData("HartCommands.zdb", "", Nothing, 0)>
	<InlineData("Device.zdb", "\t(VERSION|VALIDATE)(?=\t_LANGUAGE)", vbTab, 1)>
	<InlineData("Device.zdb", "PROTOCOL\tHART", "PROTOCOL" & vbTab & "PROFIBUS", 0)>
	<InlineData("Device.zdb", "PROTOCOL\tHART\n", "", 0)>
	Public Sub ConnectFailsOnAnIncompleteModel(ByVal astrFile As String, ByVal astrOld As String, ByVal astrNew As String, ByVal anState As Integer)
		' The cases delete the HART commands file, blank the VERSION or VALIDATE field before
		' _LANGUAGE, change the protocol to PROFIBUS, or remove the PROTOCOL HART line.
		Dim aBench As New CTestBench(False, ChangedModel(astrFile, astrOld, astrNew))
		Assert.False(aBench.Server.CreateCommunicationModule())
		' Only the blanked-field case is expected to leave state 1; the others stay at 0.
		Assert.Equal(anState, aBench.Server.ConnectState)
		' In every case the mirror is expected to end with no communication.
		Assert.Null(aBench.Mirror.Environment.Communication)
	End Sub
End Class
