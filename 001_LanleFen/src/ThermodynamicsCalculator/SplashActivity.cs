/*
 * Shows the splash theme while a background task waits two seconds and registers a handler that
 * saves each unhandled exception to a randomly named file in a crashes folder. A continuation on
 * the UI thread then starts MainActivity. NoHistory keeps the splash screen off the back stack.
 */
using System;
using System.IO;
using System.Threading.Tasks;
using Android.App;
using Android.Content;
using Android.Content.PM;
using Android.Content.Res;
using Android.OS;
using Android.Widget;
using LanleFen.Code;

namespace ThermodynamicsCalculator
{
    [Activity(Theme = "@style/MyTheme.Splash", MainLauncher = true, NoHistory = true)]
    public class SplashActivity : Android.App.Activity
    {
        protected override void OnCreate(Bundle savedInstanceState)
        {
            base.OnCreate(savedInstanceState);

        }

        protected override void OnResume()
        {

            base.OnResume();
            Task startupWork = new Task(() =>
            {
                Task.Delay(2000).Wait();

                AppDomain.CurrentDomain.UnhandledException += HandleExceptions;
            });

            // The continuation runs on the UI context captured here, and it runs even if the task
            // faults because no continuation options are given.
            startupWork.ContinueWith(t =>
            {
                StartActivity(new Intent(Android.App.Application.Context, typeof(LanleFen.MainActivity)));
            }, TaskScheduler.FromCurrentSynchronizationContext());

            startupWork.Start();

        }

        void HandleExceptions(object sender, UnhandledExceptionEventArgs e)
        {
            // Any error while writing the crash file is swallowed, so the handler itself never
            // throws.
            try
            {
                var folder = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal);
                var errorFolder = Path.Combine(folder, "crashes");
                if (!Directory.Exists(errorFolder)) Directory.CreateDirectory(errorFolder);
                var errorFile = Path.Combine(errorFolder, Path.GetRandomFileName());
                File.WriteAllText(errorFile, e.ExceptionObject.ToString());
            }
            catch
            {
            }
        }

    }


}
