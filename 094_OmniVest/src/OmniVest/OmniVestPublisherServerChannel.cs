/*
 * Typed WCF duplex client for IOmniVestPublisherServer. Every constructor takes the
 * InstanceContext that receives server callbacks and passes it to DuplexClientBase, along with an
 * optional endpoint configuration name, address or binding. Calls to the server go through Server,
 * which exposes the base class's Channel proxy.
 */
using System.ServiceModel;

namespace OmniVest
{
   class OmniVestPublisherServerChannel : DuplexClientBase<IOmniVestPublisherServer>
   {
      internal OmniVestPublisherServerChannel(InstanceContext callbackInstance) :
         base(callbackInstance)
      {
      }

      internal OmniVestPublisherServerChannel(InstanceContext callbackInstance, string endpointConfigurationName) :
         base(callbackInstance, endpointConfigurationName)
      {
      }

      internal OmniVestPublisherServerChannel(InstanceContext callbackInstance, string endpointConfigurationName, string address) :
         base(callbackInstance, endpointConfigurationName, address)
      {
      }

      internal OmniVestPublisherServerChannel(InstanceContext callbackInstance, string endpointConfigurationName, System.ServiceModel.EndpointAddress remoteAddress) :
         base(callbackInstance, endpointConfigurationName, remoteAddress)
      {
      }

      internal OmniVestPublisherServerChannel(InstanceContext callbackInstance, System.ServiceModel.Channels.Binding binding, System.ServiceModel.EndpointAddress remoteAddress) :
         base(callbackInstance, binding, remoteAddress)
      {
      }

      /// <summary>
      /// Calls made on this proxy go to the endpoint chosen at construction, and callbacks arrive
      /// on the InstanceContext passed in.
      /// </summary>
      internal IOmniVestPublisherServer Server
      {
         get
         {
            return base.Channel;
         }
      }
   }
}
