' Order is 0, Prices is 1 and the combined All is 2.
Imports System.Runtime.InteropServices

<Guid("3B1E80B9-86A7-408E-97B9-12AB4ED92E91")> _
Public Enum enuBrokerService
    enuBrokerServiceOrder
    enuBrokerServicePrices
    enuBrokerServiceAll     ' Used when setting
End Enum
