' Holds the cached data of one business object group: its code, its optional picture key and a
' browse layout that is kept in a separate additional file. ReadValues fills the fields from the
' first table's first row and saves the layout. OnWriteToStream and OnReadFromStream keep the code
' and picture key in the cache stream, in the same order. The caption and the picture key both
' fall back to other data when their own value is missing.
Imports System.IO


Namespace Infos
Partial Public Class BusinessObjectGroupInfo
	Inherits StreamBasedInfo
	Implements IBrowseable

	Private m_pictureKey As String
	Private m_Code As String

	' Global things
	Friend m_FulltextKeywordTables As String = Nothing
	Friend m_FulltextQueryTemplate As String = Nothing
	Public ReadOnly Property FulltextQueryTemplate As String
		Get
			Return m_FulltextQueryTemplate
		End Get
	End Property

	Private Shared boi0 As BusinessObjectInfo() = New BusinessObjectInfo() {}

	Friend Sub New(ByVal Infos As BusinessObjectGroupInfos, ByVal ID As Long, ByVal GUID As String, ByVal Version As Long)
		MyBase.New(Infos, ID, GUID, Version)
	End Sub

	Friend Sub New(ByVal Infos As BusinessObjectGroupInfos)
		MyBase.New(Infos)
	End Sub

	Public Overloads Overrides ReadOnly Property ID() As Long Implements IBrowseable.ID
		<Diagnostics.DebuggerStepThrough()> Get
			Return MyBase.ID
		End Get
	End Property

	Public Overloads Overrides ReadOnly Property GUID() As String Implements IBrowseable.GUID
		<Diagnostics.DebuggerStepThrough()> Get
			Return MyBase.GUID
		End Get
	End Property

	Public Overloads ReadOnly Property BusinessSolutionGUID() As String Implements IBrowseable.BusinessSolutionGUID
		<Diagnostics.DebuggerStepThrough()> Get
			Return MyBase.BusinessSolutionGUID
		End Get
	End Property

	Public ReadOnly Property Tables() As String Implements IBrowseable.Tables
		<Diagnostics.DebuggerStepThrough()> Get
			Return "Union"
		End Get
	End Property

	Public ReadOnly Property CurrentCaption() As String
		<Diagnostics.DebuggerStepThrough()> Get
			' The translation key is the same string that CaptionKey returns. If no translation
			' exists, the group's code is used as its caption.
			Dim tcc As String = Portal.Translation.GetFieldCurrentCaption("BusinessObjectGroup_" & m_GUID, m_BusinessSolutionGUID)
			If tcc = BW2Browser.TranslationCache.NO_TRANSLATION_FOUND Then
				Return Code
			Else
				Return tcc
			End If
		End Get
	End Property

	Public ReadOnly Property CaptionKey() As String
		<Diagnostics.DebuggerStepThrough()> Get
			Return "BusinessObjectGroup_" & m_GUID
		End Get
	End Property

	Public ReadOnly Property PictureKey() As String
		<Diagnostics.DebuggerStepThrough()> Get
			Dim mguid As String = MembersGUID
			' A group with no member GUIDs has no picture, even when its own picture key is set.
			If mguid = "" Then
				Return ""
			End If
			Try
				' The group's own key wins. Otherwise the members are scanned in order and the
				' first non-empty key is used. For "A,B", where A has no key and B has "x", the
				' result is "x". Any exception during the lookup gives "".
				If m_pictureKey <> "" Then Return m_pictureKey
				For Each m As String In Split(mguid, ",")
					Dim t As String = Portal.ConfigurationInfo.BusinessObjectInfos(m).PictureKey
					If t <> "" Then Return t
				Next
			Catch
				Return ""
			End Try
			Return ""
		End Get
	End Property
	Public Function GetMemberIds() As IReadOnlyList(Of Long)
		' Empty entries are dropped, so "5,,7" gives [5, 7]. A non-numeric entry makes Long.Parse
		' throw.
		If String.IsNullOrEmpty(Me.MembersID) Then Return Array.Empty(Of Long)()
		Return Me.MembersID.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(x) Long.Parse(x)).ToList()
	End Function

	Public ReadOnly Property Code() As String Implements IBrowseable.Code
		<Diagnostics.DebuggerStepThrough()> Get
			Return m_Code
		End Get
	End Property

	Friend Function LoadBrowseLayout() As Byte() Implements IBrowseable.LoadBrowseLayout
		Return LoadAdditionalFile("browse", "BW2Layout")
	End Function

	Protected Overrides Sub ReadValues(ByVal tb() As Tools.Table)
		m_Code = tb(0).GetValue(0, "Code")
		Try
			' Older tables may lack the PictureKey column, so an empty key is stored instead.
			If tb(0).Columns.Exists("PictureKey") Then m_pictureKey = tb(0).GetValue(0, "PictureKey") Else m_pictureKey = ""
		Catch ex As Exception
			m_pictureKey = ""
		End Try

		Dim blayout() As Byte
		Try
			blayout = tb(0).GetValue(0, "BrowseLayout")
		Catch
			blayout = Nothing
		End Try
		' If reading the layout fails, Nothing is passed on as the layout to save.
		SaveAdditionalFile("browse", "BW2Layout", blayout)
	End Sub

	Protected Overrides Sub OnWriteToStream(ByVal bw As System.IO.BinaryWriter)
		' Nothing is written as "", so reading back never yields Nothing. The write order must
		' match OnReadFromStream.
		bw.Write(If(m_Code, ""))
		bw.Write(If(m_pictureKey, ""))
	End Sub

	Protected Overrides Sub OnReadFromStream(ByVal br As System.IO.BinaryReader)
		m_Code = br.ReadString()
		m_pictureKey = br.ReadString()

	End Sub

End Class
End Namespace
