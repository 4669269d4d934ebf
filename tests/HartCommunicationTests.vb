Imports ICS.Libraries.EventLog
Imports ICS.Libraries.ProcessModel
Imports MIDETRA.DTM.Model.CommunicationModel
Imports MIDETRA.DTM.Model.CommunicationModel.Hart
Imports MIDETRA.DTM.Model.DataModel
Imports Xunit

''' <summary>
''' Each test builds the HART communication from HartDevice.xml, optionally edited and saved to a
''' temporary file, then checks setup, planning, status and addressing.
''' </summary>
Public Class HartCommunicationTests

	Private ReadOnly m_DeviceStatus As IProcessTransId = CSDCTransId.CreateFromServerKey("DeviceStatus")
	Private m_ComBase As CZenvitecCommunicationBase
	''' <summary>
	''' Both fields are set by Create, so any test that calls Plan or uses the base must call Create
	''' first.
	''' </summary>
	Private m_Module As CZenvitecCommunicationModule

	''' <summary>
	''' Sets up the communication of the shipped device file, as edited by aEdit.
	''' </summary>
	Private Function Create(Optional ByVal aEdit As Action(Of XDocument) = Nothing) As Boolean

		Dim document As XDocument = XDocument.Load("HartDevice.xml")
		' The edit works on the loaded document before saving, so the shipped file itself is never
		' changed.
		aEdit?.Invoke(document)
		Dim strFile As String = IO.Path.GetTempFileName()
		document.Save(strFile)
		m_ComBase = CHartCommunicationBase.Create(New CZenvitecModelDatabase(strFile), strFile, "HART")
		m_Module = CHartCommunicationModule.Create(DirectCast(Nothing, IEventLog))
		' The result of the module's Create is returned so that setup failures can be asserted.
		Return m_Module.Create(m_ComBase)

	End Function

	Private Function Plan(ParamArray astrKeys As String()) As CCommandList

		Dim transIds As New CProcessTransIdList()
		transIds.AddRange(astrKeys.Select(AddressOf CSDCTransId.CreateFromServerKey))
		Return m_Module.GetMultiCommands(transIds, CCommand.eType.Read)

	End Function

	''' <summary>
	''' Gives "Class:ID" per command, joined by spaces, e.g. "Real:2 Pseudo:5"; an empty list gives
	''' "".
	''' </summary>
	Private Shared Function Describe(ByVal aCommands As CCommandList) As String

		Return String.Join(" ", Enumerable.Range(0, aCommands.Count).Select(Function(n) $"{aCommands(n).Class}:{aCommands(n).ID}"))

	End Function

	' Job 1: set up a device's HART communication

	<Fact>
	Public Sub SetupReadsCommandsAndAddsTheDeviceStatusPseudoCommand()

		Assert.True(Create())
		Assert.Equal(4, m_Module.CommandList.Count)
		Assert.False(m_ComBase.IsSupportReadWrite)
		Dim database As CZenvitecModelDatabase = m_ComBase.ModelDatabase
		' Expects setup to have put a pseudo command row with CmdNr "Pseudo" and a DeviceStatus
		' parameter into the model.
		Dim pseudo = database.Database.Table("Commands").Select("Details", "CMD_HART_DEVICE_STATUS")
		Assert.Equal("Pseudo", pseudo.GetItemString(0, "CmdNr"))
		Dim parameter = database.Database.Table("Parameters").Select("CmdID", pseudo.GetItemString(0, "ID"))
		Assert.Equal("DeviceStatus", parameter.GetItemString(0, "Name"))
		Assert.Equal("HART_BYTE_ARRAY", parameter.GetItemString(0, "DataType"))

	End Sub

	<Fact>
	Public Sub SetupWithoutMainTableHasNoPseudoCommand()

		' With every Main element removed, setup still succeeds, but a read of DeviceStatus plans
		' nothing.
		Assert.True(Create(Sub(document) document.Root.Elements("Main").Remove()))
		Assert.Equal("", Describe(Plan("DeviceStatus")))

	End Sub

	<Fact>
	Public Sub SetupFailsWhenTheDeviceStatusCommandIsUnknown()

		' Pointing the last Main entry at "99", an ID not among the commands, is expected to make
		' setup fail.
		Assert.False(Create(Sub(document) document.Root.Elements("Main").Last().Element("Name").Value = "99"))

	End Sub

	' Job 2: plan a read

	<Theory>
	<InlineData("DeviceStatus", "Pseudo:5 Real:1")>
	<InlineData("PV,DeviceStatus", "Real:2 Pseudo:5")>
	<InlineData("PV,Tag", "Real:2 Real:3")>
	Public Sub PlanAddsTheDeviceStatusCommandOnlyForDeviceStatusAlone(ByVal astrKeys As String, ByVal astrPlan As String)

		Create()
		Assert.Equal(astrPlan, Describe(Plan(astrKeys.Split(","c))))

	End Sub

	' Job 3: finish a read with the device status

	<Fact>
	Public Sub StopCommunicatePutsTheLastRealDeviceStatusIntoThePseudoCommand()

		Create()
		Dim commands As CCommandList = Plan("PV", "Tag", "DeviceStatus")
		' The two real commands answer with device status 1 and then 64; the test expects the
		' pseudo command to get 64, the later one, and success code 0.
		commands(0).Status = New CHartCmdStatus(0, 0, 1, True)
		commands(1).Status = New CHartCmdStatus(0, 0, 64, True)
		Assert.Same(CResponseCode.Empty, commands(2).ResponseCode)
		Assert.True(m_Module.StopCommunicate(commands))
		Assert.Equal(CByte(64), commands(2).GetValue(m_DeviceStatus).Value)
		Assert.Equal(CProcessTagErrorCode.SuccessCode, commands(2).ResponseCode.Code)

	End Sub

	<Fact>
	Public Sub StopCommunicateOfAnUnmixedListSetsNothing()

		Create()
		Dim commands As CCommandList = Plan("DeviceStatus")
		' This list holds only the pseudo command, so it is not mixed, and the test expects no
		' value and an Empty response code.
		Dim pseudoCommands As CCommandList = commands.GetCommands(CCommand.eClass.Pseudo)
		Assert.True(m_Module.StopCommunicate(pseudoCommands))
		Assert.Null(pseudoCommands(0).GetValue(m_DeviceStatus))
		Assert.Same(CResponseCode.Empty, pseudoCommands(0).ResponseCode)

	End Sub

	' Job 4: report a HART answer or a communication failure

	<Fact>
	Public Sub CmdStatusFromAnAnswer()

		' Expects the second argument to become the only response code and the third the device
		' status.
		Dim status As New CHartCmdStatus(0, 5, 16, True)
		Assert.Equal(New Byte() {5}, status.RespCodes)
		Assert.Equal(CByte(16), status.DeviceStatus)
		Assert.True(status.HasResponseData)

	End Sub

	<Fact>
	Public Sub CmdStatusFromACommunicationFailure()

		' Failure form: expects no response data, default response codes {0} and device status 0.
		Dim status As New CHartCmdStatus(3, "timeout", New Byte() {2})
		Assert.Equal(3, status.CommunicationError)
		Assert.Equal("timeout", status.CommunicationErrorText)
		Assert.Equal(New Byte() {2}, status.ProtocolError)
		Assert.Equal(New Byte() {0}, status.RespCodes)
		Assert.Equal(CByte(0), status.DeviceStatus)
		Assert.False(status.HasResponseData)

	End Sub

	' Job 5: address HART commands

	<Fact>
	Public Sub AddressIsTheCommandNumberAndZeroForAPseudoCommand()

		Create()
		Dim commands As CCommandList = Plan("Tag", "DeviceStatus")
		Assert.Equal("13", CType(commands(0).Address, CHartAddress).CmdNr)
		' Expects Tag's command to have address "13" and the pseudo command "0".
		Assert.Equal("0", CType(commands(1).Address, CHartAddress).CmdNr)

	End Sub

	' Job 6: describe HART data

	<Theory>
	<InlineData(CCommandDataType.eDataType.HartDate, "HART_DATE", "3")>
	<InlineData(CCommandDataType.eDataType.HartTime, "HART_TIME", "4")>
	<InlineData(CCommandDataType.eDataType.HartByteArray, "HART_BYTE_ARRAY", "0")>
	Public Sub CommandDescStoresHartParameters(ByVal aDataType As CCommandDataType.eDataType, ByVal astrType As String, ByVal astrSize As String)

		' Main is removed before setup, and then a new command with one parameter is described;
		' the expected sizes are "3" for dates, "4" for times and "0" for byte arrays.
		Create(Sub(document) document.Root.Elements("Main").Remove())
		Dim desc As CZenvitecCommandDesc = m_ComBase.CreateCommandDesc()
		Dim strID As String = desc.[New]("Read Date", CCommand.eType.Read)
		Assert.True(desc.AddCmdParameter("Value", aDataType))
		Dim parameter = m_ComBase.ModelDatabase.Database.Table("Parameters").Select("CmdID", strID)
		Assert.Equal(astrType, parameter.GetItemString(0, "DataType"))
		Assert.Equal(astrSize, parameter.GetItemString(0, "Size"))

	End Sub

End Class
