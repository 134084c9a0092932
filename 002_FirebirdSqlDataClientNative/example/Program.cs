/*
 * Runs the native call sequence once against an embedded database file and prints each result. It
 * creates the file and reads its page size, then creates a table and inserts two rows in one
 * transaction. It stores an array slice and a blob and reads both back, asks the service manager
 * for the server version, and tries cancelling. Finally it detaches, attaches again and drops the
 * database. One status vector is shared by every call, so each Native.Check reads only what the
 * call just before it left.
 */
using System;
using System.IO;
using System.Runtime.InteropServices;

using FirebirdSql.Data.Client.Native;
using FirebirdSql.Data.Client.Native.Handle;

namespace FirebirdSqlDataClientNative.Example
{
	/// <summary>
	/// Does the provider's part around FbEmbedClient on a database file of its own:
	/// dotnet run --project 002_FirebirdSqlDataClientNative/example [path]
	/// </summary>
	internal static class Program
	{
		private static void Main(string[] args)
		{
			string path = args.Length > 0 ? Path.GetFullPath(args[0]) : Path.Combine(Path.GetTempPath(), "fbembed-example.fdb");
			// File.Delete does nothing when the file is absent, so a rerun always starts from no
			// file.
			File.Delete(path);
			IFbClient client = new FbEmbedClient();
			IntPtr[] status = Native.Status();

			// Create the database and read its page size.
			byte[] name = Native.Bytes(path);
			DatabaseHandle db = new DatabaseHandle();
			client.isc_create_database(status, (short)name.Length, name, ref db, (short)Native.Dpb.Length, Native.Dpb, 0);
			Native.Check(status, "create database");
			byte[] info = new byte[16];
			// The answer has byte 0 repeating the item code, then a 2-byte length, then the value,
			// which is why InfoValue starts reading at offset 1.
			client.isc_database_info(status, ref db, 2, new byte[] { 14, 1 }, (short)info.Length, info);
			Native.Check(status, "database info");
			Console.WriteLine($"Created {path}, page size {Native.InfoValue(client, info, 1)}");

			// A table, two rows, and the rows read back with fetch.
			TransactionHandle tr = Native.Start(client, status, db);
			Native.Check(status, "start transaction");
			Native.Execute(client, status, db, tr, "CREATE TABLE PERSON (ID INTEGER, NAME VARCHAR(20), SCORES INTEGER[3])");
			// Commits the CREATE TABLE but keeps tr open, so the inserts below run on the same
			// handle against the committed table.
			client.isc_commit_retaining(status, ref tr);
			Native.Check(status, "commit retaining");
			// Each value goes through the Sqlda setter: 1 is written as a 4-byte int, "Ann" as a
			// 2-byte length of 3 followed by its 3 UTF-8 bytes.
			Native.Execute(client, status, db, tr, "INSERT INTO PERSON (ID, NAME) VALUES (?, ?)", 1, "Ann");
			Native.Execute(client, status, db, tr, "INSERT INTO PERSON (ID, NAME) VALUES (?, ?)", 2, "Bo");
			Console.WriteLine("Transaction started, table created and committed retaining, two rows inserted");

			// Ann's scores written as an array slice, stored in her row, read back below.
			IntPtr desc = Native.IntegerArrayDesc("PERSON", "SCORES", 3);
			byte[] scores = new byte[12];
			// Copies the three ints in machine byte order, 12 bytes in all, matching the 1..3
			// INTEGER slice the descriptor declares.
			Buffer.BlockCopy(new[] { 10, 20, 30 }, 0, scores, 0, scores.Length);
			int sliceLength = scores.Length;
			long arrayId = 0;
			// arrayId starts at 0 and the engine writes the new array's id back; the row only
			// holds the array once the UPDATE stores that id.
			client.isc_array_put_slice(status, ref db, ref tr, ref arrayId, desc, scores, ref sliceLength);
			Native.Check(status, "put slice");
			Native.Execute(client, status, db, tr, "UPDATE PERSON SET SCORES = ? WHERE ID = ?", arrayId, 1);
			StatementHandle stmt = new StatementHandle();
			client.isc_dsql_allocate_statement(status, ref db, ref stmt);
			byte[] sql = Native.Bytes("SELECT ID, NAME, SCORES FROM PERSON ORDER BY ID");
			using (Sqlda output = new Sqlda(3))
			{
				client.isc_dsql_prepare(status, ref tr, ref stmt, (short)sql.Length, sql, 3, output.Pointer);
				client.isc_dsql_describe(status, ref stmt, 1, output.Pointer);
				output.Allocate();
				client.isc_dsql_execute(status, ref tr, ref stmt, 1, IntPtr.Zero);
				Native.Check(status, "select");
				while ((long)client.isc_dsql_fetch(status, ref stmt, 1, output.Pointer) == 0)
				{
					Console.WriteLine($"Fetched {output[0]} {output[1]}");
					// Bo's SCORES was never set, so its null indicator is -1 and the indexer
					// returns null; only Ann's row reads a slice.
					if (output[2] is long id)
					{
						byte[] slice = new byte[12];
						client.isc_array_get_slice(status, ref db, ref tr, ref id, desc, slice, ref sliceLength);
						Native.Check(status, "get slice");
						// MemoryMarshal.Cast views the 12 bytes as three ints, so Ann's line ends
						// in 10 20 30.
						Console.WriteLine($"Scores of {output[0]} read back: {string.Join(" ", MemoryMarshal.Cast<byte, int>(slice).ToArray())}");
					}
				}
			}
			client.isc_dsql_free_statement(status, ref stmt, 2);
			// Freed only after the loop, since each get_slice call reads this descriptor.
			Marshal.FreeHGlobal(desc);

			// A blob written, then read back by its id.
			BlobHandle blob = new BlobHandle();
			long blobId = 0;
			byte[] text = Native.Bytes("a blob's bytes");
			client.isc_create_blob2(status, ref db, ref tr, ref blob, ref blobId, 0, null);
			client.isc_put_segment(status, ref blob, (short)text.Length, text);
			client.isc_close_blob(status, ref blob);
			Native.Check(status, "write blob");
			byte[] segment = new byte[64];
			short read = 0;
			// Opens the blob by the id isc_create_blob2 wrote into blobId; the 64-byte buffer
			// holds the whole 14-byte text, so read comes back as 14.
			client.isc_open_blob2(status, ref db, ref tr, ref blob, ref blobId, 0, null);
			client.isc_get_segment(status, ref blob, ref read, (short)segment.Length, segment);
			client.isc_close_blob(status, ref blob);
			Native.Check(status, "read blob");
			Console.WriteLine($"Blob read back: {System.Text.Encoding.UTF8.GetString(segment, 0, read)}");
			client.isc_commit_transaction(status, ref tr);
			Native.Check(status, "commit");

			// The service manager's server version.
			int svc = 0, reserved = 0;
			client.isc_service_attach(status, 11, "service_mgr", ref svc, (short)Native.Spb.Length, Native.Spb);
			Native.Check(status, "service attach");
			byte[] answer = new byte[256];
			client.isc_service_query(status, ref svc, ref reserved, 0, null, 1, new byte[] { 55 }, (short)answer.Length, answer);
			client.isc_service_detach(status, ref svc);
			Native.Check(status, "service query");
			// The length is answer[1] | (answer[2] << 8), because << binds tighter than |; the
			// text starts at byte 3.
			Console.WriteLine($"Server version: {System.Text.Encoding.UTF8.GetString(answer, 3, answer[1] | answer[2] << 8)}");

			// Cancelling enabled; a raise with no statement running finds nothing to cancel.
			client.fb_cancel_operation(status, ref db, 2);
			Native.Check(status, "cancel enable");
			client.fb_cancel_operation(status, ref db, 3);
			// This second call is not checked, so the code it leaves in status[1] is printed
			// instead of thrown.
			Console.WriteLine($"Cancelling enabled; a raise with nothing running answers {status[1]} (isc_nothing_to_cancel)");

			// Detach, attach and drop.
			client.isc_detach_database(status, ref db);
			// Reattaches by the same name bytes through the same ref handle that isc_drop_database
			// then uses, so File.Exists prints False.
			client.isc_attach_database(status, (short)name.Length, name, ref db, (short)Native.Dpb.Length, Native.Dpb);
			client.isc_drop_database(status, ref db);
			Native.Check(status, "drop database");
			Console.WriteLine($"Detached, attached again and dropped; file left: {File.Exists(path)}");

			// A harmless mistake: attaching a file that is not there.
			byte[] missing = Native.Bytes(path + ".missing");
			client.isc_attach_database(status, (short)missing.Length, missing, ref db, (short)Native.Dpb.Length, Native.Dpb);
			// No Check follows, so the failed attach only prints its code and Main returns
			// normally.
			Console.WriteLine($"mistake, as expected: attaching {path}.missing gives error {status[1]}");
		}
	}
}
