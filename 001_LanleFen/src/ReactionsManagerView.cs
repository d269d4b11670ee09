/*
 * Shows and edits a flowsheet's reactions and reaction sets inside an Android linear layout.
 * Initialize inflates the layout, makes sure a set keyed "DefaultSet" exists, wires the five add
 * buttons and fills two lists. CreateReactionsList draws one row per reaction: a checkbox bound to
 * the reaction's active flag in DefaultSet, plus edit and remove buttons. CreateReactionSetsList
 * draws one row per set, and its button opens a membership editor. Handlers change the shared
 * flowsheet collections and then rebuild the affected list from them. New reactions go into both
 * the reaction collection and DefaultSet, which the reaction list relies on when it reads each
 * reaction's active flag.
 */
using System;
using System.Collections.Generic;
using System.IO;

using Android.Content;
using Android.Views;
using Android.Widget;
using Android.Runtime;
using Android.Graphics;
using Android.Text;

using LanleFen.Code;

using System.Runtime.InteropServices;
using AndroidX.AppCompat.App;
using System.Linq;
using PortableInterfaces;
using PortableSharedClasses.BaseClasses;
using PortableInterfaces.Enums;

namespace LanleFen
{
    public class ReactionsManagerView : LinearLayout
    {

        /// <summary>
        /// Model that every list and dialog reads and changes. Only the constructor taking an
        /// IFlowsheet sets it before Initialize runs; with the other constructors it stays null.
        /// </summary>
        public IFlowsheet flowsheet;

        public ReactionsManagerView(Context context) : base(context)
        {
            Initialize();
        }

        public ReactionsManagerView(Context context, Android.Util.IAttributeSet attrs)
          : base(context, attrs)
        {
            Initialize();
        }

        public ReactionsManagerView(Context context, Android.Util.IAttributeSet attrs, int defStyle)
          : base(context, attrs, defStyle)
        {
            Initialize();
        }

        /// <summary>
        /// Only this constructor produces a working editor, because it assigns flowsheet before
        /// Initialize checks it.
        /// </summary>
        public ReactionsManagerView (Context context, IFlowsheet fs) : base(context)
        {
            flowsheet = fs;
            Initialize();
        }

