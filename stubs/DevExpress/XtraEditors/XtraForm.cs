// Stand-in for DevExpress.XtraEditors.XtraForm (no registry serves DevExpress): a WinForms Form
// with a look-and-feel; the border painter is made once, when the form's handle is created.
using System;
using System.Windows.Forms;
using DevExpress.LookAndFeel;
using DevExpress.Skins.XtraForm;

namespace DevExpress.XtraEditors
{
    public class XtraForm : Form
    {
        /// <summary>
        /// Mono's ContainerControl.Validate does nothing: here the form's editors are validated, so
        /// their bindings write what the editors show to the data source.
        /// </summary>
        public new bool Validate() => ValidateChildren();

        public UserLookAndFeel LookAndFeel { get; } = new UserLookAndFeel();

        public FormIconOptions IconOptions => iconOptions ?? (iconOptions = new FormIconOptions(this));

        /// <summary>False: the caption shows no close button (the window class asks for none).</summary>
        public bool CloseBox
        {
            get => closeBox;
            set
            {
                closeBox = value;
                if (IsHandleCreated)
                {
                    RecreateHandle();
                }
            }
        }

        /// <summary>The caption with HTML tags; the window's title shows it without the tags.</summary>
        public string HtmlText
        {
            get => htmlText;
            set
            {
                htmlText = value;
                Text = System.Text.RegularExpressions.Regex.Replace(value ?? string.Empty, "<[^>]*>", string.Empty);
            }
        }

        private string htmlText;

        private FormIconOptions iconOptions;
        private bool closeBox = true;

        protected override CreateParams CreateParams
        {
            get
            {
                var parameters = base.CreateParams;
                if (!closeBox)
                {
                    parameters.ClassStyle |= 0x200; // CS_NOCLOSE
                }

                return parameters;
            }
        }

        /// <summary>The painter of the form's border (from CreateFormBorderPainter).</summary>
        protected FormPainter FormPainter { get; private set; }

        protected virtual FormPainter CreateFormBorderPainter()
        {
            return new FormPainter(this, LookAndFeel);
        }

        protected override void OnHandleCreated(EventArgs e)
        {
            base.OnHandleCreated(e);
            FormPainter = CreateFormBorderPainter();
        }
    }
}
