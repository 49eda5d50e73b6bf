namespace VelsaLia.FormMaster.Business
{
    // A row of PELNEREL_FormMapping (filled by CBO, so the property names are the column names):
    // a form field and the external table column it is saved to.
    public class FormMappingInfo
    {
        public FormMappingInfo()
        {
        }

        public int FormID { get; set; }
        public string FormField { get; set; }
        public string TableField { get; set; }
        public string DataType { get; set; }
        public int Length { get; set; }
        public byte Prec { get; set; }
        public byte Scale { get; set; }
        public bool Nullable { get; set; }
        public int PageNum { get; set; }

        // Not stored: the field's label (import/export) and the value to be written to the column.
        public string FormFieldLabel { get; set; }
        public string Value { get; set; }
    }
}
