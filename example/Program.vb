Imports System.IO
Imports DeviceSimulation

''' <summary>Starts the example server and mirror on the sample model and runs the jobs.</summary>
Public Module Program
	Public ReadOnly ModelPath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "model")

	Public Sub Main()
		Dim aDevice As New CSimulatedDevice
		Dim aServer As New CExampleServer(ModelPath, aDevice)
		Dim aMirror As New CExampleMirror(aServer)
		Console.WriteLine("model loaded: " & aMirror.Init())

		For Each nLCID As Integer In New Integer() {1033, 1031}
			aServer.SetLanguage(nLCID)
			Console.WriteLine("language " & aMirror.Environment.LanguageId & ": " & aServer.GetLanguageText("DEVICE"))
			For Each strName As String In New String() {"TEMP", "_MAIN.PRECISION", "_MAIN.ADDITIONAL_INFO_LINE"}
				Dim aParameter = aMirror.GetParameter(strName)
				Console.WriteLine("  {0} -> {1} '{2}' = {3}", strName, aParameter.Name, aParameter.Label, aParameter.Value)
			Next
		Next
		Console.WriteLine("protocol: " & aMirror.GetMainTableItem("PROTOCOL") & ", range tolerance: " & aMirror.RangeTolerance.Tolerance)
	End Sub
End Module
