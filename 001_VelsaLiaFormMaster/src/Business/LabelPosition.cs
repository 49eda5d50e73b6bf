namespace VelsaLia.FormMaster.Business
{
    // Values of FormInfo/FormPageInfo.LabelPosition: 1 puts the label above the field, 2 beside it
    // (the label gets a cell of its own). Also reached as LabelPositionType and FormInfo.LabelPositionConsts.
    public class LabelPosition
    {
        public const int Left = 2;
        public const int Side = Left;
    }

    public class LabelPositionType : LabelPosition
    {
    }
}
