' Imports contract sales documents on top of the sales-document import base. GetHelperData loads
' three dimension lookup tables in one call. OnBeforeSetProperty then uses them to turn the
' incoming dimension codes of four contract properties into dimension IDs. The tables start as
' Nothing and are filled only in GetHelperData, so it has to run before any of those properties is
' set.
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Tools

Namespace Interfaces.BELLERO.FromFile

  Public Class ImportSalesDocContracts
    Inherits ImportSalesDocumentsBase

#Region " Dim "

    ''' <summary>
    ''' Each table holds dimension rows (ID, BOID, code) loaded by GetHelperData. tbPeriodUnit
    ''' serves both the reminder and the termination period-unit properties.
    ''' </summary>
    Private tbInvoicingPeriod As Table = Nothing
    Private tbPeriodUnit As Table = Nothing
    Private tbProlongationType As Table = Nothing

#End Region

#Region " New "

    ''' <summary>
    ''' Sets the topic and business-object GUID for this importer; both fields are inherited from
    ''' the base class.
    ''' </summary>
    Sub New(ByVal BItem As BusinessItem)
      MyBase.New(BItem)

      m_Topic = "Contracts"
      m_BOGUID = "e90fcafb-d9c3-4dd9-b7ba-af73799dece6"

    End Sub

#End Region

#Region "Overrides"

    Protected Overrides Sub GetHelperData()
      MyBase.GetHelperData()

      ' All three queries go out in a single GetTables call and the results are read back by
      ' position, so index 0, 1 and 2 here must match the three assignments below.
      Dim sqls(2) As String
      Dim sql As String = "SELECT Dimension_ID, Dimension_BOID, Dimension_Code FROM terpDimensions WHERE Dimension_BOID=" & Portal.GetItemIDbyGUID("53e433c4-d00c-4d10-b2fa-0a9cc066b4ab")
      sqls(0) = sql
      sql = "SELECT Dimension_ID, Dimension_BOID, Dimension_Code FROM terpDimensions WHERE Dimension_BOID=" & Portal.GetItemIDbyGUID("d0ea685c-dda0-4b05-ab1d-ec525628030a")
      sqls(1) = sql
      sql = "SELECT Dimension_ID, Dimension_BOID, Dimension_Code FROM terpDimensions WHERE Dimension_BOID=" & Portal.GetItemIDbyGUID("525015bb-7b8d-4e2a-b545-088d41a8387c")
      sqls(2) = sql

      Dim tables As Table() = Portal.GetTables(sqls)

      tbInvoicingPeriod = tables(0)
      tbPeriodUnit = tables(1)
      tbProlongationType = tables(2)

    End Sub

    Protected Overrides Sub OnBeforeSetProperty(ByVal BItem As BusinessItem, ByVal PropName As String, ByVal Value As String, ByRef Cancel As Boolean)
      MyBase.OnBeforeSetProperty(BItem, PropName, Value, Cancel)

      ' Each listed property cancels the normal assignment and stores a looked-up ID instead. For
      ' example, a code in Value is matched against Dimension_Code in tbInvoicingPeriod, and the
      ' Dimension_ID found is written as text. Cancel is set even when the item lacks the
      ' property, and then nothing is written.
      Select Case PropName
        Case "SalesDocument_Abo_Period_Dimension_ID"
          Cancel = True
          If BItem.Properties.Exists(PropName) Then
            Dim BMProp As BusinessProperty = BItem.Properties(PropName)

            Dim ID As Long = GetItemIDByCode(Value, tbInvoicingPeriod, "Dimension_ID", "Dimension_Code", PropName)

            SetProperty(BItem.Properties(PropName), CStr(ID))
          End If
        Case "SalesDocument_Reminder_PeriodUnit_Dimension_ID"
          Cancel = True
          If BItem.Properties.Exists(PropName) Then
            Dim BMProp As BusinessProperty = BItem.Properties(PropName)

            Dim ID As Long = GetItemIDByCode(Value, tbPeriodUnit, "Dimension_ID", "Dimension_Code", PropName)

            SetProperty(BItem.Properties(PropName), CStr(ID))
          End If
        Case "SalesDocument_ProlongationType_Dimension_ID"
          Cancel = True
          If BItem.Properties.Exists(PropName) Then
            Dim BMProp As BusinessProperty = BItem.Properties(PropName)

            Dim ID As Long = GetItemIDByCode(Value, tbProlongationType, "Dimension_ID", "Dimension_Code", PropName)

            SetProperty(BItem.Properties(PropName), CStr(ID))
          End If
        Case "SalesDocument_Termination_PeriodUnit_Dimension_ID"
          Cancel = True
          If BItem.Properties.Exists(PropName) Then
            Dim BMProp As BusinessProperty = BItem.Properties(PropName)

            Dim ID As Long = GetItemIDByCode(Value, tbPeriodUnit, "Dimension_ID", "Dimension_Code", PropName)

            SetProperty(BItem.Properties(PropName), CStr(ID))
          End If
      End Select

    End Sub

#End Region

  End Class

End Namespace