        private void Initialize ()
        {

            FocusableInTouchMode = true;
            // The inflated layout supplies the add buttons and the two list containers that later
            // code finds by id.
            AddView(View.Inflate(Context, Resource.Layout.ReactionsManagerLayout, null));
            // Without a flowsheet the view stops after showing the bare layout: no button handlers
            // are attached and no lists are filled.
            if (flowsheet == null) return;

            // Guarantees the "DefaultSet" key exists, because the add handlers and
            // CreateReactionsList index it directly.
            if (flowsheet.ReactionSets.Count == 0)
            {
                flowsheet.ReactionSets.Add("DefaultSet", new ReactionSet("DefaultSet", "Default Set", ""));
            }

            CreateReactionsList();
            
            FindViewById<Button>(Resource.Id.btn_add_conv)!.Click += (sender, e) =>
            {
                var builder = new AlertDialog.Builder(Context!);
                // A fresh GUID becomes the reaction's ID, which is the key in both Reactions and
                // DefaultSet's membership, so each new reaction gets its own key.
                var rx = new Reaction("NewConvReac", Guid.NewGuid().ToString(), "") { ReactionType = ReactionType.Conversion };
                var myview = new ConversionReactionEditorView(Context, flowsheet, rx);
                builder.SetView(myview);
                builder.SetNegativeButton("Cancel", (s0, e0) => { });
                builder.SetPositiveButton("Add", (s0, e0) => {
                    // Takes whatever reaction the editor holds when Add is pressed, not
                    // necessarily the instance built above.
                    rx = myview.rx;
                    flowsheet.Reactions.Add(rx.ID, rx);
                    // A new reaction joins DefaultSet as active with rank 0, which keeps the
                    // DefaultSet lookup in CreateReactionsList valid for it.
                    flowsheet.ReactionSets["DefaultSet"].Reactions.Add(rx.ID, new ReactionSetBase(rx.ID, 0, true));
                    // Only the reaction list is rebuilt; set rows show names only, so they need no
                    // refresh here.
                    CreateReactionsList();
                });
                builder.Create().Show();
            };

            FindViewById<Button>(Resource.Id.btn_add_eq)!.Click += (sender, e) =>
            {
                var builder = new AlertDialog.Builder(Context!);
                var rx = new Reaction("NewEqReac", Guid.NewGuid().ToString(), "") { ReactionType = ReactionType.Equilibrium };
                var myview = new EquilibriumReactionEditorView(Context, flowsheet, rx);
                builder.SetView(myview);
                builder.SetNegativeButton("Cancel", (s0, e0) => { });
                builder.SetPositiveButton("Add", (s0, e0) => {
                    // The equilibrium editor exposes its result as EditedReaction, while the other
                    // three editors expose rx.
                    rx = myview.EditedReaction;
                    flowsheet.Reactions.Add(rx.ID, rx);
                    flowsheet.ReactionSets["DefaultSet"].Reactions.Add(rx.ID, new ReactionSetBase(rx.ID, 0, true));
                    CreateReactionsList();
                });
                builder.Create().Show();
            };

            FindViewById<Button>(Resource.Id.btn_add_kin)!.Click += (sender, e) =>
            {
                var builder = new AlertDialog.Builder(Context!);
                var rx = new Reaction("NewKinReac", Guid.NewGuid().ToString(), "") { ReactionType = ReactionType.Kinetic};
                var myview = new KineticReactionEditorView(Context, flowsheet, rx);
                builder.SetView(myview);
                builder.SetNegativeButton("Cancel", (s0, e0) => { });
                builder.SetPositiveButton("Add", (s0, e0) => {
                    rx = myview.rx;
                    flowsheet.Reactions.Add(rx.ID, rx);
                    flowsheet.ReactionSets["DefaultSet"].Reactions.Add(rx.ID, new ReactionSetBase(rx.ID, 0, true));
                    CreateReactionsList();
                });
                builder.Create().Show();
            };

            FindViewById<Button>(Resource.Id.btn_add_hetcat)!.Click += (sender, e) =>
            {
                var builder = new AlertDialog.Builder(Context!);
                var rx = new Reaction("NewHetCatReac", Guid.NewGuid().ToString(), "") { ReactionType = ReactionType.HeterogeneousCatalytic };
                var myview = new HetCatReactionEditorView(Context, flowsheet, rx);
                builder.SetView(myview);
                builder.SetNegativeButton("Cancel", (s0, e0) => { });
                builder.SetPositiveButton("Add", (s0, e0) => {
                    rx = myview.rx;
                    flowsheet.Reactions.Add(rx.ID, rx);
                    flowsheet.ReactionSets["DefaultSet"].Reactions.Add(rx.ID, new ReactionSetBase(rx.ID, 0, true));
                    CreateReactionsList();
                });
                builder.Create().Show();
            };

            // A new set is keyed by a GUID and starts with no reactions; reactions are added to it
            // later through its popup.
            FindViewById<Button>(Resource.Id.btn_add_rs)!.Click += (sender, e) =>
            {
                var id = Guid.NewGuid().ToString();
                flowsheet.ReactionSets.Add(id, new ReactionSet(id, "NewReactionSet", ""));
                CreateReactionSetsList();
            };

            CreateReactionSetsList();

        }

