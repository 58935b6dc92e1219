' Holds one business solution's type, managing portal GUID, name and a table of developer GUIDs.
' ReadValues loads these from the first table's first row and decrypts the developer table.
' OnWriteToStream and OnReadFromStream keep all four in the cache stream. IsSolutionOwner uses the
' type and the developer table to decide ownership.
Imports OblaTec.BW2Global
Imports OblaTec.BW2Global.Security
Imports OblaTec.BW2Browser.Tools

Namespace Infos
Public Class BusinessSolutionInfo
	Inherits StreamBasedInfo

	Private m_Type As BusinessSolutionType
	Private m_ManagingPortalGUID As String
	Private m_Name As String
	''' <summary>
	''' This table has one string column, SolutionDeveloper_Guid, with one row per developer.
	''' IsSolutionOwner searches it.
	''' </summary>
	Private m_SolutionDevelopersTable As New Table()

	Public Enum BusinessSolutionType As Byte
		Internal = 0
		External = 1
		PlatformService = 2
	End Enum

	Friend Sub New(ByVal Infos As BusinessSolutionInfos, ByVal ID As Long, ByVal GUID As String, ByVal Version As Long)
		MyBase.New(Infos, ID, GUID, Version)
	End Sub

	Public ReadOnly Property Type() As BusinessSolutionType
		Get
			Return m_Type
		End Get
	End Property

	Public ReadOnly Property ManagingPortalGUID() As String
		Get
			Return m_ManagingPortalGUID
		End Get
	End Property

	Public ReadOnly Property Name() As String
		Get
			Return m_Name
		End Get
	End Property

	Protected Overrides Sub ReadValues(ByVal tb() As Tools.Table)
		m_Type = tb(0).GetValue(0, "Type")
		m_ManagingPortalGUID = tb(0).GetValue(0, "ManagingPortalGUID")
		m_Name = tb(0).GetValue(0, "Name")

		Dim crypto As New CryptoProvider()
		m_SolutionDevelopersTable = New Table()
		Dim solutiondevelopers() As Byte = Nothing
		' The column is optional, and a missing column or an empty value leaves the table empty.
		If tb(0).Columns.Exists("SolutionDevelopers") Then solutiondevelopers = tb(0).GetValue(0, "SolutionDevelopers")

		If solutiondevelopers IsNot Nothing AndAlso solutiondevelopers.Length > 0 Then
			m_SolutionDevelopersTable.SetBytes(crypto.Decrypt(solutiondevelopers, "solutiondevelopers"))
		End If

		' When no developer data was loaded, a one-row table is built that holds the current
		' portal user's GUID. That user then counts as a developer of the solution.
		If m_SolutionDevelopersTable Is Nothing OrElse m_SolutionDevelopersTable.Columns.Count = 0 Then
			m_SolutionDevelopersTable.Columns.Add("SolutionDeveloper_Guid", DataTypeEnum.tString)

			m_SolutionDevelopersTable.Rows.Add(1)
			m_SolutionDevelopersTable.CurrentRowIndex = m_SolutionDevelopersTable.RowCount - 1
			m_SolutionDevelopersTable.SetValue(m_SolutionDevelopersTable.RowCount - 1, "SolutionDeveloper_Guid", Portal.User.GUID)
		End If

	End Sub

	Friend Function IsSolutionOwner(ByVal UserGuid As String) As Boolean
		' Internal solutions are owned by every user. For other types, a user owns the solution
		' only if their GUID is found in the developer table.
		If m_Type = BusinessSolutionType.Internal Then Return True
		If m_SolutionDevelopersTable.GetRowIndex(UserGuid, "SolutionDeveloper_Guid") >= 0 Then Return True
		Return False
	End Function

	Protected Overrides Sub OnWriteToStream(ByVal bw As System.IO.BinaryWriter)
		bw.Write(CByte(m_Type))

		If m_ManagingPortalGUID Is Nothing Then bw.Write("") Else bw.Write(m_ManagingPortalGUID)
		If m_Name Is Nothing Then bw.Write("") Else bw.Write(m_Name)

		Dim bytes() As Byte = m_SolutionDevelopersTable.GetBytes()
		' The length prefix lets OnReadFromStream read exactly this many bytes back.
		bw.Write(bytes.Length)
		bw.Write(bytes, 0, bytes.Length)

	End Sub

	Protected Overrides Sub OnReadFromStream(ByVal br As System.IO.BinaryReader)
		Dim t As Integer
		' Fields are read in the same order OnWriteToStream writes them. The byte is converted
		' back to the enum.
		m_Type = br.ReadByte()

		m_ManagingPortalGUID = br.ReadString()

		m_Name = br.ReadString()

		t = br.ReadInt32()
		m_SolutionDevelopersTable = New Table()
		m_SolutionDevelopersTable.SetBytes(br.ReadBytes(t))
	End Sub

End Class
End Namespace
