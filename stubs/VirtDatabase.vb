' Stand-in for the ICS VirtDatabase library: the tables of a model database file that
' System.Data reads as a DataSet XML file.
Namespace VirtDatabase

	Public Class CZenvitecDatabase

		Private ReadOnly m_DataSet As New DataSet()

		Public Sub New(ByVal astrFileName As String)

			m_DataSet.ReadXml(astrFileName)

		End Sub

		Public Function Table(ByVal astrName As String) As CZenvitecTable

			If Not m_DataSet.Tables.Contains(astrName) Then
				Return Nothing
			End If

			Dim dataTable As DataTable = m_DataSet.Tables(astrName)
			Return New CZenvitecTable(dataTable, dataTable.Rows.Cast(Of DataRow)())

		End Function

	End Class ' CZenvitecDatabase

	''' <summary>
	''' The rows of one table, or a selection of them.
	''' </summary>
	Public Class CZenvitecTable

		Private ReadOnly m_Table As DataTable
		Private ReadOnly m_Rows As List(Of DataRow)

		Public Sub New(ByVal aTable As DataTable, ByVal aRows As IEnumerable(Of DataRow))

			m_Table = aTable
			m_Rows = aRows.ToList()

		End Sub

		Public ReadOnly Property Count() As Integer
			Get
				Return m_Rows.Count
			End Get
		End Property

		Public Function GetItemString(ByVal nRow As Integer, ByVal astrColumn As String) As String

			Return m_Rows(nRow)(astrColumn).ToString()

		End Function

		Public Function [Select](ByVal astrColumn As String, ByVal astrValue As String) As CZenvitecTable

			Return New CZenvitecTable(m_Table, m_Rows.Where(Function(row) row(astrColumn).ToString() = astrValue))

		End Function

		Public Function AddRow(ByVal astrColumns As String(), ByVal astrValues As String()) As Boolean

			If Not astrColumns.All(AddressOf m_Table.Columns.Contains) Then
				Return False
			End If

			Dim row As DataRow = m_Table.NewRow()
			For nIndex As Integer = 0 To astrColumns.Length - 1
				row(astrColumns(nIndex)) = astrValues(nIndex)
			Next nIndex

			m_Table.Rows.Add(row)
			m_Rows.Add(row)
			Return True

		End Function

		''' <summary>
		''' One more than the highest numeric ID of the table's rows.
		''' </summary>
		Public Shared Function GetUniqueID(ByVal aTable As CZenvitecTable) As String

			Dim nID As Integer
			Return (aTable.m_Rows.Select(Function(row) If(Integer.TryParse(row("ID").ToString(), nID), nID, 0)).DefaultIfEmpty(0).Max() + 1).ToString()

		End Function

	End Class ' CZenvitecTable

End Namespace
