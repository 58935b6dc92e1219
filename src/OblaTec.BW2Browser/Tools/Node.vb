' Holds one tree entry whose parent, sibling and child links are Integer fields rather than
' references, plus its own fields for a separate sort linkage.
Namespace Tools
	Public Structure Node
		Public Key As String
		Public ParentNode As Integer
		Public NextNode As Integer
		Public FirstChild As Integer
		Public LastChild As Integer
		Public ChildCount As Integer
		Public Expanded As Boolean
		Public Level As Integer
		Public Sorted As Boolean
		Public SortDesc As Boolean
		''' <summary>
		''' Unlike every other field here, this one is visible only inside its assembly.
		''' </summary>
		Friend FirstSortIndex As Integer
		Public SortKey As String
		Public Bigger As Integer
		Public Smaller As Integer
		Public LastEqual As Integer
		Public SortParent As Integer
		Public Data As Object
	End Structure
End Namespace
