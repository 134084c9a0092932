using System;
using System.Runtime.InteropServices;
using System.Text;

using FirebirdSql.Data.Client.Native;
using FirebirdSql.Data.Client.Native.Handle;

namespace FirebirdSqlDataClientNative.Example
{
	/// <summary>
	/// What the provider's caller would do around IFbClient, for the example and the tests: the
	/// parameter buffers and the 64-bit TEB and XSQLDA layouts of the engine's ibase.h.
	/// </summary>
	internal static class Native
	{
		// isc_dpb_version1, then isc_dpb_user_name (28) SYSDBA; a service's SPB uses the same codes
		// after isc_spb_version (2), isc_spb_current_version (2).
		public static readonly byte[] Dpb = { 1, 28, 6, (byte)'S', (byte)'Y', (byte)'S', (byte)'D', (byte)'B', (byte)'A' };
		public static readonly byte[] Spb = { 2, 2, 28, 6, (byte)'S', (byte)'Y', (byte)'S', (byte)'D', (byte)'B', (byte)'A' };

		public static IntPtr[] Status() => new IntPtr[20];

		public static void Check(IntPtr[] status, string what)
		{
			if (status[1] != IntPtr.Zero)
			{
				throw new InvalidOperationException($"{what}: engine error {status[1]}");
			}
		}

		public static byte[] Bytes(string text) => Encoding.UTF8.GetBytes(text);

		/// <summary>Reads the info item whose 2-byte length starts at offset, with isc_vax_integer.</summary>
		public static int InfoValue(IFbClient client, byte[] buffer, int offset)
		{
			int length = (int)client.isc_vax_integer(buffer[offset..(offset + 2)], 2);
			return (int)client.isc_vax_integer(buffer[(offset + 2)..(offset + 2 + length)], (short)length);
		}

		/// <summary>
		/// An ISC_ARRAY_DESC for field.relation as one dimension 1..count of INTEGER (blr_long, 4
		/// bytes); the caller frees it with Marshal.FreeHGlobal.
		/// </summary>
		public static IntPtr IntegerArrayDesc(string relation, string field, short count)
		{
			IntPtr desc = Marshal.AllocHGlobal(136);
			Marshal.Copy(new byte[136], 0, desc, 136);
			Marshal.WriteByte(desc, 0, 8);
			Marshal.WriteInt16(desc, 2, 4);
			Marshal.Copy(Bytes(field), 0, desc + 4, field.Length);
			Marshal.Copy(Bytes(relation), 0, desc + 36, relation.Length);
			Marshal.WriteInt16(desc, 68, 1);
			Marshal.WriteInt16(desc, 72, 1);
			Marshal.WriteInt16(desc, 74, count);
			return desc;
		}

		/// <summary>Starts a transaction on one database through a TEB { db_ptr, tpb_len, tpb_ptr }.</summary>
		public static TransactionHandle Start(IFbClient client, IntPtr[] status, DatabaseHandle db)
		{
			IntPtr teb = Marshal.AllocHGlobal(32);
			try
			{
				Marshal.WriteInt64(teb, 24, (long)db.DangerousGetHandle());
				Marshal.WriteIntPtr(teb, 0, teb + 24);
				Marshal.WriteInt64(teb, 8, 0);
				Marshal.WriteIntPtr(teb, 16, IntPtr.Zero);
				TransactionHandle tr = new TransactionHandle();
				client.isc_start_multiple(status, ref tr, 1, teb);
				return tr;
			}
			finally
			{
				Marshal.FreeHGlobal(teb);
			}
		}

