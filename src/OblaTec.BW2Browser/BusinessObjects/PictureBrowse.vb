' Lists picture names with their GUIDs from Portal.Images in the TGPics tree grid, and turns a row
' choice into the browse result. The table built after layout is the one the event handler reads,
' so grid events depend on layout having completed. Events from other controls go to the base
' class.
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Global

Namespace BusinessObjects

#Region "Picture Browsing"

    Friend Class PictureBrowse
        Inherits CustomBrowseItem

        Private m_tb As Table

        Sub New()

        End Sub

        Protected Overrides Sub OnLayoutComplete()
            m_tb = New Table

            m_tb.Columns.Add("Picture", DataTypeEnum.tString)
            m_tb.Columns.Add("BusinessSolutionGUID", DataTypeEnum.tUniqueID)

            For Each entry In Portal.Images.GetImageNames
                m_tb.Rows.Add(1)
                ' RowCount - 1 addresses the row just added by Rows.Add(1).
                m_tb.SetValue(m_tb.RowCount - 1, "Picture", entry.Key)
                m_tb.SetValue(m_tb.RowCount - 1, "BusinessSolutionGUID", entry.Value)
            Next

            CType(Host("TGPics"), TreeGrid).InnerTable = m_tb

        End Sub

        Protected Overrides Sub OnControlEvent(sender As Control, e As ControlEventArg)
            Select Case sender.Name
                Case "TGPics"
                    If e.Name = "SelectRow" Then
                        ' Column 0 is "Picture", so Value receives the name, not the GUID.
                        Properties("Value").Value = m_tb.GetValue(m_tb.CurrentRowIndex, 0)
                        Exit Sub
                    ElseIf TypeOf e Is TreeGrid.DoubleClickRow Then
                        Properties("Value").Value = m_tb.GetValue(m_tb.CurrentRowIndex, 0)
                        ' A double-click also sets Button to 1, on top of Value.
                        Properties("Button").Value = 1
                        Exit Sub
                    End If
                ' Other TGPics events match the TGPics case, so they never reach the base handler.
                Case Else
                    MyBase.OnControlEvent(sender, e)
            End Select

        End Sub

    End Class

#End Region


End Namespace
