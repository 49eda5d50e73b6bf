namespace VelsaLia.FormMaster.Business
{
    // Section kinds named by the SectionType attribute of a page's controls.
    public class SerializableLayout
    {
        public enum SectionType
        {
            Container
        }
    }
}
