/*
 * Defines an application exception that carries only a message string.
 */
using System;

namespace TELDAREL
{
  public class ForcedUpgradeException : System.ApplicationException
  {
    public ForcedUpgradeException(string message) : base(message) {}
  }
}
