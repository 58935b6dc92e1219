' Gives case tasks a read-only view of their parent case. Creation adds a set of ParentCase_
' properties. Each layout pass fills them by querying the case row, joined to its item row, for
' the ID in CaseTask_Case_ID. The same pass sets the caption of the control bound to
' CaseTask_Case_ID from the cache text of the case's business-object entry. Both steps catch and
' log any exception instead of passing it on.
Imports System
Imports System.Runtime
Imports System.ComponentModel

Imports OblaTec.BW2Browser.Extensions
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Tools
Imports Nortavex.Business
Imports OblaTec.BW2Browser.BusinessObjects

Namespace Cases.Tasks
  Public Class CaseTaskBase
    Inherits BusinessSuiteBase

    Protected Overrides Sub OnCreate()

      MyBase.OnCreate()
      ' The properties added here are the targets FillParentProperties writes to during layout, so
      ' they have to exist before that runs.
      Me.AddParentProperties()

    End Sub

    Protected Overrides Sub OnLayout()
      MyBase.OnLayout()

      ' This runs on every layout pass, so the parent values are queried again each time rather
      ' than kept from an earlier pass.
      FillParentProperties()

    End Sub


    Private Sub AddParentProperties()
      ' All the adds share one Try. An exception on one property skips every add after it, and the
      ' failure is only logged.
      Try
        Me.Properties.Add("ParentCase_Project_ID", OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, OblaTec.BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0).ReadOnly = True
        Me.Properties.Add("ParentCase_Number", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0).ReadOnly = True
        Me.Properties.Add("ParentCase_CreationDate", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tDate, True, BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0).ReadOnly = True
        Me.Properties.Add("ParentCase_ProjectTask_ID", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0).ReadOnly = True
        Me.Properties.Add("ParentCase_Product_ID", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0).ReadOnly = True
        Me.Properties.Add("ParentCase_ProductVariant_ID", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0).ReadOnly = True
        Me.Properties.Add("ParentCase_AssignedTo_Personnel_ID", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0).ReadOnly = True
        Me.Properties.Add("ParentCase_Status_Dimension_ID", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0).ReadOnly = True

      Catch ex As Exception
        Portal.Trace.Log(ex, Me)
      End Try
    End Sub

    Private Sub FillParentProperties()
      Try
        Dim query As String = "SELECT terpCases.*, Item_CreationDate"
        query &= " FROM terpCases INNER JOIN tbw2Items ON Item_ID=Case_ID "
        ' The case ID is converted to Int64 before it is concatenated. A value that cannot convert
        ' throws here, and the Catch below logs it.
        query &= " WHERE Case_ID = " & CType(Me.Properties("CaseTask_Case_ID").Value, System.Int64)
        Dim CasesTable As OblaTec.BW2Browser.Tools.Table = Me.GetTable(query)
        ' If no case row matches, nothing is written and the properties keep whatever they held.
        If (CasesTable.RowCount > 0) Then
          Me.Properties("ParentCase_Number").ManagedValue = CasesTable.GetValue(0, "Case_Number")
          Me.Properties("ParentCase_Project_ID").ManagedValue = CasesTable.GetValue(0, "Case_Project_ID")
          Me.Properties("ParentCase_ProjectTask_ID").ManagedValue = CasesTable.GetValue(0, "Case_ProjectTask_ID")

          ' Product and variant are read into Int64 locals so the two can be compared below before
          ' the variant is written.
          Dim ProductID As Int64 = CasesTable.GetValue(0, "Case_Product_ID")
          Dim ProductVariantID As Int64 = CasesTable.GetValue(0, "Case_ProductVariant_ID")
          Me.Properties("ParentCase_Product_ID").ManagedValue = ProductID
          ' The variant is shown only when it differs from the product. For example, product 42
          ' with variant 42 clears ParentCase_ProductVariant_ID.
          If ProductID <> ProductVariantID Then
            Me.Properties("ParentCase_ProductVariant_ID").ManagedValue = ProductVariantID
          Else
            Me.Properties("ParentCase_ProductVariant_ID").ManagedValue = Nothing
          End If
          Me.Properties("ParentCase_AssignedTo_Personnel_ID").ManagedValue = CasesTable.GetValue(0, "Case_AssignedTo_Personnel_ID")
          Me.Properties("ParentCase_Status_Dimension_ID").ManagedValue = CasesTable.GetValue(0, "Case_Status_Dimension_ID")
          ' The creation date comes from the joined tbw2Items row, not from terpCases, which is
          ' why the query selects Item_CreationDate.
          Me.Properties("ParentCase_CreationDate").ManagedValue = CasesTable.GetValue(0, "Item_CreationDate")

          'Updating pseudo controls
          CType(Me.Properties("CaseTask_Case_ID").FindControl(), OblaTec.BW2Browser.Controls.InputControl).CurrentCaption = Portal.Cache.GetItemTextMedium(CLng(CasesTable.GetValue(0, "Case_BOID")))

        End If
      Catch ex As Exception
        Portal.Trace.Log(ex, Me)
      End Try
    End Sub

  End Class
End Namespace
