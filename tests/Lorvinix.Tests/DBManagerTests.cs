/*
 * Exercises database administration helpers against a live SQL Server reached through the
 * connection string shared with DBArmorTests. Each test names its databases and logins with a GUID
 * suffix, so repeated runs don't meet leftovers. The first test chains create, list, back up,
 * detach and reattach on one database, then reads back the row its creation script inserted. The
 * others cover SQL logins, ending sessions, session ids and counts, and copying a DataTable into a
 * freshly made entity table. Pooling is cleared or turned off wherever a lingering pooled session
 * would change the outcome.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.IO;
using System.Linq;
using Lorvinix.DBProxy;
using Lorvinix.DBProxy.DBArmor;
using Lorvinix.DBProxy.DBManager;
using Lorvinix.ShareModule;
using Xunit;

namespace Lorvinix.Tests
{
    /// <summary>SQLDBManager, SQLUserManager, SqlManager and XSDHelper against the SQL Server stand-in</summary>
    public class DBManagerTests
    {
        static string Conn { get { return DBArmorTests.Conn; } }

        /// <summary>
        /// Appends the first 8 hex characters of a dashless GUID, e.g. "LxMgr" plus "3f9a0c1e".
        /// </summary>
        static string unique(string pPrefix)
        {
            return pPrefix + Guid.NewGuid().ToString("N").Substring(0, 8);
        }

        /// <summary>
        /// Entity over ArmorXsdRow with key Id and a nullable Name, the same two columns the
        /// DataTable in the XSD test carries.
        /// </summary>
        [DBTable("ArmorXsdRow")]
        public class XsdRow : EntityBase
        {
            [DBField(mAutoDefaultValue = true), DBKey]
            public int Id { get; set; }
            [DBField("Name", 20, mAllowNull = true)]
            public string Name { get; set; }
        }

        [Fact]
        public void SQLDBManagerCreatesListsBacksUpDetachesAndAttaches()
        {
            var tManager = new SQLDBManager(Conn);
            string tDb = unique("LxMgr");
            var tCreated = tManager.createDB(tDb, "CREATE TABLE [Kept]([Id] [int] NOT NULL)\r\nINSERT INTO [Kept]([Id]) VALUES (7)");
            Assert.True(tCreated.mResult == EMHandleResult.handleOK, tCreated.mValue);
            Assert.Contains(tDb, tManager.getDatabaseList().Cast<string>());
            // test.sh's script creates CommDataCache before any other, so it has id 5, the first
            // a user database gets
            Assert.Contains("CommDataCache", tManager.getDatabaseList().Cast<string>());
            // Creating a name that already exists comes back as handleFail in the result rather
            // than as an exception.
            Assert.Equal(EMHandleResult.handleFail, tManager.createDB(tDb, null).mResult);

            string tBackup = Path.Combine(Path.GetTempPath(), tDb + ".bak");
            var tBackedUp = tManager.backUpDatabase(tDb, tBackup);
            Assert.True(tBackedUp.mResult == EMHandleResult.handleOK, tBackedUp.mValue);
            Assert.True(File.Exists(tBackup));

            SqlConnection.ClearAllPools(); // pooled sessions in the database would refuse the detach
            var tDetached = tManager.detachDatabase(tDb);
            Assert.True(tDetached.mResult == EMHandleResult.handleOK, tDetached.mValue);
            Assert.DoesNotContain(tDb, tManager.getDatabaseList().Cast<string>());
            // After the detach, the database files are looked for under getDefaultDBPath() as the
            // name plus ".MDF" and "_Log.LDF", and attach is given exactly those paths.
            string tFile = tManager.getDefaultDBPath() + "\\" + tDb;
            var tAttached = tManager.attachDatabase(tDb, tFile + ".MDF", tFile + "_Log.LDF");
            Assert.True(tAttached.mResult == EMHandleResult.handleOK, tAttached.mValue);
            // the script ran in the new database, and its row came back with the attach
            using (var tAgent = new SqlAgent(new SqlConnectionStringBuilder(Conn) { InitialCatalog = tDb }.ConnectionString))
            {
                tAgent.objectName = "Kept";
                Assert.Equal(1, tAgent.getCount());
            }
        }

        /// <summary>
        /// Pooling is off, so every open authenticates anew; otherwise the check after removing the
        /// login could reuse a pooled session.
        /// </summary>
        static string login(string pUser, string pPassword)
        {
            return new SqlConnectionStringBuilder(Conn) { UserID = pUser, Password = pPassword, Pooling = false }.ConnectionString;
        }

        [Fact]
        public void SQLUserManagerAddsChangesPasswordAndRemoves()
        {
            var tUsers = new SQLUserManager(Conn);
            string tUser = unique("lx");
            tUsers.addSQLUser(tUser, "Old#Pass1");
            // The change is checked against the old password, and a wrong one surfaces as a
            // SqlException.
            Assert.ThrowsAny<SqlException>(() => tUsers.modifySQLUserPassword(tUser, "Wrong#Pass1", "New#Pass1"));
            tUsers.modifySQLUserPassword(tUser, "Old#Pass1", "New#Pass1");
            // Logging in with the new password and asking for the system user returns the login's
            // own name.
            Assert.Equal(tUser, new SQLUserManager(login(tUser, "New#Pass1")).getSystemUser());
            tUsers.removeSQLUser(tUser);
            Assert.ThrowsAny<SqlException>(() => new SQLUserManager(login(tUser, "New#Pass1")).getSystemUser());
        }

#pragma warning disable 618 // SqlManager is marked obsolete in favour of SQLDBManager
        [Fact]
        public void KillDBProcessEndsTheOneOtherSessionInTheDatabase()
        {
            var tManager = new SQLDBManager(Conn);
            string tDb = unique("LxKill");
            Assert.Equal(EMHandleResult.handleOK, tManager.createDB(tDb, "CREATE TABLE [Kept]([Id] [int] NOT NULL)").mResult);
            // From here on connections are unpooled, so tOther is the only other session in the
            // new database when the kill runs.
            SqlConnection.ClearAllPools(); // createDB's pooled session would be a second one
            string tInDb = new SqlConnectionStringBuilder(Conn) { InitialCatalog = tDb, Pooling = false }.ConnectionString;
            // The same scenario runs once through SQLDBManager and once through the static
            // SqlManager overload that takes a connection string. Each pass opens a fresh tOther
            // because the previous one was ended.
            foreach (Action tKill in new Action[] { () => tManager.killDBProcess(tDb), () => SqlManager.getOne.killDBProcess(Conn, tDb) })
            {
                using (var tOther = new SqlConnection(tInDb))
                {
                    tOther.Open();
                    tKill();
                    // After the kill, the next command on tOther fails; ThrowsAny accepts whatever
                    // exception type the client raises.
                    Assert.ThrowsAny<Exception>(() => new SqlCommand("SELECT 1", tOther).ExecuteScalar());
                }
            }
        }

        [Fact]
        public void SqlManagerReadsSpidAndProcessCount()
        {
            // Any real session id is positive.
            Assert.True(SqlManager.getOne.getMySPID(Conn) > 0);
            using (var tConn = new SqlConnection(Conn))
            {
                tConn.Open();
                // this connection and the counting one both sit in master
                Assert.True(SqlManager.getOne.getDBProcess(Conn, "master") >= 2);
            }
            // A database that doesn't exist yields a count of 0 rather than an error.
            Assert.Equal(0, SqlManager.getOne.getDBProcess(Conn, unique("NoSuchDb")));
        }
#pragma warning restore 618

        [Fact]
        public void XSDHelperCopiesRowsIntoTheEmptiedTable()
        {
            // Row 9 is written before the copy and is absent afterwards, so copyToTable empties
            // the table before inserting.
            using (var tArmor = DBArmorTests.freshTable<XsdRow>())
            {
                tArmor.insertAndSubmit(new XsdRow() { Id = 9, Name = "old" });
                var tTable = new DataTable();
                // Id disallows null like the entity key, while Name allows it so that row 2 can
                // carry DBNull.
                tTable.Columns.Add("Id", typeof(int)).AllowDBNull = false;
                tTable.Columns.Add("Name", typeof(string));
                tTable.Rows.Add(1, "a");
                tTable.Rows.Add(2, DBNull.Value);
                using (var tHelper = new Lorvinix.DBProxy.XSDHelper.XSDHelper(tTable))
                {
                    Assert.Equal(EMHandleResult.handleOK, tHelper.copyToTable("ArmorXsdRow", Conn).mResult);
                }
                var tRows = tArmor.mFunctions.getAllList().OrderBy(p => p.Id).ToList();
                Assert.Equal(new[] { 1, 2 }, tRows.Select(p => p.Id));
                Assert.Equal("a", tRows[0].Name);
                // DBNull in the source arrives as a null Name.
                Assert.Null(tRows[1].Name);
            }
        }
    }
}
