/*
 * Holds a list of CascadeInfo entries; CascadeSet starts as an empty list rather than null.
 */
using System.Collections.Generic;

namespace VelsaLia.FormMaster.Business
{
    internal class CascadeMapper
    {
        public CascadeMapper()
        {
            CascadeSet = new List<CascadeInfo>();
        }
        public List<CascadeInfo> CascadeSet { get; set; }
    }
}
