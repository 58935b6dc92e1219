' Computes a day count for each absence service row from its reported quantity and marks
' quantities that cannot be converted for the printed report. DataAbsenceReport asks an
' IEmployeeAbsenceTimeConverter for each row's days. When the result equals Nothing, it stores the
' service type's medium text in CustomData with the marker "Product_ServiceType_Dimension_ID".
' AbsenceReport then shows a group quantity in ColorFaultyData when that group's service type text
' is found there with the marker, and it colours non-positive detail quantities the same way.
Imports OblaTec.BW2Global
Imports OblaTec.BW2Browser.Tools
Imports Nortavex.Business
Imports Nortavex.Business.Common

Namespace Reports.ActiveReport.Reports.Personnels

    Public Class AbsenceReport
        Inherits ReportBase

        Public Sub New(ByVal R As ReportEngine)
            MyBase.New(R)

        End Sub

        Protected Overrides Sub OnFormat(Section As ARSections.ARSection)
            MyBase.OnFormat(Section)

            Select Case Section.Name
                Case "Detail"

                    ' A quantity of zero or less is shown in ColorFaultyData; anything greater is
                    ' shown in black.
                    If CType(Section.Controls("Detail_Quantity").Value, Decimal) <= 0 Then
                        Section.Controls("Detail_Quantity").ForeColor = Me.ReportEngine.ColorFaultyData
                    Else
                        Section.Controls("Detail_Quantity").ForeColor = Color.Black
                    End If
                Case "GroupHeader2"
                    Dim STDimID As String
                    ' The control value is matched against the service type texts that
                    ' DataAbsenceReport adds as keys. Only a key whose value is the marker string
                    ' flags the group, and an empty value leaves the colour untouched.
                    STDimID = Section.Controls("GroupHeader2_ProdServiceTypeDimID").Value
                    If STDimID <> "" Then
                        If Me.ReportEngine.CustomData.ContainsKey(STDimID) = True AndAlso CType(Me.ReportEngine.CustomData.Item(STDimID), String) = "Product_ServiceType_Dimension_ID" Then
                            Section.Controls("GroupHeader2_Quantity").ForeColor = Me.ReportEngine.ColorFaultyData
                        Else
                            Section.Controls("GroupHeader2_Quantity").ForeColor = Color.Black
                        End If
                    End If
                Case Else

            End Select

        End Sub

    End Class

    Public Class DataAbsenceReport
        Inherits DataBinder

        Protected Overrides Sub OnAfterGetData()

            If TableDetail.RowCount <> 0 Then
                Dim Personnel_ID = CType(Me.ReportEngine.SubReportProperties.SubQueryPropValue, Long)
                Dim RestList = Me.ReportEngine.SubReportProperties.Restrictions

                Dim DateFrom As DateTime
                Dim DateUntil As DateTime
                If RestList IsNot Nothing AndAlso RestList.Count > 0 Then

                    If RestList.ContainsKey("DateFrom") Then DateFrom = CType(RestList("DateFrom"), DateTime)
                    If RestList.ContainsKey("DateUntil") Then DateUntil = CType(RestList("DateUntil"), DateTime)
                End If


                ' A missing restriction leaves the default Date, which equals Nothing, so the
                ' range falls back to January 1 through December 31 of the current year.
                If DateFrom = Nothing Then DateFrom = New Date(Date.Now.Year, 1, 1)
                If DateUntil = Nothing Then DateUntil = New Date(Date.Now.Year, 12, 31)


                Dim converter As IEmployeeAbsenceTimeConverter = Nortavex.ContainerFactory.GetItem(Of Nortavex.Business.Common.IEmployeeAbsenceTimeConverter)(Nothing)
                ' The end date passed to the converter is the day after DateUntil.
                converter.Init(Personnel_ID, DateFrom.Date, DateUntil.Date.AddDays(1))

                For i As Integer = 0 To TableDetail.RowCount - 1
                    Dim timestamp = CType(TableDetail.GetValue(i, "Service_DateStart"), Date)
                    Dim reportedQuantity = CType(TableDetail.GetValue(i, "Service_Quantity"), Decimal)
                    Dim quantityDays = converter.GetReportedDays(timestamp, reportedQuantity)
                    ' A row whose result equals Nothing gets 0 days, and its service type name is
                    ' recorded in CustomData only once, because of the ContainsKey check.
                    If quantityDays = Nothing Then
                        quantityDays = New Decimal
                        Dim name As String = Me.ReportEngine.GetItemTextMedium(CType(TableDetail.GetValue(i, "Product_ServiceType_Dimension_ID"), Long))
                        'Service_Quantity
                        If Me.m_RE.CustomData.ContainsKey(name) = False Then
                            Me.m_RE.CustomData.Add(name, "Product_ServiceType_Dimension_ID")
                        End If
                    End If
                    TableDetail.SetValue(i, "Service_QuantityDays", quantityDays)
                Next
            End If

        End Sub

    End Class

End Namespace
