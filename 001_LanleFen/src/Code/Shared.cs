using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using Android.Content;
using Android.Graphics;
using Android.Text;
using Android.Util;
using Android.Views;
using Android.Widget;
using OxyPlot;
using OxyPlot.Axes;
using OxyPlot.Series;
using OxyPlot.Xamarin.Android;

namespace LanleFen.Code
{
    /// <summary>
    /// Editor row builders and chart/text helpers shared by the views. Every row helper takes a
    /// host view and the id of the container to append to; the host is searched for that id
    /// (itself included). When nothing has the id, the rows go to the host's first child layout,
    /// or to the host itself. Handlers are wired to the control's own event and get the control
    /// as their last argument; a null handler is allowed.
    /// </summary>
    public static class Shared
    {
        /// <summary>
        /// The hidden last spinner entry, shown when the selected index is not in the list.
        /// </summary>
        public const string SpinnerHint = "touch to select...";

        static ViewGroup Container(View view, int parentId)
        {
            var found = view.FindViewById(parentId) as ViewGroup;
            if (found != null) return found;
            var vg = view as ViewGroup;
            if (vg != null)
            {
                var first = vg.ChildCount > 0 ? vg.GetChildAt(0) as ViewGroup : null;
                return first ?? vg;
            }
            throw new ArgumentException("No container with id " + parentId + " in the given view.");
        }

        static float LabelSize(Context ctx)
        {
            var s = ctx.GetSharedPreferences("prefs.txt", FileCreationMode.Private).GetString("fontsize2", "14");
            return float.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, out var f) ? f : 14.0f;
        }

        static int Dp(Context ctx, float dp)
        {
            return (int)(dp * ctx.Resources.DisplayMetrics.Density + 0.5f);
        }

        static TextView Label(Context ctx, string text, float weight)
        {
            var tv = new TextView(ctx) { Text = text };
            tv.SetTextSize(ComplexUnitType.Sp, LabelSize(ctx));
            tv.Gravity = GravityFlags.CenterVertical | GravityFlags.Left;
            tv.LayoutParameters = new LinearLayout.LayoutParams(0, ViewGroup.LayoutParams.WrapContent, weight);
            return tv;
        }

        static LinearLayout Row(View view, int parentId, params View[] children)
        {
            var row = new LinearLayout(view.Context) { Orientation = Orientation.Horizontal };
            var lp = new LinearLayout.LayoutParams(ViewGroup.LayoutParams.MatchParent, ViewGroup.LayoutParams.WrapContent);
            lp.TopMargin = Dp(view.Context, 2);
            lp.BottomMargin = Dp(view.Context, 2);
            row.LayoutParameters = lp;
            foreach (var c in children) row.AddView(c);
            Container(view, parentId).AddView(row);
            return row;
        }

        static T AddFull<T>(View view, int parentId, T control) where T : View
        {
            control.LayoutParameters = new LinearLayout.LayoutParams(ViewGroup.LayoutParams.MatchParent, ViewGroup.LayoutParams.WrapContent);
            Container(view, parentId).AddView(control);
            return control;
        }

        static EditText Box(Context ctx, string text, float weight, Action<object, TextChangedEventArgs, EditText> handler)
        {
            var box = new EditText(ctx) { Text = text };
            box.SetSingleLine(true);
            box.LayoutParameters = new LinearLayout.LayoutParams(0, ViewGroup.LayoutParams.WrapContent, weight);
            // Wired after the first Text, so building the row calls nothing.
            box.TextChanged += (s, e) => handler?.Invoke(s, e, box);
            return box;
        }

        static ImageButton Image(Context ctx, int imageResId, Action<object, ImageButton> handler)
        {
            var btn = new ImageButton(ctx);
            btn.SetImageResource(imageResId);
            btn.SetScaleType(ImageView.ScaleType.FitCenter);
            btn.LayoutParameters = new LinearLayout.LayoutParams(Dp(ctx, 40), Dp(ctx, 40));
            btn.Click += (s, e) => handler?.Invoke(s, btn);
            return btn;
        }

