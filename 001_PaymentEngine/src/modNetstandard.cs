/*
 * Supplies the form-shaped classes frmPaymentEngine and frmDevice, plus a Control type holding a
 * Text field. They carry the constructors and the status, refresh, close, dialog and dispose
 * methods that request code calls on a form.
 */
namespace PaymentEngine;

internal static class modNetstandard
{
	public class frmPaymentEngine
	{
		public frmPaymentEngine(_Engine engine)
		{
		}

		/// <summary>
		/// Getter-only auto-properties that nothing here assigns, so each one returns null.
		/// </summary>
		internal Control txtZip { get; }
		internal Control txtStreet { get; }
		internal Control txtCVV { get; }
		internal Control txtExpiration { get; }
		internal Control txtCardNumber { get; }

		public void CloseWithMessage(string S)
		{
		}

		internal void InvokeSetDeviceStatus(string message, modPaymentEngine.PeMainStatus status)
		{
		}

		internal void InvokeSetStatus(string message, modPaymentEngine.PeMainStatus status, modPaymentEngine.PeSubStatus subStatus, bool initializeEntry, ralroRex.xGateway.Transaction.Request data, bool isEmv, string submitButtonText = null)
		{
		}

		internal void InvokeSetStatus_InProgress(string message)
		{
		}

		internal void InvokeRefresh()
		{
		}

		internal void InvokeCloseWithMessage(string defaultMessage)
		{
		}

		internal void PopulateRequest(PaymentEngine.xTransaction.Request myRequest)
		{
		}

		internal void SetFocus(Control focusTextBox)
		{
		}

		internal void ShowDialog()
		{
		}

		internal void Dispose()
		{
		}
	}

	public class Control
	{
		/// <summary>
		/// A public field rather than a property, so callers read and write Text directly.
		/// </summary>
		internal string Text;
	}

	public class frmDevice
	{
		public frmDevice(BaseRequest baseRequest, string cancelFormMessage)
		{
		}

		internal void ShowDialog()
		{
		}

		internal void Dispose()
		{
		}

		internal void InvokeClose()
		{
		}
	}
}
