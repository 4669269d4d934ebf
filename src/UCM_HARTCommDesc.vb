' HART-specific pieces of the Zenvitec command framework. A command description adds two HART date
' and time data types to the inherited type and size tables. A status object carries the
' communication, response and device status bytes, and a command table stores pseudo commands and
' gives them address "0". The communication base creates these table and description objects, and
' the communication module builds a device-status pseudo command during Create. After
' communication, StopCommunicate copies the device status byte of a real command's status into
' that pseudo command, and GetMultiCommands and GetPseudoCommands fall back to plain behaviour
' until Create has stored the pseudo state.
Imports ICS.Libraries.VirtDatabase
Imports MIDETRA.DTM.Model.DataModel
Imports ICS.Libraries.EventLog

Public Class CHartCommandDesc
	Inherits CZenvitecCommandDesc

#Region " Data type names "

	Protected Const HART_DATE As String = "HART_DATE"
       Private Const HART_TIME As String = "HART_TIME"

#End Region ' " Data type names " 

#Region " Data Size Table "

       ''' <summary>
       ''' GetSizeOf searches this table by exact name: HART_DATE occupies 3 bytes and HART_TIME 4.
       ''' </summary>
       Private Shared ReadOnly m_SizeOf As TSizeOfItem() = { _
                               New TSizeOfItem(HART_DATE, 3), _
                               New TSizeOfItem(HART_TIME, 4)}

#End Region

#Region " Data Type Table "

       ''' <summary>
       ''' These entries are appended after the inherited entries when TypeTable is first built.
       ''' </summary>
       Private Shared ReadOnly m_SpecificTypeTable As TTypeTableItem() = { _
           New TTypeTableItem(HART_DATE, CCommandDataType.eDataType.HartDate), _
           New TTypeTableItem(HART_TIME, CCommandDataType.eDataType.HartTime) _
       }

       ''' <summary>
       ''' Shared cache of the merged type table, built on first access and reused by every instance
       ''' afterwards.
       ''' </summary>
       Private Shared m_TypeTable As TTypeTableItem() = Nothing

#End Region

       Public Sub New(ByVal aDatabase As CZenvitecModelDatabase)

           MyBase.New(aDatabase.Database)

       End Sub

       Public Sub New()

       End Sub

#Region " Data sizes "

       ''' <summary>
       ''' Only the exact name HART_DATE counts as a date; HART_TIME does not.
       ''' </summary>
       Protected Overrides Function IsDate(ByVal astrDataType As String) As Boolean

           Return (astrDataType = HART_DATE)

       End Function

       Protected Overrides Function IsElementary(ByVal astrDataType As String) As Boolean

           ' This is a prefix match, so HART_TIME and any name starting with it are elementary,
           ' while every other name is decided by the base class.
           If astrDataType.StartsWith(HART_TIME) Then
               Return True
           End If

           Return MyBase.IsElementary(astrDataType)

       End Function

#Region " Basic data Types "

       ''' <summary>
       ''' Linear exact-name search; an unknown name is traced as an error and yields -1, so callers
       ''' must check for a negative size. For example "HART_TIME" gives 4, while "HART_TIME2" gives
       ''' -1 even though IsElementary accepts it.
       ''' </summary>
       Protected Overrides Function GetSizeOf(ByVal astrDataType As String) As Integer

           For nIndex As Integer = 0 To m_SizeOf.Length - 1

               If m_SizeOf(nIndex).strName = astrDataType Then
                   Return m_SizeOf(nIndex).nSizeOf
               End If

           Next nIndex

           CTraceLog.TraceError("Invalid data type {0}", astrDataType)

           Return -1

       End Function

#End Region

#End Region ' Data sizes

	''' <summary>
	''' The returned table uses the same database, so commands are added and addressed with the HART
	''' column rules.
	''' </summary>
	Public Overrides Function GetCommandTable() As CZenvitecCommandTable

		Return New CHartCommandTable(m_Database)

	End Function

