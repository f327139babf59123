Imports System.IO
Imports DeviceSimulation
Imports ICS.Libraries.EventLog
Imports ICS.Libraries.ProcessModel
Imports ICS.Libraries.VirtDatabase
Imports MIDETRA.DTM.Model.ChannelModel
Imports MIDETRA.DTM.Model.CommunicationModel
Imports MIDETRA.DTM.Model.DataModel
Imports MIDETRA.DTM.Model.DataServer

''' <summary>The caller's server: its model database, the bus factories and the link to the device.</summary>
Public Class CExampleServer
	Inherits CTransServer

	''' <summary>
	''' The model base opens this file name under the root path given to the constructor.
	''' </summary>
	Public Const ModelFile As String = "Device.zdb"

	''' <summary>
	''' The root path and device are set once by the constructor and never replaced.
	''' </summary>
	Private m_strRootPath As String
	Private m_Device As CSimulatedDevice

	Public Sub New(ByVal astrRootPath As String, ByVal aDevice As CSimulatedDevice)
		m_strRootPath = astrRootPath
		m_Device = aDevice
	End Sub

	''' <summary>The language the model base opens first.</summary>
	Public Property LCID() As Integer = 1033

	''' <summary>The model bases created later open the language too.</summary>
	Public Overrides Function SetLanguage(ByVal anLCID As Integer) As Boolean
		' LCID changes only after the base accepts the language, so a refused language is never
		' handed to a model base created later.
		If Not MyBase.SetLanguage(anLCID) Then Return False
		LCID = anLCID
		Return True
	End Function

	''' <summary>
	''' The model base gets four factories and the protocol name "HART". It calls the factories to
	''' open the communication and channel parts and their modules, and it opens in the current
	''' LCID.
	''' </summary>
	Protected Overrides Function CreateModelBase() As CProcessModelBase
		Dim aCreators As New CZenvitecModelBase.TCreators("HART", AddressOf NewCommunicationBase, AddressOf NewCommunicationModule, _
														  AddressOf NewChannelBase, AddressOf NewChannelModule)
		Return New CZenvitecModelBase(m_strRootPath, ModelFile, New CVersionDesc(New Version(1, 0)), LCID, EventLog, aCreators)
	End Function

	''' <summary>
	''' Each part file sits in the model database's root folder and is opened with that database's
	''' event log and language, plus the dictionary name "DTMDictionary".
	''' </summary>
	Private Shared Function OpenPart(ByVal aDatabase As CZenvitecModelDatabase, ByVal astrFileName As String) As CModelDatabase
		Return New CModelDatabase(Path.Combine(aDatabase.RootPath, astrFileName), "DTMDictionary", aDatabase.EventLog, aDatabase.Language)
	End Function

	Private Shared Function NewCommunicationBase(ByVal aDatabase As CZenvitecModelDatabase, ByVal astrFileName As String, ByVal astrProtocol As String) As CZenvitecCommunicationBase
		Return New CZenvitecCommunicationBase(OpenPart(aDatabase, astrFileName), astrProtocol)
	End Function

	Private Shared Function NewChannelBase(ByVal aDatabase As CZenvitecModelDatabase, ByVal astrFileName As String, ByVal astrProtocol As String) As CZenvitecChannelBase
		Return New CZenvitecChannelBase(OpenPart(aDatabase, astrFileName), astrProtocol)
	End Function

	Private Shared Function NewCommunicationModule(ByVal aEventLog As IEventLog) As CZenvitecCommunicationModule
		Return New CZenvitecCommunicationModule(aEventLog)
	End Function

	Private Shared Function NewChannelModule(ByVal aEventLog As IEventLog) As CZenvitecChannelModule
		Return New CZenvitecChannelModule(aEventLog)
	End Function

	''' <summary>
	''' Opening succeeds exactly when the device is not offline. Nothing is held open, so
	''' CloseConnection has nothing to release.
	''' </summary>
	Protected Overrides Function OpenConnection() As Boolean
		Return Not m_Device.IsOffline
	End Function

	Protected Overrides Sub CloseConnection()
	End Sub

	''' <summary>
	''' The device runs the list and reports later through the callback. True only means the list
	''' was handed over, not that the device answered.
	''' </summary>
	Protected Overrides Function ReadCommandList(ByVal aCommandList As CAsyncCommandList) As Boolean
		m_Device.Execute(aCommandList, Sub(aResult) Completed(aCommandList, aResult))
		Return True
	End Function

	''' <summary>A device that stops answering has lost its connection: the clients are told.</summary>
	Private Sub Completed(ByVal aCommandList As CAsyncCommandList, ByVal aResult As CCommandList.eTransResult)
		' The order gets its result first. Only after that are clients told to terminate on a
		' failed transfer.
		ExecuteCompleted(aCommandList, aResult)
		If aResult = CCommandList.eTransResult.Failed Then OnTerminateGUI()
	End Sub

	''' <summary>
	''' Writes take the read path because the device's Execute gets the whole list, commands of both
	''' types.
	''' </summary>
	Protected Overrides Function WriteCommandList(ByVal aCommandList As CAsyncCommandList) As Boolean
		Return ReadCommandList(aCommandList)
	End Function

	Protected Overrides Function CancelExecutingCommandList(ByVal aCommandList As CAsyncCommandList) As Boolean
		' The device alone decides whether the list could still be cancelled.
		Return m_Device.Cancel(aCommandList)
	End Function
End Class
