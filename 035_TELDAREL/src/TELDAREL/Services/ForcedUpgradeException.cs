using System;

namespace TELDAREL.Services
{
  /// <summary>
  /// The server has required a different version of the client. 
  /// </summary>
  public class ForcedUpgradeException : ApplicationException
  {
    /// <summary>
    /// The message is passed through unchanged and becomes the exception's Message text.
    /// </summary>
    public ForcedUpgradeException(string message)
      : base(message)
    {
    }
  }
}
