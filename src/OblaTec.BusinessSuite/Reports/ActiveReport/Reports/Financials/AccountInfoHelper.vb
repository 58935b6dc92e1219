' Fills runtime columns of the first master row of an account statement report: the addressee, a
' country-postcode-city line, a one-line company address and a "city, date" line. The columns are
' added to TableMaster only when missing, so repeated calls do not add duplicate columns. Values
' come from the first detail row, whose column names depend on which report is running, and from
' the company site fields of the first master row. Nothing is written when the detail table is
' empty.
Imports OblaTec.BW2Global
Imports Nortavex.Business
Imports Nortavex.Business.Finance

Namespace Reports.ActiveReport.Reports.Financials
    ''' <summary>
    ''' Hilfsklasse um die Infomarion für die AccountInfo für alle Kontoauszugsberichte zu erhalten. Zu diesem Zwecklogik in einer Hilfsklasse kapseln, da identisch für Debitoren- und Kontoauszug.
    ''' </summary>
    ''' <remarks></remarks>
    Friend Class AccountInfoHelper
        ''' <summary>
        ''' Call this after both tables are filled. The columns are added even when there is no
        ''' data, so bindings to them find them.
        ''' </summary>
        Public Shared Sub AddAccountInfoToReportTables(ByVal dataReport As DataBinder)
            If Not dataReport.TableMaster.Columns.Exists("RuntimeAccount") Then
                dataReport.TableMaster.Columns.Add("RuntimeAccount", DataTypeEnum.tString)
            End If
            If Not dataReport.TableMaster.Columns.Exists("RuntimeAccountContactName") Then
                dataReport.TableMaster.Columns.Add("RuntimeAccountContactName", DataTypeEnum.tString)
            End If
            If Not dataReport.TableMaster.Columns.Exists("RuntimeCompanySite_CountryPLZCity") Then
                dataReport.TableMaster.Columns.Add("RuntimeCompanySite_CountryPLZCity", DataTypeEnum.tString)
            End If
            If Not dataReport.TableMaster.Columns.Exists("RuntimeCompanyLine") Then
                dataReport.TableMaster.Columns.Add("RuntimeCompanyLine", DataTypeEnum.tString)
            End If
            If Not dataReport.TableMaster.Columns.Exists("RuntimeCityAndDate") Then
                dataReport.TableMaster.Columns.Add("RuntimeCityAndDate", DataTypeEnum.tString)
            End If


            Dim DocumentTypeSourceString As String
            If dataReport.TableDetail.RowCount > 0 Then

                ' The report GUID picks the column prefix for the detail lookups: the debtor
                ' account statement reads SalesDocument_ columns and the other listed report reads
                ' PurchaseDocument_ columns.
                If String.Equals(dataReport.ReportEngine.ReportGUID, Constants.Finance.Reports.DebtorAccountStatement.Guid, StringComparison.InvariantCultureIgnoreCase) Then
                    DocumentTypeSourceString = "SalesDocument_"
                ElseIf dataReport.ReportEngine.ReportGUID = "bbd0e36b-2d09-470c-bbda-b8b1ad867736" Then
                    DocumentTypeSourceString = "PurchaseDocument_"
                End If
                ' The addressee text is taken from the first detail row only; later rows are not
                ' consulted.
                Dim AccountText As String = CStr(dataReport.TableDetail.GetValue(0, DocumentTypeSourceString & "AddressDocumentTo"))


                If dataReport.TableMaster.RowCount > 0 Then
                    ' Ermittlung der Land-Plz-Städte-Zuordnung '
                    Dim companySiteCountry As String = dataReport.ReportEngine.GetItemTextShort(CType(dataReport.TableMaster.GetValue(0, "CompanySite_Country_Dimension_ID"), Long))
                    Dim companySitePLZ As String = CStr(dataReport.TableMaster.GetValue(0, "CompanySite_PostalCode"))
                    Dim companySiteCity As String = CStr(dataReport.TableMaster.GetValue(0, "CompanySite_City"))
                    ' Example: country short text DE, postcode 12345 and city Berlin give
                    ' "DE-12345 Berlin".
                    dataReport.TableMaster.SetValue(0, "RuntimeCompanySite_CountryPLZCity", companySiteCountry & "-" & companySitePLZ & " " & companySiteCity)

                    ' Writes the city, then the first detail row's document date, formatted as
                    ' day, full month name and year in the report's language culture.
                    dataReport.TableMaster.SetValue(0, "RuntimeCityAndDate", CType(dataReport.TableMaster.GetValue(0, "CompanySite_City"), String) & ", " & CType(dataReport.TableDetail.GetValue(0, DocumentTypeSourceString & "Date"), Date).ToString("dd. MMMM yyyy", dataReport.ReportEngine.GetLanguageCulture()))
                    dataReport.TableMaster.SetValue(0, "RuntimeAccount", AccountText)

                    Dim sClientSiteLine As String = ""
                    ' Builds "name, street, postcode city" and adds each separator only when the
                    ' part after it is non-empty; VB treats Nothing as an empty string in the >
                    ' comparison. Example: name Acme, empty street, postcode 12345 and city Berlin
                    ' give "Acme, 12345 Berlin".
                    sClientSiteLine = CType(dataReport.TableMaster.GetValue(0, "CompanySite_LastName"), String)
                    sClientSiteLine += CStr(IIf(CType(dataReport.TableMaster.GetValue(0, "CompanySite_Street"), String) > "", ", ", "")) + CType(dataReport.TableMaster.GetValue(0, "CompanySite_Street"), String)
                    ' The comma before the postcode is also added when only the city is present,
                    ' so the city still follows a separator.
                    sClientSiteLine += CStr(IIf(CType(dataReport.TableMaster.GetValue(0, "CompanySite_PostalCode"), String) > "" OrElse CType(dataReport.TableMaster.GetValue(0, "CompanySite_City"), String) > "", ", ", "")) + CType(dataReport.TableMaster.GetValue(0, "CompanySite_PostalCode"), String)
                    sClientSiteLine += CStr(IIf(CType(dataReport.TableMaster.GetValue(0, "CompanySite_City"), String) > "", " ", "")) + CType(dataReport.TableMaster.GetValue(0, "CompanySite_City"), String)
                    dataReport.TableMaster.SetValue(0, "RuntimeCompanyLine", sClientSiteLine)

                End If

            End If
        End Sub
    End Class
End Namespace
