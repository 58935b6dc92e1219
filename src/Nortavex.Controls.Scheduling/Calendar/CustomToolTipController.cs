/*
 * Builds the hint shown when the pointer rests on a scheduler appointment. OnBeforeShow resolves
 * the appointment under the pointer and sets the title. When the appointment carries a
 * CalendarControl.Item, GetTooltip adds lines for preparation minutes, working time,
 * postprocessing minutes and the item's prefix and postfix texts. The displayed appointment span
 * includes preparation and postprocessing, so GetTooltip removes them to get the working time.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using OblaTec.BW2Browser.Settings;
using DevExpress.Utils;
using DevExpress.XtraScheduler.Drawing;
using Nortavex.Controls.Extensions;

namespace Nortavex.Controls.Calendar
{
  /// <summary>
  ///   Tool tip controller.
  /// </summary>
  public class CustomToolTipController : ToolTipController
  {
    /// <summary>
    ///   Called before show.
    /// </summary>
    /// <param name="e">Event arguments instance containing the event data</param>
    protected override void OnBeforeShow(ToolTipControllerShowEventArgs e)
    {
      // For anything other than an appointment, or a missing or disposed one, the method returns
      // before the base handler runs and leaves the arguments as they were.
      if (!(ActiveObject is AppointmentViewInfo viewInfo))
      {
        return;
      }

      var appointment = viewInfo.Appointment;
      if (appointment == null || appointment.IsDisposed)
      {
        return;
      }

      var sourceItem = appointment.GetSourceItem();
      if (sourceItem == null)
      {
        // An appointment without a source item shows only its own subject as the title and keeps
        // the default tooltip text.
        e.Title = appointment.Subject;
        base.OnBeforeShow(e);
        return;
      }

      e.Title = sourceItem.Subject;
      e.ToolTip = GetTooltip(appointment, sourceItem);
      base.OnBeforeShow(e);
    }

    private static string GetTooltip(DevExpress.XtraScheduler.Appointment appointment, CalendarControl.Item sourceItem)
    {
      // The displayed span is widened by these minutes. For example, a span of 09:00-11:00 with
      // preparation 15 and postprocessing 30 gives a working time of 09:15-10:30.
      var preparationMinute = sourceItem.Preparation;
      var postprocessingMinute = sourceItem.Postprocessing;

      // Просили, чтобы подготовительное и заключительное не пропадало из подсказки при изменении.
      // Поэтому такие расчеты вместо просто appointment.
      var startWorkTime = appointment.Start.AddMinutes(preparationMinute);
      var endWorkTime = appointment.End.AddMinutes(-postprocessingMinute);

      var list = new List<string>();
      if (preparationMinute != 0)
      {
        // TrimEnd drops the trailing space left when PreparationText is empty.
        list.Add($"{preparationMinute} {TextSettings.Instance.Minutes} {sourceItem.PreparationText}".TrimEnd());
      }

      list.Add($"{startWorkTime:HH:mm}-{endWorkTime:HH:mm}");

      if (postprocessingMinute != 0)
      {
        list.Add($"{postprocessingMinute} {TextSettings.Instance.Minutes} {sourceItem.PostprocessingText}".TrimEnd());
      }

      list.Add(sourceItem.PrefixText);
      list.Add(sourceItem.PostfixText);

      // Prefix, postfix and any other blank entries are filtered out here, so each non-empty part
      // sits on its own line.
      return string.Join(Environment.NewLine, list.Where(x => !string.IsNullOrWhiteSpace(x)));
    }
  }
}
