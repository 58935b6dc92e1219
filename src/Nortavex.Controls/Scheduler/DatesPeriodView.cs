/*
 * Builds a dialog for picking a date period: an interval row with a check box and begin and end
 * date editors, then one check box per preset (today, yesterday, tomorrow). Each row is shown only
 * when its flag is set in Model.Layout.Options. All check boxes share one radio group and write
 * the choice into Model.Item.Type, while the date editors are bound directly to Model.Item's
 * dates. Picking a preset clears and disables the date editors, and picking the interval enables
 * them again.
 */
using DevExpress.Utils;
using DevExpress.XtraEditors;
using DevExpress.XtraEditors.Controls;
using DevExpress.XtraEditors.Repository;
using DevExpress.XtraLayout;
using DevExpress.XtraLayout.Utils;
using Nortavex.Controls.ListOfItems.Grid;
using System;
using System.Drawing;
using System.Windows.Forms;

namespace Nortavex.Controls.Scheduler
{
    /// <summary>
    /// Окно выбора периода дат
    /// </summary>
    internal class DatesPeriodView : ModalViewBase<DatesPeriodModelLayout, DatesPeriodModelItem, DatesPeriodModel>
    {
        /// <summary>
        /// Ширина контролов для ввода дат
        /// </summary>
        private const int ControlsWidth = 128;

        /// <summary>
        /// Контрол для данных для начала интервала
        /// </summary>
        private BaseEdit BeginEdit;

        /// <summary>
        /// Контрол данных для конца интервала
        /// </summary>
        private BaseEdit EndEdit;

        /// <summary>
        /// Возвращает значок формы
        /// </summary>
        protected override Icon GetFormIcon()
        {
            return null;
        }

        /// <summary>
        /// Возвращает размер формы
        /// </summary>
        protected override Size GetFormSize()
        {
            //На случай если будут добавленв новые строки в форме
            if (string.IsNullOrEmpty((Model?.Layout)?.FormCaption))
            {
                // Without a form caption there is no title row, so the form is 140 pixels high; a
                // caption adds 20 pixels, giving 160.
                return new Size(370, 140);
            }
            return new Size(370, 160);
        }

        /// <summary>
        /// Возвращает текущий элемент
        /// </summary>
        protected override DatesPeriodModelItem GetItem()
        {
            // Returns the same object the editors are bound to, so it already holds the user's
            // choice and dates.
            return Model.Item;
        }

        /// <summary>
        /// Возвращает определенный пользователем элемент представления по лэйауту
        /// </summary>
        protected override BaseLayoutItem GetLayoutItem(LayoutControl layoutControl)
        {
            // The first borderless group holds the optional caption and the interval row;
            // layoutControlItem tracks the last placed item so each new one is positioned relative
            // to it.
            var itemGroup = layoutControl.AddGroup((BaseLayoutItem)null, InsertType.Bottom);
            itemGroup.GroupBordersVisible = false;

            // Заголовок документа
            LayoutControlItem layoutControlItem = null;
            if (!string.IsNullOrEmpty(Model.Layout.FormCaption))
            {
                LabelControl formCaption = GetLabelControl(Model.Layout.FormCaption);
                layoutControlItem = itemGroup.AddItem("", formCaption, (BaseLayoutItem)null, InsertType.Bottom);
            }


            //Интервал
            if (Model.Layout.Options.HasFlag(DateFilterOptions.Interval))
            {
                // The begin caption labels the interval check box itself; the begin editor goes to
                // its right with its own label hidden, and the end editor goes further right with
                // the end caption.
                var intervalCheckBox = GetCheckEdit(Model.Layout.BeginCaption, DatesPeriodModelItemType.Absolute);
                layoutControlItem = itemGroup.AddItem(Model.Layout.BeginCaption, intervalCheckBox, layoutControlItem, InsertType.Bottom); ;
                BeginEdit = GetDateControl(nameof(DatesPeriodModelItem.BeginDateTime));
                layoutControlItem = itemGroup.AddItem(string.Empty, BeginEdit, layoutControlItem, InsertType.Right);
                // Убираем надпись перед слэшем в дате
                layoutControlItem.TextVisible = false;
                EndEdit = GetDateControl(nameof(DatesPeriodModelItem.EndDateTime));
                itemGroup.AddItem(Model.Layout.EndCaption, EndEdit, layoutControlItem, InsertType.Right);

                // Checking the interval only enables the editors; they are disabled by the preset
                // boxes when one of those gets checked.
                intervalCheckBox.CheckedChanged += (s, e) =>
                {
                    if ((s as CheckEdit).Checked)
                    {
                        IntervalControlsEnabed = true;
                    }
                };
            }

            //Сегодня
            itemGroup = layoutControl.AddGroup(itemGroup, InsertType.Bottom); ;
            // A new borderless group starts the preset rows; each AddItem call returns a fresh
            // empty group below its row, which the next call builds on.
            itemGroup.GroupBordersVisible = false;
            if (Model.Layout.Options.HasFlag(DateFilterOptions.Today))
            {
                itemGroup = AddItem(layoutControl, itemGroup, Model.Layout.TodayCaption, DatesPeriodModelItemType.Today);
            }

            //Вчера
            if (Model.Layout.Options.HasFlag(DateFilterOptions.Yesterday))
            {
                itemGroup = AddItem(layoutControl, itemGroup, Model.Layout.YesterdayCaption, DatesPeriodModelItemType.Yesterday);
            }

            //Завтра
            if (Model.Layout.Options.HasFlag(DateFilterOptions.Tomorrow))
            {
                itemGroup = AddItem(layoutControl, itemGroup, Model.Layout.TomorrowCaption, DatesPeriodModelItemType.Tomorrow);
            }

            //Разделитель
            itemGroup.AddItem((BaseLayoutItem)new EmptySpaceItem(), layoutControlItem, InsertType.Right);

            return layoutControl.AddItem((BaseLayoutItem)new EmptySpaceItem(), itemGroup, InsertType.Bottom);
        }

