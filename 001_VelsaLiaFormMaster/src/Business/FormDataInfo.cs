namespace VelsaLia.FormMaster.Business
{
    // A row of PELNEREL_FormData (filled by CBO, so the property names are the column names).
    public class FormDataInfo
    {
        public FormDataInfo()
        {
        }

        public int FormDataID { get; set; }
        public int FormID { get; set; }
        public int PortalID { get; set; }
        public int ModuleID { get; set; }
        public string FormData { get; set; }
        public int ExtTableRowId { get; set; }
        public int CreatedByID { get; set; }
        public int LastModifiedByID { get; set; }
    }
}