#Region " TypeTable Handling "

       Protected Overrides ReadOnly Property TypeTable() As TTypeTableItem()

           Get

               ' Once the merged table exists it is returned unchanged, so later changes to the
               ' inherited table are not picked up.
               If m_TypeTable IsNot Nothing Then
                   Return m_TypeTable
               End If

               Dim baseTypeTable As TTypeTableItem() = MyBase.TypeTable

               ' Sized for both tables: with 10 inherited entries the array gets 12 slots, base
               ' entries at 0 to 9 and the HART date and time entries at 10 and 11.
               ReDim m_TypeTable(baseTypeTable.Length + m_SpecificTypeTable.Length - 1)
               baseTypeTable.CopyTo(m_TypeTable, 0)
               m_SpecificTypeTable.CopyTo(m_TypeTable, baseTypeTable.Length)

               Return m_TypeTable

           End Get

       End Property

#End Region ' " TypeTable Handling "

End Class ' CHartCommandDesc

Public Class CHartCmdStatus
	Inherits CCommandStatus

	''' <summary>
	''' All three status bytes stay 0 when the error constructor is used.
	''' </summary>
	Private m_nCommunicationStatus As Byte = 0    ' Status of communication
	Private m_nCommandResponse As Byte = 0
	Private m_nDeviceStatus As Byte = 0          'byte 1

	''' <summary>
	''' Error path: the base is told there is no response data, and the communication error, its
	''' text and the protocol error bytes are stored.
	''' </summary>
	Public Sub New(ByVal aCommError As Integer, ByVal aCommErrorText As String, ByVal aErrorCode As Byte())

		MyBase.New(False)

		' Any exception raised while storing the error details is swallowed.
		Try
			m_CommunicationError = aCommError
			m_CommunicationErrorText = aCommErrorText
			m_ProtocolError = aErrorCode
		Catch ex As Exception

		End Try

	End Sub

	''' <summary>
	''' Success path: the command response byte is also stored as the single response code.
	''' </summary>
	Public Sub New(ByVal aCommunicationStatus As Byte, ByVal aCommandResponse As Byte, ByVal aDeviceStatus As Byte, ByVal aHasResponseData As Boolean)

		MyBase.New(aHasResponseData)

		m_nCommunicationStatus = aCommunicationStatus
		m_nCommandResponse = aCommandResponse
		m_RespCodes = New Byte() {aCommandResponse}
		m_nDeviceStatus = aDeviceStatus

	End Sub

	Protected Overrides ReadOnly Property DefaultRespCode() As Byte()
		Get
			' The default response code is one zero byte.
			Return New Byte() {0}
		End Get
	End Property

	Public ReadOnly Property CommunicationStatus() As Byte
		Get
			Return m_nCommunicationStatus
		End Get
	End Property

	Public ReadOnly Property CommandResponse() As Byte
		Get
			Return m_nCommandResponse
		End Get
	End Property

	''' <summary>
	''' StopCommunicate reads this byte from the last real command to fill the device-status pseudo
	''' command.
	''' </summary>
	Public Overrides ReadOnly Property DeviceStatus() As Byte
		Get
			Return m_nDeviceStatus
		End Get
	End Property

End Class ' CHartCmdStatus

Public Class CHartCommandTable
	Inherits CZenvitecCommandTable

