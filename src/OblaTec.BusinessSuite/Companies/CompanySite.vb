' Builds display strings for a company site's address and contact details from its properties,
' with the country shown as the cached short text of its dimension. GetCompanySiteAddress puts the
' address on one line and the contacts on a second line, separated by commas;
' GetCompanySiteAddressVertical puts each part on its own line.
Imports System
Namespace Companies

    Public Class CompanySite

        Inherits BusinessSuiteBase

        Public Function GetCompanySiteAddress() As String
            Dim Street As String = Trim(CStr(Me.Properties("CompanySite_Street").Value))
            Dim Country As String = Me.Portal.Cache.GetItemTextShort(CLng(Me.Properties("CompanySite_Country_Dimension_ID").Value))
            Dim PostalCode As String = Trim(CStr(Me.Properties("CompanySite_PostalCode").Value))
            Dim City As String = Trim(CStr(Me.Properties("CompanySite_City").Value))
            Dim Phone As String = Trim(CStr(Me.Properties("CompanySite_Phone1").Value))
            Dim Fax As String = Trim(CStr(Me.Properties("CompanySite_Fax1").Value))
            Dim HomeP As String = Trim(CStr(Me.Properties("CompanySite_Website1").Value))


            Dim Result As String
            ' For example, with street "Main St 1", country text "XX", postal code "12345", city
            ' "Springfield" and phone "555", the result is "Main St 1, XX-12345 Springfield", a
            ' line break, then "Phone: 555".
            Result = Trim(PostalCode & " " & City)
            ' The country prefix is added only when there is a postal code or city to attach it
            ' to.
            If Country <> "" AndAlso Result <> "" Then Result = Country & "-" & Result
            If Street <> "" Then
                If Result <> "" Then
                    Result = Street & ", " & Result
                Else
                    Result = Street
                End If
            End If
            ' The line break follows the address even when no contact detail comes after it.
            If Result <> "" Then Result += ControlChars.CrLf
            If Phone <> "" Then Result += "Phone: " & Phone
            If Fax <> "" Then
                If Phone <> "" Then Result += ", "
                Result += "Fax: " & Fax
            End If
            If HomeP <> "" Then
                ' Commas are placed only between contact parts that are present, so no part starts
                ' with a separator.
                If Fax <> "" OrElse Phone <> "" Then Result += ", "
                Result += HomeP
            End If

            Return Result
        End Function

        Public Function GetCompanySiteAddressVertical() As String
            Dim Street As String = Trim(CStr(Me.Properties("CompanySite_Street").Value))
            Dim Country As String = Me.Portal.Cache.GetItemTextShort(CLng(Me.Properties("CompanySite_Country_Dimension_ID").Value))
            Dim PostalCode As String = Trim(CStr(Me.Properties("CompanySite_PostalCode").Value))
            Dim City As String = Trim(CStr(Me.Properties("CompanySite_City").Value))
            Dim Phone As String = Trim(CStr(Me.Properties("CompanySite_Phone1").Value))
            Dim Fax As String = Trim(CStr(Me.Properties("CompanySite_Fax1").Value))
            Dim HomeP As String = Trim(CStr(Me.Properties("CompanySite_Website1").Value))
            Dim Result As String
            Result = Trim(PostalCode & " " & City)
            If Country <> "" AndAlso Result <> "" Then Result = Country & "-" & Result
            ' The postal code and city line always ends with a line break, even when it is empty,
            ' so the result is never an empty string, and every following part also ends with its
            ' own line break.
            Result &= ControlChars.CrLf
            If Street <> "" Then
                Result = Street & ControlChars.CrLf & Result
            End If
            If Phone <> "" Then Result += "Phone: " & Phone & ControlChars.CrLf
            If Fax <> "" Then
                Result += "Fax: " & Fax & ControlChars.CrLf
            End If
            If HomeP <> "" Then Result += HomeP & ControlChars.CrLf

            Return Result
        End Function

    End Class
End Namespace