        /// <summary>
        /// Rebuilds the set rows from flowsheet.ReactionSets. Each row's button opens a popup that
        /// edits that set's name, description and per-reaction membership directly in the model.
        /// </summary>
        void CreateReactionSetsList()
        {
            int tbl = Resource.Id.ll_rxsets;
            FindViewById<LinearLayout>(tbl)!.RemoveAllViews();
            foreach (var rset in flowsheet.ReactionSets.Values)
            {
                // Declared before assignment so the Remove handler below can capture the row.
                LinearLayout li = null;
                li = Code.Shared.CreateAndAddLabelAndButtonRow(this, tbl, rset.Name, Resource.Drawable.recalc_flowsheet, (a1, a2) =>
                {
                    var mynewpopup1 = new BlankView(Context!);
                    int popupTbl = Resource.Id.blankviewlayout;
                    var dl = new AlertDialog.Builder(Context!);
                    dl.SetView(mynewpopup1);
                    var dialog = dl.Create();
                    Code.Shared.CreateAndAddLabelBoxRow(mynewpopup1, popupTbl, "EDIT REACTION SET");

                    // DefaultSet keeps its name and description fixed; only other sets get these
                    // editors.
                    if (rset.ID != "DefaultSet")
                    {
                        Code.Shared.CreateAndAddStringEditorRow(mynewpopup1, popupTbl, "Name", rset.Name, (obj, e, box) =>
                        {
                            rset.Name = box.Text;
                        });
                        Code.Shared.CreateAndAddStringEditorRow(mynewpopup1, popupTbl, "Description", rset.Description, (obj, e, box) =>
                        {
                            rset.Description = box.Text;
                        });
                    }

                    // Every reaction in the flowsheet is listed, members or not, so any reaction
                    // can be added to the set from here.
                    foreach (var item in flowsheet.Reactions.Values)
                    {
                        Code.Shared.CreateAndAddLabelBoxRow(mynewpopup1, popupTbl, "Reaction: " + item.Name);
                        // A non-member starts unchecked. Ticking or unticking it creates a
                        // membership with rank 0 and the box's state; for a member, only IsActive
                        // changes.
                        Code.Shared.CreateAndAddCheckBoxRow(mynewpopup1, popupTbl, "Active in Set", (rset.Reactions.ContainsKey(item.ID) ? rset.Reactions[item.ID].IsActive : false), (a1a, a2a, a3) =>
                        {
                            if (!rset.Reactions.ContainsKey(item.ID))
                            {
                                rset.Reactions.Add(item.ID, new ReactionSetBase(item.ID, 0, a3.Checked));
                            }
                            else
                            {
                                rset.Reactions[item.ID].IsActive = a3.Checked;
                            }
                        });
                        // The spinner items are "0" to "10", so the selected position equals the
                        // rank. For example, choosing "3" stores rank 3.
                        Code.Shared.CreateAndAddSpinnerRow(mynewpopup1, popupTbl, "Rank", new string[] { "0", "1", "2", "3", "4", "5", "6", "7", "8", "9", "10" }, (rset.Reactions.ContainsKey(item.ID) ? rset.Reactions[item.ID].Rank : 0), (a1a, a2a, a3) => 
                        {
                            if (!rset.Reactions.ContainsKey(item.ID))
                            {
                                // Picking a rank for a non-member adds it as active. A non-member
                                // shows rank 0, so position 0 is only the spinner's initial event.
                                if (a3.SelectedItemPosition != 0) rset.Reactions.Add(item.ID, new ReactionSetBase(item.ID, a3.SelectedItemPosition, true));
                            }
                            else
                            {
                                // For a member, every selection event writes the rank, including
                                // the spinner's first event, which writes back the current value.
                                rset.Reactions[item.ID].Rank = a3.SelectedItemPosition;
                            }
                        });
                    }

                    // DefaultSet cannot be removed, which keeps the key that other code indexes.
                    if (rset.ID != "DefaultSet")
                    {
                        Code.Shared.CreateAndAddButtonRow(mynewpopup1, popupTbl, "Remove", (a1a, a2a, a3) =>
                        {
                            // The set is removed from the model first; closing the dialog then
                            // fires the DismissEvent handler, which rebuilds the list without it.
                            flowsheet.ReactionSets.Remove(rset.ID);
                            RemoveView(li);
                            dialog.Dismiss();
                        });
                    }

                    // Rebuilding on dismiss covers every way the popup closes, so renamed sets
                    // show their new names.
                    dialog.DismissEvent += (sender, e) => { CreateReactionSetsList(); };

                    dialog.Show();
                }
                );
            }
        }

