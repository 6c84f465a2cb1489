using TalneFen;
using System.Windows.Forms;

namespace Lannetra.Templates
{
    /// <summary>
    /// An instance of this class represents an entry in the drop-down box to
    /// selects the language of the templates to be edited. If you
    /// add additional languages to the list box you have to add the language
    /// definition. Note: This object is basically used for displaying
    /// information in the user interface. Do not mix it up with the class 
    /// used for managing the available languages of Templater.
    /// </summary>
    public class oclTemplateSwitchLanguage
    {
        /// <summary>
        /// The property, which is displayed in the user interfaces.
        /// </summary>
        private const string DISPLAYMEMBER = "PDisplayName";

        /// <summary>
        /// The default constructor.
        /// </summary>
        /// <param name="enuLangID">The ID of the language to be used for this
        /// template.</param>
        /// <param name="strDisplayName">The language to be displayed.</param>
        public oclTemplateSwitchLanguage(oclConfig.oeLangID enuLangID, string strDisplayName)
        {
            // The language ID is what the restore uses; the display name is only the text shown in
            // the picker.
            PLangID = enuLangID;
            PDisplayName = strDisplayName;
        }

        /// <summary>
        /// The language ID being used for this template.
        /// </summary>
        public oclConfig.oeLangID PLangID { get; set; }

        /// <summary>
        /// Language name to be displayed.
        /// </summary>
        public string PDisplayName { get; set; }

        /// <summary>
        /// This function adds all language supported by Templater to a combobox,
        /// so that the user can select under which language he would like to 
        /// make a template permanent on the PC.
        /// Currently available in English, French, and German.
        /// </summary>
        /// <param name="cmb"></param>
        public static void AddItemsToCombobox(ComboBox cmb)
        {
            //First clear the list
            cmb.Items.Clear();
            // The display member must be set to the name of the PDisplayName property, otherwise
            // the combo box shows the result of ToString for each item instead of the language
            // name.
            cmb.DisplayMember = DISPLAYMEMBER;

            // Items are added in a fixed order of English, French and German, so a selected index
            // always maps to the same language in this list.
            cmb.Items.Add(new oclTemplateSwitchLanguage(oclConfig.oeLangID.English, PmgResources.Properties.Resources.GEN_English));
            cmb.Items.Add(new oclTemplateSwitchLanguage(oclConfig.oeLangID.French, PmgResources.Properties.Resources.GEN_French));
            cmb.Items.Add(new oclTemplateSwitchLanguage(oclConfig.oeLangID.German, PmgResources.Properties.Resources.GEN_German));
        }


        /// <summary>
        /// This function is availble for all user interfaces showing the 
        /// option to select from a list of languages.
        /// With a click on a button the current standard templates are restored
        /// from the setup folder on the hard drive.
        /// </summary>
        /// <param name="oConfig">Instance to oclConfig being used.</param>
        /// <param name="enuLangID">The language the standard template should 
        /// be restored.</param>
        /// <param name="frmOwner">The parent form.</param>
        public static bool SysTemplatesReplaceWithStandard(oclConfig oConfig,
                                                    oclOptions oOptions, 
                                                    oclOutgoing oOutgoing,
                                                    oclConfig.oeLangID enuLangID, 
                                                    Form frmOwner)
        {
            //Ask first whether the user really wants to do this
            if (MessageBox.Show(frmOwner, 
                                PmgResources.Properties.Resources.UCTLCONFIG_ReplaceWithStandardTemplates,
                                PmgResources.Properties.Resources.UCTLCONFIG_ReplaceWithStandardTemplatesTitle,
                                MessageBoxButtons.YesNo, 
                                MessageBoxIcon.Question,
                                MessageBoxDefaultButton.Button2) == DialogResult.Yes)
            {
                //Now copy the templates by force, overwriting any existing ones
                System.Collections.Generic.List<string> areas = new System.Collections.Generic.List<string>();
                // Incoming defaults are created first and share the same areas list with the
                // outgoing call that follows, so both calls receive the list built up here.
                oclTemplate.MIncomingTemplatesCreateAllDefaults(oConfig, enuLangID,
                                                                true, frmOwner, areas);
                // The success flag from the outgoing call is not checked, so this method reports
                // true whenever the user said Yes, even if initialization did not succeed.
                bool tempHasSuccessfullyInitialized;
                // The true argument forces existing templates to be overwritten, as with the
                // incoming call above.
                oclTemplate.MoutgoingTemplatesCreateAllDefaults(oConfig, oOptions, oOutgoing, enuLangID,
                                                                true, frmOwner, areas, out tempHasSuccessfullyInitialized);
                
                //Now activate the new languages
                oOptions.PenumTemplateLangID = enuLangID;

                // True only means the user confirmed and the restore ran; the template language
                // option has already been switched to the chosen language at this point.
                return true;
            }
            else
                return false;
        }
    }
}
