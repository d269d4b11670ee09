using System;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using Device;
using Plugin.InAppBilling;
using SkiaSharp;
using Xunit;

namespace LanleFen.Tests
{
    /// <summary>
    /// The utilities: pure compound properties and their JSON export (J54), the true critical
    /// point (J55) and phase envelope (J56), both behind the utility pack, and the binary envelope (J57).
    /// </summary>
    public class UtilitiesTests : IDisposable
    {
        public void Dispose() => CrossInAppBilling.ClearOwnedForTest();

        /// <summary>Started (behind the utility pack when asked), first-run dialogs answered, the compounds picked and Raoult's Law added.</summary>
        static Session Open(bool utilityPack, params string[] compounds)
        {
            CrossInAppBilling.ClearOwnedForTest();
            if (utilityPack) CrossInAppBilling.MarkOwnedForTest("utilitypack");
            var s = new Session(Path.Combine(Path.GetTempPath(), "i8-" + Guid.NewGuid().ToString("N")));
            s.Start();
            s.Run("button positive");
            s.Run("button positive");
            s.Run("tap @BtnCompounds");
            foreach (var c in compounds) s.Run("tap \"" + c + "\"");
            s.Run("back");
            s.Run("tap @btnPPMgmt");
            s.Run("select @propertypackagesspinner1 0");
            s.Run("back");
            return s;
        }

