/*
 * Holds the protocol version the client reports at analytics login.
 */
using System;

namespace TELDAREL.Services
{
  public static class ProtocolInfo
  {
    public static Version AnalyticsVersion1 = new Version(2013, 1, 1);

    public static Version AnalyticsCurrentVersion = AnalyticsVersion1;
  }
}
