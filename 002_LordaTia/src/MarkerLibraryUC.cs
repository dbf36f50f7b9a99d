/*
 * Shows the marker bitmaps in Settings.PointMarkers as a list of images and lets the user pick,
 * add or remove them. Settings.PointMarkers and the list view items stay at matching indices, so
 * removing an item removes the marker at that index. The add and remove handlers save the markers
 * through Settings.SavePointMarkers.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;

namespace LordaTia {
    public partial class MarkerLibraryUC : UserControl {
        /// <summary>
        /// Returns -1 for an empty list, the first selected item if there is one, else the last
        /// index set through this property; user clicks do not update selIndex.
        /// </summary>
        public int SelectedIndex {
            get {
                if (lvImages.Items.Count == 0) {
                    return -1;
                }
                if (lvImages.SelectedIndices.Count > 0) {
                    return lvImages.SelectedIndices[0];
                } else {
                    return selIndex;
                }
            }
            set {
                // Out-of-range values are ignored; otherwise every item is deselected first, which
                // matters when MultiSelect is on.
                if (value < 0 || value >= lvImages.Items.Count) {
                    return;
                }
                foreach (ListViewItem item in lvImages.Items) {
                    item.Selected = false;
                }
                lvImages.Items[value].Selected = true;
                lvImages.Items[value].EnsureVisible();
                selIndex = value;
            }
        }

        private int selIndex = 0;

        public bool MultiSelect {
            get {
                return lvImages.MultiSelect;
            }

            set {
                lvImages.MultiSelect = value;
            }
        }

        public MarkerLibraryUC() {
            InitializeComponent();

            foreach (Bitmap bmp in Settings.PointMarkers) {
                AddItem(bmp);
            }
        }

        public bool CanRemove {
            get {
                return bRemove.Visible;
            }

            set {
                bRemove.Visible = value;
            }
        }

        /// <summary>
        /// The image list only grows, so the new item's image is the one just added at the end.
        /// </summary>
        private void AddItem(Bitmap bmp) {
            ilImages.Images.Add(bmp);
            ListViewItem item = lvImages.Items.Add("");
            item.ImageIndex = ilImages.Images.Count - 1;
        }

        private void bAdd_Click(object sender, EventArgs e) {
            openFileDialog.InitialDirectory = Settings.DefaultFolderPointMarkers;
            if (openFileDialog.ShowDialog() == DialogResult.OK) {
                Bitmap bmp;
                try {
                    bmp = new Bitmap(openFileDialog.FileName);
                } catch (Exception) {
                    MessageBox.Show("Could not load the image!  Please select a valid image file.",
                        "Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    return;
                }
                bmp.MakeTransparent();
                // Images over 128 pixels on either side are disposed and not added.
                if (bmp.Size.Width > 128 || bmp.Size.Height > 128) {
                    MessageBox.Show("Image too large!  Maximum image size allowed is 128 x 128 pixels.",
                        "Error", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    bmp.Dispose();
                    return;
                } else {
                    Settings.PointMarkers.Add(bmp);
                    AddItem(bmp);
                    SelectedIndex = lvImages.Items.Count - 1;
                    Settings.DefaultFolderPointMarkers = System.IO.Path.GetDirectoryName(openFileDialog.FileName);
                }
            }

            // Also runs when the file dialog is cancelled; a failed load or an oversized image
            // returns before it.
            Settings.SavePointMarkers();
        }

        private void bRemove_Click(object sender, EventArgs e) {
            // Removes one selected item per pass, settings entry first by its index, until none is
            // selected, always leaving at least one item. Image list entries are kept, so the
            // remaining items' ImageIndex values still point at their images.
            while (lvImages.SelectedItems.Count > 0 && lvImages.Items.Count > 1) {
                Settings.PointMarkers.RemoveAt(lvImages.SelectedItems[0].Index);
                lvImages.Items.Remove(lvImages.SelectedItems[0]);
            }

            Settings.SavePointMarkers();
        }

        private void bAddFont_Click(object sender, EventArgs e) {
            using (FontMarkerEditorForm dlg = new FontMarkerEditorForm()) {
                if (dlg.ShowDialog() == DialogResult.OK) {
                    Bitmap bmp = dlg.Marker;
                    Settings.PointMarkers.Add(bmp);
                    AddItem(bmp);
                    this.SelectedIndex = lvImages.Items.Count - 1;
                }
            }
            Settings.SavePointMarkers();
        }

        private void MarkerLibraryUC_VisibleChanged(object sender, EventArgs e) {
            if (lvImages.Items.Count > 0) {
                // Scrolls to the remembered index, capped at the last item because removals can
                // shrink the list below it.
                lvImages.EnsureVisible(Math.Min(selIndex, lvImages.Items.Count - 1));
            }
        }

        private void lvImages_ItemSelectionChanged(object sender, ListViewItemSelectionChangedEventArgs e) {
            // Only selected items carry a text label.
            if (e.IsSelected) {
                e.Item.Text = "Selected";
            } else {
                e.Item.Text = "";
            }
        }
    }
}
