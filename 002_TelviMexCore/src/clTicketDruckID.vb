''' <summary>
''' Holds two process-wide Shared integers starting at zero; because they are Shared, serialization
''' does not include them.
''' </summary>
<Serializable>
Public Class clTicketDruckID
    Public Shared TicketDruckID As Integer = 0
    Public Shared TicketsDruckID As Integer = 0

End Class
