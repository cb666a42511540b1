/*
 * Adds a signed amount to every byte of a file, wrapping around modulo 256, as one step of the
 * batch host program. The step owns an options object and re-raises that object's change events as
 * its own OptionsChanged. One options page is shared by every instance, and it is rebound to
 * whichever step last read OptionsUI or had its Options replaced. Process refuses early with a
 * message when there is no input, the input is empty or the amount is zero; otherwise it streams
 * the input through a buffer into the output stream and marks the object modified.
 */
using System;
using System.Windows.Forms;
using System.Drawing;
using System.IO;
using BinaryMark.Batch.Core;

namespace CustomActionsCS
{
    public class aCycleBytes : iProcessingStep, iAction
    {
        private aCycleBytesOptions _opt;
        /// <summary>
        /// Static, so a single page serves all instances; PrepareOptions points it at the calling
        /// step's options, which detaches it from the step it showed before.
        /// </summary>
        private static aCycleBytesUI _opg;

        #region "Constructor"

        public aCycleBytes()
        {
            _opt = new aCycleBytesOptions();
            _opt.OptionsChanged += RaiseOptionsChanged;
        }

        /// <summary>
        /// Leaves _opt null and subscribes to nothing, so the instance is only good for the fixed
        /// definition properties, which is how the host example uses it for ID, Name and
        /// Description.
        /// </summary>
        public aCycleBytes(bool aVirtualized)
        {
            // This is here so that SDK can return a "template" step. Do not modify this constructor.
        }

        public static iProcessingStep GetVirtualInstance()
        {
            return new aCycleBytes(true);
        }

        /// <summary>
        /// Forwards the options' change event with this step as sender and an empty property name,
        /// dropping the name the options reported.
        /// </summary>
        public void RaiseOptionsChanged(ProcessingStepOptionsBase aSender, string AffectedPropertyName)
        {
            if (OptionsChanged != null)
            {
                OptionsChanged(this, string.Empty);
            }
        }

        #endregion

        #region "Definitions"

        string iProcessingStep.ID
        {
            get { return "custom_cyclebytes"; }
        }

        string iProcessingStep.Name
        {
            get { return "Cycle Bytes SDK Sample"; }
        }

        string iProcessingStep.ShortName
        {
            get { return ((iProcessingStep)this).Name; }
        }

        string iProcessingStep.Description
        {
            get { return "Increment or decrement the values of all bytes in a file by specified amount."; }
        }

        string iProcessingStep.ShortDescription
        {
            get { return ((iProcessingStep)this).Description; }
        }

        Image iProcessingStep.Picture
        {
            get { return null; }
        }

        ProcessingStepCategory iProcessingStep.Group
        {
            get { return ProcessingStepCategory._Custom; }
        }

        Color iProcessingStep.Color
        {
            get { return Color.Magenta; }
        }

        bool iProcessingStep.HasOptions
        {
            get { return true; }
        }

        ProcessingStepType iProcessingStep.Type
        {
            get { return ProcessingStepType.DataFileOperation; }
        }

        public event iProcessingStep.OptionsChangedEventHandler OptionsChanged;

        ProcessingStepOptionsBase iProcessingStep.Options
        {
            get { return _opt; }
            // Unsubscribing from the old object first means later edits to it no longer raise this
            // step's event, which the tests check; the cast throws InvalidCastException for any
            // other options type, and PrepareOptions then makes the shared page show the new
            // value.
            set
            {
                _opt.OptionsChanged -= RaiseOptionsChanged;
                _opt = (aCycleBytesOptions)value;
                _opt.OptionsChanged += RaiseOptionsChanged;
                PrepareOptions();
            }
        }

        #endregion

        #region "UI"

        private void PrepareOptions()
        {
            // Created lazily on first use and never replaced afterwards.
            if (_opg == null) _opg = new aCycleBytesUI();
            _opg.Prepare(ref _opt);
        }

        UserControl iProcessingStep.OptionsUI
        {
            get
            {
                // Rebinds the shared page on every read, so the returned control always edits this
                // step's current options.
                PrepareOptions();

                return _opg;
            }
        }

        string iProcessingStep.DynamicName
        {
            get { return ((iProcessingStep)this).Name; }
        }

        string iProcessingStep.DynamicShortName
        {
            get { return ((iProcessingStep)this).ShortName; }
        }

        Image iProcessingStep.Icon12
        {
            get { return null; } // 12 x 12 tree icon
        }

        #endregion

        #region "Processing"

        ProcessingObject iAction.Process(ProcessingObject input)
        {
            // Each refusal goes through SwapStreamsAndReturn with a message and returns before the
            // output stream is written to.
            if (input.InputStream == null)
                return input.SwapStreamsAndReturn("No Input Stream", false, false);

            if (input.InputStream.Length == 0)
                return input.SwapStreamsAndReturn("Input Stream's length is zero!", false, false);

            if (_opt.Value == 0)
                return input.SwapStreamsAndReturn("Value is set to zero, no cycling is needed!", false, false);

            // Get a reference to the source and destination streams
            Stream sourceFile = input.InputStream;
            Stream destFile = input.OutputStream;

            // Amount to cycle each byte by
            Int16 rVal = _opt.Value;

            // Read may return fewer bytes than the buffer holds, so only the first rBytes entries
            // are cycled and written each pass.
            byte[] buff = new byte[100000];
            int rBytes = 0;
            while ((rBytes = sourceFile.Read(buff, 0, buff.Length)) > 0)
            {
                for (int idx = 0; idx < rBytes; idx++)
                {
                    // The cast to byte keeps the low 8 bits, so the stored result is (byte +
                    // amount) mod 256 for any Int16 amount; the ±256 corrections only matter for
                    // amounts within ±255. For example, 253 + 3 = 256 becomes 0, and 1 − 3 = −2
                    // becomes 254.
                    var b = (Int16)(buff[idx] + rVal);
                    if (b > 255)
                    {
                        b -= 256;
                    }
                    else if (b < 0)
                    {
                        b += 256;
                    }

                    buff[idx] = (byte)b;
                }

                destFile.Write(buff, 0, rBytes);
            }

            // Unlike the refusal paths, success does not swap the streams: the cycled data stays
            // in OutputStream, and WasModified tells the caller to use it.
            destFile.Flush();
            input.WasModified = true;

            return input;
        }

        #endregion
    }
}
