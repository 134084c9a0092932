/*
 * Bridges the IFbClient interface to the Firebird embedded native library, loaded under the name
 * "fbembed", with one P/Invoke declaration per entry point. Each interface method passes its
 * arguments unchanged to the matching private static extern and returns the native status as an
 * IntPtr without inspecting it. Error details come back through the statusVector array, which is
 * marshalled in and out so the caller can read what the native side wrote. For calls that take
 * typed database, transaction, blob or statement handles, the method calls SetClient(this) on each
 * of those handles once the native call returns. The service calls use plain int handles and skip
 * that step.
 */
using System;
using System.Runtime.InteropServices;

using FirebirdSql.Data.Client.Native.Handle;

namespace FirebirdSql.Data.Client.Native
{
	/// <summary>
	/// The class declares no fields, so instances differ only by identity, and that identity is
	/// what SetClient receives on every handle passed through.
	/// </summary>
	internal class FbEmbedClient : IFbClient
	{
		#region ArrayField methods

		/// <summary>
		/// The extern and the interface method share a name. Because the interface member is
		/// implemented explicitly, a simple-name call inside its body binds to this static extern
		/// and cannot recurse into the interface method.
		/// </summary>
		[DllImport("fbembed")]
		private static extern IntPtr isc_array_get_slice(
			[In, Out] IntPtr[]    statusVector, 
			ref DatabaseHandle dbHandle, 
			ref TransactionHandle trHandle, 
			ref Int64 arrayId, 
			IntPtr desc, 
			byte[] destArray, 
			ref int sliceLength);
		/// <summary>
		/// destArray receives the slice bytes. sliceLength is passed by ref, so the native side can
		/// write its value back to the caller.
		/// </summary>
		IntPtr IFbClient.isc_array_get_slice(
			[In, Out] IntPtr[]    statusVector, 
			ref DatabaseHandle dbHandle, 
			ref TransactionHandle trHandle, 
			ref Int64 arrayId, 
			IntPtr desc, 
			byte[] destArray, 
			ref int sliceLength)
		{
		// The status is held in _ret so the handle bindings below can run before it is returned.
		IntPtr _ret =  isc_array_get_slice(
			statusVector, 
			ref dbHandle, 
			ref trHandle, 
			ref arrayId, 
			desc, 
			destArray, 
			ref sliceLength);
			// This runs after the native call, so the handle that gets bound is whichever handle
			// object the ref variable holds once the call has returned.
			dbHandle.SetClient(this);
			// This binding runs whatever _ret is, so handles passed to a failed call are still
			// tied to this client.
			trHandle.SetClient(this);
			return _ret;
		}

		/// <summary>
		/// This mirrors isc_array_get_slice. Here sourceArray supplies the bytes to write instead
		/// of receiving them.
		/// </summary>
		[DllImport("fbembed")]
		private static extern IntPtr isc_array_put_slice(
			[In, Out] IntPtr[]    statusVector, 
			ref DatabaseHandle dbHandle, 
			ref TransactionHandle trHandle, 
			ref Int64 arrayId, 
			IntPtr desc, 
			byte[] sourceArray, 
			ref int sliceLength);
		IntPtr IFbClient.isc_array_put_slice(
			[In, Out] IntPtr[]    statusVector, 
			ref DatabaseHandle dbHandle, 
			ref TransactionHandle trHandle, 
			ref Int64 arrayId, 
			IntPtr desc, 
			byte[] sourceArray, 
			ref int sliceLength)
		{
		// This follows the same sequence as the read path: call the library, bind the database and
		// transaction handles, then return the status unchanged.
		IntPtr _ret =  isc_array_put_slice(
			statusVector, 
			ref dbHandle, 
			ref trHandle, 
			ref arrayId, 
			desc, 
			sourceArray, 
			ref sliceLength);
			dbHandle.SetClient(this);
			trHandle.SetClient(this);
			return _ret;
		}
		#endregion
		#region BlobField methods

