/*
 * Builds a purchase screen that inflates view_unlock and fills its lconfigpp container with a
 * support note, then either a connection-failure message or one row per one-time "unlock all
 * features" product. The product list, purchased list and purchase call all come from the hosting
 * MainActivity. Each row shows the product's name and description, plus a button that either
 * starts a purchase or shows a disabled "Purchased" label. Update clears and rebuilds the
 * container, so it can be called again when the product or purchase lists change.
 */
using System;
using System.Linq;
using Android.App;
using Android.Content;
using Android.Content.PM;
using Android.Views;
using Android.Widget;
using Android.OS;
using Java.Lang;
using Android.Util;
using System.Drawing;
using Plugin.InAppBilling;
using LanleFen.Code;

namespace LanleFen
{
    public class UnlockFeaturesView : LinearLayout
    {
        public UnlockFeaturesView(Context context) : base(context)
        {
            Initialize();
        }

        public UnlockFeaturesView(Context context, IAttributeSet attrs) : base(context, attrs)
        {
            Initialize();
        }

        public UnlockFeaturesView(Context context, IAttributeSet attrs, int defStyle) : base(context, attrs, defStyle)
        {
            Initialize();
        }

        void Initialize()
        {
            this.AddView(Android.Views.View.Inflate(Context, Resource.Layout.view_unlock, null));
            Update();
        }

        public void Update()
        {

            // The cast throws if this view is hosted by any context other than MainActivity.
            var mw = (MainActivity)Context;

            var l = (LinearLayout)FindViewById(Resource.Id.lconfigpp);
            // Clearing first keeps repeated Update calls from stacking duplicate rows.
            l.RemoveAllViews();

            var itemsdescription = Shared.CreateAndAddRegularLabelBoxRow(this, l.Id, "If anything goes wrong during the purchase process, you can ask for a refund by sending an email with your Purchase ID to support@purchases.example. " +
                "Make sure to have an active internet connection in order to view the list of purchasable items.\n\nPaying users get priority 24/7 e-mail support.");

            itemsdescription.AutoLinkMask = Android.Text.Util.MatchOptions.EmailAddresses;
            itemsdescription.LinksClickable = true;

            // A null product list means the fetch failed, so only the support note and the failure
            // rows are shown.
            if (mw._products == null)
            {
                Shared.CreateAndAddLabelBoxRow(this, Resource.Id.lconfigpp, "Connection Failed");
                Shared.CreateAndAddDescriptionRow(this, Resource.Id.lconfigpp, "Unable to fetch purchasable items from the Play Store. Please try again later.");
                return;
            }

            // Sorts by the digits of the original price, so "$4.99" becomes "499" and sorts as
            // 499. The sort is deferred and runs when the foreach below enumerates it.
            var prodlist = mw._products.OrderBy(x => int.Parse(ExtractNumber(x.OriginalPrice)));

            Shared.CreateAndAddLabelBoxRow(this, l.Id, "Unlock All Features");
            Shared.CreateAndAddRegularLabelBoxRow(this, l.Id, "By purchasing this item, you will unlock all app features:\n\n" +
                "- Compound Creator\n" +
                "- Reactions Subsystem\n" +
                "- GERG-2008, PC-SAFT, PR, SRK, NRTL, UNIQUAC and Modified UNIFAC Property Packages\n" +
                "- Solids Handling Subsystem\n" +
                "- True Critical Point and Phase Envelope Utilities\n" +
                "- All Unit Operation models\n" +
                "- User-Defined System of Units");
            Shared.CreateAndAddRegularLabelBoxRow(this, l.Id, "You can unlock all features at once by purchasing the following item. If you have a currently active subscription, cancel it before making the purchase.");

            foreach (var p in prodlist)
            {
                // Keeps one-time unlock products and skips any id that also contains "subs".
                if (p.ProductId.Contains("unlock_all_features") && !p.ProductId.Contains("subs"))
                {
                    var itemctner = (LinearLayout)LayoutInflater.FromContext(Context).Inflate(Resource.Layout.views_purchasable_item, null);

                    // These child indexes follow the views_purchasable_item layout: the first
                    // child holds a text column at index 1 (name, then promo text) and the button
                    // at index 2.
                    var tvname = (TextView)((LinearLayout)((LinearLayout)itemctner.GetChildAt(0)).GetChildAt(1)).GetChildAt(0);
                    var promotext = (TextView)((LinearLayout)((LinearLayout)itemctner.GetChildAt(0)).GetChildAt(1)).GetChildAt(1);
                    var buybtn = (Button)((LinearLayout)itemctner.GetChildAt(0)).GetChildAt(2);

                    tvname.Text = p.Name;
                    promotext.Text = p.Description;

                    // A product counts as owned when any purchased entry has exactly the same
                    // ProductId.
                    if (mw._purchasedproducts.Where(x => x.ProductId == p.ProductId).Count() == 0)
                    {
                        buybtn.Text = p.LocalizedPrice;
                        // Each loop iteration captures its own p, so every button purchases its
                        // own product.
                        buybtn.Click += (sender, e) =>
                        {
                            mw.PurchaseItem(p.ProductId, "");
                        };
                    }
                    else
                    {
                        buybtn.Text = "Purchased";
                        buybtn.Enabled = false;
                        buybtn.Alpha = 0.5f;
                    }

                    l.AddView(itemctner);

                }

            }

        }

        /// <summary>
        /// Returns only the characters for which char.IsNumber is true, concatenated in order. If
        /// the input is null, the exception is caught and the result is "0".
        /// </summary>
        public string ExtractNumber(string original)
        {
            string data;
            try
            {
                data = new string(original.Where(c => char.IsNumber(c)).ToArray());

            }
            catch
            {
                data = "0";
            }
            return data;
        }

    }
}
