using System;
using System.Linq;
using Lorvinix.DBProxy;
using Lorvinix.DBProxy.Common;
using Lorvinix.DBProxy.DBArmor;
using Lorvinix.DBProxy.DBManager;
using Lorvinix.ShareModule;
using Xunit;

namespace Lorvinix.Tests
{
    /// <summary>DBArmor entity layer and TableCreate, against the SQL Server stand-in</summary>
    public class DBArmorTests
    {
        internal static string Conn
        {
            get { return Environment.GetEnvironmentVariable("SUITE_SQL_CONNECTION") ?? "Data Source=127.0.0.1,14330;Initial Catalog=master;User ID=sa;Password=Suite#Test1"; }
        }

        [DBTable("ArmorTcItem")]
        public class TcItem : EntityBase
        {
            [DBField(mAutoIdentity = true), DBKey]
            public int Id { get; set; }
            [DBField("Code", 20), DBUnique]
            public string Code { get; set; }
            [DBField(mAutoDefaultValue = true, mAllowNull = false), DBIndex(false)]
            public DateTime Made { get; set; }
            [DBField(mDefaultValue = "5", mAllowNull = false)]
            public int Qty { get; set; }
            [DBField("Note", int.MaxValue, mAllowNull = true)]
            public string Note { get; set; }
            [DBField("Price", 10, mDecimalPlace = 2, mAllowNull = false)]
            public decimal Price { get; set; }
        }

        [DBTable("ArmorMaxKey")]
        public class MaxKey : EntityBase
        {
            [DBField("Name", int.MaxValue), DBKey]
            public string Name { get; set; }
        }

        [DBTable("ArmorTextIdentity")]
        public class TextIdentity : EntityBase
        {
            [DBField(mAutoIdentity = true)]
            public string Name { get; set; }
        }

        [DBTable("ArmorRow")]
        public class ArmorRow : EntityBase
        {
            [DBField(mAutoDefaultValue = true), DBKey]
            public int Id { get; set; }
            [DBField("Name", 20)]
            public string Name { get; set; }
            /// <summary>
            /// The condition named "fast" compares Speed with CompareType.Big. In the tests it
            /// selects the rows whose Speed is above the value in mCondition.Speed.
            /// </summary>
            [DBField, DBCondition("fast", CompareType.Big)]
            public double Speed { get; set; }
        }

        [DBTable("ArmorJoinBase")]
        public class JoinBase : EntityBase
        {
            [DBField(mAutoDefaultValue = true), DBKey]
            public int Id { get; set; }
            [DBField("Title", 20, mAllowNull = true)]
            public string Title { get; set; }
        }

        [DBTable("ArmorJoinChild", mJoinParent = true, mUseOriginalValue = true)]
        public class JoinChild : JoinBase
        {
            [DBField("Note", 20, mAllowNull = true)]
            public string Note { get; set; }
        }

        static string script<TEntity>(bool pExecute)
        {
            // The table attribute is read from the entity type itself. pExecute true gives the
            // executable form of the script, which has no GO lines.
            return new TableCreate(new TableClass(typeof(TEntity), (DBTableAttribute)Attribute.GetCustomAttribute(typeof(TEntity), typeof(DBTableAttribute)))).getCreateSql(pExecute);
        }

        /// <summary>creates the entity's table afresh in master through TableCreate's execute mode</summary>
        internal static DbArmorBase<TEntity> freshTable<TEntity>() where TEntity : EntityBase, new()
        {
            var tArmor = new DbArmorBase<TEntity>(SupportDb.sqlServer, Conn);
            if (tArmor.tableExist())
            {
                // The old table is dropped first, so the new one starts empty. Creating a table
                // that already exists would fail.
                tArmor.execSql("DROP TABLE [" + tArmor.mTableName + "]");
            }
            tArmor.execSql(script<TEntity>(true));
            return tArmor;
        }

