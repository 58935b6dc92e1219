/*
 * Gives desk widget controllers shared item actions, date-range filter captions and per-user
 * widget settings. Finish, remind and open each load a business item from the desk entry's ItemId
 * (Id and Boid) before acting on it. Create starts a new item from the GUID that a subclass
 * supplies. Settings are stored as one XML string under a caller-chosen key. The Save and Get
 * methods must use the same key for a round trip. The async action methods do all of their work
 * synchronously and then await an already completed task.
 */
using System;
using System.Collections.Generic;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using Nortavex.ObjectModel;
using Nortavex.Controls.Explorer.DesktopItemViews;
using Nortavex.Controls.Explorer;
using System.Drawing;
using Nortavex.Business.CRM.Activity;
using Nortavex.Utils;
using Nortavex.BW2Client.Extensions;
using System.Threading.Tasks;
using System.IO;
using DateRangeFilter = Nortavex.Controls.Explorer.DesktopItemViews.FiltersKind.DateRangeFilter;

namespace Nortavex.Business.Common.Explorer.DesktopItemControllers
{
    abstract class MyDeskBaseController<TDeskViewInfo, TDesktopBaseItemInfo> : DesktopItemBaseController<TDeskViewInfo> where TDeskViewInfo : DesktopItemViewInfo where TDesktopBaseItemInfo : DesktopBaseItemInfo
    {
        /// <summary>
        /// Subclasses return the business object GUID that CreateItem uses for new items.
        /// </summary>
        protected abstract string ItemBOGuid { get; }
        public async Task FinishItem(IInteractive interactive, TDesktopBaseItemInfo deskItem)
        {
            var item = BusinessItem.OpenItem(deskItem.ItemId.Id, deskItem.ItemId.Boid, BusinessItem.OpenStyle.Normal);
            try
            {
                ((OblaTec.BusinessSuite.Activities.ActivityBase)item).MarkComplete();
                // The finally block runs CloseItemIfOpen even when MarkComplete or the save
                // throws, so a failure does not leave the item open.
                item.SaveAndClose();
            }
            finally
            {
                BusinessItem.CloseItemIfOpen(item);
            }

            // This has no asynchronous work. It only lets the method match the Task-returning
            // signature.
            await Task.CompletedTask;
        }
        public async Task RemindItem(IInteractive interactive, TDesktopBaseItemInfo deskItem)
        {
            var item = BusinessItem.OpenItem(deskItem.ItemId.Id, deskItem.ItemId.Boid, BusinessItem.OpenStyle.Normal);
            try
            {
                (item as IReminderActivityItem).Snooze(15);
                // The snooze follows the same pattern as FinishItem: save and close, with
                // CloseItemIfOpen in the finally block if anything throws.
                item.SaveAndClose();
            }
            finally
            {
                BusinessItem.CloseItemIfOpen(item);
            }

            await Task.CompletedTask;
        }
        public async Task OpenItem(IInteractive interactive, TDesktopBaseItemInfo deskItem)
        {
            var item = BusinessItem.OpenItem(deskItem.ItemId.Id, deskItem.ItemId.Boid, BusinessItem.OpenStyle.Normal);
            // Unlike Finish and Remind, the item is shown and left open for the user.
            item.Show();
            await Task.CompletedTask;
        }
        public async Task CreateItem(IInteractive interactive)
        {
            var item = BusinessItem.CreateItem(ItemBOGuid, false);
            item.Show();
            await Task.CompletedTask;
        }

        /// <summary>
        /// Each call builds a new dictionary with four entries. Each entry pairs a 16x16 portal
        /// image with translated text for its date range.
        /// </summary>
        public Dictionary<DateRangeFilter, CaptionInfo> GetDefaultFilters()
        {
            return new Dictionary<DateRangeFilter, CaptionInfo>
            {
                {
                    DateRangeFilter.Today,
                    new CaptionInfo
                    {
                        Image = BusinessItem.Portal.Images.GetImage("ClbAppointmentsDay",
                                new Size(16, 16)),
                        Text = BusinessItem.Portal.Translation.GetTranslationText("Today")
                    }
                },
                {
                    DateRangeFilter.ThisWeek,
                    new CaptionInfo
                    {
                        Image = BusinessItem.Portal.Images.GetImage("ClbAppointmentsWeek",
                                new Size(16, 16)),
                        Text = BusinessItem.Portal.Translation.GetTranslationText("ThisWeek")
                    }
                },
                {
                    DateRangeFilter.NextWeek,
                    new CaptionInfo
                    {
                        Image = BusinessItem.Portal.Images.GetImage("ClbAppointmentNextWeek",
                                new Size(16, 16)),
                        Text = BusinessItem.Portal.Translation.GetTranslationText("NextWeek")
                    }
                },
                {
                    DateRangeFilter.LaterNextWeek,
                    new CaptionInfo
                    {
                        Image = BusinessItem.Portal.Images.GetImage("ClbAppointmentsAll",
                                new Size(16, 16)),
                        Text = BusinessItem.Portal.Translation.GetTranslationText("LaterNextWeek")
                    }
                }
            };
        }

        /// <summary>
        /// The new() constraint allows a default instance to be returned when nothing usable is
        /// stored.
        /// </summary>
        internal TWidgetController GetWidgetSettings<TWidgetController>(string widgetSettingsKey) where TWidgetController : new()
        {
            TWidgetController widgetSettings = new TWidgetController();
            try
            {
                // The stream is expected to hold one length-prefixed string, as written by
                // SaveWidgetSettings, which is then deserialized from XML.
                BusinessItem.UserSettings.LoadUserSetting(widgetSettingsKey, stream =>
               {
                   using (var binaryReader = new BinaryReader(stream))
                   {
                       TWidgetController settingsFromStorage = XmlSerializationExtensions.Deserialize<TWidgetController>(binaryReader.ReadString());
                       // A null deserialization result keeps the default instance instead of
                       // returning null.
                       if (settingsFromStorage != null)
                           widgetSettings = settingsFromStorage;
                   }
               });
            }
            catch { }
            return widgetSettings;
        }

        internal void SaveWidgetSettings<TWidgetController>(TWidgetController widgetSettings, string widgetSettingsKey)
        {
            // A null settings object writes nothing, so whatever is already stored under the key
            // is left unchanged.
            if (widgetSettings == null)
                return;
            BusinessItem.UserSettings.SaveUserSetting(widgetSettingsKey, stream =>
            {
                using (var binaryWriter = new BinaryWriter(stream))
                    binaryWriter.Write(XmlSerializationExtensions.Serialize(widgetSettings, false) + string.Empty);
            });

        }
    }
}
