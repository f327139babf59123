Imports System.IO
Imports System.Threading
Imports DeviceSimulation
Imports MIDETRA.DTM.PrivateFunctions

''' <summary>Starts the example server and mirror on the sample model and runs the jobs.</summary>
Public Module Program
	''' <summary>
	''' The sample model lives in a "model" folder next to the running program.
	''' </summary>
	Public ReadOnly ModelPath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "model")

	''' <summary>A device that fits the sample model: its items by server key.</summary>
	Public Function CreateDevice() As CSimulatedDevice
		' Values are stored by server key. 0x0105 gets two values, one for each condition on
		' 0x0106; the channel read below asks for both.
		Dim aDevice As New CSimulatedDevice
		aDevice.SetValue("0x0001", "3")
		aDevice.SetValue("0x0002", "17")
		aDevice.SetValue("0x0003", "TT-101")
		aDevice.SetValue("0x0101", "21.7")
		aDevice.SetValue("0x0102", "32")
		aDevice.SetValue("0x0103", "150")
		aDevice.SetValue("0x0105", "11.5", "0x0106=1")
		aDevice.SetValue("0x0105", "12.5", "0x0106=2")
		Return aDevice
	End Function

	''' <summary>
	''' The count starts at 0. Each reported event adds one, and Run takes one per expected event.
	''' </summary>
	Private m_Events As New SemaphoreSlim(0)

	Private Sub Report(ByVal astrKind As String, ByVal aItem As ICommunicationItemEventArgs)
		Dim aRead As IReadItemEventArgs = TryCast(aItem, IReadItemEventArgs)
		' A read event shows the value it read. A write or error event shows its response code
		' text instead.
		Console.WriteLine("  {0} {1}: {2}", astrKind, aItem.Item, If(aRead Is Nothing, aItem.ResponseCodeText, aRead.Value))
		m_Events.Release()
	End Sub

	''' <summary>Runs the call and waits until its events have come.</summary>
	Private Sub Run(ByVal astrTitle As String, ByVal anEvents As Integer, ByVal aCall As Action)
		Console.WriteLine(astrTitle)
		aCall()
		' Each expected event gets up to 5 seconds. A missing one costs that wait, and the run
		' then goes on.
		For i As Integer = 1 To anEvents
			m_Events.Wait(5000)
		Next
	End Sub

	Public Sub Main()
		Dim aServer As New CExampleServer(ModelPath, CreateDevice())
		Dim aMirror As New CExampleMirror(aServer)
		Console.WriteLine("model loaded: " & aMirror.Init())

		' Each language is set in turn, and the labels and values of the same parameters are
		' printed in it.
		For Each nLCID As Integer In New Integer() {1033, 1031}
			aServer.SetLanguage(nLCID)
			Console.WriteLine("language " & aMirror.Environment.LanguageId & ": " & aServer.GetLanguageText("DEVICE"))
			For Each strName As String In New String() {"TEMP", "_MAIN.PRECISION", "_MAIN.ADDITIONAL_INFO_LINE"}
				Dim aParameter = aMirror.GetParameter(strName)
				Console.WriteLine("  {0} -> {1} '{2}' = {3}", strName, aParameter.Name, aParameter.Label, aParameter.Value)
			Next
		Next
		' Switching back restores the first language for the communication that follows.
		aServer.SetLanguage(1033)
		Console.WriteLine("protocol: " & aMirror.GetMainTableItem("PROTOCOL") & ", range tolerance: " & aMirror.RangeTolerance.Tolerance)

		' The handlers are attached before any request, so no event can arrive unreported.
		Dim aCommunication As ICommunication = aServer
		AddHandler aCommunication.ReadAsyncEvent, Sub(aItem) Report("read", aItem)
		AddHandler aCommunication.WriteAsyncEvent, Sub(aItem) Report("written", aItem)
		AddHandler aCommunication.ErrorAsyncEvent, Sub(aItem) Report("error", aItem)

		Console.WriteLine("connected: " & aServer.CreateCommunicationModule() & ", state " & aServer.ConnectState & ", baud rate " & aMirror.GetSDCTableItem("BAUDRATE"))
		Run("read TEMP and UNIT:", 2, Sub() aCommunication.readAsyncGroup(New String() {"0x0101", "0x0102"}))
		' The 200 ms pause lets the write go out before the read-back. Two events are expected:
		' written, then read.
		Run("write UNIT = 33 and read it back:", 2, Sub()
													   aCommunication.writeAsync("0x0102", "33")
													   Thread.Sleep(200)
													   aCommunication.readAsync("0x0102")
												   End Sub)
		' 0x0106 takes the request values 1 and 2 and 0x0105 is read for each, giving two read
		' events.
		Run("read the channel value of channels 1 and 2:", 2, Sub() aCommunication.readAsyncGroup(New String() {"0x0106"}, New String() {"1", "2"}, New String() {"0x0105"}))
		Run("read an unknown item:", 1, Sub() aCommunication.readAsync("0x9999"))
		' A complete-device read reports progress rather than item events, so it finishes when
		' progress reaches 100.
		Dim aDone As New ManualResetEvent(False)
		Console.WriteLine("read the whole device:")
		aCommunication.readCompleteDeviceAsync(Sub(nProgress, strMessage)
												   Console.WriteLine("  progress {0}% {1}", nProgress, strMessage)
												   If nProgress = 100 Then aDone.Set()
											   End Sub)
		aDone.WaitOne(5000)
		' Printing TEMP from the model shows whether the complete read reached it.
		Console.WriteLine("  TEMP in the model: " & aMirror.GetParameter("TEMP").Value.ToString())
		aServer.StopCommunication()
		Console.WriteLine("disconnected: state " & aServer.ConnectState)
	End Sub
End Module
