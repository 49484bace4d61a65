/*
 * Exposes localized strings for a set of forms, plus a numbered series of message strings, from
 * one embedded resource table, through static read-only properties. Each string property calls the
 * shared ResourceManager property with its own key and the shared culture override, so every
 * lookup takes the same path. The manager is built on first use and then reused for the life of
 * the process. The Culture setter changes the culture for every later lookup by any caller,
 * because both fields are static. No call order is required: reading any property first creates
 * the manager as a side effect.
 */
namespace UFIDA.SecondDevelop.Controls
{
    using System.CodeDom.Compiler;
    using System.ComponentModel;
    using System.Diagnostics;

    /// <summary>
    /// The attribute names a resource-builder tool as the source of this class, so edits made here
    /// are likely lost if that tool regenerates the file from the resource table. The debugger
    /// attribute makes the debugger step over these accessors instead of stopping inside them.
    /// </summary>
    [DebuggerNonUserCode, GeneratedCode("System.Resources.Tools.StronglyTypedResourceBuilder", "2.0.0.0")]
    internal class UFIDA_SecondDevelop_Controls
    {
        /// <summary>
        /// Culture override shared by every string property. It stays null until Culture is set,
        /// and a null culture makes ResourceManager.GetString use the calling thread's current UI
        /// culture. It is read on every lookup and never cached, so a change applies from the next
        /// property read onward.
        /// </summary>
        private static System.Globalization.CultureInfo resourceCulture;
        /// <summary>
        /// Holds the single ResourceManager once the ResourceManager property has built it. It is
        /// null until that first read and is not reset afterwards.
        /// </summary>
        private static System.Resources.ResourceManager resourceMan;

        /// <summary>
        /// The constructor sets no state, because all data lives in static fields. Being internal,
        /// it allows instances only inside this assembly, but callers only need the static members.
        /// </summary>
        internal UFIDA_SecondDevelop_Controls()
        {
        }

        /// <summary>
        /// Advanced browsable state hides this property from default code-completion lists in
        /// editors that honour the attribute. It has no effect at run time.
        /// </summary>
        [EditorBrowsable(EditorBrowsableState.Advanced)]
        internal static System.Globalization.CultureInfo Culture
        {
            // Returns the stored override unchanged, so null means the thread's UI culture is in
            // effect rather than a fixed culture.
            get
            {
                return resourceCulture;
            }
            // Assigning a culture forces every later lookup in the process onto it, whatever
            // thread's UI culture is current. Assigning null restores per-thread behaviour. No
            // lock guards the field, so a thread reading strings while another sets the value may
            // see either culture.
            set
            {
                resourceCulture = value;
            }
        }

        /// <summary>
        /// Each property returns the entry whose key is the string literal that matches the
        /// property name. A renamed property therefore still reads the old key unless the literal
        /// and the resource-table entry change with it. A key absent from the table makes the
        /// getter return null instead of throwing. Each read performs a new lookup with no caching
        /// in this class, so a Culture change applies at once.
        /// </summary>
        internal static string RES_STR_CONTROL_FormReimbursement_btnCancel_Text
        {
            get
            {
                // GetString searches the requested culture, then its parent cultures, then the
                // neutral resources in the main assembly. For example, with the culture set to a
                // regional variant and no entry for that variant, the language-only culture is
                // tried next, then the neutral table. A MissingManifestResourceException is thrown
                // only when no resource set can be found at all, not for a single missing key.
                return ResourceManager.GetString("RES_STR_CONTROL_FormReimbursement_btnCancel_Text", resourceCulture);
            }
        }

        internal static string RES_STR_CONTROL_FormReimbursement_btnOK_Text
        {
            get
            {
                return ResourceManager.GetString("RES_STR_CONTROL_FormReimbursement_btnOK_Text", resourceCulture);
            }
        }

        internal static string RES_STR_CONTROL_FormReimbursement_cboBackType_Caption
        {
            get
            {
                return ResourceManager.GetString("RES_STR_CONTROL_FormReimbursement_cboBackType_Caption", resourceCulture);
            }
        }

        internal static string RES_STR_CONTROL_FormReimbursement_Text
        {
            get
            {
                return ResourceManager.GetString("RES_STR_CONTROL_FormReimbursement_Text", resourceCulture);
            }
        }

        internal static string RES_STR_CONTROL_FormReimbursement_txtMemo_Caption
        {
            get
            {
                return ResourceManager.GetString("RES_STR_CONTROL_FormReimbursement_txtMemo_Caption", resourceCulture);
            }
        }

