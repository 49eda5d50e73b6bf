// Stand-in for Telerik.Web.UI: the enumerations the module and the grid's markup use.

namespace Telerik.Web.UI
{
    public enum GridExcelExportFormat
    {
        Html,
        ExcelML
    }

    public enum GridCsvDelimiter
    {
        Comma,
        Tab,
        NewLine
    }

    public enum ExportType
    {
        Excel,
        ExcelML,
        Word,
        Pdf,
        Csv
    }

    public enum GridSortOrder
    {
        None,
        Ascending,
        Descending
    }

    public enum GridRebindReason
    {
        InitialLoad,
        ExplicitRebind,
        PostBackEvent,
        PostbackViewStateNotPersisted
    }

    public enum GridItemType
    {
        Header,
        Item,
        AlternatingItem,
        Pager,
        NoRecordsItem
    }
}

namespace Telerik.Web.Apoc.Render.Pdf
{
    // Link: the fonts are named in the PDF, not embedded whole; Embed: the whole font goes in.
    public enum FontType
    {
        Link,
        Embed
    }
}
