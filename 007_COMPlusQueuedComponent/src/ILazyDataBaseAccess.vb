' A COM+ queuable interface whose one call reports a shipped order.
Imports System.EnterpriseServices

<InterfaceQueuingAttribute()>Public Interface ILazyDataBaseAccess

    Sub OrderShipped(ByVal orderID As Integer)

End Interface
