/*
 * Places a navigation control that fills the view above a fixed-height office navigation bar
 * docked at the bottom, and the bar takes its items from the control's nav bar. The bar's context
 * menu is pruned to navigation item entries only. Hovering an item shows a peek form built from
 * the nav bar's groups; picking in that form hides the peek and selects the item. The
 * customization button shows only while the bar has hidden items, and CustomNavBarItem keeps its
 * caption in step with the navigation item's text until Clear detaches it.
 */
using OblaTec.BW2Browser;
using DevExpress.XtraBars.Navigation;
using DevExpress.XtraNavBar;
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace Nortavex.Controls.Explorer
{
    internal class NavigationView : UserControl
    {
        public NavigationControl NavigationControl { get; private set; }
        private CustomOfficeNavigationBar officeNavigationBar;

        public NavigationView()
        {
            InitializeComponent();

            // NavigationControl is created in InitializeComponent, which therefore has to run
            // before this assignment.
            officeNavigationBar.NavigationClient = NavigationControl.NavBarControl;
            officeNavigationBar.PopupMenuShowing += OnOfficeNavigationBarPopupMenuShowing;
        }

        private void InitializeComponent()
        {
            this.officeNavigationBar = new NavigationView.CustomOfficeNavigationBar();
            this.NavigationControl = new NavigationControl();
            ((System.ComponentModel.ISupportInitialize)(this.officeNavigationBar)).BeginInit();
            this.SuspendLayout();
            // 
            // officeNavigationBar
            //
            this.officeNavigationBar.AutoSize = false;
            this.officeNavigationBar.CustomizationButtonVisibility = DevExpress.XtraBars.Navigation.CustomizationButtonVisibility.AlwaysVisible;
            this.officeNavigationBar.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.officeNavigationBar.Location = new System.Drawing.Point(0, 466);
            this.officeNavigationBar.MaximumSize = new System.Drawing.Size(0, 46);
            this.officeNavigationBar.MinimumSize = new System.Drawing.Size(0, 46);
            this.officeNavigationBar.Name = "officeNavigationBar";
            this.officeNavigationBar.Size = new System.Drawing.Size(664, 46);
            this.officeNavigationBar.TabIndex = 4;
            this.officeNavigationBar.Text = "officeNavigationBar";
            this.officeNavigationBar.ViewMode = DevExpress.XtraBars.Navigation.OfficeNavigationBarViewMode.ImageAndText;
            this.officeNavigationBar.PeekFormShowDelay = 100;
            this.officeNavigationBar.AllowItemSelection = true;
            // 
            // NavigationControl
            // 
            this.NavigationControl.Dock = System.Windows.Forms.DockStyle.Fill;
            this.NavigationControl.Location = new System.Drawing.Point(0, 0);
            this.NavigationControl.LookAndFeel.SkinName = "Office 2013";
            this.NavigationControl.LookAndFeel.UseDefaultLookAndFeel = false;
            this.NavigationControl.Name = "navigationControl";
            this.NavigationControl.Size = new System.Drawing.Size(664, 466);
            this.NavigationControl.TabIndex = 5;
            // 
            // NavigationView
            // 
            this.Controls.Add(this.NavigationControl);
            this.Controls.Add(this.officeNavigationBar);
            this.Name = "NavigationView";
            this.Size = new System.Drawing.Size(664, 512);
            ((System.ComponentModel.ISupportInitialize)(this.officeNavigationBar)).EndInit();
            this.ResumeLayout(false);
        }

        private void OnOfficeNavigationBarPopupMenuShowing(object sender, NavigationBarPopupMenuShowingEventArgs e)
        {
            // The index advances only when an item is kept, because after RemoveAt the next item
            // moves into position i. Example with items [nav, other, nav]: i=0 is kept, i=1 is
            // removed, then the second nav moves to index 1 and is kept.
            var i = 0;
            while (i < e.Menu.Items.Count)
            {
                if (e.Menu.Items[i] is OfficeNavigationBar.NavigationMenuItem)
                {
                    i++;
                }
                else
                {
                    e.Menu.Items.RemoveAt(i);
                }
            }
        }

        private class CustomOfficeNavigationBar : OfficeNavigationBar
        {
            private readonly NavigationBarPeekFormHelper helper;
            public CustomOfficeNavigationBar()
            {
                ShowPeekFormOnItemHover = true;
                QueryPeekFormContent += OnQueryPeekFormContent;
                PeekFormSize = new Size(0, 0);

                helper = new NavigationBarPeekFormHelper(this);
                helper.SetPeekFormBehavior(true);
            }

            private void OnQueryPeekFormContent(object sender, QueryPeekFormContentEventArgs e)
            {
                var provider = new NavigationBarPeekFormProvider();
                // The cast holds as long as NavigationClient is the nav bar assigned in the
                // NavigationView constructor.
                e.Control = provider.GetPeekFormContent(e.Item, ((NavBarControl)NavigationClient).Groups, () =>
                {
                    HidePeekForm();
                    e.Item.Select();
                });

            }

            protected override void OnPaint(PaintEventArgs e)
            {
                // Visibility is recomputed on every paint, so it follows items hidden or restored
                // since the last paint.
                RefreshCustomizationButton();
                base.OnPaint(e);
            }

            private void RefreshCustomizationButton()
            {
                CustomizationButtonVisibility = GetHiddenItems().Count == 0 ?
                    CustomizationButtonVisibility.AlwaysHidden :
                    CustomizationButtonVisibility.AlwaysVisible;
            }

            protected override void Dispose(bool disposing)
            {
                if (disposing)
                {
                    // Turns off the peek form behavior that the constructor enabled, before base
                    // disposal.
                    helper.SetPeekFormBehavior(false);
                }
                base.Dispose(disposing);
            }
        }
    }

    internal class CustomNavBarItem : NavBarItem
    {
        public NavigationItemInfo NavigationItem { get; private set; }

        public CustomNavBarItem(NavigationItemInfo navigationItem)
        {
            NavigationItem = navigationItem;
            AllowHtmlString = DevExpress.Utils.DefaultBoolean.True;
            this.Caption = navigationItem.Text;
            // The caption may contain HTML, so the hint is the text with the group name in
            // parentheses, with HTML stripped.
            this.Hint = TextConverter.ExtractTextFromHTML(navigationItem.Text + " (" + navigationItem.GroupName + ")");
            this.ImageOptions.SmallImage = navigationItem.Image;
            // Only Clear removes this subscription.
            NavigationItem.OnTextChanged += OnNavigationItemTextChanged;
        }

        public void Clear()
        {
            if (NavigationItem == null) return;

            NavigationItem.OnTextChanged -= OnNavigationItemTextChanged;
            NavigationItem = null;
        }

        private void OnNavigationItemTextChanged(string value)
        {
            // Text changes are ignored while the item belongs to no nav bar.
            NavBarControl navBar = base.NavBar;
            if (navBar == null) return;
            // Runs on the nav bar's thread. It updates the navigation item's text as well as the
            // caption, then has the nav bar update its navigation client items.
            navBar.SafeInvoke(c =>
            {
                if (NavigationItem != null)
                    NavigationItem.Text = value;
                Caption = value;
                UpdateNavigationClientItems();
            }, true);
        }
    }


}
