/*
 * A plain data holder for one field rule: its id, its form, the source field and that field's
 * name, the value that is tested, a field type byte, and the comma-separated list of target
 * fields. The parameterless constructor lets CBO.FillCollection create an instance and then fill
 * its properties.
 */
using Microsoft.VisualBasic; 

namespace VelsaLia.FormMaster.Business
{
	  #region "FormFieldRules"
		
		public class FormFieldRulesInfo
		{  		
			
			#region " Private Members "
						
			private int _fieldRuleID;
			private int _formID;
			private string _sourceField;
			private string _sourceFieldName;
			private string _containsValue;
			private byte _fieldType;
			private string _formFields;

			#endregion
			
			#region " Constructors "
				
			public FormFieldRulesInfo()
			{}
			
			/// <summary>
			/// Assigns through the properties, which only store each value in its backing field, so
			/// both constructors give the same kind of object.
			/// </summary>
			public FormFieldRulesInfo(
				int fieldRuleID,
				int formID,
				string sourceField,
				string sourceFieldName,
				string containsValue,
				byte fieldType,
				string formFields)
			{
				FieldRuleID = fieldRuleID;
				FormID = formID;
				SourceField = sourceField;
				SourceFieldName = sourceFieldName;
				ContainsValue = containsValue;
				FieldType = fieldType;
				FormFields = formFields;

			}
			
			#endregion
			
			#region " Public Properties "
			
			public int FieldRuleID 
			{
		   		get { return _fieldRuleID; }
				set { _fieldRuleID = value; }
			}
			
			public int FormID 
			{
		   		get { return _formID; }
				set { _formID = value; }
			}
			
			public string SourceField 
			{
		   		get { return _sourceField; }
				set { _sourceField = value; }
			}
			
			public string SourceFieldName 
			{
		   		get { return _sourceFieldName; }
				set { _sourceFieldName = value; }
			}
			
			public string ContainsValue 
			{
		   		get { return _containsValue; }
				set { _containsValue = value; }
			}
			
			public byte FieldType 
			{
		   		get { return _fieldType; }
				set { _fieldType = value; }
			}
			
			/// <summary>
			/// Holds comma-separated target field names, such as "Name,Email";
			/// FormFieldRulesController.GetTargetFields splits this on commas without trimming.
			/// </summary>
			public string FormFields 
			{
		   		get { return _formFields; }
				set { _formFields = value; }
			}
			#endregion
		}
		
		#endregion
		

}
