' Loads the caption, description and picture texts for one company, one report code and one
' language, and wraps them in a read-only holder object. CompanyReportTextLoader first checks
' cheap preconditions and the cached report text items, and only then queries the database. The
' query selects columns whose names carry a language suffix, and the reader builds the same
' suffixed names to read the values back. In every case where no text applies the loader returns
' Nothing, so callers such as the document template report must check for Nothing before copying
' the values.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Global
Imports Nortavex.Business.Constants

Namespace Reports.ActiveReport.Reports
  ''' <summary>
  ''' The runtime texts of CompanyReportTexts business object.
  ''' </summary>
  Public Class CompanyReportTexts

    ''' <summary>
    ''' Runtime Caption Text 1
    ''' </summary>
    Private _RuntimeCompanyTextCaption1 As String

    ''' <summary>
    ''' Runtime Caption Text 2
    ''' </summary>
    Private _RuntimeCompanyTextCaption2 As String

    ''' <summary>
    ''' Runtime Description Text 1
    ''' </summary>
    Private _RuntimeCompanyTextDescription1 As String

    ''' <summary>
    ''' Runtime Description Text 2
    ''' </summary>
    Private _RuntimeCompanyTextDescription2 As String

    ''' <summary>
    ''' Runtime Picture Document Id
    ''' </summary>
    Private _RuntimeCompanyPictureDocumentId1 As Int64

    ''' <summary>
    ''' Runtime Caption Text 1
    ''' </summary>
    ''' <returns>String</returns>
    Public ReadOnly Property RuntimeCompanyTextCaption1() As String
      Get
        Return _RuntimeCompanyTextCaption1
      End Get
    End Property

    ''' <summary>
    ''' Runtime Caption Text 2
    ''' </summary>
    ''' <returns>String</returns>
    Public ReadOnly Property RuntimeCompanyTextCaption2() As String
      Get
        Return _RuntimeCompanyTextCaption2
      End Get
    End Property

    ''' <summary>
    ''' Runtime Description Text 1
    ''' </summary>
    ''' <returns>String</returns>
    Public ReadOnly Property RuntimeCompanyTextDescription1() As String
      Get
        Return _RuntimeCompanyTextDescription1
      End Get
    End Property

    ''' <summary>
    ''' Runtime Description Text 2
    ''' </summary>
    ''' <returns>String</returns>
    Public ReadOnly Property RuntimeCompanyTextDescription2() As String
      Get
        Return _RuntimeCompanyTextDescription2
      End Get
    End Property

    ''' <summary>
    ''' Runtime Picture DocumentId1
    ''' </summary>
    ''' <returns>Int64</returns>
    Public ReadOnly Property RuntimeCompanyPictureDocumentId1() As Int64
      Get
        Return _RuntimeCompanyPictureDocumentId1
      End Get
    End Property

    ''' <summary>
    ''' The constructor is the only place the fields are assigned; the values are stored as given,
    ''' without validation, and the read-only properties give no way to change them afterwards.
    ''' </summary>
    Public Sub New(ByVal caption1 As String, _
                   ByVal caption2 As String, _
                   ByVal description1 As String, _
                   ByVal description2 As String, _
                   ByVal pictureDocumentId1 As Int64)
      _RuntimeCompanyTextCaption1 = caption1
      _RuntimeCompanyTextCaption2 = caption2
      _RuntimeCompanyTextDescription1 = description1
      _RuntimeCompanyTextDescription2 = description2
      _RuntimeCompanyPictureDocumentId1 = pictureDocumentId1
    End Sub
  End Class

  ''' <summary>
  ''' Company report texts loader
  ''' </summary>
  Public Class CompanyReportTextLoader
    ''' <summary>
    ''' Supplies both the item cache used for the pre-check and the table query used to read the
    ''' texts.
    ''' </summary>
    Private ReadOnly portal As Portal

    ''' <summary>
    ''' Creates a new instance of the CompanyReportTextLoader class.
    ''' </summary>
    ''' <param name="portal">The portal.</param>
    Public Sub New(ByVal portal As Portal)
      Me.portal = portal
    End Sub

    ''' <summary>
    ''' Loads texts from the database
    ''' </summary>
    ''' <param name="companyId">The company id.</param>
    ''' <param name="code">The template dimension code.</param>
    ''' <param name="languageNumber">The language number.</param>
    ''' <returns>The texts.</returns>
    Public Function LoadTexts(ByVal companyId As Int64, ByVal code As String, ByVal languageNumber As Integer) As CompanyReportTexts
      Dim caption1 As String, caption2 As String, description1 As String, description2 As String, pictureDocumentId1 As Int64

      ' A zero company id or an empty code cannot match any row, so the query is skipped and
      ' Nothing is returned rather than an empty holder.
      If companyId = 0 OrElse String.IsNullOrEmpty(code) Then
        Return Nothing
      End If

      ' Walks every cached CompanyReportText item, resolves its report code dimension and compares
      ' that dimension's short text with code, ignoring case. If none matches, no database round
      ' trip is made. This check ignores companyId: it only proves the code is used by some
      ' company.
      If Not portal.Cache.GetCachedIDs(Organization.Objects.CompanyReportText.Guid).Any(Function(textId) String.Equals(portal.Cache.GetItemText(portal.Cache.GetItemID(textId, "[{CompanyReportText_ReportCode_Dimension_ID}]"), "Short"), code, StringComparison.InvariantCultureIgnoreCase)) Then
        Return Nothing
      End If

      ' Two-digit suffix for the per-language columns: language 1 gives "01" and therefore
      ' Caption_Caption01, while 12 gives "12"; a number above 99 yields three digits.
      Dim languageCode As String = languageNumber.ToString("00")
      ' The CTE tText finds the text items for this code and company. The four inner joins require
      ' a caption, caption2, description and description2 row sharing the item's ID. The LEFT JOIN
      ' ON 1 = 1 attaches a single linked document id to every row, namely the one with the
      ' highest DocumentLink_ID among all matched items, or NULL when none is linked. The code is
      ' passed through CDBStr, while the company id and language suffix are numeric.
      Dim cmd As String = String.Format("WITH tText AS (" & vbCrLf & _
                                        "  SELECT CompanyReportText_ID" & vbCrLf & _
                                        "  FROM terpCompaniesReportTexts" & vbCrLf & _
                                        "  JOIN terpDimensions ON Dimension_ID = CompanyReportText_ReportCode_Dimension_ID" & vbCrLf & _
                                        "  WHERE Dimension_Code = {0} AND CompanyReportText_Company_ID = {1}" & vbCrLf & _
                                        ")" & vbCrLf & _
                                        "SELECT Caption_Caption{2}," & vbCrLf & _
                                        "Caption2_Caption{3}," & vbCrLf & _
                                        "Description_Description{4}," & vbCrLf & _
                                        "Description2_Description{5}," & vbCrLf & _
                                        "DocumentLink_Document_ID" & vbCrLf & _
                                        "FROM tText" & vbCrLf & _
                                        "JOIN terpCaptions ON Caption_ID = CompanyReportText_ID" & vbCrLf & _
                                        "JOIN terpDescriptions ON Description_ID = CompanyReportText_ID" & vbCrLf & _
                                        "JOIN terpCaptions2 ON Caption2_ID = CompanyReportText_ID" & vbCrLf & _
                                        "JOIN terpDescriptions2 ON Description2_ID = CompanyReportText_ID" & vbCrLf & _
                                        "LEFT JOIN (" & vbCrLf & _
                                        "  SELECT TOP 1 DocumentLink_Document_ID" & vbCrLf & _
                                        "  FROM terpDocumentsLinks " & vbCrLf & _
                                        "  JOIN tText ON DocumentLink_Item_ID = CompanyReportText_ID" & vbCrLf & _
                                        "  ORDER BY DocumentLink_ID DESC" & vbCrLf & _
                                        ") AS tCompanyTextPicture ON 1 = 1",
                                        CDBStr(code), companyId, languageCode, languageCode, languageCode, languageCode)
      Dim table As Tools.Table = portal.GetTable(cmd)

      ' No row means that either the company has no text for this code or one of the four text
      ' rows is missing.
      If table.RowCount = 0 Then
        Return Nothing
      End If

      ' Only the first row is read, so if several text items match, the others are ignored. Column
      ' names are rebuilt with the same languageCode used in the SELECT list.
      caption1 = table.GetValueAsString(0, String.Format("Caption_Caption{0}", languageCode))
      caption2 = table.GetValueAsString(0, String.Format("Caption2_Caption{0}", languageCode))
      description1 = table.GetValueAsString(0, String.Format("Description_Description{0}", languageCode))
      description2 = table.GetValueAsString(0, String.Format("Description2_Description{0}", languageCode))
      ' This comes from the LEFT JOIN, so the column can be NULL when no document is linked.
      pictureDocumentId1 = table.GetValueAsInt64(0, "DocumentLink_Document_ID")

      Return New CompanyReportTexts(caption1, caption2, description1, description2, pictureDocumentId1)
    End Function
  End Class

End Namespace
