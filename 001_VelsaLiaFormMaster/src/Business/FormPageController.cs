/*
 * Reads and writes form pages by passing each page's properties straight to the data provider. It
 * keeps no state, so a fresh instance can be created for each call. Listing maps each returned row
 * onto a FormPageInfo by column name, adding returns the new page's ID, and updates are keyed by
 * FormPageID.
 */
using System.Collections.Generic;
using DotNetNuke.Common.Utilities;
using VelsaLia.FormMaster.Data;

namespace VelsaLia.FormMaster.Business
{
    public class FormPageController
    {
        public List<FormPageInfo> ListFormPagesByFormID(int formID)
        {
            return CBO.FillCollection<FormPageInfo>(DataProvider.Instance().GetFormPagesByFormID(formID));
        }

        public int AddFormPage(FormPageInfo objPage)
        {
            // The int layout values are cast to byte for the provider; the returned ID is what the
            // edit control stores as the new page's FormPageID.
            return DataProvider.Instance().AddFormPage(objPage.FormID, objPage.PageNum, (byte)objPage.TableColumns, (byte)objPage.TableRows, (byte)objPage.LabelPosition,
                objPage.Title, objPage.ShortName, objPage.PageData, objPage.UseTitle, objPage.ExtIdentityColumn, objPage.ExtTableConnStr, objPage.ExtTableName,
                objPage.CreatedByID, objPage.CreatedDate, objPage.LastModifiedByID, objPage.LastModifiedDate);
        }

        public void UpdateFormPage(FormPageInfo objPage)
        {
            // Updates the row with this FormPageID, so the object must come from a listing or from
            // an earlier AddFormPage whose returned ID was stored on it.
            DataProvider.Instance().UpdateFormPage(objPage.FormPageID, objPage.FormID, objPage.PageNum, (byte)objPage.TableColumns, (byte)objPage.TableRows, (byte)objPage.LabelPosition,
                objPage.Title, objPage.ShortName, objPage.PageData, objPage.UseTitle, objPage.ExtIdentityColumn, objPage.ExtTableConnStr, objPage.ExtTableName,
                objPage.CreatedByID, objPage.CreatedDate, objPage.LastModifiedByID, objPage.LastModifiedDate);
        }

        public void DeleteFormPageByFormID(int formID)
        {
            DataProvider.Instance().DeleteFormPageByFormID(formID);
        }

        public void DeleteFormPageByPageNum(int formID, int pageNum)
        {
            DataProvider.Instance().DeleteFormPageByPageNum(formID, pageNum);
        }
    }
}
