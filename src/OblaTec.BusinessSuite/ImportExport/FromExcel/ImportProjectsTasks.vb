Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.DBStructure
Imports OblaTec.BW2Browser.Portal
Imports OblaTec.BW2Browser.SystemSolution

Namespace ImportExport.FromExcel
    Public Class ImportProjectsTasks
        Inherits ImportBase

        Public Sub New(BItem As BusinessItem, BOGUID As String, Optional AdditionalProperties As Hashtable = Nothing)
            MyBase.New(BItem, BOGUID, "", AdditionalProperties)
            Me.ImportName = "ImportProjectsTasks"
        End Sub

        Protected Overrides Sub OnCheckColumnsAvailable(ByRef Message As String)
            MyBase.OnCheckColumnsAvailable(Message)
            CheckColumnAvailable("ProjectTask_Name", Message)
            CheckColumnAvailable("ProjectTask_StartDate", Message)
            CheckColumnAvailable("ProjectTask_Project_ID", Message)
        End Sub

        Protected Overrides Sub OnImportItem(DBS As Database.DBScript, BItem As BusinessItem)
            MyBase.OnImportItem(DBS, BItem)
            ' SetProjectTaskParentRelation is called for every row, new or existing, after the
            ' activation flag is handled, and it throws when the project cannot be resolved.
            If BItem.Id = 0 Then
                'Ensure that activation trigger doesn't hinder 
                'import of data created in other environments
                BItem.Properties("ProjectTask_ImportRequiresActivation").ManagedValue = True
            End If
            'Excel Import of ProjectTasks with incomplete Parent-ChildRelation
            SetProjectTaskParentRelation(BItem)
        End Sub

        ''' <summary>
        ''' Account numbers are resolved to IDs, and a FindID result of 0 throws.
        ''' ProjectTask_Project_ID is only cancelled here, so its raw cell text is never assigned;
        ''' SetProjectTaskParentRelation resolves it from OnImportItem instead.
        ''' </summary>
        Protected Overrides Sub OnSetProperty(ToBItem As BusinessItem, Prop As Infos.PropertyInfo, Value As String, ByRef Cancel As Boolean)
            Select Case Prop.Name
                Case "ProjectTask_Account_ID"
                    Cancel = True
                    Dim AccountID As Long = FindID(Prop.BrowseGUID, Value, "[{Account_Number}]")
                    If (AccountID = 0) Then
                        Throw New Exception(Replace(m_BItem.GetCaptionByKey("AccountNotExisting"), "[{AccountNumber}]", Value, 1, -1, CompareMethod.Text))
                    End If
                    ToBItem.Properties("ProjectTask_Account_ID").ManagedValue = AccountID
                Case "ProjectTask_Project_ID"
                    Cancel = True
            End Select
        End Sub


        ''' <summary>
        ''' Resolves a task's project from the raw ProjectTask_Project_ID cell of the current row.
        ''' When that fails, it throws the ExcelIDNotFound caption with [{ColumnName}] set to the
        ''' property name and [{Value}] set to the cell text.
        ''' </summary>
        Private Sub SetProjectTaskParentRelation(BItem As BusinessItem)

            Dim PropProjectTaskCode As BusinessProperty = BItem.Properties("ProjectTask_Project_ID")

            Dim Found As Boolean = False
            ' Me.Columns maps the column name to its index on the sheet, and m_ExcelDataRowIndex
            ' is the row currently being imported.
            Dim ValueProjectTaskCode = GetValue(Me.m_ExcelDataRowIndex, Me.Columns("ProjectTask_Project_ID"))

            ' An empty cell leaves Found False, so an empty project cell also throws and the
            ' column is in effect mandatory.
            If ValueProjectTaskCode <> "" Then
                Found = True
                'FindID limited to column ProjectTask_Project_ID
                CType(BItem, BusinessSuiteBase).SetItemByCache(PropProjectTaskCode, ValueProjectTaskCode, "Short", m_FindIDMatchExact)
                If CLng(PropProjectTaskCode.Value) = 0 AndAlso (ValueProjectTaskCode <> "") Then
                    CType(BItem, BusinessSuiteBase).SetItemByCache(PropProjectTaskCode, ValueProjectTaskCode, "Medium", m_FindIDMatchExact)
                    If CLng(PropProjectTaskCode.Value) = 0 AndAlso (ValueProjectTaskCode <> "") Then
                        Found = False
                    End If

                End If

            End If

            If Not Found Then
                Throw New Exception(Replace(Replace(BItem.GetCaptionByKey("ExcelIDNotFound"), "[{ColumnName}]", PropProjectTaskCode.Name, 1, -1, CompareMethod.Text), "[{Value}]", ValueProjectTaskCode, 1, -1, CompareMethod.Text))
            End If


        End Sub
    End Class
End Namespace
