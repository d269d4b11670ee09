// Phone stand-in: the driver of the stand-in phone (UI thread and loop, activity and dialog stacks,
// event log, pickers). The app never calls it; the Device and the tests do.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Threading;
using Android.Content;
using Android.Views;

namespace Android.App
{
    public static partial class Phone
    {
        private static readonly Queue<Action> queue = new Queue<Action>();
        private static readonly List<Activity> activities = new List<Activity>();
        private static Thread uiThread;
        private static int running;
        private static int baseline;
        private static string dataDir;

        /// <summary>Showing dialogs (AlertDialogs of both flavours and plain Dialogs), topmost last.</summary>
        public static readonly List<Dialog> Dialogs = new List<Dialog>();

        /// <summary>Printable events ("toast: ...", "snackbar: ...", "intent: ...", "error: ..."); lock it to read.</summary>
        public static readonly List<string> Log = new List<string>();

        /// <summary>Exceptions that escaped UI work (the real phone would crash).</summary>
        public static readonly List<Exception> Errors = new List<Exception>();

        /// <summary>The file path that answers the next file/document picker, or null.</summary>
        public static string NextPick { get; set; }

        /// <summary>The StartActivityForResult call waiting for an answer.</summary>
        public static (Intent Intent, int RequestCode, Activity Activity)? PendingResult { get; private set; }

        public static Google.Android.Material.Snackbar.Snackbar LastSnackbar { get; internal set; }

        /// <summary>The data of the drag in progress (from View.StartDragAndDrop), until Drop.</summary>
        public static ClipData DragClip { get; private set; }

        /// <summary>When set, drags are delivered to this view only; otherwise to every view with a Drag handler.</summary>
        public static View DropTarget { get; set; }

        public static int ScreenWidth { get; } = 1080;
        public static int ScreenHeight { get; } = 1920;
        public static float Density { get; } = 2f;

        /// <summary>The app assembly (holds the Resource class); set by Launch.</summary>
        public static Assembly AppAssembly { get; set; }

        public static string DataDir
        {
            get
            {
                if (dataDir == null)
                {
                    DataDir = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "phone-data");
                }
                return dataDir;
            }
            set
            {
                dataDir = System.IO.Path.GetFullPath(value);
                System.IO.Directory.CreateDirectory(dataDir);
            }
        }

        public static bool IsUiThread => Thread.CurrentThread == uiThread;

        public static Activity TopActivity
        {
            get { lock (activities) return activities.LastOrDefault(); }
        }

        public static void AddLog(string line)
        {
            lock (Log) Log.Add(line);
        }

        /// <summary>Takes the log lines written since the last call.</summary>
        public static List<string> TakeLog()
        {
            lock (Log)
            {
                var lines = Log.ToList();
                Log.Clear();
                return lines;
            }
        }

        /// <summary>Starts the UI thread (once).</summary>
        public static void Start()
        {
            lock (queue)
            {
                if (uiThread != null) return;
                uiThread = new Thread(Loop) { IsBackground = true, Name = "UI" };
                uiThread.Start();
            }
        }

        private static void Loop()
        {
            SynchronizationContext.SetSynchronizationContext(new UiSynchronizationContext());
            while (true)
            {
                Action next;
                lock (queue)
                {
                    while (queue.Count == 0) Monitor.Wait(queue);
                    next = queue.Dequeue();
                    running++;
                }
                try
                {
                    next();
                }
                catch (Exception ex)
                {
                    Report(ex);
                }
                finally
                {
                    lock (queue) running--;
                }
            }
        }

        internal static void Report(Exception ex)
        {
            while (ex is TargetInvocationException && ex.InnerException != null) ex = ex.InnerException;
            lock (Errors) Errors.Add(ex);
            AddLog("error: " + ex.GetType().Name + ": " + ex.Message);
        }

        /// <summary>Queues work for the UI thread (from any thread).</summary>
        public static void Post(Action action)
        {
            Start();
            lock (queue)
            {
                queue.Enqueue(action);
                Monitor.PulseAll(queue);
            }
        }

        /// <summary>Runs work on the UI thread and waits for it; its exception is rethrown here.</summary>
        public static void Invoke(Action action)
        {
            if (IsUiThread)
            {
                action();
                return;
            }
            Exception error = null;
            using (var done = new ManualResetEventSlim())
            {
                Post(() =>
                {
                    try { action(); }
                    catch (Exception ex) { error = ex; }
                    finally { done.Set(); }
                });
                done.Wait();
            }
            if (error != null) System.Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(error).Throw();
        }

        private static int BusyWorkers()
        {
            ThreadPool.GetMaxThreads(out int max, out _);
            ThreadPool.GetAvailableThreads(out int available, out _);
            return max - available;
        }

        /// <summary>Measures the thread-pool baseline; call before a command's work starts.</summary>
        public static void BeginCommand() => baseline = BusyWorkers();

