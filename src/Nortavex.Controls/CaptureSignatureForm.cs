/*
 * Collects a handwritten signature in a dialog: while the left mouse button is held over the ink
 * panel, mouse positions are appended to a shared point list, and Point.Empty entries in that list
 * mark where one stroke ends and the next begins. Painting and GetSignatureBitmap both pass the
 * list through DrawSignature, which draws each stroke as straight segments. Three image buttons
 * over the panel clear the list or close the dialog with OK or Cancel, after which a caller can
 * fetch the drawing as a bitmap.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;

namespace Nortavex.Controls
{
    public class CaptureSignatureForm : Form
    {
        // Required designer variable.
        private IContainer components = null;

        private const int ButtonIconSize = 32;

        // The panel that will be the signature drawing surface.
        PictureBox inkPanel;

        PictureBox clearButton;

        PictureBox acceptButton;

        PictureBox cancelButton;

        /// <summary>
        /// Stroke points in panel coordinates; a Point.Empty entry ends a stroke, and two
        /// separators never follow each other.
        /// </summary>
        List<Point> signaturePoints = new List<Point>();

        Pen blackPen = new Pen(Color.Black, 2.0F);

        public CaptureSignatureForm() : this(300, 200) { }

        public CaptureSignatureForm(int inkPanelWidth, int inkPanelHeight)
        {
            InitializeComponent(inkPanelWidth, inkPanelHeight);
        }

        /// <summary>
        /// The buttons sit 16 px from the top in one row with 16 px gaps, at x = 16, 64 and 112 for
        /// 32 px icons, and are added to Controls before the filled ink panel so they stay in front
        /// of it.
        /// </summary>
        private void InitializeComponent(int inkPanelWidth, int inkPanelHeight)
        {
            this.components = new System.ComponentModel.Container();

            this.inkPanel = new PictureBox();
            this.clearButton = new PictureBox();
            this.acceptButton = new PictureBox();
            this.cancelButton = new PictureBox();

            this.SuspendLayout();

            // 
            // inkPanel
            //
            this.inkPanel.Dock = DockStyle.Fill;
            this.inkPanel.Location = new Point(0, 0);
            this.inkPanel.Name = "inkPanel";
            this.inkPanel.Size = new System.Drawing.Size(inkPanelWidth, inkPanelHeight);
            this.inkPanel.TabIndex = 1;
            this.inkPanel.BorderStyle = BorderStyle.None;
            this.inkPanel.Paint += inkPanel_Paint;
            this.inkPanel.MouseMove += inkPanel_MouseMove;

            // 
            // clearButton
            //
            int padding = 16;
            this.clearButton.Location = new Point(padding, padding);
            this.clearButton.Size = new System.Drawing.Size(ButtonIconSize, ButtonIconSize);
            this.clearButton.Name = "clearButton";
            this.clearButton.BorderStyle = BorderStyle.None;
            this.clearButton.Image = OblaTec.BW2Browser.Portal.CurrentInstance.Images.GetImage("undo", new Size(ButtonIconSize, ButtonIconSize)).Clone() as Bitmap;
            this.clearButton.Click += ClearButton_Click;

            // 
            // acceptButton
            //
            this.acceptButton.Location = new Point(ButtonIconSize + (padding * 2), padding);
            this.acceptButton.Size = new System.Drawing.Size(ButtonIconSize, ButtonIconSize);
            this.acceptButton.Name = "acceptButton";
            this.acceptButton.BorderStyle = BorderStyle.None;
            this.acceptButton.Image = OblaTec.BW2Browser.Portal.CurrentInstance.Images.GetImage("checked", new Size(ButtonIconSize, ButtonIconSize)).Clone() as Bitmap;
            this.acceptButton.Click += AcceptButton_Click;

            // 
            // cancelButton
            //
            this.cancelButton.Location = new Point((ButtonIconSize * 2) + (3 * padding), padding);
            this.cancelButton.Size = new System.Drawing.Size(ButtonIconSize, ButtonIconSize);
            this.cancelButton.Name = "cancelButton";
            this.cancelButton.BorderStyle = BorderStyle.None;
            this.cancelButton.Image = OblaTec.BW2Browser.Portal.CurrentInstance.Images.GetImage("BalloonCloseOrange", new Size(ButtonIconSize, ButtonIconSize)).Clone() as Bitmap;
            this.cancelButton.Click += CancelButton_Click;

            // 
            // CaptureSignature
            //
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.AutoSize = true;
            this.ClientSize = new System.Drawing.Size(inkPanelWidth, inkPanelHeight);
            this.Controls.Add(this.clearButton);
            this.Controls.Add(this.acceptButton);
            this.Controls.Add(this.cancelButton);
            this.Controls.Add(this.inkPanel);
            this.Name = "CaptureSignature";
            this.Text = String.Empty;
            this.ControlBox = false;
            this.StartPosition = FormStartPosition.CenterParent;
            
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        private void ClearButton_Click(object sender, EventArgs e)
        {
            signaturePoints.Clear();
            // Refresh repaints at once so the cleared panel shows no strokes.
            this.Refresh();
        }

        private void AcceptButton_Click(object sender, EventArgs e)
        {
            // The points are kept after the dialog closes, so GetSignatureBitmap can still render
            // them.
            this.DialogResult = DialogResult.OK;
        }

        private void CancelButton_Click(object sender, EventArgs e)
        {
            this.DialogResult = DialogResult.Cancel;
        }

        private void inkPanel_MouseMove(object sender, MouseEventArgs e)
        {
            if (e.Button == MouseButtons.Left)
            {
                signaturePoints.Add(e.Location);
                // Invalidate queues a repaint of the panel, which redraws every stroke from the
                // list.
                inkPanel.Invalidate();
            }
            else if (signaturePoints.Any())
            {
                // Moving without the left button ends the current stroke; this check keeps
                // separators from piling up while the pointer hovers.
                if (!signaturePoints.Last().IsEmpty)
                {
                    signaturePoints.Add(Point.Empty);
                }
            }
        }

        private void inkPanel_Paint(object sender, PaintEventArgs e)
        {
            DrawSignature(e.Graphics);
        }

        public Bitmap GetSignatureBitmap()
        {
            // Returns null when nothing was drawn; otherwise the caller gets a new panel-sized
            // bitmap with black strokes on white.
            if (!signaturePoints.Any()) return null;

            Bitmap bitmap = new Bitmap(inkPanel.Width, inkPanel.Height);

            using (Graphics g = Graphics.FromImage(bitmap))
            {
                g.Clear(Color.White);
                DrawSignature(g);
            }
            return bitmap;
        }

        private void DrawSignature(Graphics g)
        {
            // Index where the stroke being scanned begins; after each stroke end it moves past
            // that end.
            int currentLineStart = 0;
            // Convert the list of points into an array
            Point[] points = signaturePoints.ToArray();
            // Move over the points and draw the line segments.
            for (int i = 0; i < points.Length; i++)
            {
                // check to see if this is the end of a line.
                if (points[i].IsEmpty || (i == (points.Length - 1)))
                {
                    // Check to see if there are enough points to use the DrawCurve method (at least 2 points)
                    int pointCount = (points[i].IsEmpty ? i - 1 : i) - currentLineStart;
                    // DrawCurve segments here start at currentLineStart; with a separator at index
                    // 10 and the stroke starting at 0, pointCount is 9, covering points 0..9.
                    if (pointCount > 0)
                    {
                        // Tension 0 joins the points with straight lines; a one-point stroke gives
                        // pointCount 0 and draws nothing.
                        g.DrawCurve(blackPen, points, currentLineStart, pointCount, 0f);
                    }
                    currentLineStart = i + 1;
                }
            }
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
                // The pen is released together with the designer container on the disposing path.
                blackPen.Dispose();
            }
            base.Dispose(disposing);
        }
    }
}
