using System;

namespace TELDAREL
{
    /// <summary>
    /// This exception defines the failure when a connection fails due to a required version of the product.
    /// </summary>
    public class ForcedUpgradeException : ApplicationException
    {
        /// <summary>
        /// Carries the server's message to the caller unchanged.
        /// </summary>
        public ForcedUpgradeException(String message)
            : base(message)
        {
        }
    }
}
