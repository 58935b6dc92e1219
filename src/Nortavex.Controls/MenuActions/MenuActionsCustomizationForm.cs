/*
 * A ribbon customization dialog that swaps the stock customization control for a tree list of the
 * menu actions layout. When the dialog initializes, it fetches the layout from the
 * MenuActionsControl and binds it as a tree through the Key and ParentKey fields. Only the Visible
 * column can be edited. Rows without an item are shown in gray italics. When the dialog closes
 * with OK, the same layout object the tree edited is handed to the okAction callback; any other
 * result discards the edits.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using DevExpress.Utils;
using DevExpress.XtraBars.Ribbon;
using DevExpress.XtraEditors;
using DevExpress.XtraTreeList;
using DevExpress.XtraTreeList.StyleFormatConditions;
using Nortavex.Controls.Helpers;

namespace Nortavex.Controls.MenuActions
{
 
  internal class MenuActionsCustomizationForm : RibbonCustomizationForm
  {

    /// <summary>
    /// Gets the very layout instance that was bound to the tree, with the user's edits in it.
    /// </summary>
    private readonly Action<MenuActionsCustomizationLayout> okAction;

    private MenuActionsCustomizationLayout layout;
    private TreeList treeList;

    private readonly IMenuItemInfo fullCollapseInfo;
    private readonly IMenuItemInfo fullExpandInfo;
    private readonly IMenuItemInfo collapseInfo;
    private readonly IMenuItemInfo expandInfo;

    /// <summary>
    /// This is null when the ribbon is not a MenuActionsControl, for example after the
    /// parameterless constructor passes null to the base.
    /// </summary>
    private MenuActionsControl menuActionsControl => RibbonControl as MenuActionsControl;

    /// <summary>
    /// Has no OK callback and no collapse or expand items, so closing it with OK does nothing.
    /// </summary>
    public MenuActionsCustomizationForm()
      : base(null)
    {
      InitializeComponent();
    }

    public MenuActionsCustomizationForm(MenuActionsControl menuActionsControl, Action<MenuActionsCustomizationLayout> okAction, IMenuItemInfo fullCollapseInfo, IMenuItemInfo fullExpandInfo, IMenuItemInfo collapseInfo, IMenuItemInfo expandInfo)
      : base(menuActionsControl)
    {
      InitializeComponent();

      this.okAction = okAction;

      this.fullCollapseInfo = fullCollapseInfo;
      this.fullExpandInfo = fullExpandInfo;
      this.collapseInfo = collapseInfo;
      this.expandInfo = expandInfo;
    }

    protected override void InitDialogBase()
    {
      base.InitDialogBase();

      // The reset button and the stock control are hidden. The tree list takes the control's place
      // by reusing its dock and parent.
      ResetRibbonDropDownButton.Visible = false;
      RibbonCustomizationControl.Visible = false;

      treeList = new TreeList();
      treeList.Dock = RibbonCustomizationControl.Dock;
      treeList.Parent = RibbonCustomizationControl.Parent;

      treeList.OptionsView.ShowColumns = false;
      treeList.OptionsView.ShowHorzLines = false;
      treeList.OptionsView.ShowVertLines = false;
      treeList.OptionsView.ShowIndicator = false;

      // Key and ParentKey let the tree list build its hierarchy from the flat layout list.
      treeList.KeyFieldName = nameof(MenuActionsCustomizationLayoutItem.Key);
      treeList.ParentFieldName = nameof(MenuActionsCustomizationLayoutItem.ParentKey);

      // The Visible column keeps a fixed width and stays editable, while Text is read-only, so the
      // user can only change visibility.
      var visibleColumn = treeList.Columns.AddVisible(nameof(MenuActionsCustomizationLayoutItem.Visible));
      visibleColumn.OptionsColumn.FixedWidth = true;

      var textColumn = treeList.Columns.AddVisible(nameof(MenuActionsCustomizationLayoutItem.Text));
      textColumn.OptionsColumn.ReadOnly = true;
      textColumn.OptionsColumn.AllowEdit = false;

      // AddField adds HasItem as a column the user does not see, but the row rule can still test
      // it. Rows where HasItem is not true get a gray italic font.
      var hasItemColumn = treeList.Columns.AddField(nameof(MenuActionsCustomizationLayoutItem.HasItem));
      var ruleExpression = new FormatConditionRuleExpression();
      ruleExpression.Appearance.Font = new Font(ruleExpression.Appearance.Font, FontStyle.Italic);
      ruleExpression.Appearance.ForeColor = Color.Gray;
      ruleExpression.Expression = $"[{nameof(MenuActionsCustomizationLayoutItem.HasItem)}] <> true";
      var formatRule = new TreeListFormatRule
      {
        Column = hasItemColumn,
        ApplyToRow = true,
        Rule = ruleExpression,
      };
      treeList.FormatRules.Add(formatRule);

      TreeListHelper.InitCollapseExpandMenuItems(treeList, fullCollapseInfo, fullExpandInfo, collapseInfo, expandInfo);

      // The layout is kept in a field so OnFormClosed can pass the edited instance back.
      layout = menuActionsControl.GetMenuActionsCustomizationLayout();
      treeList.DataSource = layout;
    }

    protected override void OnFormClosed(FormClosedEventArgs e)
    {
      base.OnFormClosed(e);

      // Cancel and every other non-OK result skip the callback.
      if (DialogResult != DialogResult.OK) return;

      okAction?.Invoke(layout);
    }

    private void InitializeComponent()
    {
      SuspendLayout();

      IconOptions.Icon = RibbonControl?.FindForm()?.Icon;
      LookAndFeel.UseDefaultLookAndFeel = false;

      ResumeLayout(false);
      PerformLayout();
    }

    /// <summary>
    /// The base is disposed first. The tree list is disposed only on an explicit dispose, not from
    /// a finalizer.
    /// </summary>
    protected override void Dispose(bool disposing)
    {
      base.Dispose(disposing);
      if (!disposing) return;

      // ReSharper disable once UseNullPropagation
      if (treeList != null)
        treeList.Dispose();

      treeList = null;
    }

  }

}
