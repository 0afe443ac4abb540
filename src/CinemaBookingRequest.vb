''' <summary>
''' Carries one seat's area and zero-based row and column, plus the identifiers for a booking
''' lookup, as plain data.
''' </summary>
Public Class SeatData

    Public Property AreaCategoryCode As String

    Public Property AreaNumber As Integer

    Public Property RowIndex As Integer

    Public Property ColumnIndex As Integer

    Public Function ToExSeatString() As String
        ' Converts to one-based positions, so area category X, area 1, RowIndex 0, ColumnIndex 4
        ' gives "|X|1|1|5".
        Return String.Format("|{0}|{1}|{2}|{3}",
                             AreaCategoryCode, AreaNumber, RowIndex + 1, ColumnIndex + 1)
    End Function

End Class

Public Class CinemaBookingRequest
    Public Property BookingNumber As String
    Public Property ClientId As String
    Public Property AppId As String
    Public Property CinemaId As String
    Public Property CheckVoucherStatus As Boolean
End Class
