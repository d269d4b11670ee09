using System;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using Device;
using Plugin.InAppBilling;
using SkiaSharp;
using Xunit;
using static LanleFen.Tests.TestKit;

namespace LanleFen.Tests
{
    /// <summary>
    /// The utilities: pure compound properties and their JSON export (J54), the true critical
    /// point (J55) and phase envelope (J56), both behind the utility pack, and the binary envelope (J57).
    /// </summary>
    public class UtilitiesTests : IDisposable
    {
        public void Dispose() => CrossInAppBilling.ClearOwnedForTest();

        static string Properties(Session s, string compound)
        {
            Run(s, "tap @btnUtilities\ntap @util_btn_pureprops\nselect Compound " + compound + "\ntap \"View Properties\"");
            return Run(s, "screen");
        }

        /// <summary>Some pixel of the PNG differs from its top-left (background) pixel by more than a grey step.</summary>
        static bool HasDrawing(string png)
        {
            using (var bmp = SKBitmap.Decode(png))
            {
                var bg = bmp.GetPixel(0, 0);
                return bmp.Pixels.Count(p => Math.Abs(p.Red - bg.Red) + Math.Abs(p.Green - bg.Green) + Math.Abs(p.Blue - bg.Blue) > 60) > 500;
            }
        }

        /// <summary>
        /// A compound's constants and charts (vapour pressure rising, liquid density falling);
        /// the export (request 71) writes the compound's JSON.
        /// </summary>
        [Fact]
        public void PureCompoundPropertiesChartAndJsonExport()
        {
            using (var s = Open(NewData(), new string[0], "Water", "Benzene"))
            {
                Assert.Matches("Critical Temperature \\(K\\)\"\\s+#\\d+ TextView \"647.1000", Properties(s, "Water"));
                Run(s, "tap \"Vapor Pressure\"");
                Assert.Matches("PlotView \"Vapor Pressure\" \\| .*: 51 points .*y rising", Run(s, "screen"));
                Run(s, "back\ntap Density");
                Assert.Matches("PlotView \"Density\" \\| .*: 51 points .*y falling", Run(s, "screen"));
                Run(s, "back\nback\nback\nback");

                // a compound with no boiling point nor liquid heat capacity limits still charts its liquid heat capacity
                string testane = Path.Combine(s.DataDir, "testane.json");
                File.WriteAllText(testane, "{\"Name\":\"Testane\",\"Molar_Weight\":72.15,\"Critical_Temperature\":469.7,\"Critical_Pressure\":3370000}");
                Run(s, "tap @BtnCompounds\ntap @btn_loadcompfromjson\npick " + testane + "\nbutton positive\ntap @BtnCompounds\ntap Testane\nback");
                Properties(s, "Testane");
                Assert.Contains("PlotView \"Heat Capacity\" | Heat Capacity (kJ/[kg.K]): 51 points", Run(s, "tap \"Heat Capacity\"\nscreen"));
                Run(s, "back\nback\nback\nback");

                Properties(s, "Benzene");
                Run(s, "back");
                string json = Path.Combine(s.DataDir, "export", "benzene.json");
                Directory.CreateDirectory(Path.GetDirectoryName(json));
                Assert.Contains("request 71", Run(s, "tap \"Export Selected Compound to JSON File\""));
                Assert.Contains("toast: Compound data saved successfully.", Run(s, "pick " + json));
            }
        }

