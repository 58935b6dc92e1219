' Handles a financial statement and the statement items listed in its tree grid. RunWizard opens
' the item selected in the grid, runs that item's matching wizard, and closes it again.
' RefreshStatus hands the statement's UniqueId to an IFinancialStatementProcessor resolved from
' the container. Before a new statement is saved, OnBeforeSave requires a MessageId that no stored
' statement already uses.
Imports System.IO
Imports System.Text
Imports System.Xml
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Global
Imports Nortavex
Imports Nortavex.Business.Finance.Processing
Imports Nortavex.Business.Finance
Imports Nortavex.BW2Client.Extensions

Namespace Financials.FinancialStatements
Public Class FinancialStatement
  Inherits BusinessSuiteBase
#Region "Declarations"
  Private Const TreeGridPositionsName As String = "TGFinancialStatementItems"
  Private Shared ts As New TraceSource("Business.Financials.Payments.ISO20022")
#End Region

  <CallableAction(CallableActionMode.SaveBeforeInvoke)>
  Public Sub RunWizard()
    ' Host is checked first because the grid lookup needs a host, and a selected ID of 0 means no
    ' row is selected.
    If Host IsNot Nothing Then
      Dim IdToOpen As Long = Host.Control(TreeGridPositionsName).SelectedItemID
      If IdToOpen <> 0 Then
        Dim p As FinancialStatementItem = CType(OpenItem(IdToOpen, BusinessItem.OpenStyle.Normal, Nothing), FinancialStatementItem)
        Try
          p.RunWizard()
        Finally
          BusinessItem.CloseItemIfOpen(p)
        End Try
      End If
    End If
  End Sub

  <CallableAction(CallableActionMode.SaveBeforeInvoke)>
  Public Sub RefreshStatus()
    ' The three processor calls run in this order on the same UniqueId, so the statement-level
    ' update comes last, after the link and item updates.
    With ContainerFactory.GetItem(Of Nortavex.Business.Finance.Processing.IFinancialStatementProcessor)(Nothing)
      .LinkBatchItems(UniqueId)
      .UpdateBatchItemStatus(UniqueId)
      .UpdateFinancialStatementStatus(UniqueId)
    End With
  End Sub

  ''' <summary>
  ''' Parses the XML and writes it out again with two-space indents and CRLF line breaks; malformed
  ''' input makes LoadXml throw XmlException.
  ''' </summary>
  Private Shared Function Beautify(xmlText As String) As String
    Dim doc As New XmlDocument()
    doc.LoadXml(xmlText)
    Using m As New MemoryStream()
      Dim options = New XmlWriterSettings() With {
        .Indent = True,
        .IndentChars = "  ",
        .NewLineChars = vbCrLf,
        .NewLineHandling = Xml.NewLineHandling.Replace,
        .Encoding = New UTF8Encoding(False)
      }
      Using w As XmlWriter = Xml.XmlWriter.Create(m, options)
        doc.Save(w)
      End Using
      Return Encoding.UTF8.GetString(m.ToArray())
    End Using
  End Function

#Region "Events"

  Protected Overrides Sub OnCreate()
    MyBase.OnCreate()
    ' Fills the status list from the enum, with each entry's caption key built from the prefix
    ' plus the member name.
    Properties("FinancialStatement_Status").SetListItemsFromEnum(GetType(FinancialStatementStatus), "FinancialStatementStatus_")
  End Sub

  Protected Overrides Sub OnBeforeSave(ByRef Cancel As Boolean)
    MyBase.OnBeforeSave(Cancel)
    ' The checks apply only to unsaved statements (ID 0), so saving an existing statement again
    ' does not trip the duplicate test.
    If ID = 0 Then
      Dim msgId As String = Properties("FinancialStatement_MessageId").ValueAsString
      If String.IsNullOrEmpty(msgId) Then
        Throw New InvalidOperationException("Financial statement MessageId cannot be empty")
      End If

      ' The MessageId is passed through CDBStr before being put into the SQL text; any existing
      ' row with the same value cancels the save.
      If Portal.GetTable("SELECT FinancialStatement_ID
FROM terpFinancialStatements
WHERE FinancialStatement_MessageId = " & CDBStr(msgId)).RowCount > 0 Then
        Throw New BW2CancelledException(String.Format("Financial statement with MessageId [{0}] already exists", msgId), Nothing)
      End If
    End If
  End Sub

#End Region

#Region "Enumerations"
  Public Enum FinancialStatementCreditDebitCode As Byte
    Credit = &H0
    Debit = &H1
  End Enum
#End Region
End Class
End Namespace
