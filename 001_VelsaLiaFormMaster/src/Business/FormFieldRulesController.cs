/*
 * Reads, adds and deletes form field rules through the data provider singleton. Result sets are
 * turned into lists of FormFieldRulesInfo with CBO.FillCollection. GetTargetFields flattens the
 * comma-separated FormFields of every rule of a form into a single list of field names.
 */
using System;
using Microsoft.VisualBasic;
using System.Collections.Generic;
using DotNetNuke.Common.Utilities;
using VelsaLia.FormMaster.Data;

namespace VelsaLia.FormMaster.Business
{
	
		#region "FormFieldRules"
		
		public class FormFieldRulesController
		{
			
			#region " Database "
				
			public List<FormFieldRulesInfo> GetByForm(int formID)
			{
				return CBO.FillCollection< FormFieldRulesInfo >(DataProvider.Instance().GetFormFieldRulesByForm(formID));
			}

            /// <summary>
            /// Builds a new list with the same items, in the same order, as GetByForm returns.
            /// </summary>
            public List<FormFieldRulesInfo> GetByFormGeneric(int formID)
            {
                List<FormFieldRulesInfo> frrs = new List<FormFieldRulesInfo>();
                foreach (FormFieldRulesInfo frr in GetByForm(formID))
                {
                    frrs.Add(frr);
                }
                return frrs; 
            }

			/// <summary>
			/// Passes every property of the rule except FieldRuleID, and returns the int that the
			/// provider's AddFormFieldRules gives back.
			/// </summary>
			public int Add(FormFieldRulesInfo objFormFieldRules)
			{
				return DataProvider.Instance().AddFormFieldRules(objFormFieldRules.FormID,objFormFieldRules.SourceField,objFormFieldRules.SourceFieldName,objFormFieldRules.ContainsValue,objFormFieldRules.FieldType,objFormFieldRules.FormFields); 
			}

            /// <summary>
            /// Runs the same query as GetByForm and gives the same result.
            /// </summary>
            public List<FormFieldRulesInfo> GetSourceFields(int formID)
            {
                return CBO.FillCollection<FormFieldRulesInfo>(DataProvider.Instance().GetFormFieldRulesByForm(formID));
            }

            public List<string> GetTargetFields(int formID)
            {
                List<string> allFFTargetFields = new List<string>();
                string[] formFields=null;

                List<FormFieldRulesInfo> ffrInfo=null;
                ffrInfo =  CBO.FillCollection<FormFieldRulesInfo>(DataProvider.Instance().GetFormFieldRulesByForm(formID));
                foreach (FormFieldRulesInfo fri in ffrInfo)
                {
                    // For example, "Name,Email" adds "Name" and "Email". Items are not trimmed, so
                    // " Email" keeps its leading space, and a field named in two rules appears
                    // twice in the list. A rule whose FormFields is null makes Split throw a
                    // NullReferenceException.
                    formFields = fri.FormFields.Split(',');
                    for(int index=0; index <= formFields.Length-1; index++)
                    {
                        allFFTargetFields.Add(formFields[index]);
                    }

                }
                return allFFTargetFields; 
            }

            public void Delete(int fieldRuleID)
            {
                DataProvider.Instance().DeleteFormFieldRules(fieldRuleID);
            }

            /// <summary>
            /// Deletes all rules of a form at once, while Delete removes a single rule by its id.
            /// </summary>
            public void DeleteFormFieldRulesByForm(int formID)
            {
                DataProvider.Instance().DeleteFormFieldRulesByForm(formID);
            }

			#endregion
		}

		#endregion
}
