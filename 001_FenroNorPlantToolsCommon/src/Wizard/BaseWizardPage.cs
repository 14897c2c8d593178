/*
 * Supplies a user control that implements IWizardPage with permissive defaults, so a concrete page
 * overrides only what it needs. Unless overridden, a page counts as completed, allows leaving,
 * shows no name, title, description or number, and hands itself out as the control to host.
 * Subclasses call the protected raise methods after changing their completion or numbering, so
 * that listeners subscribed through the interface events can refresh.
 */
using System;
using System.ComponentModel;
using System.Windows.Forms;

namespace FenroNor.PlantToolsCommon.Wizard
{
    public class BaseWizardPage : UserControl, IWizardPage
    {
        public BaseWizardPage()
        {
            InitializeComponent();
        }
        #region IWizardPage

        public virtual bool IsCompleted
        {
            get
            {
                // Returning true lets a host enable Next at once on pages with no required input.
                return true;
            }
        }

        public virtual string PageDescription
        {
            get 
            {
                return null;
            }
        }

        public virtual string PageName
        {
            get 
            { 
                return null; 
            }
        }

        public virtual string PageNumber
        {
            get 
            { 
                return null; 
            }
        }

        public virtual string PageTitle
        {
            get 
            {
                return null; 
            }
        }

        public Control Control
        {
            // The page itself is the control a host places into its layout.
            get 
            { 
                return this; 
            }
        }

        public virtual void OnEnterWizardPage()
        {

        }

        /// <summary>
        /// Returning false tells the host to stay on this page.
        /// </summary>
        public virtual bool OnLeaveWizardPage()
        {
            return true;
        }

        public event EventHandler CompletedStatusChanged;
        public event EventHandler PageNumberChanged;
        #endregion

        protected void RaiseCompletedStatusChangedEvent()
        {
            // The null check skips the call when nobody has subscribed.
            if (CompletedStatusChanged != null)
            {
                CompletedStatusChanged(this, EventArgs.Empty);
            }
        }

        protected void RaisePageNumberChangedEvent()
        {
            if (PageNumberChanged != null)
            {
                PageNumberChanged(this, EventArgs.Empty);
            }
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        /// <summary> 
        /// Required designer variable.
        /// </summary>
        private IContainer components;

        /// <summary> 
        /// Required method for Designer support - do not modify 
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            components = new Container();
            this.AutoScaleMode = AutoScaleMode.Font;
        }
        #endregion
    }
}