		/// <summary>
		/// blobHandle and blobId are passed by ref, so the library can fill in the new blob's
		/// handle and identifier. bpbLength is an Int16, which caps the parameter buffer at 32767
		/// bytes, and it is passed separately from bpbAddress.
		/// </summary>
		[DllImport("fbembed")]
		private static extern IntPtr isc_create_blob2(
			[In, Out] IntPtr[] statusVector, 
			ref DatabaseHandle dbHandle, 
			ref TransactionHandle trHandle, 
			ref BlobHandle blobHandle, 
			ref Int64 blobId, 
			Int16 bpbLength, 
			byte[] bpbAddress);
		IntPtr IFbClient.isc_create_blob2(
			[In, Out] IntPtr[] statusVector, 
			ref DatabaseHandle dbHandle, 
			ref TransactionHandle trHandle, 
			ref BlobHandle blobHandle, 
			ref Int64 blobId, 
			Int16 bpbLength, 
			byte[] bpbAddress)
		{
		IntPtr _ret =  isc_create_blob2(
			statusVector, 
			ref dbHandle, 
			ref trHandle, 
			ref blobHandle, 
			ref blobId, 
			bpbLength, 
			bpbAddress);
			dbHandle.SetClient(this);
			trHandle.SetClient(this);
			// Three handles are bound here because blob creation involves the database, the
			// transaction and the new blob handle.
			blobHandle.SetClient(this);
			return _ret;
		}

		/// <summary>
		/// The signature is identical to isc_create_blob2. blobId identifies the existing blob to
		/// open, and blobHandle is passed by ref so it can come back filled in.
		/// </summary>
		[DllImport("fbembed")]
		private static extern IntPtr isc_open_blob2(
			[In, Out] IntPtr[] statusVector, 
			ref DatabaseHandle dbHandle, 
			ref TransactionHandle trHandle, 
			ref BlobHandle blobHandle, 
			ref Int64 blobId, 
			Int16 bpbLength, 
			byte[] bpbAddress);
		IntPtr IFbClient.isc_open_blob2(
			[In, Out] IntPtr[] statusVector, 
			ref DatabaseHandle dbHandle, 
			ref TransactionHandle trHandle, 
			ref BlobHandle blobHandle, 
			ref Int64 blobId, 
			Int16 bpbLength, 
			byte[] bpbAddress)
		{
		IntPtr _ret =  isc_open_blob2(
			statusVector, 
			ref dbHandle, 
			ref trHandle, 
			ref blobHandle, 
			ref blobId, 
			bpbLength, 
			bpbAddress);
			dbHandle.SetClient(this);
			trHandle.SetClient(this);
			// The blob handle produced by the open is tied to this client here, together with the
			// database and transaction handles it was opened under.
			blobHandle.SetClient(this);
			return _ret;
		}

		/// <summary>
		/// The library writes the number of bytes it placed in segBuffer into actualSegLength.
		/// segBufferLength is an Int16, so a single read is limited to 32767 bytes.
		/// </summary>
		[DllImport("fbembed")]
		private static extern IntPtr isc_get_segment(
			[In, Out] IntPtr[] statusVector, 
			ref BlobHandle blobHandle, 
			ref Int16 actualSegLength, 
			Int16 segBufferLength, 
			byte[] segBuffer);
		IntPtr IFbClient.isc_get_segment(
			[In, Out] IntPtr[] statusVector, 
			ref BlobHandle blobHandle, 
			ref Int16 actualSegLength, 
			Int16 segBufferLength, 
			byte[] segBuffer)
		{
		IntPtr _ret =  isc_get_segment(
			statusVector, 
			ref blobHandle, 
			ref actualSegLength, 
			segBufferLength, 
			segBuffer);
			// Only the blob handle appears in this signature, so it is the only handle bound.
			blobHandle.SetClient(this);
			return _ret;
		}

		/// <summary>
		/// segBufferLength tells the library how many bytes of segBuffer to write as one segment.
		/// It is also an Int16, capping a segment at 32767 bytes.
		/// </summary>
		[DllImport("fbembed")]
		private static extern IntPtr isc_put_segment(
			[In, Out] IntPtr[] statusVector, 
			ref BlobHandle blobHandle, 
			Int16 segBufferLength, 
			byte[] segBuffer);
		IntPtr IFbClient.isc_put_segment(
			[In, Out] IntPtr[] statusVector, 
			ref BlobHandle blobHandle, 
			Int16 segBufferLength, 
			byte[] segBuffer)
		{
		IntPtr _ret =  isc_put_segment(
			statusVector, 
			ref blobHandle, 
			segBufferLength, 
			segBuffer);
			blobHandle.SetClient(this);
			return _ret;
		}

