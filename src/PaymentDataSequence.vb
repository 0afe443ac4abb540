''' <summary>
''' Pairs an index position with a sequence number and orders instances by sequence number alone, so
''' sorting a list yields index positions in sequence order. Equal sequence numbers compare as 0,
''' and comparing against Nothing throws.
''' </summary>
Public Class PaymentDataSequence
    Implements IComparable(Of PaymentDataSequence)

    Private intIndexPosition As Integer
    Private intSequenceNumber As Integer

    Public Property IndexPosition As Integer
        Get
            Return intIndexPosition
        End Get
        Set(ByVal value As Integer)
            intIndexPosition = value
        End Set
    End Property

    Public Property SequenceNumber As Integer
        Get
            Return intSequenceNumber
        End Get
        Set(ByVal value As Integer)
            intSequenceNumber = value
        End Set
    End Property

    Public Function CompareTo(ByVal other As PaymentDataSequence) As Integer Implements System.IComparable(Of PaymentDataSequence).CompareTo
        Return Me.intSequenceNumber.CompareTo(other.intSequenceNumber)
    End Function

End Class
