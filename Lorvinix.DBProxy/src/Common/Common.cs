using System;
using System.Security;
using System.Security.Permissions;

namespace Lorvinix.DBProxy.Common
{
    /// <summary>
    /// How addValueParamterWithInternal writes a value: normal = as a command parameter,
    /// DBFunction = the value is an SQL expression (for example getdate()) written as is.
    /// </summary>
    public enum ParameterType
    {
        normal,
        DBFunction
    }

    /// <summary>maps an entity class to a database view: read only</summary>
    [AttributeUsage(AttributeTargets.Class, Inherited = true)]
    public class DBViewAttribute : Attribute
    {
        public string mTableName { get; set; }
        public DBViewAttribute(string pTableName)
        {
            mTableName = pTableName;
        }
    }

    /// <summary>orders selects by this column; mIndex gives the place among several order columns</summary>
    [AttributeUsage(AttributeTargets.Property, Inherited = true)]
    public class DBOrderAttribute : Attribute
    {
        public bool mASC { get; set; }
        public int mIndex { get; set; }
        public DBOrderAttribute(bool pASC = true, int pIndex = 0)
        {
            mASC = pASC;
            mIndex = pIndex;
        }
    }

    /// <summary>the column belongs to the named read subset (a property may be in several)</summary>
    [AttributeUsage(AttributeTargets.Property, Inherited = true, AllowMultiple = true)]
    public class DBReadSubsetAttribute : Attribute
    {
        public string mSubsetName { get; set; }
        public DBReadSubsetAttribute(string pSubsetName)
        {
            mSubsetName = pSubsetName;
        }
    }

    /// <summary>
    /// Named condition on the column: compared with mValue when set, otherwise with the value
    /// held in the armor's mCondition (and mConditionFellow for Between).
    /// </summary>
    [AttributeUsage(AttributeTargets.Property, Inherited = true, AllowMultiple = true)]
    public class DBConditionAttribute : Attribute
    {
        public string mConditionName { get; set; }
        public CompareType mCompareType { get; set; }
        public string mValue { get; set; }
        public DBConditionAttribute(string pConditionName, CompareType pCompareType = CompareType.Equal, string pValue = null)
        {
            mConditionName = pConditionName;
            mCompareType = pCompareType;
            mValue = pValue;
        }
    }

    /// <summary>the column is written by the named multi-row update, with mDefaultData's value</summary>
    [AttributeUsage(AttributeTargets.Property, Inherited = true)]
    public class DBUpdateMultiAttribute : Attribute
    {
        public string mMultiUpdateName { get; set; }
        public DBUpdateMultiAttribute(string pMultiUpdateName = "")
        {
            mMultiUpdateName = pMultiUpdateName;
        }
    }

    /// <summary>the column's value decides which entity getEmptyData creates for a loaded row</summary>
    [AttributeUsage(AttributeTargets.Property, Inherited = true)]
    public class DBDataCreatorAttribute : Attribute
    {
    }

    /// <summary>
    /// Marks a class (implementing IDBLink, with a public parameterless constructor) whose link
    /// methods run with the armor type mLinkType's insert, update, delete and select.
    /// </summary>
    [AttributeUsage(AttributeTargets.Class, Inherited = true, AllowMultiple = true)]
    public class DBLinkAttribute : Attribute
    {
        public Type mLinkType { get; set; }
        public DBLinkAttribute(Type pLinkType)
        {
            mLinkType = pLinkType;
        }
    }

    public class DBArmorException : Exception
    {
        public DBArmorException(string pMessage)
            : base(pMessage)
        {
        }
    }

    /// <summary>
    /// The library's strong-name check: demands that the callers carry this library's strong name
    /// (StrongNameIdentityPermission); false when the demand is refused.
    /// </summary>
    public static class MyStrongNamePermission
    {
        const string cPublicKey = "0024000004800000940000000602000000240000525341310004000001000100ddf92244c726a498374b033ab3eecd236708a4a7c8840a266f4b7442c703aa9802431feb24911f883fb374cdfefee9d831130558b07a9b7e12ffdb6cd2856b87e73330838979cb1eb2b0f83fb10f25d711f331dbedf92a9a5c614480fe918cfd39a7926a62555def8cb3bda39f2639d99a86bef8f4836a877449bff2626192af";
        public static bool strongNamePermission()
        {
            byte[] tKey = new byte[cPublicKey.Length / 2];
            for (int i = 0; i < tKey.Length; i++)
            {
                tKey[i] = Convert.ToByte(cPublicKey.Substring(i * 2, 2), 16);
            }
            try
            {
                new StrongNameIdentityPermission(new StrongNamePublicKeyBlob(tKey), null, null).Demand();
                return true;
            }
            catch (SecurityException)
            {
                return false;
            }
        }
    }
}