		/// <summary>
		/// Cancelling and closing both take the blob handle by ref, so the library can update the
		/// caller's variable.
		/// </summary>
		[DllImport("fbembed")]
		private static extern IntPtr isc_cancel_blob(
			[In, Out] IntPtr[] statusVector, 
			ref BlobHandle blobHandle);
		IntPtr IFbClient.isc_cancel_blob(
			[In, Out] IntPtr[] statusVector, 
			ref BlobHandle blobHandle)
		{
		IntPtr _ret =  isc_cancel_blob(
			statusVector, 
			ref blobHandle);
			// The handle is rebound to this client even after a cancel, the same as for every
			// other blob call.
			blobHandle.SetClient(this);
			return _ret;
		}

		/// <summary>
		/// This is the same shape as isc_cancel_blob, but it calls the close entry point.
		/// </summary>
		[DllImport("fbembed")]
		private static extern IntPtr isc_close_blob(
			[In, Out] IntPtr[] statusVector, 
			ref BlobHandle blobHandle);
		IntPtr IFbClient.isc_close_blob(
			[In, Out] IntPtr[] statusVector, 
			ref BlobHandle blobHandle)
		{
		IntPtr _ret =  isc_close_blob(
			statusVector, 
			ref blobHandle);
			blobHandle.SetClient(this);
			return _ret;
		}
		#endregion
		#region DatabaseField methods

		/// <summary>
		/// The database name arrives as bytes with an explicit length, so the caller chooses the
		/// text encoding. Both length parameters are shorts, which caps each buffer at 32767 bytes.
		/// </summary>
		[DllImport("fbembed")]
		private static extern IntPtr isc_attach_database(
			[In, Out] IntPtr[] statusVector,
			short dbNameLength,
			byte[] dbName, 
			ref DatabaseHandle dbHandle, 
			short parmBufferLength,
			byte[] parmBuffer);
		IntPtr IFbClient.isc_attach_database(
			[In, Out] IntPtr[] statusVector,
			short dbNameLength,
			byte[] dbName, 
			ref DatabaseHandle dbHandle, 
			short parmBufferLength,
			byte[] parmBuffer)
		{
		IntPtr _ret =  isc_attach_database(
			statusVector,
			dbNameLength,
			dbName, 
			ref dbHandle, 
			parmBufferLength,
			parmBuffer);
			// The handle filled in by the attach is tied to this client here, so later calls made
			// through the handle reach the same native library.
			dbHandle.SetClient(this);
			return _ret;
		}

		/// <summary>
		/// The handle is passed by ref, so the library's change to it on detach reaches the
		/// caller's variable.
		/// </summary>
		[DllImport("fbembed")]
		private static extern IntPtr isc_detach_database(
			[In, Out] IntPtr[] statusVector, 
			ref DatabaseHandle dbHandle);
		IntPtr IFbClient.isc_detach_database(
			[In, Out] IntPtr[] statusVector, 
			ref DatabaseHandle dbHandle)
		{
		IntPtr _ret =  isc_detach_database(
			statusVector, 
			ref dbHandle);
			dbHandle.SetClient(this);
			return _ret;
		}

		/// <summary>
		/// itemListBuffer names the items requested. resultBuffer is filled by the library within
		/// resultBufferLength bytes, and the caller parses the result.
		/// </summary>
		[DllImport("fbembed")]
		private static extern IntPtr isc_database_info(
			[In, Out] IntPtr[]    statusVector, 
			ref DatabaseHandle dbHandle, 
			short itemListBufferLength, 
			byte[] itemListBuffer, 
			short resultBufferLength, 
			byte[] resultBuffer);
		IntPtr IFbClient.isc_database_info(
			[In, Out] IntPtr[]    statusVector, 
			ref DatabaseHandle dbHandle, 
			short itemListBufferLength, 
			byte[] itemListBuffer, 
			short resultBufferLength, 
			byte[] resultBuffer)
		{
		IntPtr _ret =  isc_database_info(
			statusVector, 
			ref dbHandle, 
			itemListBufferLength, 
			itemListBuffer, 
			resultBufferLength, 
			resultBuffer);
			dbHandle.SetClient(this);
			return _ret;
		}

