/*
 * Drives the regex builder dialog from outside. The editors are found through the type descriptors
 * of GrokRegExConfiguration and open the dialog modally. A WinForms timer ticking on the same UI
 * thread then edits the shown dialog and closes it with a chosen result. Controls are found by
 * walking the control tree and picking them by type or caption. The live matching test replaces
 * the global alias collection and resets it in finally.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing.Design;
using System.Linq;
using System.Windows.Forms;
using System.Windows.Forms.Design;
using AlreLor.TextUtils;
using AlreLor.WinForms.RegExBuilder;
using Xunit;

namespace AlreLor.RegExBuilder.Tests
{
    /// <summary>The editors are reached as a property grid reaches them: by the [Editor] attributes of 006's GrokRegExConfiguration.</summary>
    public class RegExBuilderTests
    {
        /// <summary>
        /// GetService returns this only for IWindowsFormsEditorService. ShowDialog shows the form
        /// modally, and that message loop is what lets the timer tick. Drop-down calls do nothing.
        /// </summary>
        private class EditorService : IWindowsFormsEditorService, IServiceProvider
        {
            public object GetService(Type serviceType) { return serviceType == typeof(IWindowsFormsEditorService) ? this : null; }
            public void CloseDropDown() { }
            public void DropDownControl(Control control) { }
            public DialogResult ShowDialog(Form dialog) { return dialog.ShowDialog(); }
        }

        /// <summary>Opens the editor's dialog, lets <paramref name="edit"/> work in it, closes it with <paramref name="answer"/>.</summary>
        private static object EditValue(UITypeEditor editor, object value, Action<frmRegexBuilder> edit, DialogResult answer)
        {
            // A failure inside the tick is caught and kept so the dialog still closes; it is
            // rethrown after the editor returns.
            Exception error = null;
            using (var timer = new Timer { Interval = 50 })
            {
                timer.Tick += (s, e) =>
                {
                    var f = Application.OpenForms.OfType<frmRegexBuilder>().FirstOrDefault();
                    // The timer can tick before the dialog is shown. It waits for a visible form,
                    // then stops, so edit runs only once.
                    if (f == null || !f.Visible)
                        return;
                    timer.Stop();
                    try { edit(f); } catch (Exception ex) { error = ex; }
                    // Setting DialogResult on a modal form closes it, and ShowDialog returns that
                    // answer.
                    f.DialogResult = answer;
                };
                timer.Start();
                Assert.Equal(UITypeEditorEditStyle.Modal, editor.GetEditStyle(null));
                // Blocks in the modal loop until the tick above closes the dialog.
                value = editor.EditValue(null, new EditorService(), value);
            }
            if (error != null)
                throw new Exception("In the dialog: " + error.Message, error);
            return value;
        }

        private static List<string[]> MatchRows(Control parent)
        {
            // The dialog holds exactly one ListView; each row's subitem texts become one string
            // array.
            var lv = AllControls(parent).OfType<ListView>().Single();
            return lv.Items.Cast<ListViewItem>().Select(i => i.SubItems.Cast<ListViewItem.ListViewSubItem>().Select(si => si.Text).ToArray()).ToList();
        }

        /// <summary>
        /// Depth-first: each control comes before its children.
        /// </summary>
        private static IEnumerable<Control> AllControls(Control parent)
        {
            foreach (Control c in parent.Controls)
            {
                yield return c;
                foreach (Control child in AllControls(c))
                    yield return child;
            }
        }

        [Fact]
        public void PatternEditor_ReturnsEditedPattern_KeepsSampleText_CancelKeepsValue()
        {
            var editor = (UITypeEditor)TypeDescriptor.GetProperties(typeof(GrokRegExConfiguration))["RegExPattern"].GetEditor(typeof(UITypeEditor));
            Assert.IsType<PropertyGridEditor_RegularExpressionStringBuilder>(editor);

            // The pattern editor opens with the regex options turned off and the incoming value as
            // the pattern.
            var result = EditValue(editor, "a+", f =>
            {
                Assert.False(f.EnableRegExOptions);
                Assert.Equal("a+", f.RegExPattern);
                f.RegExPattern = @"(?<num>\d+)";
                f.InputBox.Text = "ab 12 c 345";
            }, DialogResult.OK);
            Assert.Equal(@"(?<num>\d+)", result);

            string sample = null;
            // Cancel returns the value passed in. The sample text typed during the first opening
            // is still in the input box.
            result = EditValue(editor, "b+", f => { sample = f.InputBox.Text; f.RegExPattern = "changed"; }, DialogResult.Cancel);
            Assert.Equal("b+", result);
            Assert.Equal("ab 12 c 345", sample);
        }

        [Fact]
        public void ConfigurationEditor_RoundTripsEditedConfiguration()
        {
            var editor = (UITypeEditor)TypeDescriptor.GetEditor(typeof(GrokRegExConfiguration), typeof(UITypeEditor));
            Assert.IsType<PropertyGridEditor_RegularExpressionConfigurationBuilder>(editor);
            // The non-default IgnoreCase, RightToLeft and UseGrokAliases values show which
            // settings survive the round trip.
            var cfg = new GrokRegExConfiguration { RegExPattern = "x", IgnoreCase = false, RightToLeft = true, UseGrokAliases = false };

            var result = (GrokRegExConfiguration)EditValue(editor, cfg, f =>
            {
                Assert.True(f.EnableRegExOptions);
                Assert.Equal("x", f.RegExPattern);
                f.RegExPattern = "y+";
                AllControls(f).OfType<CheckBox>().Single(c => c.Text == "Ignore case").Checked = true;
                AllControls(f).OfType<CheckBox>().Single(c => c.Text == "Multiline").Checked = false;
            }, DialogResult.OK);

            // The pattern and the two check boxes changed in the dialog come back changed; every
            // other setting comes back as given.
            Assert.Equal("y+", result.RegExPattern);
            Assert.True(result.IgnoreCase);
            Assert.False(result.Multiline);
            Assert.True(result.RightToLeft);
            Assert.False(result.UseGrokAliases);
            Assert.Equal(cfg.ExplicitCapture, result.ExplicitCapture);
            Assert.Equal(cfg.Singleline, result.Singleline);
            Assert.Equal(cfg.ECMAScript, result.ECMAScript);
        }

        [Fact]
        public void LiveMatching_ListsMatchesAndGroups_ResolvesGrokAliases_ShowsErrors()
        {
            GrokAliasesCollection.Current = new GrokAliasesCollection { GrokAliases = { new GrokAlias { Name = "NUMX", RegexPattern = @"\d+", IsGrokAlias = true } } };
            try
            {
                using (var f = new frmRegexBuilder())
                {
                    // NUMX is taken from the collection set above, so %{NUMX:n} becomes a group
                    // named n.
                    f.SetGrokConfiguration(new GrokRegExConfiguration { RegExPattern = "%{NUMX:n}" });
                    f.InputBox.Text = "a 12 b 345";
                    var rows = MatchRows(f);
                    // Columns are match number, group name, index, length and value. Match 1 is
                    // "12" at index 2, length 2, followed by its group n. Match 2 is "345" at
                    // index 7, length 3.
                    Assert.Equal(new[] { "1||2|2|12", "|n|2|2|12", "2||7|3|345", "|n|7|3|345" }, rows.Select(r => string.Join("|", r)));

                    f.InputBox.Text = "A1a";
                    f.RegExPattern = "a";
                    // Both "A" and "a" match, so case is ignored at this point; unchecking the box
                    // leaves only "a".
                    Assert.Equal(2, MatchRows(f).Count);
                    AllControls(f).OfType<CheckBox>().Single(c => c.Text == "Ignore case").Checked = false;
                    Assert.Single(MatchRows(f));

                    // An unbalanced "(" does not parse. The list empties and a red label shows the
                    // error.
                    f.RegExPattern = "(";
                    Assert.Empty(MatchRows(f));
                    Assert.Contains(AllControls(f).OfType<Label>(), l => l.Text.Length > 0 && l.ForeColor == System.Drawing.Color.Red);
                }
            }
            finally
            {
                GrokAliasesCollection.Reset();
            }
        }
    }
}
