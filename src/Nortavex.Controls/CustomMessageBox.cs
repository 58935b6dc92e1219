/*
 * Builds and shows a translated, styled message dialog on a DevExpress layout. Init takes the
 * title, icon and colors from the business item's portal and application. InitMessageControl
 * measures the message and places it, with the style image, in a scrolling panel at the top.
 * InitButtons then lays out a button row at the bottom, using the button set from buttonsFactory.
 * Each button writes its MessageBoxButton into Result and closes the form. InitMessageControl must
 * run before InitButtons, because the spacing of the button row reads the text size it measures.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Controls.ui;
using OblaTec.BW2Browser.Forms;
using OblaTec.BW2Browser.Infos;

using DevExpress.Utils;
using DevExpress.Utils.Text;
using DevExpress.XtraEditors;
using DevExpress.XtraLayout;
using DevExpress.XtraLayout.Utils;
using DevExpress.LookAndFeel;

using Nortavex.BW2Client.Extensions;
using Nortavex.Controls.Label;

namespace Nortavex.Controls
{
	internal class CustomMessageBox : XtraForm, ICustomMessageBox
	{
		/// <summary>
		/// Image key for each dialog style, used for both the form icon and the image beside the
		/// message; a style missing here makes Init throw KeyNotFoundException.
		/// </summary>
		private readonly IDictionary<MessageBoxStyle, string> iconNames = new Dictionary<MessageBoxStyle, string>
		{
			{ MessageBoxStyle.Information, "msgbox4" },
			{ MessageBoxStyle.Exclamation, "msgbox1" },
			{ MessageBoxStyle.Critical, "msgbox2" },
			{ MessageBoxStyle.Question, "msgbox3" },
		};
		/// <summary>
		/// Each entry builds a new button set bound to the given form, so click handlers set that
		/// form's Result; Buttons(1) makes the second button (Cancel or No) the active control,
		/// while the other sets leave the index at -1 and activate none.
		/// </summary>
		private readonly IDictionary<MessageBoxButtonStyle, Func<CustomMessageBox, Buttons>> buttonsFactory =
			new Dictionary<MessageBoxButtonStyle, Func<CustomMessageBox, Buttons>>
		{
			{
				MessageBoxButtonStyle.OKOnly,
				(owner) => new Buttons
				{
					new Button("ok", owner, MessageBoxButton.OK)
				}
			},
			{
				MessageBoxButtonStyle.OKCancel,
				(owner) => new Buttons
				{
					new Button("ok", owner, MessageBoxButton.OK),
					new Button("cancel", owner, MessageBoxButton.Cancel),
				}
			},
			{
				MessageBoxButtonStyle.OkCancel_DefaultCancel,
				(owner) => new Buttons(1)
				{
					new Button("ok", owner, MessageBoxButton.OK),
					new Button("cancel", owner, MessageBoxButton.Cancel),
				}
			},
			{
				MessageBoxButtonStyle.YesNo,
				(owner) => new Buttons
				{
					new Button("yes", owner, MessageBoxButton.Yes),
					new Button("no", owner, MessageBoxButton.No),
				}
			},
			{
				MessageBoxButtonStyle.YesNoCancel,
				(owner) => new Buttons
				{
					new Button("yes", owner, MessageBoxButton.Yes),
					new Button("no", owner, MessageBoxButton.No),
					new Button("cancel", owner, MessageBoxButton.Cancel)
				}
			},
			{
				MessageBoxButtonStyle.YesNoCancel_DefaultNo,
				(owner) => new Buttons(1)
				{
					new Button("yes", owner, MessageBoxButton.Yes),
					new Button("no", owner, MessageBoxButton.No),
					new Button("cancel", owner, MessageBoxButton.Cancel)
				}
			},
			{
				MessageBoxButtonStyle.YesNoCancelYesToAllNoToAll,
				(owner) => new Buttons
				{
					new Button("yes", owner, MessageBoxButton.Yes),
					new Button("yes to all", owner, MessageBoxButton.YesToAll),
					new Button("no", owner, MessageBoxButton.No),
					new Button("no to all", owner, MessageBoxButton.NoToAll),
					new Button("cancel", owner, MessageBoxButton.Cancel)
				}
			}
		};
		
		/// <summary>
		/// Written by InitMessageControl and read by InitButtons to decide whether a gap row goes
		/// above the buttons.
		/// </summary>
		private System.Drawing.Size textSize;
		/// <summary>
		/// A short message still gets a panel at least 360 wide and 25 high.
		/// </summary>
		private Size minimumTextSize = new Size(360, 25);
		/// <summary>
		/// Caps the message panel and is the width limit for measuring the text; taller content
		/// scrolls because the panel has AutoScroll.
		/// </summary>
		private Size maximumTextSize = new Size(600, 600);
		
		private System.ComponentModel.IContainer components = null;
		private DevExpress.XtraLayout.LayoutControl layoutControl;
		private DevExpress.XtraLayout.LayoutControlGroup Root;
		
		public CustomMessageBox()
		{
			this.InitializeComponent();
		}
		
		public Form Instance
		{ get { return this; } }
		
		public MessageBoxButton Result
		{ get; private set; }
		
		public void Init(BusinessItem businessItem, string message, string title, MessageBoxStyle style, MessageBoxButtonStyle buttonStyle, string[] buttonCaptions = null)
		{
			// Stays Cancel unless a button click overwrites it.
			this.Result = MessageBoxButton.Cancel;
			
			this.TopLevel = true;
			this.Text = businessItem.Portal.Translation.GetTranslationText(title);
			// The clone gives the form its own Icon object; ShowIcon is then off, so the title bar
			// does not display it.
			this.Icon = businessItem.Portal.Images.GetIcon(this.iconNames[style]).Clone() as System.Drawing.Icon;
			this.ShowIcon = false;
			
			// The surface color is copied to the layout control and, below, to every layout group,
			// so the dialog has one background.
			this.BackColor = businessItem.Application.CurrentStyle.Colors.GetColor("Surface");
			this.layoutControl.LookAndFeel.UseDefaultLookAndFeel = false;
			this.layoutControl.BackColor = this.BackColor;
			this.layoutControl.AllowCustomization = false;
			
			this.InitMessageControl(message, businessItem, style);
			this.InitButtons(buttonStyle, businessItem, buttonCaptions);
			
			// Runs after both helpers have added their items; only groups are recolored, and plain
			// items are left alone.
			foreach (var item in this.layoutControl.Items)
			{
				if (item is LayoutControlGroup)
				{
					(item as LayoutControlGroup).AppearanceGroup.BackColor = this.layoutControl.BackColor;
				}
			}
			
			this.Focus();
		}
		
		public void InitInfoBox()
		{
		}
		
		private void InitMessageControl(string message, BusinessItem businessItem, MessageBoxStyle style)
		{
			var textControl = new HyperLabelControl()
			{
				Text = businessItem.Portal.Translation.GetTranslationText(message),
				AutoSizeMode = LabelAutoSizeMode.Vertical,
				Dock = DockStyle.Top
			};
			textControl.Appearance.TextOptions.WordWrap = DevExpress.Utils.WordWrap.NoWrap;
			
			// Measured with the label's own appearance and a 600 width limit; the size drives the
			// panel minimum and the spacer choice in InitButtons.
			using (Graphics g = textControl.CreateGraphics())
			{
				this.textSize = StringPainter.Default.Calculate(g,
				                                                textControl.Appearance, textControl.Text, this.maximumTextSize.Width).Bounds.Size;
			}
			
			// Message control

			var messageControlPanel = new XtraPanel();
			// Example: text measuring 420 by 80 gives a 420 by 80 minimum; 200 by 10 gives 360 by
			// 25; 500 by 900 gives 500 by 600, and the rest is reached by scrolling.
			int maxWidth = this.minimumTextSize.Width;
			
			if (this.textSize.Width > maxWidth)
			{
				maxWidth = this.textSize.Width;
			}
			
			int maxHeight = this.minimumTextSize.Height;
			
			if (this.textSize.Height > maxHeight)
			{
				maxHeight = this.textSize.Height;
			}
			
			if (maxHeight > this.maximumTextSize.Height)
			{
				maxHeight = this.maximumTextSize.Height;
			}
			
			messageControlPanel.MinimumSize = new Size(maxWidth, maxHeight);
			messageControlPanel.MaximumSize = this.maximumTextSize;
			messageControlPanel.AutoScroll = true;
			textControl.Parent = messageControlPanel;
			
			// The single-space caption with TextVisible true keeps the item's text area, which
			// holds the style image at the top left of the message.
			var messageControlItem = this.Root.AddItem
			(
				" ",
				messageControlPanel,
				null,
				InsertType.Top
			);
			
			messageControlItem.TextVisible = true;
			messageControlItem.ImageOptions.Image = businessItem.Portal.Images.GetImage(this.iconNames[style]).Clone() as System.Drawing.Image;
			messageControlItem.ImageOptions.Alignment = System.Drawing.ContentAlignment.TopLeft;
		}
		
		private void InitButtons(MessageBoxButtonStyle buttonStyle, BusinessItem businessItem, string[] buttonCaptions)
		{
			// Buttons control
			
			var buttons = buttonsFactory[buttonStyle](this);
			var count = 0;
			
			// The empty item starts the button row; each button is inserted to the right of the
			// previous item, so buttons follow factory order after the empty space.
			var spaceItem = this.Root.AddItem
			(
				new EmptySpaceItem(),
				null,
				InsertType.Bottom
			);
			
			// A message taller than 20 turns the first spacer into a gap row at least 17 high, and
			// a new spacer under it starts the button row.
			if (this.textSize.Height > 20)
			{
				spaceItem.SizeConstraintsType = SizeConstraintsType.Custom;
				spaceItem.MinSize = new Size(0, 17);
				spaceItem = this.Root.AddItem(new EmptySpaceItem(), spaceItem, InsertType.Bottom);
			}
			
			foreach (var button in buttons)
			{
				// The caption at the button's position replaces the default text; a non-empty
				// array shorter than the button set throws IndexOutOfRangeException.
				if (buttonCaptions != null && buttonCaptions.Length > 0)
				{
					button.Text = buttonCaptions[count];
				}
				
				// Given captions and default texts both go through translation.
				button.Text = businessItem.Portal.Translation.GetTranslationText(button.Text);
				
				spaceItem = this.Root.AddItem
				(
					button.Text,
					button,
					spaceItem, InsertType.Right
				);
				
				// spaceItem now refers to the button's layout item, so the next button goes to its
				// right; only the button shows, not the item caption.
				spaceItem.TextVisible = false;
				
				if (buttons.DefaultButtonIndex == count)
				{
					this.ActiveControl = button;
				}
				
				count++;
			}
		}
		
		protected override void Dispose(bool disposing)
		{
			if (disposing && (this.components != null))
			{
				this.components.Dispose();
			}
			base.Dispose(disposing);
		}
		
		private void InitializeComponent()
		{
			this.layoutControl = new DevExpress.XtraLayout.LayoutControl();
			this.Root = new DevExpress.XtraLayout.LayoutControlGroup();
			((System.ComponentModel.ISupportInitialize)(this.layoutControl)).BeginInit();
			((System.ComponentModel.ISupportInitialize)(this.Root)).BeginInit();
			this.SuspendLayout();
			// 
			// layoutControl
			// 
			this.layoutControl.AllowCustomization = false;
			this.layoutControl.AutoSize = true;
			this.layoutControl.Dock = System.Windows.Forms.DockStyle.Fill;
			this.layoutControl.Location = new System.Drawing.Point(0, 0);
			this.layoutControl.Margin = new System.Windows.Forms.Padding(0);
			this.layoutControl.Name = "layoutControl";
			this.layoutControl.OptionsCustomizationForm.DesignTimeCustomizationFormPositionAndSize = new System.Drawing.Rectangle(499, 162, 650, 400);
			this.layoutControl.OptionsView.UseDefaultDragAndDropRendering = false;
			this.layoutControl.Root = this.Root;
			this.layoutControl.Size = new System.Drawing.Size(288, 146);
			this.layoutControl.TabIndex = 0;
			this.layoutControl.Text = "layoutControl1";
			// 
			// Root
			// 
			this.Root.EnableIndentsWithoutBorders = DevExpress.Utils.DefaultBoolean.True;
			this.Root.GroupBordersVisible = false;
			this.Root.Name = "Root";
			this.Root.Size = new System.Drawing.Size(288, 146);
			this.Root.TextVisible = false;
			// 
			// CustomMessageBox
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.AutoSize = true;
			this.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
			this.ClientSize = new System.Drawing.Size(288, 146);
			this.ControlBox = false;
			this.Controls.Add(this.layoutControl);
			this.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(204)));
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
			this.LookAndFeel.Style = DevExpress.LookAndFeel.LookAndFeelStyle.UltraFlat;
			this.LookAndFeel.UseDefaultLookAndFeel = false;
			this.Margin = new System.Windows.Forms.Padding(6);
			this.Name = "CustomMessageBox";
			this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
			this.Text = "CustomMessageBox";
			((System.ComponentModel.ISupportInitialize)(this.layoutControl)).EndInit();
			((System.ComponentModel.ISupportInitialize)(this.Root)).EndInit();
			this.ResumeLayout(false);
			this.PerformLayout();
		}
		
		/// <summary>
		/// A button list with the index of the button to activate; the default -1 matches no
		/// position.
		/// </summary>
		private class Buttons : List<Button>
		{
			public Buttons(int defaultButtonIndex = -1)
			{
				this.DefaultButtonIndex = defaultButtonIndex;
			}
			
			public int DefaultButtonIndex { get; }
		}
		
		/// <summary>
		/// Fixed 100 by 21 button whose click stores its result in the owning form and closes it.
		/// </summary>
		private class Button : SimpleButton
		{
			public Button(string text, CustomMessageBox owner, MessageBoxButton result)
			{
				this.Text = text;
				this.Click += (s, e) => { owner.Result = result; owner.Close(); };
				this.MinimumSize = new Size(100, 21);
				this.MaximumSize = this.MinimumSize;
				
				this.LookAndFeel.UseDefaultLookAndFeel = false;
				this.LookAndFeel.Style = DevExpress.LookAndFeel.LookAndFeelStyle.Style3D;
				this.Appearance.BackColor = owner.BackColor;
			}
		}
	}
}
