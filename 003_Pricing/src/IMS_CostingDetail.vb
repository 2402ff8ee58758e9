' Declares an empty class in the Pricing namespace with no members.
Namespace Pricing
Public Class IMS_CostingDetail


End Class
End Namespace
