' Stand-in for the library MIDETRA.DTM.PrivateFunctions (the interfaces between a device GUI and
' its communication): written for this project from how the DataServer uses them.

Namespace MIDETRA.DTM.PrivateFunctions

	Public Enum TResponseCodeClass
		INFO_CODE = 0
		WARNING_CODE = 1
		ERROR_CODE = 2
		FATAL_CODE = 3
	End Enum

	''' <summary>How openConnection asks group calls to validate the device.</summary>
	Public Enum TValidateType
		csValidationNotStarted = 0
		csValidationNotYet = 1
		csValidationNotDown = 2
	End Enum

	Public Delegate Sub ProgressDelegate(ByVal anProgress As Integer, ByVal astrMessage As String)
	Public Delegate Sub ReadResultEventHandler(ByVal aItem As IReadItemEventArgs)
	Public Delegate Sub CommunicationResultEventHandler(ByVal aItem As ICommunicationItemEventArgs)

	''' <summary>The result of one transferred item.</summary>
	Public Interface ICommunicationItemEventArgs
		ReadOnly Property IsSucceeded() As Boolean
		ReadOnly Property IsFailed() As Boolean
		ReadOnly Property Item() As String
		ReadOnly Property ResponseCode() As Integer()
		ReadOnly Property ResponseCodeClass() As TResponseCodeClass
		ReadOnly Property ResponseCodeText() As String
		ReadOnly Property CommunicationStatus() As Integer
		ReadOnly Property DeviceStatus() As Integer
	End Interface

	''' <summary>The value of one read item.</summary>
	Public Interface IReadItemEventArgs
		Inherits ICommunicationItemEventArgs
		ReadOnly Property DoubleValue() As Double
		ReadOnly Property IntValue() As Integer
		ReadOnly Property Value() As String
	End Interface

	''' <summary>Reads and writes items of the device; results come back as events.</summary>
	Public Interface ICommunication
		Event ReadAsyncEvent As ReadResultEventHandler
		Event WriteAsyncEvent As CommunicationResultEventHandler
		Event ErrorAsyncEvent As CommunicationResultEventHandler
		''' <summary>Events are raised on the thread of this control when it is set.</summary>
		Property invokeControl() As System.Windows.Forms.Control
		Sub abortAllAsync()
		Sub readAsync(ByVal a_strItem As String)
		Sub readAsync(ByVal a_strRequestParameters() As String, ByVal a_strRequestParameterValues() As String, ByVal a_strItem As String)
		Sub readAsyncGroup(ByVal a_strItems() As String)
		Sub readAsyncGroup(ByVal a_strRequestParameters() As String, ByVal a_strRequestParameterValues() As String, ByVal a_strItems() As String)
		Sub readCompleteDeviceAsync(ByVal a_ProgressDelegate As ProgressDelegate)
		Sub writeAsync(ByVal a_strItem As String, ByVal a_strValue As String)
		Sub writeAsyncGroup(ByVal a_strItems() As String, ByVal a_strValues() As String)
		Sub writeCompleteDeviceAsync(ByVal a_ProgressDelegate As ProgressDelegate)
		Function openConnection(ByVal anValidate As TValidateType) As Boolean
		Sub closeConnection()
	End Interface

	''' <summary>ICommunication of a remote device: also tells of disconnects and of event streams.</summary>
	Public Interface ICommunicationRemote
		Inherits ICommunication
		''' <summary>True: disconnected from this side; False: the GUI lost the connection.</summary>
		Event OnDisconnect(ByVal abTerminated As Boolean)
		''' <summary>Announces how many item events follow.</summary>
		Event CreateEventStream(ByVal anCount As Integer)
	End Interface

End Namespace
