' Wraps a WCF duplex client for the ISWLiveEliteBroker contract: each constructor passes a
' callback InstanceContext, plus optional endpoint configuration, address or binding, straight to
' DuplexClientBase, and Server exposes the resulting channel.
Imports System.ServiceModel

Class CSWLiveEliteBrokerChannel
    Inherits DuplexClientBase(Of SWLiveBase.ISWLiveEliteBroker)
    ''' <summary>
    ''' The callback instance receives the messages the broker sends back over the duplex channel.
    ''' </summary>
    Friend Sub New(ByVal callbackInstance As InstanceContext)
        MyBase.New(callbackInstance)
    End Sub

    Friend Sub New(ByVal callbackInstance As InstanceContext, ByVal endpointConfigurationName As String)
        MyBase.New(callbackInstance, endpointConfigurationName)
    End Sub

    ''' <summary>
    ''' The address string takes the place of the address in the named endpoint configuration.
    ''' </summary>
    Friend Sub New(ByVal callbackInstance As InstanceContext, ByVal endpointConfigurationName As String, ByVal address As String)
        MyBase.New(callbackInstance, endpointConfigurationName, address)
    End Sub

    Friend Sub New(ByVal callbackInstance As InstanceContext, ByVal endpointConfigurationName As String, ByVal remoteAddress As EndpointAddress)
        MyBase.New(callbackInstance, endpointConfigurationName, remoteAddress)
    End Sub

    Friend Sub New(ByVal callbackInstance As InstanceContext, ByVal binding As Channels.Binding, ByVal remoteAddress As EndpointAddress)
        MyBase.New(callbackInstance, binding, remoteAddress)
    End Sub

    Friend ReadOnly Property Server() As SWLiveBase.ISWLiveEliteBroker
        Get
            ' Returns the base class's typed channel, so calls made through Server go to the
            ' remote broker.
            Return Me.Channel
        End Get
    End Property
End Class
