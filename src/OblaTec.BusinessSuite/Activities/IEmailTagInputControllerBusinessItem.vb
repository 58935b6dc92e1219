' Callbacks a business item implements to react to e-mail tags in a named control: OnTagAdding
' returns a Boolean, OnTagAdded follows, and collection changes arrive as one string.
Imports OblaTec.BW2Browser.BusinessObjects

Namespace Activities
    Public Interface IEmailTagInputControllerBusinessItem
        Function OnTagAdding(ByVal controlName As String, ByVal uniqueId As Nortavex.ObjectModel.ItemUniqueId, ByVal email As String) As Boolean
        Sub OnTagAdded(ByVal controlName As String, ByVal uniqueId As Nortavex.ObjectModel.ItemUniqueId, ByVal email As String)
        Sub OnTagCollectionModified(ByVal controlName As String, ByVal emailsAsString As String)
    End Interface
End Namespace
