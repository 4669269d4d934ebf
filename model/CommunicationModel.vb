Namespace CommunicationModel

#Region " Data types "

	''' <summary>
	''' Lists the data types a command parameter can declare; AddCmdParameter turns each into a
	''' stored type name through the TypeTable of the command description in use.
	''' </summary>
	Public Class CCommandDataType

		Public Enum eDataType
			''' <summary>
			''' The base TypeTable maps only this member, so AddCmdParameter accepts HartDate or
			''' HartTime only when a derived TypeTable lists them, and returns False otherwise.
			''' </summary>
			HartByteArray
			HartDate
			HartTime
		End Enum

	End Class ' CCommandDataType

	Public Structure TSizeOfItem

		Public strName As String
		Public nSizeOf As Integer

		Public Sub New(ByVal astrName As String, ByVal anSizeOf As Integer)

			strName = astrName
			nSizeOf = anSizeOf

		End Sub

	End Structure ' TSizeOfItem

	''' <summary>
	''' Pairs the type name written to the DataType column of Parameters with its enum value;
	''' AddCmdParameter looks items up by DataType and stores strName.
	''' </summary>
	Public Structure TTypeTableItem

		Public strName As String
		Public DataType As CCommandDataType.eDataType

		Public Sub New(ByVal astrName As String, ByVal aDataType As CCommandDataType.eDataType)

			strName = astrName
			DataType = aDataType

		End Sub

	End Structure ' TTypeTableItem

#End Region ' " Data types "

