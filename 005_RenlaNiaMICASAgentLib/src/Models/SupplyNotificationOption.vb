' Supply notification settings: a delivery option, where None is 0, plus a manual-order switch and
' its email.
Namespace Models
Public Class SupplyNotificationOption
    Public Enum DeliveryOptions
        None
        PerDealer
        PerCustomer
    End Enum

    Public Property DeliveryOption As DeliveryOptions
    Public Property ManualOrderEnabled As Boolean
    Public Property ManualOrderEmail As String
End Class
End Namespace
