' Report classes for reminders with a QR payment part and for rental notes, built on the invoice
' and document base reports. Each data report names the company text it uses. The reminder report
' adds a master field, RuntimeText, which is declared before the data is read and filled
' afterwards from the business item's Runtime_Text property.
Imports Nortavex.BW2Client
Imports Nortavex.BW2Global
Imports OblaTec.BW2Global
Imports Nortavex.BW2Client.Tracking
Imports Nortavex.Business.Finance
Imports OblaTec.BW2Browser.Documents
Imports Nortavex.Business
Imports Nortavex.Business.Constants
Imports Nortavex.Business.Common
Imports Nortavex.Common.Payments.CustomerCreditTransferInitiation.Helpers
Imports Nortavex.Business.Finance.DirectDebit

Namespace Reports.ActiveReport.Reports.Sales
#Region "Invoice Report with tracking"
  Public Class DataReminderQrCodeReport
    Inherits DataInvoiceReport

    Protected Overrides Sub OnAfterAddDataFields()
      MyBase.OnAfterAddDataFields()
      ' Declared here with no source; OnAfterGetData gives it its value.
      Me.AddDataField(SQLType.Master, "RuntimeText", "", Nothing)
    End Sub

    Public Overrides ReadOnly Property CompanyTextCode As String
      Get
        Return "QRPaymentPart"
      End Get
    End Property

    Protected Overrides Sub OnAfterGetData()
      MyBase.OnAfterGetData()
      TableMaster.Columns.Add("RuntimeText", DataTypeEnum.tString)

      ' Only row 0 is filled. With no rows, or no Runtime_Text property, the column stays empty.
      If TableMaster IsNot Nothing AndAlso TableMaster.RowCount > 0 AndAlso ReportEngine.BusinessItem.Properties.Exists("Runtime_Text") Then
        TableMaster.SetValue(0, "RuntimeText", CStr(ReportEngine.BusinessItem.Properties("Runtime_Text").Value))
      End If
    End Sub
  End Class

  Public Class RentalNoteReport
    Inherits DocumentAndDocumentItemBaseReport

    Public Sub New(R As ReportEngine)
      MyBase.New(R)
    End Sub
  End Class

  Public Class DataRentalNoteReport
    Inherits DataDocumentAndDocumentItemBaseReport

    Public Overrides ReadOnly Property CompanyTextCode As String
      Get
        Return "RentalNote"
      End Get
    End Property

  End Class
#End Region

End Namespace
