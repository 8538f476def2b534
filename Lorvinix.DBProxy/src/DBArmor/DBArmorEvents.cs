using System;
using System.Data;

namespace Lorvinix.DBProxy.DBArmor
{
    /// <summary>raised by the armor after it wrote data; mChangedEntity is null for multi-row changes</summary>
    public class DADataAutoChangedEventArgs : EventArgs
    {
        public DataRowState mChangedState { get; private set; }
        public EntityBase mChangedEntity { get; private set; }
        public DADataAutoChangedEventArgs(DataRowState pChangedState, EntityBase pChangedEntity = null)
        {
            mChangedState = pChangedState;
            mChangedEntity = pChangedEntity;
        }
    }

    /// <summary>raised when a caller (business logic layer) reports a change of data state</summary>
    public class DADataManualChangedEventArgs : EventArgs
    {
        public DataRowState mChangedState { get; private set; }
        public DADataManualChangedEventArgs(DataRowState pChangedState)
        {
            mChangedState = pChangedState;
        }
    }

    /// <summary>
    /// Link class (marked DBLink) run with an armor's writes and reads: pLinkSender is the armor,
    /// pLinkData the entity, pTrans the armor's transaction. linkDeleteCheck returns a refusal
    /// message, or empty to allow the delete.
    /// </summary>
    public interface IDBLink : IDisposable
    {
        void linkInsert(object pLinkSender, object pLinkData, System.Data.IDbTransaction pTrans);
        void linkUpdate(object pLinkSender, object pLinkData, System.Data.IDbTransaction pTrans);
        void linkDelete(object pLinkSender, object pLinkData, System.Data.IDbTransaction pTrans);
        void linkSelect(object pLinkSender, object pLinkData, System.Data.IDbTransaction pTrans);
        string linkDeleteCheck(object pLinkSender, object pLinkData, System.Data.IDbTransaction pTrans);
    }
}
