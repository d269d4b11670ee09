using System;
using System.IO;
using Device;
using Xunit;

// The phone stand-in is one static phone per process: tests run one at a time.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace LanleFen.Tests
{
    public class StartTests
    {
        /// <summary>
        /// A first start on a new data folder shows the two first-run dialogs (the release notes,
        /// shown last, on top of the analytics consent); once both are answered the main screen
        /// shows the toolbar, and a second start on the same folder shows neither.
        /// </summary>
        [Fact]
        public void FirstRunDialogsShowOnceThenTheMainScreen()
        {
            string data = Path.Combine(Path.GetTempPath(), "start-test-" + Guid.NewGuid().ToString("N"));

            try
            {
                FirstAndSecondStart(data);
            }
            finally
            {
                try { Directory.Delete(data, true); } catch (IOException) { }
            }
        }

        private static void FirstAndSecondStart(string data)
        {
            using (var s = new Session(data))
            {
                s.Start();
                Assert.Contains("dialog: Release Notes / What's New", s.Run("screen"));
                s.Run("button positive");
                Assert.Contains("USAGE/CRASH ANALYTICS REPORTING", s.Run("screen"));
                s.Run("button positive");

                string main = s.Run("screen");
                Assert.Contains("activity: MainActivity", main);
                Assert.DoesNotContain("dialog:", main);
                Assert.Contains("@BtnNew", main);
                Assert.Contains("@BtnSolve", main);

                Assert.Contains("toast: Create New Simulation", s.Run("long @BtnNew"));
                Assert.Contains("prefs.txt: showanalyticsmessage = false", s.Run("prefs"));
            }

            using (var s = new Session(data))
            {
                s.Start();
                string again = s.Run("screen");
                Assert.Contains("activity: MainActivity", again);
                Assert.DoesNotContain("dialog:", again);
            }
        }
    }
}
