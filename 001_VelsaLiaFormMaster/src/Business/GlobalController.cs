/*
 * Reads and writes key/value global settings by passing GlobalInfo values to the DataProvider
 * singleton. Rows coming back as data readers are mapped onto GlobalInfo objects by DotNetNuke's
 * CBO helper.
 */
using System;
using System.Collections.Generic;
using VelsaLia.FormMaster.Data;
using DotNetNuke.Common.Utilities;

namespace VelsaLia.FormMaster.Business
{
    public class GlobalController
    {
        public GlobalController()
        {
        }

        public GlobalInfo GetGlobal(int globalID)
        {
            // CBO.FillObject copies the reader's row into a new GlobalInfo, matching columns to
            // its properties.
            return (GlobalInfo)CBO.FillObject(DataProvider.Instance().GetGlobal(globalID), typeof(GlobalInfo));
        }

        public GlobalInfo GetGlobalByKey(string itemKey)
        {
            return (GlobalInfo)CBO.FillObject(DataProvider.Instance().GetGlobalByKey(itemKey), typeof(GlobalInfo));
        }

        public List<GlobalInfo> ListGlobals()
        {
            return CBO.FillCollection<GlobalInfo>(DataProvider.Instance().ListGlobals());
        }

        public int AddGlobal(GlobalInfo objPELNEREL_Global)
        {
            // Returns the id produced by the provider; the GlobalID of the passed object is not
            // updated here.
            return DataProvider.Instance().AddGlobal(objPELNEREL_Global.ItemKey, objPELNEREL_Global.ItemValue);
        }

        public void UpdateGlobal(GlobalInfo objPELNEREL_Global)
        {
            // The row is found by GlobalID, so both ItemKey and ItemValue can change in one
            // update.
            DataProvider.Instance().UpdateGlobal(objPELNEREL_Global.GlobalID, objPELNEREL_Global.ItemKey, objPELNEREL_Global.ItemValue);
        }

        public void DeleteGlobal(GlobalInfo objPELNEREL_Global)
        {
            // Only GlobalID is read from the argument.
            DataProvider.Instance().DeleteGlobal(objPELNEREL_Global.GlobalID);
        }

        /// <summary>
        /// Null.GetNull returns DBNull.Value when Field holds DotNetNuke's null placeholder, and
        /// Field itself otherwise.
        /// </summary>
        private static object GetNull(object Field)
        {
            return Null.GetNull(Field, DBNull.Value);
        }
    }
}