        /// <summary>
        /// Устанавливает доступность контролов для ввода произвольного интервала
        /// </summary>
        private bool IntervalControlsEnabed
        {
            set
            {
                // When the Interval option is off the date editors are never created, so preset
                // check boxes reach this setter with nothing to change.
                if (EndEdit == null || EndEdit == null)
                {
                    return;
                }
                if (value == true)
                {
                    BeginEdit.Enabled = true;
                    EndEdit.Enabled = true;
                }
                else
                {
                    // Disabling clears both values first, so a preset choice leaves no dates
                    // showing in the editors.
                    BeginEdit.EditValue = null;
                    BeginEdit.Enabled = false;
                    EndEdit.EditValue = null;
                    EndEdit.Enabled = false;
                }
            }
        }

        /// <summary>
        /// Добавляет новый элемент выбора
        /// </summary>
        private LayoutControlGroup AddItem(
            LayoutControl layoutControl, LayoutControlGroup itemGroup, string caption, DatesPeriodModelItemType itemType)
        {
            // GetCheckEdit already stores the item type; this extra handler turns the interval
            // editors off when this preset is checked.
            var checkEdit = GetCheckEdit(caption, itemType);
            checkEdit.CheckedChanged += (s, e) =>
            {
                if ((s as CheckEdit).Checked)
                {
                    IntervalControlsEnabed = false;
                }
            };
            itemGroup = layoutControl.AddGroup(itemGroup, InsertType.Bottom);
            itemGroup.GroupBordersVisible = false;
            var layoutControlItem1 = itemGroup.AddItem(caption, checkEdit, (BaseLayoutItem)null, InsertType.Bottom);
            itemGroup.AddItem((BaseLayoutItem)new EmptySpaceItem(), layoutControlItem1, InsertType.Right);
            itemGroup = layoutControl.AddGroup(itemGroup, InsertType.Bottom);
            itemGroup.GroupBordersVisible = false;
            return itemGroup;
        }

        /// <summary>
        /// Возвращает метку
        /// </summary>
        private LabelControl GetLabelControl(string caption)
        {
            LabelControl documentNumberEdit = new LabelControl()
            {
                Text = caption,
            };
            return documentNumberEdit;
        }

        /// <summary>
        /// Возвращает чекбокс
        /// </summary>
        private CheckEdit GetCheckEdit(string text, DatesPeriodModelItemType value)
        {
            // Starts checked when the item already has this type, so the current Model.Item.Type
            // is shown as selected.
            var checkEdit = new CheckEdit()
            {
                Text = text,
                Properties =
                {
                    CheckBoxOptions =
                    {
                        Style = CheckBoxStyle.SvgCheckBox1
                    }
                },
                Checked = Model.Item.Type == value
            };
            checkEdit.CheckedChanged += (s, e) =>
            {
                // Unchecking is ignored because in the radio group another box is checked at the
                // same time and writes its own value.
                if (!(s as CheckEdit).Checked)
                {
                    return;
                }
                Model.Item.Type = value;
            };
            // All check boxes share radio group index 0, so checking one unchecks the others and
            // only one type can be selected.
            checkEdit.Properties.RadioGroupIndex = 0;
            checkEdit.AutoSizeInLayoutControl = true;
            return checkEdit;
        }

        /// <summary>
        /// Возвращает контрол для ввода даты
        /// </summary>
        private BaseEdit GetDateControl(string propertyName)
        {
            var dateEdit = new DateEdit();
            // WithTime switches both calendar time editing and the mask: "G" shows date and time,
            // and "d" shows the short date, both in the current culture's format.
            dateEdit.Properties.CalendarTimeEditing = Model.Layout.WithTime ? DefaultBoolean.True : DefaultBoolean.False;
            dateEdit.Properties.EditMask = Model.Layout.WithTime ? "G" : "d";
            // The clear button lets the user empty the value, which maps to null in the nullable
            // DateTime property.
            dateEdit.Properties.ShowClear = true;
            dateEdit.Properties.Mask.UseMaskAsDisplayFormat = true;
            // A formatted two-way binding to Model.Item is pushed on each EditValue change rather
            // than on validation.
            dateEdit.DataBindings.Add("EditValue", Model.Item, propertyName, true, DataSourceUpdateMode.OnPropertyChanged);
            // Equal minimum and maximum widths pin the editor to ControlsWidth (128) while keeping
            // its default height.
            dateEdit.MinimumSize = new Size(ControlsWidth, dateEdit.MinimumSize.Height);
            dateEdit.MaximumSize = new Size(ControlsWidth, dateEdit.MaximumSize.Height);
            return dateEdit;
        }


    }
}
