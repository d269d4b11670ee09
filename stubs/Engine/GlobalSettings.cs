// Engine stand-in: the engine's process-wide switches.
using System.Threading;

namespace PortableGlobalSettings
{
    public static class Settings
    {
        public static bool DarkMode = false;
        public static bool DrawingAntiAlias = true;
        public static bool CalculatorActivated = false;
        public static bool CalculatorBusy = false;
        public static bool CalculatorStopRequested = false;
        public static int SolverMode = 1;
        public static bool SolverBreakOnException = false;
        public static CancellationTokenSource TaskCancellationTokenSource = new CancellationTokenSource();
    }
}
