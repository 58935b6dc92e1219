' A menu item that shows a list of entries given at construction, watches that list through
' WithEvents, and refuses child items by throwing from Add.
Imports OblaTec.BW2Browser.Forms

Namespace Tools

	Public Class ListMenuItem
		Inherits MenuItem

		Friend Sub New(ByVal Menus As Menus, ByVal Key As String, ByVal List As ListItems, ByVal Size As Integer)
			MyBase.New(Menus, Key, Size)
			m_List = List
		End Sub

		Friend WithEvents m_List As ListItems
		Friend m_Style As Tools.List.DrawingStyle = Tools.List.DrawingStyle.IconAndTextList

		Protected Overrides Sub OnDispose()
			' Clearing the WithEvents field also detaches its handlers.
			m_List = Nothing
			MyBase.OnDispose()
		End Sub

		Public ReadOnly Property List() As ListItems
			<DebuggerStepThrough()> Get
				Return m_List
			End Get
		End Property

		Protected Overrides Sub Add(ByVal Item As MenuItem)
			Throw New Exception("listitems can't have children !")
		End Sub

	End Class

End Namespace
