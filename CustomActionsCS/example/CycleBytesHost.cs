// Does the host program's part, and no more: lists the step, shows its options page, then runs it over files.
// Arguments: an output folder, then one or more files.
using System;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using BinaryMark.Batch.Core;
using CustomActionsCS;

static class CycleBytesHost
{
    [STAThread]
    static void Main(string[] args)
    {
        var template = aCycleBytes.GetVirtualInstance();
        Console.WriteLine("{0}: {1} - {2}", template.ID, template.Name, template.Description);

        iProcessingStep step = new aCycleBytes();
        var ok = new Button { Text = "OK", DialogResult = DialogResult.OK, Dock = DockStyle.Bottom };
        var dialog = new Form { Text = step.Name, AcceptButton = ok, Height = 120 };
        var page = step.OptionsUI;
        page.Dock = DockStyle.Fill;
        dialog.Controls.Add(page);
        dialog.Controls.Add(ok);
        dialog.ShowDialog();
        Console.WriteLine(step.Options.Summary());

        foreach (var file in args.Skip(1))
        {
            using (var input = File.OpenRead(file))
            {
                var result = ((iAction)step).Process(new ProcessingObject { InputStream = input, OutputStream = new MemoryStream() });
                if (result.WasModified)
                    File.WriteAllBytes(Path.Combine(args[0], Path.GetFileName(file)), ((MemoryStream)result.OutputStream).ToArray());
                Console.WriteLine("{0}: {1}", file, result.WasModified ? "modified" : result.Message);
            }
        }
    }
}
