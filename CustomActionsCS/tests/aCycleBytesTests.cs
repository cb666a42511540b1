/*
 * xUnit tests that drive the step through the same interfaces the host uses: a round trip of
 * cycling up and back down, the early-refusal messages with nothing written, the binding of the
 * options page together with event forwarding, and the summary text.
 */
using System.IO;
using System.Linq;
using System.Windows.Forms;
using BinaryMark.Batch.Core;
using CustomActionsCS;
using Xunit;

public class aCycleBytesTests
{
    /// <summary>
    /// Sets the amount by casting Options to the concrete type, which goes through the
    /// constructor's subscription.
    /// </summary>
    static iProcessingStep Step(short value)
    {
        iProcessingStep step = new aCycleBytes();
        ((aCycleBytesOptions)step.Options).Value = value;
        return step;
    }

    static ProcessingObject Process(iProcessingStep step, Stream input)
    {
        return ((iAction)step).Process(new ProcessingObject { InputStream = input, OutputStream = new MemoryStream() });
    }

    [Fact]
    public void CyclingUpThenDownGivesTheBytesBack()
    {
        var bytes = new byte[] { 0, 1, 128, 253, 255 };
        var up = Process(Step(3), new MemoryStream(bytes));
        var cycled = ((MemoryStream)up.OutputStream).ToArray();
        Assert.True(up.WasModified);
        // The wrap-around shows here: 253 + 3 gives 0 and 255 + 3 gives 2.
        Assert.Equal(new byte[] { 3, 4, 131, 0, 2 }, cycled);

        var down = Process(Step(-3), new MemoryStream(cycled));
        Assert.Equal(bytes, ((MemoryStream)down.OutputStream).ToArray());
    }

    [Theory]
    [InlineData(false, 1, "No Input Stream")]
    [InlineData(true, 1, "Input Stream's length is zero!")]
    [InlineData(true, 0, "Value is set to zero, no cycling is needed!")]
    public void RefusesWithoutWriting(bool withInput, short value, string message)
    {
        var output = new MemoryStream();
        // A null stream trips the first check; for the zero-value case, a one-byte stream gets
        // past the length check so that the zero check is the one reached, and the other cases get
        // an empty stream.
        var input = new ProcessingObject { InputStream = withInput ? new MemoryStream(value == 0 ? new byte[] { 7 } : new byte[0]) : null, OutputStream = output };
        var result = ((iAction)Step(value)).Process(input);
        Assert.Equal(message, result.Message);
        Assert.False(result.WasModified);
        Assert.Equal(0, output.Length);
    }

    [Fact]
    public void OptionsPageEditsTheStepsCurrentOptions()
    {
        iProcessingStep step = Step(5);
        var raised = 0;
        step.OptionsChanged += (sender, name) => raised++;
        var page = step.OptionsUI;
        var box = page.Controls.OfType<NumericUpDown>().Single();
        Assert.Equal(5, box.Value);

        box.Value = 9;
        Assert.Equal(9, ((aCycleBytesOptions)step.Options).Value);
        // One change of the box produces exactly one forwarded OptionsChanged.
        Assert.Equal(1, raised);

        var old = (aCycleBytesOptions)step.Options;
        step.Options = new aCycleBytesOptions { Value = 12 };
        // The box shows 12 because the Options setter rebinds the shared page.
        Assert.Equal(12, box.Value);
        old.Value = 2;
        // The count is still 1 because the setter unsubscribed the step from the replaced object.
        Assert.Equal(1, raised);
        box.Value = 20;
        Assert.Equal(20, ((aCycleBytesOptions)step.Options).Value);
        Assert.Equal(2, raised);
    }

    [Fact]
    public void SummaryNamesTheAmount()
    {
        Assert.Equal("Cycle bytes: -4", new aCycleBytesOptions { Value = -4 }.Summary());
    }
}
