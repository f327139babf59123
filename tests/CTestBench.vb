Imports System.Threading
Imports DeviceSimulation
Imports MIDETRA.DTM.PrivateFunctions
Imports Xunit

''' <summary>The sample device, the example's server and mirror on the sample model, and the events the server raises.</summary>
Public Class CTestBench
	Public ReadOnly Device As CSimulatedDevice = Example.Program.CreateDevice()
	Public ReadOnly Server As Example.CExampleServer
	Public ReadOnly Mirror As Example.CExampleMirror
	Public ReadOnly Reads As New List(Of IReadItemEventArgs)
	Public ReadOnly Writes As New List(Of ICommunicationItemEventArgs)
	Public ReadOnly Errors As New List(Of ICommunicationItemEventArgs)
	Public ReadOnly Streams As New List(Of Integer)
	Public ReadOnly Disconnects As New List(Of Boolean)

	''' <summary>Loads the model in English and, unless told not to, connects the device.</summary>
	Public Sub New(Optional ByVal abConnect As Boolean = True, Optional ByVal astrModelPath As String = Nothing)
		Server = New Example.CExampleServer(If(astrModelPath, Example.Program.ModelPath), Device)
		Mirror = New Example.CExampleMirror(Server)
		Assert.True(Mirror.Init())
		Server.SetLanguage(1033)
		Dim aRemote As ICommunicationRemote = Server
		AddHandler aRemote.ReadAsyncEvent, Sub(aItem) Add(Reads, aItem)
		AddHandler aRemote.WriteAsyncEvent, Sub(aItem) Add(Writes, aItem)
		AddHandler aRemote.ErrorAsyncEvent, Sub(aItem) Add(Errors, aItem)
		AddHandler aRemote.CreateEventStream, Sub(nCount) Add(Streams, nCount)
		AddHandler aRemote.OnDisconnect, Sub(bTerminated) Add(Disconnects, bTerminated)
		If abConnect Then Assert.True(Server.CreateCommunicationModule())
	End Sub

	Private Shared Sub Add(Of T)(ByVal aList As List(Of T), ByVal aItem As T)
		SyncLock aList
			aList.Add(aItem)
		End SyncLock
	End Sub

	Public ReadOnly Property Communication() As ICommunication
		Get
			Return Server
		End Get
	End Property

	''' <summary>The number of item events so far.</summary>
	Public ReadOnly Property EventCount() As Integer
		Get
			Return Reads.Count + Writes.Count + Errors.Count
		End Get
	End Property

	''' <summary>Waits until the condition holds; False after the timeout.</summary>
	Public Shared Function WaitFor(ByVal aCondition As Func(Of Boolean), Optional ByVal anMilliseconds As Integer = 5000) As Boolean
		Dim aWatch As Stopwatch = Stopwatch.StartNew()
		While Not aCondition()
			If aWatch.ElapsedMilliseconds > anMilliseconds Then Return False
			Thread.Sleep(5)
		End While
		Return True
	End Function

	''' <summary>Waits for that many item events in all, then a little longer to see that no more come.</summary>
	Public Function WaitEvents(ByVal anCount As Integer) As Boolean
		Dim bReached As Boolean = WaitFor(Function() EventCount >= anCount)
		Thread.Sleep(50)
		Return bReached AndAlso EventCount = anCount
	End Function
End Class
