' Builds the text for an offline receipt or booking voucher by filling a template-driven print
' engine with cinema, order and per-ticket data, then returns the merged output as a
' pipe-delimited string. OfflineCreatePrintStream finds the template, reads one cinema record
' through a stored procedure, adds header fields once and one detail record per ticket type per
' session, then merges per line or collects the engine's print streams. MaskLong turns the padded
' offline transaction number into letters for the barcode. Each failure is logged through ErrorMgr
' and yields an empty string.
Imports System.Data.SqlClient
Imports System.Text
Imports System.Xml.Serialization
Imports System.IO
Imports calrevel.FbInterfaceLib
Imports System.Web
Imports System.Runtime.InteropServices

Imports Calrevel.Connect.Logging.Metrics.Framework
Imports Calrevel.Connect.Logging.Metrics.Framework.Targets.Xml
Imports Calrevel.Connect.Logging.Metrics.Framework.Types
Imports Calrevel.Connect.Logging.Metrics.Framework.Types.Xml
Imports Calrevel.Connect.Logging.Metrics.Framework.Targets.Elasticsearch


Imports Calrevel.Biz
Imports Calrevel.DataServices
Imports Calrevel.Core.Seating
Imports System.Collections.Generic
Imports System.Linq
Imports Calrevel.VSSDataContract

Imports Calrevel.Connect.WebClient.Utility
Imports Calrevel.Connect.VSSProxy.Helper
Imports System.ServiceModel

Imports Calrevel.Connect.WebClient.LoggingHelper
Imports create.JSONParserLib
Partial Public Class Order
    Implements System.IDisposable