        [Fact]
        public void TableCreateScriptsKeyUniqueIndexIdentityAndDefaults()
        {
            string tScript = script<TcItem>(false);
            // In script form, GO must stand alone on a line.
            Assert.Contains("GO", tScript.Split(new[] { "\r\n", "\n" }, StringSplitOptions.None));
            Assert.Contains("IDENTITY(1,1)", tScript);
            // Newlines are normalised first, so the check passes whatever the platform's
            // Environment.NewLine is.
            Assert.Contains("PRIMARY KEY CLUSTERED(\r\n[Id] ASC", tScript.Replace(Environment.NewLine, "\r\n"));
            Assert.Contains("UNIQUE NONCLUSTERED", tScript);
            Assert.Contains("[nvarchar](Max)", tScript);
            // Code sets no default, yet it receives an empty-string default.
            Assert.Contains("DEFAULT (N'') FOR [Code]", tScript);
            Assert.Contains("DEFAULT (getdate()) FOR [Made]", tScript);
            Assert.Contains("DEFAULT (5) FOR [Qty]", tScript);
            // a plain decimal gets its precision and scale, and with no default value set the
            // default of its type
            Assert.Contains("[decimal](10,2)", tScript);
            Assert.Contains("DEFAULT (0.0) FOR [Price]", tScript);
            // GO stands on a line of its own after the index too
            Assert.DoesNotContain("]GO", tScript);
            // Neither the identity Id nor the nullable Note may receive a DEFAULT constraint.
            Assert.DoesNotContain("FOR [Id]", tScript);
            Assert.DoesNotContain("FOR [Note]", tScript);
            // DBIndex(false) on Made gives a descending index column.
            Assert.Contains("[Made] DESC", tScript);

            using (var tArmor = freshTable<TcItem>())
            {
                // The execute-mode script carries no GO line, because it runs as one batch.
                Assert.DoesNotContain("GO", script<TcItem>(true).Split(new[] { "\r\n", "\n" }, StringSplitOptions.None));
                Assert.True(tArmor.tableExist());
            }
        }

        [Fact]
        public void TableCreateRefusesMaxKeyAndNonIntegerIdentity()
        {
            Assert.Throws<DBCreateException>(() => script<MaxKey>(true));
            Assert.Throws<DBCreateException>(() => script<TextIdentity>(true));
        }

        [Fact]
        public void DbArmorInsertsReadsUpdatesDeletesAndPages()
        {
            using (var tArmor = freshTable<ArmorRow>())
            {
                for (int i = 1; i <= 5; i++)
                {
                    // Ids 1 to 5 get speeds 10 to 50.
                    Assert.Equal(EMHandleResult.handleOK, tArmor.insertAndSubmit(new ArmorRow() { Id = i, Name = "R" + i, Speed = i * 10 }).mResult);
                }
                // the same key again is refused before the database is asked to insert
                Assert.Equal(EMHandleResult.handleFail, tArmor.insertAndSubmit(new ArmorRow() { Id = 2, Name = "dup" }).mResult);

                tArmor.mCondition.Id = 3;
                ArmorRow tRow = tArmor.mFunctions.getOneByKey();
                Assert.Equal("R3", tRow.Name);
                tArmor.mCondition.Speed = 30;
                // With Speed 30 as the bound, only speeds 40 and 50 pass, which are ids 4 and 5.
                Assert.Equal(new[] { 4, 5 }, tArmor.mFunctions.getListByCondition("fast").Select(p => p.Id).OrderBy(p => p));

                tRow.Name = "changed";
                Assert.Equal(EMHandleResult.handleOK, tArmor.updateAndSubmit(tRow).mResult);
                Assert.Equal("changed", tArmor.mFunctions.getOneByKey().Name);
                Assert.Equal(EMHandleResult.handleOK, tArmor.deleteAndSubmit(tRow).mResult);
                Assert.Null(tArmor.mFunctions.getOneByKey());

                tArmor.clearCondition();
                tArmor.mPageSize = 2;
                // Row 3 was deleted just above, so with a page size of 2 the rows 1, 2, 4 and 5
                // split into pages {1,2} and {4,5}.
                Assert.Equal(new[] { 1, 2 }, tArmor.mFunctions.getFirstPage().Select(p => p.Id));
                Assert.Equal(new[] { 4, 5 }, tArmor.mFunctions.getNextPage().Select(p => p.Id));
                // Four rows at 2 per page make 2 pages.
                Assert.Equal(2, tArmor.mFunctions.pageCount);
            }
        }

