' Declares a WCF service contract whose single client-callable operation takes no arguments and
' returns nothing.
Imports System.ServiceModel

<ServiceContract()>
Public Interface ISelectItems

    ''' <summary>
    ''' Without IsOneWay set, clients still wait for a reply.
    ''' </summary>
    <OperationContract()>
    Sub SelectItems()
End Interface
