/*
 * Maps rows of the ES_ResBlog table to ResBlog objects and back, reading all or one entry and
 * saving or deleting one inside a transaction. Every public method first calls
 * ClearValuesAndFilter, so no filter or value from an earlier call carries over. Reads go through
 * GetObjectFromTable_, and writes go through SetValuesToTable_. Save picks insert or update from
 * the object's ExistsInDB flag, and an insert gets its new ResId from the system id generator.
 * Failures are reported through SetErr and a false or null result rather than an exception.
 */
using CLDBCommon;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace ESBO {
    public class ResBlogRepo : BOSet {
        protected override void Init_() {
            MainTable.SetTableName("ES_ResBlog");
            MainTable.AddField("ResId", ESDataTypes.Int, "", "", 0, true, CESEnum_SysId.SysIdMenuId);
            MainTable.AddField("Kind", ESDataTypes.String);
            MainTable.AddField("Title", ESDataTypes.String);
            MainTable.AddField("SubTitle", ESDataTypes.String);
            MainTable.AddField("Img", ESDataTypes.Blob);
            MainTable.AddField("OrdNum", ESDataTypes.Int);
            MainTable.AddField("ResType", ESDataTypes.Int);
            MainTable.AddField("Url", ESDataTypes.String);
            MainTable.AddField("Body", ESDataTypes.String);
        }
        public ResBlogRepo() {
            Init_();
        }
        public ResBlogRepo(CESTypeConnState c) : this() {
            Connect(c);
        }

        /// <summary>
        /// Builds one ResBlog from the given row of MainTable after a GetList or GetOne. It marks
        /// the object as already stored and records the loaded id in _ResId_0.
        /// </summary>
        private ResBlog GetObjectFromTable_(int rowIndex = 0) {
            ResBlog b = new ResBlog();
            b.ResId = MainTable.GetFldValue<int>("ResId", rowIndex);
            b._ResId_0 = b.ResId;
            b.ExistsInDB = true;
            b.Kind = MainTable.GetFldValue<string>("Kind", rowIndex);
            b.Title = MainTable.GetFldValue<string>("Title", rowIndex);
            b.SubTitle = MainTable.GetFldValue<string>("SubTitle", rowIndex);
            // Img holds the file path the blob field points to, not the image bytes.
            b.Img = MainTable.GetFldSource("Img", rowIndex);
            if (!string.IsNullOrWhiteSpace(b.Img)) {
                // The file on disk is moved rather than copied, so afterwards only the ".jpg" path
                // exists. File.Move throws if the source is missing or the target already exists,
                // and nothing here catches that.
                File.Move(b.Img, b.Img + ".jpg"); // 给图片加扩展名;
                b.Img += ".jpg";
            }
            b.OrdNum = MainTable.GetFldValue<int>("OrdNum", rowIndex);
            b.ResType = (BlogType)MainTable.GetFldValue<int>("ResType", rowIndex);
            b.Url = MainTable.GetFldValue<string>("Url", rowIndex);
            b.Body = MainTable.GetFldValue<string>("Body", rowIndex);
            return b;
        }

        /// <summary>
        /// Copies the object into the given row. An explicit imgDataUrl takes priority; otherwise
        /// the path is rebuilt from f.Img. When both are blank, an empty value is passed to
        /// SetFldBlob.
        /// </summary>
        private void SetValuesToTable_(ResBlog f, string imgDataUrl = "", int rowIdx = 0) {
            // The current id is passed together with _ResId_0, the id the object was loaded or
            // inserted with.
            MainTable.SetFldValue("ResId", f.ResId, f._ResId_0, rowIdx);
            MainTable.SetFldValue("Kind", f.Kind, rowIdx, false);
            MainTable.SetFldValue("Title", f.Title, rowIdx, false);
            MainTable.SetFldValue("SubTitle", f.SubTitle, rowIdx, false);
            if (string.IsNullOrWhiteSpace(imgDataUrl) && !string.IsNullOrWhiteSpace(f.Img)) {
                // A "chart/" path is relative to the parent of the chart directory in the login's
                // work directory. The work directory must contain a chart segment, otherwise
                // IndexOf returns -1 and Substring throws. For example, with workDir
                // "/srv/app/chart/tmp" and Img "chart/a.jpg", the result is "/srv/app" + "/" +
                // "chart/a.jpg".
                if (f.Img.StartsWith("chart/")) {
                    imgDataUrl = st.loginInfo.workDir.Substring(0, st.loginInfo.workDir.IndexOf(Path.DirectorySeparatorChar + "chart" + Path.DirectorySeparatorChar)) +
                        Path.DirectorySeparatorChar + f.Img.Replace('/', Path.DirectorySeparatorChar);
                } else {
                    imgDataUrl = f.Img.Replace('/', Path.DirectorySeparatorChar);
                }
            }
            MainTable.SetFldBlob("Img", imgDataUrl, rowIdx);
            MainTable.SetFldValue("OrdNum", f.OrdNum, rowIdx, false);
            MainTable.SetFldValue("ResType", (int)f.ResType, rowIdx, false);
            MainTable.SetFldValue("Url", f.Url, rowIdx, false);
            MainTable.SetFldValue("Body", f.Body, rowIdx, false);
        }

        /// <summary>
        /// Returns an empty list, not null, when the query fails, so callers have to check the
        /// error state to tell a failure from an empty table.
        /// </summary>
        public List<ResBlog> GetAll() {
            List<ResBlog> all = new List<ResBlog>();
            ClearValuesAndFilter();
            if (!MainTable.GetList()) {
                SetErr(MainTable.ErrInfo);
                return all;
            }
            for (int i = 0; i < MainTable.RecordNum; i++) {
                all.Add(GetObjectFromTable_(i));
            }
            // Sorting happens in memory after loading. OrderBy is stable, so entries with equal
            // OrdNum keep the order the table returned.
            return all.OrderBy(o => o.OrdNum).ToList();
        }

        public ResBlog GetOne(int resId) {
            ResBlog f = new ResBlog();
            ClearValuesAndFilter();
            MainTable.SetFilter("ResId", resId);
            if (!MainTable.GetOne()) {
                SetErr(MainTable.ErrInfo);
                return null;
            }
            f = GetObjectFromTable_();
            return f;
        }

        public bool Save(ResBlog blog) {
            bool res = false;
            try {
                ClearValuesAndFilter();
                // res is passed by reference so CommitTrans can record success, and the finally
                // block's EndTrans reads it on every exit path, including exceptions.
                BeginTrans(ref res);
                if (!blog.ExistsInDB) {
                    InsertFolderDb(blog);
                } else {
                    UpdateFolderDb(blog);
                }
                return CommitTrans(ref res);
            } catch (Exception ex) {
                SetErr("Error in ResBlogRepo.Save:" + ex.Message, CESEnum_ErrType.Customed);
                return false;
            } finally {
                EndTrans(res);
            }
        }

        private void InsertFolderDb(ResBlog f) {
            f.ResId = DBHelper.GetSysId(m_oConnState, CESEnum_SysId.SysIdResId, 1);
            SetValuesToTable_(f);
            if (!Add()) { ThrowError(ErrInfo); }
            // Keeps _ResId_0 in step with the newly assigned id, so a later update targets the
            // inserted row.
            f._ResId_0 = f.ResId;
        }

        private void UpdateFolderDb(ResBlog f) {
            SetValuesToTable_(f);
            if (!Update()) { ThrowError(ErrInfo); }
        }

        public bool Delete(int resId) {
            bool res = false;
            try {
                BeginTrans(ref res);
                ClearValuesAndFilter();
                MainTable.SetFilter("ResId", resId);
                // Returning false here skips CommitTrans, so EndTrans in finally receives the
                // uncommitted state.
                if (!MainTable.Delete()) {
                    SetErr(MainTable.ErrInfo);
                    return false;
                }
                return CommitTrans(ref res);
            } catch (Exception ex) {
                SetErr("Error in ResBlogRepo.Delete: " + ex.Message, CESEnum_ErrType.Customed);
                return false;
            } finally {
                EndTrans(res);
            }
        }


        /// <summary>
        /// Empty overrides required by BOSet; loading and saving go through the typed methods
        /// above.
        /// </summary>
        protected override void GetBO_() {
        }

        protected override void SetBO_() {
        }
    }
}
