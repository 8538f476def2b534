/*
 * Creates a SQL Server database named with the time of day, using a table script generated from
 * LineMeter's attributes, then works on it through DbArmorBase. It inserts five rows, reads them
 * by key, by a named condition and page by page, then updates and deletes a row and lists the
 * rest. It ends by backing the database up to the temp folder and detaching it. The armor's
 * mCondition carries key and condition values from one call to the next, so where mCondition is
 * set and where clearCondition runs decides what each query returns.
 */
using System;
using System.Data.SqlClient;
using System.IO;
using Lorvinix.DBProxy.Common;
using Lorvinix.DBProxy.DBArmor;
using Lorvinix.DBProxy.DBManager;

namespace Lorvinix.DBProxy.Example
{
    /// <summary>one extruder line's meter reading</summary>
    [DBTable("LineMeter", "meter reading of a line")]
    public class LineMeter : EntityBase
    {
        [DBField(mAutoDefaultValue = true), DBKey]
        public int Id { get; set; }
        [DBField("LineName", 20), DBUnique]
        public string LineName { get; set; }
        /// <summary>
        /// Under the condition name "fast", Speed is compared with the Big compare type, which
        /// DBAgent writes as " &gt; ", against the Speed held in mCondition.
        /// </summary>
        [DBField, DBIndex, DBCondition("fast", CompareType.Big)]
        public double Speed { get; set; }
        [DBField(mAutoDefaultValue = true)]
        public DateTime Updated { get; set; }

        public override string ToString()
        {
            return string.Format("{0} {1} speed={2} updated={3:yyyy-MM-dd HH:mm:ss}", Id, LineName, Speed, Updated);
        }
    }

    /// <summary>
    /// Lorvinix.DBProxy as a caller uses it. Argument: SQL Server connection string (else env
    /// SUITE_SQL_CONNECTION, else the suite's local stand-in).
    /// </summary>
    static class Program
    {
        /// <summary>
        /// Joins the result code and the returned text with a space for the console lines.
        /// </summary>
        static string text(Lorvinix.ShareModule.HandleResult<string> pResult)
        {
            return pResult.mResult + " " + pResult.mValue;
        }

        static void Main(string[] args)
        {
            string tConn = args.Length > 0 ? args[0] : Environment.GetEnvironmentVariable("SUITE_SQL_CONNECTION");
            // An empty environment variable also falls through to the fixed connection string.
            if (string.IsNullOrEmpty(tConn))
            {
                tConn = "Data Source=127.0.0.1,14330;Initial Catalog=master;User ID=sa;Password=Suite#Test1";
            }
            // The suffix is the hour, minute and second, so 14:05:09 gives LorvinixExample140509.
            // Two runs in the same second would pick the same name.
            string tDb = "LorvinixExample" + DateTime.Now.ToString("HHmmss");
            SQLDBManager tManager = new SQLDBManager(tConn);

            // table script from the entity's attributes, run in the new database
            TableClass tTable = new TableClass(typeof(LineMeter), (DBTableAttribute)Attribute.GetCustomAttribute(typeof(LineMeter), typeof(DBTableAttribute)));
            Console.WriteLine("create database {0}: {1}", tDb, text(tManager.createDB(tDb, new TableCreate(tTable).getCreateSql(true))));
            Console.WriteLine("databases: " + string.Join(", ", tManager.getDatabaseList().ToArray()));

            // Keeps the server and credentials of tConn but points the catalog at the new
            // database.
            string tDbConn = new SqlConnectionStringBuilder(tConn) { InitialCatalog = tDb }.ConnectionString;
            using (DbArmorBase<LineMeter> tArmor = new DbArmorBase<LineMeter>(SupportDb.sqlServer, tDbConn))
            {
                // Speed is i times 10.5, so the rows hold 10.5, 21, 31.5, 42 and 52.5.
                for (int i = 1; i <= 5; i++)
                {
                    tArmor.insertAndSubmit(new LineMeter() { Id = i, LineName = "Line" + i, Speed = i * 10.5, Updated = DateTime.Now });
                }
                tArmor.mCondition.Id = 3;
                Console.WriteLine("by key 3: " + tArmor.mFunctions.getOneByKey());

                // Of the inserted speeds, only 31.5, 42 and 52.5 are above 30.
                tArmor.mCondition.Speed = 30;
                Console.WriteLine("speed > 30: " + string.Join("; ", tArmor.mFunctions.getListByCondition("fast")));

                // Drops the Id and Speed values set above, so the pages cover every row.
                tArmor.clearCondition();
                // With five rows and two per page, there are three pages.
                tArmor.mPageSize = 2;
                Console.WriteLine("page 1: " + string.Join("; ", tArmor.mFunctions.getFirstPage()));
                Console.WriteLine("page 2: " + string.Join("; ", tArmor.mFunctions.getNextPage()));

                LineMeter tMeter = tArmor.mFunctions.getOneByKey();
                tMeter.Speed = 99.9;
                Console.WriteLine("update 3: " + tArmor.updateAndSubmit(tMeter).mResult);
                Console.WriteLine("by key 3: " + tArmor.mFunctions.getOneByKey());
                Console.WriteLine("delete 3: " + tArmor.deleteAndSubmit(tMeter).mResult);
                tArmor.clearCondition();
                Console.WriteLine("rows left: " + string.Join("; ", tArmor.mFunctions.getAllList()));
            }

            // The backup file takes the database's name and goes in the user's temp folder.
            string tBackup = Path.Combine(Path.GetTempPath(), tDb + ".bak");
            Console.WriteLine("backup to {0}: {1}", tBackup, text(tManager.backUpDatabase(tDb, tBackup)));
            // pooled connections keep sessions in the database, which a detach refuses
            SqlConnection.ClearAllPools();
            Console.WriteLine("detach {0}: {1}", tDb, text(tManager.detachDatabase(tDb)));
            // Listing again shows whether the detached database has left the server's list.
            Console.WriteLine("databases: " + string.Join(", ", tManager.getDatabaseList().ToArray()));
        }
    }
}
