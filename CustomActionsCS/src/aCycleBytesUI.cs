/*
 * Options page with one numeric box spanning the Int16 range; while bound, each change of the box
 * writes the new value into the bound options object.
 */
using System;
using System.Windows.Forms;

namespace CustomActionsCS
{
    public class aCycleBytesUI : UserControl
    {
        private aCycleBytesOptions _opt;
        private readonly NumericUpDown _value = new NumericUpDown { Minimum = Int16.MinValue, Maximum = Int16.MaxValue, Left = 100 };

        public aCycleBytesUI()
        {
            Controls.Add(new Label { Text = "Cycle bytes by:", Top = 3 });
            Controls.Add(_value);
            _value.ValueChanged += (sender, e) => { if (_opt != null) _opt.Value = (Int16)_value.Value; };
        }

        public void Prepare(ref aCycleBytesOptions aOptions)
        {
            // Clearing _opt first keeps the box update from writing the new value back into the
            // previously bound options.
            _opt = null;
            _value.Value = aOptions.Value;
            _opt = aOptions;
        }
    }
}
