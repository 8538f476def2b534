/*
 * Reads a class annotated for the database into a table description. The table name and
 * description come from its DBTableAttribute, and each public property carrying DBFieldAttribute
 * becomes a FieldEntity. That property's key, index and unique attributes are attached to the same
 * entity and stay null when absent. TableCreate turns the resulting mDBFieldList into column
 * definitions, in the order reflection returned the properties.
 */
using Lorvinix.DBProxy.DBArmor;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;

namespace Lorvinix.DBProxy.DBManager
{
    public class TableClass
    {
        /// <summary>
        /// 本表信息
        /// </summary>
        private DBTableAttribute _tableAttr;
        /// <summary>
        /// 类型
        /// </summary>
        private Type _classType;
        /// <summary>
        /// 表说明
        /// </summary>
        public string mDescribe
        { get; set; }
        /// <summary>
        /// 表名
        /// </summary>
        public string mTableName
        { get; set; }
        /// <summary>
        /// 类名称
        /// </summary>
        public string mClassName
        { get; set; }

        public string mSql
        { get; set; }

        /// <summary>
        /// Pads the table name with spaces to 40 characters before the description, e.g. Users gets
        /// 35 spaces; names of 40 or more characters get none.
        /// </summary>
        public override string ToString()
        {
            return mTableName + new string(' ', Math.Max(0, 40 - mTableName.Length)) + mDescribe;
        }
        /// <summary>
        /// 本表的字段
        /// </summary>
        public List<FieldEntity> mDBFieldList = new List<FieldEntity>();
        /// <summary>
        /// Table构造
        /// </summary>
        /// <param name="pType"></param>
        /// <param name="pTableAttr"></param>
        public TableClass(Type pType, DBTableAttribute pTableAttr)
        {
            this.mTableName = pTableAttr.mTableName;
            this.mClassName = pType.Name;
            this.mDescribe = pTableAttr.mTableDesction;
            this._tableAttr = pTableAttr;
            this._classType = pType;
            //加载属性
            loadField(pType, pTableAttr);
        }
        /// <summary>
        /// 加载所有字段
        /// </summary>
        /// <param name="pType"></param>
        /// <param name="pTableAttr"></param>
        private void loadField(Type pType, DBTableAttribute pTableAttr)
        {
            // GetProperties without flags returns public properties only, so non-public annotated
            // properties are skipped.
            PropertyInfo[] pros = pType.GetProperties();
            if (pros == null || pros.Length == 0)
            {
                return;
            }
            foreach (var p in pros)
            {
                // A property without DBFieldAttribute is skipped even if it carries key, index or
                // unique attributes.
                if (!p.IsDefined(typeof(DBFieldAttribute), true))
                {
                    continue;
                }
                //检测是否有DBField
                DBFieldAttribute dbField = System.Attribute.GetCustomAttribute(p, typeof(DBFieldAttribute)) as DBFieldAttribute;
                //如果存在 这可以解析了
                FieldEntity fField = new FieldEntity();
                //判断是否为关键字 加入对应的列表
                if (p.IsDefined(typeof(DBKeyAttribute), true))
                {
                    fField.mDBKey = System.Attribute.GetCustomAttribute(p, typeof(DBKeyAttribute)) as DBKeyAttribute;
                }
                if (p.IsDefined(typeof(DBIndexAttribute), true))
                {
                    fField.mDBIndex = System.Attribute.GetCustomAttribute(p, typeof(DBIndexAttribute)) as DBIndexAttribute;
                }
                if (p.IsDefined(typeof(DBUniqueAttribute), true))
                {
                    fField.mUnique = System.Attribute.GetCustomAttribute(p, typeof(DBUniqueAttribute)) as DBUniqueAttribute;
                }
                // The entity keeps the PropertyInfo, whose PropertyType later decides the SQL
                // column type.
                fField.mFieldAttr = dbField;
                fField.mFieldInfo = p;
                //添加
                mDBFieldList.Add(fField);
            }
        }
    }
}
