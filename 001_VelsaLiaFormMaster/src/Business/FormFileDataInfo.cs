namespace VelsaLia.FormMaster.Business
{
    // A row of PELNEREL_FormFileData (filled by CBO, so the property names are the column names):
    // a file uploaded with a form, kept in the database (InDB) or under FilePath.
    public class FormFileDataInfo
    {
        public FormFileDataInfo()
        {
        }

        public int FileDataId { get; set; }
        public int FormDataId { get; set; } = -1;
        public int PortalId { get; set; }
        public int ModuleId { get; set; }
        public string ControlId { get; set; }
        public string ContentType { get; set; }
        public int ContentLegth { get; set; }
        public string FilePath { get; set; }
        public string OrigFileName { get; set; }
        public string FileName { get; set; }
        public bool InDB { get; set; }
        public byte[] FileData { get; set; }
        public int CreatedByID { get; set; }

        // The file's path under the site (FilePath is a folder), empty while it has none.
        public string FullFilePath
        {
            get { return string.IsNullOrEmpty(FilePath) || string.IsNullOrEmpty(FileName) ? string.Empty : FilePath.TrimEnd('/') + "/" + FileName; }
        }

        // The folder (ending in '/') where copies of uploads to be sent as mail attachments are saved.
        public string AttachFilePath
        {
            get { return FilePath.TrimEnd('/') + "/"; }
        }

        public string GetDownloadUrl(int portalId)
        {
            return Utility.GetPortalAlias(portalId) + "DesktopModules/VelsaLia_FormMaster/Render.aspx?FileDataId=" + FileDataId.ToString();
        }
    }
}