		/// <summary>
		/// This takes the same name and parameter-buffer arguments as an attach, plus dbType, which
		/// is passed through unchecked.
		/// </summary>
		[DllImport("fbembed")]
		private static extern IntPtr isc_create_database(
			[In, Out] IntPtr[] statusVector, 
			short dbNameLength, 
			byte[] dbName, 
			ref DatabaseHandle dbHandle, 
			short parmBufferLength, 
			byte[] parmBuffer, 
			short dbType);
		IntPtr IFbClient.isc_create_database(
			[In, Out] IntPtr[] statusVector, 
			short dbNameLength, 
			byte[] dbName, 
			ref DatabaseHandle dbHandle, 
			short parmBufferLength, 
			byte[] parmBuffer, 
			short dbType)
		{
		IntPtr _ret =  isc_create_database(
			statusVector, 
			dbNameLength, 
			dbName, 
			ref dbHandle, 
			parmBufferLength, 
			parmBuffer, 
			dbType);
			dbHandle.SetClient(this);
			return _ret;
		}

		/// <summary>
		/// The drop works through an attached database handle, which is passed by ref so its change
		/// reaches the caller.
		/// </summary>
		[DllImport("fbembed")]
		private static extern IntPtr isc_drop_database(
			[In, Out] IntPtr[] statusVector, 
			ref DatabaseHandle dbHandle);
		IntPtr IFbClient.isc_drop_database(
			[In, Out] IntPtr[] statusVector, 
			ref DatabaseHandle dbHandle)
		{
		IntPtr _ret =  isc_drop_database(
			statusVector, 
			ref dbHandle);
			dbHandle.SetClient(this);
			return _ret;
		}
		#endregion
		#region TransactionField methods

		/// <summary>
		/// tebVectorAddress is a raw unmanaged pointer. The caller must keep that memory valid and
		/// laid out for dbHandleCount entries for the duration of the call.
		/// </summary>
		[DllImport("fbembed")]
		private static extern IntPtr isc_start_multiple(
			[In, Out] IntPtr[] statusVector, 
			ref TransactionHandle trHandle, 
			short dbHandleCount, 
			IntPtr tebVectorAddress);
		IntPtr IFbClient.isc_start_multiple(
			[In, Out] IntPtr[] statusVector, 
			ref TransactionHandle trHandle, 
			short dbHandleCount, 
			IntPtr tebVectorAddress)
		{
		IntPtr _ret =  isc_start_multiple(
			statusVector, 
			ref trHandle, 
			dbHandleCount, 
			tebVectorAddress);
			// Only the transaction handle is bound here. Any database handles referenced inside
			// the unmanaged block are not touched.
			trHandle.SetClient(this);
			return _ret;
		}

		/// <summary>
		/// The four commit and rollback wrappers below share one shape: take the transaction handle
		/// by ref, call the library, bind the handle, and return the status.
		/// </summary>
		[DllImport("fbembed")]
		private static extern IntPtr isc_commit_transaction(
			[In, Out] IntPtr[] statusVector, 
			ref TransactionHandle trHandle);
		IntPtr IFbClient.isc_commit_transaction(
			[In, Out] IntPtr[] statusVector, 
			ref TransactionHandle trHandle)
		{
		IntPtr _ret =  isc_commit_transaction(
			statusVector, 
			ref trHandle);
			trHandle.SetClient(this);
			return _ret;
		}

		[DllImport("fbembed")]
		private static extern IntPtr isc_commit_retaining(
			[In, Out] IntPtr[] statusVector, 
			ref TransactionHandle trHandle);
		/// <summary>
		/// The retaining variant keeps the transaction context open, and the same handle variable
		/// is rebound afterward.
		/// </summary>
		IntPtr IFbClient.isc_commit_retaining(
			[In, Out] IntPtr[] statusVector, 
			ref TransactionHandle trHandle)
		{
		IntPtr _ret =  isc_commit_retaining(
			statusVector, 
			ref trHandle);
			trHandle.SetClient(this);
			return _ret;
		}

		[DllImport("fbembed")]
		private static extern IntPtr isc_rollback_transaction(
			[In, Out] IntPtr[] statusVector, 
			ref TransactionHandle trHandle);
		IntPtr IFbClient.isc_rollback_transaction(
			[In, Out] IntPtr[] statusVector, 
			ref TransactionHandle trHandle)
		{
		IntPtr _ret =  isc_rollback_transaction(
			statusVector, 
			ref trHandle);
			trHandle.SetClient(this);
			return _ret;
		}

