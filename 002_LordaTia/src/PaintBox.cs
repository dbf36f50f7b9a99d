using System.Windows.Forms;

namespace LordaTia
{
    /// <summary>
    /// A focusable surface whose owner draws everything in the Paint event. The background is
    /// never erased, so a 3D device or a picture drawn over the whole area does not flicker.
    /// </summary>
    public class PaintBox : Control
    {
        public PaintBox()
        {
            SetStyle(ControlStyles.UserPaint | ControlStyles.AllPaintingInWmPaint |
                     ControlStyles.Opaque | ControlStyles.Selectable, true);
        }

        protected override void OnMouseDown(MouseEventArgs e)
        {
            // A click gives the box the focus, so the keyboard and the wheel act on it.
            Focus();
            base.OnMouseDown(e);
        }

        protected override bool IsInputKey(Keys keyData)
        {
            // Arrow keys navigate the view instead of moving the focus to another control.
            switch (keyData & Keys.KeyCode)
            {
                case Keys.Left:
                case Keys.Right:
                case Keys.Up:
                case Keys.Down:
                    return true;
            }
            return base.IsInputKey(keyData);
        }
    }
}
