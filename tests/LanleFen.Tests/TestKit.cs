using System;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using Device;
using Plugin.InAppBilling;
using Xunit;

namespace LanleFen.Tests
{
    /// <summary>
    /// What the Device-driven tests share: a script of commands, a figure read from a result row,
    /// and a run of the app on a new data folder with some features owned.
    /// </summary>
    static class TestKit
    {
        /// <summary>Runs each line of the script (also split at ';' when asked), failing on any error.</summary>
        public static string Run(Session s, string script, bool semicolons = false)
        {
            var sb = new StringBuilder();
            foreach (var l in script.Split(semicolons ? new[] { '\n', ';' } : new[] { '\n' }).Select(x => x.Trim()).Where(x => x.Length > 0))
            {
                string r = s.Run(l);
                Assert.False(r.Contains("error:"), l + " -> " + r);
                sb.Append(r);
            }
            return sb.ToString();
        }

        /// <summary>The number on the line after the last row labelled <paramref name="label"/>.</summary>
        public static double Num(string output, string label)
        {
            var lines = output.Split('\n');
            int i = Array.FindLastIndex(lines, l => l.TrimEnd().EndsWith("\"" + label + "\""));
            Assert.True(i >= 0, "no row " + label);
            return double.Parse(lines[i + 1].Split('"')[1].Split(' ')[0], NumberStyles.Float | NumberStyles.AllowThousands, CultureInfo.InvariantCulture);
        }

        /// <summary>A new data folder.</summary>
        public static string NewData() => Path.Combine(Path.GetTempPath(), "test-" + Guid.NewGuid().ToString("N"));

        /// <summary>
        /// Starts the app on the data folder with the given features owned (the test gives them back),
        /// answers the first-run dialogs if they show, and picks the compounds, if any, with Raoult's Law.
        /// </summary>
        public static Session Open(string data, string[] owned = null, params string[] compounds)
        {
            foreach (var k in owned ?? new string[0]) CrossInAppBilling.MarkOwnedForTest(k);
            var s = new Session(data);
            s.Start();
            string top;
            while ((top = Run(s, "screen")).StartsWith("dialog: Release Notes") || top.Contains("USAGE/CRASH ANALYTICS")) Run(s, "button positive");
            if (compounds.Length > 0)
            {
                Run(s, "tap @BtnCompounds\n" + string.Concat(compounds.Select(c => "tap \"" + c + "\"\n")) + "back\ntap @btnPPMgmt\nselect @propertypackagesspinner1 0\nback");
            }
            return s;
        }

        /// <summary>Opens the app on a new data folder with the given features owned, runs the body and gives the features back.</summary>
        public static void App(string[] owned, Action<Session> body)
        {
            try
            {
                using (var s = Open(NewData(), owned)) body(s);
            }
            finally
            {
                CrossInAppBilling.ClearOwnedForTest();
            }
        }
    }
}
