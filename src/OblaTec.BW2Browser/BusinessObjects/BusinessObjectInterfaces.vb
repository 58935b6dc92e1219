' Declares contracts used by business items: a name-keyed value bag used while an item is being
' constructed, resolvers that write deferred values into a DBScript and read resolved data back
' from a ResultSet, and rich-content items that expose embedded images per property. IResolveID
' extends IResolver with a business object id and an input value.
Imports OblaTec.BW2Browser.Database

Namespace BusinessObjects

    Public Interface IBusinessItemConstructionContext
        Function GetValue(ByVal name As String) As Object
        Sub SetValue(ByVal name As String, ByVal value As Object)
        Function ContainsKey(ByVal name As String) As Boolean
        ReadOnly Property Keys As IEnumerable(Of String)
        ''' <summary>
        ''' The generic GetValue and SetValue mirror the Object versions above, giving typed access
        ''' by name.
        ''' </summary>
        Function GetValue(Of T)(ByVal name As String) As T
        Sub SetValue(Of T)(ByVal name As String, ByVal value As T)
    End Interface

    Public Interface IResolveID
        Inherits IResolver

        ReadOnly Property BOId As Long
        ReadOnly Property InValue As String
    End Interface

    Public Interface IResolver
        Sub SaveToDBScript(ByVal dbs As DBScript, ByVal tranScript As DBScript, ByVal bp As BusinessProperty)
        Function GetResolvedData(ByVal rs As ResultSet) As Object
        Function ToResolverString() As String
    End Interface

    Public Interface IRichContentItem
        Event PropertyNeedsData(ByVal sender As Object, ByVal e As RichContentEventArgs)
        Function GetEmbeddedImages(ByVal propertyName As String) As Dictionary(Of String, Byte())
        Sub SetEmbeddedImages(ByVal propertyName As String, ByVal images As Dictionary(Of String, Byte()))
        Function RequiresInlineImages(ByVal propertyName As String) As Boolean
        Function InlineCssStyles(ByVal propertyName As String) As Boolean
    End Interface

End Namespace
