/*
 * Reads station records from and writes event-log rows to SQL Server. Each query method opens its
 * own connection from Globals.GetMSSQLCsString(), passes it through VerifyConnection, and runs its
 * one command only if the open succeeded. VerifyConnection reports every open attempt to
 * SqlConnectionStateChanged. That method compares the result with a shared static last-known state
 * and raises the static SqlConnectionStateChange event only when the state flips, so subscribers
 * hear about transitions rather than every call. Exceptions in the query methods are logged and
 * swallowed, and callers get an empty or partial list or false instead.
 */
using RenleTro.Data;
using System;
using System.Net.Mime;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Threading;
using Microsoft.VisualBasic.CompilerServices;
#pragma warning disable 528,1718
using System.Data.SqlClient;
using RenleTro.Logger;
using RenleTro.CabineTRACK.PRITAVIK.Comm.UI;

namespace CabineTRACK.Talvonia.Core
{
	public class DBManager : SqlConnectionManager
	{
		/// <summary>
		/// Handlers receive whether the latest open succeeded and a message; on failure it is the
		/// exception text, on success it is whatever string the caller passed in.
		/// </summary>
		public delegate void SqlConnectionStateChangeDelegate(bool IsOpen, string ErrMsg);

		private static SqlConnectionStateChangeDelegate SqlConnectionStateChangeEvent;
		public static event SqlConnectionStateChangeDelegate SqlConnectionStateChange
		{
			// Lock-free add: combine onto a snapshot and publish it with CompareExchange. If
			// another thread changed the field meanwhile, the returned value differs from the
			// snapshot and the loop retries on the fresh value, so no concurrent subscription is
			// lost.
			add
			{
				SqlConnectionStateChangeDelegate origEvent = SqlConnectionStateChangeEvent;
				SqlConnectionStateChangeDelegate modEvent;
				do
				{
					modEvent = origEvent;
					SqlConnectionStateChangeDelegate tmpDelegate = (SqlConnectionStateChangeDelegate)Delegate.Combine(modEvent, value);
					origEvent = Interlocked.CompareExchange(ref SqlConnectionStateChangeEvent, tmpDelegate, modEvent);
				}
				while (origEvent != modEvent);
			}
			// Same compare-and-retry loop as add, using Delegate.Remove instead of Combine.
			remove
			{
				SqlConnectionStateChangeDelegate origEvent = SqlConnectionStateChangeEvent;
				SqlConnectionStateChangeDelegate modEvent;
				do
				{
					modEvent = origEvent;
					SqlConnectionStateChangeDelegate tmpDelegate = (SqlConnectionStateChangeDelegate)Delegate.Remove(modEvent, value);
					origEvent = Interlocked.CompareExchange(ref SqlConnectionStateChangeEvent, tmpDelegate, modEvent);
				}
				while (origEvent != modEvent);
			}
		}

		/// <summary>
		/// Starts false, so a first failed open raises no event, while the first successful one
		/// raises it with IsOpen true.
		/// </summary>
		private static bool lastKnownSqlState;
		private static readonly object sqlStateLock = new object();

		/// <summary>
		/// Opens the caller's connection and leaves it open for the caller's command; returns true
		/// only if State is Open afterwards. An exception overwrites ErrMsg with its message and is
		/// logged. Either way the result goes to SqlConnectionStateChanged before returning.
		/// </summary>
		internal static bool VerifyConnection(SqlConnection sqlConnection, [Optional, DefaultParameterValue("")] ref string ErrMsg)
		{
			bool Retval = false;
			try
			{
				sqlConnection.Open();
				Retval = sqlConnection.State == System.Data.ConnectionState.Open;
			}
			catch (Exception ex)
			{
				ProjectData.SetProjectError(ex);
				Retval = false;
				ErrMsg = ex.Message;
                AppLogger.LogMsg(LogLevel.Error, "*** Database connection error: {0}", new object[]
				{
					ex.Message
				});
				ProjectData.ClearProjectError();
			}
			SqlConnectionStateChanged(Retval, ErrMsg);
			return Retval;
		}

