Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Enums


Namespace Global.OblaTec.BW2Browser.Controls

    Partial Public Class ImageControl


#Region "   Interactive actions"


#End Region

    End Class

End Namespace
