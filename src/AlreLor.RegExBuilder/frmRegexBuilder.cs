/*
 * Shows a modal dialog for editing a regular expression and its options, matching it live against
 * a sample text. A caller loads a GrokRegExConfiguration with SetGrokConfiguration, which fills
 * the pattern box and option check boxes while m_Loading holds back the change handlers, then
 * refreshes once. GetGrokConfiguration reads the controls back into a new configuration. Each edit
 * of the pattern, the sample text or any option runs UpdateMatches, which builds the regex from
 * that configuration and refills the match list or shows the error. OK and Cancel set the
 * DialogResult that ShowDialog returns.
 */
using System;
using System.Drawing;
using System.Text.RegularExpressions;
using System.Windows.Forms;
using AlreLor.TextUtils;

namespace AlreLor.WinForms.RegExBuilder
{
    /// <summary>
    /// Modal builder for a regular expression pattern or a GrokRegExConfiguration: the pattern, its options,
    /// a sample text and the matches (with their groups) of the pattern in the sample text, updated as you type.
    /// </summary>
    public class frmRegexBuilder : Form
    {
        private readonly TextBox txtPattern = new TextBox();
        private readonly GroupBox grpOptions = new GroupBox();
        private readonly CheckBox chkIgnoreCase = new CheckBox();
        private readonly CheckBox chkIgnorePatternWhitespace = new CheckBox();
        private readonly CheckBox chkExplicitCapture = new CheckBox();
        private readonly CheckBox chkMultiline = new CheckBox();
        private readonly CheckBox chkSingleline = new CheckBox();
        private readonly CheckBox chkCultureInvariant = new CheckBox();
        private readonly CheckBox chkRightToLeft = new CheckBox();
        private readonly CheckBox chkECMAScript = new CheckBox();
        private readonly CheckBox chkUseGrokAliases = new CheckBox();
        private readonly TextBox txtInput = new TextBox();
        private readonly ListView lvMatches = new ListView();
        private readonly Label lblStatus = new Label();
        private readonly Button btnOK = new Button();
        private readonly Button btnCancel = new Button();

        /// <summary>
        /// True while SetGrokConfiguration writes the controls. Each write can raise TextChanged or
        /// CheckedChanged, and without the flag UpdateMatches would run up to ten times against
        /// half-loaded options.
        /// </summary>
        private bool m_Loading = false;

