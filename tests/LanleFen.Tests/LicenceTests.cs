using System;
using System.IO;
using System.Linq;
using Device;
using Plugin.InAppBilling;
using Xunit;

namespace LanleFen.Tests
{
    /// <summary>About, bug report, unlock features, the rate prompt and the licence gates (issue 10).</summary>
    public class LicenceTests
    {
        /// <summary>The palette buttons SetUnlockedContent gates (btnReactionSetsManager is only disabled, BtnSolidsSeparator only dimmed).</summary>
        private static readonly string[] Gated =
        {
            "BtnHeaterCooler", "BtnCPesExp", "BtnShortcutColumn", "BtnCompoundSeparator", "BtnHeatExchanger", "BtnCSTR",
            "BtnPlugFlowReactor", "BtnConversionReactor", "BtnEquilibriumReactor", "BtnGibbsReactor", "BtnPipe", "BtnAdjust"
        };

        private static string NewData() => Path.Combine(Path.GetTempPath(), "i10-test-" + Guid.NewGuid().ToString("N"));

        /// <summary>Starts the app on the folder; the first start's two dialogs are answered.</summary>
        private static Session Open(string data)
        {
            var s = new Session(data);
            s.Start();
            string top;
            while ((top = s.Run("screen")).StartsWith("dialog: Release Notes") || top.Contains("USAGE/CRASH ANALYTICS")) s.Run("button positive");
            return s;
        }

        private static string Line(string screen, string id) => screen.Split('\n').Select(l => l.TrimEnd() + " ").First(l => l.Contains("@" + id + " "));

        private static void Run(Action<string> body)
        {
            string data = NewData();
            try
            {
                body(data);
            }
            finally
            {
                CrossInAppBilling.ClearOwnedForTest();
                CrossInAppBilling.StoreReachable = true;
                try { Directory.Delete(data, true); } catch (IOException) { }
            }
        }

        [Fact]
        public void AboutShowsLicenceVersionUuidPolicyAndHistory() => Run(data =>
        {
            using (var s = Open(data))
            {
                string uuid = s.Run("prefs").Split('\n').First(l => l.Contains("UUID = ")).Split("= ")[1].Trim();
                string about = s.Run("tap @BtnAbout") + s.Run("screen");
                Assert.Contains("@tvtm \"This app is provided as is, without warranty", about);
                Assert.Contains("@tv2 \"Version 1.0.0\"", about);
                Assert.Contains("@txtUUID \"" + uuid + "\"", about);
                s.Run("tap \"View Privacy Policy\"");
                Assert.Contains("dialog: Privacy Policy", s.Run("screen"));
                s.Run("button positive");
                s.Run("tap \"View Version History\"");
                string history = s.Run("screen");
                Assert.Contains("dialog: Version History", history);
                Assert.Contains("message: Version 1.0.0", history);
            }
        });

        /// <summary>The store lists the unlock item; Buy never completes, so every gate stays shut and dimmed.</summary>
        [Fact]
        public void BuyEndsUnpaidAndGatedButtonsStayDisabledAndDimmed() => Run(data =>
        {
            using (var s = Open(data))
            {
                s.Run("tap @BtnUnlock");
                string view = s.Run("screen");
                Assert.Contains("\"unlock all features\"", view);
                Assert.DoesNotContain("Connection Failed", view);
                Assert.Contains("billing: purchase unlock_all_features not completed", s.Run("tap \"$1.99\""));
                Assert.Contains("Button \"$1.99\"", s.Run("screen"));
                s.Run("button positive");
                s.Run("tap @btnAddRemoveUO");
                string main = s.Run("screen");
                foreach (var id in Gated) Assert.EndsWith("[disabled] [alpha 0.3]", Line(main, id).TrimEnd());
                Assert.EndsWith("\"Reactions\" [disabled]", Line(main, "btnReactionSetsManager").TrimEnd());
                Assert.EndsWith("\"Solids Separator\" [alpha 0.3]", Line(main, "BtnSolidsSeparator").TrimEnd());
                Assert.DoesNotContain("[gone]", Line(main, "BtnUnlock"));
            }
        });

