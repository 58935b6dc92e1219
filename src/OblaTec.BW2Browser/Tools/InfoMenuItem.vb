' Two comparers for sorting menu items, and a menu item that only shows information. The comparers
' read each item's "SortKey" value. The info item is kept disabled and carries its own alignment,
' font, text color and draw flag, announcing font, color and flag changes as property changes.
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Controls

Namespace Tools

	Public Class MenuItemCompareByName
		Implements IComparer
		Public Function Compare(ByVal X As Object, ByVal Y As Object) As Integer Implements System.Collections.IComparer.Compare
			' Each argument must be a MenuItem or the cast throws. The sort key is used first,
			' then the current caption, then an empty string, and the strings are compared with
			' the culture-sensitive String.CompareTo.
			Dim xName As String = CStr(CType(X, MenuItem)("SortKey"))
			Dim yName As String = CStr(CType(Y, MenuItem)("SortKey"))
			If xName Is Nothing Then xName = CType(X, MenuItem).CurrentCaption
			If yName Is Nothing Then yName = CType(Y, MenuItem).CurrentCaption
			If xName Is Nothing Then xName = ""
			If yName Is Nothing Then yName = ""
			Return xName.CompareTo(yName)
		End Function
	End Class

	Public Class MenuItemCompareBySortKey
		Implements IComparer
		Public Function Compare(ByVal X As Object, ByVal Y As Object) As Integer Implements System.Collections.IComparer.Compare
			Dim xName As String = ""
			Dim yName As String = ""
			' Items without a sort key compare as empty text, so they sort before any item that
			' has one.
			If CType(X, MenuItem)("SortKey") IsNot Nothing Then xName = CStr(CType(X, MenuItem)("SortKey"))
			If CType(Y, MenuItem)("SortKey") IsNot Nothing Then yName = CStr(CType(Y, MenuItem)("SortKey"))
			Return xName.CompareTo(yName)
		End Function
	End Class

	Public Class InfoMenuItem
		Inherits MenuItem

		Private m_Alignment As TextAlignment = TextAlignment.Center
		Private m_font As Font = Nothing
		Private m_foreColor As Color = Color.Empty
		Private m_AlwaysDrawEnabled As Boolean = False

		Friend Sub New(ByVal Menus As Menus, ByVal Key As String, ByVal Size As Integer)
			MyBase.New(Menus, Key, Size)
			' The item is disabled from the start, and the Enabled override below ignores every
			' value it is given, so it stays disabled.
			MyBase.Enabled = False
		End Sub

		Public Property Alignment() As TextAlignment
			Get
				Return m_Alignment
			End Get
			Set(ByVal Value As TextAlignment)
				m_Alignment = Value
			End Set
		End Property

		Public Overrides Property Enabled() As Boolean
			Get
				Return MyBase.Enabled
			End Get
			Set(ByVal Value As Boolean)
				MyBase.Enabled = False
			End Set
		End Property

		Public Property Font() As Font
			Get
				Return m_font
			End Get
			Set(ByVal Value As Font)
				m_font = Value
				RaisePropertyChangedEvent("Font")
				' Assigning the caption to itself runs the base caption setter again after the
				' font change.
				MyBase.CurrentCaption = MyBase.CurrentCaption
			End Set
		End Property

		Public Property ForeColor() As Color
			Get
				Return m_foreColor
			End Get
			Set(ByVal Value As Color)
				m_foreColor = Value
				RaisePropertyChangedEvent("ForeColor")
			End Set
		End Property

		Public Property AlwaysDrawEnabled() As Boolean
			Get
				Return m_AlwaysDrawEnabled
			End Get
			Set(ByVal NewAlwaysDrawEnabled As Boolean)
				m_AlwaysDrawEnabled = NewAlwaysDrawEnabled
				RaisePropertyChangedEvent("AlwaysDrawEnabled")
			End Set
		End Property
	End Class

End Namespace