        static string Properties(Session s, string compound)
        {
            s.Run("tap @btnUtilities");
            s.Run("tap @util_btn_pureprops");
            s.Run("select Compound " + compound);
            s.Run("tap \"View Properties\"");
            return s.Run("screen");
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
        /// Two compounds' constants and charts (vapour pressure rising, liquid density falling);
        /// the export (request 71) writes the compound's JSON, which the compounds list loads
        /// back (renamed, as a compound already listed is skipped) with the same properties.
        /// </summary>
        [Fact]
        public void PureCompoundPropertiesChartAndJsonExport()
        {
            using (var s = Open(false, "Water", "Benzene"))
            {
                foreach (var (c, tc) in new[] { ("Water", "647.1000"), ("Benzene", "562.2000") })
                {
                    string props = Properties(s, c);
                    Assert.Matches("Critical Temperature \\(K\\)\"\\s+#\\d+ TextView \"" + tc, props);
                    s.Run("tap \"Vapor Pressure\"");
                    Assert.Matches("PlotView \"Vapor Pressure\" \\| .*: 51 points .*y rising", s.Run("screen"));
                    s.Run("back");
                    s.Run("tap Density");
                    Assert.Matches("PlotView \"Density\" \\| .*: 51 points .*y falling", s.Run("screen"));
                    s.Run("back");
                    s.Run("back");
                    s.Run("back");
                    s.Run("back");
                }

                string benzene = Properties(s, "Benzene");
                s.Run("back");
                string json = Path.Combine(s.DataDir, "export", "benzene.json");
                Directory.CreateDirectory(Path.GetDirectoryName(json));
                Assert.Contains("request 71", s.Run("tap \"Export Selected Compound to JSON File\""));
                Assert.Contains("toast: Compound data saved successfully.", s.Run("pick " + json));
                File.WriteAllText(json, File.ReadAllText(json).Replace("\"Name\": \"Benzene\"", "\"Name\": \"Benzene copy\""));
                s.Run("back");
                s.Run("back");

                s.Run("tap @BtnCompounds");
                s.Run("tap \"Load Compound from JSON\"");
                s.Run("pick " + json);
                Assert.Contains("Successfully added Benzene copy", s.Run("screen"));
                s.Run("button positive");
                s.Run("tap @BtnCompounds");
                s.Run("tap \"Benzene copy\"");
                s.Run("back");
                Assert.Equal(benzene.Replace("\"Benzene\"", "\"Benzene copy\""), Properties(s, "Benzene copy"));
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
            using (var s = Open(false, "Benzene", "Toluene"))
            {
                s.Run("tap @btnUtilities");
                s.Run("tap @util_btn_binenv");
                s.Run("select \"Envelope Type\" T-x-y");
                s.Run("select \"Compound 1\" Benzene");
                s.Run("tap \"Build Envelope\"");
                Assert.Contains("\"Error: Add/Setup  Property Package and try again.\"", s.Run("screen"));
                s.Run("select \"Compound 2\" Benzene");
                Assert.Contains("toast: Please select two different compounds and try again.", s.Run("tap \"Build Envelope\""));

                s.Run("select \"Compound 2\" Toluene");
                s.Run("tap \"Build Envelope\"");
                string txy = s.Run("screen");
                Assert.Contains("\"T-x-y (Benzene / Toluene)\" | Bubble Points: 21 points (0, 383.8) .. (1, 353.2), y falling | Dew Points: 21 points (0, 383.8) .. (1, 353.2), y falling", txy);
                var rows = Regex.Matches(txy, @"\\n(0\.\d+)\t(0\.\d+)\t").Select(m => (x: double.Parse(m.Groups[1].Value, CultureInfo.InvariantCulture), y: double.Parse(m.Groups[2].Value, CultureInfo.InvariantCulture))).ToList();
                Assert.True(rows.Count > 10);
                Assert.All(rows, r => Assert.True(r.y > r.x));
                string png = Regex.Match(s.Run("tap @content_calc_button_saveplot_img"), @"saved to (\S+\.png)").Groups[1].Value;
                Assert.True(HasDrawing(png));

                s.Run("select \"Envelope Type\" P-x-y");
                s.Run("tap \"Build Envelope\"");
                Assert.Matches(@"""P-x-y \(Benzene / Toluene\)"" \| Bubble Points: 21 points \(0, 36\d\d\.\d\) .. \(1, 12\d\d\d\), y rising \| Dew Points: 21 points \(0, 36\d\d\.\d\) .. \(1, 12\d\d\d\), y rising", s.Run("screen"));
            }
        }

        /// <summary>
        /// Behind the utility pack: the true critical point of a benzene/toluene stream (Kay's
        /// rule: 0.4 x 562.2 + 0.6 x 591.8 K), and its phase envelope with text, chart and both exports.
        /// </summary>
        [Fact]
        public void CriticalPointAndPhaseEnvelopeBehindTheUtilityPack()
        {
            using (var s = Open(true, "Benzene", "Toluene"))
            {
                s.Run("tap @btnAddRemoveUO");
                s.Run("drag @BtnMaterialStream 100 100");
                s.Run("canvas 100 100");
                s.Run("tap @btnProperties");
                s.Run("type Benzene 0.4");
                s.Run("type Toluene 0.6");
                s.Run("tap @btnSaveClose");
                s.Run("back");

                s.Run("tap @btnUtilities");
                s.Run("tap @util_btn_truecritpt");
                s.Run("select \"Material Stream\" MSTR-001");
                s.Run("tap Calculate");
                Assert.Contains("Tc = 579.96 K", s.Run("screen"));
                s.Run("back");

                s.Run("tap @util_btn_phenv");
                s.Run("select \"Material Stream\" MSTR-001");
                s.Run("select \"Envelope Type\" VLE");
                s.Run("tap \"Build Envelope\"");
                string env = s.Run("screen");
                Assert.Matches(@"Bubble Points: 41 points .*y rising \| Dew Points: 41 points .*y rising \| Critical Point \(Kay\): 1 points \(579\.96", env);
                Assert.Contains("\"Phase envelope (ideal model: Raoult's law, Lee-Kesler vapour pressures)\\n\\nBubble Points: T (K), P (Pa)\\n261.776\t1000", env);
                string pdf = Regex.Match(s.Run("tap @phasenvelope_btnSavePDF"), @"saved to (\S+\.pdf)").Groups[1].Value;
                Assert.True(new FileInfo(pdf).Length > 1000);
                string png = Regex.Match(s.Run("tap @phasenvelope_btnSavePNG"), @"saved to (\S+\.png)").Groups[1].Value;
                Assert.True(HasDrawing(png));
            }
        }
    }
}