        [Fact]
        public void DeleteAllClearsEarlierConditionsAndHonoursDisabledDelete()
        {
            using (var tArmor = freshTable<ArmorRow>())
            {
                for (int i = 1; i <= 3; i++)
                {
                    tArmor.insertAndSubmit(new ArmorRow() { Id = i, Name = "R" + i, Speed = i * 10 });
                }
                tArmor.mDisableDelete = true;
                // While mDisableDelete is set, deleteAll fails and all 3 rows stay.
                Assert.Equal(EMHandleResult.handleFail, tArmor.mFunctions.deleteAll(true).mResult);
                Assert.Equal(3, tArmor.mFunctions.getAllList().Count);
                tArmor.mDisableDelete = false;

                tArmor.mCondition.Speed = 20;
                // Speed above 20 matches only id 3. This condition is still set when deleteAll
                // runs next.
                Assert.Single(tArmor.mFunctions.getListByCondition("fast"));
                // deleteAll still removes every row, which shows it ignores the condition left set
                // above.
                Assert.Equal(EMHandleResult.handleOK, tArmor.mFunctions.deleteAll().mResult);
                Assert.Empty(tArmor.mFunctions.getAllList());
                // A deleteAll on an empty table reports handleFail.
                Assert.Equal(EMHandleResult.handleFail, tArmor.mFunctions.deleteAll().mResult);
            }
        }

        [Fact]
        public void FailedWritesAreReportedAndRolledBack()
        {
            using (var tArmor = freshTable<ArmorRow>())
            {
                tArmor.insertAndSubmit(new ArmorRow() { Id = 1, Name = "one" });
                // the batch insert meets the existing key in the database
                var tList = new DBList<ArmorRow>();
                tList.Add(new ArmorRow() { Id = 1, Name = "again" });
                tList.ForEach(p => p.setInsertNotEvent(true));
                // Through submit, the duplicate key gives handleFail instead of an exception.
                Assert.Equal(EMHandleResult.handleFail, tArmor.submit(tList).mResult);

                Assert.Throws<DBProxyException>(() => tArmor.insertAndCallLink(new ArmorRow() { Id = 1, Name = "again" }));
                Assert.Throws<DBProxyException>(() => tArmor.insertAllAndCallLink(new System.Collections.Generic.List<ArmorRow>() { new ArmorRow() { Id = 1, Name = "again" } }));
                // Updating key 9, which does not exist, also throws.
                Assert.Throws<DBProxyException>(() => tArmor.updateAndCallLink(new ArmorRow() { Id = 9, Name = "none" }));
                // Only the first row remains, so none of the failed writes left anything behind.
                Assert.Equal(new[] { "one" }, tArmor.mFunctions.getAllList().Select(p => p.Name));
            }
        }

        [Fact]
        public void JoinedEntityUpdateWritesAChangeOfTheParentTableAlone()
        {
            // The parent table is created through the normal path and disposed at the end of the
            // test. The child table is built by hand just below.
            using (freshTable<JoinBase>())
            using (var tArmor = new DbArmorBase<JoinChild>(SupportDb.sqlServer, Conn))
            {
                if (tArmor.tableExist())
                {
                    tArmor.execSql("DROP TABLE [ArmorJoinChild]");
                }
                // The child table holds only Id and Note. Title lives only in the parent table.
                tArmor.execSql("CREATE TABLE [ArmorJoinChild]([Id] [int] NOT NULL PRIMARY KEY, [Note] [nvarchar](20) NULL)");
                Assert.Equal(EMHandleResult.handleOK, tArmor.insertAndSubmit(new JoinChild() { Id = 1, Title = "old", Note = "n" }).mResult);
                tArmor.mCondition.Id = 1;
                JoinChild tRow = tArmor.mFunctions.getOneByKey();
                tRow.Title = "new";
                // Only Title changed, so the update has to write to the parent table alone.
                // Reading back "new" confirms that it did.
                Assert.Equal(EMHandleResult.handleOK, tArmor.updateAndSubmit(tRow).mResult);
                Assert.Equal("new", tArmor.mFunctions.getOneByKey().Title);
            }
        }
    }
}
