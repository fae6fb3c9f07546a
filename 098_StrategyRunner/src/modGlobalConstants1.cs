using System;

public static class modGlobalConstants1
{
	public static String COMPANY_NAME = "Dalriza Systems, Inc.";
	public static String COMPANY_NAME_SHORT = "Dalriza";
	public static String PRODUCT_NAME = "OVAPI";
	public static String PRODUCT_NAME_FULL = "StrategyRunnerAPI";
	public static String COPYWRITE_DATE = "2010";
	public static String COPYWRITE = "Copyright(c) " + COPYWRITE_DATE + " " + COMPANY_NAME;
	public static String PRODUCT_MAJOR = "1";
	public static String PRODUCT_VERSION_MAIN = PRODUCT_MAJOR;
	public static String PRODUCT_VERSION_RELEASE = "1";	// Month releases
	public static String PRODUCT_VERSION_BUILD = "1";
	/// <summary>
	/// Static initializers run in textual order, so every field used here must be declared above
	/// it.
	/// </summary>
	public static String PRODUCT_VERSION_FULL = PRODUCT_VERSION_MAIN + "." + PRODUCT_VERSION_RELEASE + "." + PRODUCT_VERSION_BUILD + ".0";
}
