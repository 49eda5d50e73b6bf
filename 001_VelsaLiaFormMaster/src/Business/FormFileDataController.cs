/*
 * Reads, adds, updates and deletes uploaded-file records through the data provider singleton,
 * turning rows into FormFileDataInfo objects with CBO or into a DataTable. DeleteFile reads the
 * record first, then removes the row, then removes the copy on disk when the file was not kept in
 * the database.
 */
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.IO;
using System.Web;
using DotNetNuke.Common.Utilities;
using VelsaLia.FormMaster.Data;

namespace VelsaLia.FormMaster.Business
{
    public class FormFileDataController
    {
        public List<FormFileDataInfo> GetByFormData(int formDataID)
        {
            return CBO.FillCollection<FormFileDataInfo>(DataProvider.Instance().GetFormFileDataByFormData(formDataID));
        }

        public DataTable GetFilesByModuleID(int moduleId)
        {
            DataTable dt = new DataTable();
            // Load copies every row before the using block disposes the reader, so the returned
            // table stays usable.
            using (IDataReader dr = DataProvider.Instance().GetFilesByModuleID(moduleId))
            {
                dt.Load(dr);
            }
            return dt;
        }

        public int Add(FormFileDataInfo objFile)
        {
            return DataProvider.Instance().AddFormFileData(objFile.FormDataId, objFile.PortalId, objFile.ModuleId, objFile.ControlId, objFile.ContentType, objFile.ContentLegth,
                objFile.FilePath, objFile.OrigFileName, objFile.FileName, objFile.InDB, objFile.FileData, objFile.CreatedByID);
        }

        // The caller sets CreatedByID to the user who uploads the file again.
        public void Update(FormFileDataInfo objFile)
        {
            DataProvider.Instance().UpdateFormFileData(objFile.FileDataId, objFile.FormDataId, objFile.ContentType, objFile.ContentLegth,
                objFile.FilePath, objFile.OrigFileName, objFile.FileName, objFile.InDB, objFile.FileData, objFile.CreatedByID);
        }

        /// <summary>
        /// The caller's transaction is passed through, and no disk file is touched here, unlike
        /// DeleteFile.
        /// </summary>
        public void Delete(int fileDataId, SqlTransaction objTransaction)
        {
            DataProvider.Instance().DeleteFormFileData(fileDataId, objTransaction);
        }

        // Deletes the record and, for a file kept on disk, the file.
        public void DeleteFile(int fileDataId)
        {
            // The record is read before the row is deleted because the disk path is needed
            // afterwards. The null check below covers a missing record.
            FormFileDataInfo objFile = CBO.FillObject<FormFileDataInfo>(DataProvider.Instance().GetFormFileData(fileDataId));
            DataProvider.Instance().DeleteFormFileData(fileDataId);
            if (objFile != null && !objFile.InDB && !string.IsNullOrEmpty(objFile.FullFilePath))
            {
                // MapPath uses HttpContext.Current, so this works only during a web request.
                string fileName = HttpContext.Current.Server.MapPath(objFile.FullFilePath);
                // A file already gone from disk is skipped instead of failing.
                if (File.Exists(fileName))
                {
                    File.Delete(fileName);
                }
            }
        }
    }
}
