using System.Configuration;

namespace VTETFTrader110.My;

/// <summary>
/// The settings class that MySettingsProperty hands out as My.Settings. The part stores no
/// setting of its own.
/// </summary>
internal sealed class MySettings : ApplicationSettingsBase
{
    private static readonly MySettings defaultInstance = (MySettings)Synchronized(new MySettings());

    public static MySettings Default => defaultInstance;
}
