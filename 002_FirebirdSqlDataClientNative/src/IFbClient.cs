/*
 * Declares the engine's entry points with the managed types the provider passes. Handles are ref
 * FirebirdHandle subclasses, parameter and item buffers are byte arrays with explicit short
 * lengths, and XSQLDA and TEB blocks are raw IntPtr. The status vector is marked In, Out, so what
 * the engine writes into it comes back in the caller's array, where Native.Check looks at element
 * 1. Service handles are plain ints, not handle objects.
 */
using System;
using System.Runtime.InteropServices;

using FirebirdSql.Data.Client.Native.Handle;

namespace FirebirdSql.Data.Client.Native
{
	/// <summary>
	/// The engine's entry points as the rest of the provider calls them. Each but isc_vax_integer
	/// returns the status code, and errors come back in the status vector, not as exceptions.
	/// </summary>
	internal interface IFbClient
	{
		/// <summary>
		/// sliceLength goes in as the buffer's byte count; arrayId is read on get and written back
		/// on put, where the callers pass 0 and receive the new array's id.
		/// </summary>
		IntPtr isc_array_get_slice([In, Out] IntPtr[] statusVector, ref DatabaseHandle dbHandle,
			ref TransactionHandle trHandle, ref Int64 arrayId, IntPtr desc, byte[] destArray,
			ref int sliceLength);
		IntPtr isc_array_put_slice([In, Out] IntPtr[] statusVector, ref DatabaseHandle dbHandle,
			ref TransactionHandle trHandle, ref Int64 arrayId, IntPtr desc, byte[] sourceArray,
			ref int sliceLength);
		/// <summary>
		/// blobId is written back with the new blob's id; every caller here passes 0 and null for
		/// the bpb.
		/// </summary>
		IntPtr isc_create_blob2([In, Out] IntPtr[] statusVector, ref DatabaseHandle dbHandle,
			ref TransactionHandle trHandle, ref BlobHandle blobHandle, ref Int64 blobId,
			Int16 bpbLength, byte[] bpbAddress);
		IntPtr isc_open_blob2([In, Out] IntPtr[] statusVector, ref DatabaseHandle dbHandle,
			ref TransactionHandle trHandle, ref BlobHandle blobHandle, ref Int64 blobId,
			Int16 bpbLength, byte[] bpbAddress);
		/// <summary>
		/// actualSegLength returns how many bytes of segBuffer were filled; the test keeps reading
		/// while the result is 0 or the partial-segment code.
		/// </summary>
		IntPtr isc_get_segment([In, Out] IntPtr[] statusVector, ref BlobHandle blobHandle,
			ref Int16 actualSegLength, Int16 segBufferLength, byte[] segBuffer);
		IntPtr isc_put_segment([In, Out] IntPtr[] statusVector, ref BlobHandle blobHandle,
			Int16 segBufferLength, byte[] segBuffer);
		IntPtr isc_cancel_blob([In, Out] IntPtr[] statusVector, ref BlobHandle blobHandle);
		IntPtr isc_close_blob([In, Out] IntPtr[] statusVector, ref BlobHandle blobHandle);
		IntPtr isc_attach_database([In, Out] IntPtr[] statusVector, short dbNameLength,
			byte[] dbName, ref DatabaseHandle dbHandle, short parmBufferLength, byte[] parmBuffer);
		IntPtr isc_detach_database([In, Out] IntPtr[] statusVector, ref DatabaseHandle dbHandle);
		IntPtr isc_database_info([In, Out] IntPtr[] statusVector, ref DatabaseHandle dbHandle,
			short itemListBufferLength, byte[] itemListBuffer, short resultBufferLength,
			byte[] resultBuffer);
		IntPtr isc_create_database([In, Out] IntPtr[] statusVector, short dbNameLength,
			byte[] dbName, ref DatabaseHandle dbHandle, short parmBufferLength, byte[] parmBuffer,
			short dbType);
		IntPtr isc_drop_database([In, Out] IntPtr[] statusVector, ref DatabaseHandle dbHandle);
		/// <summary>
		/// tebVectorAddress points at dbHandleCount TEB entries laid out in unmanaged memory, as
		/// Native.Start builds one for a single database.
		/// </summary>
		IntPtr isc_start_multiple([In, Out] IntPtr[] statusVector, ref TransactionHandle trHandle,
			short dbHandleCount, IntPtr tebVectorAddress);
		IntPtr isc_commit_transaction([In, Out] IntPtr[] statusVector,
			ref TransactionHandle trHandle);
		IntPtr isc_commit_retaining([In, Out] IntPtr[] statusVector,
			ref TransactionHandle trHandle);
		IntPtr isc_rollback_transaction([In, Out] IntPtr[] statusVector,
			ref TransactionHandle trHandle);
		IntPtr isc_rollback_retaining([In, Out] IntPtr[] statusVector,
			ref TransactionHandle trHandle);
		IntPtr fb_cancel_operation([In, Out] IntPtr[] statusVector, ref DatabaseHandle dbHandle,
			int option);
		IntPtr isc_dsql_allocate_statement([In, Out] IntPtr[] statusVector,
			ref DatabaseHandle dbHandle, ref StatementHandle stmtHandle);
		IntPtr isc_dsql_describe([In, Out] IntPtr[] statusVector, ref StatementHandle stmtHandle,
			short daVersion, IntPtr xsqlda);
		IntPtr isc_dsql_describe_bind([In, Out] IntPtr[] statusVector,
			ref StatementHandle stmtHandle, short daVersion, IntPtr xsqlda);
		/// <summary>
		/// xsqlda may be IntPtr.Zero; callers then run isc_dsql_describe afterwards to fill their
		/// output XSQLDA.
		/// </summary>
		IntPtr isc_dsql_prepare([In, Out] IntPtr[] statusVector, ref TransactionHandle trHandle,
			ref StatementHandle stmtHandle, short length, byte[] statement, short dialect,
			IntPtr xsqlda);
		IntPtr isc_dsql_execute([In, Out] IntPtr[] statusVector, ref TransactionHandle trHandle,
			ref StatementHandle stmtHandle, short daVersion, IntPtr xsqlda);
		/// <summary>
		/// Takes both an input and an output XSQLDA; Scalar passes no input and gets the single
		/// row's values in outXsqlda without a fetch.
		/// </summary>
		IntPtr isc_dsql_execute2([In, Out] IntPtr[] statusVector, ref TransactionHandle trHandle,
			ref StatementHandle stmtHandle, short da_version, IntPtr inXsqlda, IntPtr outXsqlda);
		/// <summary>
		/// Returns 0 while a row was placed in xsqlda; the test requires 100 once the rows run out.
		/// </summary>
		IntPtr isc_dsql_fetch([In, Out] IntPtr[] statusVector, ref StatementHandle stmtHandle,
			short daVersion, IntPtr xsqlda);
		IntPtr isc_dsql_free_statement([In, Out] IntPtr[] statusVector,
			ref StatementHandle stmtHandle, short option);
		IntPtr isc_dsql_sql_info([In, Out] IntPtr[] statusVector, ref StatementHandle stmtHandle,
			short itemsLength, byte[] items, short bufferLength, byte[] buffer);
		/// <summary>
		/// The one entry without a status vector: it returns the integer read from the first length
		/// bytes, which InfoValue uses both for a 2-byte length and for the value after it.
		/// </summary>
		IntPtr isc_vax_integer(byte[] buffer, short length);
		/// <summary>
		/// serviceLength is the byte count of service, 11 for "service_mgr" in every call shown.
		/// </summary>
		IntPtr isc_service_attach([In, Out] IntPtr[] statusVector, short serviceLength,
			string service, ref int svcHandle, short spbLength, byte[] spb);
		IntPtr isc_service_start([In, Out] IntPtr[] statusVector, ref int svcHandle,
			ref int reserved, short spbLength, byte[] spb);
		IntPtr isc_service_detach([In, Out] IntPtr[] statusVector, ref int svcHandle);
		IntPtr isc_service_query([In, Out] IntPtr[] statusVector, ref int svcHandle,
			ref int reserved, short sendSpbLength, byte[] sendSpb, short requestSpbLength,
			byte[] requestSpb, short bufferLength, byte[] buffer);
	}
}
