/*
 * Nests OfflineEwicTempStore, a TempStore subclass with a write-only EwicItems property, a
 * parameterless constructor and a constructor that takes an existing TempStore.
 */
using System.Runtime.CompilerServices;
using ralroRex.xGateway;

namespace PaymentEngine.Ewic
{
	public static class modOfflineEwic
	{
		internal class OfflineEwicTempStore : TempStore
		{
			public string EwicItems
			{
				[MethodImpl(MethodImplOptions.NoInlining)]
				set
				{
				}
			}

			[MethodImpl(MethodImplOptions.NoInlining)]
			public OfflineEwicTempStore()
			{
			}

			[MethodImpl(MethodImplOptions.NoInlining)]
			public OfflineEwicTempStore(TempStore MyStore)
			{
			}
		}
	}
}
