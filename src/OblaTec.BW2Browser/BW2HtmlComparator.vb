' Holds two HTML texts as runtime string properties, wraps each in html tags when it is set, and
' writes a merged comparison of the two into a third property. OnCreate adds all three properties,
' so the accessors and CalculateDifference depend on it having run first.
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Tools.HTMLComparer

Public Class BW2HtmlComparator
    Inherits BusinessItem

    ''' <summary>
    ''' Wraps the text only when its trimmed form does not already start with &lt;html&gt;, ignoring
    ''' case. For example, "&lt;p&gt;a&lt;/p&gt;" becomes
    ''' "&lt;html&gt;&lt;p&gt;a&lt;/p&gt;&lt;/html&gt;", while " &lt;HTML&gt;x" is returned
    ''' unchanged.
    ''' </summary>
    Private Function addHtmlTags(ByVal val As String) As String
        Dim res As String = val
        If Not val.Trim().StartsWith("<html>", StringComparison.InvariantCultureIgnoreCase) Then
            res = "<html>" & val & "</html>"
        End If
        Return res
    End Function


    Public Property TextOldVersion As String
        Get
            Return Properties("Runtime_OldText").Value
        End Get
        Set(value As String)
            Properties("Runtime_OldText").Value = addHtmlTags(value)
        End Set
    End Property

    Public Property TextNewVersion As String
        Get
            Return Properties("Runtime_NewText").Value
        End Get
        Set(value As String)
            Properties("Runtime_NewText").Value = addHtmlTags(value)
        End Set
    End Property


    Protected Overrides Sub OnCreate()
        MyBase.OnCreate()

        Properties.Add("Runtime_OldText", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, 0, 0)
        Properties.Add("Runtime_NewText", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, 0, 0)
        Properties.Add("Runtime_Result", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, 0, 0)
    End Sub


    ''' <summary>
    ''' Reads both texts through the getters, so any text set through the properties arrives already
    ''' wrapped. Each call replaces the previous Runtime_Result.
    ''' </summary>
    Sub CalculateDifference()
        Dim c As New Merger(TextOldVersion, TextNewVersion)

        Dim sMerged As String = c.merge()
        Properties("Runtime_Result").Value = sMerged
    End Sub

End Class
