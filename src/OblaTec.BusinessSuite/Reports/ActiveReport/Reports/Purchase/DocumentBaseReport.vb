' Fills and formats purchase-document letter reports: DataDocumentBaseReport loads the data, and
' DocumentBaseReport fills the report's controls from it. DataDocumentBaseReport adds its runtime
' columns to the master table after the normal data load. It fills them from row 0: the recipient
' address, the salutation, company texts in the report language, and the document title with its
' number. DocumentBaseReport then runs as each section is formatted. It fills controls whose Tag
' names a report function, and it stamps a watermark on the report header. Both classes read only
' row 0 of TableMaster, so each report instance is one document.
Imports Nortavex
Imports Nortavex.BW2Global
Imports Nortavex.BW2Client
Imports OblaTec.BW2Global
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BrowserObjectItemHandle
Imports Nortavex.Business
Imports Nortavex.Business.Common

Imports GrapeCity.ActiveReports.Interfaces.Core.Detail

Namespace Reports.ActiveReport.Reports.Purchase

  Public Class DocumentBaseReport
    Inherits ReportBase

    Public Sub New(R As ReportEngine)
      MyBase.New(R)
    End Sub


    ''' <summary>
    ''' Runs once per section. It first lets the base class format the section, then overwrites the
    ''' value of every control tagged "reportfunction:&lt;Name&gt;", and only then applies the
    ''' header watermark.
    ''' </summary>
    Protected Overrides Sub OnFormat(Section As ARSections.ARSection)
      MyBase.OnFormat(Section)
      Dim idx As Integer
      Dim Control As ARControls.ARControl
      ' An empty argument array, so only methods that can be called with no arguments, or with
      ' only optional ones, can be bound below.
      Dim Arguments(-1) As Object

      'Replace the control values with methods...
      For idx = 0 To Section.Controls.Count - 1
        Control = Section.Controls(idx)
        If TypeOf Control.Tag Is String Then
          If CStr(Control.Tag).StartsWith("reportfunction:", System.StringComparison.InvariantCultureIgnoreCase) Then
            Dim Method As String = CStr(Control.Tag).Substring("reportfunction:".Length)
            Try
              ' GetLetterSignature takes the document's personnel ID, which a parameterless call
              ' cannot supply, so it is handled here by name instead of through reflection.
              If String.Equals(Method, "GetLetterSignature", System.StringComparison.InvariantCultureIgnoreCase) Then
                Control.Value = CType(Me.ReportEngine.BusinessItem, BusinessSuiteBase).GetLetterSignature(CType(TableMaster.GetValue(0, "PurchaseDocument_Personnel_ID"), Long), True)
              Else
                ' Looks up a public method by name on the report's runtime type, ignoring case.
                ' For example, a Tag of "reportfunction:getlocationanddate" calls
                ' GetLocationAndDate, and the result is converted to text.
                Control.Value = CStr(MyBase.GetType.InvokeMember(Method, System.Reflection.BindingFlags.IgnoreCase Or System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.Static Or System.Reflection.BindingFlags.FlattenHierarchy _
                Or System.Reflection.BindingFlags.InvokeMethod Or System.Reflection.BindingFlags.Public Or System.Reflection.BindingFlags.OptionalParamBinding, Nothing, Me, Arguments))
              End If
            Catch ex As Exception
              ' A failed call puts the exception text into the control rather than stopping the
              ' report, so a bad Tag shows up on the printed page.
              Control.Value = ex.Message
            End Try
          End If
        End If
      Next

      Select Case Section.Name
        Case "ReportHeader"
          ' Only the report header gets the watermark, and it is applied after the tagged controls
          ' have been filled.
          TemplatePurchaseDocuments.ApplyWaterMark(Me.ReportEngine, Section, TableMaster)
      End Select
    End Sub

    ''' <summary>
    ''' Builds "City, dd. MMMM yyyy", with the month name taken from the report's language culture.
    ''' An empty city gives only the date. A date of Date.MinValue gives only the city. An empty
    ''' table gives "".
    ''' </summary>
    Public Function GetLocationAndDate() As String

      Dim Temp As String = ""
      If TableMaster.RowCount > 0 Then
        Dim City As String = CStr(TableMaster.GetValue(0, "CompanySite_City"))
        Dim DocumentDate As Date = CDate(TableMaster.GetValue(0, "PurchaseDocument_Date"))
        Dim FormattedDocumentDate As String = DocumentDate.ToString("dd. MMMM yyyy", ReportEngine.GetLanguageCulture)

        If City <> "" Then
          Temp = City
        End If

        If DocumentDate <> Date.MinValue Then
          If Temp <> "" Then
            Temp &= ", "
          End If
          Temp &= FormattedDocumentDate
        End If
      End If

      Return Temp
    End Function


  End Class

  Public Class DataDocumentBaseReport
    Inherits DataBinder

    ''' <summary>
    ''' Column names and types of the values computed after loading. They are registered as master
    ''' data fields and then added to TableMaster, so report controls can bind to them.
    ''' </summary>
    Private Shared ReadOnly RuntimeFields As (Column As String, Type As DataTypeEnum)() = {
      ("RuntimeAccount", DataTypeEnum.tString),
      ("RuntimeAccountContactName", DataTypeEnum.tString),
      ("RuntimeSalutation", DataTypeEnum.tString),
      ("Runtime_TitleAndNumber", DataTypeEnum.tString),
      ("RuntimeCompanyTextCaption1", DataTypeEnum.tString),
      ("RuntimeCompanyTextCaption2", DataTypeEnum.tString),
      ("RuntimeCompanyTextDescription1", DataTypeEnum.tString),
      ("RuntimeCompanyTextDescription2", DataTypeEnum.tString),
      ("RuntimeCompanyPictureDocumentId1", DataTypeEnum.tLong)
      }

    ''' <summary>
    ''' Return the company text caption code to search for.
    ''' </summary>
    Public Overridable ReadOnly Property CompanyTextCode As String
      Get
        ' Nothing by default. Derived reports override this to choose which company report texts
        ' LoadTexts returns.
        Return Nothing
      End Get
    End Property

    Public Sub New()
    End Sub

    Protected Overrides Sub OnAfterAddDataFields()
      MyBase.OnAfterAddDataFields()
      ' Registers each runtime column as a master field after the base fields exist. The empty
      ' string and Nothing are passed as its remaining arguments.
      For Each Field In RuntimeFields
        AddDataField(SQLType.Master, Field.Column, "", Nothing)
      Next
    End Sub

    Protected Overrides Sub OnAfterGetData()
      MyBase.OnAfterGetData()
      AddRuntimeColumns()
    End Sub

    Protected Overridable Sub AddRuntimeColumns()
      Dim RuntimeAccount As String

      For Each Field In RuntimeFields
        ' Adds only the runtime columns that are missing, so columns already returned by the query
        ' are left as they are.
        If Not TableMaster.Columns.Exists(Field.Column) Then
          TableMaster.Columns.Add(Field.Column, Field.Type)
        End If
      Next
      RuntimeAccount = ""


      If TableMaster.RowCount > 0 Then

        ' The address stored on the document wins, because it was written when the document was
        ' created.
        If RuntimeAccount = "" Then
          'Get the address from the document (create by the search)
          RuntimeAccount = CStr(TableMaster.GetValue(0, "PurchaseDocument_AddressDocumentTo"))
        End If

        ' If the document has no stored address, it is built from the account, the contact and the
        ' company site.
        If RuntimeAccount = "" Then
          'Get the address from the Master data
          Dim Account_ID As Int64 = CType(TableMaster.GetValue(0, "PurchaseDocument_Account_ID"), Long)
          Dim AccountContact_ID As Int64 = CType(TableMaster.GetValue(0, "PurchaseDocument_AccountContact_ID"), Long)
          Dim CompanySite_ID As Int64 = CType(TableMaster.GetValue(0, "PurchaseDocument_CompanySite_ID"), Long)
          RuntimeAccount = CType(Me.ReportEngine.BusinessItem, BusinessSuiteBase).GetMailingAddress(Account_ID, AccountContact_ID, CompanySite_ID)
        End If

        TableMaster.SetValue(0, "RuntimeAccount", RuntimeAccount)
        TableMaster.SetValue(0, "RuntimeSalutation", GetSalutation())

        'Load the text changing with language 
        Dim CompanyReportTexts = (New CompanyReportTextLoader(Me.ReportEngine.Portal)).LoadTexts(TableMaster.GetValueAsInt64(0, "PurchaseDocument_Company_ID"), CompanyTextCode, ReportEngine.LanguageNumber)
        'Add Subject texts from Company report
        DataDocumentTemplateBaseReport.FillRuntimeTemplateColumns(m_RE, CompanyReportTexts, TableMaster.GetValueAsDateTime(0, "PurchaseDocument_Date"), RuntimeAccount, "")
        ' When LoadTexts returns Nothing, the company caption, description and picture columns are
        ' not set.
        If CompanyReportTexts IsNot Nothing Then
          TableMaster.SetValue(0, "RuntimeCompanyTextCaption1", CompanyReportTexts.RuntimeCompanyTextCaption1)
          TableMaster.SetValue(0, "RuntimeCompanyTextCaption2", CompanyReportTexts.RuntimeCompanyTextCaption2)
          TableMaster.SetValue(0, "RuntimeCompanyTextDescription1", CompanyReportTexts.RuntimeCompanyTextDescription1)
          TableMaster.SetValue(0, "RuntimeCompanyTextDescription2", CompanyReportTexts.RuntimeCompanyTextDescription2)
          TableMaster.SetValue(0, "RuntimeCompanyPictureDocumentId1", CompanyReportTexts.RuntimeCompanyPictureDocumentId1)
        End If
        Dim docID = TableMaster.GetValueAsInt64(0, "PurchaseDocument_BOID")
        ' Joins the document's short item text in the report language with its number, separated
        ' by a space.
        TableMaster.SetValue(0, "Runtime_TitleAndNumber",
          String.Concat(ContainerFactory.GetItem(Of IBusinessItemTextService)(Nothing).GetText(docID, ItemCacheFormat.Short, ReportEngine.LanguageNumber), " ", TableMaster.GetValueAsString(0, "PurchaseDocument_Number")))
      End If
    End Sub

    ''' <summary>
    ''' Overridable so a derived report can supply another salutation. Returns "" when the table has
    ''' no rows, and otherwise asks for the letter salutation of the document's account and contact
    ''' in the report's language.
    ''' </summary>
    Public Overridable Function GetSalutation() As String
      Dim Salutation As String = ""

      If TableMaster.RowCount > 0 Then
        Dim ToAccountID As Int64 = CType(TableMaster.GetValue(0, "PurchaseDocument_Account_ID"), Long)
        Dim ToAccountContactID As Int64 = CType(TableMaster.GetValue(0, "PurchaseDocument_AccountContact_ID"), Long)
        Salutation = CType(Me.ReportEngine.BusinessItem, BusinessSuiteBase).GetLetterSalutation(
            ToAccountID, ToAccountContactID, False, SalutationType.Letter,
            Me.ReportEngine.Portal.ConvertLanguageNumberToLanguageId(Me.ReportEngine.LanguageNumber))
      End If

      Return Salutation
    End Function


  End Class

End Namespace
