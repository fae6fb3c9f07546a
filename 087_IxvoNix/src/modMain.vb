''' <summary>
''' Holds two Public module-level fields, each Nothing until some code assigns it.
''' </summary>
Module modMain
    Public goConverted As ZenveLor.IVTMDIMain
    Public goRemoteChannel As System.Runtime.Remoting.Channels.Http.HttpServerChannel
End Module