        /// <summary>
        /// Rebuilds one row per reaction from flowsheet.Reactions. The checkbox in each row
        /// controls activity in DefaultSet only; other sets are edited through their own popups.
        /// </summary>
        void CreateReactionsList()
        {
            var tbl = FindViewById<LinearLayout>(Resource.Id.ll_reactions);
            tbl!.RemoveAllViews();
            var scale = this.Resources!.DisplayMetrics.ScaledDensity;
            // Converts 50 scaled pixels to device pixels, rounded to the nearest integer. For
            // example, a scale of 2.0 gives 100.5, which is cast to 100; a scale of 1.5 gives
            // 75.5, which is cast to 75.
            var px = (int)(50 * scale + 0.5f);
            foreach (var rx in flowsheet.Reactions.Values)
            {

                var txtName = new CheckBox(Context);
                // A reaction type outside these four leaves the checkbox without text.
                switch (rx.ReactionType)
                {
                    case ReactionType.Conversion:
                        txtName.Text = "[C] " + rx.Name;
                        break;
                    case ReactionType.Equilibrium:
                        txtName.Text = "[E] " + rx.Name;
                        break;
                    case ReactionType.Kinetic:
                        txtName.Text = "[K] " + rx.Name;
                        break;
                    case ReactionType.HeterogeneousCatalytic:
                        txtName.Text = "[H] " + rx.Name;
                        break;
                }
                // Weight 1 lets the checkbox fill the width left over by the two fixed-size square
                // buttons.
                var lp0 = new LinearLayout.LayoutParams(LayoutParams.MatchParent, px, 1f);
                lp0.LeftMargin = (int)(5 * scale + 0.5f);
                txtName.LayoutParameters = lp0;
                txtName.Gravity = GravityFlags.CenterVertical | GravityFlags.Left;
                // The indexer requires a DefaultSet entry for every listed reaction; the add
                // handlers create one alongside each new reaction.
                txtName.Checked = flowsheet.ReactionSets["DefaultSet"].Reactions[rx.ID].IsActive;
                txtName.CheckedChange += (sender, e) => {
                    // The flag is written straight into DefaultSet on each toggle; no list rebuild
                    // is needed because the checkbox already shows the new state.
                    flowsheet.ReactionSets["DefaultSet"].Reactions[rx.ID].IsActive = txtName.Checked;
                };

                // The same square layout parameters are reused for both the edit and remove
                // buttons.
                var lp = new LinearLayout.LayoutParams(px, px) { Width = px, Height = px, Gravity = GravityFlags.Right };
                var btnEdit = new ImageButton(Context) { LayoutParameters = lp };
                btnEdit.SetImageResource(Resource.Drawable.recalc_flowsheet);
                btnEdit.SetBackgroundColor(Color.Transparent);
                btnEdit.SetScaleType(ImageView.ScaleType.FitCenter);
                btnEdit.Click += (sender, e) =>
                {
                    var builder = new AlertDialog.Builder(this.Context);

                    // The editor is chosen by reaction type. Update writes the editor's reaction
                    // back under its ID and does not touch set memberships. Any other type gets a
                    // dialog with only Cancel.
                    switch (rx.ReactionType)
                    {
                        case ReactionType.Conversion:
                            var myview = new ConversionReactionEditorView(this.Context, flowsheet, (Reaction)rx);
                            builder.SetView(myview);
                            builder.SetPositiveButton("Update", (s0, e0) => {
                                // Assigning through the indexer replaces the entry under the same
                                // key, so the reaction keeps its place in every set that refers to
                                // that ID.
                                flowsheet.Reactions[myview.rx.ID] = myview.rx;
                                CreateReactionsList();
                            });
                            break;
                        case ReactionType.Equilibrium:
                            var myview2 = new EquilibriumReactionEditorView(this.Context, flowsheet, (Reaction)rx);
                            builder.SetView(myview2);
                            builder.SetPositiveButton("Update", (s0, e0) => {
                                flowsheet.Reactions[myview2.EditedReaction.ID] = myview2.EditedReaction;
                                CreateReactionsList();
                            });
                            break;
                        case ReactionType.Kinetic:
                            var myview3 = new KineticReactionEditorView(this.Context, flowsheet, (Reaction)rx);
                            builder.SetView(myview3);
                            builder.SetPositiveButton("Update", (s0, e0) => {
                                flowsheet.Reactions[myview3.rx.ID] = myview3.rx;
                                CreateReactionsList();
                            });
                            break;
                        case ReactionType.HeterogeneousCatalytic:
                            var myview4 = new HetCatReactionEditorView(this.Context, flowsheet, (Reaction)rx);
                            builder.SetView(myview4);
                            builder.SetPositiveButton("Update", (s0, e0) => {
                                flowsheet.Reactions[myview4.rx.ID] = myview4.rx;
                                CreateReactionsList();
                            });
                            break;
                    }

                    builder.SetNegativeButton("Cancel", (s0, e0) => { });

                    builder.Create().Show();
                };
                var btnRemove = new ImageButton(Context) { LayoutParameters = lp };
                btnRemove.SetImageResource(Resource.Drawable.remove);
                btnRemove.SetBackgroundColor(Color.Transparent);
                btnRemove.SetScaleType(ImageView.ScaleType.FitCenter);
                btnRemove.Click += (sender, e) =>
                {
                    var builder = new AlertDialog.Builder(this.Context);
                    builder.SetMessage("Are you sure you want to remove this reaction from the flowsheet?");
                    builder.SetIcon(Resource.Drawable.remove);
                    builder.SetTitle("Remove " + rx.Name + "?");
                    builder.SetNegativeButton("No", (s0, e0) => { });
                    // Deletion happens only after the user confirms with Yes; No closes the dialog
                    // without changing anything.
                    builder.SetPositiveButton("Yes", (s0, e0) => {
                        flowsheet.Reactions.Remove(rx.ID);
                        // The reaction's ID is removed from every set as well, so no set keeps a
                        // membership for a reaction that no longer exists.
                        foreach (var rs in flowsheet.ReactionSets.Values) rs.Reactions.Remove(rx.ID);
                        CreateReactionsList();
                    });

                    builder.Create().Show();
                };

                // Horizontal row container: checkbox, then edit button, then remove button, added
                // in that order.
                LinearLayout ll = new LinearLayout(Context);
                LinearLayout.LayoutParams lp1 = new LinearLayout.LayoutParams(LayoutParams.MatchParent, LayoutParams.WrapContent);
                ll.Id = new Random().Next();
                ll.LayoutParameters = lp1;
                ll.Orientation = Orientation.Horizontal;

                ll.AddView(txtName);
                ll.AddView(btnEdit);
                ll.AddView(btnRemove);
                tbl.AddView(ll);

            }
        }

        /// <summary>
        /// Rebuilds the reaction-set list, ignoring the sender and event arguments.
        /// </summary>
        void Handle_EditText(object sender, EventArgs e)
        {
            CreateReactionSetsList();
            return;
        }


    }
}