#Region " Constants "

	''' <summary>
	''' CmdNr column; pseudo commands store the PSEUDO marker there instead of a command number.
	''' </summary>
	Private Const CMDNR As String = "CmdNr"
	Private Const PSEUDO As String = "Pseudo"

#End Region ' " Constants "

	Protected Sub New(ByVal aDatabase As CZenvitecDatabase, ByVal aTable As CZenvitecTable)

		MyBase.New(aDatabase, aTable)

	End Sub

	Public Sub New(ByVal aDatabase As CZenvitecDatabase)

		MyBase.New(aDatabase)

	End Sub

	Public Sub New(ByVal aDatabase As CZenvitecModelDatabase)

		MyBase.New(aDatabase.Database)

	End Sub

	''' <summary>
	''' Lets the base class create further tables of this HART type for a given database table.
	''' </summary>
	Protected Overrides Function Create(ByVal aDatabase As CZenvitecDatabase, ByVal aTable As CZenvitecTable) As CZenvitecCommandTable

		Return New CHartCommandTable(aDatabase, aTable)

	End Function

	''' <summary>
	''' Add new command to command table in database
	''' </summary>
	''' <param name="astrName">Name of new command</param>
	''' <param name="aType">Type of new command</param>
	''' <returns>Id of new command or string.empty if error</returns>
	''' <remarks>Create where of new command in command table</remarks>
	Public Overrides Function Add(ByVal astrName As String, _
								  ByVal aType As CCommand.eType) As String

		' A new row gets a unique ID, the PSEUDO marker as command number and the name in Details;
		' if AddRow fails, an empty string is returned and no ID is handed out.
		Dim newID As String = CZenvitecTable.GetUniqueID(m_CommandsTable)
		Dim colNames As String() = {"ID", CMDNR, "Details", "CmdType"}
		Dim colValues As String() = {newID, PSEUDO, astrName, TypeToString(aType)}

		If m_CommandsTable.AddRow(colNames, colValues) Then
			Return newID
		End If

		Return String.Empty

	End Function

	''' <summary>
	''' Returns the address of command
	''' </summary>
	Public Overrides ReadOnly Property Address() As CCommandAddress
		Get

			' Reads the command number from row 0; a row marked PSEUDO is given address "0".
			Dim strCmdNr As String = m_CommandsTable.GetItemString(0, CMDNR)
               If (strCmdNr = PSEUDO) Then strCmdNr = "0"
			Return New CHartAddress(strCmdNr)

		End Get
	End Property

End Class ' CHartCommandTable