        /// <summary>
        /// Runs until the UI queue is empty and no thread-pool work is pending or running beyond the
        /// baseline for about 100 ms. False when the timeout passed first.
        /// </summary>
        public static bool RunUntilIdle(TimeSpan timeout)
        {
            Start();
            var end = DateTime.UtcNow + timeout;
            DateTime? quietSince = null;
            while (DateTime.UtcNow < end)
            {
                bool quiet;
                lock (queue) quiet = queue.Count == 0 && running == 0;
                quiet = quiet && ThreadPool.PendingWorkItemCount == 0 && BusyWorkers() <= baseline;
                if (!quiet) quietSince = null;
                else if (quietSince == null) quietSince = DateTime.UtcNow;
                else if (DateTime.UtcNow - quietSince.Value > TimeSpan.FromMilliseconds(100)) return true;
                Thread.Sleep(10);
            }
            return false;
        }

        /// <summary>Queues the start of an activity of the given type.</summary>
        public static void Launch(Type activityType)
        {
            if (AppAssembly == null) AppAssembly = activityType.Assembly;
            Post(() => StartNow(activityType));
        }

        /// <summary>Queues the start of the assembly's [Activity(MainLauncher = true)] class.</summary>
        public static Type LaunchMainLauncher(Assembly app)
        {
            AppAssembly = app;
            var type = app.GetTypes().First(t => t.GetCustomAttribute<ActivityAttribute>()?.MainLauncher == true);
            Launch(type);
            return type;
        }

        internal static void StartNow(Type activityType)
        {
            Activity previous = TopActivity;
            previous?.Pause();
            var activity = (Activity)Activator.CreateInstance(activityType);
            lock (activities) activities.Add(activity);
            if (previous != null && previous.GetType().GetCustomAttribute<ActivityAttribute>()?.NoHistory == true)
            {
                previous.Finish();
            }
            activity.Create();
            if (!activity.IsFinishing) activity.Resume();
        }

        internal static void Remove(Activity activity)
        {
            bool wasTop;
            lock (activities)
            {
                wasTop = activities.LastOrDefault() == activity;
                activities.Remove(activity);
            }
            activity.Pause();
            activity.Destroy();
            if (wasTop) TopActivity?.Resume();
        }

        /// <summary>Closes every dialog and activity and forgets pending answers and logs (between tests).</summary>
        public static void Reset()
        {
            Invoke(() =>
            {
                foreach (var dialog in Dialogs.ToList()) dialog.Dismiss();
                List<Activity> all;
                lock (activities)
                {
                    all = activities.AsEnumerable().Reverse().ToList();
                    activities.Clear();
                }
                foreach (var activity in all)
                {
                    activity.Pause();
                    activity.Destroy();
                }
            });
            PendingResult = null;
            NextPick = null;
            DragClip = null;
            DropTarget = null;
            LastSnackbar = null;
            TakeLog();
            lock (Errors) Errors.Clear();
        }

        /// <summary>The back key: cancels the top dialog when it is cancelable, else goes to the activity.</summary>
        public static void Back()
        {
            Invoke(() =>
            {
                Dialog top;
                lock (Dialogs) top = Dialogs.LastOrDefault();
                if (top != null)
                {
                    if (top.Cancelable) top.Cancel();
                    return;
                }
                TopActivity?.OnBackPressed();
            });
        }

        /// <summary>A document picker (ACTION_CREATE_DOCUMENT, maybe in a chooser) waits for a file; other intents are logged.</summary>
        internal static void StartForResult(Activity activity, Intent intent, int requestCode)
        {
            AddLog("intent: " + intent.Describe() + " (request " + requestCode + ")");
            if ((intent.Inner ?? intent).Action != Intent.ActionCreateDocument) return;
            PendingResult = (intent, requestCode, activity);
            if (NextPick != null)
            {
                string path = NextPick;
                NextPick = null;
                AnswerPending(path);
            }
        }

        /// <summary>Answers the pending StartActivityForResult with a file URI (queued on the UI loop).</summary>
        public static bool AnswerPending(string path)
        {
            var pending = PendingResult;
            if (pending == null) return false;
            PendingResult = null;
            var data = new Intent { Data = Android.Net.Uri.Parse("file://" + System.IO.Path.GetFullPath(path)) };
            Post(() => pending.Value.Activity.DeliverResult(pending.Value.RequestCode, Result.Ok, data));
            return true;
        }

        internal static void StartDrag(ClipData clip) => DragClip = clip;

        /// <summary>Ends the drag in progress with a drop at (x, y): Started, Drop and Ended go to the target(s).</summary>
        public static bool Drop(float x, float y)
        {
            var clip = DragClip;
            if (clip == null) return false;
            DragClip = null;
            Invoke(() =>
            {
                var targets = new List<View>();
                if (DropTarget != null) targets.Add(DropTarget);
                else
                {
                    var root = TopActivity?.ContentRoot;
                    if (root != null) targets.AddRange(root.Descendants().Where(v => v.HasDragHandler));
                }
                foreach (var action in new[] { DragAction.Started, DragAction.Drop, DragAction.Ended })
                {
                    foreach (var v in targets) v.DispatchDrag(new DragEvent(action, clip, x, y));
                }
            });
            return true;
        }

        private sealed class UiSynchronizationContext : SynchronizationContext
        {
            public override void Post(SendOrPostCallback d, object state) => Phone.Post(() => d(state));

            public override void Send(SendOrPostCallback d, object state) => Phone.Invoke(() => d(state));

            public override SynchronizationContext CreateCopy() => this;
        }
    }
}