        public frmRegexBuilder()
        {
            this.Text = "Regular Expression Builder";
            this.ClientSize = new Size(820, 620);
            this.MinimumSize = new Size(500, 400);
            this.StartPosition = FormStartPosition.CenterParent;
            this.ShowInTaskbar = false;
            this.MinimizeBox = false;

            var monospace = new Font(FontFamily.GenericMonospace, 10f);

            txtPattern.Multiline = true;
            txtPattern.AcceptsReturn = true;
            txtPattern.ScrollBars = ScrollBars.Vertical;
            txtPattern.Font = monospace;
            txtPattern.Dock = DockStyle.Fill;

            var flpOptions = new FlowLayoutPanel { Dock = DockStyle.Fill, WrapContents = true };
            AddOption(flpOptions, chkIgnoreCase, "Ignore case");
            AddOption(flpOptions, chkIgnorePatternWhitespace, "Ignore pattern whitespace");
            AddOption(flpOptions, chkExplicitCapture, "Explicit capture");
            AddOption(flpOptions, chkMultiline, "Multiline");
            AddOption(flpOptions, chkSingleline, "Singleline");
            AddOption(flpOptions, chkCultureInvariant, "Culture invariant");
            AddOption(flpOptions, chkRightToLeft, "Right to left");
            AddOption(flpOptions, chkECMAScript, "ECMAScript");
            AddOption(flpOptions, chkUseGrokAliases, "Use GROK aliases (%{ALIAS:name})");
            grpOptions.Text = "Regular expression options";
            grpOptions.Dock = DockStyle.Fill;
            grpOptions.Controls.Add(flpOptions);

            txtInput.Multiline = true;
            txtInput.AcceptsReturn = true;
            txtInput.AcceptsTab = true;
            txtInput.WordWrap = false;
            txtInput.ScrollBars = ScrollBars.Both;
            txtInput.Font = monospace;
            txtInput.Dock = DockStyle.Fill;

            lvMatches.View = View.Details;
            lvMatches.FullRowSelect = true;
            lvMatches.GridLines = true;
            lvMatches.HideSelection = false;
            lvMatches.Dock = DockStyle.Fill;
            // The five columns line up with the five strings of each item built in UpdateMatches:
            // match number, group name, index, length and value.
            lvMatches.Columns.Add("Match", 70);
            lvMatches.Columns.Add("Group", 140);
            lvMatches.Columns.Add("Index", 60);
            lvMatches.Columns.Add("Length", 60);
            lvMatches.Columns.Add("Value", 460);

            var split = new SplitContainer { Dock = DockStyle.Fill, Orientation = Orientation.Horizontal };
            split.Panel1.Controls.Add(txtInput);
            // Each Top label is added after its Fill control. Docking is laid out from the last
            // control added, so the label takes the top strip first and the fill control gets the
            // space left; in the other order the fill control would cover the label.
            split.Panel1.Controls.Add(new Label { Text = "Sample text:", Dock = DockStyle.Top, AutoSize = true });
            split.Panel2.Controls.Add(lvMatches);
            split.Panel2.Controls.Add(new Label { Text = "Matches and groups:", Dock = DockStyle.Top, AutoSize = true });

            lblStatus.Dock = DockStyle.Fill;
            lblStatus.AutoSize = true;

            btnOK.Text = "OK";
            btnOK.DialogResult = DialogResult.OK;
            btnCancel.Text = "Cancel";
            btnCancel.DialogResult = DialogResult.Cancel;
            // With right-to-left flow, the first control added (Cancel) sits at the right edge,
            // and OK sits to its left.
            var flpButtons = new FlowLayoutPanel { Dock = DockStyle.Fill, AutoSize = true, FlowDirection = FlowDirection.RightToLeft };
            flpButtons.Controls.Add(btnCancel);
            flpButtons.Controls.Add(btnOK);

            var layout = new TableLayoutPanel { Dock = DockStyle.Fill, ColumnCount = 1, Padding = new Padding(6) };
            // Rows from top to bottom: caption (auto), pattern 90 px, options 84 px, the
            // sample/matches split taking all height left, then status and buttons (auto). The
            // Controls.Add calls below fill one row each in that order.
            layout.RowStyles.Add(new RowStyle(SizeType.AutoSize));
            layout.RowStyles.Add(new RowStyle(SizeType.Absolute, 90));
            layout.RowStyles.Add(new RowStyle(SizeType.Absolute, 84));
            layout.RowStyles.Add(new RowStyle(SizeType.Percent, 100));
            layout.RowStyles.Add(new RowStyle(SizeType.AutoSize));
            layout.RowStyles.Add(new RowStyle(SizeType.AutoSize));
            layout.Controls.Add(new Label { Text = "Regular expression pattern:", AutoSize = true }, 0, 0);
            layout.Controls.Add(txtPattern, 0, 1);
            layout.Controls.Add(grpOptions, 0, 2);
            layout.Controls.Add(split, 0, 3);
            layout.Controls.Add(lblStatus, 0, 4);
            layout.Controls.Add(flpButtons, 0, 5);
            this.Controls.Add(layout);

            // Enter and Esc close the dialog through these buttons. Enter typed in the pattern or
            // sample box inserts a line instead, because both boxes accept returns.
            this.AcceptButton = btnOK;
            this.CancelButton = btnCancel;

            // This runs before the TextChanged handlers below are hooked. The check box handlers
            // from AddOption are already hooked, but m_Loading holds them back and UpdateMatches
            // runs once at the end of the load.
            SetGrokConfiguration(new GrokRegExConfiguration());

            txtPattern.TextChanged += (s, e) => UpdateMatches();
            txtInput.TextChanged += (s, e) => UpdateMatches();
        }

        private void AddOption(FlowLayoutPanel panel, CheckBox chk, string text)
        {
            chk.Text = text;
            chk.AutoSize = true;
            chk.CheckedChanged += (s, e) => UpdateMatches();
            panel.Controls.Add(chk);
        }

        /// <summary>When false (a plain pattern is edited) the options can't be changed; matching uses the ones shown.</summary>
        public bool EnableRegExOptions
        {
            // Disabling the group box greys out all nine check boxes, Use GROK aliases among them.
            get { return grpOptions.Enabled; }
            set { grpOptions.Enabled = value; }
        }

        public string RegExPattern
        {
            get { return txtPattern.Text; }
            // Null becomes an empty string, so the getter never returns null and the Length test
            // in UpdateMatches holds. Setting the text raises TextChanged and so a refresh.
            set { txtPattern.Text = value ?? ""; }
        }

