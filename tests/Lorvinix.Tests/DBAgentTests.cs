using System;
using System.Data;
using System.Globalization;
using System.Linq;
using System.Threading;
using Lorvinix.DBProxy;
using Xunit;

namespace Lorvinix.Tests
{
    /// <summary>SqlAgent against the SQL Server stand-in (SUITE_SQL_CONNECTION).</summary>
    public class DBAgentTests
    {
        static readonly string Conn = Environment.GetEnvironmentVariable("SUITE_SQL_CONNECTION")
            ?? "Data Source=127.0.0.1,14330;Initial Catalog=master;User ID=sa;Password=Suite#Test1";

        static string newTable()
        {
            // The name is "TAgent" plus the first 10 hex characters of a new GUID, which is unique
            // enough for one table per test.
            var lName = "TAgent" + Guid.NewGuid().ToString("N").Substring(0, 10);
            using (var a = new SqlAgent(Conn))
                a.executeNonQuery("CREATE TABLE " + lName + " (fID int IDENTITY(1,1) NOT NULL PRIMARY KEY, fName nvarchar(20) NULL, fValue float NULL, fSaveTime datetime NULL)");
            return lName;
        }

        static int count(string pTable)
        {
            using (var a = new SqlAgent(Conn))
            {
                a.objectName = pTable;
                return a.getCount();
            }
        }

        static void insertRows(SqlAgent a, string pTable, params object[] pNameValues)
        {
            a.objectName = pTable;
            for (int i = 0; i < pNameValues.Length; i += 2)
            {
                // Without clearing, the previous row's parameters would be added again to the next
                // insert.
                a.clearParameter();
                a.addParameterObject("fName", pNameValues[i], true);
                a.addParameterNumber("fValue", pNameValues[i + 1]);
                a.insert();
            }
        }

        [Fact]
        public void InsertedRowsReadBackWithConditionTopAndOrder()
        {
            var t = newTable();
            using (var a = new SqlAgent(Conn))
            {
                // The values 1.0, 2.5, 3.5 and 0.5, with the name O'c checking that a quote inside
                // a value survives.
                insertRows(a, t, "a", 1.0, "b", 2.5, "O'c", 3.5, "d", 0.5);
                a.clearAll();
                a.mTopAmount = 2;
                a.addSelect("fName");
                // Only rows with fValue strictly above 1.0 pass: 2.5 and 3.5. The row with exactly
                // 1.0 is left out.
                a.addCondition2("fValue", CompareType.Big, 1.0);
                a.addOrder("fValue", false, 0);
                var lRows = a.select(t).Rows.Cast<DataRow>().Select(r => (string)r["fName"]);
                // The rows are ordered by fValue descending and limited to the top 2, giving 3.5
                // ("O'c") and then 2.5 ("b").
                Assert.Equal(new[] { "O'c", "b" }, lRows);
            }
        }

        [Fact]
        public void GetCountCountsRowsOrGroups()
        {
            var t = newTable();
            using (var a = new SqlAgent(Conn))
            {
                insertRows(a, t, "a", 1.0, "b", 2.0, "b", 3.0, "c", 4.0);
                a.clearAll();
                a.addCondition2("fValue", CompareType.mLowerThan, 4.0);
                // fValue below 4.0 leaves a, b and b, which is 3 rows.
                Assert.Equal(3, a.getCount());
                a.groupList.Add("fName");
                // Grouped by fName, those three rows form the groups a and b, so the count becomes
                // 2.
                Assert.Equal(2, a.getCount());
            }
        }

        [Fact]
        public void FailingBatchRollsBackAndCarriesTheFailingSql()
        {
            var t = newTable();
            var lBad = "INSERT INTO " + t + " (fNoSuchColumn) VALUES (1)";
            using (var a = new SqlAgent(Conn))
            {
                a.addParameterNumber("fValue", 1);
                a.addSqlString(a.createInsert(t));
                a.addSqlString(lBad);
                a.addSqlString(a.createInsert(t));
                // The three statements run as one transaction. The second fails on an unknown
                // column, and the exception carries that statement's text.
                var ex = Assert.Throws<DBProxyException>(() => a.executeSqlString(true));
                Assert.Equal(lBad, ex.mSql);
            }
            // An empty table shows that the first insert, which ran before the failure, was rolled
            // back.
            Assert.Equal(0, count(t));
        }

        [Fact]
        public void KeptInsertTextRunLaterStoresTheValues()
        {
            var t = newTable();
            var lCulture = Thread.CurrentThread.CurrentCulture;
            string lKept;
            // DBWriter's path: the text is kept while busy and run on a later tick by another agent.
            Thread.CurrentThread.CurrentCulture = new CultureInfo("de-DE");
            try
            {
                var a = new SqlAgent(Conn);
                a.clearParameter();
                a.addParameterNumber("fValue", (decimal?)12.5m, "fValue");
                a.addParameterObject("fSaveTime", new DateTime(2026, 1, 2, 3, 4, 5), false);
                a.addSqlString(a.createInsert(t));
                lKept = a.getSqlString();
            }
            finally
            {
                // The culture is restored before agent b runs, so only the building of the text
                // happens under de-DE.
                Thread.CurrentThread.CurrentCulture = lCulture;
            }
            using (var b = new SqlAgent(Conn))
            {
                b.clearParameter();
                b.addSqlString(lKept, true);
                b.executeSqlString(true, true);
                b.objectName = t;
                b.addSelect("fValue");
                b.addSelect("fSaveTime");
                Assert.True(b.selectOne());
                Assert.Equal(12.5, Convert.ToDouble(b["fValue"]));
                Assert.Equal(new DateTime(2026, 1, 2, 3, 4, 5), (DateTime)b["fSaveTime"]);
            }
        }
    }
}
