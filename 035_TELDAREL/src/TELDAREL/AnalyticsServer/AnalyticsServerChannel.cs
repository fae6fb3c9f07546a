/*
 * Wraps a WCF duplex client for the IAnalyticsServer contract: each constructor hands a callback
 * InstanceContext, plus an optional endpoint configuration name, address or binding, to
 * DuplexClientBase, and Server exposes the typed channel for calls.
 */
using System.ServiceModel;

namespace TELDAREL.AnalyticsServer
{
    class AnalyticsServerChannel : DuplexClientBase<IAnalyticsServer>
    {
        internal AnalyticsServerChannel(  InstanceContext callbackInstance)
            : base(callbackInstance)
        {
        }
        internal AnalyticsServerChannel(  InstanceContext callbackInstance, string endpointConfigurationName)
            : base(callbackInstance, endpointConfigurationName)
        {
        }
        internal AnalyticsServerChannel(  InstanceContext callbackInstance, string endpointConfigurationName, string address)
            : base(callbackInstance, endpointConfigurationName, address)
        {
        }
        internal AnalyticsServerChannel(  InstanceContext callbackInstance, string endpointConfigurationName, EndpointAddress remoteAddress)
            : base(callbackInstance, endpointConfigurationName, remoteAddress)
        {
        }
        /// <summary>
        /// This overload sets up the endpoint in code rather than reading it from configuration.
        /// </summary>
        internal AnalyticsServerChannel(  InstanceContext callbackInstance, System.ServiceModel.Channels.Binding binding, EndpointAddress remoteAddress)
            : base(callbackInstance, binding, remoteAddress)
        {
        }
        internal IAnalyticsServer Server
        {
            get
            {
                // Calls on this proxy go to the remote service, and messages it sends back reach
                // the callback object in the constructor's InstanceContext.
                return this.Channel;
            }
        }
    }
}
