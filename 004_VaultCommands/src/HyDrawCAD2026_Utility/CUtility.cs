using System.Drawing;
using System.Linq;
using System.Windows.Forms;

namespace HyDrawCAD2026_Utility
{
    /// <summary>
    /// Helpers shared by the add-in's forms.
    /// </summary>
    public static class CUtility
    {
        /// <summary>
        /// Moves a form that lies outside every screen's working area (a position saved on a
        /// screen that is gone, say) to the middle of the primary screen.
        /// </summary>
        public static void GetFormLocationAsPerScreen(Form form)
        {
            if (Screen.AllScreens.Any(s => s.WorkingArea.Contains(form.Bounds)))
                return;
            Rectangle area = Screen.PrimaryScreen.WorkingArea;
            form.Location = new Point(area.X + System.Math.Max(0, (area.Width - form.Width) / 2), area.Y + System.Math.Max(0, (area.Height - form.Height) / 2));
        }
    }
}
