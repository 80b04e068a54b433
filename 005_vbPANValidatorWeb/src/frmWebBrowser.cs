/*
 * Loads the e-filing registration page in an embedded browser, fills its form with a PAN, submits
 * it and reads the response page to decide Valid or Invalid. PanValidation drives navigation
 * through WebPageLoad and waits by pumping the message loop until the DocumentCompleted handler
 * sets DocComplete, so calls must run on the form's UI thread. IsPanVaild wraps it, turning the
 * numeric code or any exception into a string. Progress is kept in instance fields, so calls on
 * one form share that state.
 */
using System;
using System.Windows.Forms;
using System.Data.SqlClient;
using System.Data.OleDb;
using mshtml;

namespace vbPANValidatorWeb
{
    public partial class frmWebBrowser : Form
    {
        /// <summary>
        /// Index set on every single-choice dropdown; 0 selects its first option.
        /// </summary>
        int RegistrationType = 0;
        public HTMLDocument pIEdoc;
        int pFld = 0;
        int pFrm = 0;
        /// <summary>
        /// Set by the DocumentCompleted handler and cleared before each navigation or submit; the
        /// wait loops poll it.
        /// </summary>
        public bool DocComplete;
        bool isValid = false;
        int intPANStatus = 0;
        private static OleDbConnection conRead;
        private static OleDbConnection conInsert;
        private static string isCheckInternetConnection;
        private WebBrowser webBrowser1;
        private System.ComponentModel.IContainer components = null;

        public frmWebBrowser()
        {
            InitializeComponent();
        }

        private void webBrowser1_DocumentCompleted(object sender, WebBrowserDocumentCompletedEventArgs e)
        {
             webBrowser1.ScriptErrorsSuppressed = true;
             DocComplete = true;
        }

        public void WebPageLoad()
        {
            // The base address comes from the EFilingPortal app setting, falling back to the
            // built-in host when that setting is absent.
            webBrowser1.Navigate(new Uri((System.Configuration.ConfigurationManager.AppSettings["EFilingPortal"] ?? "https://www1.incometaxindiaefiling.gov.in") + "/e-FilingGS/Registration/RegistrationHome.html?lang=eng"));
            webBrowser1.ScriptErrorsSuppressed = true;
        }

        /// <summary>
        /// Checks one PAN on the e-filing registration page: 1 when the portal finds it valid, 0
        /// when not, 2 when the "Y" flag asks for the internet check and that check fails.
        /// </summary>
        public int PanValidation(string panNumber, string isCheckInternetConnection)
        {
            if (isCheckInternetConnection == "Y" && !CheckForInternetConnection())
                return 2;
            // Cleared before navigating so the loop waits for this load and not an earlier
            // completion.
            DocComplete = false;
            WebPageLoad();
            // DoEvents keeps window messages flowing so the browser can load and raise
            // DocumentCompleted; without it this loop would never end.
            while (!DocComplete)
                Application.DoEvents();
            pIEdoc = (HTMLDocument)webBrowser1.Document.DomDocument;
            dynamic forms = pIEdoc.forms;
            for (pFrm = 0; pFrm < forms.length; pFrm++)
            {
                dynamic frm = forms[pFrm];
                for (pFld = 0; pFld < frm.length; pFld++)
                {
                    dynamic fld = frm[pFld];
                    // Fields are filled in form order until the first submit button, whose click
                    // ends the scan.
                    if (fld.type == "select-one")
                        fld.selectedIndex = RegistrationType;
                    else if (fld.type == "text")
                        fld.value = panNumber;
                    else if (fld.type == "submit")
                    {
                        DocComplete = false;
                        fld.click();
                        while (!DocComplete)
                            Application.DoEvents();
                        // Searches the whole HTML of the resulting page for this exact text; any
                        // other response gives 0.
                        return pIEdoc.documentElement.outerHTML.Contains("PAN Status: Valid") ? 1 : 0;
                    }
                }
            }
            // Reached only when no form holds a submit button.
            return 0;
        }

        public string IsPanVaild(string panNumber, string isCheckInternetConnection)
        {
            try
            {
                intPANStatus = PanValidation(panNumber, isCheckInternetConnection);
                if (intPANStatus == 1)
                {
                    isValid = true;
                }
                else if (intPANStatus == 0)
                {
                    isValid = false;
                }
                else if (intPANStatus == 2)
                {
                    isValid = false;
                }
            }
            catch (Exception)
            {
                // Any exception from navigation or DOM access gives Invalid instead of
                // propagating.
                isValid = false;
            }

            // Code 2, the failed connection check, also ends as "Invalid", so callers cannot tell
            // it from a rejected PAN.
            string result = "";
            if (isValid)
            {
                result = "Valid";
            }
            else
            {
                result = "Invalid";
            }
            return result;
        }
    }
}