        internal static string RES_STR_CONTROL_FormReimbursement_txtOldSellDate_Caption
        {
            get
            {
                return ResourceManager.GetString("RES_STR_CONTROL_FormReimbursement_txtOldSellDate_Caption", resourceCulture);
            }
        }

        internal static string RES_STR_CONTROL_FormReimbursement_txtPrice_Caption
        {
            get
            {
                return ResourceManager.GetString("RES_STR_CONTROL_FormReimbursement_txtPrice_Caption", resourceCulture);
            }
        }

        internal static string RES_STR_CONTROL_FormReimbursement_txtQuantity_Caption
        {
            get
            {
                return ResourceManager.GetString("RES_STR_CONTROL_FormReimbursement_txtQuantity_Caption", resourceCulture);
            }
        }

        internal static string RES_STR_CONTROL_FormReimbursement_txtQuotePrice_Caption
        {
            get
            {
                return ResourceManager.GetString("RES_STR_CONTROL_FormReimbursement_txtQuotePrice_Caption", resourceCulture);
            }
        }

        /// <summary>
        /// This group follows the same lookup as the group above, and the distinct prefix keeps its
        /// keys apart from the other forms' keys. Two controls with the same short name on
        /// different forms, such as btnCancel, therefore resolve to separate entries that can hold
        /// different text.
        /// </summary>
        internal static string RES_STR_CONTROL_FrmChangePwd_btnCancel_Text
        {
            get
            {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmChangePwd_btnCancel_Text", resourceCulture);
            }
        }

        internal static string RES_STR_CONTROL_FrmChangePwd_btnNewPwd_Text
        {
            get
            {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmChangePwd_btnNewPwd_Text", resourceCulture);
            }
        }

        internal static string RES_STR_CONTROL_FrmChangePwd_btnNewPwd2_Text
        {
            get
            {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmChangePwd_btnNewPwd2_Text", resourceCulture);
            }
        }

        internal static string RES_STR_CONTROL_FrmChangePwd_btnOK_Text
        {
            get
            {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmChangePwd_btnOK_Text", resourceCulture);
            }
        }

        internal static string RES_STR_CONTROL_FrmChangePwd_btnOldPwd_Text
        {
            get
            {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmChangePwd_btnOldPwd_Text", resourceCulture);
            }
        }

        /// <summary>
        /// The label keys are distinct entries. The number in each key must match the resource
        /// table exactly, since the lookup compares the whole key string.
        /// </summary>
        internal static string RES_STR_CONTROL_FrmChangePwd_label1_Text
        {
            get
            {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmChangePwd_label1_Text", resourceCulture);
            }
        }

        internal static string RES_STR_CONTROL_FrmChangePwd_label2_Text
        {
            get
            {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmChangePwd_label2_Text", resourceCulture);
            }
        }

        internal static string RES_STR_CONTROL_FrmChangePwd_label3_Text
        {
            get
            {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmChangePwd_label3_Text", resourceCulture);
            }
        }

        internal static string RES_STR_CONTROL_FrmChangePwd_label4_Text
        {
            get
            {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmChangePwd_label4_Text", resourceCulture);
            }
        }

        internal static string RES_STR_CONTROL_FrmChangePwd_label6_Text
        {
            get
            {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmChangePwd_label6_Text", resourceCulture);
            }
        }

        internal static string RES_STR_CONTROL_FrmChangePwd_label7_Text
        {
            get
            {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmChangePwd_label7_Text", resourceCulture);
            }
        }

        internal static string RES_STR_CONTROL_FrmChangePwd_Text
        {
            get
            {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmChangePwd_Text", resourceCulture);
            }
        }

        /// <summary>
        /// The properties for this form follow the same key-equals-name pattern. Two of its
        /// controls have separate Caption and Text keys, and each property reads only its own
        /// entry.
        /// </summary>
        internal static string RES_STR_CONTROL_FrmInputDiscount_btnCancel_Text
        {
            get
            {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmInputDiscount_btnCancel_Text", resourceCulture);
            }
        }

        internal static string RES_STR_CONTROL_FrmInputDiscount_btnOK_Text
        {
            get
            {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmInputDiscount_btnOK_Text", resourceCulture);
            }
        }

        internal static string RES_STR_CONTROL_FrmInputDiscount_button1_Text
        {
            get
            {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmInputDiscount_button1_Text", resourceCulture);
            }
        }

