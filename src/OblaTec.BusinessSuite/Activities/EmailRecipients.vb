' Holds three RecipientTagInputCollection instances, indexed 0 to 2 by RecipientType. Saving
' writes only the dirty ones into a DBScript, passing each index on as its recipient type.
Namespace Activities

  Public Class EmailRecipients

    Dim m_tags() As RecipientTagInputCollection
    Public Sub New()
      ReDim m_tags(2)
      For n As Integer = 0 To m_tags.GetUpperBound(0)
        m_tags(n) = New RecipientTagInputCollection
      Next
    End Sub

    Public Function GetCollection(ByVal t As RecipientType) As RecipientTagInputCollection
      ' t is used directly as the array index.
      Return m_tags(t)
    End Function

    Public Sub ClearAll()
      For Each o In m_tags
        o.Clear()
      Next
    End Sub

    Public Sub SaveEmailRecipients(ByVal bi As BW2Browser.BusinessObjects.BusinessItem, dbs As BW2Browser.Database.DBScript)
      For n As Integer = 0 To m_tags.GetUpperBound(0)
        If m_tags(n).IsDirty Then m_tags(n).SaveToDBScript(bi, dbs, n)
      Next
    End Sub

  End Class


End Namespace