        /// <summary>
        /// A bold section title.
        /// </summary>
        public static TextView CreateAndAddLabelBoxRow(View view, int parentId, string text)
        {
            var tv = new TextView(view.Context) { Text = text };
            tv.SetTextSize(ComplexUnitType.Sp, LabelSize(view.Context));
            tv.SetTypeface(null, TypefaceStyle.Bold);
            var lp = new LinearLayout.LayoutParams(ViewGroup.LayoutParams.MatchParent, ViewGroup.LayoutParams.WrapContent);
            lp.TopMargin = Dp(view.Context, 10);
            tv.LayoutParameters = lp;
            Container(view, parentId).AddView(tv);
            return tv;
        }

        /// <summary>
        /// A plain, wrapping text line.
        /// </summary>
        public static TextView CreateAndAddRegularLabelBoxRow(View view, int parentId, string text)
        {
            var tv = new TextView(view.Context) { Text = text };
            tv.SetTextSize(ComplexUnitType.Sp, LabelSize(view.Context));
            return AddFull(view, parentId, tv);
        }

        /// <summary>
        /// A small help text under an editor row.
        /// </summary>
        public static TextView CreateAndAddDescriptionRow(View view, int parentId, string text)
        {
            var tv = new TextView(view.Context) { Text = text };
            tv.SetTextSize(ComplexUnitType.Sp, LabelSize(view.Context) - 3);
            return AddFull(view, parentId, tv);
        }

        /// <summary>
        /// A read-only label and value pair.
        /// </summary>
        public static TextView CreateAndAddDescriptionRow(View view, int parentId, string label, string value)
        {
            var tv = Label(view.Context, value, 1.0f);
            Row(view, parentId, Label(view.Context, label, 1.0f), tv);
            return tv;
        }

        /// <summary>
        /// A help text set apart from the rows around it (normal style, extra space above).
        /// </summary>
        public static TextView CreateAndAddDescriptionRow2(View view, int parentId, string text)
        {
            var tv = new TextView(view.Context) { Text = text };
            tv.SetTextSize(ComplexUnitType.Sp, LabelSize(view.Context) - 2);
            var lp = new LinearLayout.LayoutParams(ViewGroup.LayoutParams.MatchParent, ViewGroup.LayoutParams.WrapContent);
            lp.TopMargin = Dp(view.Context, 6);
            lp.BottomMargin = Dp(view.Context, 6);
            tv.LayoutParameters = lp;
            Container(view, parentId).AddView(tv);
            return tv;
        }

        /// <summary>
        /// A label and a number box showing value.ToString(numberFormat).
        /// </summary>
        public static EditText CreateAndAddTextBoxRow(View view, int parentId, string numberFormat, string label, double value, Action<object, TextChangedEventArgs, EditText> handler)
        {
            var box = Box(view.Context, value.ToString(numberFormat), 1.0f, handler);
            box.InputType = InputTypes.NumberFlagDecimal | InputTypes.NumberFlagSigned;
            box.Gravity = GravityFlags.Right | GravityFlags.CenterVertical;
            Row(view, parentId, Label(view.Context, label, 1.0f), box);
            return box;
        }

        /// <summary>
        /// A label and a text box.
        /// </summary>
        public static EditText CreateAndAddStringEditorRow(View view, int parentId, string label, string text, Action<object, TextChangedEventArgs, EditText> handler)
        {
            var box = Box(view.Context, text ?? "", 1.0f, handler);
            Row(view, parentId, Label(view.Context, label, 1.0f), box);
            return box;
        }

        /// <summary>
        /// A full-width text box without a label.
        /// </summary>
        public static EditText CreateAndAddFullTextBoxRow(View view, int parentId, string text, Action<object, TextChangedEventArgs, EditText> handler)
        {
            return AddFull(view, parentId, Box(view.Context, text ?? "", 1.0f, handler));
        }

        /// <summary>
        /// A full-width multi-line text box without a label.
        /// </summary>
        public static EditText CreateAndAddFullMultilineTextBoxRow(View view, int parentId, string text, Action<object, TextChangedEventArgs, EditText> handler = null)
        {
            var box = Box(view.Context, text ?? "", 1.0f, handler);
            box.SetSingleLine(false);
            box.SetLines(4);
            return AddFull(view, parentId, box);
        }