#Region " Public Methods and routines "


    'print receipt function
    Private Function OfflineCreatePrintStream(ByVal PrinterName As String, ByVal PrintType As Char) As String

        ' Declared As Object, so every engine call is late-bound and resolved only at run time.
        ' The Finally block releases it as a COM object when it is one.
        Dim oMadPrint As Object = Nothing

        Dim sPrintStream As New StringBuilder

        Dim oPrintStreams As Object = Nothing
        Dim sPrintStreamShort As String
        Dim sPrintOutStream As String = ""
        Dim sErrorText As String
        Dim dtSession As DateTime
        Dim nError As Integer
        Dim nPrintStream As Integer
        Dim oSession As Session
        Dim dsParam(,) As String
        Dim bSinglePrintStream As Boolean = True
        Dim dtShowDateTime As DateTime
        Dim htblTicketType As Dictionary(Of String, TicketType)
        Dim oTicket As TicketType
        Dim oForPrintErrors As Object = Nothing
        Dim oField(6) As Object
        Dim sprintTemplateFilePath As String = ""
        Dim nMaxAttempts As Integer
        Dim oCinemaData As SqlDataReader
        Dim sMsgRet As String
        Dim sJunk As String
        Dim sCinemaName As String = ""
        Dim sCinemaNameAlt As String = ""
        Dim sCinemaNameShort As String = ""
        Dim sCinemaNameShortAlt As String = ""
        Dim sCinemaAddress1 As String = ""
        Dim sCinemaAddress2 As String = ""
        Dim sCinemaAddress3 As String = ""
        Dim sCinemaAddress4 As String = ""
        Dim sCinemaBarcodeOld As String = ""
        Dim sCinemaBarcodeNew As String
        Dim sCinemaBarcodeNewBitLocker As String
        Dim mnBranchID As Integer
        Dim moPrintFso As Object = Nothing
        Dim sPrevSessionID As String = ""
        Dim sCinemaBranchno As String = ""
        Dim sBusinessPartner As String = ""
        Dim nNext As Integer

        Dim objWorkstationCfg As Object = Nothing

        Try
            ' Determine if we are printing a receipt or booking voucher.
            If PrintType = "R" Then
                sPrintOutStream = "receipt.txt"
            Else
                sPrintOutStream = "bookingvoucher.txt"
            End If

            ' The template path is root\PrintTemplates\PrinterName\receipt.txt, or
            ' bookingvoucher.txt for any PrintType other than "R", so each printer needs its own
            ' template folder.
            sprintTemplateFilePath = IO.Path.Combine(Common.Config.GetCalrevelRootPath(), "PrintTemplates")
            sprintTemplateFilePath = IO.Path.Combine(sprintTemplateFilePath, PrinterName)
            sPrintOutStream = IO.Path.Combine(sprintTemplateFilePath, sPrintOutStream)

            If Not File.Exists(sPrintOutStream) Then
                ErrorMgr(-3, "Print template: " & sPrintOutStream & " does not exist.  Offline Print loading unavailable.", "Order.OfflineCreatePrintStream")

                Return ""
            End If

            ' bSinglePrintStream starts True and is passed to InitMadPrint with the template.
            ' Every later choice between single-stream and multi-stream output reads the flag
            ' after this call.
            oMadPrint = InitMadPrint(sPrintOutStream, bSinglePrintStream)

            ' Failed to initialise Mad Printing.
            If oMadPrint Is Nothing Then
                ErrorMgr(-3, "Failed to initialise Mad Printing. using template: " & sPrintOutStream & ".  Offline Print loading unavailable.", "Order.OfflineCreatePrintStream")

                Return ""
            End If

            ' Retrieve the cinema's offline print details

            ReDim dsParam(1, 0)
            ' Row 0 holds the parameter name and row 1 its value, with one column per parameter.
            dsParam(0, 0) = "Cinema_strID"
            dsParam(1, 0) = Me.msCinemaID

            oCinemaData = moData.GetDataReader("spGetCinemaOfflinePrintInfo", dsParam, sMsgRet)

            ' Only the first row is used. A null reader and an empty result both abandon printing.
            If oCinemaData Is Nothing OrElse Not oCinemaData.Read Then
                ErrorMgr(-3, "Failed to read Cinema Offline Print Info.  Offline Print loading unavailable.", "Order.OfflineCreatePrintStream")
                Return ""
            End If

            sCinemaName = Nz(oCinemaData.Item("Cinema_strName"), "")
            sCinemaNameAlt = Nz(oCinemaData.Item("Cinema_strName_2"), "")

            sCinemaNameShort = Nz(oCinemaData.Item("Cinema_strNameShort"), "")
            sCinemaNameShortAlt = Nz(oCinemaData.Item("Cinema_strNameShort_2"), "")

            sCinemaAddress1 = Nz(oCinemaData.Item("Cinema_strAddress1"), "")
            sCinemaAddress2 = Nz(oCinemaData.Item("Cinema_strAddress2"), "")
            sCinemaAddress3 = Nz(oCinemaData.Item("Cinema_strAddress3"), "")
            sCinemaAddress4 = Nz(oCinemaData.Item("Cinema_strAddress4"), "")

            sCinemaBranchno = Nz(oCinemaData.Item("Cinema_strBranchCode"), "")


            LoadEmptyPrintFields(oMadPrint, "H")
            With oMadPrint
                .AddData("WORKSTATION", msWorkstationName)
                .AddData("CLIENTID", msClientID)
                .AddData("CINEMA", sCinemaName)
                .AddData("CINEMAALT", sCinemaNameAlt)

                .AddData("CINEMAADDRESS1", sCinemaAddress1)
                .AddData("CINEMAADDRESS2", sCinemaAddress2)
                .AddData("CINEMAADDRESS3", sCinemaAddress3)
                .AddData("CINEMAADDRESS4", sCinemaAddress4)

                ' Loyalty fields are added only when a member is attached. POINTSUSED is the sum
                ' of the booking-fee, concession and ticket point totals.
                If Not Me.LoyaltyMemberData Is Nothing Then
                    .AddData("MEMBERNAME", Me.LoyaltyMemberData.FullName)
                    .AddData("MEMBERSHIPID", Me.LoyaltyMemberData.MemberID)
                    .AddData("POINTSUSED", Me.mnLtyTotalPointsBookingFees + Me.mnLtyTotalPointsConcessions + Me.mnLtyTotalPointsTickets)
                End If

                .AddData("DATE", Format(DateTime.Now, "f"))
                ' Amounts are held in cents and formatted as currency for the current culture, so
                ' 1250 cents prints as 12.50 with the local symbol.
                .AddData("TICKETTOTAL", Format(Me.mnTicketValueinCents / 100, "c"))
                .AddData("CBARTOTAL", Format(Me.mnConcessionValueinCents / 100, "c"))
                .AddData("BOOKINGSOURCE", msClientClass)
                .AddData("BOOKINGNUMBER", "0")

                ' Offline Booking Code
                .AddData("OFFLINETRANSACTIONNUMBER", Me.mnOfflineTransNo)

                .AddData("CINEMABRANCHNO", sCinemaBranchno)
                .AddData("BUSINESSPARTNER", "")

                ' The trimmed branch code is padded to four characters, then the seven-digit
                ' transaction number is masked. Branch "12" with transaction 42 gives "12  " plus
                ' "QQQQQ85", so the barcode field becomes "O12  QQQQQ85". A branch code longer
                ' than four characters gives Space a negative count, which throws into the Catch
                ' below.
                sCinemaBarcodeOld = sCinemaBranchno.Trim + Space(4 - sCinemaBranchno.Trim.Length)
                sCinemaBarcodeOld &= MaskLong(Format(Me.mnOfflineTransNo, "0000000"))

                'SWJDE-466 Adding O Before Cinema Code.
                .AddData("OFFLINEBARCODE", "O" & sCinemaBarcodeOld)
            End With

            ' Try the multi-stream approach.
            '
            If Not bSinglePrintStream Then
                ' In multi-stream mode the output is the header merge, then one detail merge per
                ' ticket line, then the footer merge.
                sPrintStream.Append(oMadPrint.MergeHeader)
            End If

            For Each oSession In Me.Sessions

                ' Detail records are made per ticket type, not per ticket; quantity and totals
                ' come from the summary.
                htblTicketType = oSession.GetTicketTypeSummary()

                For Each oTicket In htblTicketType.Values

                    LoadEmptyPrintFields(oMadPrint, "T")
                    With oMadPrint
                        .AddData("DETAILTYPE", "T")
                        .AddData("FILMTITLEFULL", Me.CastCharToOEM(oSession.FilmTitle))

                        dtSession = oSession.SessionTime

                        .AddData("SESSIONSTARTFULL", Me.CastCharToOEM(Format(dtSession, "f")))
                        .AddData("SESSIONSTARTSHORT", Me.CastCharToOEM(Format(dtSession, "g")))
                        .AddData("SESSIONDATE", Me.CastCharToOEM(Format(dtSession, "d")))
                        .AddData("SESSIONTIME", Me.CastCharToOEM(Format(dtSession, "t")))
                        .AddData("SESSIONDAYOFWEEK", Me.CastCharToOEM(Format(dtSession, "ddd")))
                        .AddData("SCREENNO", Me.CastCharToOEM(oSession.ScreenNum))
                        .AddData("FILMCENSOR", Me.CastCharToOEM(oSession.FilmClassification))
                        .AddData("SESSIONID", oSession.SessionId)

                        ' Given session A with two ticket types followed by session B, the records
                        ' get "", A and A. The first record of each session is therefore the only
                        ' one whose PREVSESSIONID differs from its SESSIONID.
                        .AddData("PREVSESSIONID", sPrevSessionID)

                        sPrevSessionID = oSession.SessionId

                        .AddData("ITEM", Me.CastCharToOEM(oTicket.Description))
                        .AddData("ITEMALT", Me.CastCharToOEM(oTicket.AltDescription))

                        ' This value is a plain number, not a currency string: 2 tickets at 1250
                        ' cents give 25.
                        .AddData("ITEMTOTAL", Me.CastCharToOEM(oTicket.Qty * oTicket.TicketPriceinCents / 100))

                        .AddData("QTY", Me.CastCharToOEM(oTicket.Qty))
                        .AddData("UNITPRICE", Me.CastCharToOEM(oTicket.TicketPriceinCents / 100))
                    End With

                    ' In single-stream mode the engine keeps each processed record itself. Nothing
                    ' is appended here until its streams are collected after the loops.
                    If bSinglePrintStream Then
                        ' Process Detail lines.
                        '
                        If Not oMadPrint.ProcessDetail Then
                            ' The error collection is 1-based, and element 6 of each entry is
                            ' logged. The inner Try swallows failures while reading the errors, so
                            ' the method still returns an empty string.
                            oForPrintErrors = oMadPrint.GetErrors()

                            ErrorMgr(-3, "Error while processing Print detail.", "Order.OfflineCreatePrintStream")

                            'add serialised (akin to ToString) details of print error
                            Try
                                For nError = 1 To oForPrintErrors.Count
                                    oField = oForPrintErrors(nError)
                                    ErrorMgr(-3, "   Mad Print error: " & oField(6), "Order.OfflineCreatePrintStream")
                                Next
                            Catch
                            End Try

                            Return ""
                        End If
                    Else
                        ' Not single stream merging, load up detail line
                        ' and use 1 stream per print line.
                        sPrintStream.Append(oMadPrint.MergeDetail)
                    End If
                Next
                sPrevSessionID = oSession.SessionId
            Next

            ' Multi-stream merging appends the footer, single stream
            ' merging collects the print streams.
            If Not bSinglePrintStream Then
                sPrintStream.Append(oMadPrint.MergeFooter)
            Else
                ' Assign to string for return.
                '
                oPrintStreams = oMadPrint.GetPrintStreams

                If Not oPrintStreams Is Nothing Then

                    ' The collection is 1-based, and pipes go only between streams, so streams S1
                    ' and S2 become "S1|S2".
                    For nPrintStream = 1 To oPrintStreams.Count
                        ' Not the first one, place a token to signify to
                        ' multiwrite multiple streams for 1 printer.
                        If nPrintStream > 1 Then
                            sPrintStream.Append("|")
                        End If
                        sPrintStream.Append(oPrintStreams(nPrintStream))
                    Next

                End If
            End If

            ' Non-empty output is wrapped in pipes, so the result above is returned as "|S1|S2|".
            ' Empty output stays an empty string, the same value that failures return.
            If sPrintStream.Length > 0 Then
                sPrintStream.Insert(0, "|")
                sPrintStream.Append("|")
            End If

            Return sPrintStream.ToString

        Catch ex As Exception
            ' Exceptions from late-bound engine calls, from database reads or from building the
            ' barcode all end here.
            ErrorMgr(-3, "Unexpected exception: " & ex.ToString, "Order.OfflineCreatePrintStream")

            Return ""
        Finally

            ' Runs on every exit, including the early returns, so the cinema reader is closed and COM
            ' references are released even when printing is abandoned.
            If Not oCinemaData Is Nothing Then
                oCinemaData.Close()
            End If
            If Not oMadPrint Is Nothing Then
                If Marshal.IsComObject(oMadPrint) Then Marshal.ReleaseComObject(oMadPrint)
                oMadPrint = Nothing
            End If
            If Not oPrintStreams Is Nothing Then
                If Marshal.IsComObject(oPrintStreams) Then Marshal.ReleaseComObject(oPrintStreams)
                oPrintStreams = Nothing
            End If
            If Not oForPrintErrors Is Nothing Then
                If Marshal.IsComObject(oForPrintErrors) Then Marshal.ReleaseComObject(oForPrintErrors)
                oForPrintErrors = Nothing
            End If

        End Try

    End Function

    ''' <summary>
    ''' Turns a digit string into letters by using each digit as an index into a lookup string.
    ''' </summary>
    Public Function MaskLong(ByVal Value As String) As String
        Dim nLoop As Integer
        Dim nChar As Integer
        Dim sReturn As String

        ' The digits 0123456789 map to the characters QZ5N8VC1LS

        For nLoop = 1 To Len(Value)
            ' Each character is converted to Integer, so a non-digit such as a minus sign throws.
            ' Called from OfflineCreatePrintStream, that exception reaches its Catch.
            nChar = CType(Mid(Value, nLoop, 1), Integer)
            ' Mid is 1-based, which is why 1 is added: digit 0 selects the first character and
            ' digit 4 the fifth.
            sReturn = sReturn & Mid("QZ5N8VC1LSX", nChar + 1, 1)
        Next

        Return sReturn
    End Function

#End Region

End Class
