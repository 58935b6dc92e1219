/*
 * Hosts a scheduler control and a date navigator in one container, and turns calendar items into
 * scheduler appointments and back. LoadItems widens each item's span by its preparation and
 * postprocessing minutes. The resize and drop handlers strip those minutes again before raising
 * UpdateAppointment, which can veto the change. Clicks, double-clicks, context menus and deletions
 * are re-raised as this class's own events with the source item attached. A change of the visible
 * interval calls Refresh, which raises LoadAppointments, unless BeginInit has been called without
 * a matching EndInit. Dropping a single .ics file, or one .ics portal document, opens the
 * appointment import wizard.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using Control = System.Windows.Forms.Control;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Controls;
using OblaTec.BW2Browser.Forms;
using OblaTec.BW2Browser.Settings;
using OblaTec.BW2Browser.Skin;
using DevExpress.Utils;
using DevExpress.Utils.Menu;
using DevExpress.XtraScheduler;
using DevExpress.XtraScheduler.Services;
using Nortavex.BW2Client.Extensions;
using static Nortavex.Business.Constants.Activities;
using Nortavex.Controls.Calendar.Helpers;
using Nortavex.Controls.DateNavigator;
using Nortavex.Controls.Extensions;
using Nortavex.Utils;

namespace Nortavex.Controls.Calendar
{
  internal sealed class SchedulerControlManager : IDisposable, ISupportInitialize
  {
    private readonly AppointmentRenderer _appointmentRenderer;
    private readonly ContainerControl _containerControl;
    private readonly CustomDateNavigator _dateNavigator;
    private readonly CustomSchedulerControl _schedulerControl;
    private readonly SchedulerStorage _schedulerStorage;
    private readonly TimeCellAndDayHeaderRenderer _timeCellAndDayHeaderRenderer;
    /// <summary>
    /// Date range sent with the last LoadAppointments request that had a subscriber.
    /// ShowPrintPreview limits printing to this range. Until such a request, both fields keep their
    /// initial value.
    /// </summary>
    private DateTime availableDataFrom = new DateTime(0);
    private DateTime availableDataTo = new DateTime(0);

    /// <summary>
    /// Backs DateNavigatorVisible. The navigator's own Visible flag is what
    /// RefreshSchedulerControlSize reads.
    /// </summary>
    private bool _dateNavigatorVisible;

    /// <summary>
    /// Set between BeginInit and EndInit. While set, Refresh raises nothing.
    /// </summary>
    private bool _isInitializing;
    private Portal _portal;

    /// <summary>
    /// Cached from the scheduler selection, so the public getters return the last known selection
    /// without asking the control.
    /// </summary>
    private DateTime _selectedDate;

    private DateTime _selectionEndDate;

    private DateTime _selectionStartDate;

    private CalendarControl.MinuteMode _timeScaleMode;

    private CalendarControl.DayMode _viewMode;

    private const string iCalFileExt = ".ics";

    /// <summary>
    ///   Создает новый экземпляр класса SchedulerControlManager.
    /// </summary>
    /// <param name="container">Используемый контейнер</param>
    /// <param name="printPreviewImageList">Список изображений для печати</param>
    public SchedulerControlManager(ControlContainer container, ImageList printPreviewImageList)
    {
      if (container == null)
      {
        throw new ArgumentNullException(nameof(container));
      }

      if (printPreviewImageList == null)
      {
        throw new ArgumentNullException(nameof(printPreviewImageList));
      }

      // Settings are initialised before any control is built. The tooltip, for example, later
      // reads TextSettings.Instance.
      TextSettings.Initialize(container);
      ColorSettings.Initialize(container);
      SchedulerSetting.Initialize();

      _portal = container.App.Portal;

      _schedulerStorage = new SchedulerStorage();

      _schedulerControl = new CustomSchedulerControl(_schedulerStorage, printPreviewImageList);
      // The scheduler stays hidden until the first successful LoadItems makes it visible.
      _schedulerControl.Visible = false;
      _schedulerControl.MouseDown += (s, e) => { container.HideMenu(); };

      _dateNavigator = new CustomDateNavigator();
      _containerControl = new ContainerControl();
      _containerControl.Controls.AddRange(new Control[] { _schedulerControl, _dateNavigator });

      _appointmentRenderer = new AppointmentRenderer(_schedulerControl);
      _timeCellAndDayHeaderRenderer = new TimeCellAndDayHeaderRenderer(_schedulerControl, _dateNavigator);

      var initHelper = new InitializeHelper(_schedulerControl, _dateNavigator);
      initHelper.Init();

      // Registers an object-typed custom field named "SourceItem", so each appointment can carry
      // the CalendarControl.Item it was built from. GetSourceItem and SetSourceItem work with that
      // item throughout this class.
      this._schedulerStorage.Appointments.CustomFieldMappings.Add(new AppointmentCustomFieldMapping("SourceItem", "SourceItem", FieldValueType.Object));
      _schedulerControl.MouseDoubleClick += OnSchedulerControlMouseDoubleClick;
      _schedulerControl.PopupMenuShowing += OnSchedulerControlPopupMenuShowing;
      _schedulerControl.VisibleIntervalChanged += OnSchedulerControlVisibleIntervalChanged;
      _schedulerControl.SelectionChanged += OnSchedulerControlSelectionChanged;
      _schedulerControl.Click += OnSchedulerControlClick;

      _schedulerControl.AppointmentResizing += OnSchedulerControlAppointmentResizing;
      _schedulerControl.AppointmentResized += OnSchedulerControlAppointmentResized;
      _schedulerControl.AppointmentDrop += OnSchedulerControlAppointmentDrop;
      _schedulerStorage.AppointmentDeleting += OnSchedulerStorageAppointmentDeleting;
      _schedulerControl.DragEnter += OnSchedulerControlDragEnter;
      _schedulerControl.DragDrop += OnSchedulerControlDragDrop;

      // Seeds the cached selection from the control's initial interval, so the properties have
      // values before the first SelectionChanged.
      _selectedDate = _schedulerControl.SelectedInterval.Start.Date;
      _selectionStartDate = _schedulerControl.SelectedInterval.Start;
      _selectionEndDate = _schedulerControl.SelectedInterval.End;
    }

    /// <summary>
    /// Converts the edited display span back to working times: start plus preparation, end minus
    /// postprocessing. All-day ends also pass through UnFixMultiDayAppointmentEndDate, the reverse
    /// of the adjustment in LoadItems. For example, an edited span of 08:45-11:30 with preparation
    /// 15 and postprocessing 30 reports 09:00-11:00.
    /// </summary>
    private void OnSchedulerControlAppointmentResized(object sender, AppointmentResizeEventArgs e)
    {
      var sourceItem = e.SourceAppointment.GetSourceItem();

      var displayEndDate = e.EditedAppointment.End.AddMinutes(-sourceItem.Postprocessing);
      var workStartDateTime = e.EditedAppointment.Start.AddMinutes(sourceItem.Preparation);
      var isAllDay = e.EditedAppointment.AllDay;
      var workEndDateTime = isAllDay ? displayEndDate.UnFixMultiDayAppointmentEndDate() : displayEndDate;
      var args = new MoveOrResizeAppointmentEventAgrs(sourceItem, workStartDateTime, workEndDateTime, isAllDay);
      OnMoveOrResizeAppointment(args);

      // A subscriber that clears Allow rejects the resize. Handled is also set, so the control
      // does not apply its own result.
      if (!args.Allow)
      {
        e.Allow = false;
        e.Handled = true;
      }
    }

    /// <summary>
    /// Same conversion as the resize handler. A veto here only clears Allow on the drop.
    /// </summary>
    private void OnSchedulerControlAppointmentDrop(object sender, AppointmentDragEventArgs e)
    {
      var sourceItem = e.SourceAppointment.GetSourceItem();
      var displayEndDate = e.EditedAppointment.End.AddMinutes(-sourceItem.Postprocessing);
      var workStartDateTime = e.EditedAppointment.Start.AddMinutes(sourceItem.Preparation);
      var isAllDay = e.EditedAppointment.AllDay;
      var workEndDateTime = isAllDay ? displayEndDate.UnFixMultiDayAppointmentEndDate() : displayEndDate;
      var args = new MoveOrResizeAppointmentEventAgrs(sourceItem, workStartDateTime, workEndDateTime, isAllDay);
      OnMoveOrResizeAppointment(args);

      if (!args.Allow)
      {
        e.Allow = false;
      }
    }

    /// <summary>
    /// Runs while the user drags an appointment edge. It keeps the span at least as long as
    /// preparation plus postprocessing plus one time-scale cell. It also shifts the dragged edge so
    /// the working-time boundary stays on the grid.
    /// </summary>
    private void OnSchedulerControlAppointmentResizing(object sender, AppointmentResizeEventArgs e)
    {
      var sourceAppointment = e.SourceAppointment;
      if (sourceAppointment == null)
      {
        return;
      }

      var sourceItem = sourceAppointment.GetSourceItem();
      var preparation = sourceItem.Preparation;
      var postprocessing = sourceItem.Postprocessing;
      var timeScale = SchedulerHelper.TimeScaleToMinutes(TimeScaleMode);
      // For example, preparation 15, postprocessing 30 and a 15-minute scale give a minimum of 60
      // minutes.
      var minimalSize = TimeSpan.FromMinutes(preparation + postprocessing + timeScale);
      // A span whose start and end both fall exactly on midnight, as with whole-day spans, is left
      // to the control with no adjustment.
      if (e.EditedAppointment.Start.Hour == 0 && e.EditedAppointment.End.Hour == 0 &&
          e.EditedAppointment.Start.Minute == 0 && e.EditedAppointment.End.Minute == 0)
      {
        return;
      }

      if (e.EditedAppointment.Duration <= minimalSize)
      {
        // When the start edge is dragged too far, the start is placed the minimum length before
        // the original end. For example, an original end of 11:00 with a 60-minute minimum gives
        // 10:00. Setting Duration afterwards keeps the span at exactly the minimum.
        if (e.ResizedSide == ResizedSide.AtStartTime)
        {
          e.EditedAppointment.Start = e.SourceAppointment.End.Add(-minimalSize);
        }

        e.EditedAppointment.Duration = minimalSize;
        e.Handled = true;
        return;
      }

      if (e.ResizedSide == ResizedSide.AtEndTime)
      {
        e.FixBugWithJumpThroughNextCell(timeScale);
      }

      if (e.ResizedSide == ResizedSide.AtStartTime)
      {
        e.FixBugWithJumpToUpCell(timeScale);
      }

      // The dragged edge sits on a cell boundary, but the postprocessing may not be a whole number
      // of cells. Adding the remainder puts the working end on the grid. For example, with
      // postprocessing 20 and scale 15, an end of 12:00 becomes 12:05, and the working end becomes
      // 11:45.
      if (e.ResizedSide == ResizedSide.AtEndTime)
      {
        var totalMinutes = sourceItem.Postprocessing % timeScale;
        if (totalMinutes != 0)
        {
          e.EditedAppointment.End = e.EditedAppointment.End.AddMinutes(totalMinutes);
        }
      }

      // Mirrors the end case. With preparation 20 and scale 15, a start of 10:00 moves back to
      // 09:55, so the working start is 10:15. The duration grows by the same 5 minutes.
      if (e.ResizedSide == ResizedSide.AtStartTime)
      {
        var totalMinutes = sourceItem.Preparation % timeScale;
        if (totalMinutes != 0)
        {
          e.EditedAppointment.Start = e.EditedAppointment.Start.AddMinutes(-totalMinutes);
          e.EditedAppointment.Duration = e.EditedAppointment.Duration.Add(TimeSpan.FromMinutes(totalMinutes));
        }
      }
    }

    /// <summary>
    ///   Событие открытия меню для линейки.
    /// </summary>
    public event EventHandler<EventArgs> ShowRulerMenu;

    /// <summary>
    ///   Событие открытия меню для интервала.
    /// </summary>
    public event EventHandler<AppointmentEventAgrs> ShowAppointmentMenu;

    /// <summary>
    ///   Событие открытия меню по умолчанию.
    /// </summary>
    public event EventHandler<EventArgs> ShowDefaultMenu;

    /// <summary>
    ///   Событие удаления элемента.
    /// </summary>
    public event EventHandler<CancelEventAgrs> AppointmentDeleting;

    /// <summary>
    ///   Событие открытия данных элемента.
    /// </summary>
    public event EventHandler<AppointmentEventAgrs> AppointmentDoubleClick;

    /// <summary>
    ///   Событие выбор интервала.
    /// </summary>
    public event EventHandler<AppointmentEventAgrs> AppointmentSelect;

    /// <summary>
    ///   Событие изменения интервала.
    /// </summary>
    public event EventHandler<MoveOrResizeAppointmentEventAgrs> UpdateAppointment;

    /// <summary>
    ///   Событие загрузки данных.
    /// </summary>
    public event EventHandler<LoadAppointmentsEventAgrs> LoadAppointments;

    private void OnAppointmentDoubleClick(CalendarControl.Item item)
    {
      AppointmentDoubleClick?.Invoke(this, new AppointmentEventAgrs(item));
    }

    private void OnLoadAppointments(LoadAppointmentsEventAgrs e)
    {
      // The range is stored only when a subscriber exists. With none, the print range keeps its
      // previous or initial value.
      var loadAppointments = this.LoadAppointments;
      if (loadAppointments != null)
      {
        this.availableDataFrom = e.StartDate.Date;
        this.availableDataTo = e.EndDate.Date;
        loadAppointments(this, e);
      }
    }

    private void OnShowRulerMenu()
    {
      ShowRulerMenu?.Invoke(this, EventArgs.Empty);
    }

    private void OnShowAppointmentMenu(CalendarControl.Item item)
    {
      ShowAppointmentMenu?.Invoke(this, new AppointmentEventAgrs(item));
    }

    private void OnAppointmentSelect(CalendarControl.Item item)
    {
      AppointmentSelect?.Invoke(this, new AppointmentEventAgrs(item));
    }

    private void OnShowDefaultMenu()
    {
      ShowDefaultMenu?.Invoke(this, EventArgs.Empty);
    }

    private void OnMoveOrResizeAppointment(MoveOrResizeAppointmentEventAgrs agrs)
    {
      UpdateAppointment?.Invoke(this, agrs);
    }

    private void OnAppointmentDeleting(CancelEventAgrs e)
    {
      AppointmentDeleting?.Invoke(this, e);
    }

    /// <summary>
    ///   Элемент управления для расписания.
    /// </summary>
    public Control ContainerControl => _containerControl;

    /// <summary>
    ///   Приведен ли управляющий элемент к виду только для чтения.
    /// </summary>
    public bool IsReadOnly
    {
      // Disabling the container blocks input to the scheduler and the navigator together.
      set => _containerControl.Enabled = !value;
    }

    /// <summary>
    ///   Дата на которую выделен диапазон.
    /// </summary>
    public DateTime SelectedDate
    {
      get => _selectedDate;
      set
      {
        // The value is stored exactly as given. The selection handler, by contrast, stores only
        // the date part.
        _schedulerControl.Start = value;
        _selectedDate = value;
      }
    }

    /// <summary>
    ///   Дата и время окончания выбранного диапазона.
    /// </summary>
    public DateTime SelectionEndDate
    {
      get
      {
        // When both ends fall on midnight, as for a whole-day selection, the end goes through the
        // same UnFixMultiDayAppointmentEndDate conversion used for all-day appointments on resize
        // and drop.
        if (_selectionEndDate.IsDateOnly() && _selectionStartDate.IsDateOnly())
        {
          return _selectionEndDate.UnFixMultiDayAppointmentEndDate();
        }

        return _selectionEndDate;
      }
    }

    /// <summary>
    ///   Дата и время начала выбранного диапазона.
    /// </summary>
    public DateTime SelectionStartDate => _selectionStartDate;

    /// <summary>
    /// Получить или задать масштаб.
    /// </summary>
    public CalendarControl.MinuteMode TimeScaleMode
    {
      get => _timeScaleMode;
      set
      {
        _timeScaleMode = value;
        UpdateTimeScaleMode(value);
      }
    }

    /// <summary>
    /// Текущий режим вида.
    /// </summary>
    public CalendarControl.DayMode ViewMode
    {
      get => _viewMode;

      set
      {
        _viewMode = value;
        UpdateViewMode(value);
      }
    }

    /// <summary>
    ///   Первый видимый интервал.
    /// </summary>
    public TimeSpan VisibleAreaStartTime
    {
      // The getter reads only the day view. The setter writes both the day view and the work-week
      // view, so switching between them keeps the same top row.
      get => _schedulerControl.DayView.TopRowTime;
      set
      {
        _schedulerControl.DayView.TopRowTime = value;
        _schedulerControl.WorkWeekView.TopRowTime = value;
      }
    }

    /// <summary>
    ///   Показывать ли календарь.
    /// </summary>
    public bool DateNavigatorVisible
    {
      get => _dateNavigatorVisible;
      set
      {
        _dateNavigatorVisible = value;
        _dateNavigator.Visible = value;
        // The scheduler's width is recomputed so it fills or frees the navigator's space.
        RefreshSchedulerControlSize();
      }
    }

    private void OnSchedulerControlDragEnter(object sender, DragEventArgs e)
    {
      // Hover only checks names, passing false, so no portal item is opened until the actual drop.
      if (GetiCalFileName(e.Data, false).IsEmpty())
      {
        return;
      }

      e.Effect = DragDropEffects.Copy;
    }

    /// <summary>
    /// Returns the path to import, or null. Two sources are accepted. The first is an
    /// Explorer-style file drop of exactly one path ending in ".ics". The second is a portal
    /// document from this same portal (matching GUID) with exactly one selected ".ics" item. The
    /// extension check is a plain EndsWith, so a differently cased extension is rejected. For a
    /// portal item during hover, only its name is returned. On drop, a local copy is fetched.
    /// </summary>
    private string GetiCalFileName(IDataObject dataObject, bool isForDrop)
    {
      if (dataObject.GetDataPresent(DataFormats.FileDrop))
      {
        var files = (string[])dataObject.GetData(DataFormats.FileDrop, false);
        if (files.Length != 1)
        {
          return null;
        }

        var fileName = files[0];
        if (!fileName.EndsWith(iCalFileExt))
        {
          return null;
        }

        return fileName;
      }

      if (!(dataObject is PortalDocumentDataObject portalDocument))
      {
        return null;
      }

      if (portalDocument.PortalGuid != this._portal.GUID)
      {
        return null;
      }

      var selectedItems = portalDocument.SelectedItems.ToList();
      if (selectedItems.Count != 1)
      {
        return null;
      }

      var selectedItem = selectedItems[0];
      if (!selectedItem.FileName.EndsWith(iCalFileExt))
      {
        return null;
      }

      if (isForDrop == false)
      {
        return selectedItem.FileName;
      }

      return GetPortalDocumentFileName(selectedItem);
    }

    private string GetPortalDocumentFileName(PortalDocumentDataObject.SelectedItem selectedItem)
    {
      try
      {
        // The item is opened for write and closed in the finally block whenever it is still open.
        // Any failure, including the item not being an AttachmentItem, yields null, so the drop
        // then does nothing.
        var item = _portal.OpenItem(selectedItem.PortalFileId, selectedItem.PortalFileBoid, BusinessItem.OpenStyle.OpenForWrite);
        try
        {
          return ((AttachmentItem)item).GetDocumentCopy();
        }
        finally
        {
          if (!item.IsClosed)
          {
            item.Close();
          }
        }
      }
      catch
      {
        return null;
      }
    }

    private void OnSchedulerControlDragDrop(object sender, DragEventArgs e)
    {
      var fileName = this.GetiCalFileName(e.Data, true);
      if (fileName.IsEmpty())
      {
        return;
      }

      // The wizard is created through the portal, given the file path and shown. The import itself
      // happens in the wizard.
      var wizard = (IImportWizard)_portal.CreateItem(Business.Constants.Activities.Objects.ImportAppointmentsWizard.Guid, false);
      wizard.FilePath = fileName;
      wizard.Show();
    }

    /// <summary>
    /// Задать тайм интервал.
    /// </summary>
    /// <param name="cellBackgroundInfo">Информация для ячейки.</param>
    /// <param name="image">Изображение для ячейки.</param>
    /// <param name="indication">Информация о выбранном индикаторе.</param>
    public void AddTimeRange(
      CalendarControl.CellBackgroundInfo cellBackgroundInfo,
      Image image,
      CalendarIndication indication)
    {
      _timeCellAndDayHeaderRenderer.AddTimeRange(cellBackgroundInfo, image, indication);
    }

    /// <summary>
    /// Снять выделение со всех элементов и ячеек.
    /// </summary>
    public void ClearSelectedItems()
    {
      _schedulerControl.SelectedAppointments.Clear();
    }

    /// <summary>
    /// Удалить все тайм интервалы.
    /// </summary>
    public void ClearTimeRange()
    {
      _timeCellAndDayHeaderRenderer.ClearTimeRange();
    }

    /// <summary>
    /// Освободить ресурсы вложенных элементов.
    /// </summary>
    public void Dispose()
    {
      // The renderers are released before the controls they were built with. The storage used by
      // the scheduler is released last.
      _appointmentRenderer.Dispose();
      _timeCellAndDayHeaderRenderer.Dispose();
      _containerControl.Dispose();
      _schedulerControl.Dispose();
      _dateNavigator.Dispose();
      _schedulerStorage.Dispose();
    }

    /// <summary>
    /// Загрузить элементы.
    /// </summary>
    /// <param name="items">Список элементов.</param>
    public void LoadItems(List<CalendarControl.Item> items)
    {
      var service = _schedulerControl.Services.SchedulerState;
      // If the user is dragging, resizing, editing in place, or has a modal form or popup menu
      // open, the load is skipped entirely. Replacing appointments would pull them out from under
      // that interaction. The items are not kept for a later retry.
      var isInUse = service.AreAppointmentsDragged ||
        service.IsAnimationActive ||
        service.IsAppointmentResized ||
        service.IsInplaceEditorOpened ||
        service.IsModalFormOpened ||
        service.IsPopupMenuOpened;

      if (isInUse)
      {
        return;
      }

      try
      {
        var appointments = new List<Appointment>(items.Count);
        foreach (var item in items)
        {
          var appointment = _schedulerStorage.CreateAppointment(AppointmentType.Normal);
          _schedulerStorage.SetAppointmentId(appointment, item.ID);

          // Widens the span by preparation and postprocessing, the inverse of the conversion in
          // the tooltip and in the resize and drop handlers. For example, an item at 09:00-11:00
          // with preparation 15 and postprocessing 30 is shown as 08:45-11:30.
          var workStartDateTime = item.StartDateTime.AddMinutes(-item.Preparation);
          var workEndDateTime = item.EndDateTime.AddMinutes(item.Postprocessing);
          appointment.Start = workStartDateTime;

          appointment.End = workEndDateTime;
          // All-day items also get their end passed through FixMultiDayAppointmentEndDate. The
          // same conversion is undone when such an appointment is resized or dropped.
          if (item.IsAllDay)
          {
            appointment.End = workEndDateTime.FixMultiDayAppointmentEndDate();
            appointment.AllDay = true;
          }

          appointment.Subject = item.Text;
          appointment.SetSourceItem(item);
          appointments.Add(appointment);
        }

        // All appointments are built first. Clearing and re-adding then happen in one update
        // batch, so the control redraws once.
        _schedulerStorage.BeginUpdate();

        _schedulerStorage.Appointments.Clear();
        _schedulerStorage.Appointments.AddRange(appointments.ToArray());
      }
      finally
      {
        _schedulerStorage.EndUpdate();
      }

      // The first load reveals the scheduler, which the constructor created hidden.
      if (_schedulerControl.Visible == false)
      {
        _schedulerControl.Visible = true;
      }
    }

    /// <summary>
    /// Открыть страницу предварительного просмотра перед печатью.
    /// </summary>
    public void ShowPrintPreview()
    {
      var printPreviewHelper = new PrintPreviewHelper(_schedulerControl);
      printPreviewHelper.RangeRestrictionText = _portal.Translation.GetTranslationText("Scheduler.PrintSetupRangeInfoLabelText");
      // Printing is limited to the date range last requested through LoadAppointments.
      printPreviewHelper.SetAvailableRange(availableDataFrom, availableDataTo);
      printPreviewHelper.Show();
    }

    /// <summary>
    /// Обновить информацию.
    /// </summary>
    /// <param name="ids">Список уникальных номеров.</param>
    public void Refresh(long[] ids)
    {
      if (_isInitializing)
      {
        return;
      }

      // Sends both the navigator's interval and the active view's visible interval. The ids are
      // passed through unchanged and are null when called from a visible-interval change.
      var visibleIntervals = _schedulerControl.ActiveView.GetVisibleIntervals();
      var interval = _dateNavigator.GetController().GetInterval();
      OnLoadAppointments(new LoadAppointmentsEventAgrs(interval.Start, interval.End, visibleIntervals.Start, visibleIntervals.End, ids));
    }

    /// <summary>
    /// Задать место и размер для диаграммы.
    /// </summary>
    /// <param name="position">Местоположение.</param>
    /// <param name="size">Размер.</param>
    public void Resize(Point position, Size size)
    {
      _containerControl.Location = position;
      _containerControl.Size = size;
      RefreshSchedulerControlSize();
    }

    private void OnSchedulerControlClick(object sender, EventArgs e)
    {
      // Reports the first selected appointment's item, or null when the click selected no
      // appointment.
      if (this._schedulerControl.SelectedAppointments.Any())
      {
        var appointment = this._schedulerControl.SelectedAppointments.First();
        OnAppointmentSelect(appointment.GetSourceItem());
      }
      else
      {
        OnAppointmentSelect(null);
      }
    }

    private void OnSchedulerControlMouseDoubleClick(object sender, MouseEventArgs e)
    {
      // With a selected appointment, only AppointmentDoubleClick fires. Otherwise it fires with
      // null, and a double click in the month view then switches to the day view.
      if (this._schedulerControl.SelectedAppointments.Any())
      {
        var appointment = this._schedulerControl.SelectedAppointments.First();
        OnAppointmentDoubleClick(appointment.GetSourceItem());
        return;
      }
      else
      {
        OnAppointmentDoubleClick(null);
      }

      if (this._schedulerControl.ActiveViewType == SchedulerViewType.Month)
      {
        _schedulerControl.ActiveViewType = SchedulerViewType.Day;
      }
    }

    private void OnSchedulerControlPopupMenuShowing(object sender, PopupMenuShowingEventArgs e)
    {
      // The control's built-in entries are removed, so the menu holds only what the handlers of
      // the raised events add. For an appointment menu with nothing selected, and for any other
      // menu id, no event is raised.
      e.Menu.Items.Clear();

      switch (e.Menu.Id)
      {
        case SchedulerMenuItemId.RulerMenu:
          OnShowRulerMenu();
          break;
        case SchedulerMenuItemId.AppointmentMenu:
          if (this._schedulerControl.SelectedAppointments.Any())
          {
            var appointment = this._schedulerControl.SelectedAppointments.First();
            OnShowAppointmentMenu(appointment.GetSourceItem());
          }
          break;
        case SchedulerMenuItemId.DefaultMenu:
          OnShowDefaultMenu();
          break;
      }
    }

    private void OnSchedulerControlSelectionChanged(object sender, EventArgs e)
    {
      _selectedDate = _schedulerControl.SelectedInterval.Start.Date;
      _selectionStartDate = _schedulerControl.SelectedInterval.Start;
      _selectionEndDate = _schedulerControl.SelectedInterval.End;
    }

    private void OnSchedulerControlVisibleIntervalChanged(object sender, EventArgs e)
    {
      // Passing null ids asks for a reload of the newly visible range.
      Refresh(null);
    }

    private void OnSchedulerStorageAppointmentDeleting(object sender, PersistentObjectCancelEventArgs e)
    {
      var agrs = new CancelEventAgrs();
      OnAppointmentDeleting(agrs);

      // Copying Cancel back lets any AppointmentDeleting subscriber stop the deletion in the
      // storage.
      e.Cancel = agrs.Cancel;
    }

    private void RefreshSchedulerControlSize()
    {
      var size = _containerControl.Size;
      var dateNavigatorWidth = 0;
      if (_dateNavigator.Visible)
      {
        dateNavigatorWidth = _dateNavigator.Size.Width;
      }

      // The scheduler gets the container width minus the navigator width when the navigator is
      // visible. For example, a container 800 wide with a navigator 200 wide leaves 600.
      _schedulerControl.Size = new Size(size.Width - dateNavigatorWidth, size.Height);
    }

    private void UpdateTimeScaleMode(CalendarControl.MinuteMode value)
    {
      switch (value)
      {
        case CalendarControl.MinuteMode.Time15:
          // The day view and the work-week view always share one scale. Any unlisted mode falls
          // back to 15 minutes.
          _schedulerControl.DayView.TimeScale = _schedulerControl.WorkWeekView.TimeScale = TimeSpan.FromMinutes(15);
          break;

        case CalendarControl.MinuteMode.Time30:
          _schedulerControl.DayView.TimeScale = _schedulerControl.WorkWeekView.TimeScale = TimeSpan.FromMinutes(30);
          break;

        case CalendarControl.MinuteMode.Time60:
          _schedulerControl.DayView.TimeScale = _schedulerControl.WorkWeekView.TimeScale = TimeSpan.FromMinutes(60);
          break;

        default:
          _schedulerControl.DayView.TimeScale = _schedulerControl.WorkWeekView.TimeScale = TimeSpan.FromMinutes(15);
          break;
      }
    }

    /// <summary>
    /// Maps each listed mode to its number of days. Any other value throws
    /// ArgumentOutOfRangeException.
    /// </summary>
    private int ViewModeToDayCount(CalendarControl.DayMode value)
    {
      switch (value)
      {
        case CalendarControl.DayMode.Days5:
          return 5;
        case CalendarControl.DayMode.Days7:
          return 7;
        case CalendarControl.DayMode.Days31:
          return 31;
        case CalendarControl.DayMode.Day1:
          return 1;
        default:
          throw new ArgumentOutOfRangeException(nameof(value), value, null);
      }
    }

    /// <summary>
    /// Days5 and Days7 both use the work-week view and differ only in ShowFullWeek. Days31 uses the
    /// month view. Day1 and any other value use the day view.
    /// </summary>
    private void UpdateViewMode(CalendarControl.DayMode value)
    {
      switch (value)
      {
        case CalendarControl.DayMode.Days5:
          _schedulerControl.ActiveViewType = SchedulerViewType.WorkWeek;
          _schedulerControl.Views.WorkWeekView.ShowFullWeek = false;
          break;

        case CalendarControl.DayMode.Days7:
          _schedulerControl.ActiveViewType = SchedulerViewType.WorkWeek;
          _schedulerControl.Views.WorkWeekView.ShowFullWeek = true;
          break;

        case CalendarControl.DayMode.Days31:
          _schedulerControl.ActiveViewType = SchedulerViewType.Month;
          break;

        default:
          _schedulerControl.ActiveViewType = SchedulerViewType.Day;
          break;
      }
    }

    /// <summary>
    /// Implements ISupportInitialize. Between this call and EndInit, Refresh returns at once.
    /// </summary>
    public void BeginInit()
    {
      _isInitializing = true;
    }

    public void EndInit()
    {
      // Clearing the flag does not trigger a load. The next Refresh or visible-interval change
      // does.
      _isInitializing = false;
    }
  }
}