        internal static string RES_STR_CONTROL_FrmInputDiscount_button2_Text
        {
            get
            {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmInputDiscount_button2_Text", resourceCulture);
            }
        }

        internal static string RES_STR_CONTROL_FrmInputDiscount_button3_Text
        {
            get
            {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmInputDiscount_button3_Text", resourceCulture);
            }
        }

        internal static string RES_STR_CONTROL_FrmInputDiscount_button4_Text
        {
            get
            {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmInputDiscount_button4_Text", resourceCulture);
            }
        }

        internal static string RES_STR_CONTROL_FrmInputDiscount_chkSelectAll_Caption
        {
            get
            {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmInputDiscount_chkSelectAll_Caption", resourceCulture);
            }
        }

        /// <summary>
        /// This key differs from the previous one only in its last segment. Swapping the literals
        /// between the two properties would silently exchange their texts with no error, so keep
        /// each literal tied to its own property.
        /// </summary>
        internal static string RES_STR_CONTROL_FrmInputDiscount_chkSelectAll_Text
        {
            get
            {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmInputDiscount_chkSelectAll_Text", resourceCulture);
            }
        }

        internal static string RES_STR_CONTROL_FrmInputDiscount_label1_Text
        {
            get
            {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmInputDiscount_label1_Text", resourceCulture);
            }
        }

        internal static string RES_STR_CONTROL_FrmInputDiscount_rdDiscountMoney_Text
        {
            get
            {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmInputDiscount_rdDiscountMoney_Text", resourceCulture);
            }
        }

        internal static string RES_STR_CONTROL_FrmInputDiscount_rdDiscountPrice_Text
        {
            get
            {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmInputDiscount_rdDiscountPrice_Text", resourceCulture);
            }
        }

        internal static string RES_STR_CONTROL_FrmInputDiscount_rdDiscountRate_Text
        {
            get
            {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmInputDiscount_rdDiscountRate_Text", resourceCulture);
            }
        }

        internal static string RES_STR_CONTROL_FrmInputDiscount_rdWholeDiscount_Text
        {
            get
            {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmInputDiscount_rdWholeDiscount_Text", resourceCulture);
            }
        }

        internal static string RES_STR_CONTROL_FrmInputDiscount_Text
        {
            get
            {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmInputDiscount_Text", resourceCulture);
            }
        }

        internal static string RES_STR_CONTROL_FrmInputDiscount_txtDiscount_Caption
        {
            get
            {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmInputDiscount_txtDiscount_Caption", resourceCulture);
            }
        }

        internal static string RES_STR_CONTROL_FrmInputDiscount_txtDiscountRate_Caption
        {
            get
            {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmInputDiscount_txtDiscountRate_Caption", resourceCulture);
            }
        }

        internal static string RES_STR_CONTROL_FrmInputDiscount_txtMoney_Caption
        {
            get
            {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmInputDiscount_txtMoney_Caption", resourceCulture);
            }
        }

        internal static string RES_STR_CONTROL_FrmInputDiscount_txtPrice_Caption
        {
            get
            {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmInputDiscount_txtPrice_Caption", resourceCulture);
            }
        }

        /// <summary>
        /// This is the smallest group, covering two buttons and the form caption. It uses the same
        /// shared manager and culture as every other property.
        /// </summary>
        internal static string RES_STR_CONTROL_FrmInputQuantity_btnCancel_Text
        {
            get
            {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmInputQuantity_btnCancel_Text", resourceCulture);
            }
        }

        internal static string RES_STR_CONTROL_FrmInputQuantity_btnOK_Text
        {
            get
            {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmInputQuantity_btnOK_Text", resourceCulture);
            }
        }

        internal static string RES_STR_CONTROL_FrmInputQuantity_Text
        {
            get
            {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmInputQuantity_Text", resourceCulture);
            }
        }

        /// <summary>
        /// Login form strings. Every read re-queries the manager, so a form that builds its
        /// captions once keeps the older text after a Culture change until the form builds them
        /// again.
        /// </summary>
        internal static string RES_STR_CONTROL_FrmLogin_btDown_Text
        {
            get
            {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmLogin_btDown_Text", resourceCulture);
            }
        }

        internal static string RES_STR_CONTROL_FrmLogin_btnCancel_Text
        {
            get
            {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmLogin_btnCancel_Text", resourceCulture);
            }
        }

        internal static string RES_STR_CONTROL_FrmLogin_btnChangePwd_Text
        {
            get
            {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmLogin_btnChangePwd_Text", resourceCulture);
            }
        }

