' Abstract base for service records that report work against a project. On creation it seeds
' currency fields, copies defaults from the parent item, assigns the current user where required,
' and loads a per-project, per-user ProjectInformation snapshot. That snapshot drives which fields
' are read-only, whether an account is required, and who may change status or report for others.
' OnPropertyChanged cascades each edit: price and clearable amount are converted into base and
' company currency, quantities and amounts are recalculated, and the product and price are
' refreshed when project, personnel, date, account or currency change. Before saving, one batch of
' SQL checks permissions and owner status, and the first failure aborts the save with a
' translation key.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Global
Imports Nortavex
Imports Nortavex.Business
Imports Nortavex.Business.Constants
Imports Nortavex.Business.Products.ServicePriceCalculator

Namespace Services
  ''' <summary>
  ''' Subclasses supply the cost-side calculations and SetServicePrice, which applies the result of
  ''' the price calculator.
  ''' </summary>
  Public MustInherit Class ServiceBase
    Inherits BusinessSuiteBase

    ''' <summary>
    ''' Snapshot of the linked project as seen by the current user. It is Nothing when there is no
    ''' project, when the project value is a ResolveID, or when the project row is missing. It is
    ''' reloaded whenever Service_Project_ID changes.
    ''' </summary>
    Protected m_ProjectInfo As ProjectInformation
    ''' <summary>
    ''' Last result of the price calculator, stored by RefreshPrizeAndCost before being handed to
    ''' SetServicePrice.
    ''' </summary>
    Private m_PriceInfo As ServicePriceInfo

    Protected Sub New()
      MyBase.New()

    End Sub

    ''' <summary>
    ''' Also runs at the end of UpdateAmount and after a non-zero Service_CostPrize change, so the
    ''' cost amount follows the quantities.
    ''' </summary>
    Protected MustOverride Sub UpdateCostAmount()
    ''' <summary>
    ''' Runs after UpdateCC whenever the company currency or the input rate changes.
    ''' </summary>
    Protected MustOverride Sub UpdateCostCC()
    ''' <summary>
    ''' Runs after UpdateBC whenever Service_CurrencyRate changes.
    ''' </summary>
    Protected MustOverride Sub UpdateCostBC()

    ''' <summary>
    ''' For an existing service, a change to any of these properties makes OnBeforeSave run the
    ''' owner-status query. New services are always checked.
    ''' </summary>
    Private Shared ReadOnly RestrictedByOwnerStatusProperties As String() = {
      "Service_DateStart",
      "Service_DateEnd",
      "Service_Personnel_ID",
      "Service_Project_ID",
      "Service_ProjectTask_ID",
      "Service_Product_ID",
      "Service_Item_ID",
      "Service_ServiceOrder_Case_ID",
      "Service_Quantity",
      "Service_Billable",
      "Service_Account_ID",
      "Service_Accounted_Quantity",
      "Service_Clearable_Quantity"
    }

    ''' <summary>
    ''' Maps each service property to candidate property names on a parent item. OnCreate passes the
    ''' candidates joined by ";" to TrySetDefaultValue. AssignPropertyDefaultValuesFromParent copies
    ''' them in list order, so the last non-empty candidate that exists on the parent wins. The
    ''' currency entries use the service's own names, so they only match when the parent is itself a
    ''' service.
    ''' </summary>
    Private Shared ReadOnly ParentDefaultValues As New List(Of KeyValuePair(Of String, IEnumerable(Of String))) From {
      New KeyValuePair(Of String, IEnumerable(Of String))("Service_Account_ID", New String() {"Account_ID", "Activity_Account_ID", "Case_Account_ID"}),
      New KeyValuePair(Of String, IEnumerable(Of String))("Service_AccountContact_ID", New String() {"AccountContact_ID", "Activity_AccountContact_ID", "Case_AccountContact_ID"}),
      New KeyValuePair(Of String, IEnumerable(Of String))("Service_Project_ID", New String() {"Project_ID", "ProjectTask_Project_ID", "Activity_Project_ID", "Case_Project_ID"}),
      New KeyValuePair(Of String, IEnumerable(Of String))("Service_ProjectTask_ID", New String() {"ProjectTask_ID", "Activity_ProjectTask_ID", "Case_ProjectTask_ID"}),
      New KeyValuePair(Of String, IEnumerable(Of String))("Service_NoClearableQuantity", New String() {"Case_LaborCostsCovered"}),
      New KeyValuePair(Of String, IEnumerable(Of String))("Service_Currency_ID", New String() {"Service_Currency_ID"}),
      New KeyValuePair(Of String, IEnumerable(Of String))("Service_CC_Currency_ID", New String() {"Service_CC_Currency_ID"}),
      New KeyValuePair(Of String, IEnumerable(Of String))("Service_Input_CurrencyRate", New String() {"Service_Input_CurrencyRate"}),
      New KeyValuePair(Of String, IEnumerable(Of String))("Service_CurrencyRate", New String() {"Service_CurrencyRate"}),
      New KeyValuePair(Of String, IEnumerable(Of String))("Service_CC_CurrencyRate", New String() {"Service_CC_CurrencyRate"})
    }

    ''' <summary>
    ''' Returns 0 without project info. OnBeforeSave rejects that case, and the exchange-rate
    ''' lookups in the price handlers receive it as their company argument.
    ''' </summary>
    Public Overridable ReadOnly Property CompanyID As Int64
      Get
        If m_ProjectInfo IsNot Nothing Then
          Return m_ProjectInfo.CompanyId
        Else
          Return 0
        End If
      End Get
    End Property

    ''' <summary>
    ''' Returns true if the active user is assigned to the
    ''' project and might change the status of the service.
    ''' </summary>
    Public Overridable ReadOnly Property CanChangeServiceStatus As Boolean
      Get
        ' Mirrors ProjectInformation.CanChangeStatus, which is true only for the project's
        ' execution personnel or a user with manager rights. Without a project it is False, so
        ' non-admins cannot save a service that already carries a status, sales document or visa.
        If m_ProjectInfo IsNot Nothing Then
          Return m_ProjectInfo.CanChangeStatus
        Else
          Return False
        End If
      End Get
    End Property

    Public ReadOnly Property CurrencyID As Int64
      Get
        ' Zero means the currency is unknown: UpdateAmount then does nothing, and UpdateBC and
        ' UpdateCC throw.
        Return CType(Properties("Service_Currency_ID").Value, Int64)
      End Get
    End Property

    ''' <summary>
    ''' Returns the project-currencyid if the service is linked to
    ''' a project, 0 otherwise.
    ''' </summary>
    Public ReadOnly Property ProjectCurrencyID As Int64
      Get
        ' This is the project's currency as loaded, which may differ from the service's own
        ' Service_Currency_ID.
        If m_ProjectInfo IsNot Nothing Then
          Return m_ProjectInfo.CurrencyId
        Else
          Return 0
        End If
      End Get
    End Property

    Public ReadOnly Property CompanyCurrencyID As Int64
      Get
        ' The target currency for every "CC" conversion in this class.
        Return CType(Properties("Service_CC_Currency_ID").Value, Int64)
      End Get
    End Property

    Public ReadOnly Property NoClearableQuantity As Boolean
      Get
        ' When true, SetReadOnly locks Service_Clearable_Quantity, and OnBeforeSave refuses a
        ' positive clearable quantity.
        Return Properties("Service_NoClearableQuantity").ValueAsBoolean
      End Get
    End Property

    Protected Overrides Sub OnCreate()
      ' Defaults are applied only to new items. The project snapshot, account rules and read-only
      ' flags are rebuilt for every opened item.
      MyBase.OnCreate()

      ' ID 0 means the service has not been saved yet.
      If Me.ID = 0 Then
        ' Notifications are off while the currency fields are seeded with the base currency and
        ' rates of 1, so the currency and rate handlers do not fire on a half-filled record.
        Properties.SuppressPropertyChanged = True

        Properties("Service_Currency_ID").Value = CurrencyCalculatorFactory.Instance.BaseCurrency.Id
        Properties("Service_CurrencyRate").ManagedValue = 1
        Properties("Service_CC_Currency_ID").Value = CurrencyCalculatorFactory.Instance.BaseCurrency.Id
        Properties("Service_Input_CurrencyRate").Value = 1
        Properties("Service_CC_CurrencyRate").ManagedValue = 1

        ' Notifications are back on before the parent defaults are applied, so these assignments
        ' trigger their normal cascades.
        Properties.SuppressPropertyChanged = False
        For Each parentDefaultValue In ParentDefaultValues
          ' For example, Service_Account_ID receives
          ' "Account_ID;Activity_Account_ID;Case_Account_ID".
          TrySetDefaultValue(String.Join(";", parentDefaultValue.Value), Properties(parentDefaultValue.Key))
        Next
        TrySetDefaultValue("Activity_ID;Case_ID;CaseTask_ID", Properties("Service_Item_ID"))
        ' When the parent is an appointment or a support request, its ID is moved from
        ' Service_Item_ID into the dedicated reference property.
        TryAssignCustomParentProperty(Properties("Service_Item_ID"), Properties("Service_Appointment_Activity_ID"), Nortavex.Business.Constants.Activities.Objects.Appointment.Id)
        TryAssignCustomParentProperty(Properties("Service_Item_ID"), Properties("Service_ServiceOrder_Case_ID"), CustomerServices.Objects.SupportRequest.Id)

      End If

      ' New services of users who lack the role with this fixed identifier and are not admins are
      ' always booked to the current user.
      If ID = 0 AndAlso Not Portal.User.IsInRole("f4ed5b0b-9388-4e7d-afbd-2b31d69b500e") AndAlso Not Portal.User.IsAdmin Then
        Properties("Service_Personnel_ID").Value = Portal.User.ID
      End If

      Properties("Service_Project_ID").UserValidationRuleSQL = ""

      ' save the base currency for later compare in update method
      Properties.Add("Runtime_Base_Currency_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tID).ManagedValue = CurrencyCalculatorFactory.Instance.BaseCurrency.Id
      ' Loaded after the defaults, so a project copied from the parent is already taken into
      ' account.
      m_ProjectInfo = ProjectInformation.Load(Me)

      ' Only new items get the project's account assigned or cleared; existing items keep their
      ' stored account but still get the read-only and required flags.
      CheckAccount(ID = 0)

      If m_ProjectInfo IsNot Nothing Then
        ' Admins may always set the status. Other users need the project's status right.
        Properties("Service_Status_Dimension_ID").ReadOnly = Not Portal.User.IsAdmin AndAlso Not m_ProjectInfo.CanChangeStatus
      Else
        Properties("Service_Status_Dimension_ID").ReadOnly = Not Portal.User.IsAdmin
      End If

      Properties("Service_Personnel_ID").ReadOnly = Not CanReportTimeForOthers()
      ' A user who may not report for others sees someone else's service as fully read-only. For
      ' example, user 7 opening a service of personnel 9 without the role, admin rights or project
      ' rights gets a read-only item.
      [ReadOnly] = [ReadOnly] OrElse (CType(Properties("Service_Personnel_ID").Value, Int64) <> Portal.User.ID AndAlso Not CanReportTimeForOthers())
    End Sub

    ''' <summary>
    ''' When the parent's business object matches customParentBoid, the parent ID goes into the
    ''' custom property. The generic parent property is cleared if it held the same ID, so the
    ''' parent is referenced only once.
    ''' </summary>
    Private Sub TryAssignCustomParentProperty(parentProperty As BusinessProperty, customParentProperty As BusinessProperty, customParentBoid As Long)
      If Parent IsNot Nothing AndAlso Parent.BusinessObject IsNot Nothing AndAlso Parent.BusinessObject.ID = customParentBoid Then
        customParentProperty.Value = Parent.ID
        If parentProperty.ValueAsInt64 = Parent.ID Then
          parentProperty.Value = Nothing
        End If
      End If
    End Sub

    Protected Overrides Sub OnLayout()
      MyBase.OnLayout()

      ' With defaulting True, a new editable service gets a product whenever exactly one product
      ' passes the validation rule.
      If Not [ReadOnly] AndAlso Me.ID = 0 Then
        UpdateProduct(True)
      End If
    End Sub

    Protected Overrides Sub OnPropertyChanged(sender As BusinessProperty, OldValue As Object)
      ' Many cases set other properties, which re-enters this handler; the SuppressSubRequests
      ' exits keep such nested calls from repeating lookups.
      Dim SQL As String = String.Empty
      MyBase.OnPropertyChanged(sender, OldValue)
      Select Case sender.Name
        Case "Service_DateStart"
          Dim oldDatStart As Date = CType(OldValue, Date)
          ' Only the calendar date matters: moving 08:00 to 14:00 on the same day does not
          ' reprice, but moving to the next day does.
          If oldDatStart.Date <> CType(sender.Value, Date).Date Then
            RefreshPrizeAndCost()
          End If
        Case "Service_Personnel_ID"
          Dim projectId = CType(Properties("Service_Project_ID").Value, Int64)
          Dim taskId = CType(Properties("Service_ProjectTask_ID").Value, Int64)

          ' The project and task validation rules are re-run for the new personnel. A COUNT of 0
          ' converts to False, and the reference is cleared, which re-enters this handler for that
          ' property.
          If projectId <> 0 Then
            SQL = "SELECT COUNT(Project_ID) FROM terpProjects WHERE Project_ID = " & projectId & " AND " & Properties("Service_Project_ID").GetValidationRuleSQL
            If Not CType(Portal.GetSQLValue(SQL), Boolean) Then Properties("Service_Project_ID").Value = 0
          End If

          If taskId <> 0 Then
            SQL = "SELECT COUNT(ProjectTask_ID) FROM terpProjectsTasks WHERE ProjectTask_ID = " & taskId & " AND " & Properties("Service_ProjectTask_ID").GetValidationRuleSQL
            If Not CType(Portal.GetSQLValue(SQL), Boolean) Then Properties("Service_ProjectTask_ID").Value = 0
          End If

          UpdateProduct(False)

        Case "Service_Project_ID"
          ' Cleared first so that nothing during UpdateProduct sees the old project's data. If
          ' sub-requests are suppressed, it stays Nothing.
          m_ProjectInfo = Nothing

          UpdateProduct(False)

          If SuppressSubRequests Then Exit Sub ' important for recursive calls

          m_ProjectInfo = ProjectInformation.Load(Me)

          ' With True, the project's account is filled in when required and empty; otherwise
          ' account and contact are cleared.
          CheckAccount(True)

          If m_ProjectInfo IsNot Nothing Then

            Properties("Service_Status_Dimension_ID").ReadOnly = Portal.CurrentInstance.User.IsAdmin = False AndAlso m_ProjectInfo.CanChangeStatus = False

            ' Currency and rates follow the new project. The company currency and rate are set
            ' before the input rate.
            Properties("Service_Currency_ID").ManagedValue = m_ProjectInfo.CurrencyId
            Properties("Service_CurrencyRate").ManagedValue = m_ProjectInfo.CurrencyRate
            UpdateCompanyCurrencyInfo()
            Properties("Service_Input_CurrencyRate").ManagedValue = m_ProjectInfo.InputCurrencyRate
          Else
            Properties("Service_Status_Dimension_ID").ReadOnly = Portal.CurrentInstance.User.IsAdmin = False
          End If
          ' Personnel is unlocked, then forced back to the current user and locked if that user
          ' may not report for others on the new project.
          Properties("Service_Personnel_ID").ReadOnly = False
          If Not CanReportTimeForOthers() Then
            Properties("Service_Personnel_ID").Value = Portal.User.ID
            Properties("Service_Personnel_ID").ReadOnly = True
          End If

        Case "Service_ProjectTask_ID"
          UpdateProduct(False)

        ' Changing the company currency or the input rate recomputes the CC price and amount
        ' before the CC costs.
        Case "Service_CC_Currency_ID", "Service_Input_CurrencyRate"
          UpdateCC()
          UpdateCostCC()

        Case "Service_CurrencyRate"
          UpdateBC()
          UpdateCostBC()

        Case "Service_Prize"
          ' A stored rate of 0 counts as unset: it is fetched from the calculator and written
          ' back, so later conversions reuse it. A zero price skips this and zeroes both converted
          ' prices without needing a currency.
          Dim dPrize = CType(Properties("Service_Prize").Value, Decimal)

          If dPrize <> 0D Then
            If CurrencyID <> 0 Then
              Dim Calculator As ICurrencyCalculator = CurrencyCalculatorFactory.Instance

              Dim rate = CType(Properties("Service_CurrencyRate").Value, Decimal)
              If rate = 0D Then
                rate = Calculator.GetExchangeRate(CurrencyID, CompanyID)
                Properties("Service_CurrencyRate").ManagedValue = rate
              End If

              Properties("Service_PrizeBC").ManagedValue = Calculator.ChangeUsingRate(dPrize, CurrencyID, Calculator.BaseCurrency.Id, rate)

              Dim cc_rate = CType(Properties("Service_Input_CurrencyRate").Value, Decimal)
              If cc_rate = 0D Then
                cc_rate = Calculator.GetCrossRate(CurrencyID, CompanyCurrencyID, CompanyID)
                Properties("Service_Input_CurrencyRate").ManagedValue = cc_rate
              End If

              Properties("Service_PrizeCC").ManagedValue = Calculator.ChangeUsingRate(dPrize, CurrencyID, CompanyCurrencyID, cc_rate)
            Else
              ' Reached only for a non-zero price on a service whose currency ID is 0.
              Throw New InvalidOperationException("Currency is unknown! Price in foreign currencies cannot be calculated")
            End If
          Else
            Properties("Service_PrizeBC").ManagedValue = 0
            Properties("Service_PrizeCC").ManagedValue = 0
          End If
          ' Amounts are recomputed from the new price.
          UpdateAmount()

        Case "Service_Amount"
          UpdateAmount()

        Case "Service_Clearable_Amount"
          ' Same pattern as the price case, but Service_AmountBC and Service_AmountCC are derived
          ' from the clearable amount, not from Service_Amount.
          Dim dAmount = CType(Properties("Service_Clearable_Amount").Value, Decimal)

          If dAmount <> 0D Then
            If CurrencyID <> 0 Then
              Dim Calculator As ICurrencyCalculator = CurrencyCalculatorFactory.Instance

              Dim rate = CType(Properties("Service_CurrencyRate").Value, Decimal)
              If rate = 0D Then
                rate = Calculator.GetExchangeRate(CurrencyID, CompanyID)
                Properties("Service_CurrencyRate").ManagedValue = rate
              End If

              Properties("Service_AmountBC").ManagedValue = Calculator.ChangeUsingRate(dAmount, CurrencyID, Calculator.BaseCurrency.Id, rate)


              Dim cc_rate = CType(Properties("Service_Input_CurrencyRate").Value, Decimal)
              If cc_rate = 0D Then
                cc_rate = Calculator.GetCrossRate(CurrencyID, CompanyCurrencyID, CompanyID)
                Properties("Service_Input_CurrencyRate").ManagedValue = cc_rate
              End If

              Properties("Service_AmountCC").ManagedValue = Calculator.ChangeUsingRate(dAmount, CurrencyID, CompanyCurrencyID, cc_rate)
            Else
              Throw New InvalidOperationException("Currency is unknown! Amounts in foreign currencies cannot be calculated")
            End If
          Else
            Properties("Service_AmountBC").ManagedValue = 0
            Properties("Service_AmountCC").ManagedValue = 0
          End If
          UpdateAmount()

        Case "Service_Accounted_Amount"
          UpdateAmount()

        Case "Service_Quantity"
          ' Overridable, so subclasses can change how quantity edits spread to the other
          ' quantities.
          OnServiceQuantityChanged(sender, OldValue)

        Case "Service_Clearable_Quantity"
          UpdateAmount()

        Case "Service_Accounted_Quantity"
          UpdateAmount()

        Case "Service_IsFlatrate"
          ' Flat rate swaps which of price and amount is editable, then recalculates.
          SetReadOnly()
          UpdateAmount()

        Case "Service_CostSynchronized"
          SetReadOnly()

        Case "Service_CostPrize", "Service_CostAmount"
          ' For a non-zero cost price, the cost amount is updated first so the BC and CC
          ' conversions use it. A zero value clears its own converted fields by name suffix, for
          ' example Service_CostPrize clears Service_CostPrizeBC and Service_CostPrizeCC.
          If CType(sender.Value, Decimal) <> 0D Then
            If sender.Name.Equals("Service_CostPrize") Then
              UpdateCostAmount()
            End If

            UpdateCostBC()
            UpdateCostCC()
          Else
            Properties(sender.Name & "BC").ManagedValue = 0
            Properties(sender.Name & "CC").ManagedValue = 0
          End If

        Case "Service_Account_ID"
          OnAccountChanged(sender, OldValue)

        Case "Service_Product_ID"
          If SuppressSubRequests Then Exit Sub ' important for recursive calls
          RefreshPrizeAndCost()

        Case "Service_Currency_ID"
          If SuppressSubRequests Then Exit Sub ' important for recursive calls
          RefreshPrizeAndCost()

        Case "Service_NoClearableQuantity"
          SetReadOnly()
          ' Turning the flag on zeroes the clearable quantity. Turning it off re-runs the quantity
          ' handler, which copies Service_Quantity back into the clearable quantity.
          If sender.ValueAsBoolean Then
            Properties("Service_Clearable_Quantity").ManagedValue = 0
          Else
            OnServiceQuantityChanged(Properties("Service_Quantity"), Properties("Service_Quantity").Value)
          End If

        Case "Service_Item_ID"
          ' A newly linked item supplies defaults through ParentDefaultValues.
          AssignPropertyDefaultValuesFromParent(sender.ValueAsInt64)

        Case "Service_ServiceOrder_Case_ID"
          AssignPropertyDefaultValuesFromParent(sender.ValueAsInt64)
          ' Unlinking the service order also drops the no-clearable flag. SetReadOnly then unlocks
          ' project and task.
          If sender.ValueAsInt64 = 0 Then
            Properties("Service_NoClearableQuantity").ManagedValue = False
          End If
          SetReadOnly()

        Case "Service_Appointment_Activity_ID"
          AssignPropertyDefaultValuesFromParent(sender.ValueAsInt64)

      End Select
    End Sub

    Private Sub AssignPropertyDefaultValuesFromParent(parentId As Long)
      ' Nothing is copied for an empty ID or for the item the service was created under, because
      ' OnCreate already defaulted from it.
      If SuppressSubRequests OrElse parentId = 0 OrElse (Parent IsNot Nothing AndAlso Parent.ID = parentId) Then ' important for recursive calls
        Return
      End If
      Dim opi As BusinessItem = Nothing
      Try
        ' The parent is opened only for reading values and is closed in Finally even if a copy
        ' fails.
        opi = Portal.OpenItem(parentId, BusinessItem.OpenStyle.Normal, Nothing)
        For Each parentDefaultValue In ParentDefaultValues
          For Each parentDefaultValueProperty In parentDefaultValue.Value
            ' The KeyExists check skips candidates the parent's object type does not define.
            ' Read-only target properties are never overwritten.
            If opi.BusinessObject.PropertyInfos.KeyExists(parentDefaultValueProperty) AndAlso Not opi.Properties(parentDefaultValueProperty).IsEmpty AndAlso Not Properties(parentDefaultValue.Key).ReadOnly Then
              Properties(parentDefaultValue.Key).Value = opi.Properties(parentDefaultValueProperty).Value
            End If
          Next
        Next
      Finally
        BusinessItem.CloseItemIfOpen(opi)
      End Try
    End Sub

    Protected Overridable Sub UpdateCompanyCurrencyInfo()
      ' Does nothing without a project, so the company currency keeps its previous value.
      If m_ProjectInfo IsNot Nothing Then
        Properties("Service_CC_Currency_ID").ManagedValue = m_ProjectInfo.CompanyCurrencyId
        Properties("Service_CC_CurrencyRate").ManagedValue = m_ProjectInfo.CompanyCurrencyRate
      End If
    End Sub

    Public Sub UpdateProduct(ByVal defaulting As Boolean)
      ' The existing comment covers the early exit; note that it also skips clearing the product.
      If SuppressSubRequests Then Exit Sub ' important for recursive calls

      If Host IsNot Nothing Then
        ' Inside a host the product is always re-defaulted, whatever the caller passed.
        defaulting = True
      End If

      ' A product needs both personnel and project, so the product is cleared if either is
      ' missing.
      If CType(Properties("Service_Personnel_ID").Value, Int64) = 0 OrElse CType(Properties("Service_Project_ID").Value, Int64) = 0 Then
        Properties("Service_Product_ID").Value = Nothing
      Else
        Dim OldProductID As Int64 = CType(Properties("Service_Product_ID").Value, Int64)

        ' Without defaulting and with no product set, no query runs and the product stays empty.
        If defaulting OrElse OldProductID <> 0 Then
          ' get a default value based on validityrule(ignore caches)
          Dim t As Table = Portal.GetTableNoCacheUpdate("SELECT Product_ID FROM terpProducts WHERE " + Properties("Service_Product_ID").GetValidationRuleSQL())

          ' Zero allowed products clears the field. Exactly one is taken as the default.
          Select Case t.RowCount
            Case 0
              Properties("Service_Product_ID").Value = 0
              Return
            Case 1
              Properties("Service_Product_ID").Value = CType(t.GetValue(0, 0), Int64)
              Return
          End Select

          ' With several allowed products, a current product is kept only if it is among them. For
          ' example, with allowed {5, 8}, product 8 stays, product 3 becomes 0, and an empty
          ' product stays empty.
          If OldProductID <> 0 AndAlso t.GetRowIndex(OldProductID) < 0 Then
            Properties("Service_Product_ID").Value = 0
          End If
        End If
      End If
    End Sub

    Protected Overridable Sub OnServiceQuantityChanged(sender As BusinessProperty, OldValue As Object)
      ' The clearable quantity follows the quantity unless the no-clearable flag has locked it.
      ' The accounted quantity always follows. For example, quantity 3 gives clearable 3 and
      ' accounted 3, or clearable 0 when the flag is set.
      If Not Properties("Service_Clearable_Quantity").ReadOnly Then
        Properties("Service_Clearable_Quantity").Value = sender.Value
      End If
      Properties("Service_Accounted_Quantity").Value = sender.Value

      UpdateAmount()
    End Sub

    Protected Overridable Sub OnAccountChanged(sender As BusinessProperty, OldValue As Object)
      If Not SuppressSubRequests Then
        RefreshPrizeAndCost()
      End If
    End Sub

    Protected Overridable Sub UpdateAmount()
      ' Without a currency nothing is recalculated. Results are rounded to the currency's decimal
      ' places.
      If CurrencyID <> 0 Then
        Dim dQuantity = CType(Properties("Service_Quantity").Value, Decimal)
        Dim dAccounted_Quantity = CType(Properties("Service_Accounted_Quantity").Value, Decimal)
        Dim dClearable_Quantity = CType(Properties("Service_Clearable_Quantity").Value, Decimal)

        Dim iDecimalPlaces = CurrencyCalculatorFactory.Instance.GetCurrency(CurrencyID).DecimalPlaces
        ' Flat rate treats zero quantities as 1 and derives the price from the clearable amount.
        ' For example, clearable amount 250 with clearable quantity 0 gives price 250.00, and
        ' quantity 2 then gives amount 500.00.
        If CType(Properties("Service_IsFlatrate").Value, Boolean) Then
          If dQuantity = 0 Then dQuantity = 1
          If dAccounted_Quantity = 0 Then dAccounted_Quantity = 1
          If dClearable_Quantity = 0 Then dClearable_Quantity = 1

          Properties("Service_Prize").ManagedValue = Math.Round(CType(Properties("Service_Clearable_Amount").Value, Decimal) / dClearable_Quantity, iDecimalPlaces)
        Else
          ' Otherwise the clearable amount is price × clearable quantity. For example, 80 × 1.5
          ' gives 120.00, and an accounted quantity of 2 gives 160.00 below.
          Properties("Service_Clearable_Amount").ManagedValue = Math.Round(CType(Properties("Service_Prize").Value, Decimal) * dClearable_Quantity, iDecimalPlaces)
        End If
        Properties("Service_Amount").ManagedValue = Math.Round(CType(Properties("Service_Prize").Value, Decimal) * dQuantity, iDecimalPlaces)
        Properties("Service_Accounted_Amount").ManagedValue = Math.Round(CType(Properties("Service_Prize").Value, Decimal) * dAccounted_Quantity, iDecimalPlaces)

        UpdateCostAmount()
      End If
    End Sub

    Protected Overridable Sub UpdateCC()
      ' Uses the stored input rate as it is, without the lookup the price handler does for a rate
      ' of 0.
      If CurrencyID <> 0 Then

        Dim Calculator As ICurrencyCalculator = CurrencyCalculatorFactory.Instance
        Dim inputRate = CType(Properties("Service_Input_CurrencyRate").Value, Decimal)
        Properties("Service_PrizeCC").ManagedValue = Calculator.ChangeUsingRate(
          CType(Properties("Service_Prize").Value, Decimal),
          CurrencyID,
          CompanyCurrencyID,
          inputRate)
        Properties("Service_AmountCC").ManagedValue = Calculator.ChangeUsingRate(
          CType(Properties("Service_Clearable_Amount").Value, Decimal),
          CurrencyID,
          CompanyCurrencyID,
          inputRate)
      Else
        Throw New InvalidOperationException("Currency is unknown! Amounts in foreign currencies cannot be calculated")
      End If
    End Sub

    Protected Overridable Sub UpdateBC()
      ' Uses the stored Service_CurrencyRate as it is, converting the price and clearable amount
      ' into the base currency.
      If CurrencyID <> 0 Then

        Dim Calculator As ICurrencyCalculator = CurrencyCalculatorFactory.Instance
        Dim rate = CType(Properties("Service_CurrencyRate").Value, Decimal)
        Properties("Service_PrizeBC").ManagedValue = Calculator.ChangeUsingRate(
          CType(Properties("Service_Prize").Value, Decimal),
          CurrencyID,
          Calculator.BaseCurrency.Id,
          rate)
        Properties("Service_AmountBC").ManagedValue = Calculator.ChangeUsingRate(
          CType(Properties("Service_Clearable_Amount").Value, Decimal),
          CurrencyID,
          Calculator.BaseCurrency.Id,
          rate)
      Else
        Throw New InvalidOperationException("Currency is unknown! Amounts in foreign currencies cannot be calculated")
      End If
    End Sub

    ''' <summary>
    ''' Methode to calculate the CC Values based on the 
    ''' inputrate entered on the service.
    ''' </summary>
    Protected Sub UpdateCostCCByRate(ByVal CurrencyID As Int64, ByVal inputRate As Decimal)
      ' The CurrencyID parameter shadows the property. A value of 0 zeroes the CC cost fields
      ' instead of throwing.
      If CurrencyID <> 0 Then
        Dim Calculator As ICurrencyCalculator = CurrencyCalculatorFactory.Instance
        Properties("Service_CostPrizeCC").ManagedValue = Calculator.ChangeUsingRate(
          CType(Properties("Service_CostPrize").Value, Decimal),
          CurrencyID,
          CompanyCurrencyID,
          inputRate)
        Properties("Service_CostAmountCC").ManagedValue = Calculator.ChangeUsingRate(
          CType(Properties("Service_CostAmount").Value, Decimal),
          CurrencyID,
          CompanyCurrencyID,
          inputRate)
      Else
        Properties("Service_CostPrizeCC").ManagedValue = 0
        Properties("Service_CostAmountCC").ManagedValue = 0
      End If
    End Sub

    ''' <summary>
    ''' Methode to calculate the BC Values based on the 
    ''' rate entered on the service.
    ''' </summary>
    Protected Overridable Sub UpdateCostBCByRate(ByVal CurrencyID As Int64, ByVal rate As Decimal)
      ' As in UpdateCostCCByRate, a currency ID of 0 zeroes the BC cost fields rather than
      ' throwing.
      If CurrencyID <> 0 Then
        Dim Calculator As ICurrencyCalculator = CurrencyCalculatorFactory.Instance

        Properties("Service_CostPrizeBC").ManagedValue = Calculator.ChangeUsingRate(
          CType(Properties("Service_CostPrize").Value, Decimal),
          CurrencyID,
          Calculator.BaseCurrency.Id,
          rate)
        Properties("Service_CostAmountBC").ManagedValue = Calculator.ChangeUsingRate(
          CType(Properties("Service_CostAmount").Value, Decimal),
          CurrencyID,
          Calculator.BaseCurrency.Id,
          rate)
      Else
        Properties("Service_CostPrizeBC").ManagedValue = 0
        Properties("Service_CostAmountBC").ManagedValue = 0
      End If
    End Sub

    Protected Overrides Sub OnBeforeSave(ByRef cancel As Boolean)
      ' Each check runs only if the base class did not cancel. The first failure throws
      ' BW2CancelledException carrying a translation key.
      MyBase.OnBeforeSave(cancel)

      ' No loaded project means no company, so a service cannot be saved without a project that
      ' yields one.
      If Not cancel AndAlso CompanyID = 0 Then
        Throw New BW2CancelledException("ServiceCompanyNotFoundFromProject")
      End If

      ' Non-admins without status rights cannot save a service that already has a status, a sales
      ' document or a visa.
      If Not cancel AndAlso Not Portal.User.IsAdmin AndAlso Not CanChangeServiceStatus AndAlso (Not Properties("Service_Status_Dimension_ID").IsEmpty OrElse Not Properties("Service_SalesDocument_ID").IsEmpty OrElse Not Properties("Service_Visa_Personnel_ID").IsEmpty) Then
        Throw New BW2CancelledException("ServiceAlreadySigned")
      End If

      If Not cancel Then
        Dim projectId = CType(Properties("Service_Project_ID").Value, Int64)
        Dim taskId = CType(Properties("Service_ProjectTask_ID").Value, Int64)
        Dim itemId = CType(Properties("Service_Item_ID").Value, Int64)
        Dim caseId = CType(Properties("Service_ServiceOrder_Case_ID").Value, Int64)

        Dim sqlCommandTexts = New List(Of String)

        ' The product is checked on every save. Project and task are checked only when changed.
        AddPropertyPermissionCheck(sqlCommandTexts, "Service_Product_ID", "terpProducts", "Product_ID", "ServiceReferencesNotAllowedProduct", True)
        AddPropertyPermissionCheck(sqlCommandTexts, "Service_Project_ID", "terpProjects", "Project_ID", "ServiceReferencesNotAllowedProject")
        AddPropertyPermissionCheck(sqlCommandTexts, "Service_ProjectTask_ID", "terpProjectsTasks", "ProjectTask_ID", "ServiceReferencesNotAllowedProjectTask")

        ' The query lists the status dimensions of the project, the task, the case task (item ID)
        ' and the case (service-order case or item ID). Any status whose dimension has CustomBit02
        ' = 0 yields its translation key.
        If ID = 0 OrElse HasChangedRestrictedByOwnerStatus() Then
          sqlCommandTexts.Add(";WITH tStatuses AS (" &
            "SELECT Project_Status_Dimension_ID AS Status_Dimension_ID, 'ServiceNotValidProjectStatus' AS TranslationKey" &
            " FROM terpProjects" &
            " WHERE Project_ID = " & projectId &
            " UNION" &
            " SELECT ProjectTask_Status_Dimension_ID, 'ServiceNotValidProjectTaskStatus'" &
            " FROM terpProjectsTasks" &
            " WHERE ProjectTask_ID = " & taskId &
            " UNION" &
            " SELECT CaseTask_Status_Dimension_ID, 'ServiceNotValidCaseStatus'" &
            " FROM terpCasesTasks" &
            " WHERE CaseTask_ID = " & itemId &
            " UNION" &
            " SELECT Case_Status_Dimension_ID, 'ServiceNotValidCaseStatus'" &
            " FROM terpCases" &
            " WHERE Case_ID = " & caseId & " OR Case_ID = " & itemId &
            ") SELECT TranslationKey FROM tStatuses" &
            " JOIN terpDimensions ON Dimension_ID = Status_Dimension_ID AND Dimension_CustomBit02 = 0") 'CustomBit02: Editable if owner is allowed to edit the item
        End If

        If sqlCommandTexts.Count > 0 Then
          ' All queries run in one batch. Tables come back in the order added (product, project,
          ' task, status), so the first failing one supplies the error key.
          Dim tables = Portal.GetTables(sqlCommandTexts.ToArray())
          For Each resultTable In tables
            If resultTable.RowCount > 0 Then
              Throw New BW2CancelledException(CType(resultTable.GetValue(0, 0), String))
            End If
          Next
        End If
      End If

      ' With the no-clearable flag set, the clearable quantity must be 0.
      If Not cancel AndAlso NoClearableQuantity AndAlso Properties("Service_Clearable_Quantity").ValueAsDecimal > 0D Then
        Throw New BW2CancelledException("ValidationRule.NoClearableQuantity")
      End If
    End Sub

    Private Sub AddPropertyPermissionCheck(sqlCommandTexts As List(Of String), propertyName As String, tableName As String, idColumnName As String, errorKey As String, Optional checkAlways As Boolean = False)
      Dim property_ = Properties(propertyName)
      ' An empty reference is never checked.
      If property_.ValueAsInt64 <> 0 AndAlso (checkAlways OrElse property_.HasChanged) Then
        ' The query returns the error key as one row only when no row with that ID satisfies the
        ' property's validation rule. For example, product 42 outside the rule yields
        ' "ServiceReferencesNotAllowedProduct".
        sqlCommandTexts.Add("SELECT " & CDBStr(errorKey) & " WHERE NOT EXISTS (SELECT TOP 1 1 FROM " & tableName & " WHERE " & idColumnName & " = " & property_.ValueAsInt64 & " AND " & property_.GetValidationRuleSQL & ")")
      End If
    End Sub

    Protected Overridable Function HasChangedRestrictedByOwnerStatus() As Boolean
      ' Stops at the first changed property.
      For Each propertyName In RestrictedByOwnerStatusProperties
        If Properties(propertyName).HasChanged Then Return True
      Next
      Return False
    End Function

    Public Shared Sub OnAddActionsMenu(ByVal sharedactions As SharedActions, ByVal ItemID As Int64, ByVal boi As BusinessObjectInfo)
      ' check if propertychange submenu is available
      If sharedactions.MenuItem.KeyExists("propertychange") Then
        ' add propertychange submenu to our propertychange menu
        Dim PropChangeActions As PropertyChangeActionInfo() = New PropertyChangeActionInfo() _
        {New PropertyChangeActionInfo("Service_Project_ID"),
         New PropertyChangeActionInfo("Service_ProjectTask_ID"),
         New PropertyChangeActionInfo(),
         New PropertyChangeActionInfo("Service_Product_ID"),
         New PropertyChangeActionInfo(),
         New PropertyChangeActionInfo("Service_Priority_Dimension_ID"),
         New PropertyChangeActionInfo("Service_Flag_Dimension_ID")
         }
        sharedactions.AddPropertyChangeActions(sharedactions.MenuItem.Item("propertychange"), ItemID, boi, PropChangeActions)
      End If
    End Sub

    ''' <summary> Duplicate service </summary>
    <CallableAction(CallableActionMode.None)>
    Public Overridable Sub Duplicate()
      ' Callable wrapper that discards the new GUID.
      DuplicateService()
    End Sub

    Public Overridable Function DuplicateService() As String
      ' Sales document, status and visa are cleared on the copy, so the status check in
      ' OnBeforeSave does not block users without status rights. The copy is saved and closed
      ' immediately.
      Dim newService = CreateItemCopy()
      newService.Properties("Service_SalesDocument_ID").ManagedValue = Nothing
      newService.Properties("Service_Status_Dimension_ID").ManagedValue = Nothing
      newService.Properties("Service_Visa_Personnel_ID").ManagedValue = Nothing
      newService.SaveAndClose()

      Return newService.GUID
    End Function

    <CallableAction(CallableActionMode.None)>
    Public Sub RefreshPrizeAndCost()
      ' No repricing for read-only items or during suppressed sub-requests.
      If [ReadOnly] OrElse SuppressSubRequests Then
        Return
      End If

      ' Pricing is skipped while the project is a ResolveID instead of a numeric ID.
      If TypeOf Properties("Service_Project_ID").Value Is ResolveID Then
        Return
      End If

      Dim para As New ServicePriceCalculatorParameters

      para.AccountId = Properties("Service_Account_ID").ValueAsInt64
      para.EmployeeId = Properties("Service_Personnel_ID").ValueAsInt64
      para.ProjectId = Properties("Service_Project_ID").ValueAsInt64
      para.ProductId = Properties("Service_Product_ID").ValueAsInt64
      para.CurrencyId = Properties("Service_Currency_ID").ValueAsInt64
      para.CompanyCurrencyId = Properties("Service_CC_Currency_ID").ValueAsInt64
      para.InputCurrencyRate = Properties("Service_Input_CurrencyRate").ValueAsDecimal
      para.CurrencyRate = Properties("Service_CurrencyRate").ValueAsDecimal
      para.Date = Properties("Service_DateStart").ValueAsDateTime

      ' The calculator is resolved from the container on each call, and its result is kept in
      ' m_PriceInfo for SetServicePrice.
      Dim calculator = ContainerFactory.GetItem(Of IServicePriceCalculator)()
      m_PriceInfo = calculator.Calculate(para)

      SetServicePrice(m_PriceInfo)
    End Sub

    <CallableAction(CallableActionMode.None)>
    Public Overridable Sub SetStateToClosedManually()
      ' Requires a loaded project granting status rights; without a project this always throws.
      If m_ProjectInfo Is Nothing OrElse Not m_ProjectInfo.CanChangeStatus Then
        Throw New BW2SecurityException("No Write Permission")
      End If

      ' The status becomes the item whose fixed GUID is looked up here.
      Properties("Service_Status_Dimension_ID").ManagedValue = Portal.GetItemIDbyGUID("eaa73198-677f-4c85-a657-d16afdcb9155")
    End Sub

    <CallableAction(CallableActionMode.None)>
    Public Overridable Sub ResetState()
      ' Unlike SetStateToClosedManually, a service without a project may be reset; only a project
      ' that denies status rights blocks it.
      If m_ProjectInfo IsNot Nothing AndAlso Not m_ProjectInfo.CanChangeStatus Then
        Throw New BW2SecurityException("No Write Permission")
      End If
      Properties("Service_Status_Dimension_ID").ManagedValue = Nothing
    End Sub

    Protected MustOverride Sub SetServicePrice(ByVal PriceInfo As ServicePriceInfo)

    Protected Overrides Sub OnSaveInternal(ByVal dbs As DBScript, ByVal propertyResolver As Hashtable)
      MyBase.OnSaveInternal(dbs, propertyResolver)

      If TypeOf Properties("Service_Project_ID").Value Is ResolveID Then Return
      Dim projectId As Int64 = CType(Properties("Service_Project_ID").Value, Int64)
      ' The update event is added to the same save script, tagged "<id>:Project", for example
      ' "17:Project".
      Portal.PostServerEvent(dbs, ServerEventEnum.UpdateEvent, projectId, Int64.MinValue, Int64.MaxValue, Int64.MaxValue, CStr(projectId) & ":Project")
    End Sub

    Public Shared Sub OnDeleteItem(ItemID As Long, BOI As BusinessObjectInfo, DeleteInfo As DeleteInfo)
      ' Unchecked, hard and forced deletes skip both checks.
      If DeleteInfo.IsDeletingUnchecked OrElse DeleteInfo.HardDelete OrElse DeleteInfo.IsForceDelete(ItemID) Then
        Return
      End If
      ' Both queries run together. The second comes from a SQL template with [{Item_ID}] replaced
      ' by the service ID.
      Dim tables = BOI.Portal.GetTables(
        "SELECT Service_ID FROM terpServices WHERE Service_ID = " & ItemID & " AND Service_SalesDocument_ID IS NOT NULL",
        BOI.Portal.TextElements.SQLReplacement("SQLTemplate.Services.SelectOwnerStatusErrorKeys").Replace("[{Item_ID}]", ItemID.ToString()))
      ' The invoiced check comes first; after that, the first cell of the owner-status query is
      ' used as the error key.
      If tables(0).RowCount > 0 Then
        Throw New BW2CancelledException("ServicesInvoiced")
      End If
      If tables(1).RowCount > 0 Then
        Throw New BW2CancelledException(CType(tables(1).GetValue(0, 0), String))
      End If
    End Sub

    Protected Overrides Sub SetReadOnly()
      MyBase.SetReadOnly()
      ' Flat rate makes amount and clearable amount editable and the price read-only; otherwise
      ' the reverse.
      Dim bAllowEditAmount As Boolean = CType(Properties("Service_IsFlatrate").Value, Boolean)
      Properties("Service_Amount").ReadOnly = Not bAllowEditAmount
      Properties("Service_Clearable_Amount").ReadOnly = Not bAllowEditAmount
      Properties("Service_Prize").ReadOnly = bAllowEditAmount
      Properties("Service_Clearable_Quantity").ReadOnly = NoClearableQuantity
      ' Synchronised costs lock the cost price.
      Properties("Service_CostPrize").ReadOnly = CType(Properties("Service_CostSynchronized").Value, Boolean)
      ' A linked service-order case fixes project and task.
      Properties("Service_Project_ID").ReadOnly = Not Properties("Service_ServiceOrder_Case_ID").IsEmpty
      Properties("Service_ProjectTask_ID").ReadOnly = Not Properties("Service_ServiceOrder_Case_ID").IsEmpty

      ' For existing services of non-admins, the two listed statuses or a set sales document make
      ' the whole item read-only unless the project grants status rights.
      If Not [ReadOnly] AndAlso ID <> 0 AndAlso Not Portal.User.IsAdmin Then
        Select Case Properties("Service_Status_Dimension_ID").ValueAsInt64
          Case CustomerServices.Dimensions.ServiceStatusManuallyClosed.Id, CustomerServices.Dimensions.ServiceStatusInvoiced.Id
            [ReadOnly] = m_ProjectInfo Is Nothing OrElse m_ProjectInfo.CanChangeStatus = False
            Exit Select
          Case Else
            If Not Properties("Service_SalesDocument_ID").IsEmpty Then
              [ReadOnly] = m_ProjectInfo Is Nothing OrElse m_ProjectInfo.CanChangeStatus = False
              Exit Select
            End If
            Exit Select
        End Select
      End If
    End Sub

    Private Function CanReportTimeForOthers() As Boolean
      ' The role with this fixed identifier and admin rights allow reporting for others without a
      ' project. Otherwise the project's flag decides, and no project means False.
      If Portal.User.IsInRole("f4ed5b0b-9388-4e7d-afbd-2b31d69b500e") OrElse Portal.User.IsAdmin Then
        Return True
      End If
      If m_ProjectInfo IsNot Nothing Then
        Return m_ProjectInfo.CanReportTimeForOthers
      End If
      Return False
    End Function

    Private Sub CheckAccount(assign As Boolean)
      ' A project requiring an account makes the field editable and mandatory. With assign set, an
      ' empty account gets the project's account when that is non-zero.
      If m_ProjectInfo IsNot Nothing AndAlso m_ProjectInfo.ServiceRequiresAccount Then
        Properties("Service_Account_ID").ReadOnly = False
        Properties("Service_Account_ID").RequiresValue = True
        If assign AndAlso Properties("Service_Account_ID").IsEmpty AndAlso m_ProjectInfo.AccountId <> 0 Then
          Properties("Service_Account_ID").Value = m_ProjectInfo.AccountId
        End If
      Else
        ' Otherwise the account is locked, and with assign set both account and contact are
        ' cleared.
        Properties("Service_Account_ID").ReadOnly = True
        Properties("Service_Account_ID").RequiresValue = False
        If assign Then
          Properties("Service_Account_ID").ManagedValue = 0
          Properties("Service_AccountContact_ID").ManagedValue = Nothing
        End If
      End If
    End Sub

    Protected Overrides Sub SetUserValidationRulesSQL()
      MyBase.SetUserValidationRulesSQL()
      ' The task filter admits tasks with no status or a status from the
      ' "projecttaskstatusallowservices" list. It is also restricted to the project when the
      ' project value is numeric. For example, project 17 with allowed statuses 3 and 4 gives
      ' "(COALESCE(ProjectTask_Status_Dimension_ID,0)=0 OR ProjectTask_Status_Dimension_ID IN
      ' (3,4))  AND ProjectTask_Project_ID = 17".
      Dim projectFilterTasks = ""
      If Not Properties("Service_Project_ID").IsEmpty AndAlso Not TypeOf Properties("Service_Project_ID").Value Is ResolveID Then
        projectFilterTasks = " AND ProjectTask_Project_ID = " & CType(Properties("Service_Project_ID").Value, Int64)
      End If
      projectFilterTasks = "(COALESCE(ProjectTask_Status_Dimension_ID,0)=0 OR ProjectTask_Status_Dimension_ID IN (" & String.Join(",", DimensionDataProvider.GetDimensionIds("projecttaskstatusallowservices")) & ")) " & projectFilterTasks
      AssignAdditionalUserValidationRuleSql(Properties("Service_ProjectTask_ID"), projectFilterTasks)
      ' Cases must have a project. The project and task conditions are also met when the
      ' placeholder value is 0, so an unset project or task does not restrict cases.
      Dim filterServiceOrder = "Case_Project_ID<>0 AND (Case_Project_ID=0[{Service_Project_ID}] OR 0=[{Service_Project_ID}]) AND (Case_ProjectTask_ID=0[{Service_ProjectTask_ID}] OR 0=[{Service_ProjectTask_ID}])"
      AssignAdditionalUserValidationRuleSql(Properties("Service_ServiceOrder_Case_ID"), filterServiceOrder)
    End Sub

    Private Sub AssignAdditionalUserValidationRuleSql(prop As BusinessProperty, additionalUserValidationRuleSql As String)
      ' An empty addition leaves the rule unchanged.
      If String.IsNullOrEmpty(additionalUserValidationRuleSql) Then
        Return
      End If
      If Not String.IsNullOrEmpty(prop.UserValidationRuleSQL) Then
        ' The existing rule is parenthesised before being ANDed, so "A OR B" plus "C" becomes "(A
        ' OR B) AND C".
        prop.UserValidationRuleSQL = "(" & prop.UserValidationRuleSQL & ") AND " & additionalUserValidationRuleSql
      Else
        prop.UserValidationRuleSQL = additionalUserValidationRuleSql
      End If
    End Sub

    ''' <summary>
    ''' Read-only snapshot of one project from one user's point of view; its fields are set only by
    ''' Load.
    ''' </summary>
    Protected Class ProjectInformation
      Private m_CanChangeStatus As Boolean
      Public ReadOnly Property CanChangeStatus As Boolean
        Get
          Return m_CanChangeStatus
        End Get
      End Property

      Private m_CanReportTimeForOthers As Boolean
      Public ReadOnly Property CanReportTimeForOthers As Boolean
        Get
          Return m_CanReportTimeForOthers
        End Get
      End Property

      Private m_CompanyId As Long
      Public ReadOnly Property CompanyId As Long
        Get
          Return m_CompanyId
        End Get
      End Property

      Private m_CurrencyId As Long
      Public ReadOnly Property CurrencyId As Long
        Get
          Return m_CurrencyId
        End Get
      End Property

      Private m_CurrencyRate As Decimal
      Public ReadOnly Property CurrencyRate As Decimal
        Get
          Return m_CurrencyRate
        End Get
      End Property

      Private m_CompanyCurrencyId As Long
      Public ReadOnly Property CompanyCurrencyId As Long
        Get
          Return m_CompanyCurrencyId
        End Get
      End Property

      Private m_InputCurrencyRate As Decimal
      Public ReadOnly Property InputCurrencyRate As Decimal
        Get
          Return m_InputCurrencyRate
        End Get
      End Property

      Private m_CompanyCurrencyRate As Decimal
      Public ReadOnly Property CompanyCurrencyRate As Decimal
        Get
          Return m_CompanyCurrencyRate
        End Get
      End Property

      Private m_ServiceRequiresAccount As Boolean
      Public ReadOnly Property ServiceRequiresAccount As Boolean
        Get
          Return m_ServiceRequiresAccount
        End Get
      End Property

      Private m_ProjectAcccountId As Long
      Public ReadOnly Property AccountId As Long
        Get
          Return m_ProjectAcccountId
        End Get
      End Property

      Private m_TimeBudgetMonitoring As Boolean
      Public ReadOnly Property TimeBudgetMonitoring As Boolean
        Get
          Return m_TimeBudgetMonitoring
        End Get
      End Property

      Private m_AmountBudgetMonitoring As Boolean
      Public ReadOnly Property AmountBudgetMonitoring As Boolean
        Get
          Return m_AmountBudgetMonitoring
        End Get
      End Property

      Private m_BudgetPerTask As Boolean
      Public ReadOnly Property BudgetPerTask As Boolean
        Get
          Return m_BudgetPerTask
        End Get
      End Property

      Private m_HasManagerRights As Boolean
      Public ReadOnly Property HasManagerRights As Boolean
        Get
          Return m_HasManagerRights
        End Get
      End Property

      Private m_IsProjectAssistant As Boolean
      Public ReadOnly Property IsProjectAssistant As Boolean
        Get
          Return m_IsProjectAssistant
        End Get
      End Property

      Public Shared Function Load(item As BusinessItem) As ProjectInformation
        ' A ResolveID project yields Nothing, as does a Nothing item.
        If item IsNot Nothing AndAlso Not TypeOf item.Properties("Service_Project_ID").Value Is ResolveID Then
          Return Load(CType(item.Properties("Service_Project_ID").Value, Int64))
        End If
        Return Nothing
      End Function

      Public Shared Function Load(projectId As Long) As ProjectInformation
        Return Load(projectId, Portal.CurrentInstance.User.ID)
      End Function

      Public Shared Function Load(projectId As Long, userId As Long) As ProjectInformation
        ' Project ID or user ID 0 yields Nothing without querying.
        If projectId = 0 OrElse userId = 0 Then
          Return Nothing
        End If
        Dim sqlCommandTexts(0) As String
        sqlCommandTexts(0) = "SELECT Project_ServicesRequireAccount, Project_Execution_Personnel_ID, Project_Assistent_Personnel_ID, Project_Account_ID"
        ' Runtime_HasManagerRights is 1 when the project matches the manager template that
        ' ReplaceSQL expands below.
        sqlCommandTexts(0) &= ", (SELECT 1 FROM terpProjects WHERE Project_ID = " & projectId & " AND [{SQLTemplate.Projects.WhereManager}]) AS Runtime_HasManagerRights"
        sqlCommandTexts(0) &= ", Project_TimeBudgetMonitoring, Project_AmountBudgetMonitoring, Project_BudgetPerTask"
        sqlCommandTexts(0) &= ", Project_Currency_ID, Project_CurrencyRate, Project_CC_Currency_ID, Project_Input_CurrencyRate, Project_CC_CurrencyRate, Project_Company_ID"
        sqlCommandTexts(0) &= " FROM terpProjects"
        ' The personnel join keeps the project row even when the user is not active on the
        ' project.
        sqlCommandTexts(0) &= " LEFT JOIN terpProjectsPersonnels ON Project_ID = ProjectPersonnel_Project_ID AND ProjectPersonnel_Active = 1"
        sqlCommandTexts(0) &= " AND ProjectPersonnel_Personnel_ID = " & userId
        sqlCommandTexts(0) &= " WHERE Project_ID = " & projectId

        sqlCommandTexts(0) = Portal.CurrentInstance.Application.StartItem.ReplaceSQL(sqlCommandTexts(0))
        ' Cache-free reads, so rights and rates reflect the current database state.
        Dim tables = Portal.CurrentInstance.GetTablesNoCacheUpdate(sqlCommandTexts)
        Dim projectInfo As ProjectInformation = Nothing

        Dim projectTable As Table = tables(0)
        ' A missing project row leaves the result Nothing.
        If projectTable IsNot Nothing AndAlso projectTable.RowCount > 0 Then
          projectInfo = New ProjectInformation
          projectInfo.m_ServiceRequiresAccount = CType(projectTable.GetValue(0, "Project_ServicesRequireAccount"), Boolean)
          projectInfo.m_ProjectAcccountId = CType(projectTable.GetValue(0, "Project_Account_ID"), Long)
          projectInfo.m_CurrencyId = CType(projectTable.GetValue(0, "Project_Currency_ID"), Int64)
          projectInfo.m_CurrencyRate = CType(projectTable.GetValue(0, "Project_CurrencyRate"), Decimal)
          projectInfo.m_CompanyCurrencyId = CType(projectTable.GetValue(0, "Project_CC_Currency_ID"), Int64)
          projectInfo.m_InputCurrencyRate = CType(projectTable.GetValue(0, "Project_Input_CurrencyRate"), Decimal)
          projectInfo.m_CompanyCurrencyRate = CType(projectTable.GetValue(0, "Project_CC_CurrencyRate"), Decimal)
          projectInfo.m_CompanyId = CType(projectTable.GetValue(0, "Project_Company_ID"), Int64)

          Dim executionPersonnelId = CType(projectTable.GetValue(0, "Project_Execution_Personnel_ID"), Int64)
          Dim assistantPersonnelId = CType(projectTable.GetValue(0, "Project_Assistent_Personnel_ID"), Int64)
          Dim managerRights = CType(projectTable.GetValue(0, "Runtime_HasManagerRights"), Boolean)

          ' Execution personnel or managers may change status. Assistants may additionally report
          ' for others. For example, a user who is only the assistant can report for others but
          ' cannot change status.
          projectInfo.m_CanChangeStatus = executionPersonnelId = userId Or managerRights
          projectInfo.m_CanReportTimeForOthers = executionPersonnelId = userId Or assistantPersonnelId = userId Or managerRights
          ' Execution personnel count as managers even when the manager subquery does not match.
          projectInfo.m_HasManagerRights = If(executionPersonnelId = userId, True, managerRights)
          projectInfo.m_IsProjectAssistant = assistantPersonnelId = userId
          projectInfo.m_TimeBudgetMonitoring = CType(projectTable.GetValue(0, "Project_TimeBudgetMonitoring"), Boolean)
          projectInfo.m_AmountBudgetMonitoring = CType(projectTable.GetValue(0, "Project_AmountBudgetMonitoring"), Boolean)
          projectInfo.m_BudgetPerTask = CType(projectTable.GetValue(0, "Project_BudgetPerTask"), Boolean)
        End If

        Return projectInfo
      End Function
    End Class

  End Class

End Namespace