		/// <summary>
		/// This rolls back while retaining the context, mirroring isc_commit_retaining.
		/// </summary>
		[DllImport("fbembed")]
		private static extern IntPtr isc_rollback_retaining(
			[In, Out] IntPtr[] statusVector, 
			ref TransactionHandle trHandle);
		IntPtr IFbClient.isc_rollback_retaining(
			[In, Out] IntPtr[] statusVector, 
			ref TransactionHandle trHandle)
		{
		IntPtr _ret =  isc_rollback_retaining(
			statusVector, 
			ref trHandle);
			trHandle.SetClient(this);
			return _ret;
		}
		#endregion
		#region Cancel Field methods

		/// <summary>
		/// option is forwarded as an int with no range check. Its meaning is left entirely to the
		/// native library.
		/// </summary>
		[DllImport("fbembed")]
		private static extern IntPtr fb_cancel_operation(
			[In, Out] IntPtr[] statusVector,
			ref DatabaseHandle dbHandle,
			int option);
		IntPtr IFbClient.fb_cancel_operation(
			[In, Out] IntPtr[] statusVector,
			ref DatabaseHandle dbHandle,
			int option)
		{
		IntPtr _ret =  fb_cancel_operation(
			statusVector,
			ref dbHandle,
			option);
			dbHandle.SetClient(this);
			return _ret;
		}
		#endregion
		#region StatementHandle methods

		/// <summary>
		/// This is the only statement call that takes a database handle, so it binds both that
		/// handle and the newly allocated statement handle.
		/// </summary>
		[DllImport("fbembed")]
		private static extern IntPtr isc_dsql_allocate_statement(
			[In, Out] IntPtr[] statusVector, 
			ref DatabaseHandle dbHandle, 
			ref StatementHandle stmtHandle);
		IntPtr IFbClient.isc_dsql_allocate_statement(
			[In, Out] IntPtr[] statusVector, 
			ref DatabaseHandle dbHandle, 
			ref StatementHandle stmtHandle)
		{
		IntPtr _ret =  isc_dsql_allocate_statement(
			statusVector, 
			ref dbHandle, 
			ref stmtHandle);
			dbHandle.SetClient(this);
			stmtHandle.SetClient(this);
			return _ret;
		}

		/// <summary>
		/// xsqlda points to an unmanaged descriptor allocated by the caller, and daVersion tells
		/// the library which layout that memory uses.
		/// </summary>
		[DllImport("fbembed")]
		private static extern IntPtr isc_dsql_describe(
			[In, Out] IntPtr[] statusVector, 
			ref StatementHandle stmtHandle, 
			short daVersion, 
			IntPtr xsqlda);
		IntPtr IFbClient.isc_dsql_describe(
			[In, Out] IntPtr[] statusVector, 
			ref StatementHandle stmtHandle, 
			short daVersion, 
			IntPtr xsqlda)
		{
		IntPtr _ret =  isc_dsql_describe(
			statusVector, 
			ref stmtHandle, 
			daVersion, 
			xsqlda);
			stmtHandle.SetClient(this);
			return _ret;
		}

		/// <summary>
		/// This matches isc_dsql_describe in shape, but it describes the statement's input
		/// parameters rather than its output columns.
		/// </summary>
		[DllImport("fbembed")]
		private static extern IntPtr isc_dsql_describe_bind(
			[In, Out] IntPtr[] statusVector, 
			ref StatementHandle stmtHandle, 
			short daVersion, 
			IntPtr xsqlda);
		IntPtr IFbClient.isc_dsql_describe_bind(
			[In, Out] IntPtr[] statusVector, 
			ref StatementHandle stmtHandle, 
			short daVersion, 
			IntPtr xsqlda)
		{
		IntPtr _ret =  isc_dsql_describe_bind(
			statusVector, 
			ref stmtHandle, 
			daVersion, 
			xsqlda);
			stmtHandle.SetClient(this);
			return _ret;
		}

		/// <summary>
		/// The statement text travels as bytes with a short length, so SQL longer than 32767 bytes
		/// cannot be passed through this signature.
		/// </summary>
		[DllImport("fbembed")]
		private static extern IntPtr isc_dsql_prepare(
			[In, Out] IntPtr[] statusVector, 
			ref TransactionHandle trHandle, 
			ref StatementHandle stmtHandle, 
			short length, 
			byte[] statement, 
			short dialect,
			IntPtr xsqlda);
		IntPtr IFbClient.isc_dsql_prepare(
			[In, Out] IntPtr[] statusVector, 
			ref TransactionHandle trHandle, 
			ref StatementHandle stmtHandle, 
			short length, 
			byte[] statement, 
			short dialect,
			IntPtr xsqlda)
		{
		IntPtr _ret =  isc_dsql_prepare(
			statusVector, 
			ref trHandle, 
			ref stmtHandle, 
			length, 
			statement, 
			dialect,
			xsqlda);
			trHandle.SetClient(this);
			stmtHandle.SetClient(this);
			return _ret;
		}

