/*
 * Tests the About view, the unlock-features store view, the bug report, the rate prompt and which
 * palette buttons are enabled or dimmed, by driving a Device session with text commands and
 * reading the screen dumps it returns. Every test opens its sessions on the instance's own data
 * folder, and xUnit builds a new instance per test, so each test starts from a fresh folder.
 * Purchase state and store reachability are static on CrossInAppBilling, so Dispose puts both back
 * and deletes the folder after every test. The rate-prompt test opens several sessions one after
 * another on the same folder, so whatever the app stores there carries over between its starts.
 */
using System;
using System.IO;
using System.Linq;
using Plugin.InAppBilling;
using Xunit;
using static LanleFen.Tests.TestKit;

namespace LanleFen.Tests
{
    /// <summary>About, bug report, unlock features, the rate prompt and the licence gates (issue 10).</summary>
    public class LicenceTests : IDisposable
    {
        /// <summary>The palette buttons SetUnlockedContent gates (btnReactionSetsManager is only disabled, BtnSolidsSeparator only dimmed).</summary>
        private static readonly string[] Gated =
        {
            "BtnHeaterCooler", "BtnCPesExp", "BtnShortcutColumn", "BtnCompoundSeparator", "BtnHeatExchanger", "BtnCSTR",
            "BtnPlugFlowReactor", "BtnConversionReactor", "BtnEquilibriumReactor", "BtnGibbsReactor", "BtnPipe", "BtnAdjust"
        };

        /// <summary>
        /// Folder for this test's sessions; Dispose deletes it recursively.
        /// </summary>
        private readonly string data = NewData();

        /// <summary>
        /// Resets the shared billing state so one test's owned items or unreachable store never
        /// leak into the next, then removes the data folder; only an IOException from the delete is
        /// swallowed.
        /// </summary>
        public void Dispose()
        {
            CrossInAppBilling.ClearOwnedForTest();
            CrossInAppBilling.StoreReachable = true;
            try { Directory.Delete(data, true); } catch (IOException) { }
        }

        private static string Line(string screen, string id) => screen.Split('\n').Select(l => l.TrimEnd() + " ").First(l => l.Contains("@" + id + " "));

        [Fact]
        public void AboutShowsLicenceVersionUuidPolicyAndHistory()
        {
            using (var s = Open(data))
            {
                // Reads the UUID from the "prefs" dump, taking the text after "= " on the line
                // holding "UUID = ", so the About view can be checked against the stored value.
                string uuid = Run(s, "prefs").Split('\n').First(l => l.Contains("UUID = ")).Split("= ")[1].Trim();
                string about = Run(s, "tap @BtnAbout") + Run(s, "screen");
                Assert.Contains("@tvtm \"This app is provided as is, without warranty", about);
                Assert.Contains("@tv2 \"Version 1.0.0\"", about);
                Assert.Contains("@txtUUID \"" + uuid + "\"", about);
                Run(s, "tap \"View Privacy Policy\"");
                Assert.Contains("dialog: Privacy Policy", Run(s, "screen"));
                Run(s, "button positive\ntap \"View Version History\"");
                string history = Run(s, "screen");
                Assert.Contains("dialog: Version History", history);
                Assert.Contains("message: Version 1.0.0", history);
            }
        }

        /// <summary>The store lists the unlock item; Buy never completes, so every gate stays shut and dimmed.</summary>
        [Fact]
        public void BuyEndsUnpaidAndGatedButtonsStayDisabledAndDimmed()
        {
            using (var s = Open(data))
            {
                Run(s, "tap @BtnUnlock");
                string view = Run(s, "screen");
                Assert.Contains("\"unlock all features\"", view);
                Assert.DoesNotContain("Connection Failed", view);
                // The purchase does not complete, so the price button is still offered afterwards
                // and no gate opens.
                Assert.Contains("billing: purchase unlock_all_features not completed", Run(s, "tap \"$1.99\""));
                Assert.Contains("Button \"$1.99\"", Run(s, "screen"));
                Run(s, "button positive\ntap @btnAddRemoveUO");
                string main = Run(s, "screen");
                // Each gated button must end with both the disabled and the 0.3 alpha markers; the
                // trailing space added by Line is trimmed before comparing.
                foreach (var id in Gated) Assert.EndsWith("[disabled] [alpha 0.3]", Line(main, id).TrimEnd());
                Assert.EndsWith("\"Reactions\" [disabled]", Line(main, "btnReactionSetsManager").TrimEnd());
                Assert.EndsWith("\"Solids Separator\" [alpha 0.3]", Line(main, "BtnSolidsSeparator").TrimEnd());
                Assert.DoesNotContain("[gone]", Line(main, "BtnUnlock"));
            }
        }

