/*
 * Provides a SerialPort component and Parity and StopBits enums laid out like a serial-port API.
 * Every SerialPort setting is write-only: each value goes into a private field that the class
 * never reads back.
 */
namespace PaymentEngine;

internal static class modMobileOSX
{
	public class SerialPort : System.ComponentModel.Component
	{
		private int _BaudRate;
		private string _PortName;
		private int _DataBits;
		private StopBits _StopBits;
		private bool _RtsEnable;
		private bool _DtrEnable;
		private int _ReadTimeout;
		private bool _IsOpen;
		private Parity _Parity;
		private int _WriteTimeout;
		private int _BytesToRead;

		public int BaudRate { set { _BaudRate = value; } }
		public string PortName { set { _PortName = value; } }
		public int DataBits { set { _DataBits = value; } }
		public StopBits StopBits { set { _StopBits = value; } }
		public bool RtsEnable { set { _RtsEnable = value; } }
		public bool DtrEnable { set { _DtrEnable = value; } }
		public int ReadTimeout { set { _ReadTimeout = value; } }
		public bool IsOpen { set { _IsOpen = value; } }
		public Parity Parity { set { _Parity = value; } }
		public int WriteTimeout { set { _WriteTimeout = value; } }
		public int BytesToRead { set { _BytesToRead = value; } }

		public void Open()
		{
		}

		public void Close()
		{
		}

		public void Write(byte[] buffer, int offset, int count)
		{
		}

		public void DiscardInBuffer()
		{
		}
	}

	/// <summary>
	/// Mark and Space are 4 and 8 here, while System.IO.Ports.Parity uses 3 and 4, so a numeric
	/// cast between the two enums does not line up for those members.
	/// </summary>
	public enum Parity
	{
		None = 0,
		Odd = 1,
		Even = 2,
		Mark = 4,
		Space = 8
	}

	public enum StopBits
	{
		None = 0,
		One = 1,
		Two = 2,
		OnePointFive = 3
	}
}
