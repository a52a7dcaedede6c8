/*
 * Configures one payment request and drives the running payment engine held in Control. Callers
 * fill in device, gateway and form options through Set or Device_Set, then queue device data,
 * messages and downloads, manage the backup gateway and load settings. Many public methods check
 * Control first and throw a formatted ERROR_GENERIC exception when it is null, then cast it to
 * _PaymentEngine. Settings loading shares SettingsCacheLastClearTime, cSettingsFile,
 * MigratingOldSettings, Settings and the engine's Control.Settings: a cached XML file is used
 * while it is fresh, otherwise the cache is cleared and settings come from the cloud provider, the
 * migration path or the legacy provider. The eWIC helper adds per-wallet and summary lines to a
 * receipt dictionary.
 */
using ralroRex.xGateway;
using ralroRex;
using ralroRex.Forms;
using Color = System.Drawing.Color;
using modPay = PaymentEngine.modPaymentEngine;
using modUtil = PaymentEngine.modUtilities;
using modDll2 = PaymentEngine.Ewic.modDll2;
using System.Collections.Generic;
using System.Linq;
using System;
using System.Diagnostics;
using System.IO;
using System.Runtime.CompilerServices;
using System.Text;
using System.Threading;
using System.Xml;
using static PaymentEngine.modCloudSettings;

namespace PaymentEngine.xTransaction
{
	/// <summary>
	/// Send a Request to the Payment Engine (PE) to tender payment for a merchant's business transaction.
	/// </summary>
	public class Request : ralroRex.xGateway.Transaction.Request
	{
		/// <summary>
		/// Callback method for print commands
		/// </summary>
		/// <param name="printCommands">Batched print commands returned from the Payment Engine</param>
		public delegate void PrintActionHandler(string printCommands);

		/// <summary>
		/// Each backing field is set only through its write-only property below; nothing in this
		/// class reads it back.
		/// </summary>
		private string _tipPromptOption;
		private int _formWidth;
		private int _formHeight;
		private int _formTimeout;
		private bool _hideAdditionalInfo;
		private string _promptResult;
		private bool _enableSilentMode;
		private bool _enableMultipleKeys;
		private Action<string, Color> _listenerTransactionStatus;
		private Action<string, Color> _listenerDeviceStatus;
		/// <summary>
		/// Multicast delegate behind the PrintCommandAction event; it stays null until the first
		/// handler is added.
		/// </summary>
		private PrintActionHandler _printCommandAction;

		[xNonSerialized]
		public string TipPromptOption { set { _tipPromptOption = value; } }

		[xNonSerialized]
		public int Form_Width { set { _formWidth = value; } }

		[xNonSerialized]
		public int Form_Height { set { _formHeight = value; } }

		[xNonSerialized]
		public int Form_Timeout { set { _formTimeout = value; } }

		[xNonSerialized]
		public bool HideAdditionalInfo { set { _hideAdditionalInfo = value; } }

		[xNonSerialized]
		public string Prompt_Result { set { _promptResult = value; } }

		[xNonSerialized]
		public bool EnableSilentMode { set { _enableSilentMode = value; } }

		[xNonSerialized]
		public bool EnableMultipleKeys { set { _enableMultipleKeys = value; } }

		[xNonSerialized]
		public Action<string, Color> Listener_TransactionStatus { set { _listenerTransactionStatus = value; } }

		[xNonSerialized]
		public Action<string, Color> Listener_DeviceStatus { set { _listenerDeviceStatus = value; } }

		/// <summary>
		/// Custom accessors use delegate combine and remove. Removing a handler that was never
		/// added leaves the list as it was, and removing the last handler sets the field back to
		/// null.
		/// </summary>
		public event PrintActionHandler PrintCommandAction
		{
			add { _printCommandAction += value; }
			remove { _printCommandAction -= value; }
		}

		/// <summary>
		/// Send a Request to the Payment Engine (PE) to tender payment for a merchant's business
		/// transaction.
		/// </summary>
		public Request()
			: this(null as modPay.ISettingsXml.Factory)
		{
		}

		/// <summary>
		/// Send a Request to the Payment Engine (PE) to tender payment for a merchant's business transaction.
		/// </summary>
		public Request(modPay.ISettingsXml.Factory settingsXmlFactory)
		{
			// The factory is invoked with this request's DeviceXml, and its result is stored on
			// the modPaymentEngine type, so it replaces the INI settings seen by every request,
			// not just this one. A null factory, which the parameterless constructor passes, keeps
			// the current value.
			if (settingsXmlFactory != null)
				modPay.peltaroINISettingsXml = settingsXmlFactory(this.DeviceXml);

			// Set later writes Gateway_PleaseWait.FormHeight and FormWidth, so it depends on this
			// call having created that object. The RequestSettings constructor makes the same
			// call, but only this constructor turns on Device_LogRequest.
			SetRequestSettings();
			Device_LogRequest = true;
		}

		/// <summary>
		/// Send a Request to the Payment Engine (PE) to tender payment for a merchant's business transaction.
		/// </summary>
		public Request(RequestSettings settings)
		{
			// Settings is assigned before the please-wait wiring, and Device_LogRequest keeps its
			// default here.
			Settings = settings;
			SetRequestSettings();
		}

		/// <summary>
		/// Used by the Payment Engine (PE) to pass the complete Request to be processed, similar to posting a form.
		/// </summary>
		public Request(solvodexDictionary fullRequest)
			: base(fullRequest)
		{
		}

		/// <summary>
		/// The please-wait form starts at the modMain height, width and timeout constants; Set
		/// later overwrites the height and width from the settings values.
		/// </summary>
		private void SetRequestSettings()
		{
			// Routes the please-wait form's status callbacks to this request. The solvodexDictionary
			// constructor skips this step, so a request built from a full dictionary has no such
			// wiring.
			Gateway_PleaseWait = new()
			{
				FormHeight = modPay.modMain.cGatewayForm_WindowHeight,
				FormWidth = modPay.modMain.cGatewayForm_WindowWidth,
				FormTimeoutInSecond = modPay.modMain.cGatewayForm_TimeoutInSeconds,
				Listener_SetStatus = InvokeSetStatus,
				Listener_SetStatus_InProgress = InvokeSetStatus_InProgress,
				Listener_Refresh = InvokeRefresh,
				Listener_CloseWithMessage = InvokeCloseWithMessage
			};
		}