        /// <summary>
        /// A row with a label, an editable name (text1) and an editable number. Returns the number
        /// box.
        /// </summary>
        public static EditText CreateAndAddDoubleTextBoxRow(View view, int parentId, string text1, string numberFormat, string label, double value,
            Action<object, TextChangedEventArgs, EditText> handler1, Action<object, TextChangedEventArgs, EditText> handler2)
        {
            var name = Box(view.Context, text1 ?? "", 1.0f, handler1);
            var box = Box(view.Context, value.ToString(numberFormat), 1.0f, handler2);
            box.InputType = InputTypes.NumberFlagDecimal | InputTypes.NumberFlagSigned;
            box.Gravity = GravityFlags.Right | GravityFlags.CenterVertical;
            Row(view, parentId, Label(view.Context, label, 0.4f), name, box);
            return box;
        }

        /// <summary>
        /// A label and a spinner over items. The spinner's last, hidden entry is the hint
        /// "touch to select...", selected when selectedIndex is not a position in items; the
        /// handler is not called for it.
        /// </summary>
        public static Spinner CreateAndAddSpinnerRow(View view, int parentId, string label, IList<string> items, int selectedIndex, Action<object, AdapterView.ItemSelectedEventArgs, Spinner> handler)
        {
            var spinner = new Spinner(view.Context);
            spinner.LayoutParameters = new LinearLayout.LayoutParams(0, ViewGroup.LayoutParams.WrapContent, 1.0f);
            // A copy, so the caller's list does not get the hint.
            var adapter = new ArrayAdapterWithHint(view.Context, Android.Resource.Layout.SimpleSpinnerItem, 0, new List<string>(items));
            adapter.SetDropDownViewResource(Android.Resource.Layout.SimpleSpinnerDropDownItem);
            adapter.Add(SpinnerHint);
            spinner.Adapter = adapter;
            spinner.SetSelection(selectedIndex >= 0 && selectedIndex < items.Count ? selectedIndex : items.Count);
            spinner.ItemSelected += (s, e) =>
            {
                // The adapter may have been replaced by the caller; its Count leaves out a hint.
                if (handler != null && e.Position >= 0 && e.Position < spinner.Adapter.Count) handler(s, e, spinner);
            };
            Row(view, parentId, Label(view.Context, label, 1.0f), spinner);
            return spinner;
        }

        /// <summary>
        /// A label and a check box.
        /// </summary>
        public static CheckBox CreateAndAddCheckBoxRow(View view, int parentId, string label, bool isChecked, Action<object, CompoundButton.CheckedChangeEventArgs, CheckBox> handler)
        {
            var check = new CheckBox(view.Context) { Checked = isChecked };
            check.LayoutParameters = new LinearLayout.LayoutParams(ViewGroup.LayoutParams.WrapContent, ViewGroup.LayoutParams.WrapContent);
            check.CheckedChange += (s, e) => handler?.Invoke(s, e, check);
            Row(view, parentId, Label(view.Context, label, 1.0f), check);
            return check;
        }

        /// <summary>
        /// A full-width button.
        /// </summary>
        public static Button CreateAndAddButtonRow(View view, int parentId, string text, Action<object, EventArgs, Button> handler)
        {
            var btn = new Button(view.Context) { Text = text };
            btn.Click += (s, e) => handler?.Invoke(s, e, btn);
            return AddFull(view, parentId, btn);
        }

        /// <summary>
        /// A label and an image button (child 0 and child 1 of the returned row).
        /// </summary>
        public static LinearLayout CreateAndAddLabelAndButtonRow(View view, int parentId, string label, int imageResId, Action<object, ImageButton> handler)
        {
            var tv = Label(view.Context, label, 1.0f);
            tv.SetTypeface(null, TypefaceStyle.Bold);
            return Row(view, parentId, tv, Image(view.Context, imageResId, handler));
        }

        /// <summary>
        /// A text box and two image buttons.
        /// </summary>
        public static LinearLayout CreateAndAddEditStringAndTwoButtonsRow(View view, int parentId, string text, int image1ResId, int image2ResId,
            Action<object, TextChangedEventArgs, EditText> handler, Action<object, ImageButton> handler1, Action<object, ImageButton> handler2)
        {
            return Row(view, parentId, Box(view.Context, text ?? "", 1.0f, handler), Image(view.Context, image1ResId, handler1), Image(view.Context, image2ResId, handler2));
        }

        /// <summary>
        /// True when s parses as a number in the current culture.
        /// </summary>
        public static bool IsValidDouble(string s)
        {
            return double.TryParse(s, NumberStyles.Float | NumberStyles.AllowThousands, CultureInfo.CurrentCulture, out var d) && !double.IsNaN(d);
        }

