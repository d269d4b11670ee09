// Phone stand-in: Android.App (Activity, Application, Dialog, AlertDialog) driven by Android.App.Phone.
using System;
using System.Collections.Generic;
using Android.Content;
using Android.OS;
using Android.Views;
using Android.Widget;

namespace Android.App
{
    [AttributeUsage(AttributeTargets.Class)]
    public sealed class ActivityAttribute : Attribute
    {
        public string Label { get; set; }
        public bool MainLauncher { get; set; }
        public bool NoHistory { get; set; }
        public string Theme { get; set; }
        public string Icon { get; set; }
    }

    public enum Result
    {
        Canceled = 0,
        FirstUser = 1,
        Ok = -1,
    }

    public static class Application
    {
        public static Context Context => ApplicationContext.Instance;
    }

    public class Activity : Context
    {
        private bool resumed;
        private bool destroyed;

        public Window Window { get; } = new Window();

        public bool IsFinishing { get; private set; }

        /// <summary>The root of the content set by SetContentView (stand-in: for the Device).</summary>
        public View ContentRoot { get; private set; }

        protected virtual void OnCreate(Bundle savedInstanceState)
        {
        }

        protected virtual void OnResume()
        {
        }

        protected virtual void OnPause()
        {
        }

        protected virtual void OnDestroy()
        {
        }

        public virtual void OnBackPressed() => Finish();

        protected virtual void OnActivityResult(int requestCode, Result resultCode, Intent data)
        {
        }

        public virtual void OnRequestPermissionsResult(int requestCode, string[] permissions, Android.Content.PM.Permission[] grantResults)
        {
        }

        internal void Create() => OnCreate(null);

        internal void Resume()
        {
            if (resumed || destroyed) return;
            resumed = true;
            OnResume();
        }

        internal void Pause()
        {
            if (!resumed) return;
            resumed = false;
            OnPause();
        }

        internal void Destroy()
        {
            if (destroyed) return;
            destroyed = true;
            OnDestroy();
            ContentRoot?.DetachFromWindow();
        }

        internal void DeliverResult(int requestCode, Result resultCode, Intent data) => OnActivityResult(requestCode, resultCode, data);

        public void Finish()
        {
            if (IsFinishing) return;
            IsFinishing = true;
            Phone.Post(() => Phone.Remove(this));
        }

        public void SetContentView(int layoutResID) => SetContentView(LayoutInflater.FromContext(this).Inflate(layoutResID, null));

        public void SetContentView(View view)
        {
            ContentRoot?.DetachFromWindow();
            ContentRoot = view;
            view.AttachToWindow();
        }

        /// <summary>
        /// Always true and records nothing, whereas Android's call reports whether the feature is
        /// supported and throws once content has been set.
        /// </summary>
        public bool RequestWindowFeature(WindowFeatures featureId) => true;

        public T FindViewById<T>(int id) where T : View => (T)FindViewById(id);

        public View FindViewById(int id) => ContentRoot?.FindViewById(id);

        /// <summary>Runs at once on the UI thread, else queues the action.</summary>
        public void RunOnUiThread(Action action)
        {
            if (Phone.IsUiThread) action();
            else Phone.Post(action);
        }

        public void StartActivityForResult(Intent intent, int requestCode) => Phone.StartForResult(this, intent, requestCode);
    }

    public class Dialog : Java.Lang.Object
    {
        private FrameLayout content;

        public Dialog(Context context) : this(context, 0)
        {
        }

        /// <summary>
        /// The theme resource is ignored here; on Android it styles the dialog's window.
        /// </summary>
        public Dialog(Context context, int themeResId)
        {
            Context = context;
        }

        public Context Context { get; }

        public bool IsShowing { get; private set; }

        public bool Cancelable { get; private set; } = true;

        public string Title { get; protected set; }

        /// <summary>The custom view shown (for a plain Dialog, its content frame).</summary>
        public virtual View View => content;

        public event EventHandler DismissEvent;

        public void SetTitle(string title) => Title = title;

        public void SetCancelable(bool flag) => Cancelable = flag;

        public void SetContentView(View view)
        {
            content = new FrameLayout(Context);
            content.AddView(view);
        }

        public void AddContentView(View view, ViewGroup.LayoutParams @params)
        {
            if (content == null) content = new FrameLayout(Context);
            view.LayoutParameters = @params;
            content.AddView(view);
        }

