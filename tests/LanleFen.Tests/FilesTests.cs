using System;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using Android.App;
using Device;
using Xunit;
using static LanleFen.Tests.TestKit;

namespace LanleFen.Tests
{
    /// <summary>New, save, open, samples, backups, reports, exit and the benchmark (issue 5).</summary>
    public class FilesTests
    {
        private static readonly string[] Samples = Directory.GetFiles(Path.Combine(AppContext.BaseDirectory, "Assets"), "*.xml")
            .Select(Path.GetFileName).OrderBy(n => n, StringComparer.Ordinal).ToArray();

        private static Flowsheet Fs => ((MainActivity)Phone.TopActivity).flowsheet;

        /// <summary>Every object's tag, status, inlet sources and properties in the flowsheet's units (the report's lines, without the date).</summary>
        private static string State()
        {
            var report = new MemoryStream();
            Fs.GenerateReport(Fs.SimulationObjects.Values.ToList(), PortableInterfaces.Enums.ReportFormat.Text, report);
            return string.Join("\n", Fs.SimulationObjects.Values.Select(o => o.GraphicObject.Tag + " <- " +
                string.Join(",", o.GraphicObject.InputConnectors.Select(c => c.IsAttached ? c.AttachedConnector.AttachedFrom.Tag : "-"))))
                + string.Join("\n", System.Text.Encoding.UTF8.GetString(report.ToArray()).Split('\n').Where(l => !l.StartsWith("Date:")));
        }

        private static void App(Action<string, Session> body)
        {
            string data = NewData();
            try
            {
                using (var s = Open(data)) body(data, s);
            }
            finally
            {
                try { Directory.Delete(data, true); } catch (IOException) { }
            }
        }

        private static void OpenSample(Session s, string name) => Run(s, "tap @BtnLoad\nbutton neutral\ntap " + name);

        /// <summary>J11, J12, J14: a solved sample saved to a picked file, New empties it, Load brings back the same objects,
        /// links and results, and it solves again to the same figures; a file that is not XML shows the code's error.</summary>
        [Fact]
        public void SaveNewLoadRoundTrips() => App((data, s) =>
        {
            OpenSample(s, "MixingAndFlash.xml");
            Assert.Contains("solved successfully", Run(s, "tap @BtnSolve"));
            string before = State(), file = Path.Combine(data, "saved.xml");
            Assert.Contains("MIX-001 <- MSTR-001,MSTR-002,-", before);
            Assert.Contains("(request 43)", Run(s, "tap @BtnSave"));
            Assert.Contains("toast: Simulation data saved successfully.", Run(s, "pick " + file));

            Run(s, "tap @BtnNew\nbutton positive");
            Assert.Empty(Fs.SimulationObjects);
            Assert.Empty(((PortableFlowsheetDrawing.GraphicsSurface)Fs.GetSurface()).DrawingObjects);

            Run(s, "tap @BtnLoad\nbutton positive\npick " + file);
            Assert.Equal(before, State());
            Assert.Contains("solved successfully", Run(s, "tap @BtnSolve"));
            Assert.Equal(before, State());

            File.WriteAllText(Path.Combine(data, "notes.xml"), "not a flowsheet");
            Run(s, "tap @BtnLoad\nbutton positive\npick " + Path.Combine(data, "notes.xml"));
            string err = Run(s, "screen");
            Assert.Contains("dialog: Error", err);
            Assert.Contains("Data at the root level is invalid", err);
            Assert.StartsWith("activity: MainActivity", Run(s, "button positive\nscreen"));
            File.WriteAllText(Path.Combine(data, "odd.xml"), "<Flowsheet><SimulationObjects><SimulationObject Type=\"Nope\"/></SimulationObjects></Flowsheet>");
            Assert.Contains("Unknown object type Nope.", Run(s, "tap @BtnLoad\nbutton positive\npick " + Path.Combine(data, "odd.xml") + "\nscreen"));
        });

        /// <summary>J13, J16: "Open a Sample" lists every asset sample, each opens, passes the gate and solves; an opened sample's
        /// objects are selected at the points that screen lists and edited; the benchmark solves every sample and shows each one's time.</summary>
        [Fact]
        public void SamplesOpenSolveAndBenchmark() => App((data, s) =>
        {
            Assert.True(Samples.Length >= 2);
            Run(s, "tap @BtnLoad\nbutton neutral");
            string list = Run(s, "screen");
            foreach (var name in Samples) Assert.Contains("Button \"" + name + "\"", list);
            Run(s, "back");
            foreach (var name in Samples)
            {
                OpenSample(s, name);
                Assert.DoesNotContain("dialog:", Run(s, "screen"));
                Assert.NotEmpty(Fs.SimulationObjects);
                Assert.Contains("solved successfully", Run(s, "tap @BtnSolve"));
                Assert.All(Fs.SimulationObjects.Values, o => Assert.True(o.Calculated, o.GraphicObject.Tag));
            }

            OpenSample(s, "MixingAndFlash.xml");
            string canvas = Run(s, "screen");
            string At(string tag) => "canvas " + string.Join(" ", Regex.Match(canvas, tag + @" \((\d+), (\d+)\)").Groups.Values.Skip(1));
            Assert.Contains("@TextEditorTagText \"VALV-001\"", Run(s, At("VALV-001") + "\nscreen"));
            Assert.Contains("@TextEditorTagText \"MSTR-001\"", Run(s, At("MSTR-001") + "\nscreen"));
            Run(s, "tap @btnProperties\ntype \"Temperature (K)\" 350\ntap @btnSaveClose\nback");
            Assert.Contains("solved successfully", Run(s, "tap @BtnSolve"));
            Assert.Equal(350.0, (double)Fs.SimulationObjects.Values.First(o => o.GraphicObject.Tag == "MSTR-001").GetPropertyValue("PROP_MS_0"), 6);

            Run(s, "tap @BtnAbout\nbutton neutral\nbutton positive");
            string result = Run(s, "screen");
            Assert.Contains("dialog: Benchmark Results", result);
            foreach (var name in Samples) Assert.Matches(Path.GetFileNameWithoutExtension(name) + @": \d+\.\d\d s", result);
            Assert.Contains("Total solving time", result);
            Assert.Empty(Fs.SimulationObjects);
        });

