namespace VelsaLia.FormMaster.Business
{
    // A cascading list control of a copied page: its new and old IDs and the IDs of its parent and child lists.
    public class CascadeInfo
    {
        public string ID { get; set; }
        public string OldID { get; set; }
        public bool IsParent { get; set; }
        public bool IsChild { get; set; }
        public string ParentID { get; set; }
        public string ChildID { get; set; }
    }
}
