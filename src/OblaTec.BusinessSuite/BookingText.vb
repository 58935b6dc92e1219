' Blocks saving a booking text when the finance text service reports that the same caption and
' dimension pair already exists. It does this by throwing a cancellation before the base save hook
' runs.
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser
Imports Nortavex.Connectivity.Exchange

Public Class BookingText
    Inherits BusinessSuiteBase

    Protected Overrides Sub OnBeforeSave(ByRef Cancel As Boolean)
        If IsBookingTextInDB() = True Then
            Throw New BW2Browser.BusinessObjects.BW2CancelledException("BookingTextCombinationAlreadyInDB", Nothing)
        End If

        MyBase.OnBeforeSave(Cancel)
    End Sub

    Private Function IsBookingTextInDB() As Boolean
        Dim ServiceFactory = Nortavex.ContainerFactory.GetItem(Of Nortavex.Business.Finance.IFinancialDocumentTextService)(Nothing)
        ' The first user language is padded to two digits to pick the caption property that is
        ' checked, so language 3 reads Caption_Caption03.
        Dim LanguageID As String = Format(Portal.User.Languages(0), "00")

        Dim Caption As String = Properties("Caption_Caption" & LanguageID).ValueAsString
        Dim DimensionID1 As Int64 = Properties("Dimension_Custom2_Item_ID").ValueAsInt64
        Dim DimensionID2 As Int64 = Properties("Dimension_Custom1_Item_ID").ValueAsInt64

        ' Custom2 is passed as the first dimension and Custom1 as the second.
        Return ServiceFactory.TextExists(Caption, DimensionID1, DimensionID2)
    End Function

End Class
