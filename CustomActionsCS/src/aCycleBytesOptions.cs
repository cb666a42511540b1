/*
 * Holds the signed 16-bit value for a cycle-bytes processing step, tells listeners when it changes
 * unless Silent is set, and renders it as a one-line summary.
 */
using System;
using BinaryMark.Batch.Core;

namespace CustomActionsCS
{
    [Serializable]
    public class aCycleBytesOptions : ProcessingStepOptionsBase
    {
        #region "Private fields"

        /// <summary>
        /// Starts at 1 when no value is assigned.
        /// </summary>
        private Int16 _Value = 1;

        #endregion

        #region "Properties"

        /// <summary>
        /// The value to cycle by
        /// </summary>
        public Int16 Value
        {
            get { return _Value; }
            set
            {
                _Value = value;
                // The assignment comes first, so listeners read the new value.
                if (Silent == false) RaiseOptionsChanged(this, "value");
            }
        }

        #endregion

        #region "Methods"

        public override string Summary(bool aShort = true)
        {
            // aShort is ignored; both forms give text such as "Cycle bytes: 1" with the default
            // value.
            return string.Format("Cycle bytes: {0}", _Value);
        }

        #endregion
    }
}
