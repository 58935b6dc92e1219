' Command set up either from a business item with optional replacements or from a URL state
' string; it exports that state, rewrites redirect URLs and runs actions by ID.
Imports System.Collections
Imports OblaTec.BW2Browser.BusinessObjects

Public Interface IExternalInputActionCommand
    Sub Initialize(ByVal biItem As BusinessItem, Optional ByVal replacements As IDictionary = Nothing)
    Sub Initialize(ByVal urlState As String)
    Function GetUrlState() As String
    Function GetRedirectUrl(ByVal redirectUrl As String) As String
    Sub ExecuteAction(ByVal actionId As Long)
End Interface