        /// <summary>
        /// T-x-y and P-x-y of benzene/toluene: both curves meet at the pure compounds' boiling
        /// points (pressures), the vapour is richer in benzene than the liquid (bubble below dew
        /// in T-x-y), the PNG export shows the chart; a blank or repeated compound is refused.
        /// </summary>
        [Fact]
        public void BinaryEnvelopeTxyPxyAndRefusals()
        {
            using (var s = Open(NewData(), new string[0], "Benzene", "Toluene"))
            {
                Run(s, "tap @btnUtilities\ntap @util_btn_binenv\nselect \"Envelope Type\" T-x-y\nselect \"Compound 1\" Benzene\ntap \"Build Envelope\"");
                Assert.Contains("\"Error: Add/Setup  Property Package and try again.\"", Run(s, "screen"));
                Run(s, "select \"Compound 2\" Benzene");
                Assert.Contains("toast: Please select two different compounds and try again.", Run(s, "tap \"Build Envelope\""));

                Run(s, "select \"Compound 2\" Toluene\ntap \"Build Envelope\"");
                string txy = Run(s, "screen");
                Assert.Contains("\"T-x-y (Benzene / Toluene)\" | Bubble Points: 21 points (0, 383.8) .. (1, 353.2), y falling | Dew Points: 21 points (0, 383.8) .. (1, 353.2), y falling", txy);
                var rows = Regex.Matches(txy, @"\\n(0\.\d+)\t(0\.\d+)\t").Select(m => (x: double.Parse(m.Groups[1].Value, CultureInfo.InvariantCulture), y: double.Parse(m.Groups[2].Value, CultureInfo.InvariantCulture))).ToList();
                Assert.True(rows.Count > 10);
                Assert.All(rows, r => Assert.True(r.y > r.x));
                string png = Regex.Match(Run(s, "tap @content_calc_button_saveplot_img"), @"saved to (\S+\.png)").Groups[1].Value;
                Assert.True(HasDrawing(png));

                Run(s, "select \"Envelope Type\" P-x-y\ntap \"Build Envelope\"");
                Assert.Matches(@"""P-x-y \(Benzene / Toluene\)"" \| Bubble Points: 21 points \(0, 36\d\d\.\d\) .. \(1, 12\d\d\d\), y rising \| Dew Points: 21 points \(0, 36\d\d\.\d\) .. \(1, 12\d\d\d\), y rising", Run(s, "screen"));
            }
        }

        /// <summary>
        /// Behind the utility pack: the true critical point of a benzene/toluene stream (Kay's
        /// rule: 0.4 x 562.2 + 0.6 x 591.8 K), its phase envelope with text, chart and both exports, and
        /// the envelope of type Critical Point, charted with its text.
        /// </summary>
        [Fact]
        public void CriticalPointAndPhaseEnvelopeBehindTheUtilityPack()
        {
            using (var s = Open(NewData(), new[] { "utilitypack" }, "Benzene", "Toluene"))
            {
                Run(s, @"tap @btnAddRemoveUO
                    drag @BtnMaterialStream 100 100
                    canvas 100 100
                    tap @btnProperties
                    type Benzene 0.4
                    type Toluene 0.6
                    tap @btnSaveClose
                    back
                    tap @btnUtilities
                    tap @util_btn_truecritpt
                    select ""Material Stream"" MSTR-001
                    tap Calculate");
                Assert.Contains("Tc = 579.96 K", Run(s, "screen"));
                Run(s, @"back
                    tap @util_btn_phenv
                    select ""Material Stream"" MSTR-001
                    select ""Envelope Type"" VLE
                    tap ""Build Envelope""");
                string env = Run(s, "screen");
                Assert.Matches(@"Bubble Points: 41 points .*y rising \| Dew Points: 41 points .*y rising \| Critical Point \(Kay\): 1 points \(579\.96", env);
                Assert.Contains("\"Phase envelope (ideal model: Raoult's law, Lee-Kesler vapour pressures)\\n\\nBubble Points: T (K), P (Pa)\\n261.776\t1000", env);
                string pdf = Regex.Match(Run(s, "tap @phasenvelope_btnSavePDF"), @"saved to (\S+\.pdf)").Groups[1].Value;
                Assert.StartsWith("%PDF-", File.ReadAllText(pdf));
                Assert.True(new FileInfo(pdf).Length > 1000);
                string png = Regex.Match(Run(s, "tap @phasenvelope_btnSavePNG"), @"saved to (\S+\.png)").Groups[1].Value;
                Assert.True(HasDrawing(png));

                // the "Critical Point" type charts the point beside its text
                string crit = Run(s, "select \"Envelope Type\" Critical Point\ntap \"Build Envelope\"\nscreen");
                Assert.Contains("PlotView @phasenvelope_plotView \"Critical Point\" | Critical Point (Kay): 1 points (579.96", crit);
                Assert.Contains("Tc = 579.96 K", crit);

                // settings: point limits typed with decimals are taken whole
                Run(s, "tap \"Envelope Settings\"\nscreen\ntype #35 20.5\ntype #53 30.5\nbutton positive");
                string set = Run(s, "tap \"Envelope Settings\"\nscreen");
                Assert.Contains("#35 EditText \"20\"", set);
                Assert.Contains("#53 EditText \"30\"", set);
            }
        }
    }
}
