/*
 * Client proxy for the duplex IStrategyRunnerServer contract. Each constructor passes the callback
 * InstanceContext and any endpoint configuration name, address or binding straight to
 * DuplexClientBase. Calls to the server go through the proxy's channel, and callbacks from the
 * server reach the object held in the InstanceContext.
 */
#region using directives

using System.ServiceModel;

#endregion

namespace StrategyRunner
{
	internal class StrategyRunnerServerChannel : DuplexClientBase<IStrategyRunnerServer>
	{
		internal StrategyRunnerServerChannel(InstanceContext callbackInstance) : base(callbackInstance)
		{
		}

		internal StrategyRunnerServerChannel(InstanceContext callbackInstance, string endpointConfigurationName) : base(callbackInstance, endpointConfigurationName)
		{
		}

		internal StrategyRunnerServerChannel(InstanceContext callbackInstance, string endpointConfigurationName, string address) : base(callbackInstance, endpointConfigurationName, address)
		{
		}

		internal StrategyRunnerServerChannel(InstanceContext callbackInstance, string endpointConfigurationName, EndpointAddress remoteAddress) : base(callbackInstance, endpointConfigurationName, remoteAddress)
		{
		}

		internal StrategyRunnerServerChannel(InstanceContext callbackInstance, System.ServiceModel.Channels.Binding binding, EndpointAddress remoteAddress) : base(callbackInstance, binding, remoteAddress)
		{
		}

		/// <summary>
		/// Exposes the contract channel so callers can invoke server operations directly.
		/// </summary>
		internal IStrategyRunnerServer Server
		{
			get
			{
				return Channel;
			}
		}
	}
}
