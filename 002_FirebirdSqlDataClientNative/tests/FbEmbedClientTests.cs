/*
 * Exercises IFbClient through FbEmbedClient against a real database file. xUnit builds a new
 * instance for each test: its constructor creates test.fdb in a fresh temp folder, and Dispose
 * detaches and deletes that folder. The tests share the helpers in Native and Sqlda and two
 * private ones here: StartWithTable creates table T and commits it with retaining, and Scalar runs
 * a one-value SELECT through isc_dsql_execute2. The instance status vector is reused by every
 * call, so each assertion on status[1] sees the most recent call. Only
 * Cancel_StopsARunningStatement uses a second vector, on a second thread.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Runtime.InteropServices;
using System.Text;
using System.Threading;
using System.Threading.Tasks;

using FirebirdSql.Data.Client.Native;
using FirebirdSql.Data.Client.Native.Handle;
using FirebirdSqlDataClientNative.Example;
using Xunit;

namespace FirebirdSqlDataClientNative.Tests
{
	/// <summary>
	/// Each test gets a new database file in a temp folder, attached through FbEmbedClient as IFbClient.
	/// </summary>
	public class FbEmbedClientTests : IDisposable
	{
		private readonly IFbClient client = new FbEmbedClient();
		private readonly IntPtr[] status = Native.Status();
		private readonly string folder = Directory.CreateTempSubdirectory().FullName;
		private readonly byte[] name;
		/// <summary>
		/// Not readonly, because every ref call may hand back a new DatabaseHandle instance.
		/// </summary>
		private DatabaseHandle db = new DatabaseHandle();

		public FbEmbedClientTests()
		{
			name = Native.Bytes(Path.Combine(folder, "test.fdb"));
			client.isc_create_database(status, (short)name.Length, name, ref db, (short)Native.Dpb.Length, Native.Dpb, 0);
			Native.Check(status, "create database");
		}

		public void Dispose()
		{
			// Its status is not checked, so a test that already dropped the database still gets
			// its folder deleted.
			client.isc_detach_database(status, ref db);
			Directory.Delete(folder, true);
		}

		/// <summary>Runs a singleton SELECT with isc_dsql_execute2 and returns its one value.</summary>
		private object Scalar(TransactionHandle tr, string sql)
		{
			StatementHandle stmt = new StatementHandle();
			byte[] text = Native.Bytes(sql);
			using Sqlda output = new Sqlda(1);
			client.isc_dsql_allocate_statement(status, ref db, ref stmt);
			// Prepares with no XSQLDA and describes afterwards, so the one output column has its
			// type and length before Allocate sizes its buffers.
			client.isc_dsql_prepare(status, ref tr, ref stmt, (short)text.Length, text, 3, IntPtr.Zero);
			client.isc_dsql_describe(status, ref stmt, 1, output.Pointer);
			output.Allocate();
			client.isc_dsql_execute2(status, ref tr, ref stmt, 1, IntPtr.Zero, output.Pointer);
			Native.Check(status, sql);
			client.isc_dsql_free_statement(status, ref stmt, 2);
			// output[0] is read before the using declaration disposes the Sqlda at method exit;
			// SUM and COUNT results come back as long through the indexer's 8-byte default branch.
			return output[0];
		}

		private TransactionHandle StartWithTable(string columns)
		{
			TransactionHandle tr = Native.Start(client, status, db);
			Native.Check(status, "start transaction");
			Native.Execute(client, status, db, tr, $"CREATE TABLE T ({columns})");
			client.isc_commit_retaining(status, ref tr);
			Native.Check(status, "commit retaining");
			return tr;
		}

		[Fact]
		public void Databases_PageSizeDetachAttachDrop()
		{
			byte[] info = new byte[16];
			client.isc_database_info(status, ref db, 2, new byte[] { 14, 1 }, (short)info.Length, info);
			Native.Check(status, "database info");
			Assert.Equal(14, info[0]);
			Assert.Equal(8192, Native.InfoValue(client, info, 1));

			client.isc_detach_database(status, ref db);
			Native.Check(status, "detach");
			client.isc_attach_database(status, (short)name.Length, name, ref db, (short)Native.Dpb.Length, Native.Dpb);
			Native.Check(status, "attach");
			client.isc_drop_database(status, ref db);
			Native.Check(status, "drop");
			Assert.False(File.Exists(Encoding.UTF8.GetString(name)));
		}

		[Fact]
		public void Transactions_CommitAndRollback()
		{
			TransactionHandle tr = StartWithTable("ID INTEGER");
			Native.Execute(client, status, db, tr, "INSERT INTO T VALUES (?)", 1);
			client.isc_rollback_retaining(status, ref tr);
			Native.Check(status, "rollback retaining");
			Native.Execute(client, status, db, tr, "INSERT INTO T VALUES (?)", 2);
			client.isc_commit_transaction(status, ref tr);
			Native.Check(status, "commit");

			// Row 3 goes into a fresh transaction that is rolled back, so with row 1 already
			// undone the SUM(ID) below is 2.
			tr = Native.Start(client, status, db);
			Native.Execute(client, status, db, tr, "INSERT INTO T VALUES (?)", 3);
			client.isc_rollback_transaction(status, ref tr);
			Native.Check(status, "rollback");

			tr = Native.Start(client, status, db);
			// Only the row committed after the retaining rollback is left.
			Assert.Equal(2L, Scalar(tr, "SELECT SUM(ID) FROM T"));
			client.isc_commit_transaction(status, ref tr);
		}

		[Fact]
		public void Statements_PrepareDescribeExecuteFetch()
		{
			TransactionHandle tr = StartWithTable("ID INTEGER, NAME VARCHAR(20)");
			Native.Execute(client, status, db, tr, "INSERT INTO T VALUES (?, ?)", 1, "Ann");
			Native.Execute(client, status, db, tr, "INSERT INTO T VALUES (?, ?)", 2, "Bo");

			StatementHandle stmt = new StatementHandle();
			byte[] sql = Native.Bytes("SELECT ID, NAME FROM T ORDER BY ID");
			byte[] info = new byte[16];
			List<string> rows = new List<string>();
			using (Sqlda output = new Sqlda(2))
			{
				client.isc_dsql_allocate_statement(status, ref db, ref stmt);
				client.isc_dsql_prepare(status, ref tr, ref stmt, (short)sql.Length, sql, 3, IntPtr.Zero);
				client.isc_dsql_describe(status, ref stmt, 1, output.Pointer);
				// The info answer has the layout InfoValue reads from offset 1; its value is
				// asserted to be 1 below.
				client.isc_dsql_sql_info(status, ref stmt, 1, new byte[] { 21 }, (short)info.Length, info);
				Native.Check(status, "describe");
				output.Allocate();
				client.isc_dsql_execute(status, ref tr, ref stmt, 1, IntPtr.Zero);
				IntPtr fetched;
				while ((fetched = client.isc_dsql_fetch(status, ref stmt, 1, output.Pointer)) == IntPtr.Zero)
				{
					rows.Add($"{output[0]} {output[1]}");
				}
				// The loop stops on the first nonzero fetch result, which must be 100 rather than
				// an error code.
				Assert.Equal(100, (long)fetched);
			}
			client.isc_dsql_free_statement(status, ref stmt, 2);
			Native.Check(status, "free");

			Assert.Equal(1, Native.InfoValue(client, info, 1));
			Assert.Equal(new[] { "1 Ann", "2 Bo" }, rows);
			Assert.Equal(2L, Scalar(tr, "SELECT COUNT(*) FROM T"));
		}

		[Fact]
		public void Blobs_WrittenReadBackAndCancelled()
		{
			TransactionHandle tr = Native.Start(client, status, db);
			BlobHandle blob = new BlobHandle();
			long blobId = 0;
			foreach (string part in new[] { "first segment, ", "second segment" })
			{
				// blobId is 0 only before the first create, so both parts are written to one blob
				// as two segments.
				if (blobId == 0)
				{
					client.isc_create_blob2(status, ref db, ref tr, ref blob, ref blobId, 0, null);
				}
				byte[] bytes = Native.Bytes(part);
				client.isc_put_segment(status, ref blob, (short)bytes.Length, bytes);
			}
			client.isc_close_blob(status, ref blob);
			Native.Check(status, "write blob");

			StringBuilder read = new StringBuilder();
			// The 10-byte buffer is smaller than either segment: the 15-byte "first segment, "
			// comes back as 10 then 5 bytes, and the 14-byte second segment as 10 then 4.
			byte[] buffer = new byte[10];
			short length = 0;
			client.isc_open_blob2(status, ref db, ref tr, ref blob, ref blobId, 0, null);
			Native.Check(status, "open blob");
			// A segment longer than the buffer comes back in parts (isc_segment), until isc_segstr_eof.
			long result;
			while ((result = (long)client.isc_get_segment(status, ref blob, ref length, (short)buffer.Length, buffer)) == 0 || result == 335544366)
			{
				read.Append(Encoding.UTF8.GetString(buffer, 0, length));
			}
			Assert.Equal(335544367, result);
			client.isc_close_blob(status, ref blob);
			Assert.Equal("first segment, second segment", read.ToString());

			long cancelledId = 0;
			client.isc_create_blob2(status, ref db, ref tr, ref blob, ref cancelledId, 0, null);
			// Cancelling discards the blob just created; its id is never stored in any row.
			client.isc_cancel_blob(status, ref blob);
			Native.Check(status, "cancel blob");
			client.isc_commit_transaction(status, ref tr);
		}

		[Fact]
		public void Arrays_SliceWrittenAndReadBack()
		{
			TransactionHandle tr = StartWithTable("ID INTEGER, A INTEGER[3]");
			Native.Execute(client, status, db, tr, "INSERT INTO T (ID) VALUES (?)", 1);
			IntPtr desc = Native.IntegerArrayDesc("T", "A", 3);
			byte[] written = new byte[12], read = new byte[12];
			// Seed 7 makes the 12 bytes repeatable; any bit pattern is a valid INTEGER, so read
			// must match written exactly.
			new Random(7).NextBytes(written);
			int length = written.Length;
			long arrayId = 0;
			client.isc_array_put_slice(status, ref db, ref tr, ref arrayId, desc, written, ref length);
			Native.Check(status, "put slice");
			Native.Execute(client, status, db, tr, "UPDATE T SET A = ? WHERE ID = ?", arrayId, 1);

			// The array column reads back as its 8-byte id through the indexer's default branch.
			arrayId = (long)Scalar(tr, "SELECT A FROM T");
			client.isc_array_get_slice(status, ref db, ref tr, ref arrayId, desc, read, ref length);
			Marshal.FreeHGlobal(desc);
			Native.Check(status, "get slice");
			Assert.Equal(written, read);
			client.isc_commit_transaction(status, ref tr);
		}

		[Fact]
		public void Services_VersionAndStatistics()
		{
			int svc = 0, reserved = 0;
			client.isc_service_attach(status, 11, "service_mgr", ref svc, (short)Native.Spb.Length, Native.Spb);
			Native.Check(status, "service attach");
			byte[] answer = new byte[4096];
			client.isc_service_query(status, ref svc, ref reserved, 0, null, 1, new byte[] { 55 }, (short)answer.Length, answer);
			Native.Check(status, "server version");
			Assert.Contains("Firebird", Encoding.UTF8.GetString(answer, 3, answer[1] | answer[2] << 8));

			// isc_action_svc_db_stats on this database, header page only, read with isc_info_svc_to_eof.
			List<byte> start = new List<byte> { 11, 106, (byte)name.Length, 0 };
			start.AddRange(name);
			start.AddRange(new byte[] { 108, 4, 0, 0, 0 });
			client.isc_service_start(status, ref svc, ref reserved, (short)start.Count, start.ToArray());
			Native.Check(status, "service start");
			client.isc_service_query(status, ref svc, ref reserved, 0, null, 1, new byte[] { 63 }, (short)answer.Length, answer);
			Native.Check(status, "service output");
			// Byte 0 of the answer repeats the requested item, followed by the 2-byte length and
			// the text.
			Assert.Equal(63, answer[0]);
			Assert.Contains("Database header page information", Encoding.UTF8.GetString(answer, 3, answer[1] | answer[2] << 8));
			client.isc_service_detach(status, ref svc);
			Native.Check(status, "service detach");
		}

		[Fact]
		public async Task Cancel_StopsARunningStatement()
		{
			TransactionHandle tr = Native.Start(client, status, db);
			// Cancelling is enabled on this attachment before the other thread starts raising.
			client.fb_cancel_operation(status, ref db, 2);
			Native.Check(status, "cancel enable");
			// fb_cancel_raise, tried until a statement is running (until then: isc_nothing_to_cancel).
			Task cancel = Task.Run(() =>
			{
				// A local copy, so the ref call on this thread cannot replace the db field the
				// main thread is using.
				DatabaseHandle other = db;
				IntPtr[] cancelStatus = Native.Status();
				int tries = 0;
				// At most 100 tries, 100 ms apart, about ten seconds; the loop ends as soon as a
				// raise leaves element 1 of its own status at zero.
				do
				{
					Thread.Sleep(100);
					client.fb_cancel_operation(cancelStatus, ref other, 3);
				}
				while (cancelStatus[1] != IntPtr.Zero && ++tries < 100);
			});
			// The triple cross join of RDB$TYPES runs long enough to be cancelled; the failed
			// status then makes Scalar's Check throw.
			Assert.Throws<InvalidOperationException>(() => Scalar(tr, "SELECT COUNT(*) FROM RDB$TYPES A, RDB$TYPES B, RDB$TYPES C"));
			// The shared status still holds the cancelled statement's error, since Check threw
			// right after execute2 with no later call.
			Assert.Equal(335544794, (long)status[1]);
			await cancel;
			client.isc_rollback_transaction(status, ref tr);
		}

		[Fact]
		public void Errors_ComeBackInTheStatusVector()
		{
			DatabaseHandle missing = new DatabaseHandle();
			byte[] path = Native.Bytes(Path.Combine(folder, "missing.fdb"));
			client.isc_attach_database(status, (short)path.Length, path, ref missing, (short)Native.Dpb.Length, Native.Dpb);
			Assert.Equal(335544344, (long)status[1]);
			// The failed attach leaves the fresh handle at 0, its invalid value.
			Assert.True(missing.IsInvalid);

			TransactionHandle tr = Native.Start(client, status, db);
			// Prepare fails on the malformed SQL, so Check throws inside Execute and status[1]
			// keeps the engine's code.
			Assert.Throws<InvalidOperationException>(() => Native.Execute(client, status, db, tr, "SELECT FROM"));
			Assert.NotEqual(IntPtr.Zero, status[1]);
			client.isc_rollback_transaction(status, ref tr);
		}
	}
}
