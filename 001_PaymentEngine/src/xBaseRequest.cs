/*
 * Declares six BaseRequest subclasses that share one shape: each overrides the WorkerBee setter
 * and carries a private WorkerBee_DoWork method whose parameters match the BackgroundWorker DoWork
 * handler signature. PinRequest also exposes a static RemoveCardNumberForPin that takes a
 * transaction Request.
 */
using System.ComponentModel;
using System.Runtime.CompilerServices;


namespace PaymentEngine
{
	internal class KeyedEntryRequest : BaseRequest
	{
		internal override System.ComponentModel.BackgroundWorker WorkerBee
		{
			// Synchronized makes the setter take a lock on the request instance, so concurrent
			// assignments to one request run one at a time. NoInlining keeps the JIT from inlining
			// it.
			[MethodImpl(MethodImplOptions.Synchronized | MethodImplOptions.NoInlining)]
			set
			{
			}
		}

		/// <summary>
		/// The parameters match DoWorkEventHandler, so this method can be attached to a
		/// BackgroundWorker's DoWork event. Such handlers run on a thread-pool thread, not on the
		/// caller's thread.
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		private void WorkerBee_DoWork(object sender, System.ComponentModel.DoWorkEventArgs e)
		{
		}
	}

	internal class PinRequest : BaseRequest
	{
		internal override System.ComponentModel.BackgroundWorker WorkerBee
		{
			[MethodImpl(MethodImplOptions.Synchronized | MethodImplOptions.NoInlining)]
			set
			{
			}
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		private void WorkerBee_DoWork(object sender, System.ComponentModel.DoWorkEventArgs e)
		{
		}

		/// <summary>
		/// Static, so it needs no request instance. NoInlining keeps it as a separate call frame.
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public static void RemoveCardNumberForPin(PaymentEngine.xTransaction.Request data)
		{
		}
	}

	internal class TransactionRequest : BaseRequest
	{
		internal override System.ComponentModel.BackgroundWorker WorkerBee
		{
			[MethodImpl(MethodImplOptions.Synchronized | MethodImplOptions.NoInlining)]
			set
			{
			}
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		private void WorkerBee_DoWork(object sender, System.ComponentModel.DoWorkEventArgs e)
		{
		}
	}

	internal class OfflineEwicSaleRequest : BaseRequest
	{
		internal override System.ComponentModel.BackgroundWorker WorkerBee
		{
			[MethodImpl(MethodImplOptions.Synchronized | MethodImplOptions.NoInlining)]
			set
			{
			}
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		private void WorkerBee_DoWork(object sender, System.ComponentModel.DoWorkEventArgs e)
		{
		}
	}

	internal class OfflineEwicBalanceRequest : BaseRequest
	{
		internal override System.ComponentModel.BackgroundWorker WorkerBee
		{
			[MethodImpl(MethodImplOptions.Synchronized | MethodImplOptions.NoInlining)]
			set
			{
			}
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		private void WorkerBee_DoWork(object sender, System.ComponentModel.DoWorkEventArgs e)
		{
		}
	}

	internal class InsertSwipeTapRequest : BaseRequest
	{
		internal override System.ComponentModel.BackgroundWorker WorkerBee
		{
			[MethodImpl(MethodImplOptions.Synchronized | MethodImplOptions.NoInlining)]
			set
			{
			}
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		private void WorkerBee_DoWork(object sender, System.ComponentModel.DoWorkEventArgs e)
		{
		}
	}


}
