Imports OblaTec.BW2Browser

Namespace ImportExport.FromExcel
    Public Class ImportPostalCodes
        Inherits ImportBase

        ''' <summary>
        ''' Lookup_ExternalKey serves as UpdateColumnName and is also one of the columns required in
        ''' OnCheckColumnsAvailable.
        ''' </summary>
        Public Sub New(BItem As BusinessObjects.BusinessItem, BOGUID As String, Optional AdditionalProperties As Hashtable = Nothing)
            MyBase.New(BItem, BOGUID, "", AdditionalProperties)
            Me.ImportName = "ImportPostalCodes"
            Me.UpdateColumnName = "Lookup_ExternalKey"
        End Sub

        Protected Overrides Sub OnCheckColumnsAvailable(ByRef Message As String)
            MyBase.OnCheckColumnsAvailable(Message)
            CheckColumnAvailable("Lookup_Key", Message)
            CheckColumnAvailable("Lookup_Value", Message)
            CheckColumnAvailable("Lookup_Value2", Message)
            CheckColumnAvailable("Lookup_ExternalKey", Message)
        End Sub

        ''' <summary>
        ''' Only Lookup_Filter_Dimension_ID is handled here. The cell text is treated as a dimension
        ''' code and resolved through the property's browse, and a result of 0 throws. For the code
        ''' NORTH, the message is Value 'NORTH' not found, a fixed English text rather than a
        ''' caption. Other properties keep the default assignment.
        ''' </summary>
        Protected Overrides Sub OnSetProperty(ToBItem As BusinessObjects.BusinessItem, Prop As Infos.PropertyInfo, Value As String, ByRef Cancel As Boolean)
            Select Case Prop.Name
                Case "Lookup_Filter_Dimension_ID"
                    Cancel = True
                    Dim myValueID As Long = FindID(Prop.BrowseGUID, Value, "[{Dimension_Code}]")
                    If (myValueID <> 0) Then
                        ToBItem.Properties("Lookup_Filter_Dimension_ID").ManagedValue = myValueID
                    Else
                        Throw New Exception(Replace("Value '[{Dimension_Code}]' not found", "[{Dimension_Code}]", Value, 1, -1, CompareMethod.Text))
                    End If
            End Select
        End Sub

    End Class
End Namespace