		/// <summary>
		/// A single descriptor pointer is passed, and execution needs both the transaction handle
		/// and the statement handle.
		/// </summary>
		[DllImport("fbembed")]
		private static extern IntPtr isc_dsql_execute(
			[In, Out] IntPtr[] statusVector, 
			ref TransactionHandle trHandle, 
			ref StatementHandle stmtHandle,
			short daVersion,
			IntPtr xsqlda);
		IntPtr IFbClient.isc_dsql_execute(
			[In, Out] IntPtr[] statusVector, 
			ref TransactionHandle trHandle, 
			ref StatementHandle stmtHandle,
			short daVersion,
			IntPtr xsqlda)
		{
		IntPtr _ret =  isc_dsql_execute(
			statusVector, 
			ref trHandle, 
			ref stmtHandle,
			daVersion,
			xsqlda);
			trHandle.SetClient(this);
			stmtHandle.SetClient(this);
			return _ret;
		}

		/// <summary>
		/// This takes separate input and output descriptors. Note that the version parameter is
		/// named da_version here, unlike the other calls.
		/// </summary>
		[DllImport("fbembed")]
		private static extern IntPtr isc_dsql_execute2(
			[In, Out] IntPtr[] statusVector, 
			ref TransactionHandle trHandle, 
			ref StatementHandle stmtHandle, 
			short da_version,
			IntPtr inXsqlda, 
			IntPtr outXsqlda);
		IntPtr IFbClient.isc_dsql_execute2(
			[In, Out] IntPtr[] statusVector, 
			ref TransactionHandle trHandle, 
			ref StatementHandle stmtHandle, 
			short da_version,
			IntPtr inXsqlda, 
			IntPtr outXsqlda)
		{
		IntPtr _ret =  isc_dsql_execute2(
			statusVector, 
			ref trHandle, 
			ref stmtHandle, 
			da_version,
			inXsqlda, 
			outXsqlda);
			trHandle.SetClient(this);
			stmtHandle.SetClient(this);
			return _ret;
		}

		/// <summary>
		/// The returned status is passed back unchanged, so the caller can tell the end of the rows
		/// apart from an error by its value.
		/// </summary>
		[DllImport("fbembed")]
		private static extern IntPtr isc_dsql_fetch(
			[In, Out] IntPtr[] statusVector, 
			ref StatementHandle stmtHandle, 
			short daVersion, 
			IntPtr xsqlda);
		IntPtr IFbClient.isc_dsql_fetch(
			[In, Out] IntPtr[] statusVector, 
			ref StatementHandle stmtHandle, 
			short daVersion, 
			IntPtr xsqlda)
		{
		IntPtr _ret =  isc_dsql_fetch(
			statusVector, 
			ref stmtHandle, 
			daVersion, 
			xsqlda);
			stmtHandle.SetClient(this);
			return _ret;
		}

		/// <summary>
		/// option is a short forwarded as-is. It selects how the library frees or closes the
		/// statement.
		/// </summary>
		[DllImport("fbembed")]
		private static extern IntPtr isc_dsql_free_statement(
			[In, Out] IntPtr[] statusVector, 
			ref StatementHandle stmtHandle, 
			short option);
		IntPtr IFbClient.isc_dsql_free_statement(
			[In, Out] IntPtr[] statusVector, 
			ref StatementHandle stmtHandle, 
			short option)
		{
		IntPtr _ret =  isc_dsql_free_statement(
			statusVector, 
			ref stmtHandle, 
			option);
			// The statement handle is rebound to this client after the free call as well.
			stmtHandle.SetClient(this);
			return _ret;
		}

