/*
 * Runs a background worker that periodically copies a configured list of tables from an ODBC
 * source into a SQL Server destination, and deletes destination rows older than a configured
 * number of days. ThreadMain loops: it exits on the shutdown event, runs GetTableSnapshots when a
 * copy is forced or due, otherwise runs RemoveExpiredRecords for each table once the daily removal
 * is due, and otherwise waits up to a minute. For each table, GetTableSnapshots first calls
 * AppendTable, then hands a full-table select to Misc.CopyTable. The connection strings and table
 * list are set under mLockObject, which the copy and removal methods also hold for their whole
 * run.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Odbc;
using System.Data.SqlClient;
using System.Threading;
using System.Linq;

using RenleTro;
using RenleTro.Data;
using RenleTro.Threading;
using RenleTro.Logger;

using Microsoft.VisualBasic;

namespace CabineTRACK.Talvonia.Core
{
    /// <summary>
    /// ThreadMain overrides the base class entry point, and ShutdownEvent is inherited from
    /// ThreadManager; the loop watches that event together with mForceSnapshotEvent.
    /// </summary>
    public class DataSnapshotManager : ThreadManager
    {
        // This class watches for a manual copy table event, as well as the timer event, and copies
        // the CabineTRACK host tables to the cloud service platform.

        protected object mLockObject;
        /// <summary>
        /// Manual-reset, so a request stays signaled until ThreadMain resets it just before
        /// copying; several requests made before the loop sees them collapse into one copy.
        /// </summary>
        protected ManualResetEvent mForceSnapshotEvent;

        /// <summary>
        /// Both strings are read only while mLockObject is held, so a change takes effect on the
        /// next copy or removal run, never partway through one.
        /// </summary>
        protected string mSrcOdbcConnStr;
        protected string mDstSqlConnStr;

        /// <summary>
        /// SetTableNames trims and de-duplicates entries, but AddTable adds names as given, so the
        /// list can hold names that differ only in surrounding spaces.
        /// </summary>
        protected List<string> mTableNames;

        /// <summary>
        /// Local time. ThreadMain sets it to 30 seconds after start, 1 hour after a successful
        /// copy, and 5 minutes after a failure until the failure limit is passed.
        /// </summary>
        protected DateTime mNextCopyHostTableTime;
        /// <summary>
        /// Set to 24 hours after thread start and pushed 24 hours ahead whenever a removal pass
        /// succeeds for at least one table.
        /// </summary>
        protected DateTime mNextRemoveExpiredHostRecordsTime;

        /// <summary>
        /// True only while GetTableSnapshots runs, including the time it spends waiting for
        /// mLockObject.
        /// </summary>
        protected bool mCopyingTables;
        /// <summary>
        /// Counts snapshot runs that failed in a row; reset to zero by a success or once the limit
        /// has been passed and logged.
        /// </summary>
        protected int mConsecutiveFailedAttempts;

        /// <summary>
        /// With 4, failures one through four each retry after 5 minutes; the fifth failure logs,
        /// schedules the next try an hour out and restarts the count.
        /// </summary>
        private const int MaxConsecutiveFailedAttempts = 4;

        /// <summary>
        /// Holds one source row as AppendTable reads it, so every value is converted to int, double
        /// or string before any insert is built; the class has no logic beyond its properties.
        /// </summary>
        public class RFIDP1Row
        {
            private string _R1WH;
            private string _R1RN11;
            private string _R1MR11;
            private int _R1SEQNum;
            private string _R1RESNum;
            private double _R1ONLL;
            private double _R1ONHL;
            private string _R1CUST;
            private string _R1COMP;
            private string _R1MODL;
            private string _R1BTPN;
            private int _R1QTY;
            private double _R1PNWD;
            private double _R1PNLN;
            private string _R1PNWA;
            private string _R1PNLA;
            private double _R1DRWD;
            private double _R1DRLN;
            private int _R1JOB;
            private int _R1CRDT;
            private int _R1CRTM;
            private int _R1LDDT;
            private int _R1LDTM;
            private int _R1PRCD;
            private string _R1PROF;
            private double _R1PRDP;
            private double _R1UCDP;
            private double _R1UCEL;

            public string R1WH
            {
                get { return _R1WH; }
                set { _R1WH = value; }
            }

            public string R1RN11
            {
                get { return _R1RN11; }
                set { _R1RN11 = value; }
            }

            public string R1MR11
            {
                get { return _R1MR11; }
                set { _R1MR11 = value; }
            }

            public int R1SEQNum
            {
                get { return _R1SEQNum; }
                set { _R1SEQNum = value; }
            }

            public string R1RESNum
            {
                get { return _R1RESNum; }
                set { _R1RESNum = value; }
            }

            public double R1ONLL
            {
                get { return _R1ONLL; }
                set { _R1ONLL = value; }
            }

            public double R1ONHL
            {
                get { return _R1ONHL; }
                set { _R1ONHL = value; }
            }

            public string R1CUST
            {
                get { return _R1CUST; }
                set { _R1CUST = value; }
            }

            public string R1COMP
            {
                get { return _R1COMP; }
                set { _R1COMP = value; }
            }

            public string R1MODL
            {
                get { return _R1MODL; }
                set { _R1MODL = value; }
            }

            public string R1BTPN
            {
                get { return _R1BTPN; }
                set { _R1BTPN = value; }
            }

            public int R1QTY
            {
                get { return _R1QTY; }
                set { _R1QTY = value; }
            }

            public double R1PNWD
            {
                get { return _R1PNWD; }
                set { _R1PNWD = value; }
            }

            public double R1PNLN
            {
                get { return _R1PNLN; }
                set { _R1PNLN = value; }
            }

            public string R1PNWA
            {
                get { return _R1PNWA; }
                set { _R1PNWA = value; }
            }

            public string R1PNLA
            {
                get { return _R1PNLA; }
                set { _R1PNLA = value; }
            }

            public double R1DRWD
            {
                get { return _R1DRWD; }
                set { _R1DRWD = value; }
            }

            public double R1DRLN
            {
                get { return _R1DRLN; }
                set { _R1DRLN = value; }
            }

            public int R1JOB
            {
                get { return _R1JOB; }
                set { _R1JOB = value; }
            }

            public int R1CRDT
            {
                get { return _R1CRDT; }
                set { _R1CRDT = value; }
            }

            public int R1CRTM
            {
                get { return _R1CRTM; }
                set { _R1CRTM = value; }
            }

            public int R1LDDT
            {
                get { return _R1LDDT; }
                set { _R1LDDT = value; }
            }

            public int R1LDTM
            {
                get { return _R1LDTM; }
                set { _R1LDTM = value; }
            }

            public int R1PRCD
            {
                get { return _R1PRCD; }
                set { _R1PRCD = value; }
            }

            public string R1PROF
            {
                get { return _R1PROF; }
                set { _R1PROF = value; }
            }

            public double R1PRDP
            {
                get { return _R1PRDP; }
                set { _R1PRDP = value; }
            }

            public double R1UCDP
            {
                get { return _R1UCDP; }
                set { _R1UCDP = value; }
            }

            public double R1UCEL
            {
                get { return _R1UCEL; }
                set { _R1UCEL = value; }
            }
        }

        /// <summary>
        /// The lock object is created first because both setters lock on it. A null InitTableNames
        /// leaves an empty table list. The schedule fields stay at DateTime.MinValue until
        /// ThreadMain runs.
        /// </summary>
        public DataSnapshotManager(string SrcOdbcConnStr, string DstSqlConnStr, List<string> InitTableNames = null)
        {
            mLockObject = new object();
            mCopyingTables = false;
            mConsecutiveFailedAttempts = 0;

            mForceSnapshotEvent = new ManualResetEvent(false);

            SetSqlConnectionStrings(SrcOdbcConnStr, DstSqlConnStr);
            SetTableNames(InitTableNames);
        }
        /// <summary>
        /// Matches the DATA_SNAPSHOT prefix used in this class's log messages.
        /// </summary>
        public override string Name
        {
            get { return "DATA_SNAPSHOT"; }
        }

        /// <summary>
        /// Read without the lock; returns DateTime.MinValue until ThreadMain has started and set
        /// the first copy time.
        /// </summary>
        public DateTime NextCopyHostTableTime
        {
            get { return mNextCopyHostTableTime; }
        }

        public bool CopyingTables
        {
            get { return mCopyingTables; }
        }

        /// <summary>
        /// Because a copy or removal holds the same lock for its whole run, this call waits until
        /// any running one has finished.
        /// </summary>
        public void SetSqlConnectionStrings(string SrcOdbcConnStr, string DstSqlConnStr)
        {
            lock (mLockObject)
            {
                mSrcOdbcConnStr = SrcOdbcConnStr;
                mDstSqlConnStr = DstSqlConnStr;
            }
        }

        /// <summary>
        /// Always replaces the list with a new one. Each name is trimmed before the duplicate
        /// check, so " A", "A " and "B" become "A" and "B"; a null argument leaves the list empty.
        /// </summary>
        public void SetTableNames(List<string> TableNames)
        {
            lock (mLockObject)
            {
                mTableNames = new List<string>();

                if (TableNames != null)
                {
                    foreach (string Name in TableNames)
                    {
                        var TableName = Name.Trim();
                        if (!mTableNames.Contains(TableName))
                        {
                            mTableNames.Add(TableName);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// The name is neither trimmed nor case-folded, and List.Contains compares strings
        /// case-sensitively, so "a" and "A" are kept as two entries.
        /// </summary>
        public void AddTable(string TableName)
        {
            lock (mLockObject)
            {
                if (!mTableNames.Contains(TableName))
                {
                    mTableNames.Add(TableName);
                }
            }
        }

        /// <summary>
        /// Only signals the worker thread, which wakes from its wait and copies on its next loop
        /// pass; the copy never runs on the caller's thread.
        /// </summary>
        public void PerformDataSnapshotNow()
        {
            mForceSnapshotEvent.Set();
        }

        /// <summary>
        /// Main loop of the worker thread. Each pass handles shutdown, a due or forced copy, or a
        /// due removal, or else it waits, in that order of priority.
        /// </summary>
        protected override void ThreadMain()
        {
            AppLogger.LogMsgUncond(LogLevel.Debug, "DATA_SNAPSHOT Manager starting.");

            // WaitAny returns when either handle is signaled, and its result is ignored; the next
            // pass rechecks each event with WaitOne(0).
            var WaitHandles = new WaitHandle[2] { ShutdownEvent, mForceSnapshotEvent };
            bool ExitLoop = false;

            // The first copy runs 30 seconds after start unless a forced snapshot arrives sooner.
            mNextCopyHostTableTime = DateTime.Now.AddSeconds(30);
            mNextRemoveExpiredHostRecordsTime = DateTime.Now.AddHours(24);

            // Cleanup expired host records, as appropriate, upon application startup
            foreach (var _TableName in mTableNames)
            {
                // The cutoff is now minus HostRecordExpirationDays; with 30 days, destination rows
                // whose CRDT is earlier than 30 days ago are deleted. The results are ignored
                // here, and the daily schedule still starts 24 hours out.
                RemoveExpiredRecords(DateTime.Now.AddDays(-App.Configuration.HostRecordExpirationDays), _TableName);
            }

            mConsecutiveFailedAttempts = 0;

            do
            {
                try
                {
                    // Check for shutdown
                    if (ShutdownEvent.WaitOne(0))
                    {
                        // Shutdown is tested first, so it wins over a pending copy or removal on
                        // the same pass.
                        ExitLoop = true;
                    }

                    // Check to see if we need to snapshot data
                    else if (mForceSnapshotEvent.WaitOne(0) || (DateTime.Compare(DateTime.Now, mNextCopyHostTableTime) >= 0))
                    {
                        // Reset happens before the copy, so a request made while tables are being
                        // copied leaves the event set and causes another copy on the following
                        // pass.
                        mForceSnapshotEvent.Reset();

                        if (GetTableSnapshots())
                        {
                            // Successful
                            mNextCopyHostTableTime = DateTime.Now.AddHours(1);
                            mConsecutiveFailedAttempts = 0;
                        }
                        else
                        {
                            // Example: four failures in a row give retries 5 minutes apart; the
                            // fifth makes the count 5, which exceeds 4, so the else branch
                            // schedules the next copy an hour out and zeroes the count.
                            mConsecutiveFailedAttempts += 1;
                            if (mConsecutiveFailedAttempts <= MaxConsecutiveFailedAttempts)
                            {
                                mNextCopyHostTableTime = DateTime.Now.AddMinutes(5);
                            }
                            else
                            {
                                mNextCopyHostTableTime = DateTime.Now.AddHours(1);
                                AppLogger.LogMsg(LogLevel.Info, "{0} consecutive failed attempts to copy host table. Next copy at {1}.", mConsecutiveFailedAttempts.ToString(), mNextCopyHostTableTime.ToString());
                                mConsecutiveFailedAttempts = 0;
                            }
                        }

                        // Logged after every copy attempt, whatever its outcome.
                        AppLogger.LogMsg(LogLevel.Debug, "Next host table copy will be performed at {0}.", mNextCopyHostTableTime.ToString());
                    }
                    
                    // Check to see if we need to remove expired host records
                    else if (DateTime.Compare(DateTime.Now, mNextRemoveExpiredHostRecordsTime) >= 0)
                    {
                        // A success for any one table moves the next removal 24 hours ahead, even
                        // if removal failed for the other tables.
                        foreach (var _TableName in mTableNames)
                        {
                            if (RemoveExpiredRecords(DateTime.Now.AddDays(-App.Configuration.HostRecordExpirationDays), _TableName))
                            {
                                mNextRemoveExpiredHostRecordsTime = DateTime.Now.AddHours(24);
                            }
                        }
                        // When every removal failed, the next try waits 5 minutes.
                        if (DateTime.Compare(DateTime.Now, mNextRemoveExpiredHostRecordsTime) >= 0)
                        {
                            // Waits up to 300000 ms, returning early on shutdown or a forced
                            // snapshot, so the loop does not retry the removal on every pass.
                            WaitHandle.WaitAny(WaitHandles, 300000);
                        }
                    }

                    // If there's nothing else to do, wait for 60 seconds for one of the previous
                    // events to happen.
                    else
                    {
                        WaitHandle.WaitAny(WaitHandles, 60000);
                    }
                }
                catch (Exception ex)
                {
                    // The exception is only logged; the loop goes straight on to its next pass.
                    AppLogger.LogMsg(LogLevel.Error, "General exception in DATA_SNAPSHOT Manager: {0}", ex);
                }
            }
            while (!ExitLoop);

            AppLogger.LogMsgUncond(LogLevel.Debug, "DATA_SNAPSHOT Manager stopping.");
        }

        /// <summary>
        /// Deletes destination rows whose CRDT column is earlier than ExpirationDate, formatted as
        /// a date value by SqlConnectionManager. AppendTable fills CRDT with the time it inserted
        /// the row, so expiry counts from the append. Returns true when the delete ran, even if no
        /// rows matched, and false on any error.
        /// </summary>
        public bool RemoveExpiredRecords(DateTime ExpirationDate, string TableName)
        {
            bool Success = false;

            try
            {
                // Holding the lock keeps a removal from running at the same time as a snapshot
                // run.
                lock (mLockObject)
                {
                    using (var cn = new SqlConnection(mDstSqlConnStr))
                    {
                        try
                        {
                            cn.Open();
                            var cmd = cn.CreateCommand();
                            cmd.CommandText = string.Format("DELETE FROM {0} WHERE CRDT < {1}", TableName, SqlConnectionManager.AsValueString(ExpirationDate, SqlConnectionManager.DateValueFormat.DATE, false));
                            cmd.ExecuteNonQuery();
                            Success = true;
                        }
                        catch (Exception ex)
                        {
                            // The inner catch handles open and delete errors; the outer catch
                            // below handles errors raised outside it, such as building the
                            // connection.
                            AppLogger.LogMsg(LogLevel.Error, "Error when removing expired RFID_*_H records: {0}", ex);
                        }
                        finally
                        {
                            cn.Close();
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                AppLogger.LogMsg(LogLevel.Error, "Error when removing expired RFID_H records: {0}", ex);
            }

            return Success;
        }

        /// <summary>
        /// Returns false if either connection cannot be opened, and otherwise true only when
        /// Misc.CopyTable succeeds for every table. AppendTable's result does not affect the return
        /// value, and an empty table list returns true. The flag is set before the lock is taken
        /// and cleared in finally on every path.
        /// </summary>
        public bool GetTableSnapshots()
        {
            mCopyingTables = true;

            // This is where we need to copy the RFID_P1 table from Host to the Cloud DB
            try
            {
                int FailedTables = 0;

                lock (mLockObject)
                {
                    using (var SourceCn = new OdbcConnection(mSrcOdbcConnStr))
                    {
                        try
                        {
                            SourceCn.Open();
                        }
                        catch (Exception ex)
                        {
                            AppLogger.LogMsg(LogLevel.Error, "Cannot connect to the database when performing DATA_SNAPSHOT: {0}", ex);
                            // Returning here disposes the source connection through using, and
                            // finally still clears mCopyingTables.
                            return false;
                        }

                        using (var DestCn = new SqlConnection(mDstSqlConnStr))
                        {
                            try
                            {
                                DestCn.Open();
                            }
                            catch (Exception ex)
                            {
                                AppLogger.LogMsg(LogLevel.Error, "Cannot connect to the database when performing DATA_SNAPSHOT: {0}", ex);
                                return false;
                            }

                            // For each table, AppendTable runs first with its filtered select,
                            // then Misc.CopyTable runs with an unfiltered select of the same
                            // table.
                            foreach (var _TableName in mTableNames)
                            {
                                // Capture the new data first
                                AppendTable(SourceCn, DestCn, _TableName);

                                // Then, once we've captured the new data, purge the existing data, excluding the new data
                                if (!Misc.CopyTable(SourceCn, DestCn, "SELECT * FROM " + _TableName))
                                {
                                    // A failed table is counted and the loop moves on to the next
                                    // table.
                                    ++FailedTables;
                                    AppLogger.LogMsg(LogLevel.Warn, "Failed to copy table RFID_{0}", _TableName);
                                }
                            }
                        }
                    }
                }

                return FailedTables == 0;
            }
            catch (Exception ex)
            {
                AppLogger.LogMsg(LogLevel.Error, "Error when performing DATA_SNAPSHOT: {0}", ex);
                return false;
            }
            finally
            {
                mCopyingTables = false;
            }
        }


        /// <summary>
        /// Copies every row and column of the table into a destination table of the same name.
        /// </summary>
        public bool CopyTable(IDbConnection Source, IDbConnection Destination, string TableName)
        {
            return CopyTable(Source, "SELECT * FROM " + TableName, Destination, TableName);
        }

        /// <summary>
        /// Builds one parameter per source column, named "@" plus the column name, from the
        /// reader's schema. DateTime and byte[] columns get an explicit DbType, while other types
        /// are left to the provider. In one transaction it deletes all destination rows and inserts
        /// each source row. It returns true only after the commit; on error it rolls back, so the
        /// destination keeps its previous contents. Both connections are closed in finally, even if
        /// the caller opened them.
        /// </summary>
        public bool CopyTable(IDbConnection Source, string SourceSql, IDbConnection Destination, string DstTableName)
        {
            bool Success = false;

            try
            {
                // Only a Closed connection is opened, so a connection the caller already opened is
                // used as it is.
                if (Source.State == ConnectionState.Closed)
                    Source.Open();
                if (Destination.State == ConnectionState.Closed)
                    Destination.Open();

                var ReadCmd = Source.CreateCommand();
                ReadCmd.CommandText = SourceSql;
                var ReadRows = ReadCmd.ExecuteReader();

                var WriteCmd = Destination.CreateCommand();

                var ColumnNames = new List<string>();
                var ParamNames = new List<string>();
                // The schema table has one row per result column, in select order, so the INSERT
                // column list and the parameter list line up.
                foreach (DataRow Row in ReadRows.GetSchemaTable().Rows)
                {
                    string ColName = Row["ColumnName"].ToString();

                    string ParamName = "@" + ColName;

                    var PAR = WriteCmd.CreateParameter();
                    PAR.SourceColumn = ColName;
                    PAR.ParameterName = ParamName;
                    if (Row["DataType"].ToString().CompareTo(typeof(DateTime).FullName) == 0)
                    {
                        PAR.DbType = DbType.DateTime;
                    }
                    if (Row["DataType"].ToString().CompareTo(typeof(byte[]).FullName) == 0)
                    {
                        PAR.DbType = DbType.Binary;
                    }
                    WriteCmd.Parameters.Add(PAR);

                    ColumnNames.Add(ColName);
                    ParamNames.Add(ParamName);
                }

                // The delete and every insert share this transaction, so readers of the
                // destination never see the table empty partway through a copy unless the commit
                // succeeds with zero rows.
                var Trans = Destination.BeginTransaction();

                try
                {
                    var DelCmd = Destination.CreateCommand();
                    DelCmd.Connection = Destination;
                    DelCmd.Transaction = Trans;
                    DelCmd.CommandText = string.Format("DELETE FROM {0}", DstTableName);
                    DelCmd.ExecuteNonQuery();

                    WriteCmd.Connection = Destination;
                    WriteCmd.Transaction = Trans;
                    WriteCmd.CommandText = string.Format("INSERT INTO {0} ({1}) VALUES ({2})", DstTableName, string.Join(",",ColumnNames.ToArray()), string.Join(",", ParamNames.ToArray()));

                    while (ReadRows.Read())
                    {
                        foreach (IDataParameter P in WriteCmd.Parameters)
                        {
                            // Values are looked up by each parameter's SourceColumn, so the
                            // parameter order does not need to match the reader's column order.
                            object pValue = ReadRows[P.SourceColumn];
                            var ParamType = P.DbType;

                            // SQL Server datetime cannot hold years before 1753, so earlier dates,
                            // such as 0001-01-01, are sent as NULL; existing NULLs are left
                            // unchanged.
                            if (ParamType == DbType.DateTime && !Convert.IsDBNull(pValue) && Convert.ToDateTime(pValue).Year < 1753)
                            {
                                // This fixes the .Net time out of range exception.
                                // https://stackoverflow.com/questions/7389678/hwo-to-avoid-sqldatetime-overflow-error/9253552
                                pValue = DBNull.Value;
                            }

                            P.Value = pValue;
                        }
                        WriteCmd.ExecuteNonQuery();
                    }

                    Trans.Commit();
                    Success = true;
                }
                catch (Exception ex)
                {
                    AppLogger.LogMsg(LogLevel.Error, "Error while copying table when performing DATA_SNAPSHOT: {0}", ex);
                    // A rollback failure is logged separately, and Success stays false.
                    try { Trans.Rollback(); }
                    catch (Exception ex2) { AppLogger.LogMsg(LogLevel.Error, "Error while copying table when performing DATA_SNAPSHOT: {0}", ex2); }
                }
            }
            catch (Exception ex)
            {
                AppLogger.LogMsg(LogLevel.Error, "Error while copying table when performing DATA_SNAPSHOT: {0}", ex);
            }
            finally
            {
                // Runs on success and failure alike, so the caller receives both connections
                // closed.
                Destination.Close();
                Source.Close();
            }

            return Success;
        }

        /// <summary>
        /// Selects only rows with R1STAT 'RDY' whose TESTTYPE is not 'TEST', and writes them to a
        /// destination table of the same name.
        /// </summary>
        public bool AppendTable(IDbConnection Source, IDbConnection Destination, string TableName)
        {
            return AppendTable(Source, "SELECT * FROM " + TableName + " WHERE R1STAT = 'RDY' AND TESTTYPE <> 'TEST'", Destination, TableName);
        }

        /// <summary>
        /// Reads all matching rows into memory and closes the reader before writing anything, so
        /// the source connection is free for the write-back commands. A read error returns false
        /// with nothing written. For each row, it inserts into the destination and then inserts a
        /// stamped row through the source connection. Per-row errors are logged and skipped, so the
        /// method can return true even when some rows were not written.
        /// </summary>
        public bool AppendTable(IDbConnection Source, string SourceSql, IDbConnection Destination, string DstTableName)
        {
            bool Success = false;

            try
            {
                if (Source.State == ConnectionState.Closed)
                    Source.Open();
                if (Destination.State == ConnectionState.Closed)
                    Destination.Open();

                var ReadCmd = Source.CreateCommand();
                ReadCmd.CommandText = SourceSql;
                var ReadRows = ReadCmd.ExecuteReader();

                // The original code suffered from a column/parameter mismatch because RDCID values are effectfully random due
                // to their compression. Thus, we are using our type declarations that known all data types and lengths and
                // the binary data arrays won't map to the data base type properly. Thus we will assume the schema, which we
                // can change if there is a schema change, is what is to be read in, and we basically load the known values
                // into a matching set of parameterized SQL statements in order to upload everything to SQL DB.

                var Rows = new List<RFIDP1Row>();

                try
                {
                    // Every column is read by name, so a missing source column throws here and
                    // ends the read with false.
                    while (ReadRows.Read())
                    {
                        var Row = new RFIDP1Row();
                        Row.R1WH = SqlConnectionManager.GetStringValue(ReadRows["R1WH"]);
                        Row.R1RN11 = SqlConnectionManager.GetStringValue(ReadRows["R1RN11"], null, true);
                        Row.R1MR11 = SqlConnectionManager.GetStringValue(ReadRows["R1MR11"], null, true);
                        Row.R1SEQNum = SqlConnectionManager.GetIntegerValue(ReadRows["R1SEQNum"]);
                        Row.R1RESNum = SqlConnectionManager.GetStringValue(ReadRows["R1RESNum"], null, true);
                        Row.R1ONLL = SqlConnectionManager.GetDoubleValue(ReadRows["R1ONLL"]);
                        Row.R1ONHL = SqlConnectionManager.GetDoubleValue(ReadRows["R1ONHL"]);
                        Row.R1CUST = SqlConnectionManager.GetStringValue(ReadRows["R1CUST"], null, true);
                        Row.R1COMP = SqlConnectionManager.GetStringValue(ReadRows["R1COMP"], null, true);
                        Row.R1MODL = SqlConnectionManager.GetStringValue(ReadRows["R1MODL"], null, true);
                        Row.R1BTPN = SqlConnectionManager.GetStringValue(ReadRows["R1BTPN"], null, true);
                        Row.R1QTY = SqlConnectionManager.GetIntegerValue(ReadRows["R1QTY"]);
                        Row.R1PNWD = SqlConnectionManager.GetDoubleValue(ReadRows["R1PNWD"]);
                        Row.R1PNLN = SqlConnectionManager.GetDoubleValue(ReadRows["R1PNLN"]);
                        Row.R1PNWA = SqlConnectionManager.GetStringValue(ReadRows["R1PNWA"], null, true);
                        Row.R1PNLA = SqlConnectionManager.GetStringValue(ReadRows["R1PNLA"], null, true);
                        Row.R1DRWD = SqlConnectionManager.GetDoubleValue(ReadRows["R1DRWD"]);
                        Row.R1DRLN = SqlConnectionManager.GetDoubleValue(ReadRows["R1DRLN"]);
                        Row.R1JOB = SqlConnectionManager.GetIntegerValue(ReadRows["R1JOB"]);
                        Row.R1CRDT = SqlConnectionManager.GetIntegerValue(ReadRows["R1CRDT"]);
                        Row.R1CRTM = SqlConnectionManager.GetIntegerValue(ReadRows["R1CRTM"]);
                        Row.R1LDDT = SqlConnectionManager.GetIntegerValue(ReadRows["R1LDDT"]);
                        Row.R1LDTM = SqlConnectionManager.GetIntegerValue(ReadRows["R1LDTM"]);
                        Row.R1PRCD = SqlConnectionManager.GetIntegerValue(ReadRows["R1PRCD"]);
                        Row.R1PROF = SqlConnectionManager.GetStringValue(ReadRows["R1PROF"], null, true);
                        Row.R1PRDP = SqlConnectionManager.GetDoubleValue(ReadRows["R1PRDP"]);
                        Row.R1UCDP = SqlConnectionManager.GetDoubleValue(ReadRows["R1UCDP"]);
                        Row.R1UCEL = SqlConnectionManager.GetDoubleValue(ReadRows["R1UCEL"]);
                        Rows.Add(Row);
                    }
                }
                catch (Exception ex)
                {
                    AppLogger.LogMsg(LogLevel.Error, "Error while reading a row when performing DATA_SNAPSHOT: {0}", ex);
                    return false;
                }
                finally
                {
                    // The reader is closed on every path, including the early return above.
                    ReadRows.Close();
                }

                IDbCommand WriteCmd = Destination.CreateCommand();
                // Placeholders {1} to {27} map by position to the arguments after DstTableName,
                // and the column order differs from RFIDP1Row: R1BTPN is third, and {22} fills
                // CRDT with the batch time rather than a source value.
                string SqlInsertValues = "INSERT INTO [{0}] ( [R1WH], [R1RN11], [R1BTPN], [R1MR11], [R1RESNum], [R1ONLL], [R1ONHL], [R1CUST], [R1COMP], [R1MODL], [R1QTY], [R1PNWD], [R1PNLN], [R1PNWA], [R1PNLA], [R1DRWD], [R1DRLN], [R1JOB], [R1CRDT], [R1CRTM], [R1PRCD], [CRDT], [R1SEQNum], [R1PROF], [R1PRDP], [R1UCDP], [R1UCEL] ) VALUES ( {1}, {2}, {3}, {4}, {5}, {6}, {7}, {8}, {9}, {10}, {11}, {12}, {13}, {14}, {15}, {16}, {17}, {18}, {19}, {20}, {21}, {22}, {23}, {24}, {25}, {26}, {27} )";

                try
                {
                    // This statement runs on the source connection against the table named
                    // DstTableName, recording each copied row with an integer date and time.
                    string SqlInsertODBC = "INSERT INTO [{0}] ( [R1WH], [R1RN11], [R1MR11], [R1ONHL], [R1SEQNum], [R1DATE], [R1TIME] ) VALUES ( {1}, {2}, {3}, {4}, {5}, {6}, {7} )";

                    IDbCommand SrcCmd = Source.CreateCommand();
                    SrcCmd.Connection = Source;
                    WriteCmd.Connection = Destination;

                    // One timestamp is taken for the whole batch, so every row in this call gets
                    // the same CRDT, R1DATE and R1TIME.
                    var dateTime = DateAndTime.Now;

                    foreach (var Row in Rows)
                    {
                        try
                        {
                            // The values are formatted into the SQL text by
                            // SqlConnectionManager.AsValueString rather than bound as parameters;
                            // strings pass an extra numeric argument that varies by column.
                            WriteCmd.CommandText = string.Format(SqlInsertValues,
                               DstTableName,
                               SqlConnectionManager.AsValueString(Row.R1WH, 2),
                               SqlConnectionManager.AsValueString(Row.R1RN11, 11),
                               SqlConnectionManager.AsValueString(Row.R1BTPN, 15),
                               SqlConnectionManager.AsValueString(Row.R1MR11, 11),
                               SqlConnectionManager.AsValueString(Row.R1RESNum, 4),
                               SqlConnectionManager.AsValueString(Row.R1ONLL),
                               SqlConnectionManager.AsValueString(Row.R1ONHL),
                               SqlConnectionManager.AsValueString(Row.R1CUST, 6, true),
                               SqlConnectionManager.AsValueString(Row.R1COMP, 15, true),
                               SqlConnectionManager.AsValueString(Row.R1MODL, 15, true),
                               SqlConnectionManager.AsValueString(Row.R1QTY),
                               SqlConnectionManager.AsValueString(Row.R1PNWD),
                               SqlConnectionManager.AsValueString(Row.R1PNLN),
                               SqlConnectionManager.AsValueString(Row.R1PNWA, 12, true),
                               SqlConnectionManager.AsValueString(Row.R1PNLA, 12, true),
                               SqlConnectionManager.AsValueString(Row.R1DRWD),
                               SqlConnectionManager.AsValueString(Row.R1DRLN),
                               SqlConnectionManager.AsValueString(Row.R1JOB),
                               SqlConnectionManager.AsValueString(Row.R1CRDT),
                               SqlConnectionManager.AsValueString(Row.R1CRTM),
                               SqlConnectionManager.AsValueString(Row.R1PRCD),
                               SqlConnectionManager.AsValueString(dateTime, SqlConnectionManager.DateValueFormat.DATE, false),
                               SqlConnectionManager.AsValueString(Row.R1SEQNum),
                               SqlConnectionManager.AsValueString(Row.R1PROF, 50, true),
                               SqlConnectionManager.AsValueString(Row.R1PRDP),
                               SqlConnectionManager.AsValueString(Row.R1UCDP),
                               SqlConnectionManager.AsValueString(Row.R1UCEL)
                               );

                            // The source write-back below runs only if this destination insert
                            // succeeded, because both share one try block.
                            WriteCmd.ExecuteNonQuery();

                            SrcCmd.CommandText = string.Format(SqlInsertODBC,
                               DstTableName,
                               ODBCConnectionManager.AsValueString(Row.R1WH, 2),
                               ODBCConnectionManager.AsValueString(Row.R1RN11, 11),
                               ODBCConnectionManager.AsValueString(Row.R1MR11, 11),
                               ODBCConnectionManager.AsValueString(Row.R1ONHL),
                               ODBCConnectionManager.AsValueString(Row.R1SEQNum),
                               ODBCConnectionManager.AsValueString(int.Parse(dateTime.ToString("yyyyMMdd"))),
                               ODBCConnectionManager.AsValueString(int.Parse(dateTime.ToString("HHmmss")))
                               );

                            SrcCmd.ExecuteNonQuery();
                        }
                        catch (Exception ex)
                        {
                            // A failed row is only logged; the remaining rows are still processed.
                            AppLogger.LogMsg(LogLevel.Error, "Error while upserting row when copying table when performing DATA_SNAPSHOT: {0}", ex);
                        }
                    }

                    // Success means the loop finished, not that every row was written.
                    Success = true;
                }
                catch (Exception ex)
                {
                    AppLogger.LogMsg(LogLevel.Error, "Error while copying table when performing DATA_SNAPSHOT: {0}", ex);
                }
            }
            catch (Exception ex)
            {
                AppLogger.LogMsg(LogLevel.Error, "Error while copying table when performing DATA_SNAPSHOT: {0}", ex);
            }
            finally
            {
                // Closing here means GetTableSnapshots passes closed connections on to
                // Misc.CopyTable for the same table.
                Destination.Close();
                Source.Close();
            }

            return Success;
        }
    }
}
