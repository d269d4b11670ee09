using System;
using System.IO;
using System.Linq;
using Android.App;
using Device;
using Xunit;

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

        private static void Run(Action<string, Session> body)
        {
            string data = Path.Combine(Path.GetTempPath(), "i5-test-" + Guid.NewGuid().ToString("N"));
            try
            {
                using (var s = Open(data)) body(data, s);
            }
            finally
            {
                try { Directory.Delete(data, true); } catch (IOException) { }
            }
        }

        private static Session Open(string data)
        {
            var s = new Session(data);
            s.Start();
            string top;
            while ((top = s.Run("screen")).StartsWith("dialog: Release Notes") || top.Contains("USAGE/CRASH ANALYTICS")) s.Run("button positive");
            return s;
        }

        private static void OpenSample(Session s, string name)
        {
            s.Run("tap @BtnLoad");
            s.Run("button neutral");
            s.Run("tap " + name);
        }

        /// <summary>J11, J12, J14: a solved sample saved to a picked file, New empties it, Load brings back the same objects,
        /// links and results, and it solves again to the same figures; a file that is not XML shows the code's error.</summary>
        [Fact]
        public void SaveNewLoadRoundTrips() => Run((data, s) =>
        {
            OpenSample(s, "MixingAndFlash.xml");
            Assert.Contains("solved successfully", s.Run("tap @BtnSolve"));
            string before = State(), file = Path.Combine(data, "saved.xml");
            Assert.Contains("MIX-001 <- MSTR-001,MSTR-002,-", before);
            Assert.Contains("(request 43)", s.Run("tap @BtnSave"));
            Assert.Contains("toast: Simulation data saved successfully.", s.Run("pick " + file));

            s.Run("tap @BtnNew");
            s.Run("button positive");
            Assert.Empty(Fs.SimulationObjects);
            Assert.Empty(((PortableFlowsheetDrawing.GraphicsSurface)Fs.GetSurface()).DrawingObjects);

            s.Run("tap @BtnLoad");
            s.Run("button positive");
            s.Run("pick " + file);
            Assert.Equal(before, State());
            Assert.Contains("solved successfully", s.Run("tap @BtnSolve"));
            Assert.Equal(before, State());

            File.WriteAllText(Path.Combine(data, "notes.xml"), "not a flowsheet");
            s.Run("tap @BtnLoad");
            s.Run("button positive");
            s.Run("pick " + Path.Combine(data, "notes.xml"));
            string err = s.Run("screen");
            Assert.Contains("dialog: Error", err);
            Assert.Contains("Data at the root level is invalid", err);
        });

        /// <summary>J13, J16: "Open a Sample" lists every asset sample, each opens, passes the gate and solves;
        /// the benchmark solves every sample and shows each one's time.</summary>
        [Fact]
        public void SamplesOpenSolveAndBenchmark() => Run((data, s) =>
        {
            Assert.True(Samples.Length >= 2);
            s.Run("tap @BtnLoad");
            s.Run("button neutral");
            string list = s.Run("screen");
            foreach (var name in Samples) Assert.Contains("Button \"" + name + "\"", list);
            s.Run("back");
            foreach (var name in Samples)
            {
                OpenSample(s, name);
                Assert.DoesNotContain("dialog:", s.Run("screen"));
                Assert.NotEmpty(Fs.SimulationObjects);
                Assert.Contains("solved successfully", s.Run("tap @BtnSolve"));
                Assert.All(Fs.SimulationObjects.Values, o => Assert.True(o.Calculated, o.GraphicObject.Tag));
            }

            s.Run("tap @BtnAbout");
            s.Run("button neutral");
            s.Run("button positive");
            string result = s.Run("screen");
            Assert.Contains("dialog: Benchmark Results", result);
            foreach (var name in Samples) Assert.Matches(Path.GetFileNameWithoutExtension(name) + @": \d+\.\d\d s", result);
            Assert.Contains("Total solving time", result);
            Assert.Empty(Fs.SimulationObjects);
        });

        /// <summary>J15: the text report holds every object's figures; the PDF is a PDF with the same lines on its pages.</summary>
        [Fact]
        public void ReportsAsTextAndPdf() => Run((data, s) =>
        {
            OpenSample(s, "MixingAndFlash.xml");
            s.Run("tap @BtnSolve");
            string txt = Path.Combine(data, "r.txt"), pdf = Path.Combine(data, "r.pdf");
            s.Run("tap @btnSaveReport");
            s.Run("tap @btn_export_txt");
            Assert.Contains("Simulation report saved successfully.", s.Run("pick " + txt) + s.Run("screen"));
            s.Run("button positive");
            s.Run("tap @btn_export_pdf");
            s.Run("pick " + pdf);
            Assert.Contains("Simulation report saved successfully.", s.Run("screen"));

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
            string data = Path.Combine(Path.GetTempPath(), "i5-test-" + Guid.NewGuid().ToString("N")), folder = Path.Combine(data, "Documents", "backup");
            string before, name = "noname_backup_" + DateTime.Now.Ticks;
            System.Xml.Linq.XDocument xdoc;
            try
            {
                using (var s = Open(data))
                {
                    OpenSample(s, "PumpAndSplitter.xml");
                    s.Run("tap @BtnSolve");
                    before = State();
                    ((MainActivity)Phone.TopActivity).PurgeBackupFolder();
                    xdoc = Fs.SaveToXML();
                }
                xdoc.Save(Path.Combine(folder, name));
                using (var s = Open(data))
                {
                    Assert.Contains("Button \"" + name + "\"", s.Run("screen"));
                    s.Run("tap " + name);
                    Assert.Equal(before, State());
                    s.Run("back");
                    s.Run("button negative");
                    Assert.Empty(Directory.GetFiles(folder));
                }
            }
            finally
            {
                try { Directory.Delete(data, true); } catch (IOException) { }
            }
        }

        /// <summary>J10: Back asks to save; Yes saves the flowsheet through the document picker.</summary>
        [Fact]
        public void BackAsksToSaveAndYesSaves() => Run((data, s) =>
        {
            OpenSample(s, "MixingAndFlash.xml");
            s.Run("back");
            Assert.Contains("message: Do you want to save current flowsheet data before exiting?", s.Run("screen"));
            Assert.Contains("(request 43)", s.Run("button positive"));
            string file = Path.Combine(data, "exit.xml");
            s.Run("pick " + file);
            Assert.Equal(Fs.SimulationObjects.Count, System.Xml.Linq.XDocument.Load(file).Root.Element("SimulationObjects").Elements().Count());
        });

        /// <summary>J12 gate: a file holding a locked object (the Solids Separator, which the palette only dims) is loaded
        /// and then dropped with the code's message.</summary>
        [Fact]
        public void LockedContentIsLoadedThenDropped() => Run((data, s) =>
        {
            s.Run("tap @BtnCompounds");
            s.Run("tap Water");
            s.Run("back");
            s.Run("tap @btnPPMgmt");
            s.Run("select @propertypackagesspinner1 Raoult's Law");
            s.Run("back");
            s.Run("tap @btnAddRemoveUO");
            s.Run("drag @BtnSolidsSeparator 200 200");
            string file = Path.Combine(data, "solids.xml");
            s.Run("tap @BtnSave");
            s.Run("pick " + file);
            s.Run("tap @BtnLoad");
            s.Run("button positive");
            s.Run("pick " + file);
            string err = s.Run("screen");
            Assert.Contains("currently locked:\\n\\nSolids Separator", err);
            s.Run("button positive");
            Assert.Empty(Fs.SimulationObjects);
        });
    }
}
