' Fetches ticket print streams for an order's concession items from the cinema's sales server and
' records each one against the order in print history. SaveConcessionPrintStreams is the entry
' point. It calls GetConcessionItemPrintStreams, which gets a client through VssClientFactory,
' reads the item code and document type out of each stream and groups the streams by item code.
' The caller then gives those streams to concession lines of the same item, one per unit of
' quantity, and writes each one through SaveInventoryPrintStream.
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports Calrevel.EL

Namespace Vss
Public Class ConcessionPrinting

    Private Const Classname = "ConcessionPrinting"

    ''' <summary>
    ''' Returns -1 when the order has no concessions, 0 when the sales server returned no streams,
    ''' and otherwise the number of streams written. A failed GETTICKETPRINTDATA call surfaces as an
    ''' exception, not as a return code.
    ''' </summary>
    Friend Shared Function SaveConcessionPrintStreams(ByVal order As Order, ByVal printTemplateName As String, ByVal dataService As DataServices, ByVal appId As String) As Integer
        If order.Concessions.Count <= 0 Then Return -1
        Dim concessions As List(Of Concession) = order.Concessions.Cast(Of Concession)().ToList()

        Dim printStreamsByConcession = GetConcessionItemPrintStreams(printTemplateName, dataService, order)
        If printStreamsByConcession Is Nothing Then Return 0

        Dim totalStreamsSaved = 0
        For Each pair In printStreamsByConcession
            Dim currentPair = pair
            ' A stream group whose item code matches no concession line is skipped.
            Dim concessionPairs = concessions.Where(Function(c) c.Item_strItemId = currentPair.Key)
            ' One enumerator is shared by every line of the same item, so streams are used in
            ' order across lines. For example, with lines of item A for quantities 2 and 1 and two
            ' streams for A, the first line takes both streams, the second finds the enumerator
            ' exhausted, and the total is 2.
            Dim streamsForItem = currentPair.Value.GetEnumerator()
            For Each item As Concession In concessionPairs
                For i = 1 To item.OrderI_intQty
                    If Not streamsForItem.MoveNext() Then Exit For
                    totalStreamsSaved += 1
                    SaveInventoryPrintStream(order, dataService, appId, item.ItemSequence, streamsForItem.Current.Data, streamsForItem.Current.PrintDocumentType,
                                             currentPair.Key)
                Next
            Next
        Next
        Return totalStreamsSaved
    End Function

    ''' <summary>
    ''' Failures are not thrown here. A -1 from ExecuteCmd is logged through Utility.ErrorMgr, and
    ''' SaveConcessionPrintStreams carries on and still counts the stream.
    ''' </summary>
    Private Shared Sub SaveInventoryPrintStream(ByVal order As Order, ByVal dataService As DataServices, ByVal appId As String, ByVal sequenceNumber As Integer, ByVal printStream As String, ByVal docType As String, ByVal itemId As String)
        Dim retval As Integer
        Dim sqlCmd As New SqlCommand
        Dim strMsg = ""

        sqlCmd.CommandType = CommandType.StoredProcedure
        sqlCmd.CommandText = "spSaveOrderInventoryPrintHistory"
        With sqlCmd.Parameters
            .Add("@OrderIH_intItemSequence", SqlDbType.Int)
            .Item("@OrderIH_intItemSequence").Value = sequenceNumber
            .Add("@Item_strItemId", SqlDbType.NVarChar)
            .Item("@Item_strItemId").Value = itemId
            ' When the document type is blank, the parameter is left off the command entirely
            ' instead of being sent empty.
            If Not String.IsNullOrWhiteSpace(docType) Then
                .Add("@OrderIPH_strPrintDocType", SqlDbType.NVarChar)
                .Item("@OrderIPH_strPrintDocType").Value = docType
            End If
            .Add("@OrderIPH_strPrintStream", SqlDbType.NVarChar)
            .Item("@OrderIPH_strPrintStream").Value = printStream
            .Add("@OrderH_strUserId", SqlDbType.Char)
            .Item("@OrderH_strUserId").Value = order.UserId
            .Add("@OrderH_intId", SqlDbType.Int)
            .Item("@OrderH_intId").Value = order.OrderHistoryId
        End With
        retval = dataService.ExecuteCmd(sqlCmd, strMsg)
        If retval = -1 Then
            strMsg = "Error Saving Inventory Print Stream: " & retval & " " & strMsg
            Utility.ErrorMgr(0, strMsg, "ConcessionPrintingSaveInventoryPrintStream", appId)
        End If
    End Sub

    Private Shared Function GetConcessionItemPrintStreams(ByVal printTemplateName As String, ByVal dataService As DataServices, ByVal order As Order) As Dictionary(Of String, List(Of PrintStream))
        Dim client = New VssClientFactory(dataService, order.ClientID).Create(order.CinemaID)
        Dim getTicketPrintDataResponse = (client.GetTicketPrintData(True, printTemplateName, order.TransIdTemp))
        If Not getTicketPrintDataResponse.Succeeded Then Throw New ApplicationException("Sales Server GETTICKETPRINTDATA failed. See SalesServer and visVoucherClient/visVoucherCalrevel logs for more details")

        Dim printStreams = getTicketPrintDataResponse.TicketPrintStream
        If printStreams Is Nothing Then
            Return Nothing
        End If
        Dim result = printStreams.Select(Function(stream)
                                             Dim printStream = New PrintStream
                                             printStream.Data = stream
                                             printStream.BookingNumber = CStr(order.CalrevelBookingNumber)
                                             printStream.CinemaId = order.CinemaID
                                             printStream.IsTicketStream = True
                                             ' Takes the text between "~itemCode=" and the next
                                             ' "~". When that marker is absent, the group value is
                                             ' an empty string, so such streams are grouped under
                                             ' an empty key.
                                             printStream.VoucherTypeProductCode = Regex.Match(stream, "~itemCode=(?<itemCode>[^~]+)~").Groups("itemCode").Value
                                             printStream.PrintDocumentType = Regex.Match(stream, "~documentType=(?<documentType>[^~]+)~").Groups("documentType").Value
                                             Return printStream
                                         End Function).ToLookup(Function(ps) ps.VoucherTypeProductCode).ToDictionary(Function(grp) grp.Key, Function(grp) grp.ToList())
        Return result
    End Function

End Class
End Namespace
