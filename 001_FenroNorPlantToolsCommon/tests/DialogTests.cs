/*
 * Drives the library's modal dialogs from xUnit by arming OnDialog before each blocking Show call.
 * The polling timer then fires inside that dialog's modal loop on the same thread, finds the
 * newest visible modal form, reads or sets its controls and clicks a button to end the loop.
 * Locals captured by the action carry what the dialog showed back to the asserts, which run once
 * the Show call returns. AllControls reaches controls at any depth, and TwoPageWizard feeds
 * WizardForm a fixed two-page flow.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using FenroNor.PlantToolsCommon.Sort;
using FenroNor.PlantToolsCommon.Wizard;
using Xunit;
using static FenroNor.PlantToolsCommon.Tests.DialogTestHelper;

namespace FenroNor.PlantToolsCommon.Tests
{
    public class DialogTests
    {
        [Fact]
        public void TaskBoxReturnsClickedTaskButtonAndCancelReturnsMinusOne()
        {
            // OnDialog has to be armed before the call, because ShowTaskBox does not return until
            // the dialog closes; clicking TaskBtn1 is expected to come back as 1.
            OnDialog(f => Click(f, "TaskBtn1"));
            Assert.Equal(1, GenericDialog.ShowTaskBox("Main", "Content", "First|Second|Third", true));

            // Cancel makes the call return -1. TaskButtonResult still reads 1 afterwards, the same
            // value as the int argument passed to this overload.
            OnDialog(f => Click(f, "CancelBtn"));
            Assert.Equal(-1, GenericDialog.ShowTaskBox("Main", "Content", "First|Second", 1, true));
            Assert.Equal(1, GenericDialog.TaskButtonResult);
        }

        [Fact]
        public void RadioBoxReturnsCheckedRadioOnOk()
        {
            OnDialog(f =>
            {
                // AllControls searches every nesting level, so the radio is found wherever the
                // dialog places it. "C" is the third item in "A|B|C", and the expected result 2
                // shows the returned index is zero-based.
                RadioButton third = AllControls(f).OfType<RadioButton>().Single(r => r.Text == "C");
                third.Checked = true;
                Click(f, "OKBtn");
            });
            Assert.Equal(2, GenericDialog.ShowRadioBox("Pick", "One of", "A|B|C", 0));
        }

        [Fact]
        public void ShowErrorSplitsDetailsAndReportsVerificationFlag()
        {
            // Both captures start opposite to their expected values, so the asserts fail if the
            // action never runs.
            string shownContent = null;
            bool detailsShown = false;
            OnDialog(f =>
            {
                // Every label text is joined in control order. The expected "Main/Save failed"
                // shows that only the part of the content before the pipe is shown as a label.
                shownContent = string.Join("/", AllControls(f).OfType<Label>().Select(l => l.Text));
                Click(f, "DetailsBtn");
                // The part after the pipe, "File is read-only", is expected in a text box that is
                // visible only after DetailsBtn is clicked.
                detailsShown = AllControls(f).OfType<TextBox>().Any(t => t.Visible && t.Text == "File is read-only");
                // Single() fails the test unless the dialog has exactly one check box. Ticking it
                // is what the asserts expect to see as DoNotShowAgainFlag in the returned result.
                AllControls(f).OfType<CheckBox>().Single().Checked = true;
                Click(f, "OKBtn");
            });
            DoNotShowAgainFlagDialogResult result = GenericDialog.ShowError("Main", "Save failed|File is read-only", true);

            Assert.Equal(DialogResult.OK, result.DlgResult);
            Assert.True(result.DoNotShowAgainFlag);
            Assert.Equal("Main/Save failed", shownContent);
            Assert.True(detailsShown);
        }

        [Fact]
        public void UserMessageShowErrorShowsExceptionTrace()
        {
            string details = null;
            OnDialog(f =>
            {
                // The dialog is expected to hold the whole exception trace in its only text box,
                // with message lines for both the outer and the inner exception.
                details = AllControls(f).OfType<TextBox>().Single().Text;
                Click(f, "OKBtn");
            });
            UserMessage.ShowError("Title", new InvalidOperationException("outer", new ArgumentException("inner")));

            Assert.Contains("Message: outer", details);
            Assert.Contains("Inner exception:", details);
            Assert.Contains("Message: inner", details);
        }

        [Fact]
        public void UserMessageQuestionsReturnTheClickedButtonAndFlag()
        {
            OnDialog(f => Click(f, "NoBtn"));
            Assert.Equal(DialogResult.No, UserMessage.ShowYNQuestion("Title", "Question?"));

            // With No as default, Enter answers No.
            OnDialog(f => ((IButtonControl)f.AcceptButton).PerformClick());
            // This overload takes a null first argument and a trailing true, the combination the
            // Enter check above relies on for No being the accept button.
            Assert.Equal(DialogResult.No, UserMessage.ShowYNQuestion(null, "Title", "Delete?", true));

            // The local starts false, so the assert below can only pass if the out parameter was
            // set by the call.
            bool doNotShowAgainFlag = false;
            OnDialog(f =>
            {
                AllControls(f).OfType<CheckBox>().Single().Checked = true;
                Click(f, "CancelBtn");
            });
            // The flag comes back through the out parameter even though Cancel, not OK, closed the
            // dialog.
            Assert.Equal(DialogResult.Cancel, UserMessage.ShowOkCancelInfo(null, "Title", "Go on?", out doNotShowAgainFlag));
            Assert.True(doNotShowAgainFlag);
        }

        [Fact]
        public void SignInReturnsEnteredCredentialsOnlyOnOk()
        {
            string user = "old", password = "oldpwd";
            OnDialog(f =>
            {
                // AllControls yields controls in pre-order, so the first text box is taken as the
                // user name and the last as the password.
                AllControls(f).OfType<TextBox>().First().Text = "alice";
                AllControls(f).OfType<TextBox>().Last().Text = "secret";
                Click(f, "OKBtn");
            });
            // On OK, Do returns true and writes the typed values back through the ref parameters.
            Assert.True(new SignIn().Do("Project 1", ref user, ref password));
            Assert.Equal("alice", user);
            Assert.Equal("secret", password);

            // Cancel makes Do return false and leaves the ref variables at the values from the
            // first call.
            OnDialog(f => Click(f, "CancelBtn"));
            Assert.False(new SignIn().Do("Project 1", ref user, ref password));
            Assert.Equal("alice", user);
        }

        [Fact]
        public void AboutBoxHidesEmptyLicenceFields()
        {
            // Both flags start opposite to the expected outcome, so the asserts only pass when the
            // action really read the labels.
            bool serialVisible = false, expirationVisible = true;
            OnDialog(f =>
            {
                serialVisible = Find<Control>(f, "m_serialNumberLbl").Visible;
                expirationVisible = Find<Label>(f, "m_expirationDateLbl").Visible;
                Click(f, "m_OkBtn");
            });
            using (AboutBox box = new AboutBox("About", "Plant Tools", "1.0", "SN-123", "Description"))
            {
                // ShowDialog blocks here while the armed timer reads both labels and clicks
                // m_OkBtn to close the box.
                box.ShowDialog();
            }
            Assert.True(serialVisible);
            Assert.False(expirationVisible);
        }

        [Fact]
        public void FindReplaceFormRaisesEventsWithEnteredOptions()
        {
            // The form is shown modeless with Show, so no timer is needed: PerformClick raises the
            // events at once, and each handler copies FindInfo from the sender.
            using (FindReplaceForm form = new FindReplaceForm())
            {
                FindReplaceInfo found = null, replaced = null;
                form.FindNextEvent += (s, e) => found = ((FindReplaceForm)s).FindInfo;
                form.ReplaceAllEvent += (s, e) => replaced = ((FindReplaceForm)s).FindInfo;
                form.Show();

                Find<TextBox>(form, "m_findTextBox").Text = "pump";
                Find<CheckBox>(form, "m_matchCaseCheckBox").Checked = true;
                Click(form, "m_findNextBtn");
                Assert.Equal("pump", found.FindString);
                // SearchAllFields is expected alongside MatchCase even though only the match-case
                // box was ticked.
                Assert.Equal((int)(FindOption.MatchCase | FindOption.SearchAllFields), found.Options);

                // After the switch to the replace tab, the find text typed earlier is still
                // expected in the ReplaceAll result.
                form.SelectReplaceTab();
                Find<TextBox>(form, "m_replaceWithTextBox").Text = "valve";
                Click(form, "m_replaceAllBtn");
                Assert.Equal("pump", replaced.FindString);
                Assert.Equal("valve", replaced.ReplaceString);
            }
        }

        [Fact]
        public void SortColumnsFormAcceptsCompleteLevelsOnly()
        {
            SortInfo sortInfo = new SortInfo(new Dictionary<string, string> { { "Tag", "Tag" }, { "Size", "Size" } });
            string error = null;
            bool stayedOpen = false;
            DialogResult result = DialogResult.None;
            OnDialog(f =>
            {
                // No level yet: the form shows an error and stays open.
                OnDialog(message =>
                {
                    error = AllControls(message).OfType<Label>().Last().Text;
                    Click(message, "OKBtn");
                });
                // The inner OnDialog is armed before the click because the click opens a modal
                // message box and does not return until it closes. The inner timer picks that box
                // as the newest modal form, records its last label and presses OK, and stayedOpen
                // then checks that the sort form is still visible.
                Click(f, "m_okBtn");
                stayedOpen = f.Visible;

                // Each add click grows sortInfo.SortLevels, so the two new levels are then edited
                // directly on the shared SortInfo passed to the form.
                Click(f, "m_addLevelBtn");
                Click(f, "m_addLevelBtn");
                sortInfo.SortLevels[0].Column = "Size";
                sortInfo.SortLevels[1].Column = "Tag";
                sortInfo.SortLevels[1].SortOrder = SortOrderType.Descending;
                // Moving up is expected to lift the second level (Tag, descending) above Size,
                // which gives "[Tag] DESC,[Size]" below.
                Click(f, "m_upBtn");
                Click(f, "m_okBtn");
            });
            using (SortColumnsForm form = new SortColumnsForm(sortInfo))
            {
                result = form.ShowDialog();
            }
            Assert.Equal(Resources.PlantToolsCommon.Msg_NoSortLevel, error);
            Assert.True(stayedOpen);
            Assert.Equal(DialogResult.OK, result);
            Assert.Equal("[Tag] DESC,[Size]", FilterUtils.CreateSortString(sortInfo.SortLevels));
        }

        [Fact]
        public void WizardWalksPagesAndFinishesWithOk()
        {
            using (TwoPageWizard wizard = new TwoPageWizard())
            {
                List<string> titles = new List<string>();
                OnDialog(f =>
                {
                    // The first page has no Title, and the test expects the form caption to show
                    // the wizard name "Wizard" instead.
                    titles.Add(f.Text);
                    Click(f, "m_nextBtn");
                    titles.Add(f.Text + "/" + Find<Button>(f, "m_nextBtn").Text);
                    // On the last page the next button reads the Finish text, and pressing it is
                    // expected to close the form with OK.
                    Click(f, "m_nextBtn");
                });
                using (WizardForm form = new WizardForm(wizard))
                {
                    Assert.Equal(DialogResult.OK, form.ShowDialog());
                }
                Assert.Equal(new[] { "Wizard", "Page 2/" + Resources.PlantToolsCommon.Wizard_Finish }, titles);
                // Entered counts OnEnterWizardPage calls, so 2 means each of the two pages was
                // entered exactly once.
                Assert.Equal(2, wizard.Entered);
            }
        }

        /// <summary>
        /// A minimal page that reports its Title and counts each entry on its owning wizard.
        /// </summary>
        class Page : BaseWizardPage
        {
            public string Title;
            public TwoPageWizard Wizard;
            public override string PageTitle { get { return Title; } }
            public override void OnEnterWizardPage() { Wizard.Entered++; }
        }

        /// <summary>
        /// GetNextPage returns null after the second page and GetPreviousPage returns null before
        /// the first, so the flow is fixed at two pages.
        /// </summary>
        class TwoPageWizard : IWizard
        {
            public int Entered;
            readonly Page m_first, m_second;
            public TwoPageWizard()
            {
                m_first = new Page { Wizard = this };
                m_second = new Page { Wizard = this, Title = "Page 2" };
            }
            public IWizardPage GetStartupPage() { return m_first; }
            public IWizardPage GetNextPage(IWizardPage currentPage) { return currentPage == m_first ? m_second : null; }
            public IWizardPage GetPreviousPage(IWizardPage currentPage) { return currentPage == m_second ? m_first : null; }
            public event EventHandler PageCompletedStatusChanged;
            public string WizardName { get { return "Wizard"; } }
            public void Dispose() { m_first.Dispose(); m_second.Dispose(); }
        }

        /// <summary>
        /// Depth-first pre-order: each control comes before its own children. The First/Last picks
        /// and the label join in the tests rely on this order.
        /// </summary>
        static IEnumerable<Control> AllControls(Control parent)
        {
            foreach (Control c in parent.Controls)
            {
                yield return c;
                foreach (Control child in AllControls(c))
                    yield return child;
            }
        }
    }
}
