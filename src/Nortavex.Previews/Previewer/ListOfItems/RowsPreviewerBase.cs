/*
 * Adds conditional formatting and row-cell click actions to list previews. InitView runs the base
 * column setup first, then registers one format rule per configured rule and wires any
 * RowCellClickAction entries to ExecuteAction.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using Nortavex.Controls.ListOfItems;
using Nortavex.Previews.Models;
using Nortavex.Utils;

namespace Nortavex.Previews.Previewer.ListOfItems
{
    abstract class RowsPreviewerBase<TViewListInfo, TRowsView> : ListPreviewerBase<TViewListInfo, TRowsView>
        where TViewListInfo : ViewRowsInfo
        where TRowsView : IRowsView
    {
        /// <summary>
        /// Used when an action sets no Clicks, so such actions need at least a double click.
        /// </summary>
        const int DefaultRowClicksAction = 2;

        public RowsPreviewerBase(TRowsView view) : base(view)
        {
        }

        protected override void InitView()
        {
            base.InitView();

            InitFormatRules();

            InitActions();
        }

        private void InitFormatRules()
        {
            if(ViewType.FormatRules.IsEmpty())
            {
                return;
            }

            // Rules are copied field by field and added in configuration order.
            foreach (var formatRule in ViewType.FormatRules)
            {
                AddFormatRuleInfo addFormatRuleInfo = new AddFormatRuleInfo
                {
                    FieldName = formatRule.FieldName,
                    ApplyToRow = formatRule.ApplyToRow,
                    PredefinedName = formatRule.PredefinedName,
                    Expression = formatRule.Expression
                };

                View.AddFormatRule(addFormatRuleInfo);
            }
        }

        /// <summary>
        /// Only RowCellClickAction is recognized; other event names are ignored here.
        /// </summary>
        private void InitActions()
        {
            if (ViewType.Actions.IsEmpty())
            {
                return;
            }

            var actionMethodDictionary = new Dictionary<string, Action<ActionInfo>>
            {
                { "RowCellClickAction", AddRowCellClickAction }
            };

            foreach (var action in ViewType.Actions)
            {
                if (actionMethodDictionary.ContainsKey(action.EventName))
                {
                    actionMethodDictionary[action.EventName](action);
                }
            }
        }

        private void AddRowCellClickAction(ActionInfo actionInfo)
        {
            // Handlers are bound to the action's EventFieldName; only left-button clicks count.
            View.AddRowCellClickAction(actionInfo.EventFieldName, (button, clicks, dataRow) =>
            {
                if (button != MouseButtons.Left)
                {
                    return;
                }

                // The click count must reach the threshold. With Clicks unset the threshold is 2,
                // so a single click is ignored, while a Clicks value of 1 fires on any left click.
                if (clicks < (actionInfo.Clicks ?? DefaultRowClicksAction))
                {
                    return;
                }

                ExecuteAction(actionInfo, dataRow);
            });
        }
    }
}
