/*
 * Works as a dialog-style business item that holds a required subject and an optional text as
 * runtime properties. OnCreate registers both properties, and the Subject and Text accessors read
 * and write them by name. A Click on ButtonOK checks the subject, raises PropertyNeedsData for the
 * text and then sets DialogResult to OK; a Click on any other control sets Cancel. The rich
 * content members return fixed answers: no stored images, inline images required and CSS not
 * inlined.
 */
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Forms;
using OblaTec.BW2Browser.Infos;
using Forms = OblaTec.BW2Browser.Forms;

namespace Nortavex.Business.EmailRules
{
	public class AutoReplyEmailWizard : BusinessItem, IRichContentItem
	{
		public event IRichContentItem.PropertyNeedsDataEventHandler PropertyNeedsData;

		public string Subject
		{
			get
			{
				return Properties["Runtime_Subject"].ValueAsString;
			}
			set
			{
				Properties["Runtime_Subject"].Value = value;
			}
		}

		public string Text
		{
			get
			{
				return Properties["Runtime_Text"].ValueAsString;
			}
			set
			{
				this.Properties["Runtime_Text"].Value = value;
			}
		}

		/// <summary>
		/// The null-conditional call makes this a no-op when nothing is subscribed; subscribers
		/// receive the property name in RichContentEventArgs.
		/// </summary>
		protected void OnPropertyNeedsData(string propertyName)
		{
			this.PropertyNeedsData?.Invoke(this, new RichContentEventArgs(propertyName));
		}

		protected override void OnCreate()
		{
			base.OnCreate();

			// Both properties must exist before Subject or Text is used, because the accessors
			// index Properties by these names. Only the subject is marked as requiring a value.
			BusinessProperty subjectProperty = this.Properties.Add("Runtime_Subject", BusinessProperty.BusinessPropertyDataTypeEnum.tString, true, PropertyInfo.ContentType.ctNormal, 0);
			subjectProperty.RequiresValue = true;

			BusinessProperty textProperty = this.Properties.Add("Runtime_Text", BusinessProperty.BusinessPropertyDataTypeEnum.tString, true, PropertyInfo.ContentType.ctNormal, 0);
		}

		protected override void OnControlEvent(Forms.Control sender, ControlEventArg e)
		{
			base.OnControlEvent(sender, e);
			if (e.Name == "Click")
			{
				if (sender.Name == "ButtonOK")
				{
					// The exception leaves the method before DialogResult is assigned, so an empty
					// subject never produces an OK result.
					if (string.IsNullOrEmpty(this.Subject))
					{
						this.Properties["Runtime_Subject"].SetFocus();
						throw new BW2DataMissingException(this.Properties["Runtime_Subject"]);
					}

					// Subscribers get the chance to handle Runtime_Text before the OK result is
					// set.
					OnPropertyNeedsData("Runtime_Text");

					this.DialogResult = BusinessItem.BW2DialogResult.OK;
					return;
				}
				else if (sender.Name == "ButtonNone")
				{
					this.DialogResult = BusinessItem.BW2DialogResult.Cancel;
				}
				else
				{
					this.DialogResult = BusinessItem.BW2DialogResult.Cancel;
				}
			}
		}

		/// <summary>
		/// Returns a new empty dictionary on each call. SetEmbeddedImages ignores what it is given,
		/// so images do not round-trip.
		/// </summary>
		public System.Collections.Generic.Dictionary<string, byte[]> GetEmbeddedImages(string propertyName)
		{
			// No embedded images yet
			return new System.Collections.Generic.Dictionary<string, byte[]>();
		}

		public void SetEmbeddedImages(string propertyName, System.Collections.Generic.Dictionary<string, byte[]> images)
		{
			// No embedded images yet
		}

		public bool RequiresInlineImages(string propertyName)
		{
			return true;
		}

		public bool InlineCssStyles(string propertyName)
		{
			return false;
		}
	}

}
