static class modGlobalConstants1
{
	public const string COMPANY_NAME = "Sample Software Corp.";
	public const string COMPANY_NAME_SHORT = "Sample";
	public const string PRODUCT_NAME = "TSAPI";
	public const string PRODUCT_NAME_FULL = "TradingSimulatorAPI";
	public const string COPYWRITE_DATE = "2014";
	public const string COPYWRITE = "Copyright(c) 2014" + " " + "Sample " + "Software Corp.";
	public const string PRODUCT_MAJOR = "1";
	public const string PRODUCT_VERSION_MAIN = "1";
	public const string PRODUCT_VERSION_RELEASE = "1";
	public const string PRODUCT_VERSION_BUILD = "1";
	/// <summary>
	/// This is a separate literal, not built from the four version parts above, so editing those
	/// parts leaves it unchanged.
	/// </summary>
	public const string PRODUCT_VERSION_FULL = "1.1.1.0";
}
