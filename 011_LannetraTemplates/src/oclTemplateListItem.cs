using TalneFen;

namespace Lannetra.Templates
{    
    /// <summary>
    /// An instance of this class represents an entry in the list of user 
    /// templates plus basic information about this template.
    /// </summary>
    public class oclTemplateListItem
    {
        /// <summary>
        /// This string can be used to decide which string should be shown in 
        /// which column. We could also use complex logic inside the binding 
        /// table for each column.
        /// </summary>
        public const string DISPLAYMEMBER = "PDisplayName";

        /// <summary>
        /// Held so that PTemplate can build the template later with the same configuration the item
        /// was created with.
        /// </summary>
        private TalneFen.oclConfig moConfig = null;

        /// <summary>
        /// The default constructor.
        /// </summary>
        /// <param name="oConfig">The configuration to be used for this
        /// template.</param>
        /// <param name="typTemp">The template type.</param>
        /// <param name="strDisplayName">The name of the template to be 
        /// displayed.</param>
        public oclTemplateListItem(TalneFen.oclConfig oConfig, TalneFen.oclTemplate.TemplateType typTemp, string strDisplayName)
        {
            // Only the type and display name are kept here; the template itself is not built until
            // PTemplate is read.
            PType = typTemp;
            PDisplayName = strDisplayName;            
            moConfig = oConfig;
        }

        /// <summary>
        /// The the type of this template.
        /// </summary>
        private TalneFen.oclTemplate.TemplateType PType { get; set; }

        /// <summary>
        /// Name of the template (user template) to be displayed.
        /// </summary>
        public string PDisplayName { get; set; }

        /// <summary>
        /// Returns the concrete user template.
        /// </summary>
        public oclTemplate PTemplate
        {
            get
            {
                // Each read of this property builds a new oclTemplate from the stored config and
                // type, so callers get a separate instance every time and nothing is cached
                // between reads.
                return new oclTemplate(moConfig, PType);
            }
        }
    }
}
