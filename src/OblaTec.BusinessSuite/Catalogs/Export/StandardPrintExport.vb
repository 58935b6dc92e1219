' Standard print export that passes its engine to the PrintExport base and adds no behaviour of
' its own.
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Global
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BusinessSuite.FinancialCore
Imports OblaTec.BW2Browser.Tools
Imports System.Drawing.Imaging
Imports System.Math

Namespace Catalogs.Export
    Public Class StandardPrintExport
        Inherits PrintExport

        Public Sub New(Engine As ExportEngine)
            MyBase.New(Engine)
        End Sub
    End Class
End Namespace
