' Plain value type holding an ID, a create flag and a caption.
Namespace Forms

    ''' <summary>Eintrag des Verlaufs.</summary>
    Friend Structure HistoryItem
        Public ID As Long
        Public ToCreate As Boolean
        Public Caption As String
    End Structure

End Namespace
