using System;
using System.Runtime.Serialization;

namespace StrategyRunner
{
	#region Declarations

    /// <summary>
    /// A <see cref="TradeViewTraderAlertSettings"/> holds the user settings for one of the customer's eliteTrader strategy's alert.
    /// </summary>
	[DataContract]
	public class TradeViewTraderAlertSettings
	{
		#region Declarations

		/// <summary>
		/// A numeric identifier for the customers eliteTrader strategy.
		/// </summary>
		[DataMember]
		public int TraderCustNum;

		/// <summary>
		/// A boolean value indicating whether user receives alert from the traders eliteTrader strategy.
		/// </summary>
		[DataMember]
		public bool EnableAlert;

		/// <summary>
		/// A boolean value indicating whether display winstar popup window should be displayed for the trader's eliteTrader strategy.
		/// </summary>
		[DataMember]
		public bool DisplayMessage;

		/// <summary>
		/// A boolean value indicating whether WAV file should be played for the trader's eliteTrader strategy.
		/// </summary>
		[DataMember]
		public bool PlaySound;

		/// <summary>
		/// The WAV file path to be played for the trader's eliteTrader strategy.
		/// </summary>
		[DataMember]
		public string SoundFile;

		/// <summary>
		/// The number of seconds to wait to auto-close displayed alert.
		/// </summary>
		[DataMember]
		public short AutoCloseSeconds;

		/// <summary>
		/// The date alert was last acknowledged for the trader's EliteTrader strategy.
		/// </summary>
		[DataMember]
		public DateTime LastAlertAcknowledged;

		/// <summary>
		/// The XML stirng representation of this <see cref="TradeViewTraderAlertSettings"/> object.
		/// </summary>
		[DataMember]
		public string DataXML;

		#endregion

		#region Constructors

		/// <summary>
		/// Initializes a <see cref="TradeViewTraderAlertSettings"/>.
		/// </summary>
		/// <param name="traderCustNum">An integer custNum of the customer's eliteTrader strategy.</param>
		/// <param name="displayMessage">A boolean value indicating whether display winstar popup window should be displayed for the trader's eliteTrader strategy.</param>
		/// <param name="playSound">A boolean value indicating whether WAV file should be played for the trader's eliteTrader strategy.</param>
		/// <param name="soundFile">The WAV file path to be played for the trader's eliteTrader strategy.</param>
		/// <param name="autoCloseSeconds">The number of seconds to wait to auto-close displayed alert.</param>
		/// <param name="lastAlertAcknowledged">The date alert was last acknowledged for the trader's EliteTrader strategy.</param>
		public TradeViewTraderAlertSettings(int traderCustNum, bool displayMessage, bool playSound, string soundFile, short autoCloseSeconds, DateTime lastAlertAcknowledged)
		{
			// EnableAlert is not a constructor parameter, so it keeps its default of false and
			// must be set separately after construction to turn alerts on.
			TraderCustNum = traderCustNum;
			DisplayMessage = displayMessage;
			PlaySound = playSound;
			// SoundFile is stored as given, with no check that the path exists or that PlaySound
			// is true; a null or empty path passes through unchanged.
			SoundFile = soundFile;
			// DataXML is never filled here; it stays null unless set by the caller.
			LastAlertAcknowledged = lastAlertAcknowledged;
			// AutoCloseSeconds is a short, so values above 32767 cannot be carried, and zero or
			// negative values are stored without validation.
			AutoCloseSeconds = autoCloseSeconds;
		}

		#endregion
	}
    #endregion
}
