using System;

namespace Lorvinix.DBProxy.DBArmor
{
    /// <summary>
    /// Maps an entity class to a database table. With mJoinParent the class is stored in two
    /// tables: its own and the table of its direct base class, joined by the key fields.
    /// </summary>
    [AttributeUsage(AttributeTargets.Class, Inherited = true)]
    public class DBTableAttribute : Attribute
    {
        public string mTableName { get; set; }
        public string mTableDesction { get; set; }
        /// <summary>keep a snapshot of loaded rows so updates write only changed fields</summary>
        public bool mUseOriginalValue { get; set; }
        /// <summary>the base class supplies a second (parent) table</summary>
        public bool mJoinParent { get; set; }
        /// <summary>parent-table column the key joins to; empty = the key field names</summary>
        public string mJoinTarget { get; set; }
        public DBTableAttribute(string pTableName, string pTableDesction = "")
        {
            mTableName = pTableName;
            mTableDesction = pTableDesction;
        }
    }

    /// <summary>
    /// Maps a property to a column. An empty mDBFiledName means the property name.
    /// </summary>
    [AttributeUsage(AttributeTargets.Property, Inherited = true)]
    public class DBFieldAttribute : Attribute
    {
        public string mDBFiledName { get; set; }
        /// <summary>field description</summary>
        public string mInfo { get; set; }
        /// <summary>column length (string, binary, char) or precision (decimal); int.MaxValue = MAX; null = type default</summary>
        public int? mLength;
        public int mDecimalPlace { get; set; }
        /// <summary>double/float columns become money/smallmoney</summary>
        public bool mNeedPrecision { get; set; }
        /// <summary>identity column: the database supplies the value, it is never written</summary>
        public bool mAutoIdentity { get; set; }
        /// <summary>never written by insert or update</summary>
        public bool mReadonly { get; set; }
        /// <summary>written by insert only, never updated</summary>
        public bool mInsertonly { get; set; }
        /// <summary>the written value is the SQL expression mDBFunctionExpression</summary>
        public bool mIsDBFunction { get; set; }
        public string mDBFunctionExpression { get; set; }
        /// <summary>the default constraint takes the type's natural default instead of mDefaultValue</summary>
        public bool mAutoDefaultValue { get; set; }
        public string mDefaultValue { get; set; }
        /// <summary>null while the attribute leaves nullability open</summary>
        public bool? _AllowNull;
        public bool mAllowNull { get { return _AllowNull.GetValueOrDefault(false); } set { _AllowNull = value; } }
        public DBFieldAttribute(string pDBFiledName = "", string pInfo = "")
        {
            mDBFiledName = pDBFiledName;
            mInfo = pInfo;
        }
        public DBFieldAttribute(string pDBFiledName, int pLength, string pInfo = "")
            : this(pDBFiledName, pInfo)
        {
            mLength = pLength;
        }
    }

    /// <summary>primary key column (part of a composite key when several properties carry it)</summary>
    [AttributeUsage(AttributeTargets.Property, Inherited = true)]
    public class DBKeyAttribute : Attribute
    {
    }

    /// <summary>column of the table's nonclustered index</summary>
    [AttributeUsage(AttributeTargets.Property, Inherited = true)]
    public class DBIndexAttribute : Attribute
    {
        public bool mASC { get; set; }
        public DBIndexAttribute(bool pASC = true)
        {
            mASC = pASC;
        }
    }

    /// <summary>column of the table's unique constraint</summary>
    [AttributeUsage(AttributeTargets.Property, Inherited = true)]
    public class DBUniqueAttribute : Attribute
    {
    }
}
