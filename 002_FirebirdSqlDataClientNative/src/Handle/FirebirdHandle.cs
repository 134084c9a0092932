using System;
using System.Runtime.InteropServices;

namespace FirebirdSql.Data.Client.Native.Handle
{
	/// <summary>
	/// An engine handle passed by ref to the native calls; 0 is the invalid value. When the engine
	/// writes a new value, the marshaller hands back a new instance made with the parameterless
	/// constructor, and the wrapper then keeps its client on it with SetClient. Releasing never
	/// calls the engine: the old instance still holds a value that the engine may already have
	/// given to something else, so detaching, committing and freeing go through IFbClient.
	/// </summary>
	internal abstract class FirebirdHandle : SafeHandle
	{
		protected FirebirdHandle()
			: base(IntPtr.Zero, true)
		{
		}

		public IFbClient FbClient { get; private set; }

		public override bool IsInvalid => handle == IntPtr.Zero;

		public void SetClient(IFbClient fbClient)
		{
			FbClient = fbClient;
		}

		protected override bool ReleaseHandle() => true;
	}

	internal sealed class DatabaseHandle : FirebirdHandle { }

	internal sealed class TransactionHandle : FirebirdHandle { }

	internal sealed class StatementHandle : FirebirdHandle { }

	internal sealed class BlobHandle : FirebirdHandle { }
}