		private static void SqlConnectionStateChanged(bool IsOpen, string ErrMsg)
		{
			// Concurrent calls compare, notify and set the state in turn, so one flip notifies once.
			lock (sqlStateLock)
			{
				// Only a change notifies; e.g. with the stored state true, a run of successful
				// opens raises nothing and the first failure raises (false, message).
				if (DBManager.lastKnownSqlState != IsOpen)
				{
					// Copied to a local so the null check and the call use the same delegate even
					// if a subscriber detaches in between.
					SqlConnectionStateChangeDelegate handler = SqlConnectionStateChangeEvent;
					if (handler != null)
					{
						handler(IsOpen, ErrMsg);
					}
					// Set after the handlers run, so if a handler throws, the stored state stays
					// unchanged and the next call notifies again.
					DBManager.lastKnownSqlState = IsOpen;
				}
			}
		}

		public static List<StationMaster> GetStationList()
		{
			List<StationMaster> list = new List<StationMaster>();
			try
			{
				using (var sqlConnection = new SqlConnection(Globals.GetMSSQLCsString()))
				{
					string ErrMsg = "";
					if (VerifyConnection(sqlConnection, ref ErrMsg))
					{
                        using (SqlCommand sqlCommand = new SqlCommand("SELECT [Name], [Description], [IPAddress], [StationAlias] FROM [tStations] WHERE [AppType] = 3", sqlConnection))
						{
							using (SqlDataReader sqlDataReader = sqlCommand.ExecuteReader())
							{
								while (sqlDataReader.Read())
								{
									StationMaster sm = new StationMaster();
									sm.Name = GetStringValue(sqlDataReader["Name"], "None", true);
									sm.Description = GetStringValue(sqlDataReader["Description"], "", true);
									sm.IPAddress = GetStringValue(sqlDataReader["IPAddress"], "127.0.0.1", true);
                                    sm.StationAlias = GetStringValue(sqlDataReader["StationAlias"], null, true);
                                    list.Add(sm);
								}
							}
						}
					}
				}
			}
			catch (Exception ex)
			{
				ProjectData.SetProjectError(ex);
				AppLogger.LogMsg(LogLevel.Info, "Getting Scale List failed. See error. {0}", new object[]
				{
					ex
				});
				ProjectData.ClearProjectError();
			}
			return list;
		}

        /// <summary>
        /// Inserts one EventLog row through parameters, with Level sized 20 and Message 500 by
        /// AsSqlParameter. Returns true only when exactly one row was affected; it returns false if
        /// the connection could not be opened or any step threw.
        /// </summary>
        public static bool LogEvent(DateTime Timestamp, string Level, string Message)
        {
            var retval = false;
            try
            {
                using (var sqlConnection = new SqlConnection(Globals.GetMSSQLCsString()))
                {
                    string ErrMsg = "";
                    if (VerifyConnection(sqlConnection, ref ErrMsg))
                    {
                        using (SqlCommand sqlCommand = new SqlCommand("INSERT INTO [EventLog] ([Timestamp], [Level], [Message]) VALUES(@Timestamp, @Level, @Message)", sqlConnection))
                        {
                            sqlCommand.Parameters.Add(AsSqlParameter("@Timestamp", Timestamp));
                            sqlCommand.Parameters.Add(AsSqlParameter("@Level", Level, 20));
                            sqlCommand.Parameters.Add(AsSqlParameter("@Message", Message, 500));
                            retval = sqlCommand.ExecuteNonQuery() == 1;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                AppLogger.LogMsg(LogLevel.Info, "Error writing log message to table: {0}", new object[]
                {
                    ex
                });
                ProjectData.ClearProjectError();
            }
            return retval;
        }
	}
}
