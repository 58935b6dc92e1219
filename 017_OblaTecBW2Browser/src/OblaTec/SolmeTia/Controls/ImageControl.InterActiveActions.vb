Imports OblaTec.BW2Browser
Imports OblaTec.SolmeTia.Infos
Imports OblaTec.SolmeTia.Database
Imports OblaTec.SolmeTia.Forms
Imports OblaTec.SolmeTia.BusinessObjects
Imports OblaTec.SolmeTia.Tools
Imports OblaTec.SolmeTia.Enums


Namespace Global.OblaTec.SolmeTia.Controls

    Partial Public Class ImageControl


#Region "   Interactive actions"


#End Region

    End Class

End Namespace
