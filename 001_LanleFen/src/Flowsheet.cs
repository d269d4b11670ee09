using System;
using Android.App;
using Android.Views;
using Android.Widget;
using PortableInterfaces;

namespace LanleFen
{
    /// <summary>
    /// The app's flowsheet. The model, its objects and its file format live in the base class;
    /// this class adds what needs the phone: the view that shows the drawing, redraws and
    /// messages on the UI thread.
    /// </summary>
    public class Flowsheet : PortableFlowsheetBase.FlowsheetBase
    {
        /// <summary>
        /// The view that shows the flowsheet drawing.
        /// </summary>
        public View MainView { get; set; }

        void OnUiThread(Action action)
        {
            var activity = MainView?.Context as Activity;
            if (activity != null)
            {
                activity.RunOnUiThread(action);
            }
        }

        /// <summary>
        /// Redraws the flowsheet view.
        /// </summary>
        public override void UpdateInterface()
        {
            base.UpdateInterface();
            OnUiThread(() => MainView?.Invalidate());
        }

        /// <summary>
        /// Shows a message as a toast, unless messages are suppressed (batch runs).
        /// </summary>
        public override void ShowMessage(string text, IFlowsheet.MessageType mtype)
        {
            base.ShowMessage(text, mtype);
            if (supressmessages || string.IsNullOrEmpty(text)) return;
            var prefix = "";
            switch (mtype)
            {
                case IFlowsheet.MessageType.Warning:
                    prefix = "Warning: ";
                    break;
                case IFlowsheet.MessageType.GeneralError:
                    prefix = "Error: ";
                    break;
            }
            OnUiThread(() => Toast.MakeText(MainView.Context, prefix + text,
                mtype == IFlowsheet.MessageType.GeneralError ? ToastLength.Long : ToastLength.Short).Show());
        }
    }
}
