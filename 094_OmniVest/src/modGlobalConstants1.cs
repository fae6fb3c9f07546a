/*
 * Holds product naming and version strings as public static fields, some built from others when
 * the class initializes.
 */
using System;

public static class modGlobalConstants1
{
    public static String COMPANY_NAME = "Fabrikam Software LLC";
    public static String COMPANY_NAME_SHORT = "Fabrikam";
    public static String PRODUCT_NAME = "OVAPI";
    public static String PRODUCT_NAME_FULL = "OmniVestAPI";
    public static String COPYWRITE_DATE = "2010";
    public static String COPYWRITE = "Copyright(c) " + COPYWRITE_DATE + " " + COMPANY_NAME;
    public static String PRODUCT_MAJOR = "1";
    public static String PRODUCT_VERSION_MAIN = PRODUCT_MAJOR;
    public static String PRODUCT_VERSION_RELEASE = "1";
    public static String PRODUCT_VERSION_BUILD = "1";
    public static String PRODUCT_VERSION_FULL = PRODUCT_VERSION_MAIN + "." + PRODUCT_VERSION_RELEASE + "." + PRODUCT_VERSION_BUILD + ".0";
}
