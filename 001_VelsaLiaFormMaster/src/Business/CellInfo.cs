/*
 * Describes one cell of a layout grid. It stores the cell's position and span, whether it is
 * empty, and the control placed in it. It also records whether another control's span covers the
 * cell and, if so, which control owns that span. A new cell is at row 1, column 1, spans one row
 * and one column, is empty and is not spanned. The constructors set only the spanned flag, the
 * span owner and the position.
 */
namespace VelsaLia.FormMaster.Business
{
    public class CellInfo
    {
        private FormControlInfo _formControlInfo;
        private FormControlInfo _spanOwner;
        /// <summary>
        /// Row, column and both spans all start at 1.
        /// </summary>
        private int _row = 1;
        private int _col = 1;
        private int _rowSpan = 1;
        private int _colSpan = 1;

        /// <summary>
        /// No constructor changes this flag, so a cell stays empty until IsEmpty is set, even when
        /// it is built as spanned.
        /// </summary>
        private bool _isEmpty = true;
        private bool _isSpanned = false;

        public CellInfo()
        {
        }

        public CellInfo(bool isSpanned)
        {
            _isSpanned = isSpanned;
        }

        public CellInfo(bool isSpanned, FormControlInfo oSpanOwner)
        {
            _isSpanned = isSpanned;
            _spanOwner = oSpanOwner;
        }

        /// <summary>
        /// Builds a cell covered by oSpanOwner at the given position. RowSpan and ColSpan keep
        /// their default of 1.
        /// </summary>
        public CellInfo(bool isSpanned, FormControlInfo oSpanOwner, int row, int col)
        {
            _isSpanned = isSpanned;
            _spanOwner = oSpanOwner;
            this._row = row;
            this._col = col;
        }

        public int Row
        {
            get
            {
                return _row;
            }
            set
            {
                _row = value;
            }
        }

        public int Col
        {
            get
            {
                return _col;
            }
            set
            {
                _col = value;
            }
        }

        public int RowSpan
        {
            get
            {
                return _rowSpan;
            }
            set
            {
                _rowSpan = value;
            }
        }


        public int ColSpan
        {
            get
            {
                return _colSpan;
            }
            set
            {
                _colSpan = value;
            }
        }

        public bool IsEmpty
        {
            get
            {
                return _isEmpty;
            }
            set
            {
                _isEmpty = value;
            }
        }

        public FormControlInfo FormControlInfo
        {
            get
            {
                return _formControlInfo;
            }
            set
            {
                _formControlInfo = value;
            }
        }

        public bool IsSpanned
        {
            get
            {
                return _isSpanned;
            }
            set
            {
                _isSpanned = value;
            }
        }

        /// <summary>
        /// For a covered cell this is the control whose span reaches it. It stays null when the
        /// cell is built with the default constructor or with the single-flag constructor.
        /// </summary>
        public FormControlInfo SpanOwner
        {
            get
            {
                return _spanOwner;
            }
            set
            {
                _spanOwner = value;
            }
        }

    }
}