        public virtual void Show()
        {
            if (IsShowing) return;
            IsShowing = true;
            lock (Phone.Dialogs) Phone.Dialogs.Add(this);
            View?.AttachToWindow();
        }

        public void Dismiss()
        {
            lock (Phone.Dialogs)
            {
                if (!IsShowing) return;
                IsShowing = false;
                Phone.Dialogs.Remove(this);
            }
            View?.DetachFromWindow();
            DismissEvent?.Invoke(this, EventArgs.Empty);
        }

        public void Cancel() => Dismiss();

        /// <summary>Presses a dialog button (-1 positive, -2 negative, -3 neutral); false when there is none.</summary>
        public virtual bool PressButton(int which) => false;
    }

    public class AlertDialog : Dialog
    {
        internal readonly Dictionary<int, (string Text, EventHandler<DialogClickEventArgs> Handler)> Buttons =
            new Dictionary<int, (string, EventHandler<DialogClickEventArgs>)>();
        private View view;

        protected internal AlertDialog(Context context) : base(context)
        {
        }

        public string Message { get; private set; }

        public int IconId { get; private set; }

        public override View View => view;

        /// <summary>The text of button -1, -2 or -3, or null.</summary>
        public string GetButtonText(int which) => Buttons.TryGetValue(which, out var b) ? b.Text : null;

        public void SetMessage(string message) => Message = message;

        public void SetView(View view) => this.view = view;

        public override bool PressButton(int which)
        {
            if (!Buttons.TryGetValue(which, out var button)) return false;
            button.Handler?.Invoke(this, new DialogClickEventArgs(which));
            Dismiss();
            return true;
        }

        internal void Apply(DialogSpec spec)
        {
            Title = spec.Title;
            Message = spec.Message;
            IconId = spec.Icon;
            view = spec.View;
            SetCancelable(spec.Cancelable);
            foreach (var b in spec.Buttons) Buttons[b.Key] = b.Value;
        }

        public class Builder : AlertDialogBuilder<Builder, AlertDialog>
        {
            public Builder(Context context) : base(context)
            {
            }

            protected override AlertDialog NewDialog() => new AlertDialog(context);
        }
    }

    /// <summary>
    /// The builder of both AlertDialog flavours: collects title, message, icon, view, cancelable and
    /// up to three buttons, and makes the flavour's dialog from them.
    /// </summary>
    public abstract class AlertDialogBuilder<TBuilder, TDialog> : Java.Lang.Object
        where TBuilder : AlertDialogBuilder<TBuilder, TDialog>
        where TDialog : AlertDialog
    {
        protected readonly Context context;
        private readonly DialogSpec spec = new DialogSpec();

        protected AlertDialogBuilder(Context context)
        {
            this.context = context;
        }

        protected abstract TDialog NewDialog();

        public TBuilder SetTitle(string title) { spec.Title = title; return (TBuilder)this; }
        public TBuilder SetMessage(string message) { spec.Message = message; return (TBuilder)this; }
        public TBuilder SetIcon(int iconId) { spec.Icon = iconId; return (TBuilder)this; }
        public TBuilder SetView(View view) { spec.View = view; return (TBuilder)this; }
        public TBuilder SetCancelable(bool cancelable) { spec.Cancelable = cancelable; return (TBuilder)this; }
        public TBuilder SetPositiveButton(string text, EventHandler<DialogClickEventArgs> handler) { spec.Buttons[-1] = (text, handler); return (TBuilder)this; }
        public TBuilder SetNegativeButton(string text, EventHandler<DialogClickEventArgs> handler) { spec.Buttons[-2] = (text, handler); return (TBuilder)this; }
        public TBuilder SetNeutralButton(string text, EventHandler<DialogClickEventArgs> handler) { spec.Buttons[-3] = (text, handler); return (TBuilder)this; }

        public TDialog Create()
        {
            var dialog = NewDialog();
            dialog.Apply(spec);
            return dialog;
        }

        public TDialog Show()
        {
            var dialog = Create();
            dialog.Show();
            return dialog;
        }
    }

    /// <summary>What an AlertDialog builder collects (both flavours).</summary>
    internal sealed class DialogSpec
    {
        public string Title;
        public string Message;
        public int Icon;
        public View View;
        public bool Cancelable = true;
        public readonly Dictionary<int, (string, EventHandler<DialogClickEventArgs>)> Buttons =
            new Dictionary<int, (string, EventHandler<DialogClickEventArgs>)>();
    }
}
