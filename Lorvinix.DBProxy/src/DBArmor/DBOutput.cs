namespace Lorvinix.DBProxy.DBArmor
{
    /// <summary>output object of an armor; holds the armor it writes out for</summary>
    public class DBOutput<T> where T : EntityBase, new()
    {
        protected DbArmorBase<T> mMgr;
        public DBOutput(DbArmorBase<T> pMgr)
        {
            mMgr = pMgr;
        }
    }
}
