using System.Windows.Forms;

namespace LordaTia
{
    /// <summary>
    /// A list view whose check boxes can be kept from toggling on a double-click, so that the
    /// double-click is free for another command.
    /// </summary>
    public class ListViewCheckBoxes : ListView
    {
        private bool inDoubleClick = false;

        public ListViewCheckBoxes()
        {
            DoubleClickDoesCheck = true;
        }

        /// <summary>
        /// When false a double-click on an item leaves its check box as it was.
        /// </summary>
        public bool DoubleClickDoesCheck { get; set; }

        protected override void OnMouseDown(MouseEventArgs e)
        {
            inDoubleClick = !DoubleClickDoesCheck && e.Button == MouseButtons.Left && e.Clicks > 1;
            base.OnMouseDown(e);
        }

        protected override void OnMouseUp(MouseEventArgs e)
        {
            inDoubleClick = false;
            base.OnMouseUp(e);
        }

        protected override void OnKeyDown(KeyEventArgs e)
        {
            inDoubleClick = false;
            base.OnKeyDown(e);
        }

        protected override void OnItemChecked(ItemCheckedEventArgs e)
        {
            if (inDoubleClick)
            {
                // The double-click toggled the box: it is set back, and the toggle is not
                // reported.
                inDoubleClick = false;
                e.Item.Checked = !e.Item.Checked;
                return;
            }
            base.OnItemChecked(e);
        }
    }
}
