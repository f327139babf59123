Imports ICS.Libraries.ProcessModel
Imports MIDETRA.DTM.Model.DataModel
Imports MIDETRA.DTM.Model.DataServer

''' <summary>The caller's mirror: its environment and the tags for items addressed by server key.</summary>
Public Class CExampleMirror
	Inherits CMirror

	Public Sub New(ByVal aServer As CExampleServer)
		MyBase.New(aServer)
		' The environment is created on first access; the mirror's setters need it.
		Dim aEnvironment As CAppEnvironment = Environment
	End Sub

	Protected Overrides Function CreateEnvironment() As CAppEnvironment
		Return New CAppEnvironment
	End Function

	Protected Overrides Function CreateIComParameter(ByVal aTransId As IProcessTransId) As CProcessTag
		Dim aParameter As New CParameter(aTransId.ServerKey, "STRING")
		aParameter.TransId = aTransId
		Return aParameter
	End Function

	Protected Overrides Sub SetLogErrorMode(ByVal anLogErrorsMode As Integer)
		LogErrorMode = anLogErrorsMode
	End Sub

	Public Property LogErrorMode() As Integer

	Protected Overrides Function CheckGroupReadCondition(ByVal aGroup As CGroup, ByVal abReadChildren As Boolean, ByVal aProgress As CCommunicationProgress) As Boolean
		Return Not aGroup Is Nothing
	End Function

	Protected Overrides Function CheckGroupWriteCondition(ByVal aGroup As CGroup, ByVal abWriteChildren As Boolean, ByVal aProgress As CCommunicationProgress) As Boolean
		Return Not aGroup Is Nothing
	End Function
End Class
