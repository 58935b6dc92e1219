' Edits the pending-translation flags, captions and descriptions of one or more translation
' records selected in an owner grid, and saves them in one transaction. SetOwnerTreeGrid captures
' the selected record IDs and their business-object IDs. It then loads the first matching record
' into the ten numbered Runtime_* slots created in OnCreate. With no selection, OnLayout makes the
' form read-only and the save item is created disabled. On save, only changed properties are
' written, as the same values for every selected ID. The owner grid's container is then told which
' rows were touched.
Imports OblaTec.BW2Global
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Database

Namespace Administration
  Public Class OverviewTranslation
    Inherits BusinessSuiteBase

    ''' <summary>
    ''' Set from the first loaded row; it decides whether the description slots are editable and
    ''' whether terpDescriptions is updated at all.
    ''' </summary>
    Private m_HasDescription As Boolean = False
    Private m_TG As TreeGrid = Nothing
    ''' <summary>
    ''' Selected record IDs; SaveProperties reads m_BOIDs at the same index as each entry here. Both
    ''' stay Nothing until SetOwnerTreeGrid runs.
    ''' </summary>
    Private m_IDs As Int64() = Nothing
    Private m_BOIDs As Int64() = Nothing

    Sub New()
      MyBase.New()
    End Sub

    Friend Sub SetOwnerTreeGrid(tg As TreeGrid)
      m_TG = tg
      m_IDs = m_TG.GetSelectedIDs(m_BOIDs)

      FillProperties()
    End Sub

    ''' <summary>
    ''' True when nothing is selected, whether SetOwnerTreeGrid was never called or the grid
    ''' selection was empty.
    ''' </summary>
    Private ReadOnly Property IsEmpty As Boolean
      Get
        Return (m_IDs Is Nothing OrElse m_IDs.Length = 0)
      End Get
    End Property

    Protected Overrides Sub OnCreate()
      MyBase.OnCreate()

      ' All ten slots 01 to 10 are created regardless of configuration; FillProperties loads only
      ' the numbers listed in the portal's CaptionNumbers.
      For I As Integer = 1 To 10
        Properties.Add("Runtime_Check_" & String.Format("{0:00}", I), OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, OblaTec.BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0)
        Properties.Add("Runtime_Caption_" & String.Format("{0:00}", I), OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, OblaTec.BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0)
        Properties.Add("Runtime_Description_" & String.Format("{0:00}", I), OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, OblaTec.BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0)
      Next
    End Sub

    Protected Overrides Sub OnLayout()
      MyBase.OnLayout()

      If IsEmpty Then
        Me.ReadOnly = True
      End If
    End Sub

    Protected Overrides Sub OnFillToolBar()
      MyBase.OnFillToolBar()

      ' The guard stops a repeated toolbar fill from adding the key twice; Enabled is set only
      ' when the item is first created.
      If Not Menus.KeyExists("SaveIt") Then
        Menus.Add("SaveIt", "SaveAndClose", "GenSaveClose").Enabled = Not IsEmpty
      End If

      If Not Host.ToolBar.Exists("SaveIt") Then
        Host.ToolBar.Add(Menus("SaveIt"), True)
      End If

      Host.ToolBar.Visible = True
    End Sub

    Protected Overrides Sub OnMenuItemClickInternal(sender As OblaTec.BW2Browser.Tools.MenuItem, Button As System.Windows.Forms.MouseButtons)
      MyBase.OnMenuItemClickInternal(sender, Button)

      Select Case sender.Key
        Case "SaveIt"
          With Application
            Try
              .Hourglass()

              If Not IsEmpty Then
                SaveProperties()

                ' InvalidRows carries the saved IDs to the owner grid's container; in
                ' OverviewTranslations that event makes the grid refresh its data.
                Dim e As New ControlEventArg("InvalidRows", Nothing)
                e.Argument("IDs") = m_IDs
                m_TG.Container.RaiseControlEvent(m_TG, e)
              End If

              ' Close is reached only when saving raised no exception; on failure the error is
              ' logged and shown, and the form stays open.
              Close()
            Catch ex As Exception
              .Portal.Trace.Log(ex, Me)
              MsgBox(ex.Message, "SaveAndCloseException")
            Finally
              .EndHourglass()
            End Try
          End With
      End Select
    End Sub

    Private Sub SaveProperties()
      If IsEmpty Then Return

      Using DBScript As DBScript = Portal.CreateDBScript()
        DBScript.AddBeginTransaction()
        ' Begin and commit are queued on the script, so every UPDATE and mutation added below runs
        ' in one transaction when Execute is called at the end.
        DBScript.AddCommitAllTransactionsOnExecute()

        Dim SqlArgs As New ArrayList()
        ' GetUpperBound(0) is the last index, so the array has exactly m_IDs.Length slots; IDs 12
        ' and 40 give the IN list 12,40.
        Dim IDs_Strings As String() = New String(m_IDs.GetUpperBound(0)) {}

        For I As Integer = 0 To m_IDs.GetUpperBound(0)
          IDs_Strings(I) = CStr(m_IDs(I))
        Next

        Dim IDs_String As String = Join(IDs_Strings, ",")

        ' Check all that are set for translation pending
        SqlArgs.Clear()
        Dim stCheck As New Text.StringBuilder()
        ' Boolean flags are appended as literals, so this UPDATE is added without parameters.
        For I As Integer = 1 To 10
          AppendToStatement(stCheck, "Runtime_Check_" & String.Format("{0:00}", I), "TranslationPending_" & String.Format("{0:00}", I), BW2Global.DataTypeEnum.tBoolean, SqlArgs)
        Next

        If stCheck.Length > 0 Then
          DBScript.AddSql("UPDATE terpTranslationsPending SET " & stCheck.ToString() & " WHERE TranslationPending_ID IN (" & IDs_String & ")")
        End If

        ' Save the Caption entries
        stCheck.Clear()
        SqlArgs.Clear()
        For I As Integer = 1 To 10
          ' String values travel as numbered parameters in SqlArgs; clearing SqlArgs before each
          ' statement restarts the numbering at @1.
          AppendToStatement(stCheck, "Runtime_Caption_" & String.Format("{0:00}", I), "Caption_Caption" & String.Format("{0:00}", I), BW2Global.DataTypeEnum.tString, SqlArgs)
        Next

        If stCheck.Length > 0 Then
          DBScript.AddSql("UPDATE terpCaptions SET" & stCheck.ToString() & " WHERE Caption_ID IN (" & IDs_String & ")", SqlArgs.ToArray())
        End If

        ' Save the description entries
        If m_HasDescription Then
          stCheck.Clear()
          SqlArgs.Clear()
          For I As Integer = 1 To 10
            AppendToStatement(stCheck, "Runtime_Description_" & String.Format("{0:00}", I), "Description_Description" & String.Format("{0:00}", I), BW2Global.DataTypeEnum.tString, SqlArgs)
          Next

          If stCheck.Length > 0 Then
            DBScript.AddSql("UPDATE terpDescriptions SET " & stCheck.ToString() & " WHERE Description_ID IN (" & IDs_String & ")", SqlArgs.ToArray())
          End If
        End If

        ' Each record also gets either a vocabulary entry update or a write mutation keyed by its
        ' ID, chosen per business-object ID; m_BOIDs must line up index for index with m_IDs.
        For I As Integer = 0 To m_IDs.GetUpperBound(0)
          Dim RecordID As Int64 = m_IDs(I)
          Dim BOID As Int64 = m_BOIDs(I)

          If BusinessSuite.Catalogs.Vocabulary.IsVocabularyItem(Portal, BOID) Then
            BusinessSuite.Catalogs.Vocabulary.UpdateEntry(DBScript, RecordID, BOID)
          Else
            DBScript.AddWriteMutation(CStr(RecordID), BOID)
          End If
        Next

        DBScript.Execute()
      End Using
    End Sub

    Private Sub AppendToStatement(sb As Text.StringBuilder, PropName As String, DBName As String, Datatype As BW2Global.DataTypeEnum, args As ArrayList)
      If Properties(PropName).HasChanged Then
        If sb.Length > 0 Then sb.Append(",")

        Select Case Datatype
          Case BW2Global.DataTypeEnum.tBoolean
            sb.Append(" ").Append(DBName).Append(" = ").Append(CInt(Properties(PropName).Value))
          Case BW2Global.DataTypeEnum.tString
            args.Add(CStr(Properties(PropName).Value))
            sb.Append(" ").Append(DBName).Append(" = @").Append(args.Count)
          Case Else
            ' Others for now are not yet handled
        End Select
      End If
    End Sub

    Private Sub FillProperties()
      If IsEmpty Then Return

      ' Only one row is read, and it seeds the form for the whole selection. OverviewTranslations
      ' allows a multi-selection only when captions and description presence match across the
      ' rows. The left joins keep the pending row even without a caption or description row.
      Dim Tbl As OblaTec.BW2Browser.Tools.Table = GetTable("SELECT TOP 1 * FROM terpTranslationsPending LEFT JOIN terpCaptions ON TranslationPending_ID = Caption_ID LEFT JOIN terpDescriptions ON TranslationPending_ID = Description_ID WHERE TranslationPending_ID IN (" & String.Join(",", m_IDs) & ")")
      If Tbl.RowCount = 0 Then
        Throw New InvalidOperationException("No translations have been loaded")
      End If

      m_HasDescription = CLng(Tbl.GetValue(0, "Description_ID")) <> 0

      ' Only slot numbers listed in CaptionNumbers are loaded; the other slots keep their initial
      ' values.
      For I As Integer = 1 To 10
        If Portal.Translation.CaptionNumbers.Contains(I) Then
          With Properties("Runtime_Check_" & String.Format("{0:00}", I))
            .Value = Tbl.GetValue(0, "TranslationPending_" & String.Format("{0:00}", I))
            ' Copying the loaded value into OriginalValue keeps HasChanged false until the user
            ' edits the field, so AppendToStatement writes only real edits.
            .OriginalValue = .Value
          End With

          With Properties("Runtime_Caption_" & String.Format("{0:00}", I))
            .Value = Tbl.GetValue(0, "Caption_Caption" & String.Format("{0:00}", I))
            .OriginalValue = .Value
          End With

          With Properties("Runtime_Description_" & String.Format("{0:00}", I))
            If m_HasDescription Then
              .Value = Tbl.GetValue(0, "Description_Description" & String.Format("{0:00}", I))
              .OriginalValue = .Value
            Else
              .ReadOnly = True
            End If
          End With
        End If
      Next

      MarkAsUnchanged()
    End Sub
  End Class
End Namespace
