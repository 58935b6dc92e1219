' Narrows the base-data preview to the administration category. A row stays only when its category
' column reads BaseDataAdmin and its active column is true. Unlike the development preview, the
' type column is not tested.
Namespace Administration

    Public Class AdministrationBaseDataPreview

        Inherits DevelopmentBaseDataPreview

        Protected Overrides Function GetColumnsToCheck(tb As OblaTec.BW2Browser.Tools.Table) As System.Collections.Hashtable

            Dim ret As New Hashtable
            For i As Integer = 0 To tb.Columns.Count - 1

                Dim col As OblaTec.BW2Browser.Tools.Column = tb.Columns.Column(i)

                If col.TranslateFormat <> "" AndAlso InStr(col.TranslateFormat, "Stream_Stream0_Category", CompareMethod.Text) > 0 Then

                    ' The commas at both ends let IsRowToHide match whole list entries only.
                    ret(col.Index) = ",BaseDataAdmin,"

                ElseIf col.TranslateFormat <> "" AndAlso InStr(col.TranslateFormat, "Stream_Active", CompareMethod.Text) > 0 Then

                    ret(col.Index) = False

                End If

            Next

            Return ret

        End Function

    End Class

End Namespace