		/// <summary>
		/// This works like isc_database_info, but the information requested concerns the prepared
		/// statement instead of the database.
		/// </summary>
		[DllImport("fbembed")]
		private static extern IntPtr isc_dsql_sql_info(
			[In, Out] IntPtr[] statusVector, 
			ref StatementHandle stmtHandle, 
			short itemsLength, 
			byte[] items, 
			short bufferLength, 
			byte[] buffer);
		IntPtr IFbClient.isc_dsql_sql_info(
			[In, Out] IntPtr[] statusVector, 
			ref StatementHandle stmtHandle, 
			short itemsLength, 
			byte[] items, 
			short bufferLength, 
			byte[] buffer)
		{
		IntPtr _ret =  isc_dsql_sql_info(
			statusVector, 
			ref stmtHandle, 
			itemsLength, 
			items, 
			bufferLength, 
			buffer);
			stmtHandle.SetClient(this);
			return _ret;
		}
		#endregion
		#region Other Functions

		/// <summary>
		/// This call takes no status vector and no handle, so there is nothing to bind. It reads
		/// length bytes from buffer as an integer, which is returned as an IntPtr.
		/// </summary>
		[DllImport("fbembed")]
		private static extern IntPtr isc_vax_integer(
			byte[] buffer, 
			short length);
		IntPtr IFbClient.isc_vax_integer(
			byte[] buffer, 
			short length)
		{
			return isc_vax_integer(
				buffer, 
				length);
		}
		#endregion
		#region Services functions

		/// <summary>
		/// The service name is passed as a string under the default marshalling, with serviceLength
		/// supplied separately. svcHandle is a plain int, so no SetClient step follows.
		/// </summary>
		[DllImport("fbembed")]
		private static extern IntPtr isc_service_attach(
			[In, Out] IntPtr[] statusVector, 
			short serviceLength, 
			string service, 
			ref int svcHandle, 
			short spbLength, 
			byte[] spb);
		IntPtr IFbClient.isc_service_attach(
			[In, Out] IntPtr[] statusVector, 
			short serviceLength, 
			string service, 
			ref int svcHandle, 
			short spbLength, 
			byte[] spb)
		{
			return isc_service_attach(
				statusVector, 
				serviceLength, 
				service, 
				ref svcHandle, 
				spbLength, 
				spb);
		}

		/// <summary>
		/// Both svcHandle and reserved go by ref. The spb bytes, counted by spbLength, describe the
		/// service action to start.
		/// </summary>
		[DllImport("fbembed")]
		private static extern IntPtr isc_service_start(
			[In, Out] IntPtr[] statusVector, 
			ref int svcHandle, 
			ref int reserved, 
			short spbLength,
			byte[] spb);
		IntPtr IFbClient.isc_service_start(
			[In, Out] IntPtr[] statusVector, 
			ref int svcHandle, 
			ref int reserved, 
			short spbLength,
			byte[] spb)
		{
			return isc_service_start(
				statusVector, 
				ref svcHandle, 
				ref reserved, 
				spbLength,
				spb);
		}

		/// <summary>
		/// This passes straight through to the library with no binding step, since the service
		/// handle is only an int.
		/// </summary>
		[DllImport("fbembed")]
		private static extern IntPtr isc_service_detach(
			[In, Out] IntPtr[] statusVector, 
			ref int svcHandle);
		IntPtr IFbClient.isc_service_detach(
			[In, Out] IntPtr[] statusVector, 
			ref int svcHandle)
		{
			return isc_service_detach(statusVector, ref svcHandle);
		}

		/// <summary>
		/// Three buffers are involved: sendSpb and requestSpb are inputs counted by their short
		/// lengths, and buffer receives up to bufferLength bytes of the reply.
		/// </summary>
		[DllImport("fbembed")]
		private static extern IntPtr isc_service_query(
			[In, Out] IntPtr[] statusVector, 
			ref int svcHandle, 
			ref int reserved,
			short sendSpbLength,
			byte[] sendSpb,
			short requestSpbLength,
			byte[] requestSpb,
			short bufferLength,
			byte[] buffer);
		IntPtr IFbClient.isc_service_query(
			[In, Out] IntPtr[] statusVector, 
			ref int svcHandle, 
			ref int reserved,
			short sendSpbLength,
			byte[] sendSpb,
			short requestSpbLength,
			byte[] requestSpb,
			short bufferLength,
			byte[] buffer)
		{
			// As with the other service calls, the status is returned directly, with no handle
			// binding.
			return isc_service_query(
				statusVector, 
				ref svcHandle, 
				ref reserved,
				sendSpbLength,
				sendSpb,
				requestSpbLength,
				requestSpb,
				bufferLength,
				buffer);
		}
		#endregion
	}
}
