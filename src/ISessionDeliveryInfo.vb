' Plain holders for one item's delivery details: its seats, as row and seat number, plus comments
' and a delivery window.
Imports System.Collections.Generic

Public Class ItemDeliveryInfo
	''' <summary>
	''' An auto-property with no initialiser, so Seats is Nothing until a caller assigns a list.
	''' </summary>
	Public Property Seats As List(Of DeliverySeat)
	Public Property SessionId As String
	Public Property ItemComment As String
	Public Property OrderComment As String
	Public Property DeliveryWindowDescription As String
	Public Property DeliveryWindowValue As String
End Class

Public Class DeliverySeat
	Public Property RowId As String
	Public Property SeatNumber As Integer
End Class
