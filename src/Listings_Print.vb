''' <summary>
''' Holds film listings in a shape XmlSerializer can write: a PrintableListings root holds films,
''' each film holds dates, and each date holds show times. Callers build the tree with the Add
''' methods, each of which grows its array by one and returns the new item's index. A caller can
''' then run SortDates on a film to reorder its dates before serializing.
''' </summary>
<System.Xml.Serialization.XmlRoot(Namespace:="", IsNullable:=False)> _
Public Class PrintableListings
    <System.Xml.Serialization.XmlArrayItemAttribute("film", IsNullable:=False)> _
    Public Films() As printFilm
    Public Function AddFilms(ByVal Film As printFilm) As Integer
        Dim lngCount As Integer
        If Films Is Nothing Then
            lngCount = 0
        Else
            lngCount = Films.GetLength(0)
        End If
        ' ReDim Preserve copies the array into one that is one slot longer. With two films,
        ' lngCount is 2, the upper bound becomes 2, and the film is stored and returned at index
        ' 2.
        ReDim Preserve Films(lngCount)
        Films(lngCount) = Film
        Return lngCount
    End Function
End Class

Public Class printFilm
    Public Name As String
    Public Rating As String
    <System.Xml.Serialization.XmlArrayItemAttribute("film", IsNullable:=False)> _
    Public Dates() As printDate
    Public Function ActiveDateCount() As Integer
        Dim lng As Integer
        Dim count As Integer = 0
        ' Dates must not be Nothing here, because GetUpperBound is called on it directly. Entries
        ' with Deleted set are left out of the count.
        For lng = 0 To Dates.GetUpperBound(0)
            If Not Dates(lng).Deleted Then count = count + 1
        Next lng
        Return count
    End Function
    Public Function AddDates(ByVal pDate As printDate) As Integer
        Dim lngCount As Integer
        If Dates Is Nothing Then
            lngCount = 0
        Else
            lngCount = Dates.GetLength(0)
        End If
        ReDim Preserve Dates(lngCount)
        Dates(lngCount) = pDate
        Return lngCount
    End Function

    Private Delegate Function Compare(ByVal v1 As printDate, ByVal v2 As printDate) As Boolean

    Private Shared Function CompareDates(ByVal Date1 As printDate, ByVal Date2 As printDate) As Boolean
        ' Dates are ordered by plain string comparison, so "12" ranks below "9". A pDate equal to
        ' "00000000" counts as smaller than every other value, so such entries end up at the
        ' front.
        If Date1.pDate = "00000000" Then Return False
        If Date2.pDate = "00000000" Then Return True
        Return (Date1.pDate > Date2.pDate)
    End Function
    Private Shared Sub DoSort(ByVal theData As Object(), ByVal GreaterThan As Compare)
        Dim i, j As Integer
        Dim iTemp As Object
        Dim strError As String
        Try
            For j = 0 To UBound(theData)
                For i = j + 1 To UBound(theData)
                    ' Any later element that compares smaller than position j is swapped into j,
                    ' so after pass j the smallest remaining entry sits at j. Because the array is
                    ' passed by reference, Me.Dates is reordered in place.
                    If GreaterThan(CType(theData(j), printDate), CType(theData(i), printDate)) Then
                        iTemp = theData(j)
                        theData(j) = theData(i)
                        theData(i) = iTemp
                    End If
                Next i
            Next j
        Catch ex As Exception
            strError = ""
        End Try
    End Sub

    Public Sub SortDates()
        DoSort(Me.Dates, AddressOf CompareDates)
    End Sub
End Class


Public Class printDate
    Public pDate As String
    Public ShowTimesToDisplay As String
    Public Deleted As Boolean
    Public ShowTimes() As printShowTime
    Public Function AddShowTime(ByVal ShowTime As printShowTime) As Integer
        Dim lngCount As Integer
        If ShowTimes Is Nothing Then
            lngCount = 0
        Else
            lngCount = ShowTimes.GetLength(0)
        End If
        ReDim Preserve ShowTimes(lngCount)
        ShowTimes(lngCount) = ShowTime
        Return lngCount
    End Function

End Class

Public Class printShowTime

    Public ShowTime As Date

End Class
