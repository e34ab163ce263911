// Stand-in for the signature library ESSignPad (not in the repository): the signature pad device (frmSignature) and
// the on-screen handwriting pad (frmHWSignPad) of VeltaVia's signature pop-up. The device can't be had; both are a
// plain on-screen pad here: the signature drawn with the mouse is saved as a bitmap where the caller asks.
using System.Drawing;
using System.Drawing.Imaging;
using System.Windows.Forms;

namespace ESSignPad
{
    /// <summary>A pad to sign on with the mouse; OK saves the drawing.</summary>
    public class frmHWSignPad : Form
    {
        private readonly Bitmap ink = new Bitmap(400, 200);
        private readonly PictureBox pad = new PictureBox { Name = "pad", Dock = DockStyle.Fill, BackColor = Color.White };
        private readonly Button cmdOk = new Button { Name = "cmdOk", Text = "OK", DialogResult = DialogResult.OK };
        private readonly Button cmdCancel = new Button { Name = "cmdCancel", Text = "Cancel", DialogResult = DialogResult.Cancel };
        private Point? last;

        public frmHWSignPad()
        {
            using (Graphics g = Graphics.FromImage(ink)) g.Clear(Color.White);
            pad.Image = ink;
            pad.MouseDown += (s, e) => last = e.Location;
            pad.MouseUp += (s, e) => last = null;
            pad.MouseMove += (s, e) =>
            {
                if (last == null) return;
                using (Graphics g = Graphics.FromImage(ink)) g.DrawLine(Pens.Black, last.Value, e.Location);
                last = e.Location;
                pad.Invalidate();
            };
            var buttons = new FlowLayoutPanel { Dock = DockStyle.Bottom, FlowDirection = FlowDirection.RightToLeft, Height = 34 };
            buttons.Controls.AddRange(new Control[] { cmdCancel, cmdOk });
            Controls.Add(pad);
            Controls.Add(buttons);
            AcceptButton = cmdOk;
            CancelButton = cmdCancel;
            ClientSize = new Size(400, 234);
        }

        /// <summary>True when the signature was saved to path (a bitmap) on OK.</summary>
        public bool showAndReturn(string path)
        {
            if (ShowDialog() != DialogResult.OK) return false;
            ink.Save(path, ImageFormat.Bmp);
            return true;
        }
    }

    /// <summary>The signature pad device; here the on-screen pad.</summary>
    public class frmSignature : frmHWSignPad { }
}