        /// <summary>J15: the text report holds every object's figures; the PDF is a PDF with the same lines on its pages.</summary>
        [Fact]
        public void ReportsAsTextAndPdf() => App((data, s) =>
        {
            OpenSample(s, "MixingAndFlash.xml");
            Run(s, "tap @BtnSolve");
            string txt = Path.Combine(data, "r.txt"), pdf = Path.Combine(data, "r.pdf");
            Run(s, "tap @btnSaveReport\ntap @btn_export_txt");
            Assert.Contains("Simulation report saved successfully.", Run(s, "pick " + txt) + Run(s, "screen"));
            Run(s, "button positive\ntap @btn_export_pdf\npick " + pdf);
            Assert.Contains("Simulation report saved successfully.", Run(s, "screen"));

            string text = File.ReadAllText(txt), raw = File.ReadAllText(pdf);
            Assert.StartsWith("%PDF-", raw);
            Assert.EndsWith("%%EOF", raw.TrimEnd());
            foreach (var o in Fs.SimulationObjects.Values)
            {
                Assert.Contains(o.GraphicObject.Tag + " (", text);
                Assert.Contains("(" + o.GraphicObject.Tag + " \\(", raw);
            }
            var t = ((double)Fs.SimulationObjects.Values.First(o => o.GraphicObject.Tag == "MSTR-006").GetPropertyValue("PROP_MS_0")).ToString("N4");
            Assert.Contains(t + " K", text);
            Assert.Contains(t + " K) Tj", raw);
        });

        /// <summary>J8: a backup written as the 2-minute timer writes it (purge, then SaveToXML into backup/noname_backup_ticks)
        /// and left by an abnormal exit is listed by BackupsView at the next start and one tap restores it; Back, No purges the folder.</summary>
        [Fact]
        public void BackupListedAndRestored()
        {
            string data = NewData(), folder = Path.Combine(data, "Documents", "backup");
            string before, name = "noname_backup_" + DateTime.Now.Ticks;
            System.Xml.Linq.XDocument xdoc;
            try
            {
                using (var s = Open(data))
                {
                    OpenSample(s, "PumpAndSplitter.xml");
                    Run(s, "tap @BtnSolve");
                    before = State();
                    ((MainActivity)Phone.TopActivity).PurgeBackupFolder();
                    xdoc = Fs.SaveToXML();
                }
                xdoc.Save(Path.Combine(folder, name));
                using (var s = Open(data))
                {
                    Assert.Contains("Button \"" + name + "\"", Run(s, "screen"));
                    Run(s, "tap " + name);
                    Assert.Equal(before, State());
                    Run(s, "back\nbutton negative");
                    Assert.Empty(Directory.GetFiles(folder));
                }
                foreach (var bad in new[] { "not xml", "<Flowsheet><SimulationObjects><SimulationObject Type=\"Nope\"/></SimulationObjects></Flowsheet>" })
                {
                    File.WriteAllText(Path.Combine(folder, "bad"), bad);
                    using (var s = Open(data))
                    {
                        Assert.Contains("dialog: Error", Run(s, "tap bad\nscreen"));
                        Assert.StartsWith("activity: MainActivity", Run(s, "button positive\nscreen"));
                    }
                }
            }
            finally
            {
                try { Directory.Delete(data, true); } catch (IOException) { }
            }
        }

        /// <summary>J10: Back asks to save; Yes saves the flowsheet through the document picker.</summary>
        [Fact]
        public void BackAsksToSaveAndYesSaves() => App((data, s) =>
        {
            OpenSample(s, "MixingAndFlash.xml");
            Run(s, "back");
            Assert.Contains("message: Do you want to save current flowsheet data before exiting?", Run(s, "screen"));
            Assert.Contains("(request 43)", Run(s, "button positive"));
            string file = Path.Combine(data, "exit.xml");
            Run(s, "pick " + file);
            Assert.Equal(Fs.SimulationObjects.Count, System.Xml.Linq.XDocument.Load(file).Root.Element("SimulationObjects").Elements().Count());
        });

        /// <summary>J12 gate: a file holding a locked object (the Solids Separator, which the palette only dims) is loaded
        /// and then dropped with the code's message.</summary>
        [Fact]
        public void LockedContentIsLoadedThenDropped() => App((data, s) =>
        {
            Run(s, "tap @BtnCompounds\ntap Water\nback\ntap @btnPPMgmt\nselect @propertypackagesspinner1 Raoult's Law\nback\ntap @btnAddRemoveUO\ndrag @BtnSolidsSeparator 200 200");
            string file = Path.Combine(data, "solids.xml");
            Run(s, "tap @BtnSave\npick " + file + "\ntap @BtnLoad\nbutton positive\npick " + file);
            string err = Run(s, "screen");
            Assert.Contains("currently locked:\\n\\nSolids Separator", err);
            Run(s, "button positive");
            Assert.Empty(Fs.SimulationObjects);
        });
    }
}