        /// <summary>
        /// A line chart of y against x.
        /// </summary>
        public static PlotModel CreatePlotModel(double[] x, double[] y, string title, string subtitle, string xtitle, string ytitle)
        {
            var model = new PlotModel { Title = title, Subtitle = subtitle };
            model.Axes.Add(new LinearAxis { Position = AxisPosition.Bottom, Title = xtitle, MajorGridlineStyle = LineStyle.Dash });
            model.Axes.Add(new LinearAxis { Position = AxisPosition.Left, Title = ytitle, MajorGridlineStyle = LineStyle.Dash });
            var series = new LineSeries { Title = ytitle };
            for (int i = 0; i < Math.Min(x.Length, y.Length); i++)
            {
                series.Points.Add(new DataPoint(x[i], y[i]));
            }
            model.Series.Add(series);
            return model;
        }

        /// <summary>
        /// Light text and lines on a dark background in dark mode, the reverse otherwise.
        /// </summary>
        public static void ConfigureColors(PlotView pv)
        {
            var model = pv.Model;
            if (model == null) return;
            bool dark = PortableGlobalSettings.Settings.DarkMode;
            var fore = dark ? OxyColors.WhiteSmoke : OxyColors.Black;
            model.Background = dark ? OxyColor.FromRgb(0x35, 0x3c, 0x51) : OxyColors.White;
            model.TextColor = fore;
            model.PlotAreaBorderColor = fore;
            foreach (var axis in model.Axes)
            {
                axis.TextColor = fore;
                axis.TitleColor = fore;
                axis.AxislineColor = fore;
                axis.TicklineColor = fore;
                axis.MajorGridlineColor = OxyColor.FromAColor(60, fore);
                axis.MinorGridlineColor = OxyColor.FromAColor(30, fore);
            }
            pv.SetBackgroundColor(dark ? Color.ParseColor("#ff353c51") : Color.White);
        }

        /// <summary>
        /// Fills table with a header row and one row per data point: x, then each dependent value.
        /// </summary>
        public static void DisplayTableFromDataPoints(double[][] data, string xunit, string xtitle, string ytitle, TableLayout table)
        {
            var ctx = table.Context;
            table.RemoveAllViews();
            int ny = data.Length > 0 ? data[0].Length - 1 : 0;
            var header = new List<string> { xtitle + " (" + xunit + ")" };
            for (int j = 0; j < ny; j++) header.Add(ny > 1 ? ytitle + " " + (j + 1) : ytitle);
            table.AddView(TableRow(ctx, header, true));
            foreach (var point in data)
            {
                table.AddView(TableRow(ctx, point.Select(v => v.ToString("G6")), false));
            }
        }

        static LinearLayout TableRow(Context ctx, IEnumerable<string> cells, bool bold)
        {
            var row = new LinearLayout(ctx) { Orientation = Orientation.Horizontal };
            foreach (var c in cells)
            {
                var tv = Label(ctx, c, 1.0f);
                if (bold) tv.SetTypeface(null, TypefaceStyle.Bold);
                row.AddView(tv);
            }
            return row;
        }

        /// <summary>
        /// Offers text to other apps through the system share sheet.
        /// </summary>
        public static void ShareText(Context ctx, string text, string title)
        {
            var intent = new Intent(Intent.ActionSend);
            intent.SetType("text/plain");
            intent.PutExtra(Intent.ExtraSubject, title);
            intent.PutExtra(Intent.ExtraText, text);
            ctx.StartActivity(Intent.CreateChooser(intent, title));
        }

        static string PublicPath(string dirType, string fileName)
        {
            var dir = Android.OS.Environment.GetExternalStoragePublicDirectory(dirType).AbsolutePath;
            Directory.CreateDirectory(dir);
            return System.IO.Path.Combine(dir, fileName);
        }

        static void Report(Context ctx, Action<string> write, string dirType, string fileName)
        {
            try
            {
                var path = PublicPath(dirType, fileName);
                write(path);
                Toast.MakeText(ctx, "File successfully saved to " + path, ToastLength.Long).Show();
            }
            catch (Exception ex)
            {
                Toast.MakeText(ctx, "Error: " + ex.Message, ToastLength.Long).Show();
            }
        }

        /// <summary>
        /// Writes text to the public Documents folder and toasts the path.
        /// </summary>
        public static void SaveText(Context ctx, string text, string fileName)
        {
            Report(ctx, path => File.WriteAllText(path, text), Android.OS.Environment.DirectoryDocuments, fileName);
        }

