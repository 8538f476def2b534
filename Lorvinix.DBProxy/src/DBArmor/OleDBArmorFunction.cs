using System.Collections.Generic;

namespace Lorvinix.DBProxy.DBArmor
{
    /// <summary>
    /// Entity reads for Access/OLE DB: as on SQL Server except paging, since Access has no
    /// OFFSET/FETCH: TOP takes the rows up to the page's end and the rows before it are skipped.
    /// </summary>
    public class OleDBArmorFunction<T> : SqlDBArmorFunction<T> where T : EntityBase, new()
    {
        public OleDBArmorFunction(DbArmorBase<T> pMgr)
            : base(pMgr)
        {
        }

        public override List<T> getPageListByOuterCondition(string pSubsetName = "")
        {
            if (mMgr.mDBAgent.pageSize <= 0) return getListByCondition("", pSubsetName);
            mMgr.addSelectFromData(pSubsetName);
            int tSkip = mMgr.mDBAgent.pageNow * mMgr.mDBAgent.pageSize;
            int tTop = mMgr.mDBAgent.mTopAmount;
            mMgr.mDBAgent.mTopAmount = tSkip + mMgr.mDBAgent.pageSize;
            try
            {
                return load(mMgr.mDBAgent.read(mMgr.mTableName), tSkip, mMgr.mDBAgent.pageSize, pSubsetName);
            }
            finally
            {
                mMgr.mDBAgent.mTopAmount = tTop;
            }
        }
    }
}
