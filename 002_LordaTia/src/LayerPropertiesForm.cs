/*
 * Edits one layer's Z source, extrusion, Z scale, terrain simplification and symbology, then
 * writes the choices back to that layer. The constructor offers the main form's terrain layers as
 * drape targets and hides the extrusion symbology tab. InitFromLayer must run before the dialog is
 * used, because it sets the layer that every handler reads and copies that layer's state into the
 * controls. Each Z option or checkbox change goes through SetGeneralState to recompute visibility
 * and enabling. OK and Apply both run CheckInput and then ApplyChanges; Apply also keeps the
 * extrusion tab in step and refreshes the main form.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Windows.Forms;
using Microsoft.DirectX;

namespace LordaTia
{
    public partial class LayerPropertiesForm : Form
    {
        /// <summary>
        /// The layer being edited, assigned by InitFromLayer; SetGeneralState, CheckInput and
        /// ApplyChanges all dereference it.
        /// </summary>
        BaseLayer layer;
        MainForm mainForm;

        /// <summary>
        /// Triangle count of a terrain mesh (index count / 3); it stays -1 for other layers and
        /// turns the resolution percentage into a face target.
        /// </summary>
        int layerNumFaces = -1;

        const string itemColor = "Color";
        const string itemGradient = "Gradient";
        const string itemTexture = "Texture";

        /// <summary>
        /// Only builds the control set; the layer-specific state arrives later through
        /// InitFromLayer.
        /// </summary>
        public LayerPropertiesForm(MainForm mainForm)
        {
            InitializeComponent();

            this.mainForm = mainForm;

            // initialize candidates for drape to layer
            foreach (BaseLayer bl in mainForm.Layers)
            {
                if (bl is TerrainLayer)
                {
                    // The layer objects themselves are stored, so InitFromLayer can select
                    // layer.ZFromLayer directly and ApplyChanges can compare it against the
                    // selected item.
                    this.cbZFromLayer.Items.Add(bl);
                }
            }

            // no extrusion layer initially

            this.tcOptions.TabPages.Remove(this.tpExtrusionSymbology);
        }

        public void InitFromLayer(BaseLayer layer)
        {
            // Assigned first, because setting rbZFromAttr, cbExtrusion or cbZScale below raises
            // CheckedChanged, which runs SetGeneralState, which reads this field.
            this.layer = layer;

            Text = layer.ToString() + " Properties";

            // initialize all symbology controls

            if (!(layer is ImageLayer))
                this.symbologyControl.Initialize(layer.Symbology, layer);
            else
                this.tcOptions.TabPages.Remove(this.tpSymbology2);

            // z values and extrusion

            InitializeDataZCandidates();

            // A terrain layer can neither drape onto a layer nor take a fixed Z.
            rbFromLayer.Enabled = !(layer is TerrainLayer);
            rbUserDefined.Enabled = !(layer is TerrainLayer);

            rbShapefile.Enabled = layer.Capabilites.HasZValues;

            // A ZValues value not listed here leaves every Z radio unchecked.
            switch (layer.ZValues)
            {
                case ZValues.FromLayer:
                    rbFromLayer.Checked = true;
                    cbZFromLayer.SelectedItem = layer.ZFromLayer;
                    // NumericUpDown throws if the value lies outside Minimum..Maximum; this
                    // control keeps the default 0 to 100 range.
                    nudZFromLayerOffset.Value = Convert.ToDecimal(layer.ZOffset);
                    break;
                 case ZValues.FromShapeFile :
                    rbShapefile.Checked = true;
                    break;
                case ZValues.UserDefined :
                    rbUserDefined.Checked = true;
                    // The user-defined Z must lie within the control's range of -1000 to 10000.
                    nudUserDefinedZ.Value = Convert.ToDecimal(layer.ZUserDefined);
                    break;
                case ZValues.FromAttr:
                    rbZFromAttr.Checked = true;
                    // Works only because InitializeDataZCandidates has already filled the
                    // attribute list above.
                    cbZFromAttributeName.SelectedItem = layer.ZValuesFromAttrName;
                    break;
            }

            // extrusion

            cbExtrusion.Enabled = layer is LineLayer2 || layer is PointLayer || layer is PolygonLayer;

            // The checkbox follows whether an extruded layer exists, while the tab follows the
            // Extrusion flag; the tab's initialization needs ExtrudedLayer to be non-null.
            cbExtrusion.Checked = (layer.ExtrudedLayer != null);

            if (layer.Extrusion)
            {
                this.tcOptions.TabPages.Add(this.tpExtrusionSymbology);

                symCtrlExtrusion.Initialize(layer.ExtrudedLayer.Symbology, layer.ExtrudedLayer);
            }

            // ZScale

            cbZScale.Enabled = layer.Capabilites.HasZValues;
            if (cbZScale.Enabled)
            {
                // Checked only when the scale differs from 1 by more than 0.0001; for example
                // 1.00005 leaves it unchecked.
                cbZScale.Checked = Math.Abs(layer.ZScale - 1.0f) > 0.0001 ;
                nudZScale.Value = Convert.ToDecimal(layer.ZScale);
            }

            // terrain layer properties

            if (layer is TerrainLayer)
            {
                // compute number of faces

                layerNumFaces = ((layer as MeshLayer).BufferedData.Indices.Count) / 3;

                // A previous simplification is shown as a percentage: 2500 of 10000 faces gives
                // 25. The result must fall within the control's 10 to 100 range.
                if ((layer as MeshLayer).SimplifiedCount > 0)
                {
                    nudMaxFaces.Value =
                        Convert.ToInt32(Math.Round((
                        ((float)(layer as MeshLayer).SimplifiedCount / layerNumFaces) * 100)));
                }
                else
                {
                    nudMaxFaces.Value = 100;
                }
            }
            else
            {
                // Other layers keep the resolution control disabled, so ApplyChanges never
                // simplifies them.
                lFacesCount.Text = "Layer is not a terrain layer and cannot be simplified.";
                nudMaxFaces.Enabled = false;
            }

            SetGeneralState();
        }

        /// <summary>
        /// Lists the numeric (N or F) fields of the layer's DBF file as Z attribute candidates. It
        /// adds nothing when the layer has no DBF file or cannot take Z from data, and in that case
        /// SetGeneralState disables the attribute option.
        /// </summary>
        private void InitializeDataZCandidates()
        {
            if (string.IsNullOrEmpty(layer.DBFFileNameFull))
                return;
            if (!layer.Capabilites.CanUseDataForZ)
                return;

            DBFReader reader = new DBFReader(layer.DBFFileNameFull);

            try
            {
                foreach (string fieldName in reader.Fields)
                {
                    char fieldType = reader.GetFieldType(fieldName);
                    if (fieldType == 'N' || fieldType == 'F')
                        cbZFromAttributeName.Items.Add(fieldName);
                }
            }
            finally
            {
                // Closes the reader even if reading field types throws.
                reader.Close();
            }
        }

        /// <summary>
        /// Derives visibility and enabling from the current option states; it runs at the end of
        /// initialization and after every Z option change.
        /// </summary>
        void SetGeneralState()
        {
            // z options

            nudUserDefinedZ.Visible = rbUserDefined.Checked;

            cbZFromLayer.Visible = rbFromLayer.Checked;
            lZFromLayerOffset.Visible = rbFromLayer.Checked;
            nudZFromLayerOffset.Visible = rbFromLayer.Checked;

            // Preselects the first drape candidate, so CheckInput only fails here when no terrain
            // layer exists.
            if (cbZFromLayer.Visible && cbZFromLayer.SelectedIndex == -1 && cbZFromLayer.Items.Count > 0)
                cbZFromLayer.SelectedIndex = 0;

            // extrusion
            nudExtrusion.Visible = false;

            // ZScale

            cbZScale.Enabled = (layer.Capabilites.HasZValues && rbShapefile.Checked);
            // Z scale applies only to Z values from the original data; when it is unchecked,
            // ApplyChanges resets the scale to 1.
            if (!cbZScale.Enabled)
                cbZScale.Checked = false;

            nudZScale.Visible = cbZScale.Checked;

            // The attribute option is offered only when InitializeDataZCandidates found numeric
            // fields.
            rbZFromAttr.Enabled = cbZFromAttributeName.Items.Count > 0;
            cbZFromAttributeName.Visible = rbZFromAttr.Checked;
        }

        private void rbZOptions_Click(object sender, EventArgs e)
        {
            SetGeneralState();
        }

        /// <summary>
        /// Reads the chosen field from every DBF record, in record order, into a float list and
        /// hands it to the layer together with the field name.
        /// </summary>
        private void SetZValuesFromData()
        {
            // SelectedItem must be non-null; CheckInput guarantees this whenever the attribute
            // option is checked.
            string attrName = cbZFromAttributeName.SelectedItem.ToString();
            
            if (string.IsNullOrEmpty(layer.DBFFileNameFull))
                return;

            DBFReader reader = new DBFReader(layer.DBFFileNameFull);

            try
            {
                int fieldIndex = reader.GetFieldIndex(attrName);
                List<float> values = new List<float>();
                while (reader.MoveNext())
                {
                    // Convert.ToSingle throws on a value it cannot convert; the finally block
                    // still closes the reader.
                    values.Add(Convert.ToSingle(reader.GetValue(fieldIndex)));
                }

                layer.AssignZValues(attrName, values);
            }
            finally
            {
                reader.Close();
            }
        }

        /// <summary>
        /// Stops at the first invalid input and shows an error tooltip over the offending control
        /// for 2000 ms.
        /// </summary>
        bool CheckInput()
        {
            if (rbFromLayer.Checked && cbZFromLayer.SelectedIndex < 0)
            {
                this.toolTipError.Show("Layer is not selected!", cbZFromLayer, 2000);
                return false;
            }

            if (rbZFromAttr.Checked && cbZFromAttributeName.SelectedItem == null)
            {
                this.toolTipError.Show("Attribute is not selected!", cbZFromAttributeName, 2000);
                return false;
            }

            // A zero scale would collapse all heights.
            if (cbZScale.Checked && nudZScale.Value == 0)
            {
                this.toolTipError.Show("Z scale cannot be zero!", nudZScale, 2000);
                return false;
            }

            // Check Symbology

            if (symbologyControl.Symbology != null && !symbologyControl.CheckInput())
                return false;

            // Extrusion symbology is validated only while extrusion is requested.
            if (cbExtrusion.Checked)
            {
                if (symCtrlExtrusion.Symbology != null && !symCtrlExtrusion.CheckInput())
                    return false;
            }

            return true;
        }

        void ApplyChanges()
        {
            Cursor = Cursors.WaitCursor;

            try
            {
                layer.BeginUpdate();

                // max number of faces
                if (layer is TerrainLayer)
                {
                    // The percentage becomes a face target by multiplying before dividing: 50% of
                    // 10000 faces gives 50 * 10000 / 100 = 5000.
                    if (nudMaxFaces.Value < 100)
                    {
                        (layer as MeshLayer).Simplify(
                            Convert.ToInt32(this.nudMaxFaces.Value) * layerNumFaces / 100);
                        // If simplification fails, the control resets to 100 and the user gets a
                        // warning.
                        if (!(layer as MeshLayer).Simplified)
                        {
                            this.nudMaxFaces.Value = 100;
                            MessageBox.Show("Layer cannot be simplified due to its structure!",
                                            Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                        }
                    }
                    else
                    {
                        (layer as MeshLayer).Restore();
                    }
                }

                // Z values are reassigned only when the mode or the value changed. The drape
                // branch reassigns only for a new target layer, but it adds the offset on every
                // apply.
                if (rbUserDefined.Checked
                    && (layer.ZValues != ZValues.UserDefined ||
                        layer.ZUserDefined != Convert.ToSingle(this.nudUserDefinedZ.Value)))
                {
                    layer.AssignZValues(Convert.ToSingle(nudUserDefinedZ.Value));
                }
                else if (rbFromLayer.Checked)
                {
                    if (layer.ZFromLayer != cbZFromLayer.Items[cbZFromLayer.SelectedIndex])
                        layer.AssignZValues(cbZFromLayer.Items[cbZFromLayer.SelectedIndex] as MeshLayer);
                    layer.AddZOffset(Convert.ToSingle(nudZFromLayerOffset.Value));
                }
                else if (rbShapefile.Checked && layer.ZValues != ZValues.FromShapeFile)
                {
                    layer.AssignZValues();
                }
                else if (rbZFromAttr.Checked && (layer.ZValues != ZValues.FromAttr ||
                layer.ZValuesFromAttrName != cbZFromAttributeName.SelectedItem.ToString()))
                {
                    SetZValuesFromData();
                }

                // Symbology

                layer.SetSymbology(symbologyControl.Symbology);

                // terrain scale

                if (cbZScale.Checked)
                    layer.SetZScale(( float) nudZScale.Value);
                else
                    layer.SetZScale(1.0f);

                // Extrusion

                layer.Extrusion = cbExtrusion.Checked;

                // The extrusion is rebuilt on every apply while checked, so its geometry follows
                // the new Z values and scale.
                if (cbExtrusion.Checked)
                {
                    layer.Extrusion = true;
                    Extrusion.CreateExtrusion(layer);

                    if (symCtrlExtrusion.Symbology != null)
                        // initialize symbology only if user has selected color or texture
                        layer.ExtrudedLayer.SetSymbology(symCtrlExtrusion.Symbology);
                }
                else
                {
                    // Turning extrusion off clears the extruded layer and drops the reference to
                    // it.
                    if (layer.ExtrudedLayer != null)
                    {
                        layer.ExtrudedLayer.Clear();
                        layer.ExtrudedLayer = null;
                    }
                }
            }
            finally
            {
                // Ends the update even when a step above throws, so the layer is not left in it.
                layer.EndUpdate();
                Cursor = Cursors.Default;
            }
        }

        /// <summary>
        /// Setting DialogResult closes the modal dialog, but only after the changes are applied.
        /// </summary>
        private void bOK_Click(object sender, EventArgs e)
        {
            if (!CheckInput())
                return;

            ApplyChanges();

            this.DialogResult = DialogResult.OK;
        }

        /// <summary>
        /// Applies without closing the dialog, then shows or hides the extrusion tab to match the
        /// layer's new state.
        /// </summary>
        private void bApply_Click(object sender, EventArgs e)
        {
            if (!CheckInput())
                return;

            ApplyChanges();

            if (layer.Extrusion)
            {
                // The extrusion symbology control is initialized only when its tab is newly added,
                // so edits made in an already visible tab are kept.
                if (this.tcOptions.TabPages.IndexOf(this.tpExtrusionSymbology) == -1)
                {
                    this.tcOptions.TabPages.Add(this.tpExtrusionSymbology);
                    symCtrlExtrusion.Initialize(layer.ExtrudedLayer.Symbology, layer.ExtrudedLayer);
                }
            }
            else
            {
                this.tcOptions.TabPages.Remove(this.tpExtrusionSymbology);
            }

            // Lets the main form redraw with the updated layer.
            mainForm.RefreshAfterLayerUpdates();
        }
    }
}