		private void SetBalanceData(TempStore balanceStore)
		{
			// A null or empty store has nothing to apply, so the settle and receipt data stay as
			// they were.
			if (balanceStore == null || balanceStore.ItemCount == 0)
			{
				return;
			}

			// Only the Balance sub-store is read, so a store that has other entries but no Balance
			// changes nothing.
			if (balanceStore.Item("Balance") != null)
			{
				// Set Balance Data
				var balanceData = balanceStore.Item("Balance");
				SettleSettings.FsaInquiryAmount = Localization.AmountToUSD(balanceData.Item("Balance_InquiryAmount"));
				SettleSettings.FsaHealthcareBalance = Localization.AmountToUSD(
					balanceData.Item("Balance_HealthcareAmount")
				);
				SettleSettings.FsaDentalBalance = Localization.AmountToUSD(balanceData.Item("Balance_DentalAmount"));
				SettleSettings.FsaOtcBalance = Localization.AmountToUSD(balanceData.Item("Balance_OtcAmount"));

				// Set Balance ReceiptData
				if (balanceData.Item("ReceiptData") != null)
				{
					// A new lines object replaces any existing ReceiptData instead of merging with
					// it, and the balance receipt text is parsed into the child entry beneath its
					// ReceiptData item.
					ReceiptData = new solvodexDictionaryLines();
					ReceiptData.Item("ReceiptData").Item("").ParseStringData(balanceData.Item("ReceiptData"));
				}
			}
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		public void RetryDevicePrompt()
		{
			// Without a running engine there is no connection to cycle.
			if (Control == null)
			{
				return;
			}

			// The connection is cycled only for a non-tablet engine and only when the socket on
			// modPaymentEngine exists. Because that socket belongs to the type, every request that
			// uses it sees the reconnect.
			if (!((_PaymentEngine)Control).UseTablet && modPay.cTCPSocket != null)
			{
				// Cycle Connection
				modPay.cTCPSocket.Close();
				// Sleep blocks the calling thread for half a second between Close and Connect.
				Thread.Sleep(500);
				modPay.cTCPSocket.Connect();
			}
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		public void Cancel(string DefaultMessage)
		{
			// Cancelling is done by closing the processing form with DefaultMessage through
			// InvokeCloseWithMessage.
			InvokeCloseWithMessage(DefaultMessage);
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		public void Device_Set(string setDevice, string setComPort, string setBaud, string setParity, string setDataBits)
		{
			// A null or empty parity is treated as NONE before the mapping below.
			if (string.IsNullOrEmpty(setParity))
			{
				setParity = "NONE";
			}

			Device = setDevice;
			Device_COMPort = setComPort;
			Device_COMBaudRate = setBaud;
			// Gives true for "8" or any casing of "true" (for example "TRUE"), and false for "7".
			// setDataBits must not be null, because ToLower is called on it whenever it is not
			// "8".
			Device_COM8Bits = setDataBits == "8" || setDataBits.ToLower() == "true";
			// The match is case-sensitive, so "even" or any unlisted value is stored as NONE; only
			// the four exact upper-case names pass through unchanged.
			Device_COMParity = setParity switch
			{
				"EVEN" => "EVEN",
				"ODD" => "ODD",
				"MARK" => "MARK",
				"SPACE" => "SPACE",
				_ => "NONE"
			};
			// Selecting a COM device clears UseTablet, so Device_UpdateOS and
			// Device_UpdateFirmware return without doing anything on this request.
			UseTablet = false;
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		public void Device_Set(string setDevice, string setIP, string setPort)
		{
			// Network overload: the COM port, baud rate and parity set by the other overload are
			// left untouched, and UseTablet is cleared in the same way.
			Device = setDevice;
			Device_IP = setIP;
			Device_Port = setPort;
			UseTablet = false;
		}

		/// <summary>
		/// Most keys are copied only when they are non-empty, so a missing or blank setting keeps
		/// the value already on the request. Device_COM8Bits and the please-wait size below are the
		/// exceptions.
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public void Set(ralroRex.Forms.solvodexCoreF.SettingsBase S, bool EnablePin)
		{
			// Billing
			if (!string.IsNullOrEmpty(S.Value("Billing_ID")))
			{
				InternalHeader["EmployeeID"] = S.Value("Billing_ID");
			}

			if (!string.IsNullOrEmpty(S.Value("Billing_PW")))
			{
				InternalHeader["EmployeePW"] = S.Value("Billing_PW");
			}

			// Server
			if (!string.IsNullOrEmpty(S.Value("Server_ID")))
			{
				ServerID = S.Value("Server_ID");
			}

			// NetWork
			if (!string.IsNullOrEmpty(S.Value("NetWork_PCName")))
			{
				GatewayClient.PCName = S.Value("NetWork_PCName");
			}

			if (!string.IsNullOrEmpty(S.Value("NetWork_Browser")))
			{
				GatewayClient.Browser = S.Value("NetWork_Browser");
			}

			if (!string.IsNullOrEmpty(S.Value("NetWork_IP")))
			{
				GatewayClient.IP = S.Value("NetWork_IP");
			}

			// Gateway
			if (!string.IsNullOrEmpty(S.Value("Gateway_URL")))
			{
				GatewayClient.URL = S.Value("Gateway_URL");
			}

			if (!string.IsNullOrEmpty(S.Value("Gateway_URL_Backup")))
			{
				// When ActivateBackupGatewayURL gets no host, this stored URL is its second
				// choice.
				BackupGatewayURL = S.Value("Gateway_URL_Backup");
			}

			if (!string.IsNullOrEmpty(S.Value("Gateway_Terminal_Id")))
			{
				GatewayClient.Terminal_Id = S.Value("Gateway_Terminal_Id");
			}

			if (!string.IsNullOrEmpty(S.Value("Gateway_UserName")))
			{
				GatewayClient.UserName = S.Value("Gateway_UserName");
			}

			// Device
			if (!string.IsNullOrEmpty(S.Value("Device_Type")))
			{
				Device = modUtilities.Device.toType(S.Value("Device_Type"));
			}

			if (!string.IsNullOrEmpty(S.Value("Device_COMPort")))
			{
				Device_COMPort = S.Value("Device_COMPort");
			}

			if (!string.IsNullOrEmpty(S.Value("Device_COMBaudRate")))
			{
				Device_COMBaudRate = S.Value("Device_COMBaudRate");
			}

			// Assigned unconditionally: anything other than exactly "8", including a missing
			// value, turns 8-bit mode off.
			Device_COM8Bits = S.Value("Device_COMWordSize") == "8";
			if (!string.IsNullOrEmpty(S.Value("Device_COMParity")))
			{
				// The value is matched after ToUpper but stored with its original casing, so
				// "even" stays "even", unlike Device_Set, which stores upper case. Unknown values
				// become NONE.
				switch (S.Value("Device_COMParity")
						.ToUpper())
				{
					case "EVEN":
					case "ODD":
					case "MARK":
					case "SPACE":
						Device_COMParity = S.Value("Device_COMParity");
						break;

					default:
						Device_COMParity = "NONE";

						break;
				}
			}

			if (!string.IsNullOrEmpty(S.Value("Device_IP")))
			{
				Device_IP = S.Value("Device_IP");
			}

			if (!string.IsNullOrEmpty(S.Value("Device_Port")))
			{
				Device_Port = S.Value("Device_Port");
			}

			if (!string.IsNullOrEmpty(S.Value("Device_TransactionPromptOption")))
			{
				TransactionPromptOption = S.Value("Device_TransactionPromptOption");
			}

			if (!string.IsNullOrEmpty(S.Value("Device_TipPromptOption")))
			{
				TipPromptOption = S.Value("Device_TipPromptOption");
			}

			if (!string.IsNullOrEmpty(S.Value("Device_TransactionPromptTipOption")))
			{
				TransactionPromptTipOption = S.Value("Device_TransactionPromptTipOption");
			}

			if (!string.IsNullOrEmpty(S.Value("Device_EmvTipPromptOption")))
			{
				EmvTipPromptOption = S.Value("Device_EmvTipPromptOption");
			}

			// The retry count is set only when a tablet is not required; otherwise
			// Device_RetryCount keeps its earlier value.
			if (!Device_RequireTablet)
			{
				Device_RetryCount = modMain.cDeviceRetry_MaxCount;
			}

			// Form
			if (!string.IsNullOrEmpty(S.Value("Form_Skin")))
			{
				ProcessingSkin = S.Value("Form_Skin");
			}

			if (!string.IsNullOrEmpty(S.Value("Form_TestSkin")))
			{
				ReceiptSkin = S.Value("Form_TestSkin");
			}

			if (!string.IsNullOrEmpty(S.Value("Form_Width")))
			{
				Form_Width = modUtil.Int_(S.Value("Form_Width"));
			}

			if (!string.IsNullOrEmpty(S.Value("Form_Height")))
			{
				Form_Height = modUtil.Int_(S.Value("Form_Height"));
			}

			// Unlike the guarded assignments above, these run even when the setting is empty. The
			// please-wait size then becomes whatever Int_ returns for that text, replacing the
			// modMain defaults from SetRequestSettings.
			Gateway_PleaseWait.FormHeight = modUtil.Int_(S.Value("Form_Height"));
			Gateway_PleaseWait.FormWidth = modUtil.Int_(S.Value("Form_Width"));

			// Hands the complete settings values to the please-wait form for skin loading, after
			// its size has been set.
			Gateway_PleaseWait.LoadSkin_Settings(S.Values);

			if (!string.IsNullOrEmpty(S.Value("PartialApprovalSupport")))
			{
				// A positional pipe list: element 0 must be exactly "Auth Only" and element 1
				// exactly "Sale". "Auth Only|Sale" sets both flags true, while "Sale" alone sets
				// both false, because element 0 is then "Sale" and element 1 is null.
				var result = S.Value("PartialApprovalSupport")
					.Split('|');

				PartialApproval_AuthOnly = result.ElementAtOrDefault(0) == "Auth Only";
				PartialApproval_Sale = result.ElementAtOrDefault(1) == "Sale";
			}

			if (!string.IsNullOrEmpty(S.Value("TableNumberPromptOption")))
			{
				// A case-insensitive match normalised to a fixed spelling, so "ONSCREEN" becomes
				// "OnScreen". Any other value leaves TableNumberPromptOption unchanged.
				switch (S.Value("TableNumberPromptOption")
						.ToLower())
				{
					case "none":
						TableNumberPromptOption = "None";
						break;

					case "onscreen":
						TableNumberPromptOption = "OnScreen";
						break;

					case "both":
						TableNumberPromptOption = "Both";
						break;
				}
			}

			if (!string.IsNullOrEmpty(S.Value("TransactionOptions")))
			{
				// Settings_Load later scans this text for "Settings_Reset" to force a settings
				// reset.
				TransactionOptions = S.Value("TransactionOptions");
			}
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		public void Device_UpdateOS()
		{
			// Both update commands apply only in tablet mode; otherwise the call returns without
			// processing.
			if (UseTablet == false)
			{
				return;
			}

			// The command is set first so that Process sees it.
			Device_Command = Device_Command_Enum.UpdateOS;
			Process();
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		public void Device_UpdateFirmware()
		{
			if (UseTablet == false)
			{
				return;
			}

			// Same order as Device_UpdateOS: the command is set before Process is called.
			Device_Command = Device_Command_Enum.DownloadFirmware;
			Process();
		}

		/// <summary>
		/// Writes one receipt line per non-negative wallet balance under receiptData's ReceiptData
		/// entry. For the Food or Infant categories only, it then buckets the balances against
		/// benefitExpEbtw and adds summary lines and an advisory line at the top level of
		/// receiptData. Amounts stay strings throughout and are summed with Localization.AmountAdd.
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		private void GenerateEwicBeginningBalanceReceiptData(
			List<EwicBalance> beginningBalance,
			string benefitExpEbtw,
			solvodexDictionaryLines receiptData,
			Ewic.Apl apl
		)
		{
			if (string.IsNullOrEmpty(benefitExpEbtw))
			{
				// Cannot process nothing or empty
				return;
			}

			// Bucket totals start as the text "0" and stay strings. The checks further down
			// compare them as text, so "0" and "0.00" both count as zero, but "5" and "5.00" count
			// as different amounts.
			var regularExpBenefitFuture = "0";
			var regularExpBenefitNonFuture = "0";
			var regularExpBenefitSameDay = "0";
			// Used for byType lines only (not ordering/totals)
			var regularExpBenefitType =
				""; // Result: SNAP, CASH, MAWA (strip 001-005 because not used on receipt lines)

			// Setup Benefit EXP for both existing and new lines/keys
			foreach (var beg in beginningBalance)
			{
				// Zero balances still get a line; only negative balances are skipped.
				if (beg.BalanceRemaining >= 0)
				{
					var begLine = GenerateEwicBalanceReceiptDataLine(apl, beg);
					var begLineKey = GenerateEwicBalanceReceiptDataWalletKey(apl, beg);
					receiptData
						.Item("ReceiptData")
						.ItemSetDefault(begLineKey)
						.ParseStringData(begLine);
				}
			}

			// Any other category stops after the per-wallet lines, with no summary or advisory
			// lines.
			if (
				apl.BenefitCategoryID != modDll2.cCbbBenefitCategoryId_Food
				&& apl.BenefitCategoryID != modDll2.cCbbBenefitCategoryId_Infant
			)
			{
				return;
			}

			var beginningBalKey_Category =
				apl.BenefitCategoryID == modDll2.cCbbBenefitCategoryId_Food
					? "Benefit_Food"
					: "Benefit_Infant";

			// Setup Regular Benefit EXP for both existing and new lines/keys
			foreach (var beg in beginningBalance)
			{
				if (beg.BalanceRemaining < 0)
				{
					continue;
				}

				// Strips a midnight time suffix in place, so the change stays on the caller's
				// EwicBalance objects after this method returns.
				beg.BalanceExpirationDate = beg.BalanceExpirationDate.Replace(" 00:00:00", "");
					
				if (
					string.CompareOrdinal(beg.BalanceExpirationDate, beginningBalKey_Category) <= 0
					&& string.CompareOrdinal(benefitExpEbtw, beginningBalKey_Category) > 0
				)
				{
					continue;
				}

				// The benefit type comes from the first balance that reaches this point; later
				// balances do not change it.
				if (string.IsNullOrEmpty(regularExpBenefitType))
				{
					regularExpBenefitType = GetBenefitType(beg);
				}

				// Sorts each balance into a bucket. On or before the dashed form of the expiry date
				// it counts as same-day. On or after it counts as non-future.
				// Anything else counts as future. Insert(4).Insert(7) turns an eight-character
				// yyyyMMdd into yyyy-MM-dd.
				if (string.Compare(beg.BalanceExpirationDate, benefitExpEbtw.Insert(4, "-").Insert(7, "-")) <= 0)
				{
					regularExpBenefitSameDay = Localization.AmountAdd(
						regularExpBenefitSameDay,
						beg.BalanceRemaining
					);
				}
				else if (
					string.Compare(beg.BalanceExpirationDate, benefitExpEbtw.Insert(4, "-").Insert(7, "-")) >= 0
				)
				{
					regularExpBenefitNonFuture = Localization.AmountAdd(
						regularExpBenefitNonFuture,
						beg.BalanceRemaining
					);
				}
				else
				{
					regularExpBenefitFuture = Localization.AmountAdd(
						regularExpBenefitFuture,
						beg.BalanceRemaining
					);
				}
			}

			// Each bucket goes through AmountToCurrent, and the results are summed as decimal and
			// formatted with "#0.00". If the buckets convert to 1.5, 2 and 0, the total text is
			// "3.50", and an all-zero sum gives "0.00".
			var regularExpBenefitTotal = (
				((decimal)Localization.AmountToCurrent(regularExpBenefitSameDay))
				+ (decimal)Localization.AmountToCurrent(regularExpBenefitNonFuture)
				+ (decimal)Localization.AmountToCurrent(regularExpBenefitFuture)
			).ToString("#0.00");

			if (string.IsNullOrEmpty(regularExpBenefitType))
			{
				// Fallback for when no balance reached the bucket loop; beginningBalance must then
				// hold at least one element, or indexing [0] throws.
				regularExpBenefitType = GetBenefitType(beginningBalance[0]);
			}

			if (regularExpBenefitTotal != "0" && regularExpBenefitTotal != "0.00")
			{
				// Summary lines are created with ItemSetDefault on receiptData itself, so they sit
				// beside its ReceiptData entry rather than among the per-wallet lines.
				const string regularBenefitExpTotalLine = "ExpiringTotalAmountToday";
				var regularBenefitExpTotalLineKey = receiptData.ItemSetDefault(regularBenefitExpTotalLine);
				regularBenefitExpTotalLineKey["LINE_KEY"] = regularBenefitExpTotalLine;
				regularBenefitExpTotalLineKey["LINE_NAME"] = "Expiring Total Today";
				regularBenefitExpTotalLineKey["LINE_VALUE"] = regularExpBenefitTotal;
				regularBenefitExpTotalLineKey["BALANCETYPE"] = regularExpBenefitType;
				regularBenefitExpTotalLineKey["PASSURL_EXISTS"] = "False";
			}

			// The same-day line prints whenever its text is non-zero, independent of the other
			// buckets.
			if (regularExpBenefitSameDay != "0" && regularExpBenefitSameDay != "0.00")
			{
				const string regularBenefitExpSameDayLine = "BenefitsExpiringToday";
				var regularBenefitExpSameDayLineKey = receiptData.ItemSetDefault(regularBenefitExpSameDayLine);
				regularBenefitExpSameDayLineKey["LINE_KEY"] = regularBenefitExpSameDayLine;
				regularBenefitExpSameDayLineKey["LINE_NAME"] = "Benefit Expiring Today";
				regularBenefitExpSameDayLineKey["LINE_VALUE"] = regularExpBenefitSameDay;
				regularBenefitExpSameDayLineKey["BALANCETYPE"] = regularExpBenefitType;
				regularBenefitExpSameDayLineKey["PASSURL_EXISTS"] = "False";
			}

			// Note: The following checks prevent redundant balance lines that would otherwise play/print (e.g. the "Total Available Beyond Today" displayed
			// even though no balance was used from other accounts.

			if (
				regularExpBenefitFuture != "0"
				&& regularExpBenefitFuture != "0.00"
				&& regularExpBenefitFuture != regularExpBenefitSameDay
				&& regularExpBenefitFuture != regularExpBenefitNonFuture
			)
			{
				// For example, same-day "5.00" and future "5.00" suppress this line, so that
				// amount prints only once.
				const string regularBenefitExpNextMinLine = "NextMinimumExpiration";
				var regularBenefitExpNextMinLineKey = receiptData.ItemSetDefault(regularBenefitExpNextMinLine);
				regularBenefitExpNextMinLineKey["LINE_KEY"] = regularBenefitExpNextMinLine;
				regularBenefitExpNextMinLineKey["LINE_NAME"] = "Amount Available Beyond Today";
				regularBenefitExpNextMinLineKey["LINE_VALUE"] = regularExpBenefitFuture;
				regularBenefitExpNextMinLineKey["BALANCETYPE"] = regularExpBenefitType;
				regularBenefitExpNextMinLineKey["PASSURL_EXISTS"] = "False";
			}

			// Prints only when its text differs from the same-day amount: "3.00" against "5.00"
			// prints both lines, while "5.00" against "5.00" prints only the same-day line.
			if (
				regularExpBenefitNonFuture != "0"
				&& regularExpBenefitNonFuture != "0.00"
				&& regularExpBenefitNonFuture != regularExpBenefitSameDay
			)
			{
				const string regularBenefitNonExpTodayLine = "BenefitsNotExpiringToday";
				var regularBenefitNonExpTodayLineKey = receiptData.ItemSetDefault(regularBenefitNonExpTodayLine);
				regularBenefitNonExpTodayLineKey["LINE_KEY"] = regularBenefitNonExpTodayLine;
				regularBenefitNonExpTodayLineKey["LINE_NAME"] = "Remaining Benefit Not Expiring Today";
				regularBenefitNonExpTodayLineKey["LINE_VALUE"] = regularExpBenefitNonFuture;
				regularBenefitNonExpTodayLineKey["BALANCETYPE"] = regularExpBenefitType;
				regularBenefitNonExpTodayLineKey["PASSURL_EXISTS"] = "False";
			}

			// The advisory line is added on every Food or Infant call, whatever the totals; only
			// its value text varies.
			const string doNotJustApplyBenefitsName = "DoNotJustApplytoBenefits";
			var doNotJustApplyBenefitsKey = receiptData.ItemSetDefault(doNotJustApplyBenefitsName);
			doNotJustApplyBenefitsKey["LINE_KEY"] = doNotJustApplyBenefitsName;
			doNotJustApplyBenefitsKey["LINE_NAME"] = "Do NOT just apply to benefits";

			// HasMawa is tested first, so a card for which it returns true gets the first wording
			// even when IsCardInfoCategoryID01or31 would also be true.
			if (apl.HasMawa())
			{
				doNotJustApplyBenefitsKey["LINE_VALUE"] =
					"Be sure to update your WIC EBT Card and apply using the appropriate account balances as listed below.";
			}
			else if (apl.IsCardInfoCategoryID01or31())
			{
				doNotJustApplyBenefitsKey["LINE_VALUE"] =
					"Be sure to update your WIC EBT Card and apply according to the total balance at the top of each balance category (eg FOOD, INFANT CASH) as listed below.";
			}
			else
			{
				doNotJustApplyBenefitsKey["LINE_VALUE"] =
					"Be sure to update your WIC EBT Card and apply according to the total balance at the top of each balance category (eg FOOD, INFANT CASH, MAWA FOOD, MAWA CASH) as listed below.";
			}

			doNotJustApplyBenefitsKey["BALANCETYPE"] = regularExpBenefitType;
			doNotJustApplyBenefitsKey["PASSURL_EXISTS"] = "False";
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		public void Device_Send(string Data)
		{
			// Encodes the text as UTF-8 and queues it through the byte overload.
			Device_Send(Encoding.UTF8.GetBytes(Data));
		}

		/// <summary>
		/// Queues bytes for the device, then on every call marks the engine's device status
		/// InProgress and closes its form with a null message.
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public void Device_Send(byte[] Data)
		{
			// Without a running engine the data has nowhere to go, so the method throws the
			// formatted ERROR_GENERIC message.
			if (Control == null)
			{
				throw (new Exception(MessageFormatter("ERROR_GENERIC", ("Message", "PE is not currently running."))));
			}

			// Appends to data that is already queued, with a '|' byte in between: queued "AB" plus
			// "CD" becomes "AB|CD" (5 bytes). A null Data throws on Data.Length.
			if (Device_DataToSend != null)
			{
				var newData = new byte[Device_DataToSend.Length + Data.Length + 1];
				Array.Copy(Device_DataToSend, 0, newData, 0, Device_DataToSend.Length);
				newData[Device_DataToSend.Length] = (byte)'|';
				Array.Copy(Data, 0, newData, Device_DataToSend.Length + 1, Data.Length);
				Device_DataToSend = newData;
			}
			else
			{
				// The first send copies Data into a new array, so later changes to the caller's
				// array do not alter what is queued.
				var newData = new byte[Data.Length];
				Array.Copy(Data, 0, newData, 0, Data.Length);
				Device_DataToSend = newData;
			}

			((_PaymentEngine)Control).Device_SetDeviceStatus(modPay.PeMainStatus.InProgress);
			((_PaymentEngine)Control).InvokeCloseWithMessage(null);
		}

		/// <summary>
		/// Reads the whole file into memory and appends it to the download buffer through the byte
		/// overload; the Control check happens only there, after the file has been read.
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public void Device_Download(string SourcePath, string Name_CaseSensitive)
		{
			var cStream = new MemoryStream(byte.MaxValue);
			// A missing file is reported through the formatted ERROR_FILENOTFOUND message, which
			// names SourcePath.
			if (!File.Exists(SourcePath))
			{
				throw (new Exception(MessageFormatter("ERROR_FILENOTFOUND", ("FileName", SourcePath))));
			}

			using (var fs = File.OpenRead(SourcePath))
			{
				// SetLength sizes the stream to the file so that GetBuffer exposes a writable
				// array at least that long; ToArray later returns exactly Length bytes.
				cStream.SetLength(fs.Length);
				fs.Read(cStream.GetBuffer(), 0, (int) fs.Length);
			}

			Device_Download(cStream.ToArray(), Name_CaseSensitive);
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		public void Device_Download(byte[] SourceData, string Name_CaseSensitive)
		{
			if (Control == null)
			{
				throw (new Exception(MessageFormatter("ERROR_GENERIC", ("Message", "PE is not currently running."))));
			}

			// Pass To Request
			var newData = new byte[Device_DataToDownload.Length + SourceData.Length + 1];
			if (Device_DataToDownload.Length > 0)
			{
				Array.Copy(Device_DataToDownload, 0, newData, 0, Device_DataToDownload.Length);
			}

			Array.Copy(new[] { (byte)'|' }, 0, newData, Device_DataToDownload.Length, 1);
			Array.Copy(SourceData, 0, newData, Device_DataToDownload.Length + 1, SourceData.Length);
			// Only the buffer is updated here; there is no status change or form close as in
			// Device_Send.
			Device_DataToDownload = newData;
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		public void Device_ShowWelcomeScreen()
		{
			if (Control == null)
			{
				throw (new Exception(MessageFormatter("ERROR_GENERIC", ("Message", "PE is not currently running."))));
			}

			// The four fixed lines go through Device_ShowMessage, so they are sent only for the
			// device type that Device_Check tests there.
			Device_ShowMessage(
				"Thank You For Your Business!",
				"Please Contact Our Support Team For Powering On Your Payment Device.",
				"Support: 555-0100",
				"Email: support@vendor.example"
			);
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		public void Device_ShowItems()
		{
			if (Control == null)
			{
				throw (new Exception(MessageFormatter("ERROR_GENERIC", ("Message", "PE is not currently running."))));
			}

			// A bool's ToString is "True" or "False" and never empty, so only the Device_Check
			// result decides. The QR bytes are Base64-encoded, and that Base64 text is queued as
			// UTF-8.
			if (modMain.Device_Check(this, modMain.cDevice_X990_ByOmni) && !string.IsNullOrEmpty(UseTablet.ToString()))
			{
				Device_Send(Encoding.UTF8.GetBytes(Convert.ToBase64String(Request_QRCodeBytes)));
			}

			((_PaymentEngine)Control).Device_SetDeviceStatus(modPay.PeMainStatus.InProgress);
			((_PaymentEngine)Control).InvokeCloseWithMessage(null);
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		public void Device_ShowMessage(string Line1, string Line2 = "", string Line3 = "", string Line4 = "")
		{
			if (Control == null)
			{
				throw (new Exception(MessageFormatter("ERROR_GENERIC", ("Message", "PE is not currently running."))));
			}

			// The status messages are set before the send only while Message1 is empty, and they
			// are set again after the send on every call.
			if (string.IsNullOrEmpty(Device_Status_Message1))
			{
				Device_Status_Message1 = Line1;
				Device_Status_Message2 = Line2;
				Device_Status_Message3 = Line3;
				Device_Status_Message4 = Line4;
			}

			// Each line is escaped together with its trailing CR-LF, and the fourth line has none.
			// Lines "A", "B", "", "" yield escaped "A\r\n", "B\r\n", "\r\n" and an empty fourth
			// part.
			Device_ShowLongMessage(
				modUtil.QuoteEscape(Line1 + '\r' + '\n') + modUtil.QuoteEscape(Line2 + '\r' + '\n')
												   + modUtil.QuoteEscape(Line3 + '\r' + '\n')
												   + modUtil.QuoteEscape(Line4)
			);
			// Runs after Device_ShowLongMessage, which on the path where Device_Check passes puts
			// the combined text in Message1 and blanks the rest, so the four separate lines end up
			// stored either way.
			Device_Status_Message1 = Line1;
			Device_Status_Message2 = Line2;
			Device_Status_Message3 = Line3;
			Device_Status_Message4 = Line4;
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		public void Device_ShowLongMessage(string Message)
		{
			var comma = ',';
			if (Control == null)
			{
				throw (new Exception(MessageFormatter("ERROR_GENERIC", ("Message", "PE is not currently running."))));
			}

			// The payload is "5," followed by "Message":"<text>", so the message Hi gives
			// 5,"Message":"Hi". Message is inserted as given, so its quotes must already be
			// escaped, as Device_ShowMessage does with QuoteEscape.
			var newData = Encoding.UTF8.GetBytes("5" + comma + "\"Message\":\"" + Message + "\"");
			// For other device types nothing is queued and the status messages stay unchanged.
			if (modMain.Device_Check(this, modMain.cDevice_X990_ByOmni) && !string.IsNullOrEmpty(UseTablet.ToString()))
			{
				Device_Send(newData);
				Device_Status_Message1 = Message;
				Device_Status_Message2 = "";
				Device_Status_Message3 = "";
				Device_Status_Message4 = "";
			}
		}

		/// <summary>
		/// Casts Control without a null check, so it needs a running engine.
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public void Device_CloseConnection()
		{
			((_PaymentEngine)Control).BaseRequest.CloseDeivceConnection();
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		public void Device_CancelTransaction()
		{
			Device_CancelTransaction(this.Control);
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		public void DeactivateBackupGatewayURL()
		{
			// A fresh default instance replaces whatever ActivateBackupGatewayURL configured.
			BackupSettings = new();
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		public void ActivateBackupGatewayURL(string Host)
		{
			// Host precedence: the argument first, then BackupGatewayURL from settings, then the
			// modProduction default backup URL.
			if (string.IsNullOrEmpty(Host))
			{
				BackupSettings = new()
				{
					Host = string.IsNullOrEmpty(BackupGatewayURL) ? modProduction.cGateway_Url_Backup : BackupGatewayURL
				};
			}
			else
			{
				BackupSettings = new()
				{
					Host = Host
				};
			}

			// Setup runs in either branch with the backup settings file name and the gateway's
			// current business, device, user and password values, so fill those in before calling.
			BackupSettings.Setup(
				ProcessingEngine.cSettingsFileName_Backup,
				GatewayClient.Business_Id,
				GatewayClient.Device_Id,
				GatewayClient.UserName,
				GatewayClient.Password
			);
		}

		/// <summary>
		/// Deletes this device's cached settings files, resets a non-tablet engine's in-memory
		/// values, stamps the clear time and closes the engine form with a count of the deleted
		/// files.
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public void Settings_ClearFromCache(string SettingsCacheDirectory = "")
		{
			if (string.IsNullOrEmpty(SettingsCacheDirectory))
			{
				// The default location is the writable application directory plus Settings\, the
				// same default that Settings_Load uses.
				SettingsCacheDirectory = Application.GetWritabledirectory() + @"Settings\";
			}

			if (Directory.Exists(SettingsCacheDirectory) == false)
			{
				// A missing directory returns quietly: no clear stamp is written and no close
				// message is shown.
				return;
			}

			var CacheCount = 0;
			// The name prefix is "cbb" only when Business_Id is "2". Example: Device_Id 7 gives
			// mst_7_settings.xml and mst_7_<AppID>_settings.xml, the name used in Settings_Load.
			var filePattern = (GatewayClient.Business_Id == "2" ? "cbb" : "mst")
						 + "_"
						 + GatewayClient.Device_Id
						 + "_*settings.xml";
			// The wildcard covers every AppID for this device, so clearing for one app also
			// removes the other apps' cached files.
			foreach (var filePath in Directory.GetFiles(SettingsCacheDirectory, filePattern))
			{
				File.Delete(filePath);
				// CacheCount feeds the close message, so two deleted files give "Settings Cache
				// (2) Cleared."
				CacheCount = CacheCount + 1;
			}

			// Non-tablet engines also drop their in-memory settings values; Control is cast
			// without a null check here.
			if (((_PaymentEngine)Control).UseTablet == false)
			{
				((ralroRex.Forms.solvodexCoreF.SettingsBase)Control.Settings).Values.ClearData();
			}

			// The clear stamp is DateTimeToUnixTime of the current UTC time. Settings_Load
			// compares it with cache file write times and uses it to start the expiry clock.
			SettingsCacheLastClearTime = modLibrary.DateTimeToUnixTime(DateTime.Now.ToUniversalTime());
			((_PaymentEngine)Control).InvokeCloseWithMessage("Settings Cache (" + CacheCount + ") Cleared.");
		}

		/// <summary>
		/// Picks one settings source: a fresh cache file, settings already in memory on a
		/// non-tablet engine, an invalid-settings error, or an automatic parameter download.
		/// Afterwards a non-tablet engine's in-memory values are cleared and the clear stamp is
		/// reset.
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public void Settings_Load(LoadSettingsOptions options = null)
		{
			if (options is null)
			{
				options = new LoadSettingsOptions();
			}

			if (Control == null)
			{
				throw (new Exception(MessageFormatter("ERROR_GENERIC", ("Message", "PE is not currently running."))));
			}

			// Only null gets the default directory; an empty string is kept as given, unlike
			// Settings_ClearFromCache, which also replaces an empty string.
			if (options.SettingsCacheDirectory == null)
			{
				options.SettingsCacheDirectory = Application.GetWritabledirectory() + @"Settings\";
			}

			// A reset is forced by the option or by "Settings_Reset" appearing anywhere in
			// TransactionOptions; the search is ordinal, so the case must match.
			var SettingsReset = options.ResetSettings
							 || (TransactionOptions != null
							  && TransactionOptions.IndexOf("Settings_Reset", StringComparison.Ordinal) >= 0);
			var SettingsCacheExpiredMinute = modUtil.Int_(options.SettingsCacheExpireTimeInMinute);
			// A first load with no stamp only starts the clock. Later loads flag a reset once
			// SinceLastSettingsCacheCleared reaches the expiry minutes, or when the stamp lies in
			// the future. For example, an expiry of 60 with 90 minutes elapsed sets a reset.
			if (SettingsCacheLastClearTime == 0 && !SettingsReset)
			{
				SettingsCacheLastClearTime = modLibrary.DateTimeToUnixTime(DateTime.Now.ToUniversalTime());
			}
			else if (SinceLastSettingsCacheCleared.TotalMinutes >= SettingsCacheExpiredMinute
				  || SettingsCacheLastClearTime > modLibrary.DateTimeToUnixTime(DateTime.Now.ToUniversalTime()))
			{
				SettingsReset = true;
			}

			// An expiry of 0 or less disables the cache; a reset can still be flagged then, but
			// nothing is cleared or read from the cache.
			var CacheEnabled = SettingsCacheExpiredMinute > 0;
			var SettingsFileName = (GatewayClient.Business_Id == "2" ? "cbb" : "mst")
								 + "_"
								 + GatewayClient.Device_Id
								 + "_"
								 + options.AppID
								 + "_settings.xml";

			// When the directory exists, Settings_ClearFromCache also stamps the clear time and
			// closes the engine form with its count message.
			if (CacheEnabled && SettingsReset)
			{
				Settings_ClearFromCache(options.SettingsCacheDirectory);
			}

			// The cache path needs all three conditions: the file is present, caching is enabled
			// and no reset is pending.
			if (CacheFile_Common.FileExists(options.SettingsCacheDirectory, SettingsFileName) && CacheEnabled
				&& SettingsReset == false)
			{
				// Settings from Cache
				XmlNode xM = null; // Not Needed
				var xmlNewDoc = PE_SettingsForm.Settings_LoadFromCache(
					options.SettingsCacheDirectory,
					data.SettingsOptionsXml(cDeviceId),
					ref xM,
					0
				);
				var settingsFile = CacheFile_Common.OpenFile(
					options.SettingsCacheDirectory,
					SettingsFileName,
					CacheFile_Common.FileAccessMode.Read
				);
				var settingsFileDate = CacheFile_Common.GetLastWriteTime(
					options.SettingsCacheDirectory,
					SettingsFileName
				);
				// A cache file written before the last clear triggers a cache clear; the settings
				// file was already opened above and is still loaded below.
				if (SettingsCacheLastClearTime > modLibrary.DateTimeToUnixTime(settingsFileDate.ToUniversalTime()))
				{
					Settings_ClearFromCache(options.SettingsCacheDirectory);
				}

				// A new Settings object is filled from the cached XML, and the engine's in-memory
				// values are emptied.
				Settings = new();
				Settings.IndividualNodeText = true;
				Settings.LoadFromXml(settingsFile.ToString());

				((ralroRex.Forms.solvodexCoreF.SettingsBase)Control.Settings).Values.ClearData();
			}
			else if (((_PaymentEngine)Control).UseTablet == false
				  && ((ralroRex.Forms.solvodexCoreF.SettingsBase)Control.Settings).Values.Count > 0
				  && CacheEnabled && SettingsReset == false)
			{
				// Do not redo settings for Mobile if its still in memory
			}
			else if (options.Cancel_IfSettings_Are_Invalid
				  && GatewayClient.Business_Id != GatewayClient.Cons.cBusinessID_Common)
			{
				// Reached only when neither the cache nor in-memory settings apply; the Common
				// business id is exempt and falls through to the auto-download check.
				throw (new Exception(
					MessageFormatter(
						"ERROR_SETTINGS_NEEDUPDATE",
						("User", GatewayClient.UserName),
						("Device", GatewayClient.Device_Id)
					)
				));
			}
			else if (string.IsNullOrWhiteSpace(options.DownloadKeyUrl) == false
				  && string.IsNullOrWhiteSpace(options.AutoParameterDownloadKey) == false)
			{
				((_PaymentEngine)Control).StartSetup_AutoParamDownload(
					options.DownloadKeyUrl,
					options.AutoParameterDownloadKey
				);
			}

			// Runs after every branch that does not throw, including the in-memory branch, for any
			// non-tablet engine.
			if (((_PaymentEngine)Control).UseTablet == false)
			{
				((ralroRex.Forms.solvodexCoreF.SettingsBase)Control.Settings).Values.ClearData();
			}

			SettingsCacheLastClearTime = modLibrary.DateTimeToUnixTime(DateTime.Now.ToUniversalTime());
		}

		/// <summary>
		/// Unlike the other overload, this one can fall back to the cloud provider or to migration,
		/// throws when neither cloud nor cache yields settings, and finally applies
		/// overrideDictionary to both Settings and the engine's copy. It does not check Control for
		/// null before casting it.
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public void Settings_Load(solvodexDictionary overrideDictionary, LoadSettingsOptions options = null)
		{
			if (options is null)
			{
				options = new LoadSettingsOptions();
			}

			if (options.SettingsCacheDirectory == null)
			{
				options.SettingsCacheDirectory = Application.GetWritabledirectory() + @"Settings\";
			}

			var SettingsReset = options.ResetSettings
							 || (TransactionOptions != null
							  && TransactionOptions.IndexOf("Settings_Reset", StringComparison.Ordinal) >= 0);
			var SettingsCacheExpiredMinute = modUtil.Int_(options.SettingsCacheExpireTimeInMinute);
			if (SettingsCacheLastClearTime == 0 && !SettingsReset)
			{
				SettingsCacheLastClearTime = modLibrary.DateTimeToUnixTime(DateTime.Now.ToUniversalTime());
			}
			else if (SinceLastSettingsCacheCleared.TotalMinutes >= SettingsCacheExpiredMinute
				  || SettingsCacheLastClearTime > modLibrary.DateTimeToUnixTime(DateTime.Now.ToUniversalTime()))
			{
				SettingsReset = true;
			}

			var CacheEnabled = SettingsCacheExpiredMinute > 0;
			var SettingsFileName = (GatewayClient.Business_Id == "2" ? "cbb" : "mst")
								 + "_"
								 + GatewayClient.Device_Id
								 + "_"
								 + options.AppID
								 + "_settings.xml";

			if (CacheEnabled && SettingsReset)
			{
				Settings_ClearFromCache(options.SettingsCacheDirectory);
			}

			// Settings is replaced before the source is chosen, so loadedFromCache below sees only
			// what this call or MigrateToCloudSettings put into it.
			Settings = new();
			Settings.IndividualNodeText = true;

			var useRemoteSettings = false;
			// A missing cache file starts migration unless MigratingOldSettings is already set.
			// MigrateToCloudSettings sets that flag at its start and clears it at its normal end.
			if (File.Exists(options.SettingsCacheDirectory + SettingsFileName) == false && !MigratingOldSettings)
			{
				MigrateToCloudSettings(options.SettingsCacheDirectory);
				useRemoteSettings = true;
			}
			else
			{
				if (File.Exists(options.SettingsCacheDirectory + SettingsFileName) && CacheEnabled && !SettingsReset)
				{
					// Settings from Cache
					XmlNode xM = null; // Not Needed
					var xmlNewDoc = PE_SettingsForm.Settings_LoadFromCache(
						options.SettingsCacheDirectory,
						data.SettingsOptionsXml(cDeviceId),
						ref xM,
						0
					);
					var settingsFile = CacheFile_Common.OpenFile(
						options.SettingsCacheDirectory,
						SettingsFileName,
						CacheFile_Common.FileAccessMode.Read
					);
					var settingsFileDate = CacheFile_Common.GetLastWriteTime(
						options.SettingsCacheDirectory,
						SettingsFileName
					);
					if (SettingsCacheLastClearTime > modLibrary.DateTimeToUnixTime(settingsFileDate.ToUniversalTime()))
					{
						Settings_ClearFromCache(options.SettingsCacheDirectory);
					}

					Settings.IndividualNodeText = true;
					Settings.LoadFromXml(settingsFile.ToString());

					((ralroRex.Forms.solvodexCoreF.SettingsBase)Control.Settings)
						.Values.ClearData();
				}
				else if (cMultipleSettings.Count > 0)
				{
					Settings.Values.ClearData();
				}
				else if (!options.Cancel_IfSettings_Are_Invalid || GatewayClient.Business_Id == cBusinessID_Cloud)
				{
					// Remote settings are used when invalid settings should not cancel the load,
					// or when the business id is the cloud id.
					useRemoteSettings = true;
				}
				else
				{
					throw (new Exception(MessageFormatter("ERROR_SETTINGS_NEEDUPDATE",
						("User", GatewayClient.UserName), ("Device", GatewayClient.Device_Id))));
				}
			}

			if (useRemoteSettings && (GatewayClient.Session_Id is null || GatewayClient.Session_Id.Length == 0))
			{
				((_PaymentEngine)Control).InvokeCloseWithMessage("Cancelled by User");
			}

			// Counts whatever Settings holds at this point: the cached file's values, or values
			// that MigrateToCloudSettings loaded into it.
			var loadedFromCache = Settings.Values.Count != 0;
			if (useRemoteSettings)
			{
				if (GatewayClient.Session_Id == null || GatewayClient.Session_Id.Length == 0)
				{
					((_PaymentEngine)Control).InvokeCloseWithMessage("Cancelled by User");
				}

				// Settings from Cloud, download the settings now if they haven't already
				if (cSettingsFile is null)
				{
					// cSettingsFile is fetched only while it is null, so later calls reuse the
					// first download.
					cSettingsFile = ((_PaymentEngine)Control).CloudSettingsProvider().GetSettings(GatewayClient,
						options.HttpClient);
				}

				// If we didn't use the remote settings to double-check timer or to reset
				if (!(options.Cancel_IfSettings_Are_Invalid && TimerCheck_Settings(cSettingsFile) && SettingsReset))
				{
					// Could be some sort of failure, so don't continue on to erase what we've got until we get some
					// valid settings
					if (cSettingsFile != null && cSettingsFile.Count > 0)
					{
						((_PaymentEngine)Control).CloudSettingsProvider().SaveToCache(
							options.SettingsCacheDirectory,
							GatewayClient,
							cSettingsFile.ToString()
						);
						// Reached only when the condition above does not hold in full
						// (cancel-if-invalid, TimerCheck_Settings true and a reset) and the
						// download is non-empty. The clear stamp then restarts and Settings is
						// rebuilt from the downloaded text.
						SettingsCacheLastClearTime = modLibrary.DateTimeToUnixTime(DateTime.Now.ToUniversalTime());
						Settings = ((_PaymentEngine)Control).CloudSettingsProvider()
							.LoadFromString(cSettingsFile.ToString());
					}
				}
			}
			else if (useRemoteSettings == false && loadedFromCache == false)
			{
				// Neither source produced values, so loading stops here.
				throw (new Exception(
					MessageFormatter(
						"ERROR_GENERIC",
						("Message", "Unable to load settings via cloud or cache")
					)
				));
			}

			((ralroRex.Forms.solvodexCoreF.SettingsBase)Control.Settings).Values.CopyFrom(Settings.Values);

			// Overrides are copied after the loaded values into both Settings and the engine's
			// copy, so the engine ends up with the loaded settings plus the overrides.
			Settings.Values.CopyFrom(overrideDictionary);
			((ralroRex.Forms.solvodexCoreF.SettingsBase)Control.Settings).Values.CopyFrom(overrideDictionary);

			// The final stamp restarts the expiry clock for the next Settings_Load.
			SettingsCacheLastClearTime = modLibrary.DateTimeToUnixTime(DateTime.Now.ToUniversalTime());
		}

		/// <summary>
		/// Moves a non-cloud client onto cloud settings. With a session it tries the cloud
		/// provider, then the legacy import through LoadOldSettingsIntoCloud. If Settings is still
		/// empty it falls back to the legacy provider's local file and, when that is empty too,
		/// resets the ids and asks for a login.
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		private void MigrateToCloudSettings(string SettingsCacheDirectory)
		{
			// Clients already on the cloud business id need no migration, and MigratingOldSettings
			// is left unset.
			if (GatewayClient.Business_Id == cBusinessID_Cloud)
			{
				return;
			}

			MigratingOldSettings = true;
			GatewayClient.Send.set_Data(new Dictionary<string, object>() { { "Reseller", "PELTARO" } });
			GatewayClient.Send.set_Data(new Dictionary<string, object>() { { "DevType", "Mobility USA XRW" } });

			var settingsLoadedRemotely = false;
			// Without a session id nothing is fetched remotely, and only the local legacy file
			// below is tried.
			if (GatewayClient.Session_Id is not null && GatewayClient.Session_Id.Length > 0)
			{
				// Load from cloud, fall back to legacy settings if failure
				try
				{
					var cloudSettings = ((_PaymentEngine)Control)
						.CloudSettingsProvider().GetSettings(GatewayClient);
					etServer(); // Reset connection after sending request for cloud settings.
					// Only a non-empty result is saved, as JSON, and replaces both Settings and
					// the engine's values; an empty result falls through to the legacy import.
					if (cloudSettings != null && cloudSettings.Count > 0)
					{
						((_PaymentEngine)Control).CloudSettingsProvider().SaveToCache(
							SettingsCacheDirectory,
							GatewayClient,
							cloudSettings.ToJson()
						);
						SettingsCacheLastClearTime = modLibrary.DateTimeToUnixTime(DateTime.Now.ToUniversalTime());
						Settings = ((_PaymentEngine)Control).CloudSettingsProvider().LoadFromDictionary(cloudSettings);

						((ralroRex.Forms.solvodexCoreF.SettingsBase)Control.Settings).Values.ClearData();
						((ralroRex.Forms.solvodexCoreF.SettingsBase)Control.Settings).Values.CopyFrom(Settings.Values);

						settingsLoadedRemotely = true;
					}
				}
				catch (Exception e)
				{
					// Any failure is printed to the debug output and treated as not loaded, so the
					// legacy import runs next.
					Debug.Print("Error loading cloud settings: " + e.ToString());
					settingsLoadedRemotely = false;
				}

				// Negative check for success to emphasis the this branch is ran on migrating settings to cloud which
				// in turn loads settings from cloud server
				if (settingsLoadedRemotely == false)
				{
					// Load settings from old payment engine BEGIN

					((_PaymentEngine)Control).SaveErrorLog(
						"ERROR_SERVER_LOGIN_PW",
						null,
						null,
						null,
						null,
						null,
						null,
						null,
						null,
						"MigrateToCloudSettings: Client still using old Login.  Attempting to load settings from Rasa."
					);
					settingsLoadedRemotely = LoadOldSettingsIntoCloud(SettingsCacheDirectory);
				}
				else
				{
					// Load settings from cloud server END
					ForceResaveCloudSettings = true;
				}
			}

			// Load settings from old payment engine END

			// Fall back to old settings from Rasa
			if (Settings.Values.Count == 0)
			{
				// With a session, the legacy import is attempted here if none has succeeded so
				// far.
				if (settingsLoadedRemotely == false && GatewayClient.Session_Id is not null
												   && GatewayClient.Session_Id.Length > 0)
				{
					settingsLoadedRemotely = LoadOldSettingsIntoCloud(SettingsCacheDirectory);
				}

				List<solvodexDictionary> oldSettings;
				if (settingsLoadedRemotely == false)
				{
					try
					{
						// Load from Cache
						GatewayClient.Business_Id = string.IsNullOrEmpty(Settings.Value("Gateway_BusinessID")) ? GatewayClient.Business_Id : Settings.Value("Gateway_BusinessID");
						// Like Business_Id above, Device_Id keeps its current value when Settings
						// has no Device_ID.
						GatewayClient.Device_Id = string.IsNullOrEmpty(Settings.Value("Device_ID")) ? GatewayClient.Device_Id : Settings.Value("Device_ID");

						// The legacy file sits in the cache directory under the gateway's prefix
						// and settings file name, and it is read for the Gateway_UserName held in
						// Settings.
						var legacySettingsFilepath = GatewayClient.Cons.FileNamePrefix
												   + GatewayClient.Cons.Settings_FileName;
						var providedSettingsFilepath = SettingsCacheDirectory + legacySettingsFilepath;
						oldSettings = ((_PaymentEngine)Control).LegacySettingsProvider().LoadFromCache(
							providedSettingsFilepath,
							Settings.Value("Gateway_UserName")
						);
						Settings = ((_PaymentEngine)Control).LegacySettingsProvider().LoadFromDictionary(oldSettings);
						((ralroRex.Forms.solvodexCoreF.SettingsBase)Control.Settings).Values.CopyFrom(
							((_PaymentEngine)Control).LegacySettingsProvider().LoadFromDictionary(
								oldSettings
							)
						);

						// When no legacy settings exist, the ids reset to "1" and a login is
						// required. A declined login throws out of the migration; the catch below
						// only logs other failures.
						if (oldSettings.Count == 0)
						{
							cMultipleSettings?.Clear();
							GatewayClient.Business_Id = "1";
							GatewayClient.Device_Id = "1";

							if(!((_PaymentEngine)Control).Settings.ShowLoginForm())
							{
								throw new Exception("Missing Credentials.");
							};
						}
					}
					catch (Exception e) when (e.Message != "Missing Credentials.")
					{
						Debug.Print("Error migrating settings: " + e.ToString());
					}
				}
			}

			// Cleared on normal completion; the declined-login exception leaves the method before
			// this line.
			MigratingOldSettings = false;
		}

		/// <summary>
		/// Wraps each entry's text in tags named after its key, hands the list to
		/// LegacyDataConverter as a ClientSettingsCache record, and saves the converted result as
		/// JSON through the cloud provider. The parameter named Settings hides the Settings
		/// property inside this method.
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		private void Settings_SaveToCache(string SettingsCacheDirectory,
			Dictionary<string, solvodexDictionary> Settings)
		{
			etServer(); // Reset connection after sending request for rasa settings, or else HTTP 400 will throw
			// Data holds one tagged string per settings entry, in the dictionary's enumeration
			// order.
			var data = new Dictionary<string, object>() { { "Name", "ClientSettingsCache" }, { "Data", new List<string>() } };

			foreach (var settingKvp in Settings)
			{
				var writer = new StringWriter();

				// The key "Main" gives "<Main>", the entry text, then "</Main>" followed by an
				// extra Environment.NewLine, so entries are separated by a blank line.
				writer.WriteLine("<" + settingKvp.Key + ">");
				writer.WriteLine(settingKvp.Value.ToString());
				writer.WriteLine("</" + settingKvp.Key + ">" + Environment.NewLine);

				((List<string>)data["Data"]).Add(writer.ToString());
			}

			var converter = new ralroRex.Data.Legacy.LegacyDataConverter();
			var cloudSettings = converter.ConvertLegacyData(data);

			// An empty conversion writes nothing and only prints a debug message.
			if (cloudSettings.Count > 0)
			{
				((_PaymentEngine)Control)
					.CloudSettingsProvider().SaveToCache(
						SettingsCacheDirectory,
						GatewayClient,
						cloudSettings.ToJson()
					);
			}
			else
			{
				Debug.Print("Settings_SaveToCache() - Unable to save settings");
			}
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		public void ShowFsaEligibility()
		{
		}
	}
}
