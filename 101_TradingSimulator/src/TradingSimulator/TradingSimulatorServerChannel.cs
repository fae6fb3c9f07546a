using System.ServiceModel;

namespace TradingSimulator
{
  /// <summary>
  /// The duplex client of the trading simulator service: calls go out through Server, and the
  /// callback instance of the InstanceContext receives the service's calls on the same channel.
  /// </summary>
  internal class TradingSimulatorServerChannel : DuplexClientBase<ITradingSimulatorService>
  {
    internal TradingSimulatorServerChannel(InstanceContext callbackInstance, System.ServiceModel.Channels.Binding binding, EndpointAddress remoteAddress)
      : base(callbackInstance, binding, remoteAddress)
    {
    }

    internal ITradingSimulatorService Server
    {
      get { return Channel; }
    }
  }
}