Public Class CHartCommunicationBase
	Inherits CZenvitecCommunicationBase

	Protected Sub New(ByVal aDatabase As CZenvitecModelDatabase, ByVal astrFileName As String, ByVal astrProtocol As String)

		MyBase.New(aDatabase, astrFileName, astrProtocol)

	End Sub

	''' <summary>
	''' Shadows the base factory so that callers get the HART communication base.
	''' </summary>
	Public Shared Shadows Function Create(ByVal aDatabase As CZenvitecModelDatabase, ByVal astrFileName As String, ByVal astrProtocol As String) As CZenvitecCommunicationBase
		Return New CHartCommunicationBase(aDatabase, astrFileName, astrProtocol)
	End Function

       ''' <summary>
       ''' Both factories pass the stored model database, so the table and description share it.
       ''' </summary>
       Public Overrides Function CreateCommandTable() As CCommandTable

           Return New CHartCommandTable(m_ModelDatabase)

       End Function

	Public Overrides Function CreateCommandDesc() As CCommandDesc

		Return New CHartCommandDesc(m_ModelDatabase)
	End Function

	''' <summary>
	''' Reports that read/write is not supported.
	''' </summary>
	Public Overrides ReadOnly Property IsSupportReadWrite() As Boolean
		Get
			Return False
		End Get
	End Property

End Class ' CHartCommunicationBase

Public Class CHartCommunicationModule
	Inherits CZenvitecCommunicationModule

	''' <summary>
	''' Name under which Create registers the device-status pseudo command.
	''' </summary>
	Private Const CMDHARTDEVICESTATUS As String = "CMD_HART_DEVICE_STATUS"

	''' <summary>
	''' Set only at the end of a successful Create; while it is Nothing, IsPseudo returns False and
	''' StopCommunicate does nothing.
	''' </summary>
	Private m_DevStatusTransId As ICS.Libraries.ProcessModel.IProcessTransId = Nothing
	''' <summary>
	''' Real command whose response carries the device status; GetMultiCommands adds it when only
	''' the pseudo command is requested.
	''' </summary>
	Private m_DevStatusDefaultCmd As CCommand = Nothing
	Private m_PseudoCommands As CCommandList = Nothing

	Protected Sub New(ByVal aEventLog As ICS.Libraries.EventLog.IEventLog)

		MyBase.New(aEventLog)

	End Sub

	Protected Overrides Function IsPseudo(ByVal aTransId As ICS.Libraries.ProcessModel.IProcessTransId) As Boolean

		' A transaction is pseudo only when its server key equals that of the device status
		' transaction.
		If m_DevStatusTransId Is Nothing OrElse m_DevStatusTransId.ServerKey <> aTransId.ServerKey Then
			Return False
		End If

		Return True

	End Function

	Protected Overrides Function GetPseudoCommands(ByVal aTransIdList As ICS.Libraries.ProcessModel.CProcessTransIdList, ByVal aType As CCommand.eType) As CCommandList

		' The pseudo list is returned only if it exists and every transaction id is the device
		' status one. For example [devStatus, devStatus] gives the pseudo list, while [devStatus,
		' other] or an empty list gives an empty list.
		If m_PseudoCommands Is Nothing OrElse aTransIdList.Count = 0 Then
			Return New CCommandList(CCommandList.eType.Empty)
		End If

		For nTransIdIndex As Integer = 0 To aTransIdList.Count - 1
			If Not IsPseudo(aTransIdList(nTransIdIndex)) Then
				Return New CCommandList(CCommandList.eType.Empty)
			End If

		Next nTransIdIndex

		Return m_PseudoCommands

	End Function

	Public Shared Overloads Function Create(ByVal aEventLog As ICS.Libraries.EventLog.IEventLog) As CZenvitecCommunicationModule

		Return New CHartCommunicationModule(aEventLog)

	End Function

	''' <summary>
	''' Without a main table or a device status entry, setup is skipped and True is returned. If the
	''' referenced status command is missing or a creation step fails, False is returned, and
	''' because the fields are only assigned at the end they then stay Nothing.
	''' </summary>
	Public Overrides Function Create(ByVal aComBase As CCommunicationBase) As Boolean

		If Not MyBase.Create(aComBase) Then
			Return False
		End If

		Dim comBase As CZenvitecCommunicationBase = aComBase

		' create device status communication
		Dim mainTable As New CHartMainTable()
		If Not mainTable.Open(comBase.ModelDatabase) Then
			Return True
		End If

		Dim devStatusID As String = mainTable.GetDeviceStatus()
		If devStatusID = String.Empty Then
			Return True
		End If

		Dim cmdList As CCommandList = Me.CommandList
		Dim devStatusCmdIndex As Integer = cmdList.Find(mainTable.GetDeviceStatusCommandId())
		If devStatusCmdIndex = -1 Then
			Return False
		End If

		' create pseudo command for device status
		Dim devStatusCmdDesc As New CHartCommandDesc(comBase.ModelDatabase)
		' Registers a Read command for the pseudo command in the database and returns its ID, or
		' an empty string on failure.
		Dim devStatusCmdId As String = devStatusCmdDesc.[New](CMDHARTDEVICESTATUS, CCommand.eType.Read)
		If devStatusCmdId = String.Empty Then
			Return False
		End If

		' The parameter is named after the device status entry and typed as a HART byte array.
		If Not devStatusCmdDesc.AddCmdParameter(devStatusID, CCommandDataType.eDataType.HartByteArray) Then
			Return False
		End If

		Dim newCommand As New CHartDeviceStatusCommand()
		If Not newCommand.Create(aComBase, devStatusCmdId) Then
			Return False
		End If

		m_PseudoCommands = New CCommandList(CCommandList.eType.Multi)
		m_PseudoCommands.Add(newCommand)

		' The transaction id is built from the same name, so IsPseudo matches requests for the
		' device status entry.
		m_DevStatusTransId = CSDCTransId.CreateFromServerKey(devStatusID)
		m_DevStatusDefaultCmd = cmdList(devStatusCmdIndex)

		Return True

	End Function

       Public Overrides Function GetMultiCommands(ByVal aTransIdList As ICS.Libraries.ProcessModel.CProcessTransIdList, ByVal aType As CCommand.eType) As CCommandList

           Dim commandList As CCommandList = MyBase.GetMultiCommands(aTransIdList, aType)
           Dim devStatusCommands As CCommandList

           ' Without pseudo commands the base result is used unchanged.
           Dim commandCount As Integer = commandList.GetCountOf(CCommand.eClass.Pseudo, aType)
           If commandCount = 0 Then
               Return commandList ' there is no device status command in command list
           End If

           ' When real commands are also present, the device status is taken from their response.
           commandCount = commandList.GetCountOf(CCommand.eClass.Real, aType)

           If commandCount > 0 Then ' we have also another real command 
               Return commandList    ' so the device status command will be executed via block command
           End If

           ' add a single command with device status
           devStatusCommands = New CCommandList(CCommandList.eType.Single)
           devStatusCommands.Add(m_DevStatusDefaultCmd)

           commandList.Add(CCommand.eClass.Real, devStatusCommands)

           Return commandList

       End Function

       Public Overloads Overrides Function StopCommunicate(ByVal aCommandList As CCommandList) As Boolean

           ' Returns True without changes when the feature is not configured or the list does not
           ' mix real and pseudo commands. A mixed list needs at least two commands and exactly
           ' one pseudo command.
           If m_DevStatusTransId Is Nothing OrElse Not aCommandList.IsMixed Then
               Return True ' nothing was changed but device status command was not configured
           End If
           If aCommandList.Count < 2 Then
               Return False
           End If

           Dim realCommands As CCommandList = aCommandList.GetCommands(CCommand.eClass.Real)
           Dim pseudoCommands As CCommandList = aCommandList.GetCommands(CCommand.eClass.Pseudo)
           If realCommands Is Nothing OrElse pseudoCommands Is Nothing Then
               Return False
           End If
           If (realCommands.Count = 0) OrElse (pseudoCommands.Count <> 1) Then
               Return False
           End If

           ' The last real command's status supplies the device status byte.
           Dim realCommand As CCommand = realCommands(realCommands.Count - 1)
           Dim cmdStatus As CCommandStatus = realCommand.Status

           Dim pseudoCommand As CCommand = pseudoCommands(0)
           pseudoCommand.SetValue(m_DevStatusTransId, New ICS.Libraries.ProcessModel.CProcessValue(cmdStatus.DeviceStatus))
           ' Uses the shared succeeded instance, which ResponseCode compares by reference.
           pseudoCommand.Status = CSucceededCommandStatus.Exemplar

           Return True

       End Function

End Class ' CHartCommunicationModule

Public Class CHartDeviceStatusCommand
	Inherits CZenvitecCommand


	Sub New()

		MyBase.New()

	End Sub

	Protected Sub New(ByVal aCommand As CHartDeviceStatusCommand)

		MyBase.New(aCommand)

	End Sub

	''' <summary>
	''' Marks the command as pseudo, so command lists count and select it separately from real
	''' commands.
	''' </summary>
	Public Overrides ReadOnly Property [Class]() As CCommand.eClass
		Get
			Return eClass.Pseudo
		End Get
	End Property

	Public Overrides ReadOnly Property ResponseCode() As CResponseCode
		Get
			' A success code is returned only when Status is the exact shared succeeded instance;
			' any other status gives an empty code.
			If Status IsNot CSucceededCommandStatus.Exemplar Then
				Return CResponseCode.Empty
			End If

			Return New CResponseCode(ICS.Libraries.ProcessModel.CProcessTagErrorCode.SuccessCode)
		End Get
	End Property

	''' <summary>
	''' Clones through the protected copy constructor.
	''' </summary>
	Public Overrides Function ParamClone() As CCommand
		Return New CHartDeviceStatusCommand(Me)
	End Function

End Class ' CHartDeviceStatusCommand

Public Class CHartMainTable
	Inherits CZenvitecComMainTable

	Const DEVICESTATUS As String = "DEVICE_STATUS"
	Const DEVICESTATUSCOMMAND As String = "DEVICE_STATUS_COMMAND"

	Public Sub New()

	End Sub

	Public Function GetDeviceStatus() As String

		' Returns the name stored for the DEVICE_STATUS type; Create treats an empty result as
		' meaning that no device status is configured.
		Return GetNameOfType(DEVICESTATUS)

	End Function

	Public Function GetDeviceStatusCommandId() As String

		' Returns the ID of the real command that reports device status, which Create looks up in
		' the command list.
		Return GetNameOfType(DEVICESTATUSCOMMAND)

	End Function

End Class ' CHartMainTable
