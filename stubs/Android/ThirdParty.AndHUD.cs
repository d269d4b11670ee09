// Stand-in for AndroidHUD (AndHUD): the progress/success/error overlay. Each shown status is
// written to the phone's log as "hud: ..."; the Device touches the overlay through Touch().
using System;
using System.Threading;
using Android.App;
using Android.Content;
using Android.Widget;

namespace AndroidHUD
{
    public enum MaskType
    {
        None = 1,
        Clear,
        Black
    }

    public class AndHUD
    {
        public static AndHUD Shared { get; } = new AndHUD();

        readonly object sync = new object();
        Action clickCallback;
        Timer timer;
        int shown;

        /// <summary>The overlay's status line (public here: the app sets its Text while it shows).</summary>
        public TextView statusText;

        public Dialog CurrentDialog { get; private set; }

        public void Show(Context context, string status = null, int progress = -1, MaskType maskType = MaskType.Black, TimeSpan? timeout = null, Action clickCallback = null, Action cancelCallback = null)
        {
            // Progress, mask type and the cancel callback are ignored and nothing is drawn; the
            // real AndHUD shows a spinner or progress ring over the chosen mask.
            Open(context, status, timeout, clickCallback, cancelCallback);
        }

        public void ShowSuccess(Context context, string status = null, MaskType maskType = MaskType.Black, TimeSpan? timeout = null, Action clickCallback = null, Action cancelCallback = null)
        {
            // Same as Show here; the real ShowSuccess shows a success image.
            Open(context, status, timeout, clickCallback, cancelCallback);
        }

        public void ShowError(Context context, string status = null, MaskType maskType = MaskType.Black, TimeSpan? timeout = null, Action clickCallback = null, Action cancelCallback = null)
        {
            // Same as Show here; the real ShowError shows an error image.
            Open(context, status, timeout, clickCallback, cancelCallback);
        }

        public void Dismiss(Context context = null)
        {
            lock (sync)
            {
                Close();
            }
        }

        /// <summary>Stand-in only: the user touches the overlay; runs the click callback if any.</summary>
        public bool Touch()
        {
            Action click;
            lock (sync)
            {
                if (CurrentDialog == null)
                    return false;
                click = clickCallback;
            }
            click?.Invoke();
            return true;
        }

        /// <summary>Stand-in only: the text the overlay shows now, or null when hidden.</summary>
        public string CurrentText
        {
            get
            {
                lock (sync)
                {
                    return CurrentDialog == null ? null : statusText?.Text;
                }
            }
        }

        void Open(Context context, string status, TimeSpan? timeout, Action click, Action cancel)
        {
            lock (sync)
            {
                Close();
                var id = ++shown;
                var text = new TextView(context);
                text.TextChanged += (s, e) => Phone.AddLog("hud: " + text.Text);
                statusText = text;
                CurrentDialog = new Dialog(context);
                clickCallback = click;
                text.Text = status ?? "";
                if (timeout.HasValue)
                {
                    timer = new Timer(_ =>
                    {
                        lock (sync)
                        {
                            if (shown == id)
                                Close();
                        }
                    }, null, timeout.Value, Timeout.InfiniteTimeSpan);
                }
            }
        }

        void Close()
        {
            timer?.Dispose();
            timer = null;
            CurrentDialog = null;
            clickCallback = null;
        }
    }
}