        /// <summary>With no store the view says "Connection Failed".</summary>
        [Fact]
        public void StoreUnreachableShowsConnectionFailed()
        {
            // Set before Open so the session starts with the store unreachable; Dispose sets it
            // back to true.
            CrossInAppBilling.StoreReachable = false;
            using (var s = Open(data))
            {
                Run(s, "tap @BtnUnlock");
                string view = Run(s, "screen");
                Assert.Contains("\"Connection Failed\"", view);
                Assert.DoesNotContain("$1.99", view);
            }
        }

        /// <summary>An owned "unlock_all_features" goes through SetDeveloperMode: every gate opens and BtnUnlock goes.</summary>
        [Fact]
        public void UnlockAllFeaturesOwnedEnablesEveryGatedButton()
        {
            // The session opens with the unlock item already owned.
            using (var s = Open(data, new[] { "unlock_all_features" }))
            {
                Run(s, "tap @btnAddRemoveUO");
                string main = Run(s, "screen");
                foreach (var id in Gated.Append("btnReactionSetsManager").Append("BtnSolidsSeparator"))
                {
                    Assert.DoesNotContain("[disabled]", Line(main, id));
                    Assert.DoesNotContain("[alpha", Line(main, id));
                }
                Assert.Contains("[gone]", Line(main, "BtnUnlock"));
                Assert.DoesNotContain("Unlock more Unit Operations", main);
            }
        }

        /// <summary>
        /// A crash file in the personal folder (where the splash crash handler writes) goes into the
        /// bug report's e-mail body; unchecked, the body is empty; deleting removes the files.
        /// </summary>
        [Fact]
        public void BugReportSendsCrashFilesThenDeletesThem()
        {
            using (var s = Open(data))
            {
                // The personal folder is asserted to lie inside the data folder, so the crash file
                // written here is removed with it by Dispose.
                string crashes = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "crashes");
                Assert.StartsWith(Path.GetFullPath(data), crashes);
                Directory.CreateDirectory(crashes);
                File.WriteAllText(Path.Combine(crashes, "crash1"), "System.InvalidOperationException: boom");

                Run(s, "tap @BtnBug");
                Assert.Contains("CheckBox [x]", Run(s, "screen"));
                string sent = Run(s, "tap \"REPORT A BUG\"");
                Assert.Contains("action.SEND type=vnd.android.cursor.dir/email email=bugreports@support.example", sent);
                Assert.Contains("CRASH INFO FROM FILE 'crash1'\\n\\nSystem.InvalidOperationException: boom", sent);
                Assert.Contains("App Version: 1.0.0", sent);

                // Unchecking the box sends the report with an empty body; the next line ticks it
                // again so the delete step below starts from the checked state.
                Run(s, "check \"Include Crash Reports\"");
                Assert.Contains(" text=]", Run(s, "tap \"REPORT A BUG\""));
                Run(s, "check \"Include Crash Reports\"");

                Assert.Contains("toast: Removing Crash Report Files", Run(s, "tap \"DELETE CRASH REPORTS\""));
                Assert.Empty(Directory.GetFiles(crashes));
                // With no crash files left the box shows unchecked and disabled, and the report
                // body stays empty.
                Assert.Contains("CheckBox [ ] \"\" [disabled]", Run(s, "screen"));
                Assert.Contains(" text=]", Run(s, "tap \"REPORT A BUG\""));
            }
        }

        /// <summary>The prompt first shows on the fifth start; "Maybe Later" keeps it, "No, Thanks" ends it.</summary>
        [Fact]
        public void RatePromptFromTheFifthStartUntilNoThanks()
        {
            const string prompt = "Please take a minute to rate this app";
            // Starts one to four show no prompt; each using block is a separate start on the same
            // folder.
            for (int start = 1; start <= 4; start++)
            {
                using (var s = Open(data)) Assert.DoesNotContain(prompt, Run(s, "screen"));
            }
            using (var s = Open(data))
            {
                string screen = Run(s, "screen");
                Assert.Contains(prompt, screen);
                Assert.Contains("negative \"No, Thanks\", neutral \"Maybe Later\"", screen);
                // "Maybe Later" closes the prompt without stopping it, so the sixth start shows it
                // again.
                Run(s, "button neutral");
            }
            using (var s = Open(data))
            {
                Assert.Contains(prompt, Run(s, "screen"));
                Run(s, "button negative");
                // "No, Thanks" stores dontbother = true, and the last start shows no prompt.
                Assert.Contains("dontbother = true", Run(s, "prefs"));
            }
            using (var s = Open(data)) Assert.DoesNotContain(prompt, Run(s, "screen"));
        }
    }
}
