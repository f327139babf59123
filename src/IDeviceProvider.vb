Imports ICS.Libraries.ProcessModel
Imports ICS.Libraries.VirtDatabase
Imports MIDETRA.DTM.Model.DataModel


''' <summary>
''' Contract for a device driver link: connect by protocol name, run and complete transactions
''' through a progress object, cancel pending orders and disconnect. Each Boolean result reports
''' success.
''' </summary>
Public Interface IDeviceProvider

	''' <summary> Verbindungsaufbau
	''' </summary>
	''' <param name="astrProtcol">Der zugehörige Protokollname zum Treiber</param>
	''' <returns>TRUE -> OK, FALSE -> kein Treiber oder kein Kanal</returns>
	Function Connect(ByVal astrProtcol As String) As Boolean

	''' <summary>Verbindungsabbau
	''' </summary>
	''' <returns>TRUE -> OK, FALSE -> Fehler</returns>
	Function Disconnect() As Boolean

	''' <summary> Aufruf eines Modultreiber zur Transaction 
	''' </summary>
	Function OnDoTransaction(ByVal aProgress As CCommunicationProgress) As Boolean

	''' <summary>Response für orig. vorgegebene Datenstruktur</summary>
	Function OnTransactionDone(ByVal aProgress As CCommunicationProgress) As Boolean

	''' <summary> Cancels all pending Transactions
	''' </summary>
	''' <param name="aOrder">Pending order</param>
	''' <remarks>Read or Write</remarks>
	Sub CancelPendingTransaction(ByVal aOrder As COrder)

End Interface
