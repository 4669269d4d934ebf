' The host's part: plans a HART read of the model database file FILE for the server keys KEYS,
' then finishes it with the device's answer STATUS RESPONSE DEVICESTATUS, given as bytes on the
' command line in place of a device.
Imports ICS.Libraries.EventLog
Imports ICS.Libraries.ProcessModel
Imports MIDETRA.DTM.Model.CommunicationModel
Imports MIDETRA.DTM.Model.CommunicationModel.Hart
Imports MIDETRA.DTM.Model.DataModel

Module Program

	Function Main(ByVal args As String()) As Integer

		Dim database As New CZenvitecModelDatabase(args(0))
		Dim comBase As CZenvitecCommunicationBase = CHartCommunicationBase.Create(database, args(0), "HART")
		Dim comModule As CZenvitecCommunicationModule = CHartCommunicationModule.Create(DirectCast(Nothing, IEventLog))
		If Not comModule.Create(comBase) Then
			Console.WriteLine("The HART communication of {0} could not be created", args(0))
			Return 1
		End If

		Dim transIds As New CProcessTransIdList()
		For Each strKey As String In args(1).Split(","c)
			transIds.Add(CSDCTransId.CreateFromServerKey(strKey))
		Next strKey

		Dim commands As CCommandList = comModule.GetMultiCommands(transIds, CCommand.eType.Read)
		Dim answer As New CHartCmdStatus(CByte(args(2)), CByte(args(3)), CByte(args(4)), True)
		For nIndex As Integer = 0 To commands.Count - 1
			Dim address As CHartAddress = commands(nIndex).Address
			Console.WriteLine("{0} command {1}: HART command {2}", commands(nIndex).Class, commands(nIndex).ID, address.CmdNr)
			If commands(nIndex).Class = CCommand.eClass.Real Then
				commands(nIndex).Status = answer
			End If
		Next nIndex

		Console.WriteLine("StopCommunicate: {0}", comModule.StopCommunicate(commands))
		For nIndex As Integer = 0 To commands.Count - 1
			For Each transId As IProcessTransId In transIds
				Dim value As CProcessValue = commands(nIndex).GetValue(transId)
				If value IsNot Nothing Then
					Console.WriteLine("command {0}: {1} = {2}", commands(nIndex).ID, transId.ServerKey, value.Value)
				End If
			Next transId
			Console.WriteLine("command {0}: response code {1}", commands(nIndex).ID, commands(nIndex).ResponseCode.Code)
		Next nIndex

		Return 0

	End Function

End Module
