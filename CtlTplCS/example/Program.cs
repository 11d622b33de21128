/*
 * Builds a 640x480 form filled by a CSUCTemplate, loads the picture named by the first argument or
 * the parameterless default, optionally applies a scaling, then runs the form.
 */
using System;
using System.Drawing;
using System.Globalization;
using System.Windows.Forms;
using CtlTplCS;

// Hosts CSUCTemplate on a form: Program [picture file] [scaling].
static class Program
{
    [STAThread]
    static void Main(string[] args)
    {
        var form = new Form { Text = "CSUCTemplate", ClientSize = new Size(640, 480) };
        var viewer = new CSUCTemplate { Dock = DockStyle.Fill };
        form.Controls.Add(viewer);

        if (args.Length > 0) viewer.LoadFile(args[0]); else viewer.LoadFile();
        // The invariant culture makes "1.5" parse the same under any locale; a malformed value
        // throws before the form appears.
        if (args.Length > 1) viewer.Scaling = double.Parse(args[1], CultureInfo.InvariantCulture);

        Application.Run(form);
    }
}
