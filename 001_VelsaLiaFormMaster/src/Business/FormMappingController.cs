/*
 * Manages the mappings between form fields and external table columns. Add first deletes the
 * stored mappings, either for the whole form or for one page, and then inserts the new ones.
 * CreateTableFromForm runs a create script against the form's connection string or the current
 * page's, then saves the mappings and the form.
 */
using System;
using Microsoft.VisualBasic;  
using System.Collections.Generic;
using DotNetNuke.Common.Utilities;
using VelsaLia.FormMaster.Data;

namespace VelsaLia.FormMaster.Business
{
	 
		#region "FormMapping"
		
		public class FormMappingController
		{
			
			#region " Database "
				
			public List<FormMappingInfo> GetByForm(int formID)
			{
				return CBO.FillCollection< FormMappingInfo >(DataProvider.Instance().GetFormMappingByForm(formID));
			}
			
			public List<FormMappingInfo> GetByPage(int formID, int pageNum)
			{
				return CBO.FillCollection< FormMappingInfo >(DataProvider.Instance().GetFormMappingByPage(formID,pageNum));
			}

             public List<FormMappingInfo> GetByFormGeneric(int formID)
            {
                List<FormMappingInfo> mappings = new List<FormMappingInfo>();
                foreach (FormMappingInfo fmi in GetByForm(formID))
                {
                    mappings.Add(fmi);
                }
                return mappings; 
            }
			
			/// <summary>
			/// pageNum defaults to -1. Any value of zero or less deletes every mapping of the form,
			/// while a positive value deletes only that page's mappings. Only the FormID of the
			/// first item decides what is cleared, so the list must be non-empty (an empty list
			/// throws ArgumentOutOfRangeException) and its items should share that form id.
			/// </summary>
			public void Add(List<FormMappingInfo> mappings, int pageNum = -1)
			{							
				FormMappingInfo fmInfo = mappings[0];
				
				if (pageNum>0) {					
					DeleteByPage(fmInfo.FormID, pageNum);
				} else {					
					Delete(fmInfo.FormID);
				}
				     
				foreach (FormMappingInfo fmapping in mappings) {
					// Each mapping is inserted with its own PageNum, and Nullable is passed as its
					// ToString() text.
					DataProvider.Instance().AddFormMapping(fmapping.FormID,fmapping.FormField,fmapping.TableField,fmapping.DataType,fmapping.Length,fmapping.Prec,fmapping.Scale,fmapping.Nullable.ToString(),fmapping.PageNum);	
				}  		
			}

			public void Delete(int formId)
			{
				DataProvider.Instance().DeleteFormMappings(formId);
			}
			
			public void DeleteByPage(int formId, int pageNum)
			{
				DataProvider.Instance().DeleteFormMappingsByPage(formId,pageNum);
			}

             /// <summary>
             /// The script runs first, so if ExecuteSQL throws, no mappings are replaced and the
             /// form is not updated. When ExtTableForEachPage is set, both the connection string
             /// and the page number come from the current page. The form is saved through a new
             /// FormController built for moduleId, not through formCtl.
             /// </summary>
             public void CreateTableFromForm(string createScript, List<FormMappingInfo> mappings, FormController formCtl, int moduleId)
            {
                if (formCtl.FormInfo.ExtTableForEachPage) {
                    DataProvider.Instance().ExecuteSQL(formCtl.FormInfo.CurrentPage.ExtTableConnStr, createScript);
                    Add(mappings, formCtl.FormInfo.CurrentPage.PageNum);   
                } else {
                    DataProvider.Instance().ExecuteSQL(formCtl.FormInfo.ExtTableConnStr, createScript);
                    Add(mappings);
                }
                FormController frmController = new FormController(moduleId);
                frmController.Update(formCtl.FormInfo); 
            }

			#endregion
			
		}

        #endregion
    
}
