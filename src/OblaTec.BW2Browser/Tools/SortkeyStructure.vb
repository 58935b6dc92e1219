' One sort key: an Integer index, a descending flag and the data type to sort by.
Namespace Tools
	Friend Structure SortkeyStructure
		Public Index As Integer
		Public Desc As Boolean
		Public SortByDatatype As SortAsDataTypes
	End Structure
End Namespace
