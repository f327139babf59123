Imports System.IO
Imports Xunit
Imports Example
Imports DeviceSimulation
Imports MIDETRA.DTM.Model.DataModel

''' <summary>Loading the example model, lookups, texts in two languages, user level, and their error paths.</summary>
Public Class ModelTests
	''' <summary>
	''' The server behind the last mirror that NewMirror built, kept so tests can call server
	''' methods such as SetLanguage on it.
	''' </summary>
	Private m_Server As CExampleServer

	''' <summary>A server and mirror on the model in astrPath (default: the sample model); Init is not run.</summary>
	Private Function NewMirror(Optional ByVal astrPath As String = Nothing) As CExampleMirror
		' Each call replaces m_Server and gives the server a fresh simulated device.
		m_Server = New CExampleServer(If(astrPath, Program.ModelPath), New CSimulatedDevice)
		Return New CExampleMirror(m_Server)
	End Function

	''' <summary>
	''' Like NewMirror with the default model, but fails the test unless Init succeeds.
	''' </summary>
	Private Function Loaded() As CExampleMirror
		Dim aMirror As CExampleMirror = NewMirror()
		Assert.True(aMirror.Init())
		Return aMirror
	End Function

	''' <summary>
	''' Joins the group's tag names with single spaces; Trim drops the trailing one, and an empty
	''' group gives an empty string.
	''' </summary>
	Private Shared Function TagNames(ByVal aGroup As ICS.Libraries.ProcessModel.CProcessGroup) As String
		Dim strNames As String = String.Empty
		For i As Integer = 0 To aGroup.Tags.Count - 1
			strNames &= aGroup.Tags(i).Name & " "
		Next
		Return strNames.Trim()
	End Function

	<Fact>
	Public Sub InitLoadsBlocksGroupsAndStartValues()
		Dim aMirror As CExampleMirror = Loaded()
		Assert.Equal("_MAINPARAMTABLE", aMirror.Blocks(0).Name)
		Assert.Equal("SENSOR", aMirror.Blocks(1).Name)
		Dim aRoot = aMirror.GetRootGroup("DTMZenvitecGroup")
		Assert.Equal(2, aRoot.Children.Count)
		Assert.Equal("Identification", aRoot.Children(0).Name)
		Assert.Equal("VERSION DEVTYPE TAG", TagNames(aRoot.Children(0)))
		Assert.Equal("Measurement", aRoot.Children(1).Name)
		Assert.Equal("TEMP UNIT RANGE", TagNames(aRoot.Children(1)))   ' the separator LIMITS is no parameter
		' 20.5 is the start value from the model, not the device's 21.7.
		Assert.Equal("20.5", aMirror.GetParameter("TEMP").Value.ToString())
		Assert.NotNull(aMirror.GetParameter("_MAIN.STATE_TRIGGER"))
		Assert.Equal(1, aMirror.LogErrorMode)   ' from _MAIN.SUPRESS_FRAME_MESSAGES, and the load still succeeds
	End Sub

	<Fact>
	Public Sub LookupsResolveMainReferencedAndDeviceParameters()
		Dim aMirror As CExampleMirror = Loaded()
		Assert.Equal("_MAIN.PRECISION", aMirror.GetParameter("_MAIN.PRECISION").Name)
		' The main parameter ADDITIONAL_INFO_LINE resolves to the very TAG object, and only such
		' referencing main parameters count as referenced.
		Assert.Same(aMirror.GetParameter("TAG"), aMirror.GetParameter("_MAIN.ADDITIONAL_INFO_LINE"))
		Assert.Equal("TEMP", aMirror.GetParameter("TEMP").Name)
		Assert.Null(aMirror.GetParameter("NOPE"))
		Assert.Null(aMirror.GetParameter("_MAIN.NOPE"))
		Assert.True(aMirror.IsReferencedMainParameter("_MAIN.ADDITIONAL_INFO_LINE"))
		Assert.False(aMirror.IsReferencedMainParameter("_MAIN.PRECISION"))
		Assert.False(aMirror.IsReferencedMainParameter("TAG"))

		Assert.Equal("HART", aMirror.GetMainTableItem("PROTOCOL"))
		' An item that reads as empty is also left out of the table returned by
		' GetMainTableItems(True).
		Assert.Equal("", aMirror.GetMainTableItem("GLOBALVALIDATE"))
		Dim aItems As Hashtable = aMirror.GetMainTableItems(True)
		Assert.Equal("HART", aItems("PROTOCOL"))
		Assert.True(aItems.ContainsKey("INVALIDVERSION") AndAlso aItems.ContainsKey("MANUFACTURER"))
		Assert.False(aItems.ContainsKey("GLOBALVALIDATE"))
		Assert.Equal(0.01, aMirror.RangeTolerance.Tolerance)
	End Sub

	<Fact>
	Public Sub TextsFollowTheLanguage()
		Dim aMirror As CExampleMirror = Loaded()
		' Before any SetLanguage, a key comes back unchanged.
		Assert.Equal("DEVICE", m_Server.GetLanguageText("DEVICE"))   ' no language yet
		Dim aGlobal As IMirrorGlobalData = aMirror
		' Each case is LCID, language id, dictionary text, device text and the TEMP label; both
		' languages are checked the same way in turn.
		For Each aCase As String() In {New String() {"1033", "eng", "Communication error", "Temperature transmitter", "Temperature"},
									   New String() {"1031", "deu", "Kommunikationsfehler", "Temperaturtransmitter", "Temperatur"}}
			Assert.True(m_Server.SetLanguage(CInt(aCase(0))))
			Assert.Equal(aCase(1), aMirror.Environment.LanguageId)
			Assert.Equal(aCase(2), aMirror.GetDictonaryText("coCommError"))
			Assert.Equal(aCase(3), m_Server.GetLanguageText("DEVICE"))
			Assert.Equal(aCase(4), aMirror.GetParameter("TEMP").Label)
			Assert.Equal(aCase(4), aGlobal.GetLanguageText("_LANGUAGE.TEMP"))
		Next
		' An unknown dictionary key falls back to the key itself.
		Assert.Equal("NOKEY", aMirror.GetDictonaryText("NOKEY"))
		Assert.Equal("Device version not supported", aMirror.GetValidateErrorText("coValidateFailed"))
		Dim astrKeys() As String = {"TEMP", "coCommError", "NOKEY"}
		' With "" every known key is translated, including TEMP; with "x" TEMP stays as it is
		' while coCommError is still translated.
		Assert.Equal({"Temperatur", "Kommunikationsfehler", "NOKEY"}, m_Server.GetDictionaryTexts("", astrKeys))
		Assert.Equal({"TEMP", "Kommunikationsfehler", "NOKEY"}, m_Server.GetDictionaryTexts("x", astrKeys))
	End Sub

	<Fact>
	Public Sub ServerWithoutMirrorKeepsItsOwnLanguage()
		Dim aServer As New CExampleServer(Program.ModelPath, New CSimulatedDevice)
		' A server with no mirror still switches its own texts to German.
		Assert.True(aServer.SetLanguage(1031))
		Assert.Equal("Temperaturtransmitter", aServer.GetLanguageText("DEVICE"))
	End Sub

	<Fact>
	Public Sub UnknownLanguageKeepsThePreviousOne()
		Dim aMirror As CExampleMirror = Loaded()
		Assert.True(m_Server.SetLanguage(1031))
		' 1036 is refused, and the German set before stays in force.
		Assert.False(m_Server.SetLanguage(1036))   ' the dictionary has no French
		Assert.Equal("deu", aMirror.Environment.LanguageId)
		Assert.Equal("Kommunikationsfehler", aMirror.GetDictonaryText("coCommError"))
	End Sub

	<Fact>
	Public Sub UserLevelAndInstanceInfoReachTheEnvironment()
		Dim aMirror As CExampleMirror = Loaded()
		' Role 1 gives user level 2 and role 9 gives 0; each time the Environment gets the same
		' level.
		aMirror.SetUserLevelFromUserRole(1)
		Assert.Equal(2, aMirror.UserLevel)
		Assert.Equal(2, aMirror.Environment.UserLevel)
		aMirror.SetUserLevelFromUserRole(9)
		Assert.Equal(0, aMirror.UserLevel)
		Assert.Equal(0, aMirror.Environment.UserLevel)
		' Tag and version are passed through to the Environment.
		aMirror.SetInstanceInfo("TT-1", "1.2")
		Assert.Equal("TT-1", aMirror.Environment.SystemTag)
		Assert.Equal("1.2", aMirror.Environment.VersionInformation)
	End Sub

	<Fact>
	Public Sub MissingDatabaseFailsInit()
		' Passing the folder of the model path instead of the model path makes Init fail.
		Assert.False(NewMirror(Path.GetDirectoryName(Program.ModelPath)).Init())   ' the bin folder has no Device.zdb
	End Sub
End Class
