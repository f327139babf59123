Imports Xunit

Public Class SmokeTests
	<Fact>
	Public Sub ModelLoads()
		Dim aServer As New Example.CExampleServer(Example.Program.ModelPath, New DeviceSimulation.CSimulatedDevice)
		Dim aMirror As New Example.CExampleMirror(aServer)
		Assert.True(aMirror.Init())
	End Sub
End Class
