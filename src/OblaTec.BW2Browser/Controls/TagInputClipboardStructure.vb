' Holds one tagged item's IDs, keys, text, remarks, custom data and two flags as a value type.
Namespace Controls
    ''' <summary>
    ''' Serializing this structure also serializes CustomData, so every dictionary value must itself
    ''' be serializable.
    ''' </summary>
    <Serializable>
    Friend Structure TagInputClipboardStructure
        Friend ItemID As Long
        Friend ItemBOID As Long
        Friend ItemKey As String
        Friend SecondItemKey As String
        Friend Text As String
        Friend Remarks As String
        Friend CustomData As IDictionary(Of String, Object)
        Friend Modified As Boolean
        Friend CanOpen As Boolean
    End Structure

End Namespace
