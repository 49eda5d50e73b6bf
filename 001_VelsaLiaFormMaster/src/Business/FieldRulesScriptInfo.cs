/*
 * Groups one field rule with the web controls it acts on. The source rule is fixed when the object
 * is built. The target control infos, controls, labels and validators are gathered in collections
 * that are created the first time they are read, so a caller can add to any of them without a null
 * check. The keys of the two dictionaries are whatever strings the callers choose.
 */
using System.Collections.Generic;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using System.Xml.Serialization;
using System.Xml.Schema;

using CheckBoxListRequiredFieldValidator;
using VelsaLia.FormMaster;
using VelsaLia.FormMaster.Business;


using DotNetNuke.Common.Utilities;

namespace VelsaLia.FormMaster.Business
{
    public class FieldRulesScriptInfo
    {
        /// <summary>
        /// The source rule can be set only here, because SourceField has no setter.
        /// </summary>
        public FieldRulesScriptInfo(FormFieldRulesInfo sourceInfo)
        {
            _sourceFieldInfo = sourceInfo;
        }

        FormFieldRulesInfo _sourceFieldInfo;
        public FormFieldRulesInfo SourceField
        {
            get 
            {
                return _sourceFieldInfo;
            }
        }

        Dictionary<string, FormControlInfo> _targetInfoFields;
        public Dictionary<string, FormControlInfo> TargetControlInfos
        {
            get
            {
                // The dictionary is created on first read, so this property never returns null,
                // and every later read returns that same instance. Adding to the returned
                // dictionary therefore changes this object's state.
                if (_targetInfoFields == null) { _targetInfoFields = new Dictionary<string, FormControlInfo>(); }
                return _targetInfoFields;
            }
        }

        Dictionary<string, WebControl> _targetControls;
        public Dictionary<string, WebControl> TargetControls
        {
            get 
            {
                if (_targetControls == null) { _targetControls = new Dictionary<string, WebControl>(); }
                return _targetControls;
            }
        }

        List<Label> _targetLabelCtls;
        public List<Label> TargetLabels
        {
            get
            {
                if (_targetLabelCtls == null) { _targetLabelCtls = new List<Label>(); }
                return _targetLabelCtls; 
            }
        }

        List<BaseValidator> _targetValidators;
        /// <summary>
        /// The validator list follows the same create-on-first-read pattern as the other target
        /// collections.
        /// </summary>
        public List<BaseValidator> TargetValidators
        {
            get
            {
                if (_targetValidators == null) { _targetValidators = new List<BaseValidator>(); }
                return _targetValidators;
            }
        }
    }
}
