' Defines a question business item that can seed its rich-text remarks from an open parent case
' and link back to that case when saved. In OnCreate, a new question under an open parent that has
' "Case_Remarks" converts those remarks to HTML and remembers the parent's Id. Before saving, it
' raises PropertyNeedsData for the remarks field and then runs the HTML image service. On save, it
' writes the image service, the base item and then an additional-relation item into the same
' DBScript.
Imports OblaTec.BW2BRowser.BusinessObjects
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BusinessSuite.Cases.Services
Imports Nortavex.Business
Imports Nortavex.Controls

Namespace Cases
Public Class Question
    Inherits BusinessSuiteBase
    Implements IRichContentItem

#Region "Fields"

    Private Const QuestionRemarksFieldName As String = "Question_Remarks"

#End Region

#Region "Services"

    Private ReadOnly m_htmlImageService As HtmlImageService

#End Region

#Region "Private variables"

    Private m_ParentHelpdeskItemId As Long

#End Region

    Sub New()
        ' The service is bound to the remarks field, so every image call below works on that field
        ' whatever propertyName is passed.
        m_htmlImageService = New HtmlImageService(Me, QuestionRemarksFieldName, "GetQuestionImage")
    End Sub

    Protected Overrides Sub OnCreate()
        MyBase.OnCreate()
        ' This applies only to unsaved items (ID 0) whose parent is open and has case remarks.
        ' Otherwise m_ParentHelpdeskItemId stays 0 and no relation is saved.
        If ID = 0 AndAlso Not Parent Is Nothing AndAlso Not Parent.IsClosed AndAlso Parent.Properties.Exists("Case_Remarks") Then
            m_ParentHelpdeskItemId = Parent.Id
            Dim parentRemarks As String = Parent.Properties("Case_Remarks").Value
            ' Empty or null parent remarks leave the question's remarks unchanged.
            If Not String.IsNullOrEmpty(parentRemarks) Then
                Properties(QuestionRemarksFieldName).Value = Nortavex.Controls.FormattedTextConverter.ConvertToHtml(parentRemarks)
            End If
        End If
    End Sub

    Public Function GetEmbeddedImages(propertyName As String) As Dictionary(Of String, Byte()) Implements IRichContentItem.GetEmbeddedImages
        Return m_htmlImageService.GetEmbeddedImages()
    End Function

    Protected Overrides Sub OnSaveInternal(dbs As DBScript, propertyResolver As Hashtable)

        m_htmlImageService.OnSaveInternal(dbs)

        MyBase.OnSaveInternal(dbs, propertyResolver)

        ' A parent Id is recorded only by OnCreate, so only questions created under a qualifying
        ' parent get the relation.
        If Not m_ParentHelpdeskItemId = 0 Then

            Dim additionalRelation As BusinessItem = Portal.CreateItem(Constants.Common.Objects.AdditionalRelation.Guid, False)
            ' This item is referenced by UniqueId wrapped in ResolveID, not by a numeric ID.
            additionalRelation.Properties("ItemAdditionalRelation_Item_ID").ManagedValue = New ResolveID(UniqueId)
            additionalRelation.Properties("ItemAdditionalRelation_Related_Item_ID").ManagedValue = m_ParentHelpdeskItemId
            additionalRelation.SaveAndCloseToDBScript(dbs, False)

        End If

    End Sub

    Public Sub SetEmbeddedImages(propertyName As String, images As System.Collections.Generic.Dictionary(Of String, Byte())) Implements IRichContentItem.SetEmbeddedImages
        m_htmlImageService.SetEmbeddedImages(images)
    End Sub

    ''' <summary>
    ''' Checks if a property requires inline images.
    ''' </summary>
    ''' <param name="propertyName">The property name</param>
    ''' <returns>True if images are required otherwise False.</returns>
    Public Function RequiresInlineImages(propertyName As String) As Boolean Implements IRichContentItem.RequiresInlineImages
        ' No property of this item asks for inline images.
        Return False
    End Function

    Public Function InlineCssStyles(propertyName As String) As Boolean Implements IRichContentItem.InlineCssStyles
        Return True
    End Function

    Protected Overrides Sub OnBeforeSave(ByRef cancel As Boolean)

        ' Listeners are asked for the current remarks content first, so the image service works on
        ' up-to-date data.
        RaiseEvent PropertyNeedsData(Me, New RichContentEventArgs(QuestionRemarksFieldName, True))

        m_htmlImageService.OnBeforeSave()

        MyBase.OnBeforeSave(cancel)

    End Sub

    Public Shared Sub OnAddActionsMenu(ByVal sharedactions As SharedActions, ByVal ItemID As Long, ByVal boi As BusinessObjectInfo)

        Const PropertyChangeKey As String = "propertychange"

        ' Without an existing "propertychange" menu entry, no actions are added.
        If sharedactions.MenuItem.KeyExists(PropertyChangeKey) Then

            Dim propertyChangeMi As Tools.MenuItem = sharedactions.MenuItem.Item(PropertyChangeKey)

            ' The actions are added in array order. The parameterless entries sit between the
            ' private flag, status, and the priority/flag groups.
            sharedactions.AddPropertyChangeActions(propertyChangeMi, ItemID, boi, New PropertyChangeActionInfo() {New PropertyChangeActionInfo("Question_Private", PropertyChangeActionInfo.ExpansionMode.None),
                                                 New PropertyChangeActionInfo(),
                                                 New PropertyChangeActionInfo("Question_Status_Dimension_ID"),
                                                 New PropertyChangeActionInfo(),
                                                 New PropertyChangeActionInfo("Question_Priority_Dimension_ID", PropertyChangeActionInfo.ExpansionMode.LoadFromCache),
                                                 New PropertyChangeActionInfo("Question_Flag_Dimension_ID", PropertyChangeActionInfo.ExpansionMode.LoadFromCache)})


        End If

    End Sub

#Region "IRichContentItem Implementation"

    Public Event PropertyNeedsData(sender As Object, e As RichContentEventArgs) Implements IRichContentItem.PropertyNeedsData

#End Region

End Class

End Namespace