        /// <summary>The sample text the pattern is matched against.</summary>
        public TextBox InputBox
        {
            get { return txtInput; }
        }

        public void SetGrokConfiguration(GrokRegExConfiguration cfg)
        {
            if (cfg == null)
                cfg = new GrokRegExConfiguration();
            m_Loading = true;
            try
            {
                RegExPattern = cfg.RegExPattern;
                chkIgnoreCase.Checked = cfg.IgnoreCase;
                chkIgnorePatternWhitespace.Checked = cfg.IgnorePatternWhitespace;
                chkExplicitCapture.Checked = cfg.ExplicitCapture;
                chkMultiline.Checked = cfg.Multiline;
                chkSingleline.Checked = cfg.Singleline;
                chkCultureInvariant.Checked = cfg.CultureInvariant;
                chkRightToLeft.Checked = cfg.RightToLeft;
                chkECMAScript.Checked = cfg.ECMAScript;
                chkUseGrokAliases.Checked = cfg.UseGrokAliases;
            }
            finally
            {
                // The finally clears the flag even when a setter throws, so later edits still
                // refresh the list.
                m_Loading = false;
            }
            UpdateMatches();
        }

        public GrokRegExConfiguration GetGrokConfiguration()
        {
            // A new object is built from the current controls on each call. UpdateMatches builds
            // its regex from it, so the matches follow what is shown.
            return new GrokRegExConfiguration
            {
                RegExPattern = RegExPattern,
                IgnoreCase = chkIgnoreCase.Checked,
                IgnorePatternWhitespace = chkIgnorePatternWhitespace.Checked,
                ExplicitCapture = chkExplicitCapture.Checked,
                Multiline = chkMultiline.Checked,
                Singleline = chkSingleline.Checked,
                CultureInvariant = chkCultureInvariant.Checked,
                RightToLeft = chkRightToLeft.Checked,
                ECMAScript = chkECMAScript.Checked,
                UseGrokAliases = chkUseGrokAliases.Checked
            };
        }

        /// <summary>Lists each match of the pattern in the sample text, followed by its groups.</summary>
        private void UpdateMatches()
        {
            if (m_Loading)
                return;
            // BeginUpdate holds back repainting while items are added. The EndUpdate in the
            // finally pairs with it on every way out, including the early return for an empty
            // pattern and an exception.
            lvMatches.BeginUpdate();
            try
            {
                lvMatches.Items.Clear();
                lblStatus.ForeColor = SystemColors.ControlText;
                // An empty pattern is not run: in .NET it would match the empty string at every
                // position, giving n + 1 matches for a text of n characters.
                if (RegExPattern.Length == 0)
                {
                    lblStatus.Text = "Enter a regular expression pattern.";
                    return;
                }

                // Any exception while building or running the regex is caught below. Rows added
                // before it stay in the list.
                Regex regex = GetGrokConfiguration().MakeRegex(false);
                // The names hold "0" for the whole match, numbers for unnamed groups and the names
                // of named groups.
                string[] groupNames = regex.GetGroupNames();
                int count = 0;
                // With Right to left set, matches come from the end of the text backwards, so
                // match 1 is the last one in the text.
                foreach (Match m in regex.Matches(txtInput.Text))
                {
                    count++;
                    lvMatches.Items.Add(new ListViewItem(new[] { count.ToString(), "", m.Index.ToString(), m.Length.ToString(), m.Value }));
                    foreach (string name in groupNames)
                    {
                        // Group 0 is the whole match, which is already shown on the match row with
                        // an empty group column.
                        if (name == "0")
                            continue;
                        Group g = m.Groups[name];
                        // A group that took no part shows a blank index and length and an empty
                        // value. For example, (a)|(b) on "b" leaves group 1 blank and shows group
                        // 2 at index 0 with length 1.
                        lvMatches.Items.Add(new ListViewItem(new[] { "", name, g.Success ? g.Index.ToString() : "", g.Success ? g.Length.ToString() : "", g.Value }));
                    }
                }
                lblStatus.Text = count + " match(es).";
            }
            catch (Exception ex)
            {
                // A failure shows the exception message in red in place of the match count.
                lblStatus.ForeColor = Color.Red;
                lblStatus.Text = ex.Message;
            }
            finally
            {
                lvMatches.EndUpdate();
            }
        }
    }
}
