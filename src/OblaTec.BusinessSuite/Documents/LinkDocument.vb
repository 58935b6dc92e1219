' Refuses to create this business object: OnCreate throws a security exception without calling the
' base, so no LinkDocument item can be built.
Imports OblaTec.BusinessSuite.Attributes
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Popups
Imports OblaTec.BW2Browser.Tools
Imports Nortavex.Business.Modules
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BusinessSuite.Debtors


Namespace Documents
Public Class LinkDocument
    Inherits DocumentBase

    Protected Overrides Sub OnCreate()
        Throw New BW2Global.BW2SecurityException("BusinessObject is no longer used.")
    End Sub

End Class
End Namespace