        /// <summary>With no store the view says "Connection Failed", and the gates stay shut all the same.</summary>
        [Fact]
        public void StoreUnreachableShowsConnectionFailedAndKeepsTheGates() => Run(data =>
        {
            CrossInAppBilling.StoreReachable = false;
            using (var s = Open(data))
            {
                s.Run("tap @BtnUnlock");
                string view = s.Run("screen");
                Assert.Contains("\"Connection Failed\"", view);
                Assert.DoesNotContain("$1.99", view);
                s.Run("button positive");
                s.Run("tap @btnAddRemoveUO");
                string main = s.Run("screen");
                foreach (var id in Gated.Append("btnReactionSetsManager")) Assert.Contains("[disabled]", Line(main, id));
            }
        });

        /// <summary>An owned "unlock_all_features" goes through SetDeveloperMode: every gate opens and BtnUnlock goes.</summary>
        [Fact]
        public void UnlockAllFeaturesOwnedEnablesEveryGatedButton() => Run(data =>
        {
            CrossInAppBilling.MarkOwnedForTest("unlock_all_features");
            using (var s = Open(data))
            {
                s.Run("tap @btnAddRemoveUO");
                string main = s.Run("screen");
                foreach (var id in Gated.Append("btnReactionSetsManager").Append("BtnSolidsSeparator"))
                {
                    Assert.DoesNotContain("[disabled]", Line(main, id));
                    Assert.DoesNotContain("[alpha", Line(main, id));
                }
                Assert.Contains("[gone]", Line(main, "BtnUnlock"));
                Assert.DoesNotContain("Unlock more Unit Operations", main);
            }
        });

        /// <summary>
        /// A crash file in the personal folder (where the splash crash handler writes) goes into the
        /// bug report's e-mail body; unchecked, the body is empty; deleting removes the files.
        /// </summary>
        [Fact]
        public void BugReportSendsCrashFilesThenDeletesThem() => Run(data =>
        {
            using (var s = Open(data))
            {
                string crashes = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "crashes");
                Assert.StartsWith(Path.GetFullPath(data), crashes);
                Directory.CreateDirectory(crashes);
                File.WriteAllText(Path.Combine(crashes, "crash1"), "System.InvalidOperationException: boom");

                s.Run("tap @BtnBug");
                Assert.Contains("CheckBox [x]", s.Run("screen"));
                string sent = s.Run("tap \"REPORT A BUG\"");
                Assert.Contains("action.SEND type=vnd.android.cursor.dir/email email=bugreports@support.example", sent);
                Assert.Contains("CRASH INFO FROM FILE 'crash1'\\n\\nSystem.InvalidOperationException: boom", sent);
                Assert.Contains("App Version: 1.0.0", sent);

                s.Run("check \"Include Crash Reports\"");
                Assert.Contains(" text=]", s.Run("tap \"REPORT A BUG\""));
                s.Run("check \"Include Crash Reports\"");

                Assert.Contains("toast: Removing Crash Report Files", s.Run("tap \"DELETE CRASH REPORTS\""));
                Assert.Empty(Directory.GetFiles(crashes));
                Assert.Contains("CheckBox [ ] \"\" [disabled]", s.Run("screen"));
                Assert.Contains(" text=]", s.Run("tap \"REPORT A BUG\""));
            }
        });

        /// <summary>The prompt first shows on the fifth start; "Maybe Later" keeps it, "No, Thanks" ends it.</summary>
        [Fact]
        public void RatePromptFromTheFifthStartUntilNoThanks() => Run(data =>
        {
            const string prompt = "Please take a minute to rate this app";
            for (int start = 1; start <= 4; start++)
            {
                using (var s = Open(data)) Assert.DoesNotContain(prompt, s.Run("screen"));
            }
            using (var s = Open(data))
            {
                string screen = s.Run("screen");
                Assert.Contains(prompt, screen);
                Assert.Contains("negative \"No, Thanks\", neutral \"Maybe Later\"", screen);
                s.Run("button neutral");
            }
            using (var s = Open(data))
            {
                Assert.Contains(prompt, s.Run("screen"));
                s.Run("button negative");
                Assert.Contains("dontbother = true", s.Run("prefs"));
            }
            using (var s = Open(data)) Assert.DoesNotContain(prompt, s.Run("screen"));
        });
    }
}