#Region " Command description "

	Public MustInherit Class CCommandDesc
	End Class ' CCommandDesc

	''' <summary>
	''' Defines a new command in the model database: [New] adds the command, AddCmdParameter
	''' adds its parameters.
	''' </summary>
	Public MustInherit Class CZenvitecCommandDesc
		Inherits CCommandDesc

		Protected m_Database As CZenvitecDatabase
		''' <summary>
		''' ID of the command most recently added by [New]; AddCmdParameter files every parameter
		''' under it, so [New] must run first, and each new call moves later parameters to the new
		''' command.
		''' </summary>
		Private m_strCmdId As String

		Private Shared ReadOnly m_BaseTypeTable As TTypeTableItem() = {
			New TTypeTableItem("HART_BYTE_ARRAY", CCommandDataType.eDataType.HartByteArray)}

		Public Sub New()

		End Sub

		Public Sub New(ByVal aDatabase As CZenvitecDatabase)

			m_Database = aDatabase

		End Sub

		''' <summary>
		''' With both IsDate and IsElementary returning False here, AddCmdParameter never calls
		''' GetSizeOf and stores a size of "0" unless a derived class overrides one of them.
		''' </summary>
		Protected Overridable Function IsDate(ByVal astrDataType As String) As Boolean

			Return False

		End Function

		Protected Overridable Function IsElementary(ByVal astrDataType As String) As Boolean

			Return False

		End Function

		Protected MustOverride Function GetSizeOf(ByVal astrDataType As String) As Integer

		Public MustOverride Function GetCommandTable() As CZenvitecCommandTable

		''' <summary>
		''' Derived descriptions can return a longer table to accept more data types in
		''' AddCmdParameter.
		''' </summary>
		Protected Overridable ReadOnly Property TypeTable() As TTypeTableItem()
			Get
				Return m_BaseTypeTable
			End Get
		End Property

		''' <summary>
		''' Add of the command table creates the Commands row and returns its ID, which is kept for
		''' the following AddCmdParameter calls and also returned to the caller.
		''' </summary>
		Public Function [New](ByVal astrName As String, ByVal aType As CCommand.eType) As String

			m_strCmdId = GetCommandTable().Add(astrName, aType)
			Return m_strCmdId

		End Function

		Public Function AddCmdParameter(ByVal astrName As String, ByVal aDataType As CCommandDataType.eDataType) As Boolean

			' Array.Find returns a default structure when no item matches, so a Nothing strName
			' below is the only sign that the type is unknown; for example, HartDate against the
			' base table gives Nothing and no row is written.
			Dim item As TTypeTableItem = Array.Find(TypeTable, Function(typeItem) typeItem.DataType = aDataType)
			If item.strName Is Nothing Then
				Return False
			End If

			Dim nSize As Integer = 0
			' Only date or elementary types get a computed size; any other type, such as
			' HART_BYTE_ARRAY, is stored with Size "0".
			If IsDate(item.strName) OrElse IsElementary(item.strName) Then
				nSize = GetSizeOf(item.strName)
			End If

			' AddRow returns False and adds nothing when the Parameters table lacks any of the
			' four columns; all values are written as strings.
			Return m_Database.Table("Parameters").AddRow({"CmdID", "Name", "DataType", "Size"},
														 {m_strCmdId, astrName, item.strName, nSize.ToString()})

		End Function

	End Class ' CZenvitecCommandDesc

#End Region ' " Command description "

#Region " Command table "

	Public MustInherit Class CCommandTable

		Public MustOverride ReadOnly Property Address() As CCommandAddress

	End Class ' CCommandTable

	''' <summary>
	''' The Commands table of the model database, or the rows of one command.
	''' </summary>
	Public MustInherit Class CZenvitecCommandTable
		Inherits CCommandTable

		Protected m_Database As CZenvitecDatabase
		''' <summary>
		''' Holds either the whole Commands table or the rows of one command picked by GetCommand;
		''' Friend access lets CZenvitecCommand.Create check its Count and read CmdType.
		''' </summary>
		Protected Friend m_CommandsTable As CZenvitecTable

		Public Sub New(ByVal aDatabase As CZenvitecDatabase)

			Me.New(aDatabase, aDatabase.Table("Commands"))

		End Sub

		Protected Sub New(ByVal aDatabase As CZenvitecDatabase, ByVal aTable As CZenvitecTable)

			m_Database = aDatabase
			m_CommandsTable = aTable

		End Sub

		''' <summary>
		''' Factory used by GetCommand so that the rows of one command are wrapped in the derived
		''' table type, whose Address is then computed from those rows.
		''' </summary>
		Protected MustOverride Function Create(ByVal aDatabase As CZenvitecDatabase, ByVal aTable As CZenvitecTable) As CZenvitecCommandTable

		Public MustOverride Function Add(ByVal astrName As String, ByVal aType As CCommand.eType) As String

		''' <summary>
		''' Gives the enum name, e.g. Read becomes "Read", the same text that
		''' CZenvitecCommand.Create parses back from the CmdType column.
		''' </summary>
		Public Shared Function TypeToString(ByVal aType As CCommand.eType) As String

			Return aType.ToString()

		End Function

		''' <summary>
		''' The selection compares the ID column as text; an unknown ID yields an empty table rather
		''' than Nothing, and duplicate IDs yield several rows, of which CZenvitecCommand.Create
		''' reads only the first.
		''' </summary>
		Public Function GetCommand(ByVal astrID As String) As CZenvitecCommandTable

			Return Create(m_Database, m_CommandsTable.Select("ID", astrID))

		End Function

	End Class ' CZenvitecCommandTable

	Public MustInherit Class CCommandAddress
	End Class ' CCommandAddress

#End Region ' " Command table "

#Region " Commands "

	''' <summary>
	''' Joins a command's definition (ID, type, address, served keys) with the outcome of one
	''' communication: the Status set by the caller and the values stored per server key.
	''' </summary>
	Public MustInherit Class CCommand

		Public Enum eType
			Read
			Write
		End Enum

		Public Enum eClass
			Real
			Pseudo
		End Enum

		Protected m_strID As String
		Protected m_Type As eType
		Protected m_Address As CCommandAddress
		''' <summary>
		''' Names of the command's parameters; IsServing matches transactions against them, and
		''' clones share this very list.
		''' </summary>
		Protected m_ServerKeys As New List(Of String)
		''' <summary>
		''' Keyed by server key text, so two transaction IDs with the same key share one value;
		''' clones start with an empty dictionary.
		''' </summary>
		Private ReadOnly m_Values As New Dictionary(Of String, CProcessValue)

		''' <summary>
		''' Nothing until the caller records the device's answer; ResponseCode depends on it.
		''' </summary>
		Public Property Status() As CCommandStatus

		Public ReadOnly Property ID() As String
			Get
				Return m_strID
			End Get
		End Property

		Public ReadOnly Property Type() As eType
			Get
				Return m_Type
			End Get
		End Property

		Public ReadOnly Property Address() As CCommandAddress
			Get
				Return m_Address
			End Get
		End Property

		''' <summary>
		''' Commands are Real unless a derived class overrides this; CCommandList records the class
		''' when a command is added.
		''' </summary>
		Public Overridable ReadOnly Property [Class]() As eClass
			Get
				Return eClass.Real
			End Get
		End Property

		''' <summary>
		''' Without a status the shared Empty instance is returned, so callers can compare by
		''' reference; otherwise the first response code byte is used, e.g. RespCodes {5} gives code
		''' 5.
		''' </summary>
		Public Overridable ReadOnly Property ResponseCode() As CResponseCode
			Get
				If Status Is Nothing Then
					Return CResponseCode.Empty
				End If

				Return New CResponseCode(Status.RespCodes(0))
			End Get
		End Property

		Public Sub SetValue(ByVal aTransId As IProcessTransId, ByVal aValue As CProcessValue)

			' Setting a value again for the same server key replaces the earlier value.
			m_Values(aTransId.ServerKey) = aValue

		End Sub

		''' <summary>
		''' Returns Nothing when no value was stored for the key, which lets callers skip
		''' transactions that a command did not fill.
		''' </summary>
		Public Function GetValue(ByVal aTransId As IProcessTransId) As CProcessValue

			Dim value As CProcessValue = Nothing
			m_Values.TryGetValue(aTransId.ServerKey, value)
			Return value

		End Function

		''' <summary>
		''' True when one of the command's parameters carries the transaction's process value.
		''' </summary>
		Public Function IsServing(ByVal aTransId As IProcessTransId) As Boolean

			' Case-sensitive text match against the parameter names read in Create.
			Return m_ServerKeys.Contains(aTransId.ServerKey)

		End Function

		''' <summary>
		''' A copy of the command's definition for one communication, without status or values.
		''' </summary>
		Public MustOverride Function ParamClone() As CCommand

	End Class ' CCommand

	Public Class CZenvitecCommand
		Inherits CCommand

		Public Sub New()

		End Sub

		''' <summary>
		''' Copies only the definition: the server key list is taken by reference, while Status and
		''' the values start empty in the copy.
		''' </summary>
		Protected Sub New(ByVal aCommand As CZenvitecCommand)

			m_strID = aCommand.m_strID
			m_Type = aCommand.m_Type
			m_Address = aCommand.m_Address
			m_ServerKeys = aCommand.m_ServerKeys

		End Sub

		''' <summary>
		''' The narrowing assignment below fails at run time if the base passed in is not a
		''' CZenvitecCommunicationBase.
		''' </summary>
		Public Function Create(ByVal aComBase As CCommunicationBase, ByVal astrCmdId As String) As Boolean

			Dim comBase As CZenvitecCommunicationBase = aComBase
			Dim commandTable As CZenvitecCommandTable = comBase.CreateCommandTable()
			commandTable = commandTable.GetCommand(astrCmdId)
			' An empty selection means the ID is not in Commands; False is returned with the
			' fields left unset.
			If commandTable.m_CommandsTable.Count = 0 Then
				Return False
			End If

			m_strID = astrCmdId
			' CmdType must hold an eType name such as "Read"; Enum.Parse throws on any other text.
			m_Type = [Enum].Parse(GetType(eType), commandTable.m_CommandsTable.GetItemString(0, "CmdType"))
			m_Address = commandTable.Address

			' Each Parameters row with this CmdID adds one served key, so a command without
			' parameters serves no transaction and is never planned.
			Dim parameters As CZenvitecTable = comBase.ModelDatabase.Database.Table("Parameters").Select("CmdID", astrCmdId)
			For nIndex As Integer = 0 To parameters.Count - 1
				m_ServerKeys.Add(parameters.GetItemString(nIndex, "Name"))
			Next nIndex

			Return True

		End Function

		Public Overrides Function ParamClone() As CCommand

			Return New CZenvitecCommand(Me)

		End Function

	End Class ' CZenvitecCommand

	Public Class CCommandList

		Public Enum eType
			Empty
			[Single]
			Multi
		End Enum

		Private ReadOnly m_Type As eType
		Private ReadOnly m_Commands As New List(Of CCommand)
		''' <summary>
		''' Kept parallel to m_Commands at the same index; the recorded class can differ from the
		''' command's own Class when commands come in through the list overload of Add.
		''' </summary>
		Private ReadOnly m_Classes As New List(Of CCommand.eClass)

		Public Sub New(ByVal aType As eType)

			m_Type = aType

		End Sub

		Public ReadOnly Property Count() As Integer
			Get
				Return m_Commands.Count
			End Get
		End Property

		Default Public ReadOnly Property Item(ByVal nIndex As Integer) As CCommand
			Get
				Return m_Commands(nIndex)
			End Get
		End Property

		Public Sub Add(ByVal aCommand As CCommand)

			m_Commands.Add(aCommand)
			m_Classes.Add(aCommand.Class)

		End Sub

		Public Sub Add(ByVal aClass As CCommand.eClass, ByVal aCommandList As CCommandList)

			m_Commands.AddRange(aCommandList.m_Commands)
			' Every command from the other list is recorded under aClass whatever its own Class
			' property returns; an empty list adds nothing.
			m_Classes.AddRange(Enumerable.Repeat(aClass, aCommandList.Count))

		End Sub

		Public Function Find(ByVal astrID As String) As Integer

			' Returns the index of the first command with that ID, or -1 if there is none.
			Return m_Commands.FindIndex(Function(command) command.ID = astrID)

		End Function

		Public Function GetCountOf(ByVal aClass As CCommand.eClass, ByVal aType As CCommand.eType) As Integer

			' Counts by recorded class and command type; for a list "Real:2 Pseudo:5" of reads,
			' GetCountOf(Real, Read) is 1.
			Return Enumerable.Range(0, Count).Count(Function(nIndex) m_Classes(nIndex) = aClass AndAlso m_Commands(nIndex).Type = aType)

		End Function

		''' <summary>
		''' The new list holds the same command objects, so statuses and values set through it are
		''' seen in the original list.
		''' </summary>
		Public Function GetCommands(ByVal aClass As CCommand.eClass) As CCommandList

			Dim commands As New CCommandList(eType.Multi)
			For nIndex As Integer = 0 To Count - 1
				If m_Classes(nIndex) = aClass Then
					commands.m_Commands.Add(m_Commands(nIndex))
					commands.m_Classes.Add(aClass)
				End If
			Next nIndex

			Return commands

		End Function

		Public ReadOnly Property IsMixed() As Boolean
			Get
				' False for an empty list and for a list holding only one class.
				Return m_Classes.Contains(CCommand.eClass.Real) AndAlso m_Classes.Contains(CCommand.eClass.Pseudo)
			End Get
		End Property

	End Class ' CCommandList

#End Region ' " Commands "

#Region " Command status "

	Public MustInherit Class CCommandStatus

		Private ReadOnly m_bHasResponseData As Boolean
		Protected m_CommunicationError As Integer
		Protected m_CommunicationErrorText As String
		Protected m_ProtocolError As Byte()
		''' <summary>
		''' Nothing means no codes were given, and RespCodes then falls back to DefaultRespCode.
		''' </summary>
		Protected m_RespCodes As Byte()

		Public Sub New(ByVal aHasResponseData As Boolean)

			m_bHasResponseData = aHasResponseData

		End Sub

		Protected MustOverride ReadOnly Property DefaultRespCode() As Byte()

		Public ReadOnly Property RespCodes() As Byte()
			Get
				' An empty array is not Nothing and is returned unchanged; only Nothing triggers
				' the default.
				Return If(m_RespCodes, DefaultRespCode)
			End Get
		End Property

		Public Overridable ReadOnly Property DeviceStatus() As Byte
			Get
				Return 0
			End Get
		End Property

		Public ReadOnly Property HasResponseData() As Boolean
			Get
				Return m_bHasResponseData
			End Get
		End Property

		Public ReadOnly Property CommunicationError() As Integer
			Get
				Return m_CommunicationError
			End Get
		End Property

		Public ReadOnly Property CommunicationErrorText() As String
			Get
				Return m_CommunicationErrorText
			End Get
		End Property

		Public ReadOnly Property ProtocolError() As Byte()
			Get
				Return m_ProtocolError
			End Get
		End Property

	End Class ' CCommandStatus

	Public Class CSucceededCommandStatus
		Inherits CCommandStatus

		''' <summary>
		''' The constructor is private, so Exemplar is the only instance; it has response data and,
		''' since m_RespCodes stays Nothing, RespCodes {0}.
		''' </summary>
		Public Shared ReadOnly Exemplar As New CSucceededCommandStatus()

		Private Sub New()

			MyBase.New(True)

		End Sub

		Protected Overrides ReadOnly Property DefaultRespCode() As Byte()
			Get
				' A new array is returned on each call, so a caller that changes it does not
				' change the next result.
				Return New Byte() {0}
			End Get
		End Property

	End Class ' CSucceededCommandStatus

	''' <summary>
	''' Code is Nothing for Empty, which tells "no answer yet" apart from an answer whose code is 0.
	''' </summary>
	Public Class CResponseCode

		Public Shared ReadOnly Empty As New CResponseCode(Nothing)

		Public Sub New(ByVal aCode As Integer?)

			Code = aCode

		End Sub

		Public ReadOnly Property Code() As Integer?

	End Class ' CResponseCode

#End Region ' " Command status "

#Region " Communication "

	Public MustInherit Class CCommunicationBase

		Public MustOverride Function CreateCommandTable() As CCommandTable

		Public MustOverride Function CreateCommandDesc() As CCommandDesc

		Public MustOverride ReadOnly Property IsSupportReadWrite() As Boolean

	End Class ' CCommunicationBase

	Public MustInherit Class CZenvitecCommunicationBase
		Inherits CCommunicationBase

		Protected m_ModelDatabase As CZenvitecModelDatabase
		Private ReadOnly m_strFileName As String
		Private ReadOnly m_strProtocol As String

		Protected Sub New(ByVal aDatabase As CZenvitecModelDatabase, ByVal astrFileName As String, ByVal astrProtocol As String)

			m_ModelDatabase = aDatabase
			m_strFileName = astrFileName
			m_strProtocol = astrProtocol

		End Sub

		Public ReadOnly Property ModelDatabase() As CZenvitecModelDatabase
			Get
				Return m_ModelDatabase
			End Get
		End Property

	End Class ' CZenvitecCommunicationBase

	''' <summary>
	''' Reads the commands of the model database and plans which of them a communication needs.
	''' </summary>
	Public Class CZenvitecCommunicationModule

		Private ReadOnly m_EventLog As IEventLog
		''' <summary>
		''' Nothing until Create runs; GetMultiCommands reads it, so Create must come first.
		''' </summary>
		Private m_CommandList As CCommandList

		Protected Sub New(ByVal aEventLog As IEventLog)

			m_EventLog = aEventLog

		End Sub

		Public ReadOnly Property CommandList() As CCommandList
			Get
				Return m_CommandList
			End Get
		End Property

		''' <summary>
		''' Builds one command per Commands row, in table order; at the first command that fails it
		''' returns False and keeps the list built so far.
		''' </summary>
		Public Overridable Function Create(ByVal aComBase As CCommunicationBase) As Boolean

			Dim comBase As CZenvitecCommunicationBase = aComBase
			Dim commands As CZenvitecTable = comBase.ModelDatabase.Database.Table("Commands")

			m_CommandList = New CCommandList(CCommandList.eType.Multi)
			For nIndex As Integer = 0 To commands.Count - 1
				Dim command As New CZenvitecCommand()
				If Not command.Create(aComBase, commands.GetItemString(nIndex, "ID")) Then
					Return False
				End If
				m_CommandList.Add(command)
			Next nIndex

			Return True

		End Function

		Protected Overridable Function IsPseudo(ByVal aTransId As IProcessTransId) As Boolean

			Return False

		End Function

		''' <summary>
		''' The base has no pseudo commands: IsPseudo is always False, and this returns an empty
		''' list of type Empty.
		''' </summary>
		Protected Overridable Function GetPseudoCommands(ByVal aTransIdList As CProcessTransIdList, ByVal aType As CCommand.eType) As CCommandList

			Return New CCommandList(CCommandList.eType.Empty)

		End Function

		''' <summary>
		''' The commands of the given type that serve the real transactions, each once, then the
		''' pseudo commands for the pseudo transactions; all of them copies for this communication.
		''' </summary>
		Public Overridable Function GetMultiCommands(ByVal aTransIdList As CProcessTransIdList, ByVal aType As CCommand.eType) As CCommandList

			Dim realTransIds As New CProcessTransIdList()
			Dim pseudoTransIds As New CProcessTransIdList()
			For Each transId As IProcessTransId In aTransIdList
				If IsPseudo(transId) Then
					pseudoTransIds.Add(transId)
				Else
					realTransIds.Add(transId)
				End If
			Next transId

			Dim commandList As New CCommandList(CCommandList.eType.Multi)
			For nIndex As Integer = 0 To m_CommandList.Count - 1
				Dim command As CCommand = m_CommandList(nIndex)
				' A command goes in once whenever at least one real transaction matches, however
				' many it serves; for example, PV and Tag served by commands 2 and 3 give "Real:2
				' Real:3", in table order rather than request order.
				If command.Type = aType AndAlso realTransIds.Exists(AddressOf command.IsServing) Then
					commandList.Add(command.ParamClone())
				End If
			Next nIndex

			Dim pseudoCommands As CCommandList = GetPseudoCommands(pseudoTransIds, aType)
			Dim pseudoClones As New CCommandList(CCommandList.eType.Multi)
			For nIndex As Integer = 0 To pseudoCommands.Count - 1
				pseudoClones.Add(pseudoCommands(nIndex).ParamClone())
			Next nIndex
			' In this method the pseudo clones come after all real ones and are recorded as Pseudo
			' through the list overload of Add.
			commandList.Add(CCommand.eClass.Pseudo, pseudoClones)

			Return commandList

		End Function

		Public Overridable Function StopCommunicate(ByVal aCommandList As CCommandList) As Boolean

			' The base method changes nothing and always reports success.
			Return True

		End Function

	End Class ' CZenvitecCommunicationModule

	''' <summary>
	''' The Main table of the model database: one Name for each Type.
	''' </summary>
	Public Class CZenvitecComMainTable

		Private m_MainTable As CZenvitecTable

		Public Function Open(ByVal aDatabase As CZenvitecModelDatabase) As Boolean

			m_MainTable = aDatabase.Database.Table("Main")
			' Table gives Nothing when the file has no Main table, and that is reported as False.
			Return m_MainTable IsNot Nothing

		End Function

		''' <summary>
		''' Requires a successful Open; returns the Name of the first row whose Type matches, or
		''' String.Empty when no row does.
		''' </summary>
		Protected Function GetNameOfType(ByVal astrType As String) As String

			Dim rows As CZenvitecTable = m_MainTable.Select("Type", astrType)
			If rows.Count = 0 Then
				Return String.Empty
			End If

			Return rows.GetItemString(0, "Name")

		End Function

	End Class ' CZenvitecComMainTable

	Public Class CSDCTransId
		Implements IProcessTransId

		''' <summary>
		''' The private constructor leaves CreateFromServerKey as the only way in; a transaction ID
		''' carries nothing but its server key.
		''' </summary>
		Private Sub New(ByVal astrServerKey As String)

			ServerKey = astrServerKey

		End Sub

		Public ReadOnly Property ServerKey() As String Implements IProcessTransId.ServerKey

		Public Shared Function CreateFromServerKey(ByVal astrServerKey As String) As IProcessTransId

			Return New CSDCTransId(astrServerKey)

		End Function

	End Class ' CSDCTransId

#End Region ' " Communication "

End Namespace
