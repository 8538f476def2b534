namespace Lorvinix.DBProxy.DBArmor
{
    /// <summary>statistics access object of an armor</summary>
    public abstract class DBArmorStatistics<T> where T : EntityBase, new()
    {
        protected DbArmorBase<T> mMgr;
        protected DBArmorStatistics(DbArmorBase<T> pMgr)
        {
            mMgr = pMgr;
        }
    }

    /// <summary>statistics over SQL Server (used for every database type)</summary>
    public class SqlDBArmorStatistics<T> : DBArmorStatistics<T> where T : EntityBase, new()
    {
        public SqlDBArmorStatistics(DbArmorBase<T> pMgr)
            : base(pMgr)
        {
        }
    }
}
