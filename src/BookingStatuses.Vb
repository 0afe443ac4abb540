Public Module BookingStatuses

    ''' <summary>
    ''' Let say the value for NotCancelled is 0
    ''' </summary>
    Public Const NotCancelled As Integer = 0

    ''' <summary>
    ''' Let say that the value for Cancelled is 1
    ''' </summary>
    Public Const Cancelled As Integer = 1


    ''' <summary>
    ''' Let say that the value for Undetermined is 2
    ''' Note: This is intended for items that has both collected, non-cancelled, and cancelled status
    ''' </summary>
    Public Const Undetermined As Integer = 2

End Module

Public Module BookingCollectionStatuses

    ''' <summary>
    ''' Let say the value for NotCollected is 0
    ''' </summary>
    Public Const NotCollected As Integer = 0

    ''' <summary>
    ''' Let say that the value for Collected is 1
    ''' </summary>
    Public Const Collected As Integer = 1

    ''' <summary>
    ''' Let say that the value for Undetermined is 2
    ''' Note: This is intended for items that has both collected, non-collected, and cancelled status
    ''' </summary>
    Public Const Undetermined As Integer = 2

End Module

Public Module BookingRefundStatuses

    ''' <summary>
    ''' Let say the value for NotRefunded is 0
    ''' </summary>
    Public Const NotRefunded As Integer = 0

    ''' <summary>
    ''' Let say that the value for Refunded is 1
    ''' </summary>
    Public Const Refunded As Integer = 1

    ''' <summary>
    ''' Let say that the value for Undetermined is 2
    ''' Note: This is intended for items that has both collected, non-collected, and cancelled status
    ''' </summary>
    Public Const Undetermined As Integer = 2

End Module
