' Holds one pattern's type, name, replace flag and business item ID, along with a layout stored as
' an additional file. ReadValues takes the fields from the first table and the layout from the
' second. The stream methods persist the fields in a fixed order, and OnDelete removes the layout
' file.
Imports System.IO
Imports OblaTec.BW2Browser.Tools


Namespace Infos
Public Class PatternInfo
	Inherits StreamBasedInfo

	Friend m_Type As PatternType
	Private m_Name As String
	Private m_ReplaceBOGUID As Boolean
	''' <summary>
	''' PatternInfos groups patterns by this ID. Zero means the pattern belongs to no item.
	''' </summary>
	Friend m_BusinessItemID As Long

	Friend Sub New(ByVal Infos As PatternInfos, ByVal ID As Long, ByVal GUID As String, ByVal Version As Long)
		MyBase.New(Infos, ID, GUID, Version)
	End Sub

	Friend Sub New(ByVal Infos As PatternInfos)
		MyBase.New(Infos)
	End Sub

	Public ReadOnly Property Name() As String
		Get
			Return m_Name
		End Get
	End Property

	Public ReadOnly Property Code() As String
		Get
			' A Nothing or empty name falls back to the GUID.
			If m_Name = "" Then Return GUID
			Return m_Name
		End Get
	End Property

	Public ReadOnly Property ReplaceBOGUID() As Boolean
		Get
			Return m_ReplaceBOGUID
		End Get
	End Property

	Friend Function LoadLayout() As Byte()
		Return LoadAdditionalFile("layout", "BW2Layout")
	End Function

	Protected Overrides Sub ReadValues(ByVal tb() As Tools.Table)
		m_Type = tb(0).GetValue(0, "Type")
		m_Name = tb(0).GetValue(0, "Name")
		' Older tables may lack these columns. The fields then keep their defaults, False and 0.
		If tb(0).Columns.Exists("ReplaceBOGUID") Then m_ReplaceBOGUID = tb(0).GetValue(0, "ReplaceBOGUID")
		If tb(0).Columns.Exists("BusinessItem_ID") Then m_BusinessItemID = tb(0).GetValue(0, "BusinessItem_ID")

		Dim Layout() As Byte
		Try
			' The layout comes from the second table, not the first.
			Layout = tb(1).GetValue(0, "Layout")
		Catch
			Layout = Nothing
		End Try
		SaveAdditionalFile("layout", "BW2Layout", Layout)
	End Sub

	Protected Overrides Sub OnWriteToStream(ByVal bw As BinaryWriter)
		bw.Write(CByte(m_Type))
		If m_Name Is Nothing Then bw.Write("") Else bw.Write(m_Name)
		' CByte(True) is 255 in VB. It is read back through a non-zero test, so only true and
		' false matter.
		bw.Write(CByte(m_ReplaceBOGUID))
		bw.Write(m_BusinessItemID)
	End Sub

	Protected Overrides Sub OnReadFromStream(ByVal br As BinaryReader)
		m_Type = br.ReadByte()
		m_Name = br.ReadString()
		m_ReplaceBOGUID = br.ReadByte() <> 0
		m_BusinessItemID = br.ReadInt64()
	End Sub

	Protected Overrides Sub OnDelete()
		' The layout file is removed before the base deletion runs.
		RemoveAdditionalFile("layout", "BW2Layout")
		MyBase.OnDelete()
	End Sub

	Public Enum PatternType As Byte
		none = 0
		SingleContainer = 1
		HierarchalContainer = 2
		Layout = 3
	End Enum


End Class
End Namespace
