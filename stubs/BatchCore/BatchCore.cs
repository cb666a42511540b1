// Stand-in for the SDK of the batch file-processing host program, which can't be had here:
// only the types and members that the CustomActionsCS plug-in uses.
using System;
using System.Drawing;
using System.IO;
using System.Windows.Forms;

namespace BinaryMark.Batch.Core
{
    public enum ProcessingStepCategory { _Custom }

    public enum ProcessingStepType { DataFileOperation }

    public interface iProcessingStep
    {
        delegate void OptionsChangedEventHandler(iProcessingStep aSender, string AffectedPropertyName);

        event OptionsChangedEventHandler OptionsChanged;
        string ID { get; }
        string Name { get; }
        string ShortName { get; }
        string Description { get; }
        string ShortDescription { get; }
        Image Picture { get; }
        ProcessingStepCategory Group { get; }
        Color Color { get; }
        bool HasOptions { get; }
        ProcessingStepType Type { get; }
        ProcessingStepOptionsBase Options { get; set; }
        UserControl OptionsUI { get; }
        string DynamicName { get; }
        string DynamicShortName { get; }
        Image Icon12 { get; }
    }

    public interface iAction
    {
        ProcessingObject Process(ProcessingObject input);
    }

    [Serializable]
    public abstract class ProcessingStepOptionsBase
    {
        [field: NonSerialized]
        public event Action<ProcessingStepOptionsBase, string> OptionsChanged;

        public bool Silent { get; set; }

        public void RaiseOptionsChanged(ProcessingStepOptionsBase aSender, string AffectedPropertyName)
        {
            OptionsChanged?.Invoke(aSender, AffectedPropertyName);
        }

        public abstract string Summary(bool aShort = true);
    }

    public class ProcessingObject
    {
        public Stream InputStream { get; set; }
        public Stream OutputStream { get; set; }
        public bool WasModified { get; set; }
        public string Message { get; private set; }

        public ProcessingObject SwapStreamsAndReturn(string aMessage, bool aFlag1, bool aFlag2)
        {
            Message = aMessage;
            (InputStream, OutputStream) = (OutputStream, InputStream);
            return this;
        }
    }
}