		/// <summary>Allocates, prepares and runs one statement with the given input values, then frees it.</summary>
		public static void Execute(IFbClient client, IntPtr[] status, DatabaseHandle db, TransactionHandle tr, string sql, params object[] values)
		{
			StatementHandle stmt = new StatementHandle();
			client.isc_dsql_allocate_statement(status, ref db, ref stmt);
			Check(status, "allocate");
			byte[] text = Bytes(sql);
			client.isc_dsql_prepare(status, ref tr, ref stmt, (short)text.Length, text, 3, IntPtr.Zero);
			Check(status, "prepare " + sql);
			using (Sqlda input = new Sqlda(values.Length))
			{
				client.isc_dsql_describe_bind(status, ref stmt, 1, input.Pointer);
				input.Allocate();
				for (int i = 0; i < values.Length; i++)
				{
					input[i] = values[i];
				}
				client.isc_dsql_execute(status, ref tr, ref stmt, 1, values.Length == 0 ? IntPtr.Zero : input.Pointer);
				Check(status, "execute " + sql);
			}
			client.isc_dsql_free_statement(status, ref stmt, 2);
			Check(status, "free");
		}
	}

	/// <summary>An XSQLDA for n columns, with a data buffer and null indicator for each.</summary>
	internal sealed class Sqlda : IDisposable
	{
		private const int HeaderSize = 24, VarSize = 160;
		private const short SqlVarying = 448, SqlText = 452, SqlLong = 496;

		public readonly IntPtr Pointer;

		public Sqlda(int n)
		{
			int size = HeaderSize + Math.Max(n, 1) * VarSize;
			Pointer = Marshal.AllocHGlobal(size);
			Marshal.Copy(new byte[size], 0, Pointer, size);
			Marshal.WriteInt16(Pointer, 0, 1);
			Marshal.WriteInt16(Pointer, 16, (short)n);
		}

		public short Count => Marshal.ReadInt16(Pointer, 18);

		private IntPtr Var(int i) => Pointer + HeaderSize + i * VarSize;

		private short Type(int i) => (short)(Marshal.ReadInt16(Var(i)) & ~1);

		private IntPtr Data(int i) => Marshal.ReadIntPtr(Var(i), 8);

		/// <summary>Gives each described column its buffers, once describe has filled in the types.</summary>
		public void Allocate()
		{
			for (int i = 0; i < Count; i++)
			{
				Marshal.WriteIntPtr(Var(i), 8, Marshal.AllocHGlobal(Marshal.ReadInt16(Var(i), 6) + 2));
				IntPtr indicator = Marshal.AllocHGlobal(2);
				Marshal.WriteInt16(indicator, 0);
				Marshal.WriteIntPtr(Var(i), 16, indicator);
			}
		}

		/// <summary>INTEGER as int, CHAR and VARCHAR as string, anything 8 bytes long (BIGINT, blob and array ids) as long.</summary>
		public object this[int i]
		{
			get
			{
				if (Marshal.ReadInt16(Marshal.ReadIntPtr(Var(i), 16)) == -1)
				{
					return null;
				}
				switch (Type(i))
				{
					case SqlLong:
						return Marshal.ReadInt32(Data(i));
					case SqlVarying:
						return Marshal.PtrToStringUTF8(Data(i) + 2, Marshal.ReadInt16(Data(i)));
					case SqlText:
						return Marshal.PtrToStringUTF8(Data(i), Marshal.ReadInt16(Var(i), 6));
					default:
						return Marshal.ReadInt64(Data(i));
				}
			}
			set
			{
				switch (value)
				{
					case int number:
						Marshal.WriteInt32(Data(i), number);
						break;
					case long id:
						Marshal.WriteInt64(Data(i), id);
						break;
					case string text:
						byte[] bytes = Native.Bytes(text);
						Marshal.WriteInt16(Data(i), (short)bytes.Length);
						Marshal.Copy(bytes, 0, Data(i) + 2, bytes.Length);
						break;
				}
			}
		}

		public void Dispose()
		{
			for (int i = 0; i < Count; i++)
			{
				Marshal.FreeHGlobal(Data(i));
				Marshal.FreeHGlobal(Marshal.ReadIntPtr(Var(i), 16));
			}
			Marshal.FreeHGlobal(Pointer);
		}
	}
}
