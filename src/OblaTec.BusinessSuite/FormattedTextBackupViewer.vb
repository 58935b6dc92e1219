' Lets a user pick a property name and see the formatted text backed up for it. Texts are kept in
' a name-to-text dictionary, filled through AddText and, while the runtime flag is set, from the
' parent item's backup rows. After layout the names fill the selection list, and choosing a name
' copies its text into the value property.
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Infos

Public Class FormattedTextBackupViewer
    Inherits BusinessItem

    Private values As New Dictionary(Of String, String)

    Public Sub New()
        MyBase.New
    End Sub

    Public Sub AddText(ByVal propertyName As String, ByVal value As String)
        ' Dictionary.Add throws on a name that is already present, including one that is loaded
        ' later from the parent's backups.
        values.Add(propertyName, value)
    End Sub

    Public Property LoadTextBackupForParent() As Boolean
        Get
            Return Properties("Runtime_LoadParentProperties").Value
        End Get
        Set(ByVal AValue As Boolean)
            Properties("Runtime_LoadParentProperties").Value = AValue
        End Set
    End Property

    Protected Overrides Sub OnCreate()
        MyBase.OnCreate()

        Properties.Add("Runtime_PropertyName", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)
        Properties.Add("Runtime_Value", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)

        ' Parent backups load by default; set LoadTextBackupForParent to False after creation and
        ' before layout completes to show only texts added through AddText.
        Properties.Add("Runtime_LoadParentProperties", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True).Value = True
    End Sub

    Protected Overrides Sub OnLayoutComplete()
        MyBase.OnLayoutComplete()

        If Properties("Runtime_LoadParentProperties").Value Then
            LoadParentProperties()
        End If

        Dim l As New ListItems
        ' The empty first entry allows a blank selection, which clears the shown text.
        l.Add("", "")
        For Each k As String In values.Keys
            l.Add(k, k)
        Next

        Properties("Runtime_PropertyName").ListItems = l
        ' Resetting the selection means the viewer opens with no text chosen.
        Properties("Runtime_PropertyName").Value = ""
    End Sub

    Private Sub LoadParentProperties()
        If Not Parent Is Nothing Then
            ' An unsaved parent with ID 0 has no backups, so no query runs.
            If Parent.ID <> 0 Then
                Dim sSql As String = "SELECT FormattedTextBackup_ColumnName, FormattedTextBackup_Text FROM terpFormattedTextsBackups WHERE FormattedTextBackup_Item_ID = " & Parent.ID
                Dim t As Table = Portal.GetTable(sSql)

                For i As Integer = 0 To t.RowCount - 1
                    AddText(t.GetValue(i, 0), t.GetValue(i, 1))
                Next
            End If
        End If
    End Sub

    Protected Overrides Sub OnPropertyChanged(ByVal sender As OblaTec.BW2Browser.BusinessObjects.BusinessProperty, ByVal OldValue As Object)
        MyBase.OnPropertyChanged(sender, OldValue)

        Select Case sender.Name
            Case "Runtime_PropertyName"
                ' A blank or unknown name clears the shown text instead of failing the dictionary
                ' lookup.
                If Not String.IsNullOrEmpty(sender.Value) AndAlso values.ContainsKey(sender.Value) Then
                    Properties("Runtime_Value").Value = values(sender.Value)
                Else
                    Properties("Runtime_Value").Value = ""
                End If
        End Select
    End Sub
End Class
