/*
 * Holds a control's page, row and column on the form, and each starts at 1. The string constructor
 * parses a comma-separated "page,row,col" value.
 */
using System;

namespace VelsaLia.FormMaster
{
    [Serializable]
    public class ControlLocation
    {
        public ControlLocation()
        {
        }

        public ControlLocation(string location)
        {
            string[] aLocation = null;

            // An empty string skips parsing, so all three keep their default of 1.
            if (location != string.Empty)
            {
                aLocation = location.Split(char.Parse(","));
                // Any count other than three parts, such as "2,3", leaves all three values at 1.
                if (aLocation.Length == 3)
                {
                    // TryParse writes 0 when a part fails to parse, so "7,x,3" gives Page 7, Row 0
                    // and Col 3.
                    int.TryParse(aLocation[0], out _page);
                    int.TryParse(aLocation[1], out _row);
                    int.TryParse(aLocation[2], out _col);
                }
            }
        }

        private int _page = 1;
        private int _row = 1;
        private int _col = 1;

        public int Page
        {
            get
            {
                return _page;
            }
            set
            {
                _page = value;
            }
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
    }
}
