/*
 * Turns one TableClass into a SQL Server script that creates its table in the dbo schema.
 * getCreateSql walks the field list once, writing a column line per field and collecting key,
 * unique and index fields and default constraints. It then appends a clustered primary key, a
 * unique constraint, the defaults and one nonclustered index. While it runs it writes back into
 * each field's attribute: key, unique, identity and unset string columns become non-null, and the
 * handled Nullable types become nullable. The type helpers map CLR property types to SQL type
 * names.
 */
using Lorvinix.DBProxy.DBArmor;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace Lorvinix.DBProxy.DBManager
{
    public class TableCreate
    {
        /// <summary>
        /// 本表信息
        /// </summary>
        private TableClass _table;
        /// <summary>
        /// 所有字段
        /// </summary>
        private List<FieldEntity> _fields;
        /// <summary>
        /// 表创建构造表创建可以实例化这个类
        /// </summary>
        /// <param name="pTable"></param>
        public TableCreate(TableClass pTable)
        {
            _table = pTable;
            // The same list object as the table's, not a copy.
            _fields = pTable.mDBFieldList;
        }
        /// <summary>
        /// 获得SQL 脚本
        /// </summary>
        /// <param name="pExecute"></param>
        /// <returns></returns>
        public string getCreateSql(bool pExecute = false)
        {
            // With pExecute false a GO line follows each batch, for script tools; with true a
            // blank line is used instead, since GO is a tool separator, not T-SQL, and would fail
            // if the text were sent through a command. Defaults, unique and index text go into
            // separate builders and are spliced in after the column loop.
            StringBuilder createSQL = new StringBuilder();
            StringBuilder defaultValueSQL = new StringBuilder();
            StringBuilder indexSQL = new StringBuilder();
            StringBuilder uniqueSQL = new StringBuilder();
            // Supplies numeric suffixes for constraint names, so two calls on the same table can
            // give different names, e.g. PK_Users_42 one time and PK_Users_7 the next.
            Random randMaker = new Random();
            createSQL.AppendLine("SET ANSI_NULLS ON");
            if (pExecute == false)
                createSQL.AppendLine("GO");
            else
                createSQL.AppendLine();
            createSQL.AppendLine("SET QUOTED_IDENTIFIER ON");
            if (pExecute == false)
                createSQL.AppendLine("GO");
            else
                createSQL.AppendLine();
            createSQL.AppendLine("SET ANSI_PADDING ON");
            if (pExecute == false)
                createSQL.AppendLine("GO");
            else
                createSQL.AppendLine();
            // Columns follow in field-list order; every column line ends with a comma, and the
            // constraint lines or the closing parenthesis follow the last one.
            createSQL.AppendFormat("CREATE TABLE [dbo].[{0}](", _table.mTableName).AppendLine();
            List<FieldEntity> tKeys = new List<FieldEntity>();
            List<FieldEntity> tIndex = new List<FieldEntity>();
            List<FieldEntity> tUnique = new List<FieldEntity>();
            foreach (var p in _fields)
            {
                //关键字 不为 null
                if (p.mDBKey != null)
                {
                    // Key and unique columns are forced non-null here, before the type lookup
                    // below, which sets _AllowNull back to true for the Nullable types it handles.
                    p.mFieldAttr._AllowNull = false;
                }
                if (p.mUnique != null)
                {
                    p.mFieldAttr._AllowNull = false;
                }
                createSQL.AppendFormat("[{0}] ", p.mFieldName);
                // Aligns the type column: names shorter than 20 characters are padded to 20,
                // longer ones get one space, e.g. UserId (6 characters) gets 14.
                createSQL.Append(new string(' ', Math.Max(1, 20 - p.mFieldName.Length)));
                createSQL.AppendFormat(" [{0}]", getSqlFieldByDataType(p));
                // String length: int.MaxValue means nvarchar(Max), which is refused on a key
                // column; otherwise mLength, or 100 when unset, e.g. nvarchar(100).
                if (p.mFieldInfo.PropertyType == typeof(String))
                {
                    //长度为MAX时
                    if (p.mFieldAttr.mLength == int.MaxValue)
                    {
                        //主键不能设置为 MAX 所以 Key不能是MAX类型
                        if (p.mDBKey != null)
                        {
                            throw new DBCreateException("MAX字段不能作为关键字段");
                        }
                        else
                        {
                            createSQL.AppendFormat("(Max) ");
                        }
                    }
                    else
                    {
                        createSQL.AppendFormat("({0}) ", p.mFieldAttr.mLength ?? 100);
                    }
                    //默认不允许为空
                    if (!p.mFieldAttr._AllowNull.HasValue)
                    {
                        // A string column whose nullability is unset becomes non-null, and so also
                        // gets a default constraint below.
                        p.mFieldAttr._AllowNull = false;
                    }
                }
                else if (p.mFieldInfo.PropertyType == typeof(byte[]))
                {
                    // byte[] maps to binary with the given length or 100; char maps to nchar, with
                    // length 1 by default.
                    createSQL.AppendFormat("({0}) ", p.mFieldAttr.mLength ?? 100);
                }
                else if (p.mFieldInfo.PropertyType == typeof(char))
                {
                    createSQL.AppendFormat("({0}) ", p.mFieldAttr.mLength ?? 1);
                }
                else if (p.mFieldInfo.PropertyType == typeof(decimal))
                {
                    // Precision comes from mLength (1 when unset) and scale from mDecimalPlace,
                    // e.g. 18 and 2 give decimal(18,2).
                    createSQL.AppendFormat("({0},{1}) ", p.mFieldAttr.mLength ?? 1, p.mFieldAttr.mDecimalPlace);
                }
                //上述类型外主属性全部没有相应属性
                //自增长检查
                if (p.mFieldAttr.mAutoIdentity)
                {
                    // Identity is allowed only on the six signed and unsigned integer types; any
                    // other type stops the whole script with DBCreateException.
                    if (p.mFieldInfo.PropertyType != typeof(Int64) &&
                        p.mFieldInfo.PropertyType != typeof(Int32) &&
                        p.mFieldInfo.PropertyType != typeof(Int16) &&
                        p.mFieldInfo.PropertyType != typeof(UInt64) &&
                        p.mFieldInfo.PropertyType != typeof(UInt32) &&
                        p.mFieldInfo.PropertyType != typeof(UInt16)
                       )
                    {
                        throw new DBCreateException("自增长字段必须是整形类型");
                    }
                    //自增长字段必须为非空
                    p.mFieldAttr._AllowNull = false;
                    // Identity numbering starts at 1 and steps by 1.
                    createSQL.Append(" IDENTITY(1,1) ");
                }
                // Nullability still unset at this point is written as NOT NULL.
                createSQL.Append(p.mFieldAttr._AllowNull.GetValueOrDefault(false) ? " NULL " : " NOT NULL ");
                //创建唯一       
                if (p.mUnique != null)
                {
                    tUnique.Add(p);
                }
                createSQL.AppendLine(",");
                //主键
                if (p.mDBKey != null)
                {
                    tKeys.Add(p);
                }
                //索引
                if (p.mDBIndex != null)
                {
                    tIndex.Add(p);
                }
                //填充默认值
                if (p.mFieldAttr._AllowNull == false && !p.mFieldAttr.mAutoIdentity)
                {
                    // Each column that is explicitly non-null and not an identity gets a default
                    // constraint named DF_table_column, e.g. DF_Users_Name DEFAULT (N''). An unset
                    // _AllowNull does not equal false, so such a column is written NOT NULL above
                    // but gets no default here.
                    defaultValueSQL.AppendFormat("ALTER TABLE [dbo].[{0}] ADD  CONSTRAINT [DF_{0}_{1}]  DEFAULT ({2}) FOR [{1}]", _table.mTableName, p.mFieldName, getDefaultValueByDataType(p)).AppendLine();
                }
            }
            //处理主键
            if (tKeys.Count > 0)
            {
                // All key fields form one composite clustered key in field order; the suffix runs
                // from 1 to 99, because Next excludes its upper bound.
                createSQL.AppendFormat("CONSTRAINT [PK_{0}_{1}] PRIMARY KEY CLUSTERED", _table.mTableName, randMaker.Next(1, 100));
                createSQL.AppendLine("(");
                for (int i = 0; i < tKeys.Count; i++)
                {
                    createSQL.AppendFormat("[{0}] ASC", tKeys[i].mFieldName);
                    if (i == tKeys.Count - 1) createSQL.AppendLine();
                    else createSQL.AppendLine(",");
                }
                createSQL.Append(")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]");
            }
            //处理Unique
            if (tUnique.Count > 0)
            {
                // All unique fields share one composite constraint rather than one each; the comma
                // separates it from the key constraint when both exist. Its suffix runs from 1 to
                // 999.
                if (tKeys.Count > 0) { createSQL.AppendLine(","); }
                uniqueSQL.AppendFormat("CONSTRAINT [UQ__{0}__{1}] UNIQUE NONCLUSTERED  ", _table.mTableName, randMaker.Next(1, 1000));
                uniqueSQL.AppendLine("(");
                for (int i = 0; i < tUnique.Count; i++)
                {
                    uniqueSQL.AppendFormat("[{0}] ASC", tUnique[i].mFieldName);
                    if (i == tUnique.Count - 1) uniqueSQL.AppendLine();
                    else uniqueSQL.AppendLine(",");
                }
                uniqueSQL.AppendFormat(")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]");
                createSQL.AppendLine(uniqueSQL.ToString());
            }
            else
            {
                //需要给出符合规范的换行
                createSQL.AppendLine("");
            }
            createSQL.AppendLine(") ON [PRIMARY]");
            if (pExecute == false)
                createSQL.AppendLine("GO");
            else
                createSQL.AppendLine();
            // ANSI_PADDING is switched back off once the table exists, undoing the setting from
            // the top of the script.
            createSQL.AppendLine("SET ANSI_PADDING OFF");
            if (pExecute == false)
                createSQL.AppendLine("GO");
            else
                createSQL.AppendLine();
            // Defaults are added with ALTER TABLE after the CREATE batch, as they name the
            // finished table.
            createSQL.AppendLine(defaultValueSQL.ToString());
            // All index fields share one nonclustered index, each column ASC or DESC from its mASC
            // flag; the name's suffix, 1 to 99, comes from a separate Random.
            if (tIndex.Count > 0)
            {
                // In execute mode the blank line goes straight into createSQL, which places it
                // before the index text just the same.
                if (pExecute == false)
                    indexSQL.AppendLine("GO");
                else
                    createSQL.AppendLine();
                indexSQL.AppendFormat("CREATE NONCLUSTERED INDEX [IX_{0}_{1}] ON [dbo].[{0}] ", _table.mTableName, new Random().Next(1, 100));
                indexSQL.AppendLine("(");
                for (int i = 0; i < tIndex.Count; i++)
                {
                    indexSQL.AppendFormat("[{0}] {1}", tIndex[i].mFieldName, tIndex[i].mDBIndex.mASC ? "ASC" : "DESC");
                    if (i == tIndex.Count - 1) indexSQL.AppendLine();
                    else indexSQL.AppendLine(",");
                }
                indexSQL.AppendFormat(")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]");
                if (pExecute == false)
                    indexSQL.AppendLine().AppendLine("GO");
                else
                    indexSQL.AppendLine();
                createSQL.AppendLine(indexSQL.ToString());
            }
            return createSQL.ToString();
        }
        /// <summary>
        /// 得到字段的默认值
        /// </summary>
        /// <param name="pField"></param>
        /// <returns></returns>
        private string getDefaultValueByDataType(FieldEntity pField)
        {
            //检查是否要AutoDefault
            if (pField.mFieldAttr.mAutoDefaultValue || pField.mFieldAttr.mDefaultValue == null)
            {
                // The fixed-value branch is taken whenever mAutoDefaultValue is set, even if a
                // default value is also given; each type is tested in turn, and a type that
                // matches none falls through to the last return.
                if (pField.mFieldInfo.PropertyType == typeof(String))
                {
                    // With AutoDefault, or with no default value set, these types get a fixed
                    // default: an empty string, 0, the current date or a new GUID.
                    return "N''";
                }
                else if (pField.mFieldInfo.PropertyType.IsEnum)
                {
                    // An enum defaults to 0 whatever its underlying type, as its column is an
                    // integer type.
                    return "0";
                }
                else if (pField.mFieldInfo.PropertyType == typeof(DateTime))
                {
                    return "getdate()";
                }
                else if (pField.mFieldInfo.PropertyType == typeof(Guid))
                {
                    return "newid()";
                }
                else if (pField.mFieldInfo.PropertyType == typeof(Int64))
                {
                    return "0";
                }
                else if (pField.mFieldInfo.PropertyType == typeof(Int32))
                {
                    return "0";
                }
                else if (pField.mFieldInfo.PropertyType == typeof(Int16))
                {
                    return "0";
                }
                else if (pField.mFieldInfo.PropertyType == typeof(Byte))
                {
                    return "0";
                }
                else if (pField.mFieldInfo.PropertyType == typeof(Double))
                {
                    return "0.0";
                }
                else if (pField.mFieldInfo.PropertyType == typeof(Single))
                {
                    return "0.0";
                }
                else if (pField.mFieldInfo.PropertyType == typeof(Decimal))
                {
                    return "0.0";
                }
                else if (pField.mFieldInfo.PropertyType == typeof(Boolean))
                {
                    // A bit column takes 0, which is false.
                    return "0";
                }
                else if (pField.mFieldInfo.PropertyType == typeof(Char))
                {
                    return "N''";
                }
            }
            else
            {
                // A given default is written as text: strings and chars inside N'...', everything
                // else as is, e.g. default abc gives N'abc' and default 5 gives 5.
                if (pField.mFieldInfo.PropertyType == typeof(String) || pField.mFieldInfo.PropertyType == typeof(Char))
                {
                    return string.Format("N'{0}'", pField.mFieldAttr.mDefaultValue);
                }
                else
                {
                    return string.Format("{0}", pField.mFieldAttr.mDefaultValue);
                }
            }
            // Reached only for types not listed above, with AutoDefault or with no default value;
            // the raw mDefaultValue is returned and may be null.
            return pField.mFieldAttr.mDefaultValue;
        }
        /// <summary>
        /// 类型转换返回SQL类型
        /// </summary>
        /// <param name="pField"></param>
        /// <returns></returns>
        private string getSqlFieldByDataType(FieldEntity pField)
        {
            //处理UInt16 向下降一级
            if (pField.mFieldInfo.PropertyType == typeof(UInt16))
            {
                // Checks the unsigned types first, then the Nullable ones, then the plain type.
                // Each unsigned type takes the signed SQL type of the same width, which holds
                // values only up to the signed maximum, e.g. smallint goes up to 32767 for a
                // UInt16.
                return getSqlFieldByType(typeof(Int16), false);
            }
            //处理UInt32
            if (pField.mFieldInfo.PropertyType == typeof(UInt32))
            {
                return getSqlFieldByType(typeof(Int32), false);
            }
            //处理UInt64
            if (pField.mFieldInfo.PropertyType == typeof(UInt64))
            {
                return getSqlFieldByType(typeof(Int64), false);
            }
            //处理Nullable<Int32>
            if (pField.mFieldInfo.PropertyType == typeof(Nullable<Int32>))
            {
                // Each handled Nullable type sets _AllowNull to true, overriding any earlier
                // setting for this field, then uses the type it wraps.
                pField.mFieldAttr._AllowNull = true;
                return getSqlFieldByType(typeof(Int32), false);
            }
            //处理Nullable<DateTime>
            if (pField.mFieldInfo.PropertyType == typeof(Nullable<DateTime>))
            {
                pField.mFieldAttr._AllowNull = true;
                return getSqlFieldByType(typeof(DateTime), false);
            }
            //处理Nullable<Boolean>
            if (pField.mFieldInfo.PropertyType == typeof(Nullable<Boolean>))
            {
                pField.mFieldAttr._AllowNull = true;
                return getSqlFieldByType(typeof(Boolean), false);
            }
            //处理Nullable<Int64>
            if (pField.mFieldInfo.PropertyType == typeof(Nullable<Int64>))
            {
                pField.mFieldAttr._AllowNull = true;
                return getSqlFieldByType(typeof(Int64), false);
            }
            //处理Nullable<Double>
            if (pField.mFieldInfo.PropertyType == typeof(Nullable<Double>))
            {
                pField.mFieldAttr._AllowNull = true;
                // With mNeedPrecision a nullable double becomes money, and a nullable single below
                // becomes smallmoney.
                if (pField.mFieldAttr.mNeedPrecision)
                {
                    return getSqlFieldByType(typeof(Double), true);
                }
                return getSqlFieldByType(typeof(Double), false);
            }
            //处理Nullable<Float>
            if (pField.mFieldInfo.PropertyType == typeof(Nullable<Single>))
            {
                pField.mFieldAttr._AllowNull = true;
                if (pField.mFieldAttr.mNeedPrecision)
                {
                    return getSqlFieldByType(typeof(Single), true);
                }
                return getSqlFieldByType(typeof(Single), false);
            }
            //处理Nullable<Short>
            if (pField.mFieldInfo.PropertyType == typeof(Nullable<Int16>))
            {
                pField.mFieldAttr._AllowNull = true;
                return getSqlFieldByType(typeof(Int16), false);
            }
            //处理Nullable<Byte>
            if (pField.mFieldInfo.PropertyType == typeof(Nullable<Byte>))
            {
                pField.mFieldAttr._AllowNull = true;
                return getSqlFieldByType(typeof(Byte), false);
            }
            //处理Nullable<Guid>
            if (pField.mFieldInfo.PropertyType == typeof(Nullable<Guid>))
            {
                pField.mFieldAttr._AllowNull = true;
                return getSqlFieldByType(typeof(Guid), false);
            }
            //处理Nullable<Decimal>
            if (pField.mFieldInfo.PropertyType == typeof(Nullable<Decimal>))
            {
                pField.mFieldAttr._AllowNull = true;
                // money, since only a plain decimal column is given its precision and scale
                return getSqlFieldByType(typeof(Decimal), true);
            }
            // Every other type goes to the plain lookup; mNeedPrecision changes only Double,
            // Single and Decimal there.
            if (pField.mFieldAttr.mNeedPrecision)
            {
                return getSqlFieldByType(pField.mFieldInfo.PropertyType, true);
            }
            // A Nullable type not handled above, such as Nullable<Char>, matches nothing in the
            // lookup and becomes nvarchar.
            return getSqlFieldByType(pField.mFieldInfo.PropertyType, false);
        }

        private string getSqlFieldByType(Type pType, bool pNeedPrecision = false)
        {
            //处理枚举
            if (pType.IsEnum)
            {
                // An enum uses its underlying integer type, e.g. an enum based on byte becomes
                // tinyint and a default int-based one becomes int.
                return getSqlFieldByType(Enum.GetUnderlyingType(pType), false);
            }
            if (pType == typeof(Int32))
            {
                return "int";
            }
            if (pType == typeof(String))
            {
                return "nvarchar";
            }
            if (pType == typeof(Char))
            {
                return "nchar";
            }
            if (pType == typeof(DateTime))
            {
                return "datetime";
            }
            if (pType == typeof(Boolean))
            {
                return "bit";
            }
            if (pType == typeof(Int64))
            {
                return "bigint";
            }
            if (pType == typeof(Byte[]))
            {
                return "binary";
            }
            if (pType == typeof(Double))
            {
                // money and smallmoney are fixed-point SQL types with four decimal places; float
                // and real are the floating-point ones.
                return pNeedPrecision ? "money" : "float";
            }
            if (pType == typeof(Single))
            {
                return pNeedPrecision ? "smallmoney" : "real";
            }
            if (pType == typeof(Int16))
            {
                return "smallint";
            }
            if (pType == typeof(Byte))
            {
                return "tinyint";
            }
            if (pType == typeof(Guid))
            {
                return "uniqueidentifier";
            }
            if (pType == typeof(Decimal))
            {
                // decimal takes the precision and scale the column definition adds; pNeedPrecision
                // gives money, which takes none.
                return pNeedPrecision ? "money" : "decimal";
            }
            // Any type not matched above, e.g. a class type or an unhandled Nullable, is written
            // as nvarchar.
            return "nvarchar";
        }
    }
}