        internal static string RES_STR_CONTROL_FrmLogin_btnOK_Text
        {
            get
            {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmLogin_btnOK_Text", resourceCulture);
            }
        }

        internal static string RES_STR_CONTROL_FrmLogin_btUp_Text
        {
            get
            {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmLogin_btUp_Text", resourceCulture);
            }
        }

        internal static string RES_STR_CONTROL_FrmLogin_gpOper_Text
        {
            get
            {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmLogin_gpOper_Text", resourceCulture);
            }
        }

        internal static string RES_STR_CONTROL_FrmLogin_gpPassword_Text
        {
            get
            {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmLogin_gpPassword_Text", resourceCulture);
            }
        }

        internal static string RES_STR_CONTROL_FrmLogin_gpSquad_Text
        {
            get
            {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmLogin_gpSquad_Text", resourceCulture);
            }
        }

        internal static string RES_STR_CONTROL_FrmLogin_Text
        {
            get
            {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmLogin_Text", resourceCulture);
            }
        }

        /// <summary>
        /// The numbered keys from here to the end of the class carry no form or control name.
        /// Callers depend only on the number, so renumbering an entry in the resource table changes
        /// which text every user of that property receives.
        /// </summary>
        internal static string RES_STR_INFO_0001
        {
            get
            {
                // Uses the same GetString path as every other property, and returns null when this
                // number is absent from the table.
                return ResourceManager.GetString("RES_STR_INFO_0001", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0002
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0002", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0003
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0003", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0004
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0004", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0005
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0005", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0006
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0006", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0007
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0007", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0008
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0008", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0009
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0009", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0010
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0010", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0011
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0011", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0012
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0012", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0013
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0013", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0014
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0014", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0015
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0015", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0016
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0016", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0017
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0017", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0018
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0018", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0019
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0019", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0020
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0020", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0021
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0021", resourceCulture);
            }
        }

        /// <summary>
        /// Each numbered entry is looked up on its own, with no fallback to a neighbouring number.
        /// A culture that lacks one entry falls back through parent cultures to the neutral text
        /// for that same key.
        /// </summary>
        internal static string RES_STR_INFO_0022
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0022", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0023
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0023", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0024
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0024", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0025
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0025", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0026
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0026", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0027
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0027", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0028
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0028", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0029
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0029", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0030
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0030", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0031
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0031", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0032
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0032", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0033
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0033", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0034
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0034", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0035
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0035", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0036
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0036", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0037
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0037", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0038
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0038", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0039
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0039", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0040
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0040", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0041
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0041", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0042
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0042", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0043
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0043", resourceCulture);
            }
        }

        /// <summary>
        /// This is the last numbered key. A new message needs both a resource-table entry and a
        /// matching property here, with the literal equal to the property name.
        /// </summary>
        internal static string RES_STR_INFO_0044
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0044", resourceCulture);
            }
        }

        /// <summary>
        /// Advanced browsable state hides the manager from default completion lists. Code that
        /// needs a key with no property can still call GetString on it directly.
        /// </summary>
        [EditorBrowsable(EditorBrowsableState.Advanced)]
        internal static System.Resources.ResourceManager ResourceManager
        {
            // Every string property depends on this getter, so the first string read in the
            // process builds the manager. Later reads skip the null check's body and reuse the
            // stored instance.
            get
            {
                // The null test uses ReferenceEquals so that a user-defined equality operator
                // could not affect the check. No lock is taken, so two threads that arrive
                // together may each build a manager. The one stored last is kept, and both look up
                // the same embedded resources.
                if (ReferenceEquals(resourceMan, null))
                {
                    // The base name combines the namespace with the resource file's name and must
                    // match the manifest resource name exactly. A mismatch surfaces only at
                    // lookup, as a MissingManifestResourceException. Using this type's assembly
                    // ties the search to this assembly and its satellite assemblies.
                    System.Resources.ResourceManager manager = new System.Resources.ResourceManager("UFIDA.SecondDevelop.Controls.UFIDA.SecondDevelop.Controls", typeof(UFIDA_SecondDevelop_Controls).Assembly);
                    // Building into a local and then assigning means other threads never see a
                    // half-initialized manager through the field.
                    resourceMan = manager;
                }
                // Returns the cached manager. It is never null once the getter has run, because
                // the branch above fills any null field before this line.
                return resourceMan;
            }
        }
    }
}
