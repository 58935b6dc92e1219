Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Database

Namespace Attributes
''' <summary>
''' Base class for AttributeValue and AttributeValueRange (value-Criteria)
''' CAUTION
''' If you make changes to the value control (An Modulevalue or the AnalyticsQueryColumnCriteria-Control) 
''' then please check the RuntimeValue-Control ‘ValueControl.vb’ on the next/fwd-branch/version and make the same changes there!!!
''' </summary>
''' <remarks></remarks>
Public Class AttributeValueBase
		Inherits BusinessSuiteBase

		Private m_Name As String = ""
		Public Overridable Sub Init(ByVal Name As String, ByVal DataType As BusinessProperty.BusinessPropertyDataTypeEnum, ByVal BO_ID As Long)
				m_Name = Name
				' A composite item is edited as a plain item, narrowed by the browse GUID and the
				' dimension filter below.
				If DataType = BusinessProperty.BusinessPropertyDataTypeEnum.CompositeItem Then
						Properties.Add("Runtime_Value", BusinessProperty.BusinessPropertyDataTypeEnum.tID, True)
				Else
						Properties.Add("Runtime_Value", DataType, True)
				End If
				If (DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tID) Then
						'Use the BO-Property to determine the External-Item class, which is used to present the value-selection:
						Properties("Runtime_Value").BrowseGUID = Portal.GetItemGUIDbyID(BO_ID)
				ElseIf DataType = BusinessProperty.BusinessPropertyDataTypeEnum.CompositeItem Then
						'for composite item properties, all you need apart from the browse-guid itself (we're browsing people, so People Class GUID):
						Properties("Runtime_Value").BrowseGUID = "a7afc62b-fb05-4091-bbcc-63167e72f73b"
						'Then you can filter the returned properties to a certain BO, by setting the dimension 1 to the BO-ID:
						Properties("Runtime_Value").UserValidationRuleSQL = "Dimension_Custom1_Item_ID = " & BO_ID
				End If
		End Sub
		Protected Overrides Sub OnLayout()
				MyBase.OnLayout()
				Host.CurrentCaption = GetCaptionByKey(m_Name)
		End Sub
		Protected Overrides Sub OnEnterEditmode()
				MyBase.OnEnterEditmode()
				' If Init has not run, edit mode still needs Runtime_Value, so it falls back to
				' the Item type.
				If Not Properties.Exists("Runtime_Value") Then Properties.Add("Runtime_Value", BusinessProperty.BusinessPropertyDataTypeEnum.tID, True)
		End Sub

		''' <summary>
		''' Appends two UPDATE statements to DBS so they run in the same script as the row save.
		''' Numeric columns are filled only for plain attributes of datatype 2 or 3. Item columns
		''' are filled only for attributes with a characteristic or business object. The two filters
		''' exclude each other, so a row never gets both.
		''' </summary>
		Protected Sub AdjustValues(ByVal DBS As DBScript, ByVal TableName As String, ByVal PropPrefix As String)
				'Set Number values:
				Dim SQL As String = "UPDATE " & TableName & " SET "
				' A NULL value becomes '0', so Value_Decimal holds 0 rather than NULL; '12.5'
				' becomes 12.5.
				SQL &= PropPrefix & "Value_Decimal = CAST(COALESCE(" & PropPrefix & "Value,'0') AS FLOAT) "
				' Value2_Decimal is only written where a Value2 property exists, as on the range
				' table.
				If Properties.Exists(PropPrefix & "Value2_Decimal") Then
						SQL &= ", " & PropPrefix & "Value2_Decimal = CAST(COALESCE(" & PropPrefix & "Value2,'0') AS FLOAT) "
				End If
				SQL &= " FROM terpAttributes INNER JOIN " & TableName & " ON " & PropPrefix & "Attribute_ID=Attribute_ID "
				SQL &= " WHERE COALESCE(Attribute_Characteristic_ID, Attribute_BusinessObject_ID) IS NULL "
				SQL &= " AND Attribute_Datatype IN (2,3)" 'Integer / Double ('real values')
				' With ID 0 the row is inserted in this same script, so its ID is only known
				' through the resolver. That is why callers must add these updates after
				' MyBase.OnSaveInternal.
				If ID = 0 Then
						'Newly created objects do not have an ID yet...
						SQL &= " AND " & PropPrefix & "ID=" & ResolveID.GetResolverString(DBS, GUID)
				Else
						SQL &= " AND " & PropPrefix & "ID=" & ID
				End If
				DBS.AddSQL(SQL)

				'Item properties (enumerations, characteristic, templates)
				SQL = "UPDATE " & TableName & " SET "
				' An empty or NULL value clears Value_Item_ID; any other text is stored there
				' unchanged as the item reference.
				SQL &= PropPrefix & "Value_Item_ID = CASE WHEN (" & PropPrefix & "Value IS NULL OR " & PropPrefix & "Value = '') THEN NULL ELSE " & PropPrefix & "Value END "
				SQL &= " FROM terpAttributes INNER JOIN " & TableName & " ON " & PropPrefix & "Attribute_ID=Attribute_ID "
				SQL &= " WHERE COALESCE(Attribute_Characteristic_ID, Attribute_BusinessObject_ID) IS NOT NULL "
				If ID = 0 Then
						'Newly created objects do not have an ID yet...
						SQL &= " AND " & PropPrefix & "ID=" & ResolveID.GetResolverString(DBS, GUID)
				Else
						SQL &= " AND " & PropPrefix & "ID=" & ID
				End If
				DBS.AddSQL(SQL)

		End Sub
End Class
''' <summary>
''' Discrete value-Criteria
''' CAUTION
''' If you make changes to the AttributeValue-control, 
''' then please check the RuntimeValue-Control ‘ValueControl.vb’ on the next/fwd-branch/version and make the same changes there if applicable!!!
''' </summary>
Public Class AttributeValue
		Inherits AttributeValueBase

		Protected Overrides Sub OnOpen()
				MyBase.OnOpen()
				Dim T As OblaTec.BW2Browser.Tools.Table
				Dim Item_BO_ID As Long
				Dim DataType As BusinessProperty.BusinessPropertyDataTypeEnum
				' Column 0 is the business object ID, falling back to the characteristic. Column 1
				' is the caption in the current language, and column 2 is the datatype.
				T = GetTable("SELECT COALESCE(Attribute_BusinessObject_ID, Attribute_Characteristic_ID) AS Attribute_BO_ID, Caption_Caption[{CurrentLanguage}], Attribute_Datatype FROM terpAttributes INNER JOIN terpCaptions ON Attribute_ID = Caption_ID WHERE Attribute_ID=" & CStr(Properties("AttributeValue_Attribute_ID").Value))
				Item_BO_ID = T.GetValue(0, 0)
				DataType = T.GetValue(0, 2)
				Init(T.GetValue(0, 1), DataType, Item_BO_ID)
				' Init creates Runtime_Value, so the stored value can only be copied after it
				' runs.
				Properties("Runtime_Value").Value = Properties("AttributeValue_Value").Value
		End Sub

		Protected Overrides Sub OnPropertyChanged(ByVal sender As BusinessProperty, ByVal OldValue As Object)
				MyBase.OnPropertyChanged(sender, OldValue)
				Select Case sender.Name
						Case "Runtime_Value"
								' Runtime_Value is only the edit surface; the stored column is
								' kept in step on every change.
								Properties("AttributeValue_Value").Value = sender.Value
				End Select
		End Sub

		Protected Overrides Sub OnBeforeSave(ByRef Cancel As Boolean)
				MyBase.OnBeforeSave(Cancel)
				' A given item may carry only one row per attribute. This check runs only for new
				' rows and throws instead of setting Cancel.
				If ID = 0 AndAlso Not SuppressSubRequests Then
						If CInt(GetSQLValue("SELECT Count(*) FROM terpAttributesValues WHERE AttributeValue_Attribute_ID = " & CLng(Properties("AttributeValue_Attribute_ID").Value) & " AND AttributeValue_Item_ID = " & CLng(Properties("AttributeValue_Item_ID").Value))) > 0 Then
								Throw New MultipleAttributeValueException("CanNotCreateMultipleAttributeValues")
						End If
				End If
		End Sub
		Protected Overrides Sub OnSaveInternal(ByVal dbs As DBScript, ByVal propertyResolver As Collections.Hashtable)
				MyBase.OnSaveInternal(dbs, propertyResolver)
				' Must follow the base save, because AdjustValues relies on the ID or resolver
				' that the base save sets up.
				AdjustValues(dbs, "terpAttributesValues", "AttributeValue_")
		End Sub

End Class
''' <summary>
''' Range Value-Criteria which might cover multiple values in one line
''' CAUTION
''' If you make changes to the AttributeValueRange-control, 
''' then please check the RuntimeValue-Control ‘ValueControl.vb’ on the next/fwd-branch/version and make the same changes there if applicable!!!
''' </summary>
Public Class AttributeValueRange
		Inherits AttributeValueBase

		Public Overrides Sub Init(ByVal Name As String, ByVal DataType As BusinessProperty.BusinessPropertyDataTypeEnum, ByVal BO_ID As Long)
				MyBase.Init(Name, DataType, BO_ID)
				' MyBase.Init must run first, since the second value copies the type, browse GUID
				' and validation SQL from Runtime_Value.
				Properties.Add("Runtime_Value2", Properties("Runtime_Value").DataType, True)
				Properties("Runtime_Value2").BrowseGUID = Properties("Runtime_Value").BrowseGUID
				'this only works if the load sequence sets this after AttributeValueRange_Attribute_ID and DataType 
				'and AttributeValueRange_Attribute_ValidationRuleToken (the validation rule is a dim'd dereference 
				'to the attribute so only this way can the operator or translation not influence the value 
				'which needs to be aligned to the attribute only):
				Properties("Runtime_Value2").UserValidationRuleSQL = Properties("Runtime_Value").UserValidationRuleSQL
		End Sub
		Protected Overrides Sub OnOpen()
				MyBase.OnOpen()
				Dim T As OblaTec.BW2Browser.Tools.Table
				Dim Item_BO_ID As Long
				Dim DataType As BusinessProperty.BusinessPropertyDataTypeEnum
				T = GetTable("SELECT COALESCE(Attribute_BusinessObject_ID, Attribute_Characteristic_ID) AS Attirbute_BO_ID, Caption_Caption[{CurrentLanguage}], Attribute_Datatype FROM terpAttributes INNER JOIN terpCaptions ON Attribute_ID = Caption_ID WHERE Attribute_ID=" & CStr(Properties("AttributeValueRange_Attribute_ID").Value))
				Item_BO_ID = T.GetValue(0, 0)
				DataType = T.GetValue(0, 2)
				Init(T.GetValue(0, 1), DataType, Item_BO_ID)
				Properties("Runtime_Value").Value = Properties("AttributeValueRange_Value").Value
				Properties("Runtime_Value2").Value = Properties("AttributeValueRange_Value2").Value
		End Sub

		Protected Overrides Sub OnLayout()
				MyBase.OnLayout()
				' Ranges are not offered for item attributes, so the second value and the operator
				' are locked for those types.
				ValidateSyncUIState(Properties("AttributeValueRange_Operator_Dimension_ID").Value)
				Select Case Properties("Runtime_Value").DataType
						Case BusinessProperty.BusinessPropertyDataTypeEnum.tID, BusinessProperty.BusinessPropertyDataTypeEnum.CompositeItem
								Properties("Runtime_Value2").ReadOnly = True
								Properties("AttributeValueRange_Operator_Dimension_ID").ReadOnly = True
				End Select
		End Sub
		Protected Overrides Sub OnEnterEditmode()
				MyBase.OnEnterEditmode()
				If Not Properties.Exists("Runtime_Value2") Then Properties.Add("Runtime_Value2", BusinessProperty.BusinessPropertyDataTypeEnum.tID, True)
		End Sub

		Protected Overrides Sub OnPropertyChanged(ByVal sender As BusinessProperty, ByVal OldValue As Object)
				MyBase.OnPropertyChanged(sender, OldValue)
				Select Case sender.Name
						Case "Runtime_Value"
								Properties("AttributeValueRange_Value").Value = sender.Value
						Case "Runtime_Value2"
								Properties("AttributeValueRange_Value2").Value = sender.Value
				End Select
		End Sub

		Protected Overrides Sub OnSyncUIState(ByVal reason As BusinessProperty)
				MyBase.OnSyncUIState(reason)
				' The reason may be Nothing; only an operator change re-applies the enabling
				' rules.
				If reason IsNot Nothing AndAlso reason.Name = "AttributeValueRange_Operator_Dimension_ID" Then ValidateSyncUIState(reason.Value)
		End Sub
		Protected Overrides Sub OnBeforeSave(ByRef Cancel As Boolean)
				MyBase.OnBeforeSave(Cancel)
				If ID = 0 AndAlso Not SuppressSubRequests Then
						' Same rule as for discrete values: one range row per attribute and item.
						If CInt(GetSQLValue("SELECT Count(*) FROM terpAttributesValuesRanges WHERE AttributeValueRange_Attribute_ID = " & CLng(Properties("AttributeValueRange_Attribute_ID").Value) & " AND AttributeValueRange_Item_ID = " & CLng(Properties("AttributeValueRange_Item_ID").Value))) > 0 Then
								Throw New MultipleCriteriaValuesException("CanNotCreateMultipleCriteriaValues")
						End If
				End If
		End Sub
		Protected Overrides Sub OnSaveInternal(ByVal dbs As DBScript, ByVal propertyResolver As Collections.Hashtable)
				MyBase.OnSaveInternal(dbs, propertyResolver)
				AdjustValues(dbs, "terpAttributesValuesRanges", "AttributeValueRange_")
		End Sub

		''' <summary>
		''' FromTo enables both bounds; To and Smaller enable only the upper bound. Every other
		''' operator, including an unset 0, enables only the first value.
		''' </summary>
		Private Sub ValidateSyncUIState(ByVal OperatorID As Long)
				Select Case OperatorID
						Case [Operator].ID.FromTo
								Properties("Runtime_Value").FindControl.Enabled = True
								Properties("Runtime_Value2").FindControl.Enabled = True
						Case [Operator].ID.To, [Operator].ID.Smaller
								Properties("Runtime_Value").FindControl.Enabled = False
								Properties("Runtime_Value2").FindControl.Enabled = True
						Case Else
								Properties("Runtime_Value").FindControl.Enabled = True
								Properties("Runtime_Value2").FindControl.Enabled = False
				End Select
		End Sub

		Public Class [Operator]
				Public Class GUID
						Public Const FromTo = "98f6faa1-884f-4164-9022-84ddee210d4a"
						Public Const [To] = "c41dfa69-e6db-4ff4-b237-f47bcbd60677"
						Public Const Value = "4dc93e93-fcad-41f3-9e72-e8bb85bba9f2"
						Public Const [Bigger] = "ae36213f-dadd-4a59-8099-47f9ebde90e5"
						Public Const Smaller = "995e6569-e5b6-4a65-86a1-4c5402e7ede5"
				End Class
				''' <summary>
				''' Each field whose name matches a String constant in the GUID class gets the
				''' portal item ID for that GUID. A field with no matching constant stays 0, so
				''' field and constant names must match exactly.
				''' </summary>
				Public Class ID_Class
						Public ReadOnly FromTo As Long
						Public ReadOnly [To] As Long
						Public ReadOnly Value As Long
						Public ReadOnly Bigger As Long
						Public ReadOnly Smaller As Long
						Friend Sub New(p As Portal, t As Type)
								Dim CI As System.Reflection.FieldInfo
								For Each CI In t.GetFields
										If CI.FieldType Is GetType(String) Then
												Dim c As System.Reflection.FieldInfo
												c = Me.GetType.GetField(CI.Name)
												If Not c Is Nothing Then
														c.SetValue(Me, p.GetItemIDbyGUID(CStr(CI.GetValue(Nothing))))
												End If
										End If
								Next
						End Sub
				End Class
				Public Shared ReadOnly Property ID As ID_Class
						<System.Diagnostics.DebuggerStepThrough()> _
						Get
								' Created once on first access from the current portal and then
								' reused for every later call.
								If m_ID Is Nothing Then m_ID = New ID_Class(Portal.CurrentInstance, GetType(GUID))
								Return m_ID
						End Get
				End Property
				Private Shared m_ID As ID_Class
		End Class
End Class
End Namespace
