/*
 * Wraps the WCF duplex client for the IOmniVestServer contract. Each constructor passes a callback
 * InstanceContext, which receives the server's calls back to the client, to DuplexClientBase,
 * along with an optional endpoint configuration, address or binding. Server then exposes the typed
 * channel that calls are made through.
 */
using System;
using System.ServiceModel;

namespace OmniVest
{
    internal class OmniVestServerChannel : DuplexClientBase<IOmniVestServer>
    {
        #region Constructors

        internal OmniVestServerChannel(InstanceContext callbackInstance) :
            base(callbackInstance)
        { }

        internal OmniVestServerChannel(InstanceContext callbackInstance, string endpointConfigurationName)
            : base(callbackInstance, endpointConfigurationName)
        { }

        /// <summary>
        /// Applies the one timeout value to opening, receiving and sending on this endpoint's
        /// binding, after the base constructor has resolved that binding from the named
        /// configuration and address.
        /// </summary>
        internal OmniVestServerChannel(InstanceContext callbackInstance, string endpointConfigurationName, string address, TimeSpan timeout) : base(callbackInstance, endpointConfigurationName, address)
        {
            this.Endpoint.Binding.OpenTimeout = timeout;
            this.Endpoint.Binding.ReceiveTimeout = timeout;
            this.Endpoint.Binding.SendTimeout = timeout;
        }

        internal OmniVestServerChannel(InstanceContext callbackInstance, string endpointConfigurationName, EndpointAddress remoteAddress) :
            base(callbackInstance, endpointConfigurationName, remoteAddress)
        { }

        internal OmniVestServerChannel(InstanceContext callbackInstance, System.ServiceModel.Channels.Binding binding, EndpointAddress remoteAddress) :
            base(callbackInstance, binding, remoteAddress)
        { }

        #endregion

        internal IOmniVestServer Server
        {
            get
            {
                return this.Channel;
            }
        }
    }
}