        /// <summary>
        /// Writes the chart as a PDF page the size of the view to the public Documents folder.
        /// </summary>
        public static void ExportChartToPDF(Context ctx, PlotView chart, string fileName)
        {
            Report(ctx, path =>
            {
                using (var stream = new FileStream(path, FileMode.Create))
                {
                    PdfExporter.Export(chart.Model, stream, chart.Width > 0 ? chart.Width : 800, chart.Height > 0 ? chart.Height : 600);
                }
            }, Android.OS.Environment.DirectoryDocuments, fileName);
        }

        /// <summary>
        /// Writes the chart as it is drawn on screen to a PNG file in the public Pictures folder.
        /// </summary>
        public static void ExportChartToPNG(Context ctx, PlotView chart, string fileName)
        {
            Report(ctx, path =>
            {
                chart.DrawingCacheEnabled = true;
                var bitmap = chart.GetDrawingCache(true);
                using (var stream = new FileStream(path, FileMode.Create))
                {
                    bitmap.Compress(Bitmap.CompressFormat.Png, 100, stream);
                }
            }, Android.OS.Environment.DirectoryPictures, fileName);
        }
    }

    /// <summary>
    /// The row builders of Shared as extension methods on a host view, for calls written
    /// view.CreateAndAddXRow(parentId, ...). They live apart from Shared because files that
    /// import Shared with "using static" call the same builders by their bare names, which C#
    /// does not allow for extension methods.
    /// </summary>
    public static class SharedRowExtensions
    {
        public static TextView CreateAndAddLabelBoxRow(this View view, int parentId, string text) => Shared.CreateAndAddLabelBoxRow(view, parentId, text);

        public static TextView CreateAndAddRegularLabelBoxRow(this View view, int parentId, string text) => Shared.CreateAndAddRegularLabelBoxRow(view, parentId, text);

        public static TextView CreateAndAddDescriptionRow(this View view, int parentId, string text) => Shared.CreateAndAddDescriptionRow(view, parentId, text);

        public static TextView CreateAndAddDescriptionRow2(this View view, int parentId, string text) => Shared.CreateAndAddDescriptionRow2(view, parentId, text);

        public static EditText CreateAndAddTextBoxRow(this View view, int parentId, string numberFormat, string label, double value, Action<object, TextChangedEventArgs, EditText> handler)
            => Shared.CreateAndAddTextBoxRow(view, parentId, numberFormat, label, value, handler);

        public static EditText CreateAndAddStringEditorRow(this View view, int parentId, string label, string text, Action<object, TextChangedEventArgs, EditText> handler)
            => Shared.CreateAndAddStringEditorRow(view, parentId, label, text, handler);

        public static EditText CreateAndAddFullTextBoxRow(this View view, int parentId, string text, Action<object, TextChangedEventArgs, EditText> handler)
            => Shared.CreateAndAddFullTextBoxRow(view, parentId, text, handler);

        public static EditText CreateAndAddFullMultilineTextBoxRow(this View view, int parentId, string text, Action<object, TextChangedEventArgs, EditText> handler = null)
            => Shared.CreateAndAddFullMultilineTextBoxRow(view, parentId, text, handler);

        public static Spinner CreateAndAddSpinnerRow(this View view, int parentId, string label, IList<string> items, int selectedIndex, Action<object, AdapterView.ItemSelectedEventArgs, Spinner> handler)
            => Shared.CreateAndAddSpinnerRow(view, parentId, label, items, selectedIndex, handler);

        public static CheckBox CreateAndAddCheckBoxRow(this View view, int parentId, string label, bool isChecked, Action<object, CompoundButton.CheckedChangeEventArgs, CheckBox> handler)
            => Shared.CreateAndAddCheckBoxRow(view, parentId, label, isChecked, handler);

        public static Button CreateAndAddButtonRow(this View view, int parentId, string text, Action<object, EventArgs, Button> handler)
            => Shared.CreateAndAddButtonRow(view, parentId, text, handler);

        public static LinearLayout CreateAndAddLabelAndButtonRow(this View view, int parentId, string label, int imageResId, Action<object, ImageButton> handler)
            => Shared.CreateAndAddLabelAndButtonRow(view, parentId, label, imageResId, handler);
    }
}
