Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.DBStructure
Imports OblaTec.BW2Browser.Portal
Imports OblaTec.BW2Browser.SystemSolution

Namespace ImportExport.FromExcel
    Public Class ImportActivities
        Inherits ImportBase

        Public Sub New(BItem As BusinessItem, BOGUID As String, Optional AdditionalProperties As Hashtable = Nothing)
            MyBase.New(BItem, BOGUID, "", AdditionalProperties)
            Me.ImportName = "ImportActivities"
        End Sub

        ''' <summary>
        ''' Runs the base column check first, then adds any missing activity column to the same
        ''' Message, which gathers all the findings because it is passed ByRef.
        ''' </summary>
        Protected Overrides Sub OnCheckColumnsAvailable(ByRef Message As String)
            MyBase.OnCheckColumnsAvailable(Message)
            CheckColumnAvailable("Activity_DateStart", Message)
            CheckColumnAvailable("Activity_DateEnd", Message)
            CheckColumnAvailable("Activity_Subject", Message)
            CheckColumnAvailable("Activity_AssignedTo_Personnel_ID", Message)
        End Sub

        ''' <summary>
        ''' The base import of the row runs first; the flag is then set only for items whose Id is
        ''' still 0, so items that already have an Id keep their stored value.
        ''' </summary>
        Protected Overrides Sub OnImportItem(DBS As Database.DBScript, BItem As BusinessItem)
            MyBase.OnImportItem(DBS, BItem)
            If BItem.Id = 0 Then
                'Ensure that activation trigger doesn't hinder 
                'import of data created in other environments
                BItem.Properties("Activity_ImportRequiresActivation").ManagedValue = True
            End If
        End Sub

        ''' <summary>
        ''' Only Activity_Account_ID is handled here. Cancel = True stops the raw cell text from
        ''' being assigned, and the account number is resolved to an ID instead. Every other
        ''' property keeps Cancel unchanged.
        ''' </summary>
        Protected Overrides Sub OnSetProperty(ToBItem As BusinessItem, Prop As Infos.PropertyInfo, Value As String, ByRef Cancel As Boolean)
            Select Case Prop.Name
                Case "Activity_Account_ID"
                    Cancel = True
                    ' FindID looks up the cell text in the browse given by Prop.BrowseGUID, and 0
                    ' means there is no match. For the cell 10023, the error is the
                    ' AccountNotExisting caption with every [{Account_Number}] replaced by 10023,
                    ' matched without regard to case.
                    Dim AccountID As Long = FindID(Prop.BrowseGUID, Value, "[{Account_Number}]")
                    If (AccountID = 0) Then
                        Throw New Exception(Replace(m_BItem.GetCaptionByKey("AccountNotExisting"), "[{Account_Number}]", Value, 1, -1, CompareMethod.Text))
                    End If
                    ToBItem.Properties("Activity_Account_ID").ManagedValue = AccountID
            End Select
        End Sub


    End Class
End Namespace
