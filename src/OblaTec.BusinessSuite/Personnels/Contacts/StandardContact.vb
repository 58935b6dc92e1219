' Looks up the id of a caption row whose five caption columns match a given name. The lookup is
' limited to captions of one business object, found by a fixed GUID, and the result is zero when
' nothing matches.
Imports OblaTec.BW2Browser.Bases
Imports OblaTec.BW2Browser.Reporting.StandardReports
Imports OblaTec.BusinessSuite.Background
Imports OblaTec.BW2Browser.Requests
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Global

Namespace Personnels.Contacts
	Public Class StandardContact

		Inherits ContactBase

#Region " Constructors "
		''' <summary>
		''' Default constructor
		''' </summary>
		''' <remarks></remarks>
		Public Sub New()
			MyBase.New()
		End Sub
#End Region

#Region " Public methods "


		''' <summary>
		''' Return Country CaptionId in InitialPortalLanguage 
		''' </summary>
		''' <param name="countryName"></param>
		''' <returns></returns>
		''' <remarks></remarks>
		Public Shared Function GetCountryIdByName(countryName As String) As Int64
			' Zero is returned for a null or empty name and for a name that matches no caption.
			Dim answ As Int64 = 0
			If Not String.IsNullOrEmpty(countryName) Then
				countryName = CDBStr(countryName)
				' CDBStr turns the name into the SQL value used in each LIKE, so wildcard
				' characters in the name still act as patterns. With no ORDER BY, the id comes
				' from whichever matching row the database returns first.
				Dim dt As BW2Browser.Tools.Table = Portal.CurrentInstance.GetTable($"SELECT Caption_ID FROM terpCaptions where Caption_BOID = {Portal.CurrentInstance.GetItemIDbyGUID("549d7654-12aa-4cf0-8092-617f004ae4f2")} AND (Caption_Caption01 LIKE {countryName} OR Caption_Caption02 LIKE {countryName} OR Caption_Caption03 LIKE {countryName} OR Caption_Caption04 LIKE {countryName} OR Caption_Caption05 LIKE {countryName})")
				If dt.RowCount > 0 Then
					answ = CLng(dt.GetValue(0, "Caption_ID"))
				End If
			End If
			Return answ
		End Function


#End Region

	End Class

End Namespace
